' Sustituto simple del dibujante WPF de Gma.QrCodeNet.Encoding (WPF no corre en Mono): Draw no dibuja en el
' WriteableBitmap; WriteToStream escribe la imagen del código con System.Drawing.
Imports System.Drawing
Imports System.IO

Namespace Gma.QrCodeNet.Encoding.Windows.Render

    Public Enum QuietZoneModules
        Two = 2
    End Enum

    Public Enum ImageFormatEnum
        JPEG
    End Enum

    Public Class FixedModuleSize
        Public ReadOnly Property ModuleSize As Integer
        Public ReadOnly Property QuietZone As Integer

        Public Sub New(ModuleSize As Integer, QuietZone As QuietZoneModules)
            Me.ModuleSize = ModuleSize
            Me.QuietZone = QuietZone
        End Sub
    End Class

    Public Class WriteableBitmapRenderer
        Private ReadOnly Tam As FixedModuleSize
        Private ReadOnly ClrOsc, ClrClr As Color

        Public Sub New(Tam As FixedModuleSize, ClrOsc As System.Windows.Media.Color, ClrClr As System.Windows.Media.Color)
            Me.Tam = Tam
            Me.ClrOsc = Color.FromArgb(ClrOsc.A, ClrOsc.R, ClrOsc.G, ClrOsc.B)
            Me.ClrClr = Color.FromArgb(ClrClr.A, ClrClr.R, ClrClr.G, ClrClr.B)
        End Sub

        ''' <summary>
        ''' This stub's Draw paints nothing into the WriteableBitmap and leaves it unchanged,
        ''' whereas the QrCode.Net renderer draws the matrix into it.
        ''' </summary>
        Public Sub Draw(Bmp As System.Windows.Media.Imaging.WriteableBitmap, Mtz As BitMatrix)
        End Sub

        Public Sub WriteToStream(Mtz As BitMatrix, Fmt As ImageFormatEnum, Strm As Stream)
            Dim Lado As Integer = (Mtz.Width + 2 * Tam.QuietZone) * Tam.ModuleSize
            Using Img As New Bitmap(Lado, Lado)
                Using G = Graphics.FromImage(Img)
                    G.Clear(ClrClr)
                    Using Pcl As New SolidBrush(ClrOsc)
                        For x = 0 To Mtz.Width - 1
                            For y = 0 To Mtz.Height - 1
                                If Mtz.InternalArray(x, y) Then G.FillRectangle(Pcl, (x + Tam.QuietZone) * Tam.ModuleSize, (y + Tam.QuietZone) * Tam.ModuleSize, Tam.ModuleSize, Tam.ModuleSize)
                            Next
                        Next
                    End Using
                End Using
                Img.Save(Strm, Imaging.ImageFormat.Jpeg)
            End Using
        End Sub
    End Class

End Namespace
