Imports System.Text
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data
Imports Newtonsoft.Json
Imports System.Reflection
Imports System.Net
Imports Dalrenix.DMWeb

Partial Public Class Rut

#Region "General"
    ''' <summary>Retorna un archivo para descargar en el cliente. La ruta del archivo se expecifica con el parámetro 'Arc'</summary>
    Public Function _ArchDL(ByRef Ctx As HttpListenerContext, ByVal r As RutArg)
        ' The full path comes straight from the 'Arc' parameter; it is used both for the existence
        ' and folder checks and for opening the stream below.
        Dim rutaCompleta As String = r.PmtDic("Arc")
        ' Only the file name part of this FileInfo is used, for the Content-disposition header, so
        ' the browser saves the download under the file's own name rather than the full path.
        Dim infoArchivo As New System.IO.FileInfo(rutaCompleta)
        'Solo los archivos de la carpeta www, la que lista _Dir
        If File.Exists(rutaCompleta) = False OrElse Not PthEnDir(My.Application.Info.DirectoryPath & "\www", rutaCompleta) Then
            ' A path that is missing, or that PthEnDir rejects against the www folder under the
            ' application directory, gets a 404 whose plain-text body names the requested path;
            ' the status is set before any body bytes are written.
            Ctx.Response.StatusCode = HttpStatusCode.NotFound
            Dim msjEstado = String.Format("Archivo '{0}' no encontrado.", rutaCompleta)
            ' Encoding.Default is the system's default encoding, so the message bytes depend on
            ' the machine the server runs on.
            Dim msj As Byte() = System.Text.Encoding.Default.GetBytes(msjEstado)
            Ctx.Response.OutputStream.Write(msj, 0, msj.Length)
            Ctx.Response.OutputStream.Close()
        Else
            Try
                ' Content type and disposition are set before copying because HttpListener sends
                ' the headers with the first bytes written to OutputStream.
                Ctx.Response.ContentType = "application/octet-stream"
                Ctx.Response.AddHeader("Content-disposition", "attachment; filename=" & infoArchivo.Name)
                ' The file is opened read-only and streamed with CopyTo in chunks, so large files
                ' are never held whole in memory; the Using block closes the file before the
                ' response stream is closed.
                Using fStream As New FileStream(rutaCompleta, FileMode.Open, FileAccess.Read)
                    fStream.CopyTo(Ctx.Response.OutputStream)
                End Using
                Ctx.Response.StatusCode = HttpStatusCode.OK
                Ctx.Response.OutputStream.Close()
            Catch ex As Exception
                ' Any failure while opening or streaming is reported as a 500 with the exception
                ' message as the status description, and the output stream is still closed so the
                ' client is not left waiting.
                Ctx.Response.StatusCode = HttpStatusCode.InternalServerError
                Ctx.Response.StatusDescription = ex.Message
                Ctx.Response.OutputStream.Close()
            End Try
        End If
        ' True is returned on every path, including not-found and error; callers learn the outcome
        ' only from the status code already sent.
        Return True
    End Function

    ''' <summary>Muestra la página de configuración</summary>
    Public Sub _Cfg(ByRef Ctx As HttpListenerContext, ByVal r As RutArg)
        ' Each of these tables feeds a drop-down on the page; a table whose lookup fails is left
        ' as filled so far while the error is shown above the tabs.
        Dim lCia As New DataTable
        Dim lCstBas As New DataTable
        Dim lLprc As New DataTable
        Dim lOpDocCmp As New DataTable
        Dim lOpDocVta As New DataTable
        Dim lSuc As New DataTable
        Dim html As String = ""
        Dim rutaBase As String
        Dim err As Exception = Nothing

        ' Inicializa el entorno para la petición.
        Dim h As New Text.StringBuilder

        ' Links and the form action are built from the Host header of this request, so they point
        ' back at whatever host name the browser used.
        rutaBase = "http://" & Ctx.Request.UserHostName.ToString & "/"

        Dim UsrLog As String
        ' UsrLog is optional; when present it is echoed into a hidden field so _CfgGrd receives it
        ' with the posted form.
        If r.PmtDic.ContainsKey("UsrLog") Then
            UsrLog = r.PmtDic("UsrLog")
        Else
            UsrLog = ""
        End If

        h.AppendLine(HTML_Enc("Configuración - Lattice Servidor Web", True, False, "", False, False, False, False, False, False))
        h.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        h.AppendLine(HTML_Nav(Ctx, MnuID.Cfg, r))

        'Llena listas para llenar los combos
        lOpDocVta = Tbl_Lookup_Obt("GE_OpDoc", {"Opdoc", "NomOpDoc"}, New Dictionary(Of String, DMWeb.OpVlrWhr) From {{"ClsOpDoc", New DMWeb.OpVlrWhr("=", 20, DMWeb.TipoValorWhere.Numero)}}, err)
        If err IsNot Nothing Then
            ' Lookup errors are collected as alert markup in html rather than stopping the page,
            ' so the form still renders with whatever lists loaded.
            html = html & HTML_AlertErr(err, "OpDocVta")
        End If

        lOpDocCmp = Tbl_Lookup_Obt("GE_OpDoc", {"Opdoc", "NomOpDoc"}, New Dictionary(Of String, DMWeb.OpVlrWhr) From {{"ClsOpDoc", New DMWeb.OpVlrWhr("=", 30, DMWeb.TipoValorWhere.Numero)}}, err)
        If err IsNot Nothing Then
            html = html & HTML_AlertErr(err, "OpDocCmp")
        End If

        ' Only price lists whose StLprc equals the active enum value are offered.
        lLprc = Tbl_Lookup_Obt("GE_Lprc", {"Lprc", "NomLprc"}, New Dictionary(Of String, DMWeb.OpVlrWhr) From {{"StLprc", New DMWeb.OpVlrWhr("=", wenStLprc_Enum.wenStLprc_Actv, DMWeb.TipoValorWhere.Numero)}}, err)
        If err IsNot Nothing Then
            html = html & HTML_AlertErr(err, "Lprc")
        End If

        ' An empty condition dictionary selects every branch.
        lSuc = Tbl_Lookup_Obt("GE_Suc", {"Suc", "NomSuc"}, New Dictionary(Of String, DMWeb.OpVlrWhr), err)
        If err IsNot Nothing Then
            html = html & HTML_AlertErr(err, "Suc")
        End If

        ' This overload takes no condition dictionary, unlike the lookups above.
        lCia = Tbl_Lookup_Obt("GE_Cia", {"Cia", "NomCia"}, err)
        If err IsNot Nothing Then
            html = html & HTML_AlertErr(err, "Cia")
        End If

        lCstBas = Tbl_Lookup_Obt("GE_DefCcmp", {"TipCcmp", "NomTipCcmp"}, err)
        If err IsNot Nothing Then
            html = html & HTML_AlertErr(err, "DefCcmp")
        End If

        ' The form posts to _CfgGrd, and every input name below must match the key _CfgGrd reads
        ' from PmtDic, for example txtNomSrv becomes BD_NomSrv.
        Dim strAction As String = rutaBase & "_CfgGrd"
        h.AppendLine("<div class='page-header text-center'>")
        h.AppendLine("<h1>Configuración Dalrenix Servidor Web</h1>")
        h.AppendLine("</div>")
        h.AppendLine("<div class='container-fluid'>")
        h.AppendFormat("<form id='form1' method='POST' action='{0}' role='form'>", strAction)
        h.AppendFormat("<input type='hidden' name='UsrLog' value='{0}'>", WebUtility.HtmlEncode(UsrLog))
        h.AppendLine("<ul class='nav nav-tabs'>")
        h.AppendLine("  <li class='active'><a data-toggle='tab' href='#basededatos'>Base de datos</a></li>")
        h.AppendLine("  <li><a data-toggle='tab' href='#consultadeprecios'>Consulta de Precios</a></li>")
        h.AppendLine("  <li><a data-toggle='tab' href='#ejecutable'>Ejecutable</a></li>")
        h.AppendLine("  <li><a data-toggle='tab' href='#f4'>Consulta de Productos</a></li>")
        h.AppendLine("  <li><a data-toggle='tab' href='#CslVta'>Consulta de Ventas</a></li>")
        h.AppendLine("  <li><a data-toggle='tab' href='#CslRsmGrcl'>Resumen gerencial</a></li>")
        h.AppendLine("</ul>")

        'La contraseña guardada no va en la página; en blanco, _CfgGrd la conserva
        Dim PswBD As String = ""

        ' The collected lookup alerts are placed between the tab headers and the tab contents.
        If Not String.IsNullOrEmpty(html) Then
            h.AppendLine(html)
        End If

        h.AppendLine("<div class='tab-content'>")
        h.AppendLine("<div id='basededatos' class='tab-pane fade in active'>")
        h.AppendLine("<div class='col-sm-8 col-sm-offset-2'>")
        h.AppendLine("<div class='panel panel-primary'>")
        h.AppendLine("<div class='panel panel-body'>")
        h.AppendLine("<div class='form-group'>")
        ' The database tab shows the stored server, database and user names; the password box is
        ' always rendered empty with PswBD.
        h.AppendLine(HTML_Input_Text("txtNomSrv", "Servidor", r.CFG.BD_NomSrv, 64, "Nombre del servidor de base de datos", False, 3, 9))
        h.AppendLine(HTML_Input_Text("txtNomBD", "Base de Datos", r.CFG.BD_NomBD, 60, "Nombre de la base de datos", False, 3, 9))
        h.AppendLine(HTML_Input_Text("txtUsrBD", "Usuario", r.CFG.BD_UsrBD, 20, "Nombre de Usuario de Base de datos", False, 3, 9))
        h.AppendLine(HTML_Input_Text("txtPswBD", "Contraseña", PswBD, 64, "Contraseña del usuario", True, 3, 9))
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")

        h.AppendLine("<div id='consultadeprecios' class='tab-pane fade'>")
        h.AppendLine("<div class='col-sm-8 col-sm-offset-2'>")
        h.AppendLine("<div class='panel panel-primary'>")
        h.AppendLine("<div class='panel panel-body'>")
        h.AppendLine("<div class='form-group'>")
        h.AppendLine(HTML_Input_Select("txtSucPrc", "Sucursal de precios", lSuc, r.CFG.CslPrc_SucPrc, True, 3, 9))
        h.AppendLine(HTML_Input_Select("txtLprc", "Lista de precios", lLprc, r.CFG.CslPrc_Lprc, True, 3, 9))
        ' A checkbox that is unchecked is not posted at all, which is why _CfgGrd sets
        ' CslPrc_MosDct only from whether the key is present.
        h.AppendLine(HTML_Input_CheckBox("chkMosDct", "Mostrar descuento", r.CFG.CslPrc_MosDct, 3, 9))
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")

        h.AppendLine("<div id='ejecutable' class='tab-pane fade'>")
        h.AppendLine("<div class='col-sm-8 col-sm-offset-2'>")
        h.AppendLine("<div class='panel panel-primary'>")
        h.AppendLine("<div class='panel panel-body'>")
        h.AppendLine("<div class='form-group'>")
        h.AppendLine(HTML_Input_Text("txtRutLat", "Ruta Lattice/Pro", r.CFG.RutLat, 255, "Ruta de LatticePro servidor", False, 3, 9))
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")

        h.AppendLine("<div id='f4' class='tab-pane fade'>")
        h.AppendLine("<div class='col-sm-8 col-sm-offset-2'>")
        h.AppendLine("<div class='panel panel-primary'>")
        h.AppendLine("<div class='panel panel-body'>")
        h.AppendLine("<div class='form-group'>")
        ' The products tab and the management summary tab each keep their own cost base and
        ' purchase and sale operations, though both draw on the same lookup tables.
        h.AppendLine(HTML_Input_Select("CstBas_f4", "Base de costos", lCstBas, r.CFG.F4_CstBas, True, 3, 9))
        h.AppendLine(HTML_Input_Select("OpDocCmp_f4", "Op. de compra", lOpDocCmp, r.CFG.F4_OpDoc_Cmp, True, 3, 9))
        h.AppendLine(HTML_Input_Select("OpDocVta_f4", "Op. de venta", lOpDocVta, r.CFG.F4_OpDoc_Vta, True, 3, 9))
        h.AppendLine(HTML_Input_SelectCheckBox("LCiaAut_F4", "Compañías autorizadas", "LCiaAut_F4", lCia, "", True, 3, 9))
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")

        h.AppendLine("<div id='CslVta' class='tab-pane fade'>")
        h.AppendLine("<div class='col-sm-10 col-sm-offset-1'>")
        h.AppendLine("<div class='panel panel-primary'>")
        h.AppendLine("<div class='panel panel-body'>")
        h.AppendLine("<div class='form-group'>")
        h.AppendLine(HTML_Input_Select("OpDoc_CslVtas", "Op. de venta", lOpDocVta, r.CFG.CslVtas_OpDoc, True, 4, 8))
        ' The current numeric setting is converted with CStr because the input helper takes the
        ' value as a string.
        h.AppendLine(HTML_Input_Number("CntDec_CslVtas", "Cant. decimales en montos", CStr(r.CFG.CslVtas_CntDec), 4, "", 0, 4, 1, 4, 8))
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")

        h.AppendLine("<div id='CslRsmGrcl' class='tab-pane fade'>")
        h.AppendLine("<div class='col-sm-10 col-sm-offset-1'>")
        h.AppendLine("<div class='panel panel-primary'>")
        h.AppendLine("<div class='panel panel-body'>")
        h.AppendLine("<div class='form-group'>")
        h.AppendLine(HTML_Input_Select("CstBas_RsmGrcl", "Base de costos", lCstBas, r.CFG.RsmGrcl_CstBas, True, 3, 9))
        h.AppendLine(HTML_Input_Select("OpDocCmp_RsmGrcl", "Op. de compra", lOpDocCmp, r.CFG.RsmGrcl_OpDoc_Cmp, True, 3, 9))
        h.AppendLine(HTML_Input_Select("OpDocVta_RsmGrcl", "Op. de venta", lOpDocVta, r.CFG.RsmGrcl_OpDoc_Vta, True, 3, 9))
        h.AppendLine(HTML_Input_Number("DivPsn_RsmGrcl", "Divisor presentación", CStr(r.CFG.RsmGrcl_DivPsn), 4, "", 0, 1000000, 1, 4, 8))
        h.AppendLine(HTML_Input_Text("SmbPsn_RsmGrcl", "Símbolo presentación", r.CFG.RsmGrcl_SmbPsn, 10, "Símbolo presentación", False, 3, 9))
        h.AppendLine(HTML_Input_Number("CfdPsn_RsmGrcl", "Cant. decimales", CStr(r.CFG.RsmGrcl_CfdPsn), 4, "", 0, 4, 1, 4, 8))
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")
        h.AppendLine("</div>")

        h.AppendLine("</div>")

        ' The submit button also posts its own name, CmdGrd, with the form fields.
        h.AppendLine("<input name='CmdGrd' type='submit' value='Guardar configuración' class='form-control'>")
        h.AppendLine("</form>")
        h.AppendLine("</div>")
        h.AppendLine("</body>")
        h.AppendLine("</html>")
        ' The whole page is built in memory and written once, compressed, with status 200.
        RspHTTP_Escr2GZip(Ctx, h.ToString, "text/html", HttpStatusCode.OK, True)
    End Sub

    ''' <summary>Guarda la configuración</summary>
    Public Sub _CfgGrd(ByRef Ctx As HttpListenerContext, ByRef r As RutArg)
        Dim rutaBase As String
        Dim section As String = ""

        ' Inicializa el entorno para la petición.
        Dim LloSim = New Simple3Des("CHANGE_ME_ENCRYPTION_KEY")
        Dim h As New Text.StringBuilder
        rutaBase = "http://" & Ctx.Request.UserHostName.ToString & "/"

        Dim UsrLog As String
        If r.PmtDic.ContainsKey("UsrLog") Then
            UsrLog = r.PmtDic("UsrLog")
        Else
            UsrLog = ""
        End If

        Try
            ' The header and navigation are built before saving, but they reach the client only on
            ' the success path; the section error pages are built separately with HTML_EncBody.
            h.AppendLine(HTML_Enc("Configuración - Lattice Servidor Web", False, False, "", False, False, False, False, False, False))
            h.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
            h.AppendLine(HTML_Nav(Ctx, MnuID.Cfg, r))

            'Servidor de BD
            Try
                ' section names the block being read so that any error alert says which group of
                ' fields failed.
                section = "BD"
                ' Each group of settings is read in its own Try; the first exception sends an
                ' error page and exits, so assignments made by earlier groups stay on r.CFG in
                ' memory but Sz is never reached.
                r.CFG.BD_NomSrv = r.PmtDic("txtNomSrv")
                r.CFG.BD_NomBD = r.PmtDic("txtNomBD")
                r.CFG.BD_UsrBD = r.PmtDic("txtUsrBD")
                ' A blank password keeps the stored encrypted one; only a non-empty posted value
                ' is encrypted and replaces it, which matches _Cfg never sending the saved
                ' password.
                If r.PmtDic("txtPswBD") <> "" Then r.CFG.BD_PswBD = LloSim.EncryptData(r.PmtDic("txtPswBD"))
            Catch ex As Exception
                RspHTTP_Escr2GZip(Ctx, HTML_EncBody("CfgGrd", HTML_AlertErr(ex, section)), "text/html")
                Exit Sub
            End Try

            'Consulta de precio
            Try
                section = "Consulta Precio"
                r.CFG.CslPrc_SucPrc = r.PmtDic("txtSucPrc")
                r.CFG.CslPrc_Lprc = r.PmtDic("txtLprc")
                ' Only presence of the chkMosDct key matters; its posted value is ignored, and IIf
                ' yields True or False.
                r.CFG.CslPrc_MosDct = IIf(r.PmtDic.ContainsKey("chkMosDct"), True, False)
            Catch ex As Exception
                RspHTTP_Escr2GZip(Ctx, HTML_EncBody("CfgGrd", HTML_AlertErr(ex, section)), "text/html")
                Exit Sub
            End Try

            'F4
            Try
                section = "F4"
                r.CFG.F4_CstBas = r.PmtDic("CstBas_f4")
                r.CFG.F4_OpDoc_Cmp = r.PmtDic("OpDocCmp_f4")
                r.CFG.F4_OpDoc_Vta = r.PmtDic("OpDocVta_f4")
                r.CFG.F4_LCiaAut = r.PmtDic("LCiaAut_F4")
            Catch ex As Exception
                RspHTTP_Escr2GZip(Ctx, HTML_EncBody("CfgGrd", HTML_AlertErr(ex, section)), "text/html")
                Exit Sub
            End Try

            'Ejecutable
            Try
                section = "Gen"
                ' The executable path is stored HTML-encoded, so a posted C:\A&B is kept as
                ' C:\A&amp;B.
                r.CFG.RutLat = System.Web.HttpUtility.HtmlEncode(r.PmtDic("txtRutLat"))
            Catch ex As Exception
                RspHTTP_Escr2GZip(Ctx, HTML_EncBody("CfgGrd", HTML_AlertErr(ex, section)), "text/html")
                Exit Sub
            End Try

            'Ventas
            Try
                section = "CslVtas"
                ' The posted strings are assigned directly; a value that can't convert to the
                ' property's type throws here and is reported under section CslVtas.
                r.CFG.CslVtas_CntDec = r.PmtDic("CntDec_CslVtas")
                r.CFG.CslVtas_OpDoc = r.PmtDic("OpDoc_CslVtas")
            Catch ex As Exception
                RspHTTP_Escr2GZip(Ctx, HTML_EncBody("CfgGrd", HTML_AlertErr(ex, section)), "text/html")
                Exit Sub
            End Try

            'Resumen gerencial
            Try
                section = "RsmGrcl"
                r.CFG.RsmGrcl_CfdPsn = r.PmtDic("CfdPsn_RsmGrcl")
                r.CFG.RsmGrcl_CstBas = r.PmtDic("CstBas_RsmGrcl")
                r.CFG.RsmGrcl_DivPsn = r.PmtDic("DivPsn_RsmGrcl")
                r.CFG.RsmGrcl_OpDoc_Cmp = r.PmtDic("OpDocCmp_RsmGrcl")
                r.CFG.RsmGrcl_OpDoc_Vta = r.PmtDic("OpDocVta_RsmGrcl")
                r.CFG.RsmGrcl_SmbPsn = r.PmtDic("SmbPsn_RsmGrcl")
            Catch ex As Exception
                RspHTTP_Escr2GZip(Ctx, HTML_EncBody("CfgGrd", HTML_AlertErr(ex, section)), "text/html")
                Exit Sub
            End Try

            ' Sz is called once, only after every group above has been assigned without an
            ' exception.
            r.CFG.Sz()

            h.AppendLine("<div class='container-fluid'>")
            h.AppendLine("<div class='row'>")
            h.AppendLine("<div class='col-xs-offset-4 col-xs-4'>")
            h.AppendLine("<div class='panel panel-primary'>")
            h.AppendLine("<div class='panel-heading'>")
            h.AppendLine("Configuración")
            h.AppendLine("</div>")
            h.AppendLine("<div class='panel-body'>")
            h.AppendLine(HTML_AlertSuccess("Configuración guardada.", ""))
            h.AppendLine("<br/>")
            ' The confirmation offers links back to the configuration page and to the site root,
            ' both built from the request's host name.
            h.AppendFormat("Ir a <a href='{0}'>Configuración</a>", rutaBase & "_Cfg")
            h.AppendLine("<br/>")
            h.AppendFormat("Ir a <a href='{0}'>Inicio</a>", rutaBase)
            h.AppendLine("<br/>")
            h.AppendLine("</div>")
            h.AppendLine("</div>")
            h.AppendLine("</div>")
            h.AppendLine("</div>")
            h.AppendLine("</div>")

            RspHTTP_Escr2GZip(Ctx, h.ToString, "text/html", HttpStatusCode.OK, True)

        Catch ex As Exception
            ' An exception outside the section blocks, including one from Sz or from building the
            ' page, is reported with the last section set, which is RsmGrcl once all groups have
            ' run.
            Dim s = HTML_AlertErr(ex, section)
            RspHTTP_Escr2GZip(Ctx, s, "text/html", HttpStatusCode.OK, True)
        End Try
    End Sub

    ''' <summary>
    ''' The debug page lists, by reflection, every readable property of the incoming request, every
    ''' property of the current configuration, and the user of each open session, all HTML-encoded.
    ''' </summary>
    Public Sub _Dbg(ByRef Ctx As HttpListenerContext, ByVal r As RutArg)
        ' Inicializa el entorno para la petición.
        Dim h As New Text.StringBuilder
        ' rutaBase is built here as in the other handlers.
        Dim rutaBase As String = "http://" & Ctx.Request.UserHostName.ToString & "/"

        h.AppendLine(HTML_Enc("Lattice/Pro - Servidor Web", False, False, "", False, False, False, False, False, False))
        h.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        h.AppendLine("<div class='container'>")
        h.AppendLine("<div class='page-header'><h1>Debug</h1></div>")
        h.AppendLine("<code>")

        Dim req As HttpListenerRequest = Ctx.Request
        If req IsNot Nothing Then
            h.AppendLine("<br/>")
            h.AppendLine("<h3>REQUEST</h3>")
            h.AppendLine("<br/>")
            ' Indexed properties are skipped because GetValue with no index arguments would throw
            ' for them.
            For Each propInfo As PropertyInfo In req.GetType().GetProperties()
                If propInfo.GetIndexParameters().Length = 0 Then
                    Dim value As Object
                    Try
                        ' A request property whose getter throws is shown with an empty value so
                        ' one failing property doesn't stop the listing.
                        value = propInfo.GetValue(req, Nothing)
                    Catch ex As Exception
                        value = ""
                    End Try
                    h.AppendLine(String.Format("<b>{0}</b>: {1}<br/>", propInfo.Name, WebUtility.HtmlEncode(Convert.ToString(value))))
                End If
            Next
        End If

        If r.CFG IsNot Nothing Then
            h.AppendLine("<br/>")
            h.AppendLine("<h3>CONFIGURACIÓN</h3>")
            h.AppendLine("<br/>")
            For Each propInfo As PropertyInfo In r.CFG.GetType().GetProperties()
                If propInfo.GetIndexParameters().Length = 0 Then
                    ' Configuration getters are called without a Try, unlike the request loop
                    ' above.
                    Dim value As Object = propInfo.GetValue(r.CFG, Nothing)
                    h.AppendLine(String.Format("<b>{0}</b>: {1}<br/>", propInfo.Name, WebUtility.HtmlEncode(Convert.ToString(value))))
                End If
            Next
            h.AppendLine("<br/><br/>")
        End If

        If r.Ssn IsNot Nothing Then
            h.AppendLine("<br/>")
            h.AppendLine("<h3>Sesiones</h3>")
            h.AppendLine("<br/>")
            'Solo los usuarios: el id de una sesión basta para usarla
            For Each IdSesion As String In r.Ssn.Keys
                ' Each session entry maps a session id to its LoginInfo, and only the user name
                ' from it is written out.
                Dim LogInf As LoginInfo = r.Ssn(IdSesion)
                h.AppendLine(String.Format("<b>{0}</b><br/>", WebUtility.HtmlEncode(LogInf.Usr)))
            Next

        End If

        h.AppendLine("</code>")
        h.AppendLine("<br/>")
        h.AppendLine("<br/>")
        h.AppendLine("<br/>")
        h.AppendLine("</div>")
        h.AppendLine("</body>")
        h.AppendLine("</html>")
        RspHTTP_Escr2GZip(Ctx, h.ToString, "text/html", HttpStatusCode.OK, True)
    End Sub

    ''' <summary>
    ''' _Dat sends back a file named by the 'a' parameter as a download called Dat.txt.
    ''' </summary>
    Public Sub _Dat(ByRef Ctx As HttpListenerContext, ByVal r As RutArg)

        ' Inicializa el entorno para la petición.
        Dim h As New Text.StringBuilder
        'Verifica si hay parámetros, tipicamente siempre hay

        Dim ruta As String
        ' A missing 'a' parameter leaves ruta empty, which File.Exists reports as absent.
        If r.PmtDic.ContainsKey("a") Then
            ruta = r.PmtDic("a")
        Else
            ruta = ""
        End If
        'Solo los archivos temporales que deja HTML_PrepDat
        If File.Exists(ruta) AndAlso PthEnDir(Path.GetTempPath, ruta) Then
            ' The whole file is read into memory at once before it is written to the response.
            Dim data As Byte() = File.ReadAllBytes(ruta)
            ' The download is always offered as Dat.txt, whatever the temporary file is called.
            Ctx.Response.AddHeader("Content-disposition", "attachment; filename=" & "Dat.txt")
            ' When the existence or temp-folder check fails, this method writes no response at
            ' all.
            RspHTTP_Escr2GZip(Ctx, data, "text/txt")
        End If
    End Sub

#End Region 'General
End Class
