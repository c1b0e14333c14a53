Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Arranca el sustituto de SQL Server (solo schema.sql) y DalrenixWS en 127.0.0.1, en puertos libres,
''' y pasa cada petición al Request_Pro del formulario, el paso que sigue a la licencia.
''' </summary>
Public Class SvcFixture
    Implements IDisposable

    ''' <summary>
    ''' Every RutArg built for a request receives this dictionary. Tests add sessions to it under
    ''' the id they then send as the IDSsn cookie.
    ''' </summary>
    Public ReadOnly Ssn As New Dictionary(Of String, Object)
    Public ReadOnly Url As String
    ''' <summary>
    ''' CFG.xml sits in the same folder as the assembly that defines Rut.
    ''' </summary>
    Public ReadOnly NomArchCFG As String = Path.Combine(Path.GetDirectoryName(GetType(Rut).Assembly.Location), "CFG.xml")
    Public CFG As Cfg
    Public ReadOnly Dir As String
    Private ReadOnly WS As DalrenixWS
    Private ReadOnly PrcSql As Process
    ''' <summary>
    ''' Created without running the form's constructor, so no window is built. Only the form's
    ''' non-public methods are called on it, by reflection.
    ''' </summary>
    Private ReadOnly Frm As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(frmDalrenixSvcW))

    Public Sub New()
        Windows.Forms.Application.DoEvents() 'Abre la pantalla X antes de arrancar procesos e hilos
        Dir = Path.GetDirectoryName(NomArchCFG)
        ' Walks up from the build output until it finds the solution folder. Stub executables,
        ' build outputs and assets are located from there.
        While Not File.Exists(Path.Combine(Dir, "Dalrenix.sln"))
            Dir = Path.GetDirectoryName(Dir)
        End While
        Dim PrtoSql = PrtoLbr_Obt()
        PrcSql = Process.Start(New ProcessStartInfo("dotnet", $"""{Path.Combine(Dir, "stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll")}"" {PrtoSql}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the SQL stub prints its first line, so no connection is attempted before it
        ' is listening.
        PrcSql.StandardOutput.ReadLine()

        ' Points the service's database settings at the stub and saves them with Sz.
        CFG = New Cfg(NomArchCFG) With {.PrtoSvcW = "8081", .BD_NomSrv = $"127.0.0.1,{PrtoSql}", .BD_NomBD = "DALRENIX", .BD_UsrBD = "sa"}
        CFG.Sz()

        ' The port is free when it is probed, but it is reused only after the probing listener has
        ' stopped.
        Url = $"http://127.0.0.1:{PrtoLbr_Obt()}/"
        WS = New DalrenixWS(Url)
        AddHandler WS.RequestReceived, AddressOf Pet_Pro
        WS.Start()
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the OS choose a free port. The listener is stopped at once so the
    ''' caller can bind that port.
    ''' </summary>
    Public Shared Function PrtoLbr_Obt() As Integer
        Dim Lsn As New TcpListener(IPAddress.Loopback, 0)
        Lsn.Start()
        PrtoLbr_Obt = CType(Lsn.LocalEndpoint, IPEndPoint).Port
        Lsn.Stop()
    End Function

    Private Sub Pet_Pro(sender As Object, Ctx As HttpListenerContext)
        Dim Req = Ctx.Request
        Dim Pmt As Dictionary(Of String, String)

        ' Multipart POSTs are parsed by the form's own Multipart_Pro. Other POSTs are read as
        ' url-encoded pairs, and GETs use the query string.
        If Req.HttpMethod = "POST" AndAlso ContentType_Obt(Req.ContentType) = "multipart/form-data" Then
            Pmt = Frm_Mtd("Multipart_Pro").Invoke(Frm, {New StreamReader(Req.InputStream)})
        ElseIf Req.HttpMethod = "POST" Then
            Using Rdr As New StreamReader(Req.InputStream, Req.ContentEncoding)
                Pmt = DicPmt_Obt(Rdr.ReadToEnd)
            End Using
        Else
            Pmt = DicPmt_Obt(QryStr_Obt(Req.RawUrl))
        End If

        Try
            ' The path is lowercased, so tests may name routes in any case.
            Frm_Mtd("Request_Pro").Invoke(Frm, {Ctx, Pth_Obt(Req.RawUrl).ToLower, New RutArg(CFG, Pmt, Ssn, IDSsn_Cookie_Obt(Ctx))})
        Catch ex As Reflection.TargetInvocationException 'Como el Catch de WebSvc_RequestReceived
            RspHTTP_Escr2GZip(Ctx, HTML_AlertErr(ex.InnerException, "Error"), "text/html", HttpStatusCode.OK, True)
        End Try
    End Sub

    Private Shared Function Frm_Mtd(Nom As String) As Reflection.MethodInfo
        Return GetType(frmDalrenixSvcW).GetMethod(Nom, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
    End Function

    ''' <summary>Petición HTTP real; devuelve el estado, el cuerpo (descomprimido) y los encabezados</summary>
    Public Function Pet(Pth As String, Optional Cpo As String = Nothing, Optional IDSsn As String = Nothing) As Rsp
        Dim Req = CType(WebRequest.Create(Url & Pth), HttpWebRequest)
        ' Replies may be gzip-compressed, and decompressing them here lets Cpo hold plain text.
        Req.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        ' Redirects are not followed, so the caller sees the first status and headers.
        Req.AllowAutoRedirect = False
        If IDSsn IsNot Nothing Then Req.Headers.Add("Cookie", "IDSsn=" & IDSsn)
        If Cpo IsNot Nothing Then
            Req.Method = "POST"
            Req.ContentType = "application/x-www-form-urlencoded"
            Dim Buf = Encoding.UTF8.GetBytes(Cpo)
            Using S = Req.GetRequestStream
                S.Write(Buf, 0, Buf.Length)
            End Using
        End If
        Dim HttpRsp As HttpWebResponse
        Try
            HttpRsp = CType(Req.GetResponse, HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            HttpRsp = CType(ex.Response, HttpWebResponse)
        End Try
        Using HttpRsp
            ' The body is decoded with code page 1252 whatever the reply declares.
            Using Rdr As New StreamReader(HttpRsp.GetResponseStream, Encoding.GetEncoding(1252))
                Return New Rsp With {.St = HttpRsp.StatusCode, .Cpo = Rdr.ReadToEnd, .Hdr = HttpRsp.Headers}
            End Using
        End Using
    End Function

    ''' <summary>Ejecuta SQL en el sustituto con parámetros @p0, @p1, ...</summary>
    Public Sub Sql(Txt As String, ParamArray Vlrs() As Object)
        ' Opens a fresh connection on every call. Each value binds to @p followed by its position,
        ' starting at @p0.
        Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
            Dim Cmd As New SqlClient.SqlCommand(Txt, Cnx)
            For i = 0 To Vlrs.Length - 1
                Cmd.Parameters.AddWithValue("@p" & i, Vlrs(i))
            Next
            Cnx.Open()
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Corre Act con la base de datos caída: CFG.xml apunta a un puerto que cierra cada conexión</summary>
    Public Sub SinBD(Act As Action)
        Dim Srv = CFG.BD_NomSrv
        Dim Lsn As New TcpListener(IPAddress.Loopback, 0)
        Lsn.Start()
        ' Accepts and immediately closes every connection, so every database connection attempt
        ' fails. Stopping the listener makes AcceptTcpClient throw a SocketException, which ends
        ' the loop.
        Dim Hilo As New Threading.Thread(Sub()
                                             Try
                                                 Do
                                                     Lsn.AcceptTcpClient().Close()
                                                 Loop
                                             Catch ex As SocketException
                                             End Try
                                         End Sub) With {.IsBackground = True}
        Hilo.Start()
        CFG.BD_NomSrv = $"127.0.0.1,{CType(Lsn.LocalEndpoint, IPEndPoint).Port}"
        CFG.Sz()
        Try
            Act()
        Finally
            Lsn.Stop()
            CFG.BD_NomSrv = Srv
            CFG.Sz()
        End Try
    End Sub

    ''' <summary>Sesión abierta para un usuario (como la deja Login)</summary>
    Public Function Ssn_Abr(Usr As String, Cia As String, Suc As String) As String
        Dim Id = Guid.NewGuid.ToString
        ' The display, company and branch names are derived from the given codes.
        Ssn(Id) = New LoginInfo(Usr, "Usuario " & Usr, Cia, Suc, True) With {.NomCiaLog = "Cia " & Cia, .NomSucLog = "Suc " & Suc}
        Return Id
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the web service first, then kills the SQL stub process.
        WS.Stop()
        PrcSql.Kill()
    End Sub

End Class

Public Class Rsp
    Public St As HttpStatusCode
    Public Cpo As String
    Public Hdr As WebHeaderCollection
End Class

''' <summary>
''' All test classes marked Collection("Svc") share one SvcFixture, and xUnit runs tests in the same
''' collection one at a time. This is what lets tests change the shared CFG and database.
''' </summary>
<CollectionDefinition("Svc")>
Public Class SvcCollection
    Implements ICollectionFixture(Of SvcFixture)
End Class
