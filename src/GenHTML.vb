Option Explicit On

Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text

''' <summary>
''' Builds the HTML fragments and whole pages that an HttpListener-based server sends back, and
''' writes them to the HTTP response. Report functions read DataSet or DataTable results and
''' assemble markup in a StringBuilder. They pass each detail row to one of the HTML_Tbl_Det_Agr
''' overloads and each group header or subtotal row to HTML_Tbl_Det_GrpEnc_Agr and
''' HTML_Tbl_Det_GrpPie_Agr. Charts are emitted as inline Chart.js script by HTML_ChartJS or
''' HTML_CslVtaSuc_Grf_Obt, after a canvas with the matching id has already been written to the
''' page. The collapse, dropdown and modal markup depends on the jQuery and Bootstrap references
''' that HTML_Enc puts in the head. The grouped reports walk rows in one pass, so their input must
''' arrive sorted by the grouping columns, and the RspHTTP_* routines encode text with the shared
''' EncRsp encoder, optionally compress it, then close the output stream.
''' </summary>
Module GenHTML

    ' Las respuestas van en el código de página ANSI de Windows (Latin-1); en Mono Encoding.Default es UTF-8 o ASCII
    Private ReadOnly EncRsp As Encoding = Encoding.GetEncoding(1252)

    ''' <summary>
    ''' HTML_Nav passes one of these IDs for each menu entry, together with the caller's IdxActive,
    ''' to HTML_LINav. Of these values it uses Inicio, Login, F4, CslRsmGrcl, CslVtaSuc, CslVtaCia,
    ''' CslExsSuc, VtaDiaPrd, VtaPerPrd and VtaPerSuc.
    ''' </summary>
    Public Enum MnuID As Integer
        Ninguno = 0
        Inicio = 1
        Cfg = 2
        Login = 3
        F4 = 4
        CtgPrd = 5
        CslDrct = 6
        CslExsSuc = 7
        CslRsmGrcl = 8
        CslVtaCia = 9
        CslVtaSuc = 10
        VtaDiaPrd = 11
        VtaPerPrd = 12
        VtaPerSuc = 13
    End Enum

    ''' <summary>
    ''' The exception message and stack trace are HTML-encoded, but Tit goes into the heading as raw
    ''' text and is also appended to "Err" to form the collapse id. With Tit "F2", the button
    ''' targets '#ErrF2' and the hidden trace div has id 'ErrF2', so each alert's "Más" button opens
    ''' only its own trace as long as titles on a page differ.
    ''' </summary>
    Public Function HTML_AlertErr(Ierr As Exception, Optional Tit As String = "") As String
        Dim Msg As StringBuilder = New StringBuilder

        Msg.AppendLine("<div class='alert alert-danger' role='alert'>")
        Msg.AppendFormat("<strong>{0}:</strong> {1}", Tit, WebUtility.HtmlEncode(Ierr.Message))
        Msg.AppendLine("<br/><br/>")
        ' The data-target selector here and the id on the next line must stay identical, because
        ' Bootstrap's collapse plugin finds the trace block through this selector.
        Msg.AppendLine("<button data-toggle='collapse' data-target='#Err" & Tit & "'>Más</button>")
        Msg.AppendLine("<div id='Err" & Tit & "' class='collapse'>")
        Msg.AppendFormat("{0}", WebUtility.HtmlEncode(Ierr.StackTrace))
        Msg.AppendLine("</div>")
        Msg.AppendLine("</div>")

        Return Msg.ToString
    End Function

    ''' <summary>
    ''' This alert, HTML_AlertSuccess and HTML_AlertWarn differ only in the Bootstrap context class.
    ''' Txt and Tit are inserted without encoding, so callers can pass markup. Tit is bold and
    ''' followed by a space, so with the default empty Tit the alert shows only Txt.
    ''' </summary>
    Public Function HTML_AlertPrimary(Txt As String, Optional Tit As String = "") As String
        Dim Msg As StringBuilder = New StringBuilder

        Msg.AppendLine("<div class='alert alert-secondary' role='alert'>")
        Msg.AppendFormat("<strong>{0}</strong> {1}", Tit, Txt)
        Msg.AppendLine("</div>")

        Return Msg.ToString
    End Function

    ''' <summary>
    ''' Same layout as HTML_AlertPrimary, with the green success styling.
    ''' </summary>
    Public Function HTML_AlertSuccess(Txt As String, Optional Tit As String = "") As String
        Dim Msg As StringBuilder = New StringBuilder

        Msg.AppendLine("<div class='alert alert-success' role='alert'>")
        Msg.AppendFormat("<strong>{0}</strong> {1}", Tit, Txt)
        Msg.AppendLine("</div>")

        Return Msg.ToString
    End Function

    ''' <summary>
    ''' Used by HTML_VD_CslMsa and HTML_VtaDiaPrdAgp2 to report an empty result set ("No hay
    ''' datos").
    ''' </summary>
    Public Function HTML_AlertWarn(Txt As String, Optional Tit As String = "") As String
        Dim Msg As StringBuilder = New StringBuilder

        Msg.AppendLine("<div class='alert alert-warning' role='alert'>")
        Msg.AppendFormat("<strong>{0}</strong> {1}", Tit, Txt)
        Msg.AppendLine("</div>")

        Return Msg.ToString
    End Function

    ''' <summary>
    ''' Genera un grafico utilizando la libreria ChartJS
    ''' </summary>
    Public Function HTML_ChartJS(NomChart As String, TipChart As String, arrLbls As ArrayList,
                                 arrVlr As ArrayList, arrBkClr As ArrayList,
                                 Tit As String, TitLbls As String, Optional IclJs As Boolean = True) As String


        ' arrLbls, arrVlr and arrBkClr are parallel lists, one label, value and colour per slice
        ' or bar, matched by index. The emitted script finds the canvas with
        ' document.getElementById(NomChart) as soon as the browser parses it, so every caller
        ' writes the canvas before appending this output.
        Dim strBdr As StringBuilder = New StringBuilder
        ' The result is placed between square brackets in the script below, so it must form the
        ' body of a JavaScript array literal.
        Dim LstLbls As String = Gen.ArrayTOLstStr(arrLbls, ", ", "'", "")
        ' Los montos llegan como texto de FmtMntMil (con separador de miles); el gráfico los necesita como números
        Dim Vlrs As New ArrayList(arrVlr.ToArray.Select(Function(Vlr) Decimal.Parse(CStr(Vlr), Globalization.CultureInfo.InvariantCulture)).ToArray)
        ' The "###0.00" pattern writes every value with two decimals and no grouping, so 1234.5
        ' goes into the script as 1234.50 and the browser sees a plain number.
        Dim LstVlrs As String = Gen.ArrayTOLstStr(Vlrs, ", ", "'", "###0.00")
        Dim LstBkCls As String = Gen.ArrayTOLstStr(arrBkClr, ", ", "'", "")

        With strBdr
            ' A page that shows two charts passes IclJs False for the second one, so the Chart.js
            ' bundle is loaded only once (HTML_CslRsmGrcl_Cmps does this).
            If IclJs Then
                .AppendLine(" <script src='www/js/Chart.bundle.min.js'></script>")
            End If
            .AppendLine("<script>")
            ' ctxMnt, arrLbl, arrVlr, arrBkClr and myChartMnt are page-level var declarations. A
            ' second chart on the same page redeclares them, which still works because each Chart
            ' reads these variables at the moment it is constructed.
            .AppendLine(String.Format("var ctxMnt = document.getElementById(""{0}"");", NomChart))
            .AppendLine(String.Format("var arrLbl = [{0}]", LstLbls))
            .AppendLine(String.Format("var arrVlr = [{0}]", LstVlrs))
            .AppendLine(String.Format("var arrBkClr =[{0}]", LstBkCls))
            .AppendLine(" var myChartMnt = new Chart(ctxMnt, {")
            .AppendLine(String.Format("    type: '{0}',", TipChart))
            .AppendLine("    data: {")
            .AppendLine("           labels: arrLbl,")
            .AppendLine("           datasets:")
            .AppendLine("            [{")
            ' TitLbls becomes the dataset label shown in the legend or tooltip, while Tit further
            ' down is the chart title shown above the chart.
            .AppendLine(String.Format("              label: '{0}', ", TitLbls))
            .AppendLine("               data: arrVlr, ")
            .AppendLine("               backgroundColor: arrBkClr")
            .AppendLine("            }]")
            .AppendLine("    },")
            .AppendLine("    options: {")
            .AppendLine("              title: {")
            .AppendLine("                      display: true,")
            .AppendLine(String.Format("                      text: '{0}'", Tit))
            .AppendLine("              }")
            ' Only bar charts get a y axis forced to start at zero, so small bars are not visually
            ' exaggerated. Pie charts have no axes, and the leading comma continues the options
            ' object right after title.
            If TipChart = "bar" Then
                .AppendLine("              , scales: {")
                .AppendLine("                       yAxes: [{")
                .AppendLine("                                ticks: {beginAtZero: true}")
                .AppendLine("                                }]")
                .AppendLine("                       }")
            End If

            ' This closes the options object whether or not the scales block was added.
            .AppendLine("              }")
            .AppendLine("   });")
            .AppendLine("</script>")
        End With


        Return strBdr.ToString

    End Function

    ''' <summary>
    ''' Builds the monthly summary dashboard for the month of Fch. It shows panels for sales,
    ''' purchases, receivables, payables and inventory, each read from row 0 of tables "Vtas",
    ''' "Cmps", "CxC", "CxP" and "Cst". Every amount goes through FmtMntMil with the same two
    ''' RsmGrcl_* settings from r.CFG and is followed by RsmGrcl_SmbPsn in brackets. The Detalle
    ''' buttons link to the detail routes handled by HTML_CslRsmGrcl_Vtas, _Cmps and _Cxp.
    ''' </summary>
    Public Function HTML_CslRsmGrcl(Ctx As HttpListenerContext, DS As DataSet, r As RutArg, LoginIfo As LoginInfo, Fch As Date) As String

        Dim DTCst As DataTable, DTCmp As DataTable, DTVta As DataTable, DTCxC As DataTable, DTCxP As DataTable
        Dim Enc As StringBuilder = New StringBuilder
        Dim RsmGrcl_CfdPsn As Integer, RsmGrcl_DivPsn As Integer, RsmGrcl_SmbPsn As String

        'Obtiene la ruta absoluta del bocado, y podria obtenerla de la estructura de session
        Dim strRutAbsBcd As String
        ' The base URL is rebuilt from the Host header of the current request, so the detail links
        ' point back to whatever host name the browser used. The scheme is always http.
        strRutAbsBcd = "http://" & Ctx.Request.UserHostName.ToString & "/"

        'Carga la configuracion
        DTCst = DS.Tables("Cst")
        ' The DataTableCollection indexer returns Nothing for an unknown name, so all five tables
        ' must be present in DS, even if empty, before the Rows.Count checks below run.
        DTCmp = DS.Tables("Cmps")
        DTVta = DS.Tables("Vtas")
        DTCxC = DS.Tables("CxC")
        DTCxP = DS.Tables("CxP")

        ' These three values are read once and reused for every amount on the page, so all panels
        ' and the difference line share the same scaling and the same bracketed suffix.
        RsmGrcl_CfdPsn = r.CFG.RsmGrcl_CfdPsn
        RsmGrcl_DivPsn = r.CFG.RsmGrcl_DivPsn
        RsmGrcl_SmbPsn = r.CFG.RsmGrcl_SmbPsn

        'Imprime los resultados 
        With Enc
            .AppendLine("<div class='container text-center'>")
            .AppendLine("<h1 class='page-header'>Resumen Gerencial DALRENIX/Pro</h1>")
            Dim Mes As Integer = Fch.Month
            .AppendLine(String.Format("<h2>{0} {1}</h2>", Gen.NomMes_Obt(Mes, False), Fch.Year))

            ' Montos de ventas y compras
            .AppendLine("<div class='row'>")

            ' Vta and Cmp start at 0 and their display strings start empty, so the difference line
            ' still renders when one table has no rows. For example, with sales of 1000 and no
            ' purchase rows, the line shows the formatted 1000, an empty middle term, and the
            ' formatted 1000 as the result.
            Dim Cmp As Decimal = 0, Vta As Decimal = 0
            Dim DscCmp As String = "", DscVta As String = ""

            ' Digita la venta
            .AppendLine("<div class='col-xs-12 col-md-6'>")

            .AppendLine("<div class='panel panel-primary'>")
            .AppendLine("<div class='panel-heading'>")
            .AppendLine("<h2>Ventas</h2>")
            .AppendLine("</div>")

            .AppendLine("<div class='panel-body'>")
            ' Only the first row is read. The table is expected to carry one aggregate row, and
            ' any further rows are ignored.
            If DTVta.Rows.Count > 0 Then
                Dim DRVta As DataRow = DTVta.Rows(0)
                ' CDec on a DBNull value throws InvalidCastException, so the aggregate column must
                ' not be null.
                Vta = CDec(DRVta("Vtas"))
                DscVta = FmtMntMil(Vta, RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                ' Builds the panel heading: the currency symbol from the row's SmbMon column in
                ' small text, the scaled amount, then the configured suffix in brackets.
                Dim Prev As String = String.Format("{0}", String.Format("<h1><span class='small'>{0}</span> ",
                                                                     DRVta("SmbMon"))) &
                    String.Format("{0} <span class='small'>[{1}]</span> </h1>", DscVta, RsmGrcl_SmbPsn)
                .AppendLine(String.Format("<div class='text-center text100'>{0}</div>", Prev))
            Else
                .AppendLine("<div class='text-center text100'><h1>No hay datos</h1></div>")
            End If
            .AppendLine("</div>")
            .AppendLine("<div class='panel-footer'>")
            .AppendLine("<div class='text-right'>")
            ' The link is absolute, built from strRutAbsBcd, and leads to the sales detail route.
            .AppendLine(String.Format("<a href ='{0}CslRsmGrclVta' class='btn btn-default'>Detalle</a></div>", strRutAbsBcd))
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")

            ' Digita la compra
            .AppendLine("<div class='col-xs-12 col-md-6'>")

            .AppendLine("<div class='panel panel-primary'>")
            .AppendLine("<div class='panel-heading'>")
            .AppendLine("<h2>Compras</h2>")
            .AppendLine("</div>")

            .AppendLine("<div class='panel-body'>")
            If DTCmp.Rows.Count > 0 Then
                Dim Prev As String
                Dim DRCmp As DataRow = DTCmp.Rows(0)
                Cmp = CDec(DRCmp("Cmps"))
                DscCmp = FmtMntMil(Cmp, RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                Prev = String.Format("<h1><span class='small'>{0}</span> {1} <span class='small'>[{2}]</span></h1>",
                                             DRCmp("SmbMon"), DscCmp, RsmGrcl_SmbPsn)
                .AppendLine(String.Format("<div class='text-center text100'>{0}</div>", Prev))

            Else
                .AppendLine("<div class='text-center text100'><h1>No hay datos</h1></div>")
            End If
            .AppendLine("</div>")
            .AppendLine("<div class='panel-footer'>")
            .AppendLine("<div class='text-right'>")
            .AppendLine(String.Format("<a href ='{0}CslRsmGrclCmp' class='btn btn-default'>Detalle</a></div>", strRutAbsBcd))
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            ' The difference is taken from the raw decimals and then formatted, not from the
            ' display strings. With Vta 1500 and Cmp 400, the third value is FmtMntMil(1100, ...).
            .AppendLine(String.Format("<h3>{0} - {1} = {2} <span class='small'>[{3}]</span></h3>",
                                      DscVta, DscCmp, FmtMntMil(Vta - Cmp, RsmGrcl_DivPsn, RsmGrcl_CfdPsn), RsmGrcl_SmbPsn))
            .AppendLine("<hr/>")

            'Cuentas por cobrar y pagar
            .AppendLine("<div class='row'>")

            ' Detalle de cxc
            .AppendLine("<div class='col-xs-12 col-md-6'>")
            .AppendLine("<div class='panel panel-primary'>")
            .AppendLine("<div class='panel-heading'>")
            .AppendLine("<h2>CxC</h2>")
            .AppendLine("</div>")
            .AppendLine("<div class='panel-body'>")
            ' Receivables and payables both read the balance from column "Sld" and the currency
            ' symbol from "SmbMon" in their first row.
            If DTCxC.Rows.Count > 0 Then
                Dim DRCxC As DataRow = DTCxC.Rows(0)
                Dim DscCxC As String = FmtMntMil(CDec(DRCxC("Sld")), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                Dim Prev As String = String.Format("<h1><span class='small'>{0}</span> {1} <span class='small'>[{2}]</span> </h1>",
                                                            DRCxC("SmbMon"), DscCxC, RsmGrcl_SmbPsn)
                .AppendLine(String.Format("<div class='text-center text100'>{0}</div>", Prev))
            Else
                .AppendLine("<div class='text-center'><h1>No hay datos</h1></div>")
            End If
            .AppendLine("</div>")
            .AppendLine("<div class='panel-footer'>")
            .AppendLine("<div class='text-right'><a href='#' class='btn btn-default'>...</a></div>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("<div class='col-xs-12 col-md-6'>")
            .AppendLine("<div class='panel panel-primary'>")
            .AppendLine("<div class='panel-heading'>")
            .AppendLine("<h2>CxP</h2>")
            .AppendLine("</div>")
            .AppendLine("<div class='panel-body'>")
            If DTCxP.Rows.Count > 0 Then
                Dim DRCxP As DataRow = DTCxP.Rows(0)
                Dim DscCxP As String = FmtMntMil(CDec(DRCxP("Sld")), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                Dim Prev As String = String.Format("<h1><span class='small'>{0}</span> {1} <span class='small'>[{2}]</span> </h1>",
                                                            DRCxP("SmbMon"), DscCxP, RsmGrcl_SmbPsn)
                .AppendLine(String.Format("<div class='text-center text100'><h1>{0}</h1></div>", Prev))
            Else
                .AppendLine("<div class='text-center'><h1>No hay datos</h1></div>")
            End If
            .AppendLine("</div>")
            .AppendLine("<div class='panel-footer'>")
            .AppendLine("<div class='text-right'>")
            ' Only the payables panel has a working detail link; the receivables and inventory
            ' footers use '#'.
            .AppendLine(String.Format("<a href ='{0}CslRsmGrclCxp' class='btn btn-default'>Detalle</a></div>", strRutAbsBcd))
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")

            .AppendLine("<div class='row'>")

            ' Valor del Inventario
            .AppendLine("</div>")
            .AppendLine("<div class='col-xs-12 col-md-6'>")
            .AppendLine("<div class='panel panel-primary'>")
            .AppendLine("<div class='panel-heading'>")
            .AppendLine("<h2>Inventario</h2>")
            .AppendLine("</div>")

            .AppendLine("<div class='panel-body'>")
            ' The inventory value comes from column "Cst" of table "Cst". No currency symbol is
            ' read for it, so only the bracketed suffix follows the amount.
            If DTCst.Rows.Count > 0 Then
                Dim DscCst As String = FmtMntMil(CDec(DTCst.Rows(0)("Cst")), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                .AppendLine(String.Format("<div class='text-center text100'><h1>{0}  <span class='small'>[{1}]</span> </h1></div>",
                                          DscCst, RsmGrcl_SmbPsn))
            Else
                .AppendLine("<div class='text-center'><h1>No hay datos</h1></div>")
            End If
            .AppendLine("</div>")
            .AppendLine("<div class='panel-footer'>")
            .AppendLine("<div class='text-right'><a href='#' class='btn btn-default'>...</a></div>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")
        End With

        Return Enc.ToString

    End Function

    ''' <summary>
    ''' Lists payables per supplier from table "CxP": overdue balance, balance not yet due, and
    ''' total. The same rows also fill three parallel lists that HTML_ChartJS turns into a pie chart
    ''' of totals on the canvas written below the table.
    ''' </summary>
    Public Function HTML_CslRsmGrcl_Cxp(Ctx As HttpListenerContext, DS As DataSet, r As RutArg, LoginIfo As LoginInfo) As String

        Dim DTCxP As DataTable
        Dim arrBkCls As New ArrayList, arrLbls As New ArrayList, arrVlr As New ArrayList
        Dim arrLbl As New ArrayList, arrVlrCmp As New ArrayList, arrVlrVta As New ArrayList
        Dim Enc As StringBuilder = New StringBuilder
        Dim RsmGrcl_CfdPsn As Integer, RsmGrcl_DivPsn As Integer, RsmGrcl_SmbPsn As String

        RsmGrcl_CfdPsn = r.CFG.RsmGrcl_CfdPsn
        RsmGrcl_DivPsn = r.CFG.RsmGrcl_DivPsn
        RsmGrcl_SmbPsn = r.CFG.RsmGrcl_SmbPsn

        'Carga la configuracion
        DTCxP = DS.Tables("CxP")

        With Enc
            .AppendLine("<div class='container text-center'>")
            .AppendLine("<div class='row'>")
            .AppendLine("<div class='col-xs-12 col-md-offset-2 col-md-8'>")
            .AppendLine("<h1 class='page-header'>Detalle de cuentas por pagar</h1>")
            .AppendLine("<table class='table table-hover table-striped' id='CslDetCmp'>")
            .AppendLine("<tr>")
            .AppendLine(String.Format("<th class='text-center'>Proveedor</th><th class='text-right'>Vencido</th><th class='text-right'>x Vencer</th><th class='text-right'>Monto [{0}] Bs</th>", RsmGrcl_SmbPsn))
            .AppendLine("</tr>")

            ' With no rows, the table keeps only its header, and the chart receives three empty
            ' lists.
            If DTCxP.Rows.Count > 0 Then
                For Each DRCxP As DataRow In DTCxP.Rows
                    ' The supplier text combines columns Pvd and NomPvd through Gen.Etd_Edt. The
                    ' same string becomes the chart label, so the table and the chart legend show
                    ' identical names.
                    Dim strPvd As String = Gen.Etd_Edt(CStr(DRCxP("Pvd")), CStr(DRCxP("NomPvd")), True)
                    ' Each amount column goes through Gen.FmtMntMil with the RsmGrcl_* settings,
                    ' so the table matches the figures on the summary page.
                    Dim strVnc As String = Gen.FmtMntMil(DRCxP("SldVncd"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                    Dim strPndVnc As String = Gen.FmtMntMil(DRCxP("SldxVnc"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                    Dim strTotal As String = Gen.FmtMntMil(DRCxP("TotalCxP"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                    .AppendLine("<tr>")
                    .AppendLine(String.Format("<td class='text-left'>{0}</td>", strPvd))
                    .AppendLine(String.Format("<td class='text-right'>{0}</td>", strVnc))
                    .AppendLine(String.Format("<td class='text-right'>{0}</td>", strPndVnc))
                    .AppendLine(String.Format("<td class='text-right'>{0}</td>", strTotal))
                    .AppendLine("</tr>")

                    arrLbls.Add(String.Format("{0}", strPvd))
                    ' Label, colour and value are appended together in each pass, keeping the
                    ' three lists aligned by index as HTML_ChartJS requires.
                    arrBkCls.Add(Gen.HTML_RGBRdm_Obt("0.5"))
                    ' The chart value is the formatted text, not the raw number. HTML_ChartJS
                    ' parses it back with the invariant culture, so a format it cannot read stops
                    ' the chart from being generated.
                    arrVlr.Add(Gen.FmtMntMil(DRCxP("TotalCxP"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn))
                Next
            End If
            .AppendLine("</table>")
            .AppendLine("</div>")
            .AppendLine("</div>")

            .AppendLine("<div class='row'>")
            .AppendLine("<div class='col-xs-12 col-md-12'>")
            .AppendLine("<canvas id='dalrenixCxP'></canvas>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")

            ' The canvas id passed here matches the canvas element appended just above, which the
            ' generated script looks up by id.
            .Append(HTML_ChartJS("dalrenixCxP", "pie", arrLbls, arrVlr, arrBkCls, "Cuentas por pagar", "En Montos"))

        End With

        Return Enc.ToString
    End Function

    ''' <summary>
    ''' Mirror of HTML_CslRsmGrcl_Cxp for receivables. It reads table "CxC" with columns Clt,
    ''' NomClt, SldVncd, SldxVnc and TotalCxC and draws the totals as a pie chart on its own canvas.
    ''' </summary>
    Public Function HTML_CslRsmGrcl_CxC(Ctx As HttpListenerContext, DS As DataSet, r As RutArg, LoginIfo As LoginInfo) As String

        Dim DTCxC As DataTable
        Dim arrBkCls As New ArrayList, arrLbls As New ArrayList, arrVlr As New ArrayList
        Dim arrLbl As New ArrayList, arrVlrCmp As New ArrayList, arrVlrVta As New ArrayList
        Dim Enc As StringBuilder = New StringBuilder
        Dim RsmGrcl_CfdPsn As Integer, RsmGrcl_DivPsn As Integer, RsmGrcl_SmbPsn As String

        RsmGrcl_CfdPsn = r.CFG.RsmGrcl_CfdPsn
        RsmGrcl_DivPsn = r.CFG.RsmGrcl_DivPsn
        RsmGrcl_SmbPsn = r.CFG.RsmGrcl_SmbPsn

        'Carga la configuracion
        DTCxC = DS.Tables("CxC")

        With Enc
            .AppendLine("<div class='container text-center'>")
            .AppendLine("<div class='row'>")
            .AppendLine("<div class='col-xs-12 col-md-offset-2 col-md-8'>")
            .AppendLine("<h1 class='page-header'>Detalle de cuentas por cobrar</h1>")
            .AppendLine("<table class='table table-hover table-striped' id='CslDetCxC'>")
            .AppendLine("<tr>")
            .AppendLine(String.Format("<th class='text-center'>Cliente</th><th class='text-right'>Vencido</th><th class='text-right'>x Vencer</th><th class='text-right'>Monto [{0}] Bs</th>", RsmGrcl_SmbPsn))
            .AppendLine("</tr>")

            If DTCxC.Rows.Count > 0 Then
                For Each DRCxC As DataRow In DTCxC.Rows
                    ' Customer code and name are merged by Gen.Etd_Edt exactly as supplier data is
                    ' on the payables page.
                    Dim strClt As String = Gen.Etd_Edt(CStr(DRCxC("Clt")), CStr(DRCxC("NomClt")), True)
                    Dim strVnc As String = Gen.FmtMntMil(DRCxC("SldVncd"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                    Dim strPndVnc As String = Gen.FmtMntMil(DRCxC("SldxVnc"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                    Dim strTotal As String = Gen.FmtMntMil(DRCxC("TotalCxC"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                    .AppendLine("<tr>")
                    .AppendLine(String.Format("<td class='text-left'>{0}</td>", strClt))
                    .AppendLine(String.Format("<td class='text-right'>{0}</td>", strVnc))
                    .AppendLine(String.Format("<td class='text-right'>{0}</td>", strPndVnc))
                    .AppendLine(String.Format("<td class='text-right'>{0}</td>", strTotal))
                    .AppendLine("</tr>")

                    arrLbls.Add(String.Format("{0}", strClt))
                    arrBkCls.Add(Gen.HTML_RGBRdm_Obt("0.5"))
                    ' The value is added in the same pass as its label and colour, so the lists
                    ' stay index-aligned for the pie chart.
                    arrVlr.Add(Gen.FmtMntMil(DRCxC("TotalCxC"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn))
                Next
            End If

            .AppendLine("</table>")
            .AppendLine("</div>")
            .AppendLine("</div>")

            .AppendLine("<div class='row'>")
            .AppendLine("<div class='col-xs-12 col-md-12'>")
            .AppendLine("<canvas id='dalrenixCxC'></canvas>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")

            .Append(HTML_ChartJS("dalrenixCxC", "pie", arrLbls, arrVlr, arrBkCls, "Cuentas por cobrar", "En Montos"))

        End With

        Return Enc.ToString
    End Function

    ''' <summary>
    ''' Shows daily purchases from table "Dia" (FchDoc, MntCmp), followed by bold monthly totals
    ''' from table "Mes" (AnoMes, MntCmp), in one table. It then adds two bar charts, one for days
    ''' and one for months.
    ''' </summary>
    Public Function HTML_CslRsmGrcl_Cmps(Ctx As HttpListenerContext, DS As DataSet, r As RutArg, LoginIfo As LoginInfo, Fch As Date) As String

        Dim DTDia As DataTable, DTMes As DataTable
        Dim arrBkCls As New ArrayList, arrLbls As New ArrayList, arrVlr As New ArrayList
        Dim arrLblMes As New ArrayList, arrVlrMes As New ArrayList, arrBkClsMes As New ArrayList
        Dim Enc As StringBuilder = New StringBuilder
        Dim RsmGrcl_CfdPsn As Integer, RsmGrcl_DivPsn As Integer, RsmGrcl_SmbPsn As String
        'Variables para el arma tabla
        Dim FchCmps As Date

        ' carga variables de rango
        Dim FchDes As Date = Gen.FchPrmDiaMes_Obt(Fch)
        Dim FchHas As Date = Gen.FchUltDiaMes_Obt(Fch)

        'Carga la dataTable
        DTDia = DS.Tables("Dia")
        DTMes = DS.Tables("Mes")

        'Carga la configuracion
        RsmGrcl_CfdPsn = r.CFG.RsmGrcl_CfdPsn
        RsmGrcl_DivPsn = r.CFG.RsmGrcl_DivPsn
        RsmGrcl_SmbPsn = r.CFG.RsmGrcl_SmbPsn

        With Enc
            .AppendLine("<div class='container text-center'>")
            .AppendLine("<div class='row'>")
            .AppendLine("<div class='col-xs-12 col-md-offset-2 col-md-8'>")
            .AppendLine("<h1 class='page-header'>Detalle de compras</h1>")
            .AppendLine(String.Format("<h4>Desde {0:dd/MM/yyyy} a {1:dd/MM/yyyy}</h4>", FchDes, FchHas))
            .AppendLine("<table class='table table-hover table-striped' id='CslDetCmp'>")

            'Imprimo la cabecera de la tabla
            .AppendLine("<tr>")
            .AppendLine(String.Format("<th class='text-center'>Fecha</th><th class='text-right'>Monto [{0}] Bs</th>", RsmGrcl_SmbPsn))
            .AppendLine("</tr>")
            'Imprimo los datos
            If DTDia.Rows.Count > 0 Then

                ' Each day row is written to the table first and then added to the chart lists.
                For Each Fila As DataRow In DTDia.Rows
                    'para el Body tabla
                    FchCmps = CDate(Fila("FchDoc"))
                    Dim MntCmp As String = Gen.FmtMntMil(Fila("MntCmp"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                    .AppendLine("<tr>")
                    .AppendLine(String.Format("<td class='text-center'>{0:dd/MM/yyyy}</td><td class='text-right'>{1}</td>", FchCmps, MntCmp))
                    .AppendLine("</tr>")

                    'para la leyenda del diagrama
                    For Each Col As DataColumn In Fila.Table.Columns
                        If Col.ColumnName = "FchDoc" Then
                            ' Insert(0) reverses row order. Rows for days 02 and 01 arrive as
                            ' labels ['01/..', '02/..'], so if the query returns days newest
                            ' first, the chart reads oldest to newest.
                            arrLbls.Insert(0, String.Format("{0:dd/MM}", FchCmps))
                            ' Colours are appended rather than inserted, which does not matter
                            ' because every bar gets the same colour.
                            arrBkCls.Add("yellow")
                        Else
                            arrVlr.Insert(0, Gen.FmtMntMil(Fila("MntCmp"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn))
                        End If
                    Next
                Next
            End If

            'Meses
            If DTMes.Rows.Count > 0 Then
                For Each Fila As DataRow In DTMes.Rows
                    'para el Body tabla
                    Dim AnoMes As String
                    AnoMes = Gen.AnoMes_Edt(CStr(Fila("AnoMes")), " ")
                    Dim MntCmp As String = Gen.FmtMntMil(Fila("MntCmp"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                    .AppendLine("<tr>")
                    .AppendLine(String.Format("<td class='text-center'><b>{0}</b></td><td class='text-right'><b>{1}</b></td>", AnoMes, MntCmp))
                    .AppendLine("</tr>")

                    'para la leyenda del diagrama
                    For Each Col As DataColumn In Fila.Table.Columns
                        If Col.ColumnName = "AnoMes" Then
                            ' Month labels go through Gen.AnoMes_Edt with a space separator, the
                            ' same editing used for the bold table rows, so chart labels and table
                            ' rows match.
                            arrLblMes.Insert(0, Gen.AnoMes_Edt(CStr(Fila(Col.ColumnName)), " "))
                            arrBkClsMes.Add("red")
                        Else
                            arrVlrMes.Insert(0, Gen.FmtMntMil(Fila("MntCmp"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn))
                        End If
                    Next
                Next
            End If
            .AppendLine("</table>")
            .AppendLine("</div>")
            .AppendLine("</div>")

            .AppendLine("<div class='row'>")
            .AppendLine("<div class='col-xs-12 col-md-6'>")
            .AppendLine("<canvas id='dalrenixCmps'></canvas>")
            .AppendLine("</div>")
            .AppendLine("<div class='col-xs-12 col-md-6'>")
            .AppendLine("<canvas id='dalrenixCmpsMes'></canvas>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")

            ' The first chart loads the Chart.js bundle.
            .Append(HTML_ChartJS("dalrenixCmps", "bar", arrLbls, arrVlr, arrBkCls, "Compras Diarias", "En Montos"))
            ' The second chart passes IclJs False because the bundle script was already emitted by
            ' the call above.
            .Append(HTML_ChartJS("dalrenixCmpsMes", "bar", arrLblMes, arrVlrMes, arrBkClsMes, "Copras Mesuales", "En Montos", False))

        End With

        Return Enc.ToString
    End Function

    ''' <summary>
    ''' Same structure as HTML_CslRsmGrcl_Cmps, using the MntVta column and sales titles. The day
    ''' chart and month chart each go to their own canvas.
    ''' </summary>
    Public Function HTML_CslRsmGrcl_Vtas(Ctx As HttpListenerContext, DS As DataSet, r As RutArg, LoginIfo As LoginInfo, Fch As Date) As String

        Dim DTDia As DataTable, DTMes As DataTable
        Dim arrBkCls As New ArrayList, arrLbls As New ArrayList, arrVlr As New ArrayList
        Dim arrLblMes As New ArrayList, arrVlrMes As New ArrayList, arrBkClsMes As New ArrayList
        Dim Enc As StringBuilder = New StringBuilder
        Dim RsmGrcl_CfdPsn As Integer, RsmGrcl_DivPsn As Integer, RsmGrcl_SmbPsn As String
        'Variables para el arma tabla
        Dim FchVntas As Date

        ' carga variables de rango
        Dim FchDes As Date = Gen.FchPrmDiaMes_Obt(Fch)
        Dim FchHas As Date = Gen.FchUltDiaMes_Obt(Fch)

        'Carga la dataTable
        DTDia = DS.Tables("Dia")
        DTMes = DS.Tables("Mes")

        'Carga la configuracion
        RsmGrcl_CfdPsn = r.CFG.RsmGrcl_CfdPsn
        RsmGrcl_DivPsn = r.CFG.RsmGrcl_DivPsn
        RsmGrcl_SmbPsn = r.CFG.RsmGrcl_SmbPsn

        With Enc
            .AppendLine("<div class='container text-center'>")
            .AppendLine("<div class='row'>")
            .AppendLine("<div class='col-xs-12 col-md-offset-2 col-md-8'>")
            .AppendLine("<h1 class='page-header'>Detalle de ventas</h1>")
            .AppendLine(String.Format("<h4>Desde {0:dd/MM/yyyy} a {1:dd/MM/yyyy}</h4>", FchDes, FchHas))
            .AppendLine("<table class='table table-hover table-striped' id='CslDetVta'>")

            'Imprimo la cabecera de la tabla
            .AppendLine("<tr>")
            .AppendLine(String.Format("<th class='text-center'>Fecha</th><th class='text-right'>Monto [{0}] Bs</th>", RsmGrcl_SmbPsn))
            .AppendLine("</tr>")
            'Imprimo los datos
            If DTDia.Rows.Count > 0 Then

                For Each Fila As DataRow In DTDia.Rows
                    'para el Body tabla
                    FchVntas = CDate(Fila("FchDoc"))
                    Dim MntVta As String = Gen.FmtMntMil(Fila("MntVta"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                    .AppendLine("<tr>")
                    .AppendLine(String.Format("<td class='text-center'>{0:dd/MM/yyyy}</td><td class='text-right'>{1}</td>", FchVntas, MntVta))
                    .AppendLine("</tr>")

                    'para la leyenda del diagrama
                    For Each Col As DataColumn In Fila.Table.Columns
                        If Col.ColumnName = "FchDoc" Then
                            arrLbls.Insert(0, String.Format("{0:dd/MM}", FchVntas))
                            arrBkCls.Add("yellow")
                        Else
                            arrVlr.Insert(0, Gen.FmtMntMil(Fila("MntVta"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn))
                        End If
                    Next
                Next
            End If

            'Meses
            If DTMes.Rows.Count > 0 Then
                For Each Fila As DataRow In DTMes.Rows
                    'para el Body tabla
                    Dim AnoMes As String
                    AnoMes = Gen.AnoMes_Edt(CStr(Fila("AnoMes")), " ")
                    Dim MntVta As String = Gen.FmtMntMil(Fila("MntVta"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn)
                    .AppendLine("<tr>")
                    .AppendLine(String.Format("<td class='text-center'><b>{0}</b></td><td class='text-right'><b>{1}</b></td>", AnoMes, MntVta))
                    .AppendLine("</tr>")

                    'para la leyenda del diagrama
                    For Each Col As DataColumn In Fila.Table.Columns
                        If Col.ColumnName = "AnoMes" Then
                            arrLblMes.Insert(0, Gen.AnoMes_Edt(CStr(Fila(Col.ColumnName)), " "))
                            arrBkClsMes.Add("red")
                        Else
                            arrVlrMes.Insert(0, Gen.FmtMntMil(Fila("MntVta"), RsmGrcl_DivPsn, RsmGrcl_CfdPsn))
                        End If
                    Next
                Next
            End If

            .AppendLine("</table>")
            .AppendLine("</div>")
            .AppendLine("</div>")

            .AppendLine("<div class='row'>")
            .AppendLine("<div class='col-xs-12 col-md-6'>")
            .AppendLine("<canvas id='dalrenixVtas'></canvas>")
            .AppendLine("</div>")
            .AppendLine("<div class='col-xs-12 col-md-6'>")
            .AppendLine("<canvas id='dalrenixVtasMes'></canvas>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</div>")

            ' Both sales charts use the default IclJs, so each call writes its own script tag for
            ' the bundle.
            .Append(HTML_ChartJS("dalrenixVtas", "bar", arrLbls, arrVlr, arrBkCls, "Ventas Diarias", "En Montos"))
            .Append(HTML_ChartJS("dalrenixVtasMes", "bar", arrLblMes, arrVlrMes, arrBkClsMes, "Ventas Mesuales", "En Montos"))
        End With

        Return Enc.ToString
    End Function

    ''' <summary>
    ''' Shows stock by branch from table "IvnAlm". Four fixed product columns (Prd, DscPrd, UmPsn,
    ''' NomUm) are followed by one column per branch. Rows go through the colour-aware
    ''' HTML_Tbl_Det_Agr overload, and a product code is blanked when it repeats the code of the
    ''' previous row.
    ''' </summary>
    Public Function HTML_CslExsSuc(Ctx As HttpListenerContext, DS As DataSet) As String

        Dim Enc As StringBuilder = New StringBuilder

        Dim strEnc As String
        Dim DTIvnAlm As DataTable

        'Carga la dataTable
        Dim htmPrcFmt As New List(Of String)
        Dim htmTdBkClrDes As New List(Of String)
        Dim i As Integer


        DTIvnAlm = DS.Tables("IvnAlm")

        With Enc
            ' Everything below, including the table, is written only when there are rows;
            ' otherwise a short "No hay datos" paragraph takes its place.
            If DTIvnAlm.Rows.Count > 0 Then

                .AppendLine("<div class='table-responsive'>")
                .AppendLine("<table class='table table-hover table-striped' id='CslExsSuc'>")

                'arrays para guardar los valores de las columnas
                Dim htmTblCol As New List(Of String)
                Dim htmTblFmt As New List(Of String)
                Dim htmTblAln As New List(Of String)
                ' The leading empty entry shifts the colours by one, so htmTdBkClrDes ends up with
                ' Columns.Count + 1 entries. HTML_Tbl_Det_Agr indexes it by a column's position i
                ' in Cams, which therefore never runs past the end. For example, the fifth column
                ' (i = 4) gets htmPrcFmt(3).
                htmTdBkClrDes.Add("")

                ' One colour is produced for every column, including the text columns.
                ' String-typed cells never use their colour, because only non-string cells get a
                ' background in HTML_Tbl_Det_Agr.
                For i = 0 To DTIvnAlm.Columns.Count - 1
                    htmPrcFmt.Add(Gen.HTML_RGBRdm_Obt("0.5"))
                    htmTdBkClrDes.Add(htmPrcFmt(i))
                Next

                .AppendLine("<div class='container-fluid text-center'>")
                .AppendLine("<div class='row'>")
                .AppendLine("<div class='col-xs-12 col-md-12'>")
                .AppendLine("<h1>Existencia por Sucursal</h1>")

                ' The header starts with the four fixed product headings, and a heading is
                ' appended for each branch column in the loop below.
                strEnc = "<th class='text-left'>Producto</th>"
                strEnc &= "<th class='text-left'>Descripción</th>"
                strEnc &= "<th class='text-left'>U/M</th>"
                strEnc &= "<th class='text-left'>Nombre U/M</th>"

                For Each col As DataColumn In DTIvnAlm.Columns
                    Dim nomColunma As String = col.ColumnName
                    Select Case nomColunma
                        ' The four product columns are listed with an empty format and left
                        ' alignment, in the same order as the table, so they become the first four
                        ' cells of each row.
                        Case "Prd", "DscPrd", "UmPsn", "NomUm"
                            htmTblCol.Add(col.ColumnName)
                            htmTblFmt.Add("")
                            htmTblAln.Add("text-left")
                        Case Else
                            ' Substring(4) drops a four-character prefix from the branch column
                            ' name, so a column named 'Abc_Norte' is headed 'Norte'. A column name
                            ' shorter than four characters throws ArgumentOutOfRangeException.
                            Dim nomSuc As String = col.ColumnName.Substring(4)
                            strEnc &= "<th class='text-left'>" & nomSuc & "</th>"
                            htmTblCol.Add(col.ColumnName)
                            ' Branch quantities use the "#,##0" format, shown as whole numbers
                            ' with grouping, right-aligned.
                            htmTblFmt.Add("#,##0")
                            htmTblAln.Add("text-right")
                    End Select

                Next

                .AppendLine(strEnc)

                Dim etp As String = ""
                Dim etd As String = ""

                ' etd holds the previous row's product code. EsBlnCod is True when the current Prd
                ' equals it, so the Prd cell is left empty on repeated codes. Rows A, A, B print
                ' A, blank, B, which only groups correctly when rows are sorted by Prd.
                For Each fila As DataRow In DTIvnAlm.Rows
                    etp = CStr(fila("Prd"))

                    HTML_Tbl_Det_Agr(Enc, fila, "", htmTblCol.ToArray, htmTblFmt.ToArray, htmTblAln.ToArray, htmTdBkClrDes.ToArray, False, False, etp = etd, 1)
                    etd = etp

                Next
                .Append("</table>")
                .AppendLine("</div>")

            Else
                .AppendLine("<p>No hay datos</p>")
            End If
            ' These closing tags end the page that the caller opened, so the caller must already
            ' have emitted the html and body start tags (for example through HTML_Enc).
            .AppendLine("</div>")
            .AppendLine("</body>")
            .AppendLine("</html>")
        End With

        Return Enc.ToString

    End Function

    ''' <summary>
    ''' Shows sales by company. Day rows from table "Dia" and month rows from table "Mes" share one
    ''' table. Day rows carry the classes "Dia collapse in", so the Fecha header cell shows or hides
    ''' them all. Each company has a column prefixed Cnt (units) and/or one prefixed Mnt (amount).
    ''' SelCntMnt 1 labels each company column UND, 2 labels it Bs, and 3 gives each company two
    ''' sub-columns, UND and Bs.
    ''' </summary>
    Public Function HTML_CslVtaCia(Context As HttpListenerContext, DS As DataSet,
                                    ByVal SelCntMnt As Integer, ByVal ExpMntMil As Boolean, CntDec As Integer,
                                    ByVal FchDes As Date, ByVal FchHas As Date) As String

        Dim DTDat As New DataTable, DTMnt As New DataTable
        Dim strEnc As String = "", strDscEnc As String = "", strFmtEnc As String = "", strExpEnc As String = ""
        Dim Enc As StringBuilder = New StringBuilder
        Dim arrLbls As New ArrayList
        Dim htmPrcFmt As New List(Of String)

        'obtine ds
        DTDat = DS.Tables("Dia")
        DTMnt = DS.Tables("Mes")

        ' The table is built when either table has rows, so both "Dia" and "Mes" must exist in DS.
        If DTDat.Rows.Count > 0 Or DTMnt.Rows.Count > 0 Then
            Dim htmTblColDia As New List(Of String)
            Dim htmTblFmtDia As New List(Of String)
            Dim htmTblAlnDia As New List(Of String)
            Dim htmTblCol As New List(Of String)
            Dim htmTblFmt As New List(Of String)
            Dim htmTblAln As New List(Of String)
            Dim htmTblBkClr As New List(Of String)
            htmTblBkClr.Add("")

            Dim i As Integer

            ' A second copy of each colour is added in mode 3 so that a company's Cnt and Mnt
            ' cells share one colour. With Mes columns AnoMes, Cnt_A and Mnt_A in mode 3,
            ' htmTblBkClr becomes ["", c0, c0, c1, c1, c2, c2], and Cnt_A (i = 1) and Mnt_A (i =
            ' 2) both get c0, the same colour as company A's header.
            For i = 0 To DTMnt.Columns.Count - 1
                htmPrcFmt.Add(Gen.HTML_RGBRdm_Obt("0.5"))
                htmTblBkClr.Add(htmPrcFmt(i))
                If SelCntMnt = "3" Then
                    htmTblBkClr.Add(htmPrcFmt(i))
                End If
            Next

            ' strFmtEnc is the first header row (company names), strEnc the second (Fecha plus
            ' UND/Bs labels), and strDscEnc and strExpEnc are the same two rows as tab-separated
            ' text.
            strFmtEnc = "<th class='text-center'>&nbsp;</th>"
            strDscEnc = vbTab
            ' data-target '.Dia' makes Bootstrap collapse toggle every day row at once, since each
            ' one carries the class Dia.
            strEnc = "<th class='text-left hand' id='fch-toggle' data-toggle='collapse' data-target='.Dia'><a herf='#'><span class='glyphicon glyphicon-plus'></span> Fecha</a></th>"
            strExpEnc = "Fecha" & vbTab


            Enc.AppendLine("<div class='container-fluid text-center'>")
            Enc.AppendLine("<div class='row'>")
            Enc.AppendLine("<div class='col-xs-12 col-md-12'>")
            Enc.AppendLine("<h1>Ventas por Compañia</h1>")
            Enc.AppendFormat("<h4>Desde {0:dd/MM/yyyy} a {1:dd/MM/yyyy}</h4>", FchDes, FchHas)
            If ExpMntMil Then
                Enc.AppendLine("<h4>Montos expresados en Miles</h4>")
            End If

            Dim j As Integer = 0
            For Each Col As DataColumn In DTMnt.Columns
                Dim ColNom As String = Col.ColumnName
                Select Case ColNom
                    Case "AnoMes"
                        htmTblCol.Add(Col.ColumnName)
                        htmTblFmt.Add("")
                        htmTblAln.Add("text-left")
                    Case Else
                        Dim NomCamAux As String = Col.ColumnName.Substring(4)
                        ' A company heading is added only the first time its name appears in the
                        ' header markup built so far, so Cnt_X and Mnt_X produce one heading. j
                        ' counts only distinct companies and therefore picks the same htmPrcFmt
                        ' entry that the cell colours use. The test is a plain substring search
                        ' over that markup.
                        If strFmtEnc.IndexOf(NomCamAux) = -1 Then
                            ' Numero o valores
                            Select Case SelCntMnt
                                Case "1"
                                    strFmtEnc &= String.Format("<th class='text-right' style='background-color:{1}'>{0}</th>", NomCamAux, htmPrcFmt(j))
                                    strEnc &= "<th class='text-right'>UND</th>"
                                    strDscEnc &= NomCamAux & vbTab
                                    strExpEnc &= "UND" & vbTab

                                Case "2"
                                    strFmtEnc &= String.Format("<th class='text-right' style='background-color:{1}'>{0}</th>", NomCamAux, htmPrcFmt(j))
                                    strEnc &= "<th class='text-right'>Bs</th>"
                                    strDscEnc &= NomCamAux & vbTab
                                    strExpEnc &= "Bs" & vbTab

                                Case "3"
                                    strFmtEnc &= String.Format("<th colspan='2' class='text-center' style='background-color:{1}'>{0}</th>", NomCamAux, htmPrcFmt(j))
                                    strEnc &= "<th class='text-right'>UND</th><th class='text-right'>Bs</th>"
                                    strDscEnc &= NomCamAux & vbTab & vbTab
                                    strExpEnc &= "UND" & vbTab & "Bs" & vbTab

                            End Select
                            j += 1
                        End If
                        htmTblCol.Add(Col.ColumnName)
                        ' Columns starting with Cnt use the whole-number format; every other value
                        ' column uses the amount format from Gen.FmtMnt_Obt with CntDec decimals.
                        If Col.ColumnName.StartsWith("Cnt") Then
                            htmTblFmt.Add("#,##0")
                        Else
                            htmTblFmt.Add(Gen.FmtMnt_Obt(CntDec, True))
                        End If
                        htmTblAln.Add("text-right")
                End Select

            Next

            ' The day columns are listed separately because table "Dia" starts with FchDoc, shown
            ' as dd/MM/yyyy, in place of AnoMes.
            For Each Col As DataColumn In DTDat.Columns
                Dim ColNom As String = Col.ColumnName
                Select Case ColNom
                    Case "FchDoc"
                        htmTblColDia.Add(Col.ColumnName)
                        htmTblFmtDia.Add("dd/MM/yyyy")
                        htmTblAlnDia.Add("text-left")
                    Case Else
                        Dim NomCamAux As String = Col.ColumnName.Substring(4)
                        htmTblColDia.Add(Col.ColumnName)
                        If Col.ColumnName.StartsWith("Cnt") Then
                            htmTblFmtDia.Add("#,##0")
                        Else
                            htmTblFmtDia.Add(Gen.FmtMnt_Obt(CntDec, True))
                        End If
                        htmTblAlnDia.Add("text-right")
                End Select
            Next

            Enc.AppendLine("<div class='table-responsive'>")
            Enc.AppendLine("<table class='table table-hover table-striped' id='CslVtaCia'>")
            Enc.AppendLine("<tr>")
            Enc.AppendLine(strFmtEnc)
            Enc.AppendLine("</tr>")
            Enc.AppendLine("<tr>")
            Enc.AppendLine(strEnc)
            Enc.AppendLine("</tr>")

            ' This click handler only swaps the plus and minus icon; the showing and hiding itself
            ' is done by the data-toggle attributes on the header cell.
            Enc.AppendLine("<script>")
            Enc.AppendLine("$('#fch-toggle').click( function(){")
            Enc.AppendLine(" $(this).find('span').toggleClass('glyphicon-plus').toggleClass('glyphicon-minus');")
            Enc.AppendLine("});")
            Enc.AppendLine("</script>")

            For Each Fila As DataRow In DTDat.Rows
                ' Day rows reuse htmTblBkClr, which was sized from the "Mes" columns, so both
                ' tables need the same value columns in the same order for colours to line up.
                HTML_Tbl_Det_Agr(Enc, Fila, "Dia collapse in", htmTblColDia.ToArray, htmTblFmtDia.ToArray, htmTblAlnDia.ToArray, htmTblBkClr.ToArray, ExpMntMil)
            Next
            For Each Fila As DataRow In DTMnt.Rows

                ' Month rows are printed bold and come after all day rows, so they read as totals
                ' under the expandable day detail.
                HTML_Tbl_Det_Agr(Enc, Fila, "", htmTblCol.ToArray, htmTblFmt.ToArray, htmTblAln.ToArray, htmTblBkClr.ToArray, ExpMntMil, True)

                For Each Col As DataColumn In Fila.Table.Columns
                    If Col.ColumnName = "AnoMes" Then
                        arrLbls.Add(Gen.AnoMes_Edt(CStr(Fila(Col.ColumnName)), " "))
                    End If
                Next
            Next
            Enc.Append("</table>")
            Enc.AppendLine("</div>")

            Dim Dat As String
            Dat = ""
            Dat &= strDscEnc & vbCrLf
            Dat &= strExpEnc & vbCrLf

            ' Each month becomes one tab-separated line: the edited AnoMes, then each remaining
            ' column's raw value, then CRLF.
            For Each Fila As DataRow In DTMnt.Rows
                Dim sep As String = ""
                For Each Col As DataColumn In Fila.Table.Columns
                    If Col.ColumnName = "AnoMes" Then
                        Dat &= sep & Gen.AnoMes_Edt(CStr(Fila(Col.ColumnName)), " ")
                    Else
                        Dat += sep & Fila(Col.ColumnName)
                    End If
                    sep = vbTab
                Next
                Dat &= vbCrLf
            Next

        Else
            Enc.AppendLine("<p>No hay datos</p>")
        End If
        Enc.AppendLine("</div>")
        Enc.AppendLine("</div>")
        Enc.AppendLine("</div>")
        Enc.AppendLine("</body>")
        Enc.AppendLine("</html>")

        Return Enc.ToString

    End Function

    ''' <summary>
    ''' Genera la tabla HTML para mostrar las ventas por sucursal
    ''' </summary>
    Public Function HTML_CslVtaSuc(Context As HttpListenerContext, DS As DataSet,
                                    ByVal SelCntMnt As Integer, ByVal ExpMntMil As Boolean, CntDec As Integer,
                                    ByVal FchDes As Date, ByVal FchHas As Date) As String

        ' Same table as HTML_CslVtaCia, but grouped by branch. It also writes the monthly rows as
        ' tab-separated text to a temporary file, links to it for export, and appends the unit
        ' and/or amount charts built by HTML_CslVtaSuc_Grf_Obt.
        Dim DTDat As New DataTable, DTMnt As New DataTable
        Dim Enc As StringBuilder = New StringBuilder
        Dim arrLbls As New ArrayList
        Dim htmPrcFmt As New List(Of String)

        'obtine ds
        DTDat = DS.Tables("Dia")
        DTMnt = DS.Tables("Mes")

        If DTDat.Rows.Count > 0 Or DTMnt.Rows.Count > 0 Then
            Dim htmTblColDia As New List(Of String)
            Dim htmTblFmtDia As New List(Of String)
            Dim htmTblAlnDia As New List(Of String)
            Dim htmTblCol As New List(Of String)
            Dim htmTblFmt As New List(Of String)
            Dim htmTblAln As New List(Of String)
            Dim htmTblBkClr As New List(Of String)
            htmTblBkClr.Add("")

            Dim HtmHdr As String
            Dim htmHdrMes As String = "", htmHdrDia As String = "", htmHdrExp As String = ""
            Dim i As Integer

            ' As in HTML_CslVtaCia, mode 3 duplicates each colour so a branch's unit and amount
            ' cells share it. The htmPrcFmt list is also passed to the chart builder, so bar
            ' colours follow the header colours.
            For i = 0 To DTMnt.Columns.Count - 1
                htmPrcFmt.Add(Gen.HTML_RGBRdm_Obt("0.5"))
                htmTblBkClr.Add(htmPrcFmt(i))
                If SelCntMnt = "3" Then
                    htmTblBkClr.Add(htmPrcFmt(i))
                End If
            Next

            'Creando Encabezado
            HtmHdr = "<th class='text-center'>&nbsp;</th>"
            htmHdrMes = vbTab
            htmHdrDia = "<th class='text-left hand' id='fch-toggle' data-toggle='collapse' data-target='.Dia'><a herf='#'><span class='glyphicon glyphicon-plus'></span> Fecha</a></th>"
            htmHdrExp = "Fecha" & vbTab


            Enc.AppendLine("<div class='container-fluid text-center'>")
            Enc.AppendLine("<div class='row'>")
            Enc.AppendLine("<div class='col-xs-12 col-md-12'>")
            Enc.AppendLine("<h1>Ventas por Sucursal</h1>")
            Enc.AppendFormat("<h4>Desde {0:dd/MM/yyyy} a {1:dd/MM/yyyy}</h4>", FchDes, FchHas)
            If ExpMntMil Then
                Enc.AppendLine("<h4>Montos expresados en Miles</h4>")
            End If

            Dim j As Integer = 0
            For Each Col As DataColumn In DTMnt.Columns
                Dim ColNom As String = Col.ColumnName
                Select Case ColNom
                    Case "AnoMes"
                        htmTblCol.Add(Col.ColumnName)
                        htmTblFmt.Add("")
                        htmTblAln.Add("text-left")
                    Case Else
                        Dim NomCamAux As String = Col.ColumnName.Substring(4)
                        ' A branch heading is added only on the first column whose name (after the
                        ' four-character prefix) is not yet in HtmHdr, and j advances only then.
                        If HtmHdr.IndexOf(NomCamAux) = -1 Then

                            Select Case SelCntMnt
                                Case "1"
                                    HtmHdr &= String.Format("<th class='text-right' style='background-color:{0}'>{1}</th>", htmPrcFmt(j), NomCamAux)
                                    htmHdrDia &= "<th class='text-right'>UND</th>"
                                    htmHdrMes &= NomCamAux & vbTab
                                    htmHdrExp &= "UND" & vbTab

                                Case "2"
                                    HtmHdr &= String.Format("<th class='text-right' style='background-color:{0}'>{1}</th>", htmPrcFmt(j), NomCamAux)
                                    htmHdrDia &= "<th class='text-right'>Bs</th>"
                                    htmHdrMes &= NomCamAux & vbTab
                                    htmHdrExp &= "Bs" & vbTab

                                Case "3"
                                    HtmHdr &= String.Format("<th colspan='2' class='text-center' style='background-color:{0}'>{1}</th>", htmPrcFmt(j), NomCamAux)
                                    htmHdrDia &= "<th class='text-right'>UND</th><th class='text-right'>Bs</th>"
                                    htmHdrMes &= NomCamAux & vbTab & vbTab
                                    htmHdrExp &= "UND" & vbTab & "Bs" & vbTab

                            End Select
                            j += 1
                        End If
                        htmTblCol.Add(Col.ColumnName)
                        If Col.ColumnName.StartsWith("Cnt") Then
                            htmTblFmt.Add("#,##0")
                        Else
                            htmTblFmt.Add(Gen.FmtMnt_Obt(CntDec, True))
                        End If
                        htmTblAln.Add("text-right")
                End Select

            Next

            For Each Col As DataColumn In DTDat.Columns
                Dim ColNom As String = Col.ColumnName
                Select Case ColNom
                    Case "FchDoc"
                        htmTblColDia.Add(Col.ColumnName)
                        htmTblFmtDia.Add("dd/MM/yyyy")
                        htmTblAlnDia.Add("text-left")
                    Case Else
                        Dim NomCamAux As String = Col.ColumnName.Substring(4)
                        htmTblColDia.Add(Col.ColumnName)
                        If Col.ColumnName.StartsWith("Cnt") Then
                            htmTblFmtDia.Add("#,##0")
                        Else
                            htmTblFmtDia.Add(Gen.FmtMnt_Obt(CntDec, True))
                        End If
                        htmTblAlnDia.Add("text-right")
                End Select
            Next

            Enc.AppendLine("<div class='table-responsive'>")
            Enc.AppendLine("<table class='table table-hover table-striped' id='CslVtaSuc'>")
            Enc.AppendLine("<tr>")
            Enc.AppendLine(HtmHdr)
            Enc.AppendLine("</tr>")
            Enc.AppendLine("<tr>")
            Enc.AppendLine(htmHdrDia)
            Enc.AppendLine("</tr>")

            Enc.AppendLine("<script>")
            Enc.AppendLine("$('#fch-toggle').click( function(){")
            Enc.AppendLine(" $(this).find('span').toggleClass('glyphicon-plus').toggleClass('glyphicon-minus');")
            Enc.AppendLine("});")
            Enc.AppendLine("</script>")


            For Each Fila As DataRow In DTDat.Rows
                ' Day rows are collapsible as a group through the Dia class; month rows below are
                ' bold and always visible.
                HTML_Tbl_Det_Agr(Enc, Fila, "Dia collapse in", htmTblColDia.ToArray, htmTblFmtDia.ToArray, htmTblAlnDia.ToArray, htmTblBkClr.ToArray, ExpMntMil)
            Next
            For Each Fila As DataRow In DTMnt.Rows

                HTML_Tbl_Det_Agr(Enc, Fila, "", htmTblCol.ToArray, htmTblFmt.ToArray, htmTblAln.ToArray, htmTblBkClr.ToArray, ExpMntMil, True)

                For Each Col As DataColumn In Fila.Table.Columns
                    If Col.ColumnName = "AnoMes" Then
                        arrLbls.Add(Gen.AnoMes_Edt(CStr(Fila(Col.ColumnName)), " "))
                    End If
                Next
            Next
            Enc.Append("</table>")
            Enc.AppendLine("</div>")

            Dim NomArchDat As String = ""
            Dim UrlHost As String, Dat As String
            UrlHost = "http://" & Context.Request.UserHostName.ToString & "/"

            Dat = ""
            Dat &= htmHdrMes & vbCrLf
            Dat &= htmHdrExp & vbCrLf

            For Each Fila As DataRow In DTMnt.Rows
                Dim sep As String = ""
                For Each Col As DataColumn In Fila.Table.Columns
                    If Col.ColumnName = "AnoMes" Then
                        Dat &= sep & Gen.AnoMes_Edt(CStr(Fila(Col.ColumnName)), " ")
                    Else
                        ' Values are written as raw column values converted to text, not divided
                        ' by 1000 even when ExpMntMil is set.
                        Dat += sep & Fila(Col.ColumnName)
                    End If
                    sep = vbTab
                Next
                Dat &= vbCrLf
            Next
            ' HTML_PrepDat writes Dat to a new temporary file and returns its path through the
            ' ByRef NomArchDat, which becomes the a parameter of the _Dat link below.
            HTML_PrepDat(Context, Dat, NomArchDat)
            Enc.AppendFormat("<a class='btn btn-default' href={0}>Exportar datos mesuales</a>", UrlHost & "_Dat?a=" & NomArchDat)
            ' SelCntMnt is passed as text because HTML_CslVtaSuc_Grf_Obt compares it with "1", "2"
            ' and "3".
            Enc.AppendLine(HTML_CslVtaSuc_Grf_Obt(DTDat, DTMnt, arrLbls, CStr(SelCntMnt), htmPrcFmt, ExpMntMil, CntDec))

        Else
            Enc.AppendLine("<p>No hay datos</p>")
        End If
        Enc.AppendLine("</div>")
        Enc.AppendLine("</div>")
        Enc.AppendLine("</div>")
        Enc.AppendLine("</body>")
        Enc.AppendLine("</html>")

        Return Enc.ToString

    End Function

    ''' <summary>
    ''' Builds the canvases and the Chart.js script for HTML_CslVtaSuc. Each Cnt_ column of DTMes
    ''' becomes one dataset on the units chart, and each Mnt_ column one dataset on the amounts
    ''' chart. Each dataset holds one value per DTMes row, in row order, so Labels must list the
    ''' months in that same order and count.
    ''' </summary>
    Public Function HTML_CslVtaSuc_Grf_Obt(DTDia As DataTable, DTMes As DataTable,
                                           Labels As ArrayList, SelCntMnt As String,
                                           WebClr As List(Of String),
                                           ExpMntMil As Boolean, CntDec As Integer) As String
        ' https://www.chartjs.org/docs/latest

        Dim strBdr As StringBuilder = New StringBuilder
        Dim strSprDat As String = ""
        Dim LstLbls As String = Gen.ArrayTOLstStr(Labels, ", ", "'", "")

        ' p is the last column index. The dataset loops start at column 1 because column 0 of
        ' DTMes holds AnoMes.
        Dim p As Integer = DTMes.Columns.Count - 1
        Dim i As Integer

        strBdr.AppendLine(" <script src='www/js/Chart.bundle.min.js'></script>")

        'Div canvas
        strBdr.AppendLine(" <div class='row'>")
        ' Only the canvases for the selected mode are written: units alone (1), amounts alone (2),
        ' or both side by side (3). The script blocks below are gated by the same values, so each
        ' getElementById finds its canvas.
        Select Case SelCntMnt
            Case 1
                strBdr.AppendLine("   <div class='col-md-8 col-md-offset-2 col-xs-12'>")
                strBdr.AppendLine("     <canvas id='dalrenixChartCnt'></canvas>")
                strBdr.AppendLine("   </div>")

            Case 2
                strBdr.AppendLine("   <div class='col-md-8 col-md-offset-2 col-xs-12'>")
                strBdr.AppendLine("     <canvas id='dalrenixChartMnt'></canvas>")
                strBdr.AppendLine("   </div>")


            Case 3
                strBdr.AppendLine("   <div class='col-md-6'>")
                strBdr.AppendLine("     <canvas id='dalrenixChartCnt'></canvas>")
                strBdr.AppendLine("   </div>")

                strBdr.AppendLine("   <div class='col-md-6'>")
                strBdr.AppendLine("     <canvas id='dalrenixChartMnt'></canvas>")
                strBdr.AppendLine("   </div>")
        End Select

        strBdr.AppendLine(" </div>")


        strBdr.AppendLine("<script>")

        If SelCntMnt = "1" Or SelCntMnt = "3" Then
            strBdr.AppendLine("var ctxCnt = document.getElementById(""dalrenixChartCnt"");")
            strBdr.AppendLine("var myChartCnt = new Chart(ctxCnt, {")
            strBdr.AppendLine("    type: 'bar',")
            strBdr.AppendLine("    data: {")
            'Eje x
            strBdr.Append("         labels: [")
            strBdr.AppendLine(LstLbls)
            strBdr.AppendLine("], ")
            'Datos
            strBdr.AppendLine("         datasets: [")
            ' hc counts datasets emitted and indexes WebClr. WebClr has one colour per DTMes
            ' column, so it can never be exhausted. The k-th Cnt_ column gets WebClr(k), matching
            ' the colour of the k-th branch heading in the table.
            Dim hc As Integer = 0
            For i = 1 To p
                Dim NomCmp As String = DTMes.Columns(i).ColumnName
                Dim NomCamAux As String = NomCmp.Substring(4)

                If NomCmp.StartsWith("Cnt_") Then
                    ' strSprDat is empty before the first dataset and ", " afterwards, so datasets
                    ' are comma-separated with no trailing comma.
                    strBdr.AppendFormat("{0}{1}{2}", strSprDat, vbCrLf, "{")
                    strBdr.AppendFormat("          label: '{0}', {1}", NomCamAux, vbCrLf)
                    strBdr.Append("           data: [")

                    Dim sep As String = ""
                    For Each Fila As DataRow In DTMes.Rows

                        Dim culture As System.Globalization.CultureInfo
                        culture = System.Globalization.CultureInfo.InvariantCulture
                        ' The invariant culture guarantees a dot as decimal separator, and
                        ' "###0.0" adds no grouping, so the number is a valid JavaScript literal.
                        ' For example, 1234.56 is written as 1234.6.
                        strBdr.AppendFormat(culture, "{0}{1:###0.0}", sep, Fila(i))
                        sep = ", "
                    Next
                    strBdr.AppendLine("], ")

                    strBdr.AppendFormat("           backgroundColor: '{0}'{1}", WebClr(hc), vbCrLf)
                    strBdr.Append("}")
                    strSprDat = ", "
                    hc += 1
                End If
            Next

            strBdr.AppendLine("]")

            strBdr.AppendLine("}, ")


            strBdr.AppendLine("options: {")
            strBdr.AppendLine("  title: {display: true, text: 'Cantidades'},")
            strBdr.AppendLine("  scales: {")
            strBdr.AppendLine("    yAxes: [{")
            strBdr.AppendLine("       ticks: {")
            strBdr.AppendLine("         beginAtZero:true")
            strBdr.AppendLine("        }")
            strBdr.AppendLine("     }]")
            strBdr.AppendLine("   }")
            strBdr.AppendLine("  }")
            strBdr.AppendLine("});")
        End If

        If SelCntMnt = "2" Or SelCntMnt = "3" Then
            'Monto
            strBdr.AppendLine("var ctxMnt = document.getElementById(""dalrenixChartMnt"");")
            strBdr.AppendLine("var myChartMnt = new Chart(ctxMnt, {")
            strBdr.AppendLine("    type: 'bar',")
            strBdr.AppendLine("    data: {")
            'Eje x
            strBdr.Append("         labels: [")
            strBdr.AppendLine(LstLbls)
            strBdr.AppendLine("], ")
            'Datos
            strBdr.AppendLine("         datasets: [")
            ' The separator is reset because the units block may already have set it to ", ".
            strSprDat = ""
            Dim hc As Integer = 0
            For i = 1 To p
                Dim NomCmp As String = DTMes.Columns(i).ColumnName
                Dim NomCamAux As String = NomCmp.Substring(4)

                If NomCmp.StartsWith("Mnt_") Then
                    strBdr.AppendFormat("{0}{1}{2}", strSprDat, vbCrLf, "{")
                    strBdr.AppendFormat("          label: '{0}', {1}", NomCamAux, vbCrLf)
                    strBdr.Append("           data: [")

                    Dim sep As String = ""
                    For Each Fila As DataRow In DTMes.Rows

                        Dim culture As System.Globalization.CultureInfo
                        culture = System.Globalization.CultureInfo.InvariantCulture
                        ' CDec throws on DBNull, so every Mnt_ cell in DTMes must hold a value.
                        Dim mnt As Decimal = CDec(Fila(i))
                        If ExpMntMil Then
                            ' Dividing by 1000 mirrors what HTML_Tbl_Det_Agr does to Mnt_ cells,
                            ' so bars match the table when amounts are shown in thousands. For
                            ' example, 2500000 is charted as 2500.
                            mnt = mnt / 1000
                        End If

                        ' The format from Gen.FmtMnt_Obt(CntDec, False) is spliced into the
                        ' placeholder and applied with the invariant culture, so the value lands
                        ' in the script as a plain number.
                        strBdr.AppendFormat(culture, "{0}{1:" & Gen.FmtMnt_Obt(CntDec, False) & "}", sep, mnt)
                        sep = ", "
                    Next
                    strBdr.AppendLine("], ")

                    strBdr.AppendFormat("           backgroundColor: '{0}'{1}", WebClr(hc), vbCrLf)
                    strBdr.Append("}")
                    strSprDat = ", "
                    hc += 1
                End If

            Next
            strBdr.AppendLine("]")

            strBdr.AppendLine("}, ")


            strBdr.AppendLine("options: {")
            strBdr.AppendLine("  title: {display: true, text: 'Montos'}, ")
            strBdr.AppendLine("  scales: {")
            strBdr.AppendLine("    yAxes: [{")
            strBdr.AppendLine("       ticks: {")
            strBdr.AppendLine("         beginAtZero:true")
            strBdr.AppendLine("        }")
            strBdr.AppendLine("     }]")
            strBdr.AppendLine("   }")
            strBdr.AppendLine("  }")
            strBdr.AppendLine("});")
        End If
        strBdr.AppendLine("</script>")

        Return strBdr.ToString

    End Function


    ''' <summary>
    ''' Lays out a product catalogue as a grid. Each row of DTCtgPrd becomes a cell holding its
    ''' image from column "Img" (encoded as a base64 data URI), with Prd as alt text and DscPrd as
    ''' caption. The counter i runs 1 to 4, and a new table opens every four cells.
    ''' </summary>
    Public Function HTML_CtgPrd(DTCtgPrd As DataTable, Optional Wdt As Integer = 128, Optional Hgt As Integer = 128) As String
        Dim strHTML As New StringBuilder
        Dim i As Integer = 1

        For Each fila As DataRow In DTCtgPrd.Rows
            If i = 1 Then
                strHTML.AppendLine("<table border='0'>")
                strHTML.AppendLine("<tr>")
            End If
            strHTML.AppendLine("<td class='celdactg'>")
            'Genera cadena base64 del logo
            Dim imgsrc As String = "data:image/jpg;base64," & Convert.ToBase64String(DirectCast(fila("Img"), Byte()))
            strHTML.AppendFormat("<img src='{0}' alt='{1}' width='{2}px' height='{3}px'/>", imgsrc, fila("Prd"), Wdt, Hgt)
            strHTML.AppendFormat("<p>{0}</p>", fila("DscPrd"))
            strHTML.AppendLine("</td>")
            i += 1
            If i > 4 Then
                strHTML.AppendLine("</tr>")
                strHTML.AppendLine("</table>")
                i = 1
            End If
        Next
        Return strHTML.ToString
    End Function

    ''' <summary>
    ''' Builds the same four-per-row catalogue grid as HTML_CtgPrd, but writes it straight to the
    ''' response through RspHTTP_Escr2GZip instead of returning it.
    ''' </summary>
    Public Sub HTML_CtgPrd2(Ctx As HttpListenerContext, DTCtgPrd As DataTable, ByVal Vfot As String, ByVal IDSsn As String, Optional Wdt As Integer = 128, Optional Hgt As Integer = 128)

        Dim ex As Exception = Nothing
        Dim strHTML As New StringBuilder
        Dim i As Integer = 1

        'Obtiene la ruta absoluta del bocado, y podria obtenerla de la estructura de session
        Dim strRutAbsBcd As String
        strRutAbsBcd = "http://" & Ctx.Request.UserHostName.ToString & "/"

        For Each fila As DataRow In DTCtgPrd.Rows
            If i = 1 Then
                strHTML.AppendLine("<table border='0'>")
                strHTML.AppendLine("<tr>")
            End If
            strHTML.AppendLine("<td class='celdactg'>")
            'Genera cadena base64 del logo
            Dim imgsrc As String = "data:image/jpg;base64," & Convert.ToBase64String(DirectCast(fila("Img"), Byte()))

            If ex Is Nothing Then
                strHTML.AppendLine(String.Format("<img src='{0}' alt='{1}' width='{2}px' height='{3}px'/>",
                                                 imgsrc,
                                                 fila("Prd"),
                                                 Wdt,
                                                 Hgt
                                                 )
                                   )
                strHTML.AppendLine(String.Format("<p>{0}</p>", fila("DscPrd")))
            Else
                strHTML.AppendLine(String.Format("{0}", ex.Message))
            End If
            strHTML.AppendLine("</td>")
            i += 1
            If i > 4 Then
                strHTML.AppendLine("</tr>")
                strHTML.AppendLine("</table>")
                i = 1
            End If
        Next

        ' Compresses according to the client's Accept-Encoding, sends status 200 with a text/html
        ' content type, and closes the output stream.
        RspHTTP_Escr2GZip(Ctx, strHTML.ToString, "text/html", HttpStatusCode.OK)
    End Sub

    ''' <summary>
    ''' Emits the opening of a page, from the doctype through the end of the head. It leaves html
    ''' open, so the caller appends the body and the closing html tag. jQuery and Bootstrap are
    ''' always referenced; each optional flag adds the stylesheet and/or script of one plugin.
    ''' </summary>
    Public Function HTML_Enc(ByVal Title As String, Optional ByVal EsMultiSelect As Boolean = False,
                             Optional EsMetaRedirect As Boolean = False, Optional EsUrlRedirect As String = "",
                             Optional EsClipboard As Boolean = False,
                             Optional EsChosen As Boolean = False, Optional EsTypeAhead As Boolean = False,
                             Optional EsTableJS As Boolean = False, Optional EsjQueryUI As Boolean = False,
                             Optional EsStructuredFilter As Boolean = False) As String

        Dim Cde As StringBuilder = New StringBuilder

        With Cde
            .AppendLine("<!DOCTYPE html>")
            .AppendLine("<html>")
            .AppendLine("<head>")
            .AppendFormat("<title>{0}</title>", Title)

            .AppendLine("<link rel='SHORTCUT ICON' href='www/Img/Dalrenix.png' />")

            .AppendLine("<meta name='viewport' content='width=device-width, initial-scale=1' />")
            .AppendLine("<meta name='theme-color' content='#337AB7'/>")
            .AppendLine("<meta name='msapplication-navbutton-color' content='#337AB7'/>")
            If EsMetaRedirect Then
                ' When requested, the browser moves to EsUrlRedirect one second after loading the
                ' page.
                .AppendFormat("<meta http-equiv=""refresh"" content=""1;url={0}"">", EsUrlRedirect)
            End If

            ' Base.css comes after the Bootstrap stylesheet, so in the CSS cascade its rules win
            ' over Bootstrap rules of equal specificity.
            .AppendLine("   <link href='www/css/bootstrap.min.css' rel='stylesheet' />")
            .AppendLine("   <link href='www/css/Base.css' rel='stylesheet' />")


            If EsMultiSelect Then
                .AppendLine("<link rel='stylesheet' href='www/css/bootstrap-multiselect.css' type='text/css'>")
            End If

            If EsChosen Then
                .AppendLine("<link rel='stylesheet' href='www/css/chosen.min.css' type='text/css'>")
            End If

            If EsjQueryUI Then
                .AppendLine("   <link href='www/css/jquery-ui.min.css' rel='stylesheet' />")
            End If

            If EsStructuredFilter Then
                .AppendLine("   <link href='www/css/structured-filter.css' rel='stylesheet' />")
            End If

            ' jQuery must load before bootstrap.min.js and every plugin script below, since all of
            ' them extend the jQuery object when they load.
            .AppendLine("   <script src='www/js/jquery-3.2.1.min.js'></script>")
            .AppendLine("   <script src='www/js/bootstrap.min.js'></script>")

            If EsClipboard Then
                .AppendLine("<script type='text/javascript' src='www/js/clipboard.min.js'></script>")
            End If

            If EsMultiSelect Then
                .AppendLine("<script type='text/javascript' src='www/js/bootstrap-multiselect.js'></script>")
            End If

            If EsChosen Then
                .AppendLine("<script type='text/javascript' src='www/js/chosen.jquery.min.js'></script>")
            End If

            If EsTypeAhead Then
                .AppendLine("<script type='text/javascript' src='www/js/typeahead.bundle.min.js'></script>")
            End If

            If EsTableJS Then
                .AppendLine("<script type='text/javascript' src='www/js/table.js'></script>")
            End If

            If EsjQueryUI Then
                .AppendLine("<script type='text/javascript' src='www/js/jquery-ui-1.12.1.min.js'></script>")
            End If

            If EsStructuredFilter Then
                .AppendLine("<script type='text/javascript' src='www/js/structured-filter.min.js'></script>")
            End If

            .AppendLine("</head>")
        End With

        Return Cde.ToString
    End Function

    ''' <summary>
    ''' Wraps TxtHTML in a complete page, using HTML_Enc with only a title and every optional
    ''' library left out.
    ''' </summary>
    Public Function HTML_EncBody(Tit As String, TxtHTML As String)

        Dim Cde As StringBuilder = New StringBuilder

        Cde.AppendLine(HTML_Enc(Tit))

        Cde.Append("<body>")
        Cde.AppendLine(TxtHTML)
        Cde.Append("</body>")
        Cde.Append("</html>")

        Return Cde.ToString()
    End Function

    ''' <summary>
    ''' Builds a product search modal whose rows are rendered on the server from DMWeb.DT_F2. The ex
    ''' variable is passed to DT_F2 and checked afterwards; when it is set, an HTML_AlertErr block
    ''' titled F2 replaces the table.
    ''' </summary>
    Public Function HTML_F2Old(CiaLog As String) As String
        Dim DT As DataTable
        Dim ex As Exception = Nothing
        Dim Msg As StringBuilder = New StringBuilder
        Dim script As String

        DT = DMWeb.DT_F2(CiaLog, ex)

        'Modal
        Msg.AppendLine("<div id='F2' class='modal fade' role='dialog'> ")
        Msg.AppendLine("<div class='modal-dialog'>")

        Msg.AppendLine("<div class='modal-content'>")

        'header
        Msg.AppendLine("<div class='modal-header'>")
        Msg.AppendLine("<button type='button' class='close' data-dismiss='modal'>&times;</button>")
        Msg.AppendLine("<h4 Class='modal-title'>Buscar producto</h4>")
        Msg.AppendLine("</div>")

        'body
        Msg.AppendLine("<div class='modal-body'>")
        'Input Search
        Msg.AppendLine("<div class='input-group'> <span class='input-group-addon'>Buscar</span>")
        ' Filtering runs in the browser: each keystroke calls Table.filter, which must be defined
        ' by a script already loaded on the page.
        Msg.AppendLine(" <input id='filter' type='text' class='form-control' placeholder='Escriba aqui...' onkeyup='Table.filter(this,this)'>")
        Msg.AppendLine("</div>")


        'Tabla
        Msg.AppendLine("<div style='height: 150px !important;overflow-y: auto;'>")
        If ex Is Nothing Then
            Msg.AppendLine("<table id='dat' class='table table-striped table-hover'>")
            Msg.AppendLine("<thead>")
            Msg.AppendLine("  <tr>")
            Msg.AppendLine("    <th>Producto</th><th>Descripción</th>")
            Msg.AppendLine("  </tr>")
            Msg.AppendLine("</thead>")
            Msg.AppendLine(" <tbody class='searchable'>")
            For Each fila As DataRow In DT.Rows
                ' Each row id is "tr-" plus the product code, and the code cell's anchor id is the
                ' bare code, so client script can find a row by product.
                Msg.AppendLine(String.Format("<tr id='tr-{0}'>", fila("Prd")))
                Msg.AppendFormat("<td class='text-left'><a id='{0}'>{0}</a></td>", fila("Prd"))

                Msg.AppendFormat("<td class='text-left'>{0}</td>", fila("DscPrd"))
                Msg.AppendLine("</tr>")
            Next
            Msg.AppendLine("</tbody>")
            Msg.AppendLine("</table>")
            Msg.AppendLine(" </div>")
        Else
            Msg.AppendLine(HTML_AlertErr(ex, "F2"))
        End If
        Msg.AppendLine(" </div>")  'Modal Body

        'Footer
        Msg.AppendLine("<div class='modal-footer'>")
        Msg.AppendLine("<button type='submit' class='btn btn-default'>Aceptar</button>")
        Msg.AppendLine("<button type='button' class='btn btn-default' data-dismiss='modal'>Cancelar</button>")
        Msg.AppendLine(" </div>")
        Msg.AppendLine(" </div>")  ' Modal content
        Msg.AppendLine(" </div>")  'modal-dialog


        Msg.AppendLine(" </div>")   ' modal

        'Archivo JS
        script = "<script src=""js/F2.js"" type=""text/javascript""></script>"
        Msg.AppendLine(script)

        Return Msg.ToString

    End Function

    ''' <summary>
    ''' Builds a product search modal whose table is filled in the browser. The GetJson script
    ''' requests PrdFlt?Flt= plus the upper-cased search text from the same host and rebuilds tblF2
    ''' from the Prd and DscPrd fields of each returned object. Clicking a row copies its product
    ''' code into the #txtPrd element, which the hosting page must provide.
    ''' </summary>
    Public Function HTML_F2(ByVal Ctx As HttpListenerContext, ByVal CiaLog As String) As String
        Dim Msg As StringBuilder = New StringBuilder
        Dim Scrpt As String

        Dim strRutAbsBcd As String
        ' The absolute base URL is embedded in the JSON request below, so the search always goes
        ' back to the host the page was served from.
        strRutAbsBcd = "http://" & Ctx.Request.UserHostName.ToString & "/"

        'Modal
        Msg.AppendLine("<div id='F2' class='modal fade' role='dialog'> ")
        Msg.AppendLine("<div class='modal-dialog'>")

        Msg.AppendLine("<div class='modal-content'>")

        'header
        Msg.AppendLine("<div class='modal-header'>")
        Msg.AppendLine("<button type='button' class='close' data-dismiss='modal'>&times;</button>")
        Msg.AppendLine("<h4 Class='modal-title'>Buscar producto</h4>")
        Msg.AppendLine("</div>")

        'body
        Msg.AppendLine("<div class='modal-body'>")
        'Input Search
        Msg.AppendLine("<div class='input-group'> <span class='input-group-addon'>Buscar</span>")
        Msg.AppendLine(" <input id='strWhr' type='text' name='strWhr' class='form-control' placeholder='Escriba aqui...'>")
        Msg.AppendLine("</div>")

        Msg.AppendLine("<div style='height: 150px !important;overflow-y: auto;'>")
        ' The table starts empty; GetJson fills it on document ready and refills it on every
        ' search.
        Msg.AppendLine("<table id=""tblF2"" class=""table table-striped table-hover""></table>")
        Msg.AppendLine(" </div>")

        'Footer
        Msg.AppendLine("<div class='modal-footer'>")
        Msg.AppendLine("<button type='submit' class='btn btn-default'>Aceptar</button>")

        Msg.AppendLine("<button type='button' class='btn btn-default' data-dismiss='modal'>Cancelar</button>")
        Msg.AppendLine(" </div>")
        Msg.AppendLine(" </div>")  ' Modal content
        Msg.AppendLine(" </div>")  'modal-dialog


        Msg.AppendLine(" </div>")   ' modal

        ' Loads jQuery 2.2.4 from the Google-hosted library CDN before the inline script, which
        ' uses $.
        Msg.AppendLine("<script src=""https://ajax.googleapis.com/ajax/libs/jquery/2.2.4/jquery.min.js"" type=""text/javascript""></script>")

        ' The keyup handler fetches only when more than 450 ms have passed since the previous
        ' keystroke and the text is longer than two characters. With keys at 0, 300 and 900 ms,
        ' the first only records its time, the second is 300 ms after it and does not fetch, and
        ' the third is 600 ms after it and fetches. Any button click also calls GetJson. Only the
        ' first occurrence of the search text in a description is bolded, because String.replace
        ' with a string pattern replaces once.
        Scrpt = "
            <script>
                $(document).ready(function () {
                    GetJson();
                });

               /* $(document).on('click', '.lnk', function() {
                    var ele = this;
                    var Id = ele.id;
                    console.log(Id);
                    $('#txtPrd').val(Id);
                 });*/

                $(document).on('click touch', 'tbody tr', function () {
                    $('.selected').removeClass('selected');
                    $(this).addClass('selected');
                    var prd = $('.lnk',this).html();
                    $('#txtPrd').val(prd);
                });

                $('#strWhr').keyup(function (e) {
                    var time = this._time;
                    var timestamp = new Date().getTime();
                    if (time) {
                        //console.log(timestamp - time);
                        if ((timestamp - time) > 450) {
                            var l = $('#strWhr').val().length;
                            if (l > 2) GetJson();
                        }
                    }
                    this._time = timestamp;
                });

                $('button').click(function () {
                    GetJson();
                });

                function GetJson() {
                    var strWhr = $('#strWhr').val().toUpperCase();
                    //console.log(strWhr);
                    $.getJSON('" + strRutAbsBcd & "PrdFlt?Flt=' + strWhr, function (obj) {

                        var i = 0;
                        $('#tblF2').empty();
                        $('#tblF2').append('<tr><th>Producto</th><th>Descripci&oacute;n</th></tr>');
                        $.each(obj, function (key, value) {
                            //console.log(obj[i]);
                            var txtDsc = ''
                            if (obj[i].DscPrd != undefined) {
                                txtDsc = obj[i].DscPrd;         //.wrapInTag({tag:'b', words:[strWhr]});
                                txtDsc = (strWhr.length > 0 ? txtDsc.replace(strWhr, '<b>' + strWhr + '</b>') : txtDsc);
                            } 
                            $('#tblF2').append(""<tr><td><p class='lnk hand' id="" + obj[i].Prd +"">"" + obj[i].Prd + ""</p></td><td>"" + txtDsc + ""</td></tr>"");
                            i++;
                        });
                        console.log('i:' + i);

                        $('#regCount').empty();
                        var strReg = (i === 1 ? i+' registro' : i+' registros');
                        $('#regCount').append(strReg);
                    });
                }

                $.fn.wrapInTag = function (opts) {

                    var tag = opts.tag || 'strong'
                        , words = opts.words || []
                        , regex = RegExp(words.join('|'), 'gi') // case insensitive
                        , replacement = '<' + tag + '>$&</' + tag + '>';

                    return this.html(function () {
                        return $(this).text().replace(regex, replacement);
                    });
                };

            </script>"

        Msg.AppendLine(Scrpt)

        Msg.AppendLine("</div>")

        Return Msg.ToString

    End Function

    ''' <summary>
    ''' Builds a checkbox in a Bootstrap horizontal form. An empty label column of NumColLbl width
    ''' keeps it aligned with the labelled inputs. A browser submits the field only when it is
    ''' checked.
    ''' </summary>
    Public Function HTML_Input_CheckBox(NomCam As String, Etq As String, Optional Vlr As Boolean = False, Optional NumColLbl As Integer = 3, Optional NumColCtl As Integer = 9) As String

        Dim Cde As StringBuilder = New StringBuilder, Chk As String

        ' The checked attribute is added only when Vlr is True; otherwise the tag carries no
        ' checked state at all.
        Chk = CStr(IIf(Vlr, " checked='true' ", ""))

        Cde.AppendLine("<div class='form-group'>")
        Cde.AppendFormat("<div class='col-sm-{0}'>&nbsp;</div>", NumColLbl)
        Cde.AppendFormat("<div class='col-sm-{0}'>", NumColCtl)
        Cde.AppendLine("<label>")
        Cde.AppendFormat("<input type='checkbox' name='{0}' {1}>{2}", NomCam, Chk, Etq)
        Cde.AppendLine("</label>")
        Cde.AppendLine("</div>")
        Cde.AppendLine("</div>")

        Return Cde.ToString
    End Function

    ''' <summary>
    ''' Builds a date input, or a month input when EsMonth is set. The value is Vlr formatted with
    ''' Fmt. Browsers accept only yyyy-MM-dd for date inputs and yyyy-MM for month inputs, so Fmt
    ''' must produce the pattern for the chosen type.
    ''' </summary>
    Public Function HTML_Input_Date(NomCam As String, Etq As String, Vlr As Date,
                                    Fmt As String, Optional PH As String = "",
                                    Optional EsMonth As Boolean = False,
                                    Optional NumColLbl As Integer = 3,
                                    Optional NumColCtl As Integer = 9) As String

        Dim Cde As StringBuilder = New StringBuilder
        Dim TypDatTime As String = CStr(IIf(EsMonth, "month", "date"))

        Cde.AppendLine("<div class='form-group'>")
        Cde.AppendFormat("  <label for='{0}' class='col-sm-{1} control-label'>{2}</label>", NomCam, NumColLbl, Etq)
        Cde.AppendFormat("  <div class='col-sm-{0}'>", NumColCtl)
        ' Fmt is spliced into the composite format item, so "yyyy-MM" turns the placeholder into
        ' {2:yyyy-MM}.
        Cde.AppendFormat("    <input type='{3}' name='{0}' class='form-control' placeholder='{1}' value='{2:" & Fmt & "}'>", NomCam, PH, Vlr, TypDatTime)
        Cde.AppendLine("  </div>")
        Cde.AppendLine("</div>")

        Return Cde.ToString
    End Function

    ''' <summary>
    ''' Builds a numeric input whose label sits in its own grid column. By default the browser
    ''' limits it to 0 through 10 in steps of 1. Vlr is inserted as given, with no formatting
    ''' applied.
    ''' </summary>
    Public Function HTML_Input_Number(NomCam As String, Etq As String, Vlr As String, Optional Size As Integer = 20, Optional PH As String = "",
                                      Optional Min As Integer = 0, Optional Max As Integer = 10,
                                      Optional [Step] As Integer = 1,
                                      Optional NumColLbl As Integer = 3,
                                      Optional NumColCtl As Integer = 9) As String
        Dim Cde As StringBuilder = New StringBuilder

        Cde.AppendLine("<div class='form-group'>")

        Cde.AppendLine(String.Format("<div class='col-sm-{0}'>", NumColLbl))
        Cde.AppendLine(String.Format("<label for='{0}' class='control-label'>{1}</label>", NomCam, Etq))
        Cde.AppendLine("</div>")

        Cde.AppendLine(String.Format("<div class='col-sm-{0}'>", NumColCtl))
        Cde.AppendLine(String.Format("<input type='number' name='{0}' class='form-control' placeholder='{1}' value='{2}' size='{3}' min='{4}' max='{5}' step='{6}'>", NomCam, PH, Vlr, Size, Min, Max, [Step]))
        Cde.AppendLine("</div>")

        Cde.AppendLine("</div>")

        Return Cde.ToString
    End Function

    ''' <summary>
    ''' Writes one radio button per key of Vlrs: the key is the submitted value and the dictionary
    ''' value is the visible text. The key equal to VlrOms is pre-checked, and buttons follow the
    ''' dictionary's enumeration order.
    ''' </summary>
    Public Function HTML_Input_Radio(ByVal NomCam As String, ByVal Etq As String, ByVal Vlrs As Dictionary(Of String, String), ByVal VlrOms As String) As String

        Dim Cde As StringBuilder = New StringBuilder

        Cde.AppendLine("<div class='from-group'>")
        Cde.AppendFormat("<b>{0}</b>", Etq)
        For Each Vlr As String In Vlrs.Keys
            Dim slc As String = ""
            Dim vls As String = CStr(IIf(Vlr = VlrOms, "checked", ""))
            slc += "<div class='radio'><label>"
            slc += String.Format("<input type='radio' name='{0}' value='{1}' {3}>{2}", NomCam, Vlr, Vlrs(Vlr), vls)
            slc += "</label></div>"
            Cde.AppendLine(slc)
        Next
        Cde.AppendLine("</div>")
        Cde.AppendLine("<br/>")

        Return Cde.ToString
    End Function

    ''' <summary>
    ''' Builds a single-choice select from DT, using column 0 as the option value and column 1 as
    ''' its text. It returns an empty string when DT is Nothing. The option whose value equals Sel
    ''' is marked SELECTED. With EsEdt, a row ("01", "Norte") shows as "Norte - (01)".
    ''' </summary>
    Public Function HTML_Input_Select(NomCam As String, Etq As String, DT As DataTable, Optional Sel As String = "",
                                       Optional EsEdt As Boolean = False,
                                       Optional NumColLbl As Integer = 3,
                                       Optional NumColCtl As Integer = 9) As String

        Dim Cde As StringBuilder = New StringBuilder, Slc As String

        If DT Is Nothing Then Return ""

        Cde.AppendLine("<div class='form-group'>")
        Cde.AppendFormat("<label for='{0}' class='col-sm-{1} control-label'>{2}:</label>", NomCam, NumColLbl, Etq)
        Cde.AppendFormat("<div class='col-sm-{0}'>", NumColCtl)
        Cde.AppendFormat("<select name='{0}' class='form-control'>", NomCam)
        For Each Row As Object In DT.Rows
            ' Row is late-bound as Object, so Row(0) = Sel compares through VB's runtime
            ' conversion rules.
            Slc = CStr(IIf(Row(0) = Sel, " SELECTED ", ""))
            If EsEdt Then
                Cde.AppendFormat("<option value='{0}'{1} >{2} - ({0})</option>", Row(0), Slc, Row(1))
            Else
                Cde.AppendFormat("<option value='{0}'{1} >{2}</option>", Row(0), Slc, Row(1))
            End If
        Next
        Cde.AppendLine("</select>")
        Cde.AppendLine("</div>")
        Cde.AppendLine("</div>")

        Return Cde.ToString

    End Function

    ''' <param name="Sel">Elementos que deben seleccionarse. Esto es un array js</param>
    Public Function HTML_Input_SelectCheckBox(NomCam As String, Etq As String, ID As String, DT As DataTable,
                                               Optional Sel As String = "",
                                               Optional EsEdt As Boolean = False,
                                               Optional NumColLbl As Integer = 3,
                                               Optional NumColCtl As Integer = 9) As String

        ' Sel is copied verbatim into every option tag, so any attribute text it holds applies to
        ' all options. The script then initialises the multiselect plugin on element ID, which
        ' must be unique on the page, and selects every option with 'selectAll'. In the plugin
        ' options, '*' is the value given to the select-all entry.
        Dim Cde As StringBuilder = New StringBuilder

        If DT Is Nothing Then Return ""

        Cde.AppendLine("<div class='form-group'>")
        Cde.AppendFormat("<label for='{0}' class='col-sm-{1} control-label'>{2}:</label>", NomCam, NumColLbl, Etq)
        Cde.AppendFormat("<div class='col-sm-{0}'>", NumColCtl)
        Cde.AppendFormat("<select name='{0}' id='{1}' multiple='multiple'>", NomCam, ID)
        For Each Row As Object In DT.Rows
            If EsEdt Then
                Cde.AppendFormat("    <option value='{0}'{1}>{2} - ({0})</option>" & vbCrLf, Row(0), Sel, Row(1))
            Else
                Cde.AppendFormat("    <option value='{0}'{1}>{2}</option>" & vbCrLf, Row(0), Sel, Row(1))
            End If
        Next
        Cde.AppendLine("</select>")
        Cde.AppendLine("</div>")
        Cde.AppendLine("</div>")

        'arma la llamad jQuery
        Cde.AppendLine("<script type ='text/javascript'>   ")
        Cde.AppendLine("  $(document).ready(function () {")
        Cde.AppendLine("    $('#" & ID & "').multiselect({")
        Cde.AppendLine("      enableClickableOptGroups:  true,")
        Cde.AppendLine("      includeSelectAllOption: true, ")
        Cde.AppendLine("      selectAllText: 'Seleccionar todos', ")
        Cde.AppendLine("      selectAllValue: '*',")
        Cde.AppendLine("      allSelectedText: 'Todas',")
        Cde.AppendLine("      nonSelectedText: 'Ninguna',")
        Cde.AppendLine("      nSelectedText: ' - Seleccionados',")
        Cde.AppendLine("      maxHeight: 200")
        Cde.AppendLine("    });")
        ' Selecting all options and then refreshing the button text makes the control open with
        ' everything chosen and the button reading 'Todas'.
        Cde.AppendLine("    $('#" & ID & "').multiselect('selectAll', false);")
        Cde.AppendLine("    $('#" & ID & "').multiselect('updateButtonText');")
        Cde.AppendLine(" });")
        Cde.AppendLine("</script>")

        Return Cde.ToString

    End Function

    ''' <summary>
    ''' Writes a bare select with class Cls for the Chosen plugin, without form-group wrapping or an
    ''' initialisation script, so the caller must start the plugin. As in HTML_Input_SelectCheckBox,
    ''' Sel is added verbatim to every option.
    ''' </summary>
    Public Function HTML_Input_SelectChosen(NomCam As String, Cls As String, DT As DataTable, Optional Sel As String = "",
                                       Optional EsEdt As Boolean = False) As String

        Dim Cde As StringBuilder = New StringBuilder

        If DT Is Nothing Then Return ""

        Cde.AppendFormat("<select data-placeholder='Seleccionar...' name='{0}' class='{1}'>", NomCam, Cls)
        For Each Row In DT.Rows
            If EsEdt Then
                Cde.AppendFormat("<option value='{0}'{1} >{2} - ({0})</option>", Row(0), Sel, Row(1))
            Else
                Cde.AppendFormat("<option value='{0}'{1} >{2}</option>", Row(0), Sel, Row(1))
            End If
        Next
        Cde.AppendLine("</select>")

        Return Cde.ToString

    End Function

    ''' <summary>
    ''' Builds a text input, or a password input when EsPsw is set. name and id are both NomCam, so
    ''' the label's for attribute points at it. maxlength is Max.
    ''' </summary>
    Public Function HTML_Input_Text(NomCam As String, Etq As String, Vlr As String, Optional Max As Integer = 20, Optional PH As String = "", Optional EsPsw As Boolean = False, Optional NumColLbl As Integer = 3, Optional NumColCtl As Integer = 9)

        Dim Cde As StringBuilder = New StringBuilder
        Cde.AppendLine("<div class='form-group'>")
        Cde.AppendFormat("<label for='{0}' class='col-sm-{1} control-label'>{2}:</label>", NomCam, NumColLbl, Etq)
        Cde.AppendFormat("<div class='col-sm-{0}'>", NumColCtl)
        If Not EsPsw Then
            Cde.AppendFormat("<input name='{0}' type='text' maxlength='{1}' id='{0}' value='{2}' class='form-control' placeholder='{3}'>", NomCam, Max, Vlr, PH)
        Else
            Cde.AppendFormat("<input name='{0}' type='password' maxlength='{1}' id='{0}' value='{2}' class='form-control' placeholder='{3}'>", NomCam, Max, Vlr, PH)
        End If
        Cde.AppendLine("</div>")
        Cde.AppendLine("</div>")

        Return Cde.ToString
    End Function

    ''' <summary>
    ''' Returns a warning block telling the visitor a session is required, with a link to the login
    ''' route on the host of the current request.
    ''' </summary>
    Public Function HTML_NoSsn(ByRef Context As HttpListenerContext)

        Dim Cde As StringBuilder = New StringBuilder
        Dim RutAbsBcd As String

        'Obtiene la ruta absoluta del bocado, y podria obtenerla de la estructura de session
        RutAbsBcd = "http://" & Context.Request.UserHostName.ToString & "/"

        Cde.AppendLine("<div class='alert alert-warning' role='alert'>")
        Cde.AppendLine("<strong>Necesita tener una sesión activa para acceder a este recurso</strong>.<br/><br/> ")
        Cde.AppendFormat("Ir a <a href='{0}'>Login</a>", RutAbsBcd & "login")
        Cde.AppendLine("<br/><br/>")
        Cde.AppendLine("</div>")

        Return Cde.ToString

    End Function

    ''' <summary>
    ''' Writes Dat to a newly created, uniquely named temporary file and hands its full path back
    ''' through NomArchDat. GetTempFileName creates the empty file first, and the StreamWriter then
    ''' overwrites it with UTF-8 text.
    ''' </summary>
    Public Sub HTML_PrepDat(Ctx As HttpListenerContext, Dat As String, ByRef NomArchDat As String)
        Dim NomArch As String

        NomArch = My.Computer.FileSystem.GetTempFileName()
        Using sw As System.IO.StreamWriter = New StreamWriter(NomArch)
            sw.Write(Dat)
            sw.Flush()
            sw.Close()
        End Using
        NomArchDat = NomArch

    End Sub

    ''' <summary>
    ''' Appends jQuery handlers, without a script tag, that swap folder icons when the collapse
    ''' element Id is shown or hidden. The selector ".glyphicon" is not limited to that element, so
    ''' every glyphicon on the page changes.
    ''' </summary>
    Public Sub HTML_Script_Agr(ByRef SB As StringBuilder, Id As String)
        SB.AppendLine("$('#" & Id & "').on('shown.bs.collapse', function () {")
        SB.AppendLine("   $("".glyphicon"").removeClass(""glyphicon-folder-close"").addClass(""glyphicon-folder-open"");")
        SB.AppendLine("});")
        SB.AppendLine("$('#" & Id & "').on('hidden.bs.collapse', function () {")
        SB.AppendLine("   $("".glyphicon"").removeClass(""glyphicon-folder-open"").addClass(""glyphicon-folder-close"");")
        SB.AppendLine("});")
        SB.AppendLine("")
    End Sub

    ''' <summary>
    ''' Writes one table row with class Cls and one cell for each entry of Cams, in Cams order
    ''' rather than table order. Column names are matched case-insensitively, and a name with no
    ''' matching column produces no cell. CamsFmt and CamsAln are read by the same index, so all
    ''' three arrays must have the same length.
    ''' </summary>
    Public Sub HTML_Tbl_Det_Agr(ByRef SB As StringBuilder, Row As DataRow,
                             Cls As String, Cams() As String, CamsFmt() As String, CamsAln() As String,
                             Optional ExpMntMil As Boolean = False)

        SB.AppendLine(String.Format("<tr class='{0}'>", Cls))
        ' For each requested name, the row's columns are scanned until one matches. Exit For stops
        ' the scan there, so each requested name yields at most one cell.
        For i = 0 To Cams.Count - 1
            For Each col As DataColumn In Row.Table.Columns
                If col.ColumnName.ToLower = Cams(i).ToLower Then
                    SB.AppendLine("<td>")
                    Select Case Cams(i)
                        Case "AnoMes"
                            ' The Select Case is case-sensitive, unlike the match above, so only
                            ' the exact name "AnoMes" goes through AnoMes_Edt.
                            SB.AppendFormat("<p  class='" & CamsAln(i) & "'>{0:" & CamsFmt(i) & "}</p>", AnoMes_Edt(CStr(Row(Cams(i))), " "))
                        Case Else
                            ' Columns starting with Mnt_ are converted to Decimal and divided by
                            ' 1000 when ExpMntMil is set. For example, 2500000 with "#,##0.00"
                            ' shows as 2,500.00 in a culture with comma grouping. CDec throws on
                            ' DBNull.
                            If col.ColumnName.StartsWith("Mnt_") Then
                                Dim mnt As Decimal = CDec(Row(Cams(i)))
                                If ExpMntMil Then
                                    mnt = mnt / 1000
                                End If
                                SB.AppendFormat("<p  class='" & CamsAln(i) & "'>{0:" & CamsFmt(i) & "}</p>", mnt)
                            Else
                                ' The format is spliced into the placeholder. An empty CamsFmt
                                ' gives "{0:}", which uses the value's default ToString.
                                SB.AppendFormat("<p  class='" & CamsAln(i) & "'>{0:" & CamsFmt(i) & "}</p>", Row(Cams(i)))
                            End If
                    End Select
                    SB.AppendLine("</td>")
                    Exit For
                End If
            Next
        Next
        SB.AppendLine("</tr>")


    End Sub

    ''' <summary>
    ''' Colour-aware version used by the company, branch and stock reports. String-typed cells get
    ''' no background, are printed as text, and the first listed column can be blanked when EsBlnCod
    ''' is set. Other cells get tdBkClr(i) as background and can be bold. Names are matched
    ''' case-sensitively here, and tdBkClr must have at least as many entries as Cams.
    ''' </summary>
    Public Sub HTML_Tbl_Det_Agr(ByRef SB As StringBuilder, Row As DataRow,
                             Cls As String, Cams() As String, CamsFmt() As String, CamsAln() As String, tdBkClr() As String,
                             Optional ExpMntMil As Boolean = False, Optional EsBold As Boolean = False, Optional EsBlnCod As Boolean = False, Optional CntColBln As Integer = 1)

        Dim Edt As Boolean = False
        SB.AppendFormat("<tr class='{0}'>", Cls)
        For i = 0 To Cams.Count - 1
            For Each col As DataColumn In Row.Table.Columns
                ' Edt is recomputed for every column scanned, but it is only used when a column
                ' matches, and only the first Cams entry (i = 0) can be blanked.
                If i = 0 And EsBlnCod Then
                    Edt = True
                Else
                    Edt = False
                End If

                If col.ColumnName = Cams(i) Then
                    If col.DataType.Name = "String" Then
                        SB.AppendLine("<td>")
                        Dim txtFrm As String = String.Format("<p class='{0}'>", CamsAln(i))
                        ' The bold or plain template keeps the {0:fmt} placeholder. Strings ignore
                        ' format specifiers because they are not IFormattable, so text cells print
                        ' unchanged.
                        txtFrm += IIf(EsBold, "<b>{0:" & CamsFmt(i) & "}</b></p>", "{0:" & CamsFmt(i) & "}</p>")

                        ' CStr throws on DBNull, so string columns listed in Cams must not be
                        ' null.
                        Dim vlr As String = CStr(Row(Cams(i)))
                        If Edt Then vlr = ""

                        Select Case Cams(i)
                            Case "AnoMes"
                                SB.AppendFormat(txtFrm, AnoMes_Edt(vlr, " "))
                            Case Else
                                SB.AppendFormat(txtFrm, vlr)
                        End Select
                    Else
                        SB.AppendLine("<td style='background-color:" & tdBkClr(i) & "'>")
                        Dim txtFrm As String
                        ' Mnt_ columns are scaled by 1000 exactly as in the other overload, so
                        ' tables and charts agree when ExpMntMil is set.
                        If col.ColumnName.StartsWith("Mnt_") Then
                            Dim mnt As Decimal = CDec(Row(Cams(i)))
                            If ExpMntMil Then
                                mnt = mnt / 1000
                            End If
                            ' IIf evaluates both String.Format calls before choosing one, so the
                            ' value is always formatted twice; only the result matching EsBold is
                            ' kept.
                            txtFrm = CStr(IIf(EsBold, String.Format("<p class='" & CamsAln(i) & "'><b>{0:" & CamsFmt(i) & "}</b></p>", mnt), String.Format("<p class='" & CamsAln(i) & "'>{0:" & CamsFmt(i) & "}</p>", mnt)))
                            SB.AppendFormat(txtFrm)
                        Else
                            txtFrm = CStr(IIf(EsBold, String.Format("<p class='" & CamsAln(i) & "'><b>{0:" & CamsFmt(i) & "}</b></p>", Row(Cams(i))), String.Format("<p class='" & CamsAln(i) & "'>{0:" & CamsFmt(i) & "}</p>", Row(Cams(i)))))
                            SB.AppendFormat(txtFrm)
                        End If
                    End If

                    SB.AppendLine("</td>")
                    Exit For
                End If
            Next
        Next
        SB.AppendLine("</tr>")


    End Sub

    ''' <summary>
    ''' Writes a clickable group header row that spans ColSpan columns. Its data-target (normally
    ''' "." plus a class the detail rows carry) lets Bootstrap collapse show or hide that group. The
    ''' label and the value formatted with Fmt are printed in bold after a plus icon, indented by
    ''' CntSpc spaces.
    ''' </summary>
    Public Sub HTML_Tbl_Det_GrpEnc_Agr(ByRef SB As StringBuilder, Vlr As Object,
                                       Lbl As String, Fmt As String, Aln As String, ColSpan As String,
                                   Id As String,
                                   Optional Cls As String = "",
                                   Optional DataTarget As String = "", Optional CntSpc As Integer = 0)

        Dim Spc As New String(" "c, CntSpc)
        ' Browsers collapse runs of ordinary spaces, so each space becomes &nbsp; to keep the
        ' indent. For example, CntSpc 4 gives four &nbsp; entities before the icon, placing a date
        ' level under its branch.
        Spc = Spc.Replace(" ", "&nbsp;")
        SB.AppendFormat("<tr class='{0} hand' Id='{1}' data-toggle='collapse' data-target='{2}'>", Cls, Id, DataTarget)
        SB.AppendLine("<td colspan='" & ColSpan & "'>")
        SB.AppendFormat("<p class='{0}'>{1}", Aln, Spc)
        SB.AppendLine("   <a href='#'>")
        SB.AppendLine("     <span class='glyphicon glyphicon-plus'></span>")
        SB.AppendLine("   </a>")
        SB.AppendFormat("    <b>{0} {1:" & Fmt & "}</b></p>", Lbl, Vlr)
        SB.AppendLine("</td>")
        SB.AppendLine("</tr>")
    End Sub

    ''' <summary>
    ''' Writes a bold subtotal row with one cell per entry of Vlrs, each formatted with Fmts(i) and
    ''' aligned with Aln(i). A colspan is added only when ColSpan(i) is non-empty. Callers pass
    ''' ColSpan {"3", "", ""}, so the first cell covers the product, description and unit columns
    ''' and the two totals fall under Cantidad and Venta neta.
    ''' </summary>
    Public Sub HTML_Tbl_Det_GrpPie_Agr(ByRef SB As StringBuilder, Vlrs() As Object, Fmts() As String, Aln() As String, ColSpan() As String, Optional Clr As String = "")
        SB.AppendLine("<tr class='" & Clr & "'>")
        For i = 0 To Vlrs.Count - 1
            Dim cls As String = CStr(IIf(String.IsNullOrEmpty(ColSpan(i)), "", " colspan='" & ColSpan(i) & "'"))
            SB.AppendFormat("<td{0}>", cls)
            SB.AppendFormat("<p class='" & Aln(i) & "'><b>{0:" & Fmts(i) & "}</b></p>", Vlrs(i))
            SB.AppendLine("</td>")
        Next
        SB.AppendLine("</tr>")
    End Sub

    ''' <summary>
    ''' Muestra el menu horizontal
    ''' </summary>
    Public Function HTML_Nav(ByRef Ctx As HttpListenerContext, IdxActive As MnuID, ByRef r As RutArg) As String

        ' Builds the top navigation bar. The session entry stored in r.Ssn under r.IDSsn decides
        ' whether the Consultas dropdown appears and whether the right side offers logout with the
        ' user's name or login. Each entry goes through HTML_LINav with its MnuID so the current
        ' page (IdxActive) can be marked.
        Dim lnk As String, RutBcdApp As String, KeySsn As String, InfLgn As LoginInfo
        Dim Cde As StringBuilder = New StringBuilder


        'Obtiene la ruta absoluta del bocado, y podria obtenerla de la estructura de session
        RutBcdApp = "http://" & Ctx.Request.UserHostName.ToString & "/"

        KeySsn = r.IDSsn

        ' ContainsKey guards the cast, so a visitor without a stored session gets a fresh
        ' LoginInfo and sees the menu driven by its default EsLogin.
        If r.Ssn.ContainsKey(KeySsn) Then
            InfLgn = CType(r.Ssn(KeySsn), LoginInfo)
        Else
            InfLgn = New LoginInfo
        End If

        'Obtiene el estado de la session
        With Cde

            'Encabezado
            .AppendLine("<nav class='navbar navbar-default' role='navigation'>")
            .AppendLine("<div class='container'>")

            ' Slogan o marca
            .AppendLine(" <div class='navbar-header'>")
            .AppendLine("    <button type='button' class='navbar-toggle' data-toggle='collapse' data-target='#dalrenixNavbar'>")
            .AppendLine("        <span class='icon-bar'></span>")
            .AppendLine("        <span class='icon-bar'></span>")
            .AppendLine("        <span class='icon-bar'></span>")
            .AppendLine("    </button>")
            ' The brand icon is embedded as a data URI, so the navbar needs no separate image
            ' request.
            .AppendLine("    <a class='navbar-brand' href='#'><img height='20px' width='20px' alt='Dalrenix Web Server' src='data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAHkAAABkCAYAAACisp8MAAAABGdBTUEAALGPC/xhBQAAACBjSFJNAAB6JgAAgIQAAPoAAACA6AAAdTAAAOpgAAA6mAAAF3CculE8AAAACXBIWXMAAA7CAAAOwgEVKEqAAAAAGXRFWHRTb2Z0d2FyZQBwYWludC5uZXQgNC4wLjE2RGmv9QAAClNJREFUeF7tnXuMHVUdx/vgXRBSsFYKi4BSbOVhSVqCCBGkYpUEqaiQkEIiWg1ECRqRP4wivhopIm2xyio+EEGBQCIEX1jQaH2EBKQiQqvS2tdiS9vd5e7uvevnO/O7l84ys3emZQ47vb9P8s3MnHvO/OZ8z97ZuTPnnBnnOI7jOI7zStA3PNxVq9cXNxqNOcPDw1NZTkFHoKMk0rok2z4OnYFmDg4OvpP04yW2j2V5GMspLKdKSkOz0JvYfkMzjeXJLKejaP/6HM0ivWtoaOiSgUbjTLanadukss34JyKVfT16LZqGdIzHsJyJjrMyx6BmXaJjYjmDfZ/KUvGUpjxZUjyVPdRsqi5UZiIVOY/lMMsH0TK0BH0bfdfUjW619dvr9fpvyH4Xy9+xfYfpB+hmtBRpH9L30X3oR0hlm2n3oh9bmvRDpHzd7HN1vdF4mPXlSDEVW3ma8e9Gt6NvIcWLjpPjuU3HZJ91a5tlsy6S1u9EqqOOZ6mVSRWfK96Ser1x09Ob+z5jdlWTnt7GEZj6PSrmZLADmV3VZP32wbPiqjhp8AUY3NpbW2N2VQ/qML6vNnRhXB0nDU7XPfwfO9Msqx78z9GFxfVWHyeFrf0D6/FosllWPTZtr11IBQasPk4KPb21TWZXNenpr11qdXFS4AuwtjY09AGzq3r07OhbwEXFaquPk0JvbXAVLV3dU/WG7bWvWF2cDDZsq602u6rJxr6B0zgd3YB0U0I3I1wvSTdUlq/b0n+52VVd+GM9kMroNqVuP7pekm7DTjWbHMdx8sLpY190uE4jgaSbJAfpdN5psnrvY9aHg8DnoJUEDwKxHkF6CvRN1HyK0ym6BQvON+vDQeBL0D/jJigfYg2hwQ7WMrM+HAS9UcGtDZySwevlZn0YCPh29HuL7wQAv7vN/jAQ8yMEXROHd8oGrzeiT5n9YSCgutOoc4ITALx+HL3P7C8fgqnDWrCraidqZPVXe6M1QfkQ7Cq01uI7JYPX29DHzP4wEFC/2bbGh+CUDX7/Fc01+8uHmAcQ8Kk4vBMC/P4pOtGaoHwIdjXaZPFzQf460o0M167pIrM/DATULbZt1n65IP+TLNQxXJ3Omx3cXfl0CzrJ7A8DAZ9F9bj52kPeVWg+qwezfI2ruPBuL7O/XAg0AV1K0KLf4itYHGC7ccYyNJYeK+rU0Rc3Xz7IH+4HvLN70Fj7oyfRkLVfW8i7Fp1lu4ggeT+kftUfd6VqIZqHRxPNsjAQcG8Cz0UN1nND9utYtPoksT0ZLUD6Y9nsSpXuUf8R3w4028JAwEMIrOGZhR4rkn+W7SKC7bchXWk7bcCnsOOPCfg6pDG/RU7V29Fs20UEyecX2Ucngj9iC6uHmG3lQzBdVZ+iAyiIfhdPs900T/kL44+cLPDoRaSB5vuadeVDMH2Lv2PHkBvKHGm7iGD7HUj/a5xRwKMVZlk4CPoutNGOoS3kHUB6wJ1oZD5Sp7/NcS4nCzxaapaFgZia4OyLcfh8WENqQpcJtpsI0k8g7RqWuvftSteX0BlmWRholNMJ+ijL3JD/31bcqQI02AUo97QO5NX/4sdZDfPs09k9aKh9aLAvRK2XE/KrS9A1tgtnrEODnY0KDYEh/0or7lQBGuxi9LS1X17+YsUj2B7vyiezLCw08CKU+7EieXvQ16x4C9J+gZ5zjaorza5wEFR3px6x9ssF+XU362UTlpD+tziHkwUefc7sCgdxdePi2fgQ8kH++614C9Lmo+csi5MBHn3SLAsHQQuNViSvbqrfaMVbkKbJwHM/2OhE8Een6/lmWRgIqLmzCo1WJL/+786xXbQg7RnL4mSAR+o8n3gkWzoE/AQqNFqR/F+34hEkjSftBKQuLM4o4NEFZls4CLqE2LlHK5K/hr5sxSNI1o0UjaX1U/Uo4M/z6FyzLQzE1WjFQlfD5F858kDZnoT+g3IPpelE8OcnLI4328JAUI1WzP1YUZD/KivegjT1rfYJydtzulkWDhpGoxVfsAPIBfk/bcVbWCN7t9s24FH490cQtOhoxb+j91jxFqRpOI2m7H0CaUSjKyn5pndATTfLCoH1xW+DqhDaldGKuhI/yHbTgo90dX0kerMrVTPQ0fgUbp5MgqnTu3omFB2tWN13IHQaNJYGOus0UnS0YriJSpzdg8bST55CP3fIfx063HbhvNrQJnuh1H/WpOtUradOhUY2kD8xWtF5FaE9dBE0iWWi92QTPtNrYB9FRU7VO1BitCLbGi+lYamubM3Gvle+/5t2ijIvuQk8XQ1XBMrorSaJXv4k+8u62oBnvWh/sywcBJ1px9AW8gr1yEw8NeEjnS0WxLmcLPBoEwrbyATU27vvsWNoC3nVwD9HIwey6VRUaChNJ4JH4RuZuOo8X2S0oobA6ClVYi4L0i5DPiXyKOCPeMIsCwdBdSGQG/Lrm/wWVkcOgfEhqW3AI02tcatZFgbidhH0pvgQ2kNePTdegRJTHLD9VnS/ZXMywKM1LII/VpyHck+CSl79bPoGq4mfAKRdiZ6PczlZ4NEfzLJwEPT9Fj8X5N+C5rKa+DlG2uI4h5MFHvWyuM0sCwNBD0WfjQ+hPeRVJ/vE6IgmfNYd53KywKNn0MseyZYKAdUfOndPSvLqW7zIiicgfTHSqVzTEvWPIRXumUIZXVim7WtXJD/ki7pBhZ0DRBD0WqtXLsj/X3SZFU9A+ruRZuq7F/1sjEizvD+A/oH021TSVIbN9TSp/7NeEXgnSttnUckP+TJPPmFj8Qf9u4qCEbjIqVr82YpXCo5b3YI1d1h03xjNQXoB90jp8xlUd8+YrpnK6InTw3ETtoe8PSy+asUrA8d9LdIzcn2DNyB9W3VG0nPwdSOkwXp3o1OteLWhIh9EuV8SQt41aKEVrwwc82Mo8Yyc7VTsM90DCN+xrgyoyPWoP6p1Dsire9KHWfFKwDF/CBWaaYj8e0YjU4lZKPeDBPL+j8XnrXhl4Lh1xV+0U6L++CfbLqoLdVGPzCI/nfQTQH/hen3uzi9rHsvS22r0vzj3TyjyrkfvNZuqDRVZRJ38rWwjwBfdtesym6oLFZmGVsTVcnYGX842m6oL9ZhIRTS35b/iajlN8ERdcs4xq6oLlTgWqfO8z205AjzR3bFwr6stCyqhx4GF3q3YQZxsNlUbGliDzwoNgekgTjGbqguVUOf51ajQ+5w6hN9iy1FmVXWhIpraYV1cJ2dn8OU0FnubVdWFSqiR10e1ciLwQ+/I+BNKTLxeWajTBCqzKq6e0wRPulH40QxlQWU+ijQB23LTMup5F8vmyPdOkkb56wnVh/Fgz56Xm0pqXo+LOlAX07h64+sUluF6aziO4zidzbhx/wfDhy1SgcU6+wAAAABJRU5ErkJggg=='/></a>")
            .AppendLine(" </div>")

            ' Opciones
            .AppendLine("<div class='collapse navbar-collapse' id='dalrenixNavbar'>")

            .AppendLine("<ul class='nav navbar-nav'>")
            Dim subMnu As String = ""

            .AppendLine(HTML_LINav(IdxActive, MnuID.Inicio, Gen.HTML_ALnk(RutBcdApp, "Inicio", subMnu)))
            'Opciones principales solo si el usuario ha hecho logín

            If InfLgn.EsLogin Then

                .AppendLine(" <li class='dropdown'>")
                .AppendLine("     <a class='dropdown-toggle' data-toggle='dropdown' href='#'>Consultas <span class='glyphicon  glyphicon-triangle-bottom'/></a>")
                .AppendLine("     <ul class='dropdown-menu'>")
                .AppendLine(HTML_LINav(IdxActive, MnuID.F4, Gen.HTML_ALnk(RutBcdApp & "F4", "Consulta de producto (F4)", "")))
                .AppendLine(HTML_LINav(IdxActive, MnuID.CslRsmGrcl, Gen.HTML_ALnk(RutBcdApp & "CslRsmGrcl", "Resumen Gerencial Dalrenix", "")))

                .AppendLine("<li role='separator' class='divider divider-bg'></li>")
                .AppendLine(HTML_LINav(IdxActive, MnuID.CslVtaSuc, Gen.HTML_ALnk(RutBcdApp & "CslVtaSucPmt", "Consulta de Ventas por sucursal", "")))
                .AppendLine(HTML_LINav(IdxActive, MnuID.CslVtaCia, Gen.HTML_ALnk(RutBcdApp & "CslVtaCiaPmt", "Consulta de Ventas por compañia", "")))
                .AppendLine(HTML_LINav(IdxActive, MnuID.CslExsSuc, Gen.HTML_ALnk(RutBcdApp & "CslExsSucPmt", "Consulta de existencias por sucursal", "")))

                .AppendLine("<li role='separator' class='divider divider-bg'></li>")
                .AppendLine(HTML_LINav(IdxActive, MnuID.VtaDiaPrd, Gen.HTML_ALnk(RutBcdApp & "VtaDiaPrdPmt", "Ventas diarias por producto", "")))
                .AppendLine(HTML_LINav(IdxActive, MnuID.VtaPerPrd, Gen.HTML_ALnk(RutBcdApp & "VtaPerPrdPmt", "Ventas por período", "")))
                .AppendLine(HTML_LINav(IdxActive, MnuID.VtaPerSuc, Gen.HTML_ALnk(RutBcdApp & "VtaPerSucPmt", "Ventas por período/Sucursal", "")))
                .AppendLine("     </ul>")
            End If
            .AppendLine("</ul>")

            .AppendLine("<ul class='nav navbar-nav navbar-right'>")
            'Selecciona un login o logout dependiendo si hay o no session activa
            If InfLgn.EsLogin Then
                lnk = RutBcdApp & "logout"
                ' Both the logout and login links use MnuID.Login, so either one is marked active
                ' when a page passes that ID.
                .AppendLine(HTML_LINav(IdxActive, MnuID.Login, Gen.HTML_ALnk(lnk, "<span class='glyphicon glyphicon-user'></span> " & InfLgn.NomUsr, subMnu)))
            Else
                lnk = RutBcdApp & "login"
                .AppendLine(HTML_LINav(IdxActive, MnuID.Login, Gen.HTML_ALnk(lnk, "<span class='glyphicon glyphicon-user'></span> Login", subMnu)))
            End If

            ' TimeSpan.Days drops the fractional day. 29 days 23 hours shows 29, 12 hours shows
            ' nothing because it gives 0, and a past expiry gives a negative count and is hidden
            ' too, so the notice appears only for 1 to 29 whole days.
            Dim DifFch As TimeSpan = r.FchExp - Now
            If DifFch.Days > 0 And DifFch.Days < 30 Then .AppendFormat("<li><a href='#'>[{0} días para expirar]</a></li>", DifFch.Days)
            .AppendLine("</ul>")
            .AppendLine("</div>")
            .AppendLine("</div>")
            .AppendLine("</nav>")

        End With

        Return Cde.ToString
    End Function

    ''' <summary>
    ''' Shows one price panel from the first row of DT (DscPrd and Prc). An empty DT throws
    ''' IndexOutOfRangeException on Rows(0). With "#,###.00", 1234.5 prints as 1,234.50 under comma
    ''' grouping, and 0.5 prints as .50 because # suppresses the leading zero.
    ''' </summary>
    Public Function HTML_PrcCsl(Ctx As HttpListenerContext, DT As DataTable)

        Dim Cde As StringBuilder = New StringBuilder

        Cde.AppendLine("<div class='container-fluid text-center vertical-center'>")
        Cde.AppendLine("<div class='row'>")
        Cde.AppendLine("<div class='col-xs-12 col-md-12'>")
        Cde.AppendLine("<div class='panel panel-primary'>")
        Cde.AppendLine("<div class='panel-heading'>")
        Cde.AppendLine("Consulta de precios")
        Cde.AppendLine("</div>")
        Cde.AppendLine("<div class='panel-body'>")
        Cde.AppendFormat("<div class='text-center'><h2>{0}<h2></div><br/>", DT.Rows(0)("DscPrd"))
        Cde.AppendFormat("<div class='text-right'><h1>{0:#,###.00}</h1></div><br/>", DT.Rows(0)("Prc"))
        Cde.AppendLine("</div>")
        Cde.AppendLine("</div>")
        Cde.AppendLine("</div>")
        Cde.AppendLine("</div>")


        Return Cde.ToString
    End Function
    ''' <summary>
    ''' Builds a grid of tables (Msa) grouped by column Asrv. Each group starts with a header item
    ''' showing NomAsrv, followed by one coloured button per row that links to VD_MsaCta with that
    ''' row's Msa. Groups are detected by comparing each row's Asrv with the previous one, so rows
    ''' must be sorted by Asrv; an unsorted A, B, A would print two A headers.
    ''' </summary>
    Public Function HTML_VD_CslMsa(Ctx As HttpListenerContext, DT As DataTable) As String

        Dim Cde As StringBuilder = New StringBuilder
        Dim eta As String, nmb As String, msa As Integer
        Dim strMsa As String, nomMsa As String, eti As String
        Dim strRutAbsBcd As String

        'Obtiene la ruta absoluta del bocado, y podria obtenerla de la estructura de session
        strRutAbsBcd = "http://" & Ctx.Request.UserHostName.ToString & "/"

        Cde.AppendLine("<h1>Mesas</h1>")

        If DT.Rows.Count > 0 Then

            Cde.AppendLine("<div class='flexcontainer'>")
            Dim i As Integer = 0
            Dim drw As DataRow = DT.Rows(i)

            ' Both loops share i and drw, and the inner one advances them. VB's And does not
            ' short-circuit, so the inner test still reads drw after i reaches the end. drw is
            ' therefore advanced only while i is in range, which keeps it on the last valid row.
            Do While i < DT.Rows.Count
                eta = CStr(drw("Asrv"))
                Dim pen As Boolean = True
                Do While i < DT.Rows.Count And eta = drw("Asrv")
                    eti = CStr(drw("Asrv"))
                    nmb = CStr(drw("NomAsrv"))
                    msa = CInt(drw("CntCta"))
                    ' pen lets only the first row of each group write the header item; it is reset
                    ' to True for every new group.
                    If pen Then
                        Cde.AppendLine("<div class='flexitemhead bg-blue3'>")
                        Cde.AppendFormat("<a class='btn btn-default' href='#{0}' >{1}</a>", eti, nmb)
                        Cde.AppendLine("</div>")
                        pen = False
                    End If

                    strMsa = CStr(drw("Msa"))
                    nomMsa = CStr(drw("NomMsa"))

                    ' The stored colour integers are converted by Color_Long2RGB, and the same
                    ' inline style colours both the item and its button.
                    Dim BkClr As Color = Color_Long2RGB(CInt(drw("BkClrAsrv")))
                    Dim FoClr As Color = Color_Long2RGB(CInt(drw("FoClrAsrv")))

                    Dim sty As String = String.Format("background-color: rgb({0}, {1}, {2}); color:rgb({3},{4}, {5});",
                                                      BkClr.R, BkClr.G, BkClr.B,
                                                      FoClr.R, FoClr.G, FoClr.B)
                    Cde.AppendLine(String.Format("<div class='flexitem' style='{0}'>", sty))
                    Cde.AppendLine(String.Format("<a class='btn btn-default' style='{0}' href='{1}VD_MsaCta?Msa={2}' >{3}</a>", sty, strRutAbsBcd, strMsa, nomMsa))

                    'Cliente asignado
                    If drw("CntCta") > 0 Then
                        Cde.AppendFormat("<p class='text-right'><span class='glyphicon glyphicon-user'></span>&nbsp;{0}</p>", drw("CntCta"))
                    End If

                    Cde.AppendLine("</div>")
                    i += 1
                    If i < DT.Rows.Count Then drw = DT.Rows(i)
                Loop

            Loop
            Cde.AppendLine("</div>")
        Else
            Cde.AppendLine(GenHTML.HTML_AlertWarn("No hay datos"))
        End If


        Cde.AppendLine("</body>")
        Cde.AppendLine("</html>")

        Return Cde.ToString

    End Function

    ''' <summary>
    ''' Shows the accounts of a table. Each row of "Ctas" becomes a link numbered from 0 that
    ''' reopens VD_MsaCta with that row's Msa and IdDoc. Below them, each row of "MsaCta" is listed
    ''' with product, description and quantity. Nothing is written when "Ctas" is empty.
    ''' </summary>
    Public Function HTML_VD_MsaCta(Ctx As HttpListenerContext, PmtDic As Dictionary(Of String, String), DS As DataSet) As String

        Dim DTCta As DataTable, DTMsaCta As DataTable
        Dim Cde As StringBuilder = New StringBuilder
        Dim MsaAct As String
        Dim strRutAbsBcd As String, IdDocAct As String

        'Obtiene la ruta absoluta del bocado, y podria obtenerla de la estructura de session
        strRutAbsBcd = "http://" & Ctx.Request.UserHostName.ToString & "/"

        If PmtDic.ContainsKey("Msa") Then
            MsaAct = PmtDic("Msa")
        Else
            MsaAct = CStr(1)
        End If

        If PmtDic.ContainsKey("IdDoc") Then
            IdDocAct = PmtDic("IdDoc")
        End If

        DTCta = DS.Tables("Ctas")
        If DTCta.Rows.Count > 0 Then

            Cde.AppendLine("<h1>Cuenta</h1>")
            Cde.AppendLine("<div class='row'>")
            Dim i As Integer = 0
            For Each fila As DataRow In DTCta.Rows
                MsaAct = CStr(fila("Msa"))
                IdDocAct = CStr(fila("IdDoc"))
                ' The link text is the row's position i, so the first account shows as 0.
                Cde.AppendLine(String.Format("<a href='{0}VD_MsaCta?Msa={1}&IdDoc={2}'>{3}</a>&nbsp;", strRutAbsBcd, MsaAct, IdDocAct, i))
                i += 1
            Next
            Cde.AppendLine("</div>")

            DTMsaCta = DS.Tables("MsaCta")
            Cde.AppendLine("<div class='row'>")
            Cde.AppendLine("<div class='table-responsive'>")
            Cde.AppendLine("<table class='table table-hover' id='MsaCta'>")

            For Each drw As DataRow In DTMsaCta.Rows
                Dim etp As String = ""
                ' The case-insensitive overload picks Prd, DscPrd and CntPed, printing the
                ' quantity as a whole number with grouping.
                HTML_Tbl_Det_Agr(Cde, drw, etp, {"Prd", "DscPrd", "CntPed"}, {"", "", "#,##0"}, {"text-left", "text-left", "text-right"})
            Next
            Cde.AppendLine("</div>")
            Cde.AppendLine("</table>")

        End If

        Return Cde.ToString
    End Function

    ''' <summary>
    ''' Lists product sales grouped by branch (Suc) and then by date (FchDoc), with collapsible
    ''' headers for both levels, a subtotal row after each date and a total row after each branch.
    ''' Rows must be sorted by Suc and then FchDoc, because a group ends at the first row whose key
    ''' differs.
    ''' </summary>
    Public Function HTML_VtaDiaPrdAgp2(DT As DataTable) As String

        Dim stbHTML As New StringBuilder
        Dim strEtpDat As String, FchDoc As Date = Nothing
        Dim Id_Hdr As String
        Dim Etd As String = Nothing

        ' Each two-element array (upper bound 1) keeps quantity at index 0 (CntVta) and amount at
        ' index 1 (MntVta).
        Dim TotSuc(1), SbtFch(1), TotGrl(1) As Decimal 'Subtotales y total

        If DT.Rows.Count > 0 Then

            With stbHTML
                .AppendLine("<div class='table-responsive'>")
                .AppendLine("<table class='table table-hover' id='VtaDiaPrd'>")
                .AppendLine("<tr>")
                .AppendLine("<th>Producto</th><th>Descripción</th><th>U/M</th><th class='text-right'>Cantidad</th><th class='text-right'>Venta neta</th>")
                .AppendLine("</tr>")

                Dim i As Integer = 0
                Dim drw As DataRow = DT.Rows(i)
                Do While i < DT.Rows.Count
                    Etd = CStr(drw("Suc"))

                    'Resetea el subtotal
                    TotSuc(0) = 0
                    TotSuc(1) = 0

                    Dim pen As Boolean = True
                    ' As in HTML_VD_CslMsa, And does not short-circuit, so drw must stay on a
                    ' valid row; it is only advanced while i is in range.
                    Do While i < DT.Rows.Count And Etd = drw("Suc")
                        Id_Hdr = CStr(drw("Suc"))
                        If pen Then
                            ' The branch header targets the class equal to the Suc code, and each
                            ' date header targets that code followed by the yyyyMMdd date. Detail
                            ' rows carry both classes, so collapsing a branch hides all its rows
                            ' and collapsing a date hides only that date's rows.
                            Dim Id As String = "." & Id_Hdr
                            HTML_Tbl_Det_GrpEnc_Agr(stbHTML, drw("NomSuc"), "Sucursal", "", "text-left", "5", Id_Hdr, "info", Id, 0)
                            pen = False
                        End If

                        FchDoc = CDate(drw("FchDoc"))
                        'Resetea el subtotal
                        SbtFch(0) = 0
                        SbtFch(1) = 0

                        Dim pen2 As Boolean = True
                        ' The date level continues while both the branch and the date match, so a
                        ' date shared by two branches still starts a new date group.
                        Do While i < DT.Rows.Count And Etd = drw("Suc") And FchDoc = drw("FchDoc")
                            strEtpDat = String.Format("{0:yyyyMMdd}", drw("FchDoc"))

                            If pen2 Then
                                Dim Id As String = "." & Id_Hdr & strEtpDat
                                HTML_Tbl_Det_GrpEnc_Agr(stbHTML, drw("FchDoc"), "Fecha", "dd/MM/yyyy", "text-left", "5", strEtpDat, "bg-blue2", Id, 4)
                                pen2 = False
                            End If

                            ' The cell values are added to a Decimal through late binding, so
                            ' CntVta and MntVta must not be DBNull.
                            SbtFch(0) += drw("CntVta")
                            SbtFch(1) += drw("MntVta")

                            Dim strTblGrpHTML As String = Id_Hdr & " " & Id_Hdr & strEtpDat & " collapse in "

                            GenHTML.HTML_Tbl_Det_Agr(stbHTML, drw, strTblGrpHTML,
                                                     {"Prd", "DscPrd", "UmPsn", "CntVta", "MntVta"},
                                                       {"", "", "", "#,##0", "#,##0.00"},
                                                       {"text-left", "text-left", "text-left", "text-right", "text-right"})
                            i += 1
                            If i < DT.Rows.Count Then drw = DT.Rows(i)
                        Loop
                        ' Branch totals are accumulated only from finished date subtotals, so each
                        ' sale is counted once.
                        TotSuc(0) += SbtFch(0)
                        TotSuc(1) += SbtFch(1)

                        GenHTML.HTML_Tbl_Det_GrpPie_Agr(stbHTML, {FchDoc, SbtFch(0), SbtFch(1)},
                                                            {"dd/MM/yyyy", "#,##0", "#,##0.00"}, 'Fmts
                                                            {"text-right", "text-right", "text-right"}, 'Aln
                                                            {"3", "", ""}, 'ColSpan
                                                            "bg-blue2")
                    Loop
                    TotGrl(0) = TotSuc(0)
                    TotGrl(1) = TotSuc(1)
                    GenHTML.HTML_Tbl_Det_GrpPie_Agr(stbHTML, {Etd, TotSuc(0), TotSuc(1)},
                                                            {"", "#,##0", "#,##0.00"}, 'Fmts
                                                            {"text-right", "text-right", "text-right"}, 'Aln
                                                            {"3", "", ""}, 'ColSpan
                                                            "info")
                Loop
                .Append("</table>")
            End With
        Else
            stbHTML.AppendLine(GenHTML.HTML_AlertWarn("No hay datos"))
        End If

        Return stbHTML.ToString
    End Function

    ''' <summary>
    ''' Groups product sales at three levels: branch (NomSuc), date (FchDoc) and category (Cat).
    ''' Each level has a collapsible header and a subtotal footer, and a grand total ends the table.
    ''' Rows must be sorted by those three keys. Detail rows and their column header start
    ''' collapsed, so a category header must be opened to see its products.
    ''' </summary>
    Public Function HTML_VtaDiaPrdAgp3(DT As DataTable) As String

        Dim strCat As String
        Dim Etc As String = Nothing, EtpDat3 As String = "", EtpDat2 As String = "", EtpDat As String = "", Etp As String
        Dim EtpCat As String = ""
        Dim FchDoc As Date = Nothing
        Dim stbHTML As New StringBuilder
        Dim sbCab As New StringBuilder
        Dim Etd As String = Nothing

        Dim TotSuc(1), SbtFch(1), SbtCat(1), TotGrl(2) As Decimal 'Subtotales y total

        If DT.Rows.Count > 0 Then

            With stbHTML
                .AppendLine("<div class='table-responsive'>")
                .AppendLine("<table class='table table-hover' id='VtaDiaPrd'>")
                'Para cada Sucursal
                Dim i As Integer = 0
                Dim drw As DataRow = DT.Rows(i)
                Do While i < DT.Rows.Count
                    Etd = CStr(drw("NomSuc")) 'Identificador de la Sucursal
                    'Resetea el subtotal
                    TotSuc(0) = 0
                    TotSuc(1) = 0
                    Dim pen As Boolean = True

                    Do While i < DT.Rows.Count And Etd = drw("NomSuc")
                        Etp = CStr(drw("NomSuc"))
                        If pen Then
                            EtpDat2 = Etp
                            ' Class names chain down the levels. For branch Norte, date string D
                            ' and category C, the date header targets ".NorteD", the category
                            ' header targets ".NorteDC", and detail rows carry "NorteDC". Date and
                            ' category headers also carry the branch class, so closing the branch
                            ' hides them as well.
                            HTML_Tbl_Det_GrpEnc_Agr(stbHTML, drw("NomSuc"), "Sucursal", "", "text-left", "5", Etp, "info", "." & EtpDat2, 0)
                            pen = False
                        End If

                        FchDoc = CDate(drw("FchDoc"))
                        'Resetea el subtotal
                        SbtFch(0) = 0
                        SbtFch(1) = 0

                        'Para cada fecha
                        Dim pen2 As Boolean = True
                        Do While i < DT.Rows.Count And Etd = drw("NomSuc") And FchDoc = drw("FchDoc")
                            EtpDat = String.Format("{0:yyyyMMdd}", drw("FchDoc"))

                            If pen2 Then
                                EtpDat3 = Etp & EtpDat
                                HTML_Tbl_Det_GrpEnc_Agr(stbHTML, drw("FchDoc"), "Fecha", "dd/MM/yyyy", "text-left", "5", EtpDat, "bg-blue2  " & EtpDat2, "." & EtpDat3, 4)
                                pen2 = False
                            End If

                            'Para cada Categorias
                            Etc = CStr(Gen.IsNull(drw("Cat"), ""))

                            'Resetea el subtotal
                            SbtCat(0) = 0
                            SbtCat(1) = 0

                            Dim pcat As Boolean = True
                            Do While i < DT.Rows.Count And Etd = Gen.IsNull(drw("NomSuc"), "") And FchDoc = drw("FchDoc") And Etc = Gen.IsNull(drw("Cat"), "")
                                strCat = CStr(Gen.IsNull(drw("Cat"), ""))
                                If pcat Then
                                    EtpCat = Etp & EtpDat & strCat
                                    HTML_Tbl_Det_GrpEnc_Agr(stbHTML, Gen.IsNull(drw("Cat"), ""), "Categoría", "", "text-left", "5", strCat, "bg-blue3  " & EtpDat3 & " " & EtpDat2, "." & EtpCat, 8)

                                    ' Each category gets its own column header row with the
                                    ' category's class, so the headings appear and disappear
                                    ' together with its products.
                                    .AppendFormat("<tr class='{0}'>", "collapse out " & EtpCat)
                                    .AppendLine("<th>Producto</th><th>Descripción</th><th>U/M</th><th class='text-right'>Cantidad</th><th class='text-right'>Venta neta</th>")
                                    .AppendLine("</tr>")

                                    pcat = False
                                End If
                                SbtCat(0) += drw("CntVta")
                                SbtCat(1) += drw("MntVta")

                                GenHTML.HTML_Tbl_Det_Agr(stbHTML, drw, "collapse " & EtpCat, {"Prd", "DscPrd", "UmPsn", "CntVta", "MntVta"}, {"", "", "", "#,##0", "#,##0.00"}, {"text-left", "text-left", "text-left", "text-right", "text-right"})
                                i += 1
                                If i < DT.Rows.Count Then drw = DT.Rows(i)
                            Loop
                            ' Totals roll up category, then date, then branch, then grand total,
                            ' each added only after the level below has finished.
                            SbtFch(0) += SbtCat(0)
                            SbtFch(1) += SbtCat(1)
                            GenHTML.HTML_Tbl_Det_GrpPie_Agr(stbHTML, {Etc, SbtCat(0), SbtCat(1)},
                                                                {"", "#,##0", "#,##0.00"}, 'Fmts
                                                                {"text-right", "text-right", "text-right"}, 'Aln
                                                                {"3", "", ""}, 'ColSpan
                                                                "bg-blue3")
                        Loop
                        TotSuc(0) += SbtFch(0)
                        TotSuc(1) += SbtFch(1)
                        GenHTML.HTML_Tbl_Det_GrpPie_Agr(stbHTML, {FchDoc, SbtFch(0), SbtFch(1)},
                                                            {"dd/MM/yyyy", "#,##0", "#,##0.00"}, 'Fmts
                                                            {"text-right", "text-right", "text-right"}, 'Aln
                                                            {"3", "", ""}, 'ColSpan
                                                            "bg-blue2")
                    Loop

                    ' The grand total sums every branch, and its footer follows the outer loop.
                    TotGrl(0) += TotSuc(0)
                    TotGrl(1) += TotSuc(1)

                    GenHTML.HTML_Tbl_Det_GrpPie_Agr(stbHTML, {Etd, TotSuc(0), TotSuc(1)},
                                                            {"", "#,##0", "#,##0.00"}, 'Fmts
                                                            {"text-right", "text-right", "text-right"}, 'Aln
                                                            {"3", "", ""}, 'ColSpan
                                                            "info")
                Loop

                GenHTML.HTML_Tbl_Det_GrpPie_Agr(stbHTML, {"Total", TotGrl(0), TotGrl(1)},
                                                            {"", "#,##0", "#,##0.00"}, 'Fmts
                                                            {"text-right", "text-right", "text-right"}, 'Aln
                                                            {"3", "", ""}, 'ColSpan
                                                            "info")

                .Append("</table>")

                .AppendLine("<script>")
                .AppendLine("$('#collapseDiv').on('shown.bs.collapse', function () {")
                .AppendLine("   $("".glyphicon"").removeClass(""glyphicon-folder-close"").addClass(""glyphicon-folder-open"");")
                .AppendLine("});")
                .AppendLine("$('#collapseDiv').on('hidden.bs.collapse', function () {")
                .AppendLine("   $("".glyphicon"").removeClass(""glyphicon-folder-open"").addClass(""glyphicon-folder-close"");")
                .AppendLine("});")
                .AppendLine("")
                .AppendLine("</script>")
            End With
        Else
            stbHTML.AppendLine("<p>No hay datos</p>")
        End If

        Return stbHTML.ToString
    End Function

    ''' <summary>
    ''' Lists products per branch (NomSuc). Every column other than Prd, DscPrd and NomSuc is a
    ''' value column whose name is a four-character prefix followed by a period code. Rows must be
    ''' sorted by branch; each branch gets a collapsible header and two heading rows.
    ''' </summary>
    Public Function HTML_VtaPerPrd(DT As DataTable, SelCntMnt As String) As String

        Dim Enc As New StringBuilder
        Dim Etd As String
        Dim IdEtd As String = Nothing

        If DT.Rows.Count > 0 Then

            Dim htmTblCol As New List(Of String)
            Dim htmTblFmt As New List(Of String)
            Dim htmTblAln As New List(Of String)
            Dim HTML_HDR As String
            Dim HTML_HDR_EXPT As String = ""

            HTML_HDR = "<th rowspan='2' class='text-center'>Producto</th><th rowspan='2' class='text-center'>Descripción</th>"

            '' Prepara las columnas
            '' Por las columnas del data table
            For Each col As DataColumn In DT.Columns
                Select Case col.ColumnName
                    Case "Prd", "DscPrd"
                        htmTblCol.Add(col.ColumnName)
                        htmTblFmt.Add("")
                        htmTblAln.Add("text-left")
                    Case "NomSuc"
                        '' estas columnas no se agregan se les dejo col para mantener la organización
                    Case Else
                        ' The four-character prefix is removed and the rest is edited as a period,
                        ' so the Cnt and Mnt columns of one period give the same heading text, and
                        ' the IndexOf test adds that heading only once.
                        Dim strCol As String = AnoMes_Edt(col.ColumnName.Substring(4), " ")
                        If HTML_HDR.IndexOf(strCol) = -1 Then
                            Select Case SelCntMnt
                                Case "1"
                                    HTML_HDR &= String.Format("<th class='text-right'>{0}</th>", strCol)
                                    HTML_HDR_EXPT &= "<th class='text-right'>UND</th>"
                                Case "2"
                                    HTML_HDR &= String.Format("<th class='text-right'>{0}</th>", strCol)
                                    HTML_HDR_EXPT &= "<th class='text-right'>Bs</th>"
                                Case "3"
                                    HTML_HDR &= String.Format("<th colspan='2' class='text-center'>{0}</th>", strCol)
                                    HTML_HDR_EXPT &= "<th class='text-right'>UND</th><th class='text-right'>Bs</th>"
                            End Select
                        End If


                        'cabecera
                        htmTblCol.Add(col.ColumnName)
                        ' Unit columns get whole numbers, and all others get a fixed two-decimal
                        ' amount format.
                        If col.ColumnName.StartsWith("Cnt") Then
                            htmTblFmt.Add("#,##0")
                        Else
                            htmTblFmt.Add("#,##0.00")
                        End If
                        htmTblAln.Add("text-right")
                End Select
            Next


            With Enc
                .AppendLine("<div class='table-responsive'>")
                .AppendLine("<table class='table table-hover table-striped' id='VtaPerPrd'>")
                Dim i As Integer = 0
                Dim drw As DataRow = DT.Rows(i)
                Do While i < DT.Rows.Count
                    'Identificador de la Sucursal
                    Etd = CStr(IsDBNullEx(drw("NomSuc"), "No_Suc"))

                    Dim dcmEts As Boolean = True
                    ' IsDBNullEx with "No_Suc" is applied identically in the group key, this loop
                    ' test and the header, so all three agree when NomSuc is null.
                    Do While i < DT.Rows.Count And Etd = IsDBNullEx(drw("NomSuc"), "No_Suc")
                        IdEtd = CStr(IsDBNullEx(drw("NomSuc"), "No_Suc"))
                        If dcmEts Then
                            ' The header spans DT.Columns.Count columns, which is the full width
                            ' of the table.
                            HTML_Tbl_Det_GrpEnc_Agr(Enc, IsDBNullEx(drw("NomSuc"), "No_Suc"),
                                                       "Sucursal", "", "text-left", CStr(DT.Columns.Count), IdEtd, "info", "." & IdEtd, 0)
                            ' Both heading rows carry the branch class and start expanded, so they
                            ' collapse together with the branch's products.
                            .AppendFormat("<tr class='collapse in {0}'>", IdEtd)
                            .AppendLine(HTML_HDR)
                            .AppendLine("</tr>")
                            .AppendFormat("<tr class='collapse in {0}'>", IdEtd)
                            .AppendLine(HTML_HDR_EXPT)
                            .AppendLine("</tr>")
                            dcmEts = False
                        End If

                        ' Pasa las columnas seleccionadas
                        GenHTML.HTML_Tbl_Det_Agr(Enc, drw,
                                                 "collapse in " & IdEtd, htmTblCol.ToArray, htmTblFmt.ToArray, htmTblAln.ToArray, False)
                        i += 1
                        If i < DT.Rows.Count Then
                            drw = DT.Rows(i)
                        End If
                    Loop
                Loop
                .Append("</table>")
            End With
        Else
            Enc.AppendLine("<p>No hay datos</p>")
        End If

        Return Enc.ToString

    End Function

    ''' <summary>
    ''' Same layout as HTML_VtaPerPrd, but grouped by period (AnoMes) with one value column per
    ''' branch. Rows must be sorted by AnoMes, and AnoMes is left out of the cells.
    ''' </summary>
    Public Function HTML_VtaPerSuc(DT As DataTable, SelCntMnt As String) As String

        Dim Enc As New StringBuilder
        Dim Etd As String
        Dim IdEtd As String = Nothing

        If DT.Rows.Count > 0 Then

            Dim htmTblCol As New List(Of String)
            Dim htmTblFmt As New List(Of String)
            Dim htmTblAln As New List(Of String)
            Dim HTML_HDR As String
            Dim HTML_HDR_EXPT As String = ""

            HTML_HDR = "<th rowspan='2' class='text-center'>Producto</th><th rowspan='2' class='text-center'>Descripción</th>"

            '' Prepara las columnas
            '' Por las columnas del data table
            For Each col As DataColumn In DT.Columns
                Select Case col.ColumnName
                    Case "Prd", "DscPrd"
                        htmTblCol.Add(col.ColumnName)
                        htmTblFmt.Add("")
                        htmTblAln.Add("text-left")
                    Case "AnoMes"
                        '' estas columnas no se agregan se les dejo col para mantener la organización
                    Case Else
                        ' Here the text after the four-character prefix is a branch name, shown as
                        ' it stands rather than edited as a period.
                        Dim strCol As String = col.ColumnName.Substring(4)
                        If HTML_HDR.IndexOf(strCol) = -1 Then
                            Select Case SelCntMnt
                                Case "1"
                                    HTML_HDR &= String.Format("<th class='text-right'>{0}</th>", strCol)
                                    HTML_HDR_EXPT &= "<th class='text-right'>UND</th>"
                                Case "2"
                                    HTML_HDR &= String.Format("<th class='text-right'>{0}</th>", strCol)
                                    HTML_HDR_EXPT &= "<th class='text-right'>Bs</th>"
                                Case "3"
                                    HTML_HDR &= String.Format("<th colspan='2' class='text-center'>{0}</th>", strCol)
                                    HTML_HDR_EXPT &= "<th class='text-right'>UND</th><th class='text-right'>Bs</th>"
                            End Select
                        End If


                        'cabecera
                        htmTblCol.Add(col.ColumnName)
                        If col.ColumnName.StartsWith("Cnt") Then
                            htmTblFmt.Add("#,##0")
                        Else
                            htmTblFmt.Add("#,##0.00")
                        End If
                        htmTblAln.Add("text-right")
                End Select
            Next


            With Enc
                .AppendLine("<div class='table-responsive'>")
                .AppendLine("<table class='table table-hover table-striped' id='VtaPerPrd'>")
                Dim i As Integer = 0
                Dim drw As DataRow = DT.Rows(i)
                Do While i < DT.Rows.Count
                    'Identificador del período
                    Etd = CStr(drw("AnoMes"))

                    Dim dcmEts As Boolean = True
                    Do While i < DT.Rows.Count And Etd = drw("AnoMes")
                        IdEtd = CStr(drw("AnoMes"))
                        If dcmEts Then
                            ' The header shows the period as edited by AnoMes_Edt, while the raw
                            ' AnoMes value is used as the class and the collapse target.
                            HTML_Tbl_Det_GrpEnc_Agr(Enc, AnoMes_Edt(CStr(drw("AnoMes")), " "),
                                                       "Período", "", "text-left", CStr(DT.Columns.Count), IdEtd, "info", "." & IdEtd, 0)
                            .AppendFormat("<tr class='collapse in {0}'>", IdEtd)
                            .AppendLine(HTML_HDR)
                            .AppendLine("</tr>")
                            .AppendFormat("<tr class='collapse in {0}'>", IdEtd)
                            .AppendLine(HTML_HDR_EXPT)
                            .AppendLine("</tr>")
                            dcmEts = False
                        End If

                        ' Pasa las columnas seleccionadas
                        GenHTML.HTML_Tbl_Det_Agr(Enc, drw,
                                                 "collapse in " & IdEtd, htmTblCol.ToArray, htmTblFmt.ToArray, htmTblAln.ToArray, False)
                        i += 1
                        If i < DT.Rows.Count Then
                            drw = DT.Rows(i)
                        End If
                    Loop
                Loop
                .Append("</table>")
            End With
        Else
            Enc.AppendLine("<p>No hay datos</p>")
        End If

        Return Enc.ToString

    End Function

    ''' <summary>
    ''' Builds a whole page section for sales by period and branch, grouped by period (AnoMes) and
    ''' then by category (Cat, shown as NomCat). Each category gets its own two heading rows. Rows
    ''' must be sorted by AnoMes and then Cat.
    ''' </summary>
    Public Function HTML_VtaPerSuc2(ByRef Context As HttpListenerContext, DT As DataTable, SelCntMnt As String, FchDes As Date, FchHas As Date) As String

        Dim Enc As New StringBuilder
        Dim Etd As String
        Dim IdEtd As String = Nothing
        Dim Cat As String, Prd As String, EtpPrd As String = "", EtpAnoMes As String = ""

        Enc.AppendLine("<div class='container-fluid text-center'>")
        Enc.AppendLine("<div class='row'>")
        Enc.AppendLine("<div class='col-xs-12 col-md-12'>")
        Enc.AppendLine("<h1>Venta por período por Sucursal</h1>")
        Enc.AppendFormat("<h4>Desde {0:dd/MM/yyyy} a {1:dd/MM/yyyy}</h4>", FchDes, FchHas)

        If DT.Rows.Count > 0 Then

            Dim htmTblCol As New List(Of String)
            Dim htmTblFmt As New List(Of String)
            Dim htmTblAln As New List(Of String)
            Dim HTML_HDR As String
            Dim HTML_HDR_EXPT As String = ""

            ' The first heading row leaves the product and description columns blank and names the
            ' branches; the second names Producto and Descripción and then the UND/Bs labels.
            HTML_HDR = "<th class='text-center'>&nbsp;</th><th class='text-center'>&nbsp;</th>"
            HTML_HDR_EXPT = "<th class='text-left'>Producto</th><th class='text-left'>Descripción</th>"

            '' Prepara las columnas
            '' Por las columnas del data table
            For Each col As DataColumn In DT.Columns
                Select Case col.ColumnName
                    Case "Prd", "DscPrd"
                        htmTblCol.Add(col.ColumnName)
                        htmTblFmt.Add("")
                        htmTblAln.Add("text-left")
                    Case "AnoMes", "Cat", "NomCat"
                        '' estas columnas no se agregan se les dejo col para mantener la organización
                    Case Else
                        Dim strCol As String = col.ColumnName.Substring(4)
                        If HTML_HDR.IndexOf(strCol) = -1 Then
                            Select Case SelCntMnt
                                Case "1"
                                    HTML_HDR &= String.Format("<th class='text-right'>{0}</th>", strCol)
                                    HTML_HDR_EXPT &= "<th class='text-right'>UND</th>"
                                Case "2"
                                    HTML_HDR &= String.Format("<th class='text-right'>{0}</th>", strCol)
                                    HTML_HDR_EXPT &= "<th class='text-right'>Bs</th>"
                                Case "3"
                                    HTML_HDR &= String.Format("<th colspan='2' class='text-center'>{0}</th>", strCol)
                                    HTML_HDR_EXPT &= "<th class='text-right'>UND</th><th class='text-right'>Bs</th>"
                            End Select
                        End If


                        'cabecera
                        htmTblCol.Add(col.ColumnName)
                        If col.ColumnName.StartsWith("Cnt") Then
                            htmTblFmt.Add("#,##0")
                        Else
                            htmTblFmt.Add("#,##0.00")
                        End If
                        htmTblAln.Add("text-right")
                End Select
            Next


            With Enc
                .AppendLine("<div class='table-responsive'>")
                .AppendLine("<table class='table table-hover table-striped' id='VtaPerPrd'>")
                Dim i As Integer = 0
                Dim drw As DataRow = DT.Rows(i)
                Do While i < DT.Rows.Count
                    'Identificador del período
                    Etd = CStr(drw("AnoMes"))

                    Dim ProCat As Boolean = True
                    Do While i < DT.Rows.Count And Etd = drw("AnoMes")
                        IdEtd = CStr(drw("AnoMes"))
                        If ProCat Then
                            EtpAnoMes = IdEtd
                            HTML_Tbl_Det_GrpEnc_Agr(Enc, AnoMes_Edt(CStr(drw("AnoMes")), " "),
                                                        "Período", "", "text-left", CStr(DT.Columns.Count), IdEtd, "info", "." & EtpAnoMes, 0)

                            ProCat = False
                        End If

                        'Identificador de la categoria
                        Cat = CStr(drw("Cat"))
                        Dim pProCat As Boolean = True
                        Do While i < DT.Rows.Count And Etd = drw("AnoMes") And Cat = drw("Cat")
                            Prd = CStr(drw("Cat"))
                            If pProCat Then
                                ' "/" is replaced with "_" because the value becomes a class name
                                ' used in a ".class" collapse selector, where an unescaped slash
                                ' would break the selector.
                                EtpPrd = IdEtd & Prd.Replace("/", "_")
                                HTML_Tbl_Det_GrpEnc_Agr(Enc, drw("NomCat"),
                                                       "Categoría", "", "text-left", CStr(DT.Columns.Count), Prd, "bg-blue2 " & EtpAnoMes, "." & EtpPrd, 4)
                                ' The category heading rows and detail rows carry both the period
                                ' and the category class, so collapsing either level hides them.
                                .AppendFormat("<tr class='collapse in {0}'>", EtpAnoMes & " " & EtpPrd)
                                .AppendLine(HTML_HDR)
                                .AppendLine("</tr>")
                                .AppendFormat("<tr class='collapse in {0}'>", EtpAnoMes & " " & EtpPrd)
                                .AppendLine(HTML_HDR_EXPT)
                                .AppendLine("</tr>")
                                pProCat = False
                            End If

                            ' Pasa las columnas seleccionadas
                            GenHTML.HTML_Tbl_Det_Agr(Enc, drw,
                                                     "collapse in " & EtpAnoMes & " " & EtpPrd, htmTblCol.ToArray, htmTblFmt.ToArray, htmTblAln.ToArray, False)
                            i += 1
                            If i < DT.Rows.Count Then
                                drw = DT.Rows(i)
                            End If
                        Loop
                    Loop
                Loop
                .Append("</table>")
            End With

        Else
            Enc.AppendLine("<p>No hay datos</p>")
        End If

        Enc.AppendLine("</div>")
        Enc.AppendLine("</div>")
        Enc.AppendLine("</div>")
        Enc.AppendLine("</div>")

        Enc.AppendLine("</body>")
        Enc.AppendLine("</html>")

        Return Enc.ToString

    End Function

    ''' <summary>
    ''' Sends Txt encoded with EncRsp as the body of a 404 response and closes the stream. If
    ''' writing fails, the message goes to the console and the stream is still closed.
    ''' </summary>
    Public Sub RspHTTP_404(ByRef context As HttpListenerContext, Txt As String)
        ' Construct a response.
        Dim responseString As String
        Dim buffer As Byte()
        ' Get a response stream and write the response to it.
        Try
            responseString = Txt
            buffer = EncRsp.GetBytes(responseString)
            context.Response.StatusCode = HttpStatusCode.NotFound
            context.Response.OutputStream.Write(buffer, 0, buffer.Length)
            ' You must close the output stream.
            context.Response.OutputStream.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Close()
        End Try
    End Sub
    ''' <summary>
    ''' The body is "True" or "False", as CStr produces it, with status 200.
    ''' </summary>
    Public Sub RspHTTP_Escr(ByRef context As HttpListenerContext, EsOk As Boolean)
        ' Construct a response.
        Dim responseString As String
        Dim buffer As Byte()
        ' Get a response stream and write the response to it.
        Try
            responseString = CStr(EsOk)
            buffer = EncRsp.GetBytes(responseString)
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Write(buffer, 0, buffer.Length)
            ' You must close the output stream.
            context.Response.OutputStream.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Sends the integer as decimal text, so 42 goes out as the two characters "42".
    ''' </summary>
    Public Sub RspHTTP_Escr(ByRef context As HttpListenerContext, Rsp As Integer)
        ' Construct a response.
        Dim responseString As String
        Dim buffer As Byte()
        ' Get a response stream and write the response to it.
        Try
            responseString = CStr(Rsp)
            buffer = EncRsp.GetBytes(responseString)
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Write(buffer, 0, buffer.Length)
            ' You must close the output stream.
            context.Response.OutputStream.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Sends Txt encoded with EncRsp and status 200, with no content type set.
    ''' </summary>
    Public Sub RspHTTP_Escr(ByRef context As HttpListenerContext, Txt As String)
        ' Construct a response.
        Dim buffer As Byte()
        ' Get a response stream and write the response to it.
        Try
            buffer = EncRsp.GetBytes(Txt)
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Write(buffer, 0, buffer.Length)
            ' You must close the output stream.
            context.Response.OutputStream.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Same as the plain text overload but sets ContentType first, because headers are sent on the
    ''' first write to OutputStream.
    ''' </summary>
    Public Sub RspHTTP_Escr(ByRef context As HttpListenerContext, Txt As String, ByVal ContentType As String)
        ' Construct a response.
        Dim buffer As Byte()
        ' Get a response stream and write the response to it.
        Try
            buffer = EncRsp.GetBytes(Txt)
            context.Response.ContentType = ContentType
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Write(buffer, 0, buffer.Length)
            ' You must close the output stream.
            context.Response.OutputStream.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Close()
        End Try
    End Sub
    ''' <summary>
    ''' The bytes are sent unchanged, with no EncRsp encoding and no content type.
    ''' </summary>
    Public Sub RspHTTP_Escr(ByRef context As HttpListenerContext, BytArr As Byte())
        ' Get a response stream and write the response to it.
        Try

            Dim buffer As Byte() = BytArr
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Write(buffer, 0, buffer.Length)
            ' You must close the output stream.
            context.Response.OutputStream.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Encodes Txt with EncRsp and, when EsSop_GZip allows it, compresses it with gzip or deflate
    ''' before writing. gzip is checked first, so "gzip, deflate" selects gzip. The Contains tests
    ''' are case-sensitive. With CrrStrm False the stream stays open so the caller can write more.
    ''' </summary>
    Public Sub RspHTTP_Escr2GZip(ByRef context As HttpListenerContext, Txt As String, Optional ByVal ContentType As String = "text/html", Optional StHttp As HttpStatusCode = HttpStatusCode.OK, Optional CrrStrm As Boolean = True)
        Dim buffer As Byte()
        ' Get a response stream and write the response to it.
        buffer = EncRsp.GetBytes(Txt)
        Try
            If EsSop_GZip(context) Then
                'Compress data 
                Dim Algor As String = context.Request.Headers("Accept-Encoding")
                If Algor.Contains("gzip") Then
                    Using msr As New MemoryStream
                        ' leaveOpen True keeps msr usable after the compressor is disposed. The
                        ' compressor must be disposed before msr.ToArray so it flushes its final
                        ' block; reading earlier would give a truncated stream.
                        Using gzip = New GZipStream(msr, CompressionMode.Compress, True)
                            gzip.Write(buffer, 0, buffer.Length)
                        End Using
                        buffer = msr.ToArray
                    End Using
                    ' Content-Encoding tells the client to decompress the body before using it.
                    context.Response.AddHeader("Content-Encoding", "gzip")
                ElseIf Algor.Contains("deflate") Then
                    Using msr As New MemoryStream
                        Using gzip = New DeflateStream(msr, CompressionMode.Compress, True)
                            gzip.Write(buffer, 0, buffer.Length)
                        End Using
                        buffer = msr.ToArray
                    End Using
                    context.Response.AddHeader("Content-Encoding", "deflate")
                End If
                ' ContentLength64 is set to the length actually sent and must be assigned before
                ' the first write, since HttpListener sends headers then.
                context.Response.ContentLength64 = buffer.Length
            End If
            context.Response.ContentType = ContentType
            context.Response.StatusCode = StHttp
            context.Response.OutputStream.Write(buffer, 0, buffer.Length)
            If CrrStrm Then context.Response.OutputStream.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Byte-array version of the compressing writer. Buf is compressed as given, without EncRsp,
    ''' and the stream is always closed at the end.
    ''' </summary>
    Public Sub RspHTTP_Escr2GZip(ByRef context As HttpListenerContext, Buf As Byte(), ByVal ContentType As String)
        Dim buffer As Byte()
        ' Get a response stream and write the response to it.
        buffer = Buf
        Try
            If EsSop_GZip(context) Then
                'Compress data 
                Dim Algor As String = context.Request.Headers("Accept-Encoding")
                If Algor.Contains("gzip") Then
                    Using msr As New MemoryStream
                        Using gzip = New GZipStream(msr, CompressionMode.Compress, True)
                            gzip.Write(buffer, 0, buffer.Length)
                        End Using
                        buffer = msr.ToArray
                    End Using
                    context.Response.AddHeader("Content-Encoding", "gzip")
                ElseIf Algor.Contains("deflate") Then
                    Using msr As New MemoryStream
                        Using gzip = New DeflateStream(msr, CompressionMode.Compress, True)
                            gzip.Write(buffer, 0, buffer.Length)
                        End Using
                        buffer = msr.ToArray
                    End Using
                    context.Response.AddHeader("Content-Encoding", "deflate")
                End If
                context.Response.ContentLength64 = buffer.Length
            End If
            context.Response.ContentType = ContentType
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Write(buffer, 0, buffer.Length)
            ' You must close the output stream.
            context.Response.OutputStream.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Close()
        End Try

    End Sub

End Module
