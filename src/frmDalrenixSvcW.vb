Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Collections.Specialized
Imports System.Globalization
Imports Newtonsoft.Json

''' <summary>
''' Runs a small HTTP server from a Windows Forms window, shows its state in the window and the
''' tray, and keeps its port and auto-start settings in CFG.xml beside the program. Each request
''' goes through WebSvc_RequestReceived, which first serves static files from the www and Img
''' folders. Otherwise it checks the license through EsVldID, except for a few pages allowed without
''' one. It then reads the parameters from the query string or the POST body (form text, SOAP-style
''' XML or multipart) and hands them, with the shared session dictionary, to Request_Pro.
''' Request_Pro calls a method of Rut named by a segment of the path. Closing the window only hides
''' it in the tray; Sal is the one exit path that stops the listener and ends the application.
''' </summary>
Public Class frmDalrenixSvcW

#Region "Declaraciones"
    '' Main form variables and settings

    Private WithEvents _WebSvc As DalrenixWS
    Private WithEvents _Tray As New NotifyIcon
    ''' <summary>
    ''' Filled by SvcW_Ini and read by Tray_Set to build the tray tooltip.
    ''' </summary>
    Private _LstIPs As List(Of Net.IPAddress)
    ''' <summary>
    ''' Each call to SvcW_Ini appends the prefix it used.
    ''' </summary>
    Private _LstPfj As New List(Of String)
    ''' <summary>
    ''' Replaced in SvcW_Ini by a wildcard-host prefix built from the configured port.
    ''' </summary>
    Private _Pfj As String = "http://localhost:8081/"
    Private Ctx As System.Net.HttpListenerContext

    ''' <summary>
    ''' VB runs property initializers in declaration order, so this path is already set when the CFG
    ''' initializer below uses it.
    ''' </summary>
    Property NomArchCFG As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "CFG.xml")
    ''' <summary>
    ''' Replaced in CFG_Crg by what CFG.Dz returns, or by defaults when that is Nothing.
    ''' </summary>
    Property CFG As New Cfg(NomArchCFG)
    ''' <summary>
    ''' Session store shared by every request; WebSvc_RequestReceived passes this same dictionary to
    ''' the routes through RutArg.Ssn.
    ''' </summary>
    Property Ssn As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Base folder for static files, and for the www and Img folders that EsPthEnBase allows.
    ''' </summary>
    Property SvcWPth As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Overwritten at the start of each request with the session id taken from the cookie.
    ''' </summary>
    Property IDSsn As String = ""
    ''' <summary>
    ''' Set by EsVldID to the license end date when a matching entry is valid.
    ''' </summary>
    Property FchExp As Date


#End Region

    ''' <summary>
    ''' Verifica que exista la sesión del usuario
    ''' </summary>
    ''' <param name="Context">Contexto de la transacción</param>
    ''' <param name="LoginIfo">Datos del usuario que realiza login</param>
    ''' <returns>El valor que indica si existe sesión</returns>
    Public Shared Function EsSsnVld(Context As HttpListenerContext, ByRef LoginIfo As LoginInfo, r As RutArg) As Boolean

        ' A hit copies the stored session object into LoginIfo; a miss leaves LoginIfo as the
        ' caller passed it.
        If r.Ssn.ContainsKey(r.IDSsn) Then
            LoginIfo = r.Ssn(r.IDSsn)
            EsSsnVld = True
        Else
            EsSsnVld = False
        End If

    End Function
    Private Sub _Tray_DoubleClick(sender As Object, e As EventArgs) Handles _Tray.DoubleClick
        WinRst()
    End Sub
    ''' <summary>
    ''' Procesa los archivos solicitados, carga los javascripts, css, imágenes, etc.
    ''' </summary>
    ''' <param name="Context">Contexto de la petición</param>
    ''' <param name="NomArch">Nombre del archivo en disco</param>
    Private Sub Arch_Pro(ByRef Context As System.Net.HttpListenerContext, NomArch As String)

        ' FileInfo.Extension keeps the leading dot, so these cases are written with ".", unlike
        ' EsArch_Chk.
        Dim ArchMtro As System.IO.FileInfo = New System.IO.FileInfo(NomArch)

        Context.Response.StatusCode = HttpStatusCode.OK 'Antes del cuerpo: después de enviarlo ya no se puede cambiar
        Select Case ArchMtro.Extension
            Case ".bmp"
                Dim BA As Byte()
                BA = File.ReadAllBytes(NomArch)
                ' Static content is cached for a year; the body is then written compressed by
                ' RspHTTP_Escr2GZip with the MIME type of the case.
                Context.Response.AddHeader("Expires", Now.AddYears(1))
                RspHTTP_Escr2GZip(Context, BA, "image/bmp")
            Case ".css"
                Dim BA As Byte()
                BA = File.ReadAllBytes(NomArch)
                Context.Response.AddHeader("Expires", Now.AddYears(1))
                RspHTTP_Escr2GZip(Context, BA, "text/css")
            Case ".html", ".htm"
                Dim BA As Byte()
                BA = File.ReadAllBytes(NomArch)
                Context.Response.AddHeader("Expires", Now.AddYears(1))
                RspHTTP_Escr2GZip(Context, BA, "text/html; charset=ISO-8859-1")
            Case ".gif"
                Dim BA As Byte()
                BA = File.ReadAllBytes(NomArch)
                Context.Response.AddHeader("Expires", Now.AddYears(1))
                RspHTTP_Escr2GZip(Context, BA, "image/gif")
            Case ".ico"
                Dim BA As Byte()
                BA = File.ReadAllBytes(NomArch)
                Context.Response.AddHeader("Expires", Now.AddYears(1))
                RspHTTP_Escr2GZip(Context, BA, "image/ico")
            Case ".jpg", ".jpeg"
                Dim BA As Byte()
                BA = File.ReadAllBytes(NomArch)
                Context.Response.AddHeader("Expires", Now.AddYears(1))
                RspHTTP_Escr2GZip(Context, BA, "image/jpg")
            Case ".js"
                Dim BA As Byte()
                BA = File.ReadAllBytes(NomArch)
                Context.Response.AddHeader("Expires", Now.AddYears(1))
                RspHTTP_Escr2GZip(Context, BA, "text/javascript")
            Case ".png"
                Dim ByteArray As Byte()
                ByteArray = File.ReadAllBytes(NomArch)
                Context.Response.AddHeader("Expires", Now.AddYears(1))
                RspHTTP_Escr2GZip(Context, ByteArray, "image/png")
            Case ".eot", ".svg", ".ttf", ".woff", ".woff2"
                Dim ByteArray As Byte()
                ByteArray = File.ReadAllBytes(NomArch)
                Context.Response.AddHeader("Expires", Now.AddYears(1))
                RspHTTP_Escr2GZip(Context, ByteArray, "application/octet-stream")
            Case ".txt"
                ' Text files, and the Case Else below, are copied raw with no Expires header and
                ' no compression.
                Using FS As New FileStream(NomArch, FileMode.Open)
                    Context.Response.ContentType = "text/plain"
                    FS.CopyTo(Context.Response.OutputStream)
                End Using
            Case ".xml"
                Dim BA As Byte()

                BA = File.ReadAllBytes(NomArch)
                Context.Response.AddHeader("Expires", Now.AddYears(1))
                RspHTTP_Escr2GZip(Context, BA, "text/xml")
            Case Else
                Using FS As New FileStream(NomArch, FileMode.Open)
                    FS.CopyTo(Context.Response.OutputStream)
                End Using
        End Select

        ' Closing the output stream ends the response; the caller exits right after this.
        Context.Response.OutputStream.Close()
    End Sub
    Private Sub CFG_Crg()

        ' When Dz returns Nothing, the defaults below are port 8081 and no auto-start.
        CFG = CFG.Dz

        If IsNothing(CFG) Then
            CFG = New Cfg(NomArchCFG) With {.PrtoSvcW = "8081", .EsAutoIni = False}
        End If

        txtPrto.Text = CFG.PrtoSvcW

        chkEsAutoIni.Checked = CFG.EsAutoIni

        ' Refreshed last so the start buttons reflect the port just placed in txtPrto.
        Scr_Mdo()

    End Sub
    Private Sub CFG_Grd()

        ' Saving needs an administrator account; otherwise nothing is written. TxtPrto_Validated
        ' saves the port without this check.
        If Not My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then

            MsgBox("Se requiere ejecutar el Servicio Web como Adminstrador para poder guardar los parámetros",
                       MsgBoxStyle.Critical,
                       "Guardar parámetros")
            Exit Sub

        End If

        If IsNothing(CFG) Then CFG = New Cfg(NomArchCFG)

        CFG.PrtoSvcW = txtPrto.Text
        CFG.EsAutoIni = chkEsAutoIni.Checked
        ' Sz writes the settings to NomArchCFG.
        CFG.Sz()

    End Sub
    ''' <summary>
    ''' Builds a multipart/form-data body in memory and sends it with one UploadData call, which
    ''' WebClient sends as a POST.
    ''' </summary>
    Private Sub DatUpload(Host As String, ByRef CltWeb As WebClient, Vlrs As NameValueCollection, Archs As IEnumerable(Of String))

        ' The hex tick count makes the boundary differ between calls. The header gets it bare, and
        ' the parts get it with the leading "--" added below.
        Dim boundary As String = "---------------------------" & DateTime.Now.Ticks.ToString("x", System.Globalization.NumberFormatInfo.InvariantInfo)

        CltWeb.Headers.Add("Content-Type", "multipart/form-data; boundary=" & boundary)

        boundary = "--" + boundary

        Using requestStream As MemoryStream = New MemoryStream()

            ' Each field becomes a part of the form "--boundary", a Content-Disposition line, a
            ' blank line and the UTF-8 value.
            For Each key As String In Vlrs.Keys
                Dim buffer As Byte() = Encoding.ASCII.GetBytes(boundary + Environment.NewLine)
                requestStream.Write(buffer, 0, buffer.Length)
                buffer = Encoding.ASCII.GetBytes(String.Format("Content-Disposition: form-data; name=""{0}""{1}{1}", key, Environment.NewLine))
                requestStream.Write(buffer, 0, buffer.Length)
                buffer = Encoding.UTF8.GetBytes(Vlrs(key) + Environment.NewLine)
                requestStream.Write(buffer, 0, buffer.Length)
            Next key

            For Each Arch In Archs

                Dim NomArch As String = Path.GetFileName(Arch)
                Dim buffer As Byte() = Encoding.ASCII.GetBytes(boundary + Environment.NewLine)
                requestStream.Write(buffer, 0, buffer.Length)
                ' Each file part uses the bare file name as the field name and the full path as
                ' filename.
                buffer = Encoding.UTF8.GetBytes(String.Format("Content-Disposition: form-data; name=""{0}""; filename=""{1}""{2}", NomArch, Arch, Environment.NewLine))
                requestStream.Write(buffer, 0, buffer.Length)
                ' Every file is labelled application/zip, whatever its content.
                buffer = Encoding.ASCII.GetBytes(String.Format("Content-Type: {0}{1}{1}", "application/zip", Environment.NewLine))
                requestStream.Write(buffer, 0, buffer.Length)
                Using fileStream As Stream = File.Open(Arch, FileMode.Open)
                    fileStream.CopyTo(requestStream)
                End Using
                buffer = Encoding.ASCII.GetBytes(Environment.NewLine)
                requestStream.Write(buffer, 0, buffer.Length)

            Next

            ' The trailing "--" marks the last boundary and closes the body.
            Dim boundaryBuffer As Byte() = Encoding.ASCII.GetBytes(boundary + "--")
            requestStream.Write(boundaryBuffer, 0, boundaryBuffer.Length)

            ' Send the request
            CltWeb.UploadData(Host, requestStream.ToArray)

        End Using

    End Sub
    Private Sub DetSvcW_Click(sender As Object, e As EventArgs) Handles mnuDetSvcW.Click, ctxDetSvcW.Click, toolDetSvcW.Click
        SvcW_Det()
    End Sub
    ''' <summary>
    ''' Returns True when the path has a static extension; RspWeb and NomArch separately report
    ''' whether such a file exists inside the allowed folders. Example: "/www/css/a.css" becomes
    ''' "www\css\a.css" under SvcWPth, extension "css", so True, then OK or NotFound.
    ''' </summary>
    Private Function EsArch_Chk(Pth As String, ByRef NomArch As String, ByRef RspWeb As System.Net.HttpStatusCode) As Boolean
        Dim Ext As String
        Dim EsArch As Boolean = False

        Pth = Pth.Replace("/", "\")

        ' One leading separator is removed because Path.Combine returns its second argument
        ' unchanged when that argument is rooted, which would drop SvcWPth.
        If Pth.IndexOf("\") = 0 Then
            Pth = Pth.Substring(1)
        End If

        ' Decoding turns escapes such as "%20" into the real characters of the file name.
        NomArch = System.IO.Path.Combine(SvcWPth, System.Web.HttpUtility.UrlDecode(Pth))
        ' The extension is the text after the "." as taken by DerDe, with no dot, unlike
        ' FileInfo.Extension in Arch_Pro.
        Ext = DerDe(NomArch, CChar("."))

        Select Case Ext
            Case "bmp", "css", "html", "htm", "gif", "ico", "jpg", "jpeg", "js", "png", "eot", "svg", "ttf", "woff", "woff2", "txt", "xml"
                EsArch = True
            Case Else
                EsArch = False
        End Select

        If EsPthEnBase(NomArch) AndAlso System.IO.File.Exists(NomArch) Then
            RspWeb = HttpStatusCode.OK
        Else
            ' An existing file outside www and Img is reported as NotFound, the same as a missing
            ' one.
            NomArch = ""
            RspWeb = HttpStatusCode.NotFound
        End If

        Return EsArch

    End Function
    Private Function EsPthEnBase(NomArch As String) As Boolean
        'Solo las carpetas de las páginas (www, Img); CFG.xml y las bitácoras junto al programa no se sirven
        Return PthEnDir(Path.Combine(SvcWPth, "www"), NomArch) OrElse PthEnDir(Path.Combine(SvcWPth, "Img"), NomArch)
    End Function
    ''' <summary>
    ''' Looks up this computer's MAC in a downloaded JSON list. A matching entry holds encrypted
    ''' "database,server,start,end" text, with the dates as yyyyMMdd. It is accepted when both names
    ''' match the configuration or are "*" and the current time lies between the two dates. Each
    ''' call downloads the list again.
    ''' </summary>
    Private Function EsVldID() As Boolean

        Dim MAC_Txt As String

        MAC_Txt = MacAddress_Obt()

        Try

            Using CltWeb As WebClient = New WebClient
                Dim Content As String
                Dim datIDs As List(Of LWS_DatID)

                'Descarga del sitio un archivo de texto con los MAC y el IDENTIFICADOR de seguridad
                Content = CltWeb.DownloadString("http://www.proveedor.example/ServidorWeb/DatID.json")

                'Deserializa el archivo JSON que descargó
                datIDs = JsonConvert.DeserializeObject(Content, GetType(List(Of LWS_DatID)))

                For Each datID In datIDs

                    'Busca si en el archivo de ID's se encuentra el MAC de este equipo
                    If datID.ID = MAC_Txt Then

                        'Si lo encuentra, verifica que el identifcador de seguridad sea correcto
                        Dim des3 As Simple3Des = New Simple3Des("<CLAVE_3DES>")

                        'Desencripta los datos (BD,servidor y fecha)
                        Dim Dat As String = des3.DecryptData(datID.Data)
                        ' Fewer than four comma-separated fields, or a bad date, throws; the Catch
                        ' logs it and the result is False.
                        Dim Dats() As String = Dat.Split(CChar(","))
                        Dim BD As String = Dats(0).ToLower
                        Dim Srv As String = Dats(1).ToLower
                        Dim Exp As DateTime
                        Dim FchIni As String = Dats(2)
                        Dim FchExpTxt As String = Dats(3)

                        Exp = DateTime.ParseExact(FchIni, "yyyyMMdd", CultureInfo.InvariantCulture)
                        Dim FchExpLic As DateTime = DateTime.ParseExact(FchExpTxt, "yyyyMMdd", CultureInfo.InvariantCulture)

                        'Verifica que la BD y el servidor de la licencia, sean lo mismos que los que están en la configuración, o que sea *
                        'Verifica que esté dentro de las fechas válidas
                        If (BD = CFG.BD_NomBD.ToLower Or BD = "*") And
                            (Srv = CFG.BD_NomSrv.ToLower Or Srv = "*") And
                            Date.Compare(Exp, Now) <= 0 And
                            Date.Compare(FchExpLic, Now) >= 0 Then
                            ' Keeps the license end date of the accepted entry.
                            FchExp = FchExpLic
                            Return True
                        End If

                    End If

                Next

            End Using

        Catch ex As Exception
            ' Any failure, whether download, parse or decryption, is logged here and treated as no
            ' valid license.
            Logger.WriteToErrorLog(ex.Message, Reflection.MethodBase.GetCurrentMethod.Name, ex.StackTrace)
        End Try

        Return False

    End Function
    ''' <summary>
    ''' Lee un cuerpo multipart/form-data: los campos van al diccionario y cada archivo se guarda en la carpeta
    ''' temporal DalrenixUpload, con la ruta guardada bajo el nombre de su campo.
    ''' </summary>
    Private Function Multipart_Pro(Rdr As IO.StreamReader) As Dictionary(Of String, String)

        Dim dicPmt As New Dictionary(Of String, String)
        ' Code page 28591 maps each byte 0–255 to one character and back, so binary file content
        ' survives the text splitting unchanged.
        Dim Lat1 As Encoding = Encoding.GetEncoding(28591) 'Un caracter por byte: los índices del texto son los del cuerpo
        Dim Txt As String

        Using Rd As IO.StreamReader = Rdr
            Using Ms As New MemoryStream
                Rd.BaseStream.CopyTo(Ms)
                Txt = Lat1.GetString(Ms.ToArray)
            End Using
        End Using

        Dim DirTmp As String = Path.Combine(Path.GetTempPath, "DalrenixUpload")
        Directory.CreateDirectory(DirTmp)

        'La primera línea es el separador de las partes
        For Each Prt In Txt.Split({IzqDe(Txt, vbCr)}, StringSplitOptions.None)
            Dim FinEnc = Prt.IndexOf(vbCrLf & vbCrLf)
            If FinEnc < 0 Then Continue For
            Dim Enc = Prt.Substring(0, FinEnc)
            ' Skips the 4 characters of the blank line and drops the trailing CRLF before the next
            ' boundary. For a part "\r\nContent-Disposition: form-data; name=\"a\"\r\n\r\nhi\r\n",
            ' Cnt is "hi". Math.Max keeps the length from going below zero.
            Dim Cnt = Prt.Substring(FinEnc + 4, Math.Max(0, Prt.Length - FinEnc - 6))
            Dim Nom = RegularExpressions.Regex.Match(Enc, "name=""([^""]*)""").Groups(1).Value
            Dim NomArch = RegularExpressions.Regex.Match(Enc, "filename=""([^""]*)""")
            If NomArch.Success Then
                ' Backslashes become slashes before GetFileName, so a sent path such as
                ' "C:\x\b.zip" is saved as "b.zip". Two parts with the same file name write the
                ' same temporary file.
                Dim Arch As String = Path.Combine(DirTmp, Path.GetFileName(NomArch.Groups(1).Value.Replace("\", "/")))
                File.WriteAllBytes(Arch, Lat1.GetBytes(Cnt))
                dicPmt(Nom) = Arch
            Else
                ' Plain fields are turned back into their original bytes and read as UTF-8.
                dicPmt(Nom) = Encoding.UTF8.GetString(Lat1.GetBytes(Cnt))
            End If
        Next

        Return dicPmt

    End Function
    Private Sub Sal()

        If Not IsNothing(_WebSvc) Then
            If _WebSvc.IsRunning Then _WebSvc.Stop()
        End If

        ' The tray icon is hidden before exiting so it does not stay in the notification area.
        _Tray.Visible = False
        Application.Exit()

    End Sub
    Private Sub Scr_Mdo()

        ' Start is available only with a port typed and no running listener; Stop only while one
        ' runs. SvcW_Det relies on this, since it does not check for Nothing.
        toolIniSvcW.Enabled = Not String.IsNullOrEmpty(txtPrto.Text) AndAlso (IsNothing(_WebSvc) OrElse Not _WebSvc.IsRunning)
        mnuIniSvcW.Enabled = toolIniSvcW.Enabled
        ctxIniSvcW.Enabled = toolIniSvcW.Enabled

        toolDetSvcW.Enabled = Not IsNothing(_WebSvc) AndAlso _WebSvc.IsRunning
        mnuDetSvcW.Enabled = toolDetSvcW.Enabled
        ctxDetSvcW.Enabled = toolDetSvcW.Enabled

        ' Icons change only after a listener has been created at least once.
        If Not IsNothing(_WebSvc) Then
            If _WebSvc.IsRunning Then
                _Tray.Icon = My.Resources.DalrenixPlay1
                Me.Icon = My.Resources.DalrenixPlay1
            Else
                _Tray.Icon = My.Resources.DalrenixStop1
                Me.Icon = My.Resources.DalrenixStop1
            End If
        End If

    End Sub
    Private Sub StMsg_Set(Optional Msg As String = "")

        lblStMsg.Text = Msg
        ' Pumps pending messages so the label repaints before a long step continues.
        My.Application.DoEvents()

    End Sub
    Private Sub SvcW_Det()

        _WebSvc.Stop()
        StMsg_Set("Servicio Web Detenido")
        Scr_Mdo()

    End Sub
    Private Sub SvcW_Ini()

        If IsNothing(CFG) Then Exit Sub
        If IsNothing(CFG.PrtoSvcW) Then Exit Sub

        ' The "*" host makes the listener accept requests for any host name or address on this
        ' port.
        _Pfj = $"http://*:{CFG.PrtoSvcW}/"
        _LstIPs = LocalHostIPs_Obt()
        _LstPfj.Add(_Pfj)

        ' A new listener is created whenever none is running, so a changed port takes effect at
        ' the next start.
        If IsNothing(_WebSvc) OrElse Not _WebSvc.IsRunning Then _WebSvc = New DalrenixWS(_Pfj) 'Con el puerto actual

        If Not _WebSvc.IsRunning Then _WebSvc.Start()

        StMsg_Set("Servicio Web Iniciado")
        Scr_Mdo()


    End Sub
    Private Sub Tray_Set()

        _Tray.Icon = My.Resources.Dalrenix1
        _Tray.ContextMenuStrip = ctxMnu
        ' NotifyIcon rejects tooltip text of 64 characters or more, so it is cut to 63.
        _Tray.Text = Strings.Left(LstIP_Arm(_LstIPs, ", ") & " Servicio Web Dalrenix", 63)
        _Tray.Visible = True
        Scr_Mdo()

    End Sub
    Private Sub WebSvc_RequestReceived(sender As Object, context As System.Net.HttpListenerContext) Handles _WebSvc.RequestReceived

        Dim Req As Net.HttpListenerRequest
        Dim RspWeb As Net.HttpStatusCode
        Dim Pth As String
        Dim dicPmt As New Dictionary(Of String, String)
        Dim NomArch As String = ""
        Dim RutArg As New RutArg

        Try

            ' Obtiene el objeto con las propiedades para procesar la petición
            Req = context.Request

            'Verifica si existe una sesión en las Cookies, si existe la obtiene
            IDSsn = IDSsn_Cookie_Obt(context)

            ' Files with a static extension are answered here, served or 404, before the license
            ' check, and never reach the routes.
            If EsArch_Chk(Req.Url.AbsolutePath, NomArch, RspWeb) Then
                If RspWeb = HttpStatusCode.OK Then
                    Arch_Pro(context, NomArch)
                    Exit Sub
                ElseIf RspWeb = HttpStatusCode.NotFound Then
                    context.Response.StatusCode = HttpStatusCode.NotFound
                    context.Response.OutputStream.Close()
                    Exit Sub
                End If
            End If

            ' Matching is case-insensitive substring matching on path and query, so any URL
            ' containing one of these words skips the license check; only the root must match
            ' exactly.
            Dim EsPosIni = (Req.Url.PathAndQuery.ToLower.Contains("_datid") Or
                Req.Url.PathAndQuery.ToLower.Contains("_cfg") Or
                Req.Url.PathAndQuery.ToLower.Contains("dbg") Or
                Req.Url.PathAndQuery.ToLower.Contains("login") Or
                Req.Url.PathAndQuery.ToLower.Contains("cslrsmgrcl") Or
                Req.Url.PathAndQuery.Equals("/")
                )

            'Si no ha iniciado sesión y no es una página de las permitidas que va sin sesión, pregunta si existe licencia válida
            If Not EsPosIni AndAlso Not EsVldID() Then
                Dim Html As String = HTML_EncBody("Dalrenix Servidor Web",
                                       HTML_AlertWarn("Licencia expirada.", ""))

                ' A missing license is still answered with status 200 and a warning page.
                RspHTTP_Escr2GZip(context, Html, "text/html", HttpStatusCode.OK, True)
                Exit Sub
            End If

            ' Obtiene la URL del objeto de petición
            Pth = Req.RawUrl

            ' Parsea la URL solicitada
            ' Obtiene el nombre del controlador a llamar
            ' Como:  http://IP:Puerto/Archivos/
            NomArch = Pth_Obt(Pth).ToLower

            Dim ContentType As String
            ContentType = ContentType_Obt(Req.ContentType)

            ' Comprueba el método Http utilizado por el objeto de petición
            Select Case Req.HttpMethod
                Case "GET"
                    ' Procesa el envío del servidor en el browser
                    ' en general se utiliza para obtener una página
                    dicPmt = DicPmt_Obt(QryStr_Obt(Pth))

                Case "POST"

                    ' Se ejecuta para procesar un submit
                    ' Copia la información enviada por post a una variable en memoria
                    Using rdr As New System.IO.StreamReader(Req.InputStream, Req.ContentEncoding)

                        Dim Pmt As String

                        ' SOAP-style XML becomes element/value pairs, multipart saves files to a
                        ' temporary folder, and any other body is parsed as form parameters.
                        Select Case ContentType

                            Case "text/xml"
                                Pmt = rdr.ReadToEnd
                                dicPmt = XML_Pro(Pmt)

                            Case "multipart/form-data"
                                dicPmt = Multipart_Pro(rdr)
                            Case Else
                                Pmt = rdr.ReadToEnd
                                dicPmt = DicPmt_Obt(Pmt)  'Codifica Parámetros de POST
                        End Select


                    End Using

            End Select

            'Las variables que se comunican con las rutas, usen id
            RutArg.CFG = CFG
            RutArg.PmtDic = dicPmt
            RutArg.IDSsn = IDSsn
            RutArg.Ssn = Ssn

            ' The route receives the configuration, the parameters, this request's session id and
            ' the shared session store, all through RutArg.
            Request_Pro(context, NomArch, RutArg)

        Catch ex As Exception
            ' Any exception while handling is returned to the client as an error page with status
            ' 200.
            Dim Rsp = HTML_AlertErr(ex, "Error")
            RspHTTP_Escr2GZip(context, Rsp, "text/html", HttpStatusCode.OK, True)
        End Try


    End Sub
    ''' <summary>
    ''' Tries path segments in order as method names on Rut, each called with (Ctx, RutArg), and
    ''' stops at the first one that returns True. Example: "/clientes/lista" splits into "",
    ''' "clientes" and "lista"; the empty segment is skipped, then "clientes" is tried, then "lista"
    ''' if the first returned False.
    ''' </summary>
    Private Sub Request_Pro(Ctx As HttpListenerContext, Pth As String, RutArg As RutArg)
        Dim Procesado As Boolean = False
        Dim Mtd As String = ""
        Dim PthArr As String()
        Dim i As Integer = 0
        Dim Rut As New Rut

        PthArr = Pth.Split(CChar("/"))

        Do
            ' The root path goes to "_Home" once; the loop condition ends after that single try.
            If Pth.Equals("/") Then
                Mtd = "_Home"
            Else
                Mtd = PthArr(i)
            End If

            If Not String.IsNullOrEmpty(Mtd) Then
                Try
                    ' Late binding converts the route's return value to Boolean; a False result
                    ' moves on to the next segment.
                    Procesado = CallByName(Rut, Mtd, CallType.Method, Ctx, RutArg)
                Catch ex As MissingMemberException 'Solo una ruta que no existe; el error de una ruta sigue a quien la llamó
                    ' A segment with no matching method gets a 404 written, and the loop still
                    ' goes on to the later segments.
                    RspHTTP_Escr2GZip(Ctx, $"No se encuentra la Ruta {Mtd}.", "text/html", HttpStatusCode.NotFound, True)
                End Try
            End If

            i += 1

        Loop Until Procesado Or i >= PthArr.Count Or Pth.Equals("/")

    End Sub
    Private Sub WinMin()

        Tray_Set()
        ShowInTaskbar = False 'Antes de minimizar: en Mono, recrear la ventana la devuelve al estado normal
        WindowState = FormWindowState.Minimized

    End Sub
    Private Sub WinRst()

        WindowState = FormWindowState.Normal
        Me.Visible = True
        ShowInTaskbar = True

    End Sub
    Private Function XML_Pro(TxtXML As String) As Dictionary(Of String, String)

        Dim xmlDoc As New Xml.XmlDocument
        Dim dicXMLSOAP As New Dictionary(Of String, String)

        ' With no resolver, the document's external references are not fetched while loading.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(TxtXML)
        ' Takes the children of the root's first child's first child. For
        ' <Envelope><Body><Op><a>1</a><b>2</b></Op></Body></Envelope> the result is a=1, b=2.
        Dim Data As Xml.XmlNodeList = xmlDoc.DocumentElement.ChildNodes(0).ChildNodes(0).ChildNodes
        For Each Elm As Xml.XmlElement In Data
            ' Add throws on a repeated element name, and a non-element child fails the cast in the
            ' loop.
            dicXMLSOAP.Add(Elm.Name, Elm.InnerText)
        Next

        Return dicXMLSOAP

    End Function

#Region "Formulario"

    Private Sub ChkEsAutoIni_CheckedChanged(sender As Object, e As EventArgs) Handles chkEsAutoIni.CheckedChanged

        ' Only the in-memory setting changes here; it is written to disk by CFG_Grd or when the
        ' port is validated.
        If Not IsNothing(CFG) AndAlso Not IsNothing(CFG.EsAutoIni) Then
            CFG.EsAutoIni = chkEsAutoIni.Checked
            Scr_Mdo()
        End If

    End Sub
    Private Sub CtxRstr_Click(sender As Object, e As EventArgs) Handles ctxRstr.Click
        WinRst()
    End Sub
    Private Sub FrmDalrenixSvcW_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closing by the user only hides the window in the tray; other close reasons such as
        ' shutdown are let through.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            WinMin()
        End If
    End Sub
    Private Sub FrmDalrenixSvcW_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If RecreatingHandle Then Exit Sub 'Mono vuelve a lanzar Load al recrear la ventana (ShowInTaskbar)
        Try
            LstIP.Items.Clear()

            For Each IP In LocalHostIPs_Obt()
                LstIP.Items.Add(IP.ToString)
            Next

            txtMAC.Text = MacAddress_Obt()

            CFG_Crg()

            ' With auto-start on, the listener starts at once and the window goes straight to the
            ' tray.
            If CFG.EsAutoIni Then
                SvcW_Ini()
                BeginInvoke(New MethodInvoker(AddressOf WinMin)) 'Ya mostrada: en Mono, minimizar dentro de Load no la oculta
            Else
                WinRst()
            End If

            Scr_Mdo()

        Catch ex As Exception
            ' After a startup error, the listener is stopped if it got as far as running.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            If Not IsNothing(_WebSvc) Then
                If _WebSvc.IsRunning Then SvcW_Det()
            End If
        End Try

    End Sub
    Private Sub IniSvcW_Click(sender As Object, e As EventArgs) Handles mnuIniSvcW.Click, ctxIniSvcW.Click, toolIniSvcW.Click

        SvcW_Ini()

    End Sub
    Private Sub MnuCFGGrd_Click(sender As Object, e As EventArgs) Handles mnuCFGGrd.Click, toolGrdCfg.Click
        CFG_Grd()
    End Sub
    Private Sub Sal_Click(sender As Object, e As EventArgs) Handles mnuSal.Click, ctxSal.Click
        Sal()
    End Sub
    Private Sub TxtPrto_TextChanged(sender As Object, e As EventArgs) Handles txtPrto.TextChanged
        Scr_Mdo()

    End Sub
    Private Sub TxtPrto_Validated(sender As Object, e As EventArgs) Handles txtPrto.Validated

        If Not IsNothing(CFG) Then
            CFG.PrtoSvcW = txtPrto.Text
            ' The port is written to disk as soon as the box loses focus with a valid entry.
            CFG.Sz()
        End If

    End Sub

#End Region

End Class
