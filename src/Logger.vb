Imports System.IO

''' <summary>
''' Bitácoras de errores y de usuarios, en archivos de texto junto al programa.
''' </summary>
Public Module Logger

    ''' <summary>
    ''' One lock shared by both log files, so writes from concurrent threads, such as listener
    ''' callbacks, do not interleave.
    ''' </summary>
    Private ReadOnly Blq As New Object

    Public Sub WriteToErrorLog(Msg As String, Mtd As String, Stk As String)
        Escr("ErrorLog.txt", $"{Now:yyyy-MM-dd HH:mm:ss} {Mtd}: {Msg}{vbCrLf}{Stk}")
    End Sub

    Public Sub WriteToUsrLog(Fmt As String, ParamArray Args() As Object)
        ' Formatting runs before Escr's Try, so a format error reaches the caller.
        Escr("UsrLog.txt", $"{Now:yyyy-MM-dd HH:mm:ss} " & String.Format(Fmt, Args))
    End Sub

    Private Sub Escr(NomArch As String, Txt As String)
        Try
            SyncLock Blq
                File.AppendAllText(Path.Combine(My.Application.Info.DirectoryPath, NomArch), Txt & vbCrLf)
            End SyncLock
        Catch ex As Exception
            ' A failed write is only printed, so logging never throws.
            Console.WriteLine(ex.Message)
        End Try
    End Sub

End Module
