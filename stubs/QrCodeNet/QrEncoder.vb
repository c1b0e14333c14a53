' Reemplazo de Gma.QrCodeNet.Encoding (paquete QrCode.Net, no disponible): solo los miembros que llama Gen.vb.
' La codificación la hace el paquete QRCoder.
Imports QRCoder

Namespace Gma.QrCodeNet.Encoding

    Public Enum ErrorCorrectionLevel
        L
        M
    End Enum

    ''' <summary>Matriz de módulos del código QR, sin zona de silencio. True = módulo oscuro.</summary>
    Public Class BitMatrix
        Public ReadOnly Property InternalArray As Boolean(,)

        Public Sub New(Arr As Boolean(,))
            InternalArray = Arr
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return InternalArray.GetLength(0)
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return InternalArray.GetLength(1)
            End Get
        End Property
    End Class

    Public Class QrCode
        Public Property Matrix As BitMatrix
    End Class

    Public Class QrEncoder
        Private ReadOnly Nvl As ErrorCorrectionLevel

        Public Sub New(Nvl As ErrorCorrectionLevel)
            Me.Nvl = Nvl
        End Sub

        Public Function Encode(Txt As String) As QrCode
            Const ZnaSil As Integer = 4 'QRCoder agrega 4 módulos de zona de silencio por lado
            Dim Dat As QRCodeData
            Using Gnr As New QRCodeGenerator
                Dat = Gnr.CreateQrCode(Txt, If(Nvl = ErrorCorrectionLevel.L, QRCodeGenerator.ECCLevel.L, QRCodeGenerator.ECCLevel.M))
            End Using
            Dim Tam As Integer = Dat.ModuleMatrix.Count - 2 * ZnaSil
            Dim Arr(Tam - 1, Tam - 1) As Boolean
            For y = 0 To Tam - 1
                For x = 0 To Tam - 1
                    Arr(x, y) = Dat.ModuleMatrix(y + ZnaSil)(x + ZnaSil)
                Next
            Next
            Return New QrCode With {.Matrix = New BitMatrix(Arr)}
        End Function

        Public Function TryEncode(Txt As String, ByRef Cod As QrCode) As Boolean
            Try
                Cod = Encode(Txt)
                Return True
            Catch ex As Exception
                Cod = New QrCode
                Return False
            End Try
        End Function
    End Class

End Namespace
