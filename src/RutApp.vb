' Serves the product lookup page: it checks the session, reads the product code posted in txtPrd,
' loads the product data through DMWeb and writes one gzipped HTML page back through GenHTML. It
' reads the branch values from GE_Suc (the branch currency and the pricing branch) first, because
' the price, branch and statistics queries take them as inputs. If loading those values or the
' product data set fails, the page stops and returns only the collected alerts. Failures in the
' later per-tab queries appear as an alert inside that tab instead. Every tab pane is written even
' when no code was entered, so the blank form still shows the full tab layout.
Imports System.Net
Imports System.Text
Imports System.Runtime.InteropServices
Imports Newtonsoft
Imports System.Data.SqlClient


Partial Public Class Rut 'RutApp

    ''' <summary>
    ''' Ctx carries both the request and the response, and r supplies the session table, the posted
    ''' parameters (PmtDic) and the configuration (CFG). The result is written straight to Ctx and
    ''' nothing is returned.
    ''' </summary>
    Public Sub F4(ByVal Ctx As HttpListenerContext, ByVal r As RutArg)
        'F4 = Consulta de producto.
        Dim DsF4 As New DataSet
        Dim TabPrd As DataTable
        Dim TabExs As DataTable
        Dim TabPrc As DataTable
        Dim TabEstd As DataTable
        Dim TabSuc As DataTable
        Dim TabCmp As DataTable
        ' HtmlTitu collects alerts from the loading phase only. A non-empty value after loading is
        ' what aborts the page.
        Dim HtmlTitu As String = ""
        Dim UrlBase, NomPrd As String
        Dim SucLog As String
        Dim Ssn_Info As LoginInfo = Nothing
        Dim Sbr As New StringBuilder
        Dim Cia, UsrLog, HtmlAux As String
        Dim SucPrc, MonSuc As String
        ' ExcSys is passed to the DMWeb calls and checked right after most of them, so the alert
        ' shown belongs to the latest call that reported an error.
        Dim ExcSys As Exception = Nothing
        Dim TipCstBas As String
        Dim FchI, FchF As Date
        Dim TabOpDoc_Cmp, TabOpDoc_Vta As String
        Dim LCiaAut As String()
        Dim Prd As String

        UrlBase = "http: //" & Ctx.Request.UserHostName.ToString & "/"

        ' EsSsnVld validates the session for this request. On success the session record is taken
        ' from r.Ssn by r.IDSsn, and the branch and company come from it.
        If frmDalrenixSvcW.EsSsnVld(Ctx, Ssn_Info, r) Then
            Ssn_Info = r.Ssn(r.IDSsn)
            With Ssn_Info
                SucLog = .SucLog
                Cia = .CiaLog
                ' A missing txtPrd gives an empty code, which renders the blank search form with
                ' empty tabs.
                If r.PmtDic.ContainsKey("txtPrd") Then Prd = r.PmtDic("txtPrd") Else Prd = ""
            End With
        Else
            ' Without a valid session the reply is a short page from HTML_NoSsn, still sent with
            ' status 200, and nothing else in the method runs.
            Sbr.AppendLine(GenHTML.HTML_EncBody("F4", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, Sbr.ToString(), "text/html", HttpStatusCode.OK, True)
            Exit Sub
        End If

        'CARGA DE DATOS
        'MON LOCAL
        MonSuc = DMWeb.Vlr_Lookup_Obt("GE_Suc", "MonSuc", New Dictionary(Of String, DMWeb.OpVlrWhr) From {{"Suc", New DMWeb.OpVlrWhr("=", SucLog, DMWeb.TipoValorWhere.Cadena)}}, ExcSys) : If ExcSys IsNot Nothing Then HtmlTitu = HtmlTitu & GenHTML.HTML_AlertErr(ExcSys, "MonSuc")

        'SUCURSAL DEL PROCESO
        SucPrc = DMWeb.Vlr_Lookup_Obt("GE_Suc", "SucPrc", New Dictionary(Of String, DMWeb.OpVlrWhr) From {{"Suc", New DMWeb.OpVlrWhr("=", SucLog, DMWeb.TipoValorWhere.Cadena)}}, ExcSys) : If ExcSys IsNot Nothing Then HtmlTitu = HtmlTitu & GenHTML.HTML_AlertErr(ExcSys, "SucPrc")

        'txtPrd
        If Not String.IsNullOrEmpty(Prd) Then
            ' The trimmed text is kept as typed so it can be put back if the equivalence search
            ' leaves Prd empty.
            Dim PrdTcl As String = Prd.Trim
            ' PrdxEqu_Bsc gets the typed text and Prd, and its result in Prd replaces the typed
            ' code before DS_F4 runs. An empty result falls back to the typed text on the next
            ' line, so an unknown code is still queried and reported as not found.
            DMWeb.PrdxEqu_Bsc(PrdTcl, Prd, ExcSys) : If ExcSys IsNot Nothing Then HtmlTitu = HtmlTitu & GenHTML.HTML_AlertErr(ExcSys, "Equ")
            ' Un código que no existe se consulta tal como se tecleó, para avisar que no se encontró
            If String.IsNullOrEmpty(Prd) Then Prd = PrdTcl

            'PRODUCTO
            DsF4 = DMWeb.DS_F4(Prd, SucLog, Cia, ExcSys) : If ExcSys IsNot Nothing Then HtmlTitu = HtmlTitu & GenHTML.HTML_AlertErr(ExcSys, "F4_DS")
        End If

        ' Only loading-phase errors reach HtmlTitu, so an error from either branch lookup, the
        ' code search or DS_F4 returns an alert-only page and skips the whole form.
        If Not String.IsNullOrEmpty(HtmlTitu) Then
            GenHTML.RspHTTP_Escr2GZip(Ctx, GenHTML.HTML_EncBody("DS_F4", HtmlTitu), "text/html")
            Exit Sub
        End If

        'TITULO PRODUCTO
        NomPrd = ""

        If Not String.IsNullOrEmpty(Prd) Then
            TabPrd = DsF4.Tables("Prd")
            ' When DS_F4 found the product, row 0 of Prd supplies its description. Otherwise the
            ' title becomes warning markup, which is later nested inside the primary alert under
            ' the code box.
            If TabPrd.Rows.Count > 0 Then
                NomPrd = TabPrd.Rows(0)("DscPrd")
            Else
                NomPrd = GenHTML.HTML_AlertWarn("(NO SE ENCONTRO EL PRODUCTO)", "")
            End If
        End If

        'IMPRESION DE HTML
        UsrLog = ""

        HtmlAux = UrlBase & "F4"
        'GUI
        Sbr.AppendLine(GenHTML.HTML_Enc("Consulta de Producto Lattice/Pro - Servidor Web", False, False, "", False, False, False, False, False, False))
        Sbr.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")

        ' The navigation bar marks F4 as the current menu entry.
        Sbr.AppendLine(GenHTML.HTML_Nav(Ctx, GenHTML.MnuID.F4, r))
        Sbr.AppendLine("<div class='container text-center'>")
        If Not String.IsNullOrEmpty(HtmlTitu) Then Sbr.AppendLine(HtmlTitu)
        Sbr.AppendLine("<div class='page-header'><h1>Consulta de producto</h1></div>")
        Sbr.AppendFormat("<form id='form1' method='POST' action='F4' role='form'>", HtmlAux)
        ' UsrLog is always empty at this point, so the hidden field posts back an empty value.
        Sbr.AppendFormat("<input type='hidden' name='UsrLog' value='{0}'>", UsrLog)

        'Prd
        Sbr.AppendLine(" <div class='col-sm-8 col-xs-6'>")
        Sbr.AppendLine("<div class='row'>")

        Sbr.AppendLine(" <div class='input-group'>")
        ' The code is HTML-encoded and any single quote becomes &#39;, because the value sits
        ' inside a single-quoted attribute where a raw quote would end it. For example, a code
        ' typed as A'1 is written as A&#39;1.
        Sbr.AppendLine("    <input type='text' name='txtPrd' id='txtPrd' class='form-control' placeholder='Código de producto' value='" & WebUtility.HtmlEncode(Prd).Replace("'", "&#39;") & "'>")
        Sbr.AppendLine("    <span class='input-group-btn'>")
        ' The search button opens the modal with id F2, whose markup HTML_F2 writes for the
        ' session company further down the page.
        Sbr.AppendLine("      <button type='button' class='btn btn-default' data-toggle='modal' data-target='#F2'><span class='glyphicon glyphicon-search'></span></button>")    'F2
        ' Submitting posts the form back to F4 with txtPrd, which runs this method again with the
        ' new code.
        Sbr.AppendLine("      <input type='submit' class='btn btn-default' value='Consultar'></input>")
        Sbr.AppendLine("    </span>")
        Sbr.AppendLine(" </div>")

        'Nombre
        Sbr.AppendLine("<div class='row text-left'>")
        ' NomPrd is empty when no code was entered, the product description when one was found, or
        ' the not-found warning otherwise.
        Sbr.AppendLine(GenHTML.HTML_AlertPrimary(NomPrd, ""))
        Sbr.AppendLine("</div>")

        Sbr.AppendLine(" </div>")
        Sbr.AppendLine(" </div>")

        Sbr.AppendLine(" <div class='col-sm-4 col-xs-6'>")
        'Imagen
        HtmlAux = ""
        If Not String.IsNullOrEmpty(Prd) Then
            ' FotPrd_Obt is called with the "$THN" argument, and whatever it returns is
            ' HTML-encoded and used as the src of a 64-pixel square image, with the code as the
            ' alt text.
            HtmlAux = DMWeb.FotPrd_Obt(Prd, "$THN", ExcSys)
            Sbr.AppendFormat("<img src='{0}' alt='{1}' width='64px' height='64px'/>", WebUtility.HtmlEncode(HtmlAux).Replace("'", "&#39;"), WebUtility.HtmlEncode(Prd).Replace("'", "&#39;"))
        End If

        Sbr.AppendLine(" </div>")

        Sbr.AppendLine("<div class='row'>")
        Sbr.AppendLine(" </div>")


        'Cliente
        Sbr.AppendLine(GenHTML.HTML_F2(Ctx, Cia))

        ' There are seven tabs, and each href must match the id of a pane written below. Only the
        ' first pane, existencia, carries the active class, so stock is what shows on load.
        Sbr.AppendLine("<ul class='nav nav-tabs'>")
        Sbr.AppendLine(" <li class='active'><a data-toggle='tab' href='#existencia'>Existencia</a></li>")
        Sbr.AppendLine(" <li><a data-toggle='tab' href='#precios'>Precios</a></li>")
        Sbr.AppendLine(" <li><a data-toggle='tab' href='#sucursal'>Sucursal</a></li>")
        Sbr.AppendLine(" <li><a data-toggle='tab' href='#costos'>Costos</a></li>")
        Sbr.AppendLine(" <li><a data-toggle='tab' href='#atributos'>Atributos</a></li>")
        Sbr.AppendLine(" <li><a data-toggle='tab' href='#propiedades'>Propiedades</a></li>")
        Sbr.AppendLine(" <li><a data-toggle='tab' href='#estadisticas'>Estadisticas</a></li>")
        Sbr.AppendLine("</ul>")
        Sbr.AppendLine("<div class='tab-content'>")

        '******************
        'Existencias
        '******************
        Sbr.AppendLine("<div id='existencia' class='tab-pane fade in active'>")

        If Not String.IsNullOrEmpty(Prd) Then

            ' Stock rows come from the Exs table already loaded by DS_F4, so this tab makes no
            ' query of its own.
            TabExs = DsF4.Tables("Exs")

            ' The table appears only when the product row exists and Exs has rows, so an unknown
            ' code shows "No hay datos." here. The plain And evaluates both counts.
            If TabPrd.Rows.Count > 0 And TabExs.Rows.Count > 0 Then

                Sbr.AppendLine("<div class='table-responsive'>")
                Sbr.AppendLine("<table class='table table-striped'>")
                Sbr.AppendLine("<tr>")
                Sbr.AppendLine(" <th class='text-left'>Alm.</th><th class='text-left'>Nombre</th><th class='text-left'>U/M</th>")
                Sbr.AppendLine(" <th class='text-right'>Exist.</th><th class='text-right'>Por despachar</th><th class='text-right'>Transito</th>")
                Sbr.AppendLine(" <th class='text-right'>En kit</th>")
                Sbr.AppendLine("</tr>")
                For Each row As DataRow In TabExs.Rows
                    ' HTML_Tbl_Det_Agr writes one table row from the listed fields, and its three
                    ' arrays line up by index: field name, .NET number pattern, CSS class. With
                    ' "#,##0", a stock of 1234.6 appears as 1,235.
                    GenHTML.HTML_Tbl_Det_Agr(Sbr, row, "",
                        {"Alm", "NomAlm", "UmPsn", "CntExs", "CntPdph", "CntTrst", "CntEnKt"},
                        {"", "", "", "#,##0", "#,##0", "#,##0", "#,##0"},
                        {"text-left", "text-left", "text-left", "text-right", "text-right", "text-right", "text-right"}, False)
                Next
                Sbr.AppendLine("</table>")
                Sbr.AppendLine("</div>")
            Else
                Sbr.AppendLine(GenHTML.HTML_AlertWarn("No hay datos.", ""))
            End If
        End If

        Sbr.AppendLine("</div>")

        '******************
        'Precios
        '******************
        Sbr.AppendLine("<div id='precios' class='tab-pane fade in'>")

        'PRECIOS
        If Not String.IsNullOrEmpty(Prd) Then

            ' Prices use the pricing branch SucPrc rather than the login branch, the login branch
            ' currency MonSuc and the current time. An error here is shown inside this tab instead
            ' of aborting the page.
            TabPrc = DMWeb.DT_F4_Prc(Prd, SucPrc, MonSuc, Now, ExcSys)
            If ExcSys IsNot Nothing Then

                Sbr.AppendLine(GenHTML.HTML_AlertErr(ExcSys, "F4_Prc"))
            Else
                If TabPrc.Rows.Count > 0 Then

                    Sbr.AppendLine("<div class='table-responsive'>")
                    Sbr.AppendLine("<table class='table table-striped'>")
                    Sbr.AppendLine("<tr>")
                    Sbr.AppendLine(" <th>Moneda</th><th>Lista</th><th>Nombre</th><th class='text-right'>U/M</th><th class='text-right'>Precio</th>")
                    Sbr.AppendLine("</tr>")

                    For Each row As DataRow In TabPrc.Rows
                        ' The price PrcEln1 is shown with two decimals, for example 1500 as
                        ' 1,500.00.
                        GenHTML.HTML_Tbl_Det_Agr(Sbr, row, "",
                            {"MonLprc", "Lprc", "NomLprc", "UmPrc", "PrcEln1"},
                            {"", "", "", "", "#,##0.00"},
                            {"text-left", "text-left", "text-left", "text-right", "text-right"}, False)
                    Next
                    Sbr.AppendLine("</table>")
                    Sbr.AppendLine("</div>")

                Else
                    ' The empty message names SucPrc, since that is the branch the price query
                    ' used.
                    Sbr.AppendLine(GenHTML.HTML_AlertWarn(String.Format("No hay precios para la sucursal '{0}'.", SucPrc), ""))
                End If
            End If
        End If

        Sbr.AppendLine("</div>")


        '******************
        'Sucursales
        '******************
        TipCstBas = r.CFG.F4_CstBas

        Sbr.AppendLine("<div id='sucursal' class='tab-pane fade in'>")

        If Not String.IsNullOrEmpty(Prd) Then

            ' Branch rows come from DT_F4_Suc, which gets the login branch, its currency, the
            ' configured cost base F4_CstBas and the fixed "BCCT" argument.
            TabSuc = DMWeb.DT_F4_Suc(Prd, SucLog, MonSuc, TipCstBas, "BCCT", ExcSys)

            If ExcSys IsNot Nothing Then
                Sbr.AppendLine(GenHTML.HTML_AlertErr(ExcSys, "F4_Prc"))
            Else

                If TabSuc.Rows.Count > 0 Then

                    Sbr.AppendLine("<div class='table-responsive'>")
                    Sbr.AppendLine("<table class='table table-striped'>")
                    Sbr.AppendLine("<thead>")
                    Sbr.AppendLine("<tr>")
                    Sbr.AppendLine(" <th>Sucursal</th>")
                    Sbr.AppendLine(" <th>Nombre sucursal</th>")
                    Sbr.AppendLine(" <th>U/M</th>")
                    Sbr.AppendLine(" <th class='text-right'>Existencia</th>")
                    Sbr.AppendLine(" <th class='text-right'>Valor existencia</th>")
                    Sbr.AppendLine(" <th class='text-right'>Disponible</th>")
                    Sbr.AppendLine(" <th class='text-right'>Pedido</th>")
                    Sbr.AppendLine(" <th class='text-right'>Ordenado</th>")
                    Sbr.AppendLine(" <th class='text-right'>Asignado</th>")
                    Sbr.AppendLine(" <th class='text-right'>Reservado</th>")
                    Sbr.AppendLine(" <th class='text-right'>Ult Entrada</th>")
                    Sbr.AppendLine(" <th class='text-right'>Ult Salida</th>")
                    Sbr.AppendLine("</tr>")
                    Sbr.AppendLine("</thead>")
                    Sbr.AppendLine("<tbody>")

                    ' Both values are recomputed for every row. Each field read is passed to
                    ' Gen.IsNull with 0 as the fallback.
                    Dim _exnReal, _ValExs As Decimal


                    For Each row As DataRow In TabSuc.Rows

                        Sbr.AppendLine("<tr>")
                        ' The branch code, name and unit are written as the raw field text.
                        Sbr.AppendFormat(" <td>{0}</td>", row("Suc"))
                        Sbr.AppendFormat(" <td>{0}</td>", row("NomSuc"))
                        Sbr.AppendFormat(" <td>{0}</td>", row("UmPsn"))

                        ' Quantities go through Gen.FmtCnt, and money values through Gen.FmtPrc.
                        Sbr.AppendFormat(" <td class='text-right'>{0}</td>", Gen.FmtCnt(row("CntExs")))

                        ' The stock value is quantity times unit cost Ccmp. For example, 12 units
                        ' at 8.50 give 102.00.
                        _ValExs = Gen.IsNull(row("CntExs"), 0) * Gen.IsNull(row("Ccmp"), 0)
                        Sbr.AppendFormat(" <td class='text-right'>{0}</td>", Gen.FmtPrc(_ValExs))

                        'disponible
                        _exnReal = Gen.IsNull(row("CntExs"), 0) - Gen.IsNull(row("CntRsvg"), 0)
                        ' Available stock is stock minus reserved, for example 12 − 5 = 7. It goes
                        ' negative when reservations exceed stock.
                        Sbr.AppendFormat(" <td class='text-right'>{0}</td>", Gen.FmtCnt(_exnReal))

                        ' The cell order must follow the header order: CntPpnd fills Pedido,
                        ' CntReord fills Ordenado, CntAsg fills Asignado, then CntRsvg fills
                        ' Reservado.
                        Sbr.AppendFormat(" <td class='text-right'>{0}</td>", Gen.FmtCnt(row("CntPpnd")))
                        Sbr.AppendFormat(" <td class='text-right'>{0}</td>", Gen.FmtCnt(row("CntReord")))
                        Sbr.AppendFormat(" <td class='text-right'>{0}</td>", Gen.FmtCnt(row("CntAsg")))
                        Sbr.AppendFormat(" <td class='text-right'>{0}</td>", Gen.FmtCnt(row("CntRsvg")))
                        ' The last entry and last exit dates go through Gen.FmtFch.
                        Sbr.AppendFormat(" <td class='text-right'>{0}</td>", Gen.FmtFch(row("FchUent")))
                        Sbr.AppendFormat(" <td class='text-right'>{0}</td>", Gen.FmtFch(row("FchUsal")))

                        Sbr.AppendLine("</tr>")
                    Next

                    Sbr.AppendLine("</tbody>")
                    Sbr.AppendLine("</table>")
                    Sbr.AppendLine("</div>")

                Else
                    Sbr.AppendLine(GenHTML.HTML_AlertWarn("No hay datos.", ""))
                End If
            End If
        End If

        Sbr.AppendLine("</div>")

        '******************
        'Costos
        '******************

        Sbr.AppendLine("<div id='costos' class='tab-pane fade in'>")

        If Not String.IsNullOrEmpty(Prd) Then
            ' Costs come from the Ccmp table loaded with DS_F4 in the first phase, so no query
            ' error can appear in this tab.
            TabCmp = DsF4.Tables("Ccmp")

            If TabCmp.Rows.Count > 0 Then

                Sbr.AppendLine("<div class='table-responsive'>")
                Sbr.AppendLine("<table class='table table-striped'>")

                Sbr.AppendLine("<tr><th colspan='6'><b>Costos</b></th></tr>")
                Sbr.AppendLine("<tr>")
                Sbr.AppendLine(" <th>Compañia</th><th>Tipo Costo</th><th>Fecha</th><th>Costo</th><th>Moneda</th><th>Documento</th>")
                Sbr.AppendLine("</tr>")

                ' Rows are typed as Object, so each row("...") is resolved at run time through the
                ' DataRow default indexer.
                For Each row As Object In TabCmp.Rows

                    Sbr.AppendLine("<tr>")
                    ' Company and cost type are each shown as "name - (code)".
                    Sbr.AppendFormat("<td><p class='text-left'>{0} - ({1})</p></td>", row("NomCia"), row("Cia"))
                    Sbr.AppendFormat("<td><p class='text-left'>{0} - ({1})</p></td>", row("NomTipCcmp"), row("TipCcmp"))
                    ' The composite format items apply the date and number patterns directly to
                    ' the field values. A DBNull field prints as empty text because it is not
                    ' formattable.
                    Sbr.AppendFormat("<td><p class='text-left'>{0:dd/MM/yyyy}</p></td>", row("FchCcmp"))
                    Sbr.AppendFormat("<td><p class='text-right'>{0:#,##0.00}</p></td>", row("Ccmp"))
                    Sbr.AppendFormat("<td>{0}</td>", row("MonOri"))
                    Sbr.AppendFormat("<td>{0}</td>", row("IdFte"))

                    Sbr.AppendFormat("</tr>")

                Next

                Sbr.AppendLine("</table>")
                Sbr.AppendLine("</div>")
            Else
                Sbr.AppendLine(GenHTML.HTML_AlertWarn("No hay costos", ""))
            End If
        End If

        Sbr.AppendLine("</div>")

        '******************
        'Atributos
        '******************
        Sbr.AppendLine("<div id='atributos' class='tab-pane fade in'>")
        If Not String.IsNullOrEmpty(Prd) Then


            'AGRUPCIONES
            If DsF4.Tables("Agp").Rows.Count > 0 Then

                Sbr.AppendLine("<div class='table-responsive'>")
                Sbr.AppendLine("<table class='table table-striped'>")

                Sbr.AppendLine("<tr><th colspan='4' class='bg-blue2 text-center'><b>Agrupaciones</b></th></tr>")
                Sbr.AppendLine("<tr>")
                Sbr.AppendLine(" <th>Agrupación</th><th>Niveles</th><th>Grupo</th><th>Nombre</th>")
                Sbr.AppendLine("</tr>")

                For Each row As Object In DsF4.Tables("Agp").Rows

                    ' Grouping rows show the grouping, level, group and name as plain left-aligned
                    ' text.
                    GenHTML.HTML_Tbl_Det_Agr(Sbr, row, "",
                        {"Agp", "Nvl", "Grp", "NomAgp"},
                        {"", "", "", "", "", "", ""},
                        {"text-left", "text-left", "text-left", "text-left"}, False)
                Next

                Sbr.AppendLine("</table>")
                Sbr.AppendLine("</div>")
            Else
                Sbr.AppendLine(GenHTML.HTML_AlertWarn("No hay agrupaciones", ""))
            End If

            'CATEGORIAS
            If DsF4.Tables("Cat").Rows.Count > 0 Then

                Sbr.AppendLine("<div class='table-responsive'>")
                Sbr.AppendLine("<table class='table table-striped'>")
                Sbr.AppendLine("<tr><th colspan='4' class='bg-blue2 text-center'><b>Categorías</b></th></tr>")
                Sbr.AppendLine("<tr>")
                Sbr.AppendLine(" <th>Categoría</th><th>Nombre</th><th>Valor</th><th>Descripción</th>")
                Sbr.AppendLine("</tr>")

                For Each row As Object In DsF4.Tables("Cat").Rows
                    ' Category rows show the category code, its name, the chosen value and that
                    ' value's description.
                    GenHTML.HTML_Tbl_Det_Agr(Sbr, row, "",
                        {"Cat", "NomCat", "VlrCat", "NomVlrCat"},
                        {"", "", "", "", "", "", ""},
                        {"text-left", "text-left", "text-left", "text-left"}, False)
                Next
                Sbr.AppendLine("</table>")
                Sbr.AppendLine("</div>")

            Else
                Sbr.AppendLine(GenHTML.HTML_AlertWarn("No hay categorías", ""))
            End If

            'CARACTERISTICAS MULTIPLE
            If DsF4.Tables("Cmu").Rows.Count > 0 Then
                Sbr.AppendLine("<div class='table-responsive'>")
                Sbr.AppendLine("<table class='table table-striped'>")
                Sbr.AppendLine("<tr><th colspan='4' class='bg-blue2 text-center'><b>Características multiple</b></th></tr>")
                Sbr.AppendLine("<tr>")
                Sbr.AppendLine(" <th>Caracteristica</th><th>Nombre</th><th>Valor</th><th>Descripción</th>")
                Sbr.AppendLine("</tr>")

                For Each row As Object In DsF4.Tables("Cmu").Rows

                    ' Multiple-characteristic rows follow the same four-column layout as
                    ' categories, using the Cmu fields.
                    GenHTML.HTML_Tbl_Det_Agr(Sbr, row, "",
                        {"Cmu", "NomCmu", "VlrCmu", "NomVlrCmu"},
                        {"", "", "", "", "", "", ""},
                        {"text-left", "text-left", "text-left", "text-left"}, False)
                Next

                Sbr.AppendLine("</table>")
                Sbr.AppendLine("</div>")
            Else
                Sbr.AppendLine(GenHTML.HTML_AlertWarn("No hay Características", ""))
            End If
        End If
        Sbr.AppendLine("</div>")

        '******************
        'Propiedades
        '******************
        Sbr.AppendLine("<div id='propiedades' class='tab-pane fade in'>")

        'Equivalentes
        If Not String.IsNullOrEmpty(Prd) Then

            ' From here TabPrd points to the Equ table instead of the product table, which is no
            ' longer needed past the stock tab.
            TabPrd = DsF4.Tables("Equ")
            Sbr.AppendLine("<div class='table-responsive'>")
            Sbr.AppendLine("<table class='table table-striped'>")

            Sbr.AppendLine("<tr><th colspan='4' class='bg-blue2 text-center'><b>Códigos Equivalentes</b></th></tr>")
            Sbr.AppendLine("<tr>")
            Sbr.AppendLine(" <th>U/M</th><th>Equivalencia</th><th>Tipo</th><th>Oringen</th>")
            Sbr.AppendLine("</tr>")

            ' Unlike the other blocks, the equivalents table is written even when Equ has no rows,
            ' leaving just its headers.
            For Each row As Object In TabPrd.Rows
                GenHTML.HTML_Tbl_Det_Agr(Sbr, row, "",
                    {"UmPrd", "Equ", "TipOri", "Ori"},
                    {"", "", "", ""},
                    {"text-left", "text-left", "text-left", "text-left"}, False)
            Next
            Sbr.AppendLine("</table>")
            Sbr.AppendLine("</div>")
        Else
            ' This warning appears only when no code was entered. With a code, an empty Equ table
            ' still produces the header-only table above.
            Sbr.AppendLine(GenHTML.HTML_AlertWarn("No hay Códigos equivalentes", ""))
        End If


        'DESCRIPCIONES
        If Not String.IsNullOrEmpty(Prd) Then

            ' Descriptions list the description type, language and text for each Dsc row.
            If DsF4.Tables("Dsc").Rows.Count > 0 Then

                Sbr.AppendLine("<div class='table-responsive'>")
                Sbr.AppendLine("<table class='table table-striped'>")
                Sbr.AppendLine("<tr><th colspan='4' class='bg-blue2 text-center'><b>Descripciones</b></th></tr>")
                Sbr.AppendLine("<tr>")
                Sbr.AppendLine(" <th>Tipo</th><th>Idioma</th><th>Descripción</th>")
                Sbr.AppendLine("</tr>")

                For Each row As Object In DsF4.Tables("Dsc").Rows

                    GenHTML.HTML_Tbl_Det_Agr(Sbr, row, "",
                        {"NomDscEtd", "NomIdm", "TxtDsc"},
                        {"", "", ""},
                        {"text-left", "text-left", "text-left"}, False)

                Next

                Sbr.AppendLine("</table>")
                Sbr.AppendLine("</div>")
            Else
                Sbr.AppendLine(GenHTML.HTML_AlertWarn("No hay descripciones", ""))
            End If

        End If

        Sbr.AppendLine("</div>")

        '******************
        'Estadística f4_Estd.asp
        '******************
        Sbr.AppendLine("<div id='estadisticas' class='tab-pane fade in'>")

        If Not String.IsNullOrEmpty(Prd) Then


            ' The purchase and sales document settings and the company list come from
            ' configuration. F4_LCiaAut is split on commas with no trimming, so "01,02" gives two
            ' entries while "01, 02" gives "01" and " 02".
            TabOpDoc_Cmp = r.CFG.F4_OpDoc_Cmp
            TabOpDoc_Vta = r.CFG.F4_OpDoc_Vta
            LCiaAut = r.CFG.F4_LCiaAut.Split(",")

            'ESTADISTICA
            FchI = Gen.FchPrmDiaMes_Obt(Now.Subtract(New TimeSpan(120, 0, 0, 0)))
            ' The period runs from FchI, derived by Gen.FchPrmDiaMes_Obt from the moment 120 days
            ' before now, up to the current time.
            FchF = Now
            ' Statistics use the session login branch and its currency MonSuc, along with both
            ' document settings, the company list and a False flag.
            TabEstd = DMWeb.DT_EstdObt(Prd, FchI, FchF, Ssn_Info.SucLog, MonSuc, TabOpDoc_Cmp, TabOpDoc_Vta, LCiaAut, False, ExcSys)

            If ExcSys IsNot Nothing Then
                Sbr.AppendLine(GenHTML.HTML_AlertErr(ExcSys, "F4_Estd"))
            Else

                ' TabEstd is checked for Nothing as well as for rows before the table is built.
                If TabEstd IsNot Nothing AndAlso TabEstd.Rows.Count > 0 Then

                    Sbr.AppendLine("<div class='table-responsive'>")
                    Sbr.AppendLine("<table class='table table-striped'>")

                    Sbr.AppendLine("<tr>")
                    ' The heading shows both ends of the period as MM-yyyy, with the login branch
                    ' between them.
                    Sbr.AppendFormat("<th class='bg-blue2'>{0:MM-yyyy}</th><th colspan='5' class='text-center bg-blue2'>Sucursal: {1}</th><th class='text-right bg-blue2'>{2:MM-yyyy}</th>", FchI, Ssn_Info.SucLog, FchF)
                    Sbr.AppendLine("</tr>")
                    Sbr.AppendLine("<tr>")
                    ' This row groups the next three columns under Compras and the last three
                    ' under Ventas, matching the field order in the rows below.
                    Sbr.AppendLine("<th>&nbsp;</th><th colspan='3' class='text-center bg-blue3'>Compras</th><th colspan='3' class='text-center bg-blue3'>Ventas</th>")
                    Sbr.AppendLine("</tr>")
                    Sbr.AppendLine("<tr>")
                    Sbr.AppendLine(" <th>Período</th><th class='text-right'>Cantidad</th><th class='text-right'>Precio</th><th class='text-right'>Importe</th><th class='text-right'>Cantidad</th><th class='text-right'>Precio</th><th class='text-right'>Importe</th>")

                    Sbr.AppendLine("</tr>")

                    For Each row As DataRow In TabEstd.Rows
                        ' Each row shows the accounting period, then the purchase and sales
                        ' quantity, price and amount. Quantities have no decimals and money has
                        ' two.
                        GenHTML.HTML_Tbl_Det_Agr(Sbr, row, "",
                            {"PerCtb", "CntCmp", "PrcCmp", "MntCmp", "CntVta", "PrcVta", "MntVta"},
                            {"", "#,##0", "#,##0.00", "#,##0.00", "#,##0", "#,##0.00", "#,##0.00"},
                            {"text-left", "text-right", "text-right", "text-right", "text-right", "text-right", "text-right"}, False)
                    Next

                    Sbr.AppendLine("</table>")
                    Sbr.AppendLine("</div>")
                Else
                    Sbr.AppendLine(GenHTML.HTML_AlertWarn("No se encontraron datos.", ""))
                End If
            End If

        End If

        Sbr.AppendLine("</div>")


        Sbr.AppendLine("</div>")
        Sbr.AppendLine("</div>")

        'Cerrar el form
        Sbr.AppendLine("</form>")
        Sbr.AppendLine("</div>")

        Sbr.AppendLine("</body>")
        Sbr.AppendLine("</html>")

        ' The whole page is sent in one gzipped write with status 200, and nothing reaches the
        ' response before this call.
        GenHTML.RspHTTP_Escr2GZip(Ctx, Sbr.ToString(), "text/html", HttpStatusCode.OK, True)
    End Sub

End Class
