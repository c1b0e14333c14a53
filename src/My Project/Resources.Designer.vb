Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>Recursos del programa (iconos e imágenes de Resources.resx)</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Dalrenix.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Dalrenix1() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Dalrenix1"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property DalrenixPlay1() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("DalrenixPlay1"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property DalrenixStop1() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("DalrenixStop1"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Play2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Play2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Stop2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Stop2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Save() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Save"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
