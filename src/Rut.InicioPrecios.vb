Imports System.Net
Imports System.Text
Imports System.Xml
Imports Dalrenix.DMXML
Imports Dalrenix.DMJSON
Imports Dalrenix.DMWeb
Partial Public Class Rut
    'Permite identificar quién está consultando fácilmente, mediante ID del dispositivo
    ''' <summary>
    ''' 2015-02-21 (mar)
    ''' </summary>
    ''' <param name="Ctx"></param>
    ''' <remarks></remarks>
    Public Sub _DatID(ByRef Ctx As HttpListenerContext, ByVal r As RutArg)
        Dim NamMth As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim Bd, Srv As String
        Dim Sb As New StringBuilder
        Dim FchIni, FchExp As String
        Dim PrfLct As String = ""

        Dim UrlHost As String = "http://" & Ctx.Request.UserHostName.ToString & "/"

        PrfLct = "Server.Web"

        ' Each request parameter wins over its configured default: BD and Srv fall back to the
        ' database name and server in r.CFG. A client that sends neither gets the server's own
        ' configuration passed to JSON_DatID.
        If r.PmtDic.ContainsKey("BD") Then
            Bd = r.PmtDic("BD")
        Else
            Bd = r.CFG.BD_NomBD
        End If

        If r.PmtDic.ContainsKey("Srv") Then
            Srv = r.PmtDic("Srv")
        Else
            Srv = r.CFG.BD_NomSrv
        End If

        ' FchIni and FchExp default to the current local day and the day 30 days later, both
        ' formatted as yyyyMMdd (eight digits, no separators). Values sent by the client are
        ' passed on as given, with no format check here.
        If r.PmtDic.ContainsKey("FchIni") Then
            FchIni = r.PmtDic("FchIni")
        Else
            FchIni = Now.ToString("yyyyMMdd")
        End If


        If r.PmtDic.ContainsKey("FchExp") Then
            FchExp = r.PmtDic("FchExp")
        Else
            FchExp = Now.AddDays(30).ToString("yyyyMMdd")
        End If

        ' JSON_DatID builds the whole body from the four resolved values. It is written with a
        ' text/html ISO-8859-1 content type rather than a JSON media type, so clients must parse
        ' the body without relying on the header.
        Sb.AppendLine(JSON_DatID(Bd, Srv, FchIni, FchExp))

        RspHTTP_Escr2GZip(Ctx, Sb.ToString(), "text/html; charset=ISO-8859-1", HttpStatusCode.OK, True)
    End Sub

    ''' <summary>
    ''' Lists the folders and files of one directory as an HTML table. Subfolder links call _Dir
    ''' again, file links call _ArchDL, and preview links call getimg, so navigation is a chain of
    ''' GET requests that each carry the full path in Pth.
    ''' </summary>
    Public Sub _Dir(ByRef Ctx As HttpListenerContext, ByVal r As RutArg)
        Dim UrlHost, UrlHost2 As String

        Dim Sb As New StringBuilder
        Dim Pth As String
        Try


            Dim Wc As String

            ' Pth defaults to the www folder beside the executable. WC is a file-name pattern
            ' passed only to GetFiles, so it filters files but never the subfolder list.
            If r.PmtDic.ContainsKey("Pth") Then
                Pth = r.PmtDic("Pth")
            Else
                Pth = My.Application.Info.DirectoryPath & "\www"
            End If

            If r.PmtDic.ContainsKey("WC") Then
                Wc = r.PmtDic("WC")
            Else
                Wc = "*.*"
            End If

            'Solo la carpeta www del programa y las que tiene dentro
            Dim DirWww As String = My.Application.Info.DirectoryPath & "\www"
            ' The containment test runs before any directory is read. A Pth for which PthEnDir
            ' returns False ends in the Catch block below and is answered with an alert page
            ' instead of a listing.
            If Not PthEnDir(DirWww, Pth) Then Throw New UnauthorizedAccessException("La carpeta no está dentro de www.")

            UrlHost = "http://" & Ctx.Request.UserHostName.ToString() & "/"

            If String.IsNullOrEmpty(UrlHost) Then
                UrlHost2 = ""
            Else
                UrlHost2 = UrlHost

            End If



            ' The page title shows the requested path HTML-encoded, so characters like < or & in
            ' folder names cannot break the markup.
            Sb.AppendLine(HTML_Enc(WebUtility.HtmlEncode(Pth), False, False, "", False, False, False, False, False, False))

            Sb.AppendLine("<body>")
            Sb.AppendLine("<div class='container'>")

            Sb.AppendLine("<h4>")


            Sb.AppendFormat("<a href='{0}' class='btn btn-info'><span class='glyphicon glyphicon-home'></span></a>", UrlHost2)

            If IO.Directory.GetParent(Pth) IsNot Nothing AndAlso PthEnDir(DirWww, IO.Directory.GetParent(Pth).ToString) Then

                Dim PadPth As String
                Dim Lnk As String

                PadPth = IO.Directory.GetParent(Pth).ToString

                ' Paths travel URL-encoded inside href and reach PmtDic decoded on the next call.
                ' The tooltip is HTML-encoded separately because it is display text, not part of a
                ' URL.
                Lnk = String.Format("<a href='{0}_Dir?Pth={1}'  class='btn btn-info' title='{2}'><span class='glyphicon glyphicon-chevron-up'></span></a>",
                                             UrlHost2, WebUtility.UrlEncode(PadPth), WebUtility.HtmlEncode(My.Computer.FileSystem.GetName(PadPth)))
                Sb.AppendLine(Lnk)
            End If


            Sb.AppendFormat("Contenido de {0}{1}", WebUtility.HtmlEncode(Pth), vbCrLf)

            Sb.AppendLine("</h4>")


            ' The filter form submits back to this same listing; its only control is the cmdFlt
            ' submit button.
            Dim urlAct = String.Format("{0}_Dir?Pth={1}", UrlHost2, WebUtility.UrlEncode(Pth))

            Sb.AppendFormat("<form id='form1' method='GET' action='{0}' class='form-inline' role='form'>", urlAct)
            Sb.AppendLine("<button type='submit' name='cmdFlt' class='form-control btn btn-primary'><span class='glyphicon glyphicon-filter'></span></button>")

            Sb.AppendFormat("</form>")

            Sb.AppendLine("<div class='table-responsive'>")
            Sb.AppendLine("<table class='table table-striped table-hover'>")
            Sb.AppendLine("<tr>")
            Sb.AppendLine("<th>Nombre</th><th>Fecha</th><th>Tamaño</th><th>&nbsp;</th>")
            Sb.AppendLine("</tr>")
            ' Subfolders come first, each as a single link row with empty date and size cells;
            ' files follow in the second loop.
            For Each DirAct As String In My.Computer.FileSystem.GetDirectories(Pth)

                Sb.AppendLine("<tr>")
                Sb.AppendLine("<td>")
                Dim Lnk As String
                Lnk = String.Format("<a href='{0}_Dir?Pth={1}' class='btn btn-primary'>{2}</a>", UrlHost2, WebUtility.UrlEncode(DirAct), WebUtility.HtmlEncode(My.Computer.FileSystem.GetName(DirAct)))
                Sb.AppendLine("<span class='glyphicon glyphicon-folder'></span>" + Lnk)
                Sb.AppendLine("</td>")
                Sb.AppendLine("<td>")
                Sb.AppendLine("&nbsp;")
                Sb.AppendLine("</td>")

                Sb.AppendLine("<td>")
                Sb.AppendLine("&nbsp;")
                Sb.AppendLine("</td>")

                Sb.AppendLine("<td align='center'></td>")
                Sb.AppendLine("  </td>")

                Sb.AppendLine("</tr>")
            Next

            ' SearchTopLevelOnly keeps the list to this folder; deeper files are reached through
            ' the subfolder links.
            For Each ArchAct As String In My.Computer.FileSystem.GetFiles(Pth, FileIO.SearchOption.SearchTopLevelOnly, Wc)

                ' ArchExt is the lowercased text DerDe returns for the path and the dot character.
                ' It is used below only to decide whether a preview button is offered.
                Dim ArchExt As String = DerDe(ArchAct, "."c).ToLower

                Dim Nom As String

                Nom = My.Computer.FileSystem.GetName(ArchAct)


                ' FileInfo supplies the creation time and length shown in the Fecha and Tamaño
                ' columns.
                Dim Inf As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(ArchAct)


                Sb.AppendLine("<tr>")

                'Nombre
                Sb.AppendFormat("<td><span class='glyphicon glyphicon-file'></span> <a href='{0}_ArchDL?Arc={1}'>{2}</a></td>{3}",
                                UrlHost2, WebUtility.UrlEncode(IO.Path.Combine(Pth, Nom)), WebUtility.HtmlEncode(Nom), vbCrLf)


                'Fecha
                Sb.AppendFormat("<td class='text-right'>{1}</td>{0}", vbCrLf, Inf.CreationTime)

                'Tamaño
                Sb.AppendFormat("<td class='text-right'>{1}</td>{0}", vbCrLf, Gen.TamArch_Edt(Inf.Length))
                Sb.AppendLine("<td>")

                'Botón para descargar
                Sb.AppendFormat("<a href='{0}_ArchDL?Arc={1}' class='btn' role='button'><span class='glyphicon  glyphicon-download'/></a>",
                                UrlHost2, WebUtility.UrlEncode(IO.Path.Combine(Pth, Nom)))

                ' Only bmp, gif, jpg, jpeg, png and txt get the eye button. It calls getimg with
                ' the folder and file name as separate parameters, which GetImg recombines; every
                ' other extension gets just the download link.
                Select Case ArchExt.ToLower
                    Case "bmp", "gif", "jpg", "jpeg", "png", "txt"
                        If Not String.IsNullOrEmpty(UrlHost) Then
                            Sb.AppendFormat("<a href='{0}getimg?Pth={1}&Img={2}' class='btn' role='button'><span class='glyphicon glyphicon-eye-open'/></a>{3}",
                                            UrlHost2, WebUtility.UrlEncode(Pth), WebUtility.UrlEncode(Nom), vbCrLf)
                        End If

                    Case Else
                        'Estos archivos no se puede visualizar

                End Select


                Sb.AppendLine("</td>")
                Sb.AppendLine("</tr>")
            Next
            Sb.AppendLine("</table>")
            Sb.AppendLine("</div>")
            Sb.AppendLine("    </div>")
            Sb.AppendLine("  </body>")
            Sb.AppendLine("</html>")


            ' The whole page is built in memory and sent in one response.
            RspHTTP_Escr2GZip(Ctx, Sb.ToString(), "text/html", HttpStatusCode.OK, True)

        Catch ex As Exception
            ' Every failure, including the www check and a missing folder, becomes an HTML alert
            ' naming this method. It is still sent with status 200, so clients cannot detect
            ' errors by status code.
            Dim msjErr As String = HTML_AlertErr(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)

            RspHTTP_Escr2GZip(Ctx, msjErr, "text/html", HttpStatusCode.OK, True)
        End Try
    End Sub

    'Página Inicio
    Public Sub _Home(ByRef Ctx As HttpListenerContext, ByRef r As RutArg)

        Dim Usr As String
        Dim UrlHost As String
        Dim Sb As New StringBuilder

        ' UrlHost is rebuilt from the Host header of each request, so links and the logo URL
        ' follow whatever name or address the client used to reach the server.
        UrlHost = "http://" & Ctx.Request.UserHostName.ToString() & "/"

        If r.PmtDic.ContainsKey("UsrLog") Then
            Usr = r.PmtDic("UsrLog")
        End If


        Sb.AppendLine(HTML_Enc("Lattice/Pro - Servidor Web", False, False, "", False, False, False, False, False, False))

        Sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        Sb.AppendLine(HTML_Nav(Ctx, MnuID.Inicio, r))


        Sb.AppendLine("<div class='container'>")
        Sb.AppendLine("<div class='page-header text-center'>")
        Sb.AppendLine("<h1>Servidor Web Dalrenix</h1>")
        Sb.AppendLine("</div>")

        Sb.AppendLine("<div class='content'>")

        ' The greeting block appears only when r.Ssn holds an entry under r.IDSsn; its LoginInfo
        ' supplies the user, branch and company names with their codes. Without a session the page
        ' shows just the logo, links, time and version.
        If r.Ssn.ContainsKey(r.IDSsn) Then
            Dim Msg As String

            Dim LogInfo As LoginInfo = r.Ssn(r.IDSsn)


            Msg = String.Format("{0}, <strong>{1}</strong>.<br/><br/>", Slud(), LogInfo.NomUsr)
            Msg += String.Format("<br/><br/>Sucursal: <b>{0} ({1})</b><br/>", r.Ssn(r.IDSsn).NomSucLog, r.Ssn(r.IDSsn).SucLog)
            Msg += String.Format("Compañia: <b>{0} ({1}) </b>", r.Ssn(r.IDSsn).NomCiaLog, r.Ssn(r.IDSsn).CiaLog)
            Sb.AppendLine(HTML_AlertSuccess(Msg, ""))

        End If

        Sb.AppendLine("<div class='row'>")
        Sb.AppendLine("<div class='col-xs-offset-4 col-xs-4 col-md-offset-4 col-md-4'>")
        Sb.AppendLine("<div class='thumbnail'>")
        ' The logo is requested from the www/img folder through the same host the client used.
        Sb.AppendFormat("<img id='LogoImg' alt='logo' src='{0}www/img/Dalrenix Informatica Logo 300x85.png'/>", UrlHost)
        Sb.AppendLine("</div>")
        Sb.AppendLine("")
        Sb.AppendLine("<br/>")
        Sb.AppendFormat("Ir a <a href='{0}'>Configuración</a>", UrlHost & "_Cfg")
        Sb.AppendLine("<br/>")
        Sb.AppendLine("<br/>")
        ' Server time and assembly version are computed at render time, so each request shows
        ' current values.
        Sb.AppendFormat("Fecha servidor: {0}", Now.ToString)
        Sb.AppendLine("<br/>")
        Sb.AppendFormat("Versión: {0}", My.Application.Info.Version.ToString)
        Sb.AppendLine("</div>")
        Sb.AppendLine("</div>")

        Sb.AppendLine("</div>")
        Sb.AppendLine("</div>")

        Sb.AppendLine("</body>")
        Sb.AppendLine("</html>")


        RspHTTP_Escr2GZip(Ctx, Sb.ToString(), "text/html; charset=ISO-8859-1", HttpStatusCode.OK, True)

    End Sub

    ''' <summary>
    ''' Serves the price-lookup entry page: a single text box named txtPrd inside a form that POSTs
    ''' to CslPrcMos, which reads that field to show the product's price.
    ''' </summary>
    Public Sub CslPrc(ByVal Ctx As HttpListenerContext, r As RutArg)

        Dim StlCSS As String
        Dim PthAppLts As String

        Dim Sb As New StringBuilder


        PthAppLts = "http://" & Ctx.Request.UserHostName.ToString() & "/"

        ' The stylesheet text returned by Arch_Impt is inlined into a style element, so the page
        ' needs no second request for CSS.
        StlCSS = Arch_Impt("www\css\Base.css")


        Sb.AppendLine("<!DOCTYPE html")
        Sb.AppendLine("<html xmlns=""http://www.w3.org/1999/xhtml"">")
        Sb.AppendLine("<head>")
        Sb.AppendLine("<title>Lattice - Consulta de Precios</title>")

        Sb.AppendFormat("<style>{0}</style>", StlCSS)

        Sb.AppendLine("<script type='text/javascript'>")
        ' The onload handler puts focus on txtPrd so typing goes straight into the product box;
        ' both getElementById and document.all lookups are tried.
        Sb.AppendLine("function txtfocus() {")
        Sb.AppendLine("    document.getElementById('txtPrd').focus();")
        Sb.AppendLine("    document.all('txtPrd').focus();") ' Fix for IE
        Sb.AppendLine("    return false;")
        Sb.AppendLine("}")
        Sb.AppendLine("</script>")

        Sb.AppendLine("<script type='text/vbscript'>")
        Sb.AppendLine(" Function SetTxtFocus() As Boolean")
        Sb.AppendLine("   txtPrd.Focus()")
        Sb.AppendLine("   Return False")
        Sb.AppendLine(" End Sub")
        Sb.AppendLine("</script>")


        Sb.AppendLine("<body class='cont' onload='txtfocus();'>")

        Dim Url As String
        Url = PthAppLts & "CslPrcMos"
        Sb.AppendFormat("    <form id='form1' method='POST' action='{0}'>", Url)

        Sb.AppendLine("    <table width='293px' height='190px'>")
        Sb.AppendLine("        <tr>")
        Sb.AppendLine("            <td align='center'>")
        Sb.AppendFormat("                <img id='LogoImg' alt='logo' src='{0}Img/Dalrenix Informatica Logo 300x85.png' width='150' height='85'/>", PthAppLts)
        Sb.AppendLine("            </td>")
        Sb.AppendLine("        </tr>")
        Sb.AppendLine("        <tr>")
        Sb.AppendLine("            <td align='center'>")
        Sb.AppendLine("                <p class='TitAzl'>Consulta de precios</p>")
        Sb.AppendLine("            </td>")
        Sb.AppendLine("        </tr>")
        Sb.AppendLine("        <tr>")
        Sb.AppendLine("            <td>")
        Sb.AppendLine("                <div align='center'>")
        Sb.AppendLine("                  <span id='lblLabel'>Producto:</span>")
        ' maxlength 20 caps product codes typed here at 20 characters before they reach CslPrcMos.
        Sb.AppendLine("                  <input name='txtPrd' type='text' maxlength='20' id='txtPrd' style='width:100px;'>")
        Sb.AppendLine("                </div>")
        Sb.AppendLine("            </td>")
        Sb.AppendLine("        </tr>")
        Sb.AppendLine("        <tr>")
        Sb.AppendLine("            <td>")
        Sb.AppendLine("                <div class='TitAzl'>")
        Sb.AppendLine("                    <p align='right'>")
        Sb.AppendLine("                </div>")
        Sb.AppendLine("            </td>")
        Sb.AppendLine("        </tr>")
        Sb.AppendLine("        <tr>")
        Sb.AppendLine("           <td colspan='2' class='FooterLattice'>")
        Sb.AppendLine("              <p >Lattice/Pro</p>")
        Sb.AppendLine("        </td>")
        Sb.AppendLine("        </tr>")
        Sb.AppendLine("    </table>")
        Sb.AppendLine("    </form>")
        Sb.AppendLine("</body>")
        Sb.AppendLine("</html>")

        RspHTTP_Escr2GZip(Ctx, Sb.ToString(), "text/html", HttpStatusCode.OK, True)

    End Sub

    ''' <summary>
    ''' Answers the CslPrc form by looking up one product with the price list and branch from
    ''' configuration. It then renders the description, the price and, when allowed, the discount.
    ''' </summary>
    Public Sub CslPrcMos(ByVal Contex As HttpListenerContext, r As RutArg)
        Dim StlCSS As String
        Dim PthAppLts As String
        Dim Prc, Dct As Decimal
        Dim FmtPrc, FmtDct As String
        Dim DscPrd As String
        Dim DtPrd As DataTable

        Dim Sb As New StringBuilder

        Dim prmF As Integer = 0

        Dim PltPrc As String

        ' Unlike the other handlers, the base URL here comes from the local endpoint (address and
        ' port the listener accepted on), not from the Host header.
        PthAppLts = "http://" & Contex.Request.LocalEndPoint.ToString() & "/"

        PltPrc = r.CFG.CslPrc_Lprc

        ' txtPrd must be present in the posted data, since it is read without a ContainsKey check.
        ' Only the product comes from the request; the price list and branch are always taken from
        ' configuration.
        Dim Prd As String = r.PmtDic("txtPrd")
        Dim SucPrc As String = r.CFG.CslPrc_SucPrc
        ' Prc_Obt returns a DataSet and only its GE_Prc table is used; when several rows match,
        ' only the first one is shown.
        DtPrd = GenSQL.Prc_Obt(Prd, PltPrc, SucPrc).Tables("GE_Prc")


        If DtPrd.Rows.Count > 0 Then
            DscPrd = CStr(DtPrd.Rows(0)("DscPrd"))
            Prc = CDec(DtPrd.Rows(0)("Prc"))
            ' Amounts use the pattern #,##0.00 under the current culture. With comma grouping and
            ' dot decimals, 1234.5 becomes 1,234.50, and a discount of 5 becomes 5.00%.
            FmtPrc = String.Format("{0:#,##0.00}", Prc)
            Dct = CDec(DtPrd.Rows(0)("Dct"))
            FmtDct = String.Format("{0:#,##0.00}", Dct) & "%"
        Else
            ' With no rows, Dct stays at its default of 0, which also keeps the discount row
            ' hidden below.
            DscPrd = "No se encuetra el producto"
            FmtPrc = ""
            FmtDct = ""
        End If

        StlCSS = Arch_Impt("www\css\Base.css")


        Sb.AppendLine("<!DOCTYPE html")
        Sb.AppendLine("<html xmlns=""http://www.w3.org/1999/xhtml"">")
        Sb.AppendLine("<head>")
        Sb.AppendLine("<title>Lattice - Consulta de Precios</title>")

        Sb.AppendFormat("<style>{0}</style>", StlCSS)

        Sb.AppendLine("<body class='cont' onload='redir();'>")

        Sb.AppendLine("  <div style='width: 293px; height:180px; margin: 0 0 0 0;'>")
        Sb.AppendLine("<span>")
        Sb.AppendLine("<p class='Encabezado1'>")
        Sb.AppendLine("Consulta de precios")
        Sb.AppendLine("</p>")
        Sb.AppendLine("</span>")

        Sb.AppendLine("    <table border='0' width='100%' height='100%'>")

        Sb.AppendFormat("        <td colspan='2'><span ID='lblDscPrd' class='Dsc'>{0}</span>", DscPrd)
        Sb.AppendLine("          </td>")
        Sb.AppendLine("      </tr>")

        Sb.AppendLine("      <tr>")
        Sb.AppendFormat("        <td><span ID='lblNomPrc' class='Prc'>{0}</span>", "Precio")
        Sb.AppendLine("          </td>")
        Sb.AppendFormat("        <td align='right'><span ID='lblPrc' class='Prc'>{0}</span>", FmtPrc)
        Sb.AppendLine("          </td>")
        Sb.AppendLine("      </tr>")

        ' The discount row needs both a positive Dct and CslPrc_MosDct set; And evaluates both
        ' operands, neither of which has side effects.
        If Dct > 0 And r.CFG.CslPrc_MosDct Then
            Sb.AppendLine("      <tr>")
            Sb.AppendFormat("        <td><span ID='lblNomDct' class='Prc'>{0}</span>", "Desc.")
            Sb.AppendLine("          </td>")
            Sb.AppendFormat("        <td align='right'><span ID='lblDct' class='Dct'>{0}</span>", FmtDct)
            Sb.AppendLine("          </td>")
            Sb.AppendLine("      </tr>")
        End If

        Sb.AppendLine("    </table>")
        Sb.AppendLine("")
        Sb.AppendLine("")
        Sb.AppendLine("    </div>")
        Sb.AppendLine("</body>")
        Sb.AppendLine("</html>")


        RspHTTP_Escr2GZip(Contex, Sb.ToString(), "text/html", HttpStatusCode.OK, True)
    End Sub

    Public Sub CslPrcW(ByVal Ctx As HttpListenerContext, r As RutArg)

    End Sub

    ''' <summary>
    ''' Returns statistics for one product in XML or JSON, and only for a session ID present in
    ''' r.Ssn. The results are filtered by an optional date range, branch, currency, document
    ''' options and company list.
    ''' </summary>
    Public Sub EstdObt(ByVal Ctx As HttpListenerContext, r As RutArg)

        Dim ID As String = ""
        Dim RspStr As String = ""

        ' Prd is the only parameter read without ContainsKey, so callers must always send it.
        ' Every other filter defaults to an empty string or False.
        Dim Prd As String = r.PmtDic("Prd")
        If r.PmtDic.ContainsKey("ID") Then
            ID = r.PmtDic("ID")
        Else
            ID = ""
        End If


        Dim FchDes As String

        If r.PmtDic.ContainsKey("FchDes") Then
            FchDes = r.PmtDic("FchDes")
        Else
            FchDes = ""
        End If

        Dim FchHas As String

        If r.PmtDic.ContainsKey("FchHas") Then
            FchHas = r.PmtDic("FchHas")
        Else
            FchHas = ""
        End If

        Dim Suc As String

        If r.PmtDic.ContainsKey("Suc") Then
            Suc = r.PmtDic("Suc")
        Else
            Suc = ""
        End If

        Dim Mon As String
        If r.PmtDic.ContainsKey("Mon") Then
            Mon = r.PmtDic("Mon")
        Else
            Mon = ""
        End If

        Dim OpDocCmp As String

        If r.PmtDic.ContainsKey("OpDocCmp") Then
            OpDocCmp = r.PmtDic("OpDocCmp")
        Else
            OpDocCmp = ""
        End If

        Dim OpDocVta As String

        If r.PmtDic.ContainsKey("OpDocVta") Then
            OpDocVta = r.PmtDic("OpDocVta")
        Else
            OpDocVta = ""
        End If

        Dim LCia() As String
        Dim Tmp As String


        If r.PmtDic.ContainsKey("LCia") Then
            Tmp = r.PmtDic("LCia")
        Else
            Tmp = ""
        End If

        ' LCia is split on a comma followed by a space. "01, 02" gives two entries, "01,02" stays
        ' one entry, and an empty value gives a one-element array holding an empty string.
        LCia = Split(Tmp, ", ")

        Dim EsAtr As Boolean

        If r.PmtDic.ContainsKey("EsAtr") Then
            ' CBool accepts True/False text or numbers, with any nonzero number giving True. Other
            ' text raises an InvalidCastException that this method does not catch.
            EsAtr = CBool(r.PmtDic("EsAtr"))
        Else
            EsAtr = False
        End If

        Dim NoUsarEqu As Boolean

        If r.PmtDic.ContainsKey("NoUsarEqu") Then
            NoUsarEqu = CBool(r.PmtDic("NoUsarEqu"))
        Else
            NoUsarEqu = False
        End If


        Dim Fmt As String
        Dim CTP As String = "text/xml"

        ' Fmt is compared case-insensitively, so json or Json also select JSON. Any other value,
        ' or none, gives XML, with iso-8859-1 passed to XML_EstdObt.
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic("Fmt") Else Fmt = "XML"

        ' The session is looked up by the ID parameter, not by r.IDSsn as _Home does. An unknown
        ' ID gets an XML error body sent as text/xml with status 200, even when JSON was
        ' requested.
        If r.Ssn.ContainsKey(ID) Then
            If Fmt.ToUpper = "JSON" Then
                RspStr = JSON_EstdObt(Prd, FchDes, FchHas, Suc, Mon, OpDocCmp, OpDocVta, LCia, EsAtr, NoUsarEqu)
                CTP = "application/json"
            Else
                RspStr = XML_EstdObt(Prd, FchDes, FchHas, Suc, Mon, OpDocCmp, OpDocVta, LCia, EsAtr, NoUsarEqu, "iso-8859-1")
            End If
        Else
            RspStr = XML_Err("Sesión invalida.")
        End If


        RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK, True)
    End Sub

    Public Sub GetImg(ByRef context As HttpListenerContext, ByVal r As RutArg)

        Dim Arch As String

        ' Pth and Img are both required. Path.Combine returns Img unchanged when it is already a
        ' rooted path, which is why the www check below runs on the combined result rather than on
        ' Pth.
        Arch = System.IO.Path.Combine(r.PmtDic("Pth"), r.PmtDic("Img"))

        'Solo imágenes de la carpeta www, la que lista _Dir
        If IO.File.Exists(Arch) AndAlso PthEnDir(My.Application.Info.DirectoryPath & "\www", Arch) Then

            ' The file is decoded into a Bitmap and re-encoded as PNG, so every accepted format
            ' reaches the client as PNG. The shared Using keeps the file stream open for as long
            ' as the Bitmap exists.
            Using Fs = IO.File.OpenRead(Arch), bmp As New Bitmap(Fs)

                Using MR As New IO.MemoryStream()
                    ' The PNG is fully encoded into memory before anything is written, so an
                    ' encoding failure throws before the response body starts.
                    bmp.Save(MR, System.Drawing.Imaging.ImageFormat.Png)
                    MR.WriteTo(context.Response.OutputStream)
                    context.Response.StatusCode = HttpStatusCode.OK
                    ' Closing the output stream ends the response; no content type is set here.
                    context.Response.OutputStream.Close()
                End Using
            End Using
        Else
            ' A missing file and a path outside www get the same 404 with an empty body.
            context.Response.StatusCode = HttpStatusCode.NotFound
            context.Response.OutputStream.Close()
        End If
    End Sub

    Public Sub ImgStrBase64_Obt(ByVal Ctx As HttpListenerContext, r As RutArg)
        Dim Vfot, Img, Prd, ContTyp As String
        Dim Exc As Exception = Nothing

        ContTyp = "text/plain"

        ' Prd and Vfot are both required. The string returned by FotPrd_Obt is sent as text/plain
        ' with status 200, and Exc is not inspected before sending.
        Prd = r.PmtDic("Prd")
        Vfot = r.PmtDic("Vfot")


        Img = DMWeb.FotPrd_Obt(Prd, Vfot, Exc)
        RspHTTP_Escr2GZip(Ctx, Img, ContTyp, HttpStatusCode.OK, True)
    End Sub

    ''' <summary>
    ''' This page is the target of the QR codes made by QRTest. Lprc and SucPrc fall back to the
    ''' same configuration values CslPrcMos uses, so a link carrying only Prd prices the product the
    ''' same way the CslPrc form does.
    ''' </summary>
    Public Sub PrcCslObt(ByVal Ctx As HttpListenerContext, r As RutArg)

        Dim ContTyp As String = "text/html"
        Dim DtPrc As DataTable
        Dim Culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim Exc As Exception = Nothing
        Dim Lprc, Prd As String
        Dim Sb As New StringBuilder
        Dim SucPrc As String

        If r.PmtDic.ContainsKey("Lprc") Then
            Lprc = r.PmtDic("Lprc")
        Else
            Lprc = r.CFG.CslPrc_Lprc
        End If

        If r.PmtDic.ContainsKey("Prd") Then
            Prd = r.PmtDic("Prd")
        Else
            Prd = ""
        End If

        If r.PmtDic.ContainsKey("SucPrc") Then
            SucPrc = r.PmtDic("SucPrc")
        Else
            SucPrc = r.CFG.CslPrc_SucPrc
        End If

        ' DT_PrcCsl reports failure through Exc instead of throwing. A non-null Exc switches to an
        ' error page built by HTML_EncBody, still sent with status 200.
        DtPrc = DT_PrcCsl(Lprc, Prd, SucPrc, Exc)

        If Exc Is Nothing Then
            Sb.AppendLine(HTML_Enc("Consulta de Precio", False, False, "", False, False, False, False, False, False))
            Sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
            Sb.AppendLine(HTML_PrcCsl(Ctx, DtPrc))

        Else
            Sb.AppendLine(HTML_EncBody("CslPrc", HTML_AlertErr(Exc, "CslPrc")))
        End If


        RspHTTP_Escr2GZip(Ctx, Sb.ToString(), ContTyp, HttpStatusCode.OK, True)
    End Sub

    Public Sub Upload_Pro(ByRef Ctx As HttpListenerContext, r As RutArg)

        ' Dst is required and is used as the destination folder exactly as given.
        Dim Dst As String = r.PmtDic("Dst")

        'Los archivos recibidos quedaron en la carpeta temporal (Multipart_Pro); se pasan a Dst
        For Each PmtAct In r.PmtDic
            ' Any parameter whose value names an existing file directly inside the upload temp
            ' subfolder is treated as an uploaded file. The folder test is an exact string
            ' comparison, so files in nested folders are left alone.
            If IO.File.Exists(PmtAct.Value) AndAlso IO.Path.GetDirectoryName(PmtAct.Value) = IO.Path.Combine(IO.Path.GetTempPath, "DalrenixUpload") Then
                ' Copy with overwrite followed by Delete acts as a move that replaces any
                ' same-named file in Dst. If the copy throws, the temp file remains in place.
                IO.File.Copy(PmtAct.Value, IO.Path.Combine(Dst, IO.Path.GetFileName(PmtAct.Value)), True)
                IO.File.Delete(PmtAct.Value)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Renders a filter builder for product fields using the structFilter jQuery plugin. The field
    ''' list is fixed in the inline script, and no server data is queried.
    ''' </summary>
    Public Sub QRTestPmt(ByVal Ctx As HttpListenerContext, r As RutArg)

        Dim Sb As New StringBuilder
        Dim UrlHost As String


        UrlHost = "http://" & Ctx.Request.UserHostName.ToString() & "/"

        Sb.AppendLine(HTML_Enc("QR Test - Lattice Servidor Web", False, False, "", False, False, False, False, True, True))

        Sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")

        Sb.AppendLine("<div class='flexcontainer'>")

        ' The filter offers a text field on DscPrd and a list on CatIVA with the codes E, B and A,
        ' labelled exempt, 8% and 12%.
        Sb.AppendLine("
            <script type=""text/javascript"">
                $(document).ready(function() {
                    $(""#fltPrds"").structFilter({
                fields:[
                    {id:""DscPrd"", type:""text"", label:""Descripción""},
                    {id:""CatIVA"", type:""list"", label:""IVA"",
                        list:[
                          {id:""E"", label:""Exento""},
                          {id:""B"", label:""Medio (8%)""},
                          {id:""A"", label:""Full (12%)""}
                        ]
                    }
                ]});});
            </script>
        ")

        Sb.AppendLine("<div id=""fltPrds"">")

        Sb.AppendLine("</div>")

        Sb.AppendLine("</body>")
        Sb.AppendLine("</html>")


        RspHTTP_Escr2GZip(Ctx, Sb.ToString(), "text/html", HttpStatusCode.OK, True)
    End Sub

    ''' <summary>
    ''' Prints one QR code per product as a grid of images with the description below each. Each
    ''' code encodes a PrcCslObt URL for its product.
    ''' </summary>
    Public Sub QRTest(ByVal Ctx As HttpListenerContext, r As RutArg)

        Dim Dt As DataTable
        Dim Exc As Exception = Nothing
        Dim Sb As New StringBuilder
        Dim UrlHost As String

        UrlHost = "http://" & Ctx.Request.UserHostName.ToString() & "/"

        ' Tbl_Lookup_Obt is asked only for the Prd and DscPrd columns of GE_Prd, which are all the
        ' loop reads.
        Dt = DMWeb.Tbl_Lookup_Obt("GE_Prd", {"Prd", "DscPrd"}, Exc)


        Sb.AppendLine(HTML_Enc("QR Test - Lattice Servidor Web", False, False, "", False, False, False, False, True, True))

        Sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        Sb.AppendLine("<div class='flexcontainer'>")

        For Each Prd As Object In Dt.Rows
            Dim AcsUrl As String
            ' The product code is placed in the query string without URL encoding, so only codes
            ' made of URL-safe characters reach PrcCslObt unchanged.
            AcsUrl = UrlHost + String.Format("PrcCslObt?Prd={0}", Prd("Prd"))
            ' Each QR image is 200 by 200 pixels and embedded as a base64 PNG data URI, so the
            ' page makes no image requests. The alt text holds the URL-encoded target.
            Dim QRStr As String = QRCode_Base64Str_Gnr(AcsUrl, 200, 200)

            Sb.AppendLine("<div class='flexitem'>")
            Sb.AppendFormat("<img alt='{1}' class='img-responsive' src=""data:image/png;base64,{0}"">", QRStr, System.Web.HttpUtility.UrlEncode(AcsUrl))
            Sb.AppendFormat("<p>{0}</p>", Prd("DscPrd"))
            Sb.AppendLine("</div>")
        Next

        Sb.AppendLine("</div>")
        Sb.AppendLine("</body>")
        Sb.AppendLine("</html>")


        RspHTTP_Escr2GZip(Ctx, Sb.ToString(), "text/html", HttpStatusCode.OK, True)


    End Sub

    ''' <summary>
    ''' Renders the result of DT_VD_CslMsa for one branch behind a session check. Unlike _Home, it
    ''' requires a valid session and stops at a no-session page without querying anything.
    ''' </summary>
    Public Sub VD_CslMsa(ByVal Ctx As HttpListenerContext, r As RutArg)
        Dim Culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim Dt As DataTable
        Dim Msg As String = ""
        Dim Sb As New StringBuilder
        Dim Suc As String
        Dim UrlHost As String
        Dim Vnd As LoginInfo = Nothing
        Dim Exc As Exception = Nothing


        UrlHost = "http://" & Ctx.Request.UserHostName.ToString() & "/"

        ' EsSsnVld also receives Vnd by reference. When the check fails, the no-session page is
        ' the whole response and Exit Sub skips every later step.
        If Not frmDalrenixSvcW.EsSsnVld(Ctx, Vnd, r) Then
            Sb.AppendLine(HTML_EncBody("VD_CslMsa", HTML_NoSsn(Ctx)))

            RspHTTP_Escr2GZip(Ctx, Sb.ToString(), "text/html", HttpStatusCode.OK, True)

            Exit Sub
        End If

        If r.PmtDic.ContainsKey("Suc") Then
            Suc = r.PmtDic("Suc")
        Else
            ' Suc falls back to CslPrc_SucPrc, the same branch setting the price pages use.
            Suc = r.CFG.CslPrc_SucPrc
        End If

        Dim URLAdm As String

        URLAdm = UrlHost & "VDCslMsa"


        Dt = DT_VD_CslMsa(Suc, Exc)

        ' On success, the page header and navigation are written here and HTML_VD_CslMsa adds the
        ' body. On failure, Msg holds a complete error page on its own, so nothing precedes it in
        ' Sb.
        If Exc Is Nothing Then
            Sb.AppendLine(HTML_Enc("Consulta de Mesas", False, False, "", False, False, False, False, False, False))
            Sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
            Sb.AppendLine(HTML_Nav(Ctx, MnuID.Ninguno, r))
            Msg = HTML_VD_CslMsa(Ctx, Dt)
        Else
            Msg = HTML_EncBody("CslMsa", HTML_AlertErr(Exc, "DT_VD_CslMsa"))
        End If

        Sb.AppendLine(Msg)


        RspHTTP_Escr2GZip(Ctx, Sb.ToString(), "text/html", HttpStatusCode.OK, True)
    End Sub

End Class
