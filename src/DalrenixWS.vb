Imports System.Net

''' <summary>
''' Servidor Web: un HttpListener en el prefijo indicado que entrega cada petición en el evento RequestReceived.
''' </summary>
Public Class DalrenixWS

    Private ReadOnly Pfj As String
    Private Lsn As HttpListener

    Public Event RequestReceived(sender As Object, context As HttpListenerContext)

    Public Sub New(Pfj As String)
        Me.Pfj = Pfj
    End Sub

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return Lsn IsNot Nothing AndAlso Lsn.IsListening
        End Get
    End Property

    Public Sub Start()
        Lsn = New HttpListener
        Lsn.Prefixes.Add(Pfj)
        Lsn.Start()
        Lsn.BeginGetContext(AddressOf Ctx_Pro, Lsn)
    End Sub

    Public Sub [Stop]()
        If Lsn Is Nothing Then Exit Sub
        Lsn.Close()
        Lsn = Nothing
    End Sub

    Private Sub Ctx_Pro(Res As IAsyncResult)
        Dim LsnAct As HttpListener = CType(Res.AsyncState, HttpListener)
        Dim Ctx As HttpListenerContext

        Try
            Ctx = LsnAct.EndGetContext(Res)
            LsnAct.BeginGetContext(AddressOf Ctx_Pro, LsnAct)
        Catch ex As Exception
            Exit Sub 'El servidor se detuvo
        End Try

        Try
            RaiseEvent RequestReceived(Me, Ctx)
        Catch ex As Exception
            Logger.WriteToErrorLog(ex.Message, Reflection.MethodBase.GetCurrentMethod.Name, ex.StackTrace)
        Finally
            'Cierra la respuesta que la ruta haya dejado abierta
            Try
                Ctx.Response.Close()
            Catch ex As Exception
            End Try
        End Try
    End Sub

End Class
