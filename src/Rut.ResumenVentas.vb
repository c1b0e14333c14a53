' Serves the management-summary, sales-by-company, sales-by-branch and product-catalogue pages of
' the embedded HTTP listener as methods of the partial Rut class. Every handler follows the same
' sequence: check the session, read its query values from r.PmtDic (falling back to r.CFG or fixed
' values), call one DMWeb data method that reports failure through an exBD out-parameter, then
' build the page with GenHTML and send it gzip-compressed. The two Pmt methods render the
' parameter forms, and those forms post back to the matching result handlers using the same field
' names that those handlers read. No state is shared between methods; each request builds its own
' StringBuilder.
Imports System.Globalization
Imports System.Web

Partial Public Class Rut

    ''' <summary>
    ''' Builds the combined management summary for one day. The date comes from the request or
    ''' defaults to today, and it goes both to the dataset query and to the renderer, so the page
    ''' describes the same day that was queried.
    ''' </summary>
    Public Sub CslRsmGrcl(Ctx As System.Net.HttpListenerContext, r As RutArg)
        Dim sErr As String = ""

        Dim exBD As Exception = Nothing
        Dim ssHTTPRoot As String
        Dim sHTML As String
        Dim lgi As LoginInfo = Nothing

        Dim sb As New System.Text.StringBuilder

        ' Uses the Host header the client sent, so links and form targets keep whatever host and
        ' port the browser used to reach the server.
        ssHTTPRoot = "http://" + Ctx.Request.UserHostName.ToString + "/"
        ' When the session check fails, only a no-session body is sent, and the method leaves
        ' before any parameter is read or the database is touched. lgi stays Nothing until this
        ' check has run, and it is only used afterwards.
        If frmDalrenixSvcW.EsSsnVld(Ctx, lgi, r) = False Then
            sb.AppendLine(GenHTML.HTML_EncBody("CslRsmGrcl", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
            Exit Sub
        End If

        Dim OpDocVta As String
        Dim OpDocCmp As String
        Dim Fch As DateTime
        Dim dts As DataSet

        ' Each parameter follows the same pattern: a value posted in the request wins, and
        ' otherwise the configured default from r.CFG is used.
        If r.PmtDic.ContainsKey("OpDocVta") Then
            OpDocVta = r.PmtDic("OpDocVta")
        Else
            OpDocVta = r.CFG.RsmGrcl_OpDoc_Vta
        End If
        If r.PmtDic.ContainsKey("OpDocCmp") Then
            OpDocCmp = r.PmtDic("OpDocCmp")
        Else
            OpDocCmp = r.CFG.RsmGrcl_OpDoc_Cmp
        End If
        ' The posted value is assigned to a DateTime through Visual Basic implicit conversion.
        ' Text that cannot be read as a date raises a conversion error here, before the query
        ' runs. Without the parameter, the date is today at midnight, because of .Date.
        If r.PmtDic.ContainsKey("Fch") Then
            Fch = r.PmtDic("Fch")
        Else
            Fch = Date.Now.Date
        End If

        ssHTTPRoot &= "CslRsmGrcl"
        ' exBD is passed in as Nothing, and its state after this call decides which branch renders
        ' below, so it must not be reused across calls without resetting it.
        dts = DMWeb.DS_CslRsmGrcl(Fch, r, lgi, exBD)

        ' The order of appends matters: the head part comes first, then the body tag and the
        ' navigation bar, then the content, so the document is well-formed whichever branch runs.
        sb.AppendLine(GenHTML.HTML_Enc("Resumen Gerencial Dalrenix/Pro - Servidor Web", False))
        sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        sb.AppendLine(GenHTML.HTML_Nav(Ctx, GenHTML.MnuID.CslRsmGrcl, r))
        ' On success, the dataset and the date are rendered together. On failure, an alert naming
        ' the data method replaces the content, and the page is still sent with its header and
        ' menu.
        If exBD Is Nothing Then
            sHTML = GenHTML.HTML_CslRsmGrcl(Ctx, dts, r, lgi, Fch)
        Else
            sHTML = GenHTML.HTML_AlertErr(exBD, "DS_CslRsmGrcl")
        End If
        sb.AppendLine(sHTML)
        GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
    End Sub

    ''' <summary>
    ''' Builds the accounts-payable summary. Unlike the other summary pages, it reads no date or
    ''' document-operation parameters, and the query depends only on r and the logged-in user.
    ''' </summary>
    Public Sub CslRsmGrclCxP(Ctx As System.Net.HttpListenerContext, r As RutArg)
        Dim sErr As String = ""

        Dim exBD As Exception = Nothing
        Dim ssHTTPRoot As String
        Dim sHTML As String
        Dim lgi As LoginInfo = Nothing

        Dim sb As New System.Text.StringBuilder

        ssHTTPRoot = "http://" + Ctx.Request.UserHostName.ToString + "/"
        If frmDalrenixSvcW.EsSsnVld(Ctx, lgi, r) = False Then
            sb.AppendLine(GenHTML.HTML_EncBody("CslRsmGrclCmp", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
            Exit Sub
        End If

        Dim dts As DataSet


        ' No date is passed here, so this query does not use the Fch value the sibling pages send.
        dts = DMWeb.DS_CslRsmGrcl_CxP(r, lgi, exBD)

        sb.AppendLine(GenHTML.HTML_Enc("Resumen Gerencial - CxP - Servidor Web", False))
        sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        sb.AppendLine(GenHTML.HTML_Nav(Ctx, GenHTML.MnuID.CslRsmGrcl, r))
        If exBD Is Nothing Then
            sHTML = GenHTML.HTML_CslRsmGrcl_Cxp(Ctx, dts, r, lgi)
        Else
            sHTML = GenHTML.HTML_AlertErr(exBD, "DS_CslRsmGrclCmp_Cxp")
        End If
        sb.AppendLine(sHTML)
        GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
    End Sub

    ''' <summary>
    ''' Builds the purchases part of the management summary for the requested day, or for today when
    ''' none was posted. The steps are the same as in CslRsmGrcl, but it uses the purchases dataset
    ''' and renderer.
    ''' </summary>
    Public Sub CslRsmGrclCmp(Ctx As System.Net.HttpListenerContext, r As RutArg)
        Dim sErr As String = ""

        Dim exBD As Exception = Nothing
        Dim ssHTTPRoot As String
        Dim sHTML As String
        Dim lgi As LoginInfo = Nothing

        Dim sb As New System.Text.StringBuilder

        ssHTTPRoot = "http://" + Ctx.Request.UserHostName.ToString + "/"
        If frmDalrenixSvcW.EsSsnVld(Ctx, lgi, r) = False Then
            sb.AppendLine(GenHTML.HTML_EncBody("CslRsmGrclCmp", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
            Exit Sub
        End If

        Dim OpDocCmp As String
        Dim Fch As DateTime
        Dim dts As DataSet

        If r.PmtDic.ContainsKey("OpDocCmp") Then
            OpDocCmp = r.PmtDic("OpDocCmp")
        Else
            OpDocCmp = r.CFG.RsmGrcl_OpDoc_Cmp
        End If
        If r.PmtDic.ContainsKey("Fch") Then
            Fch = r.PmtDic("Fch")
        Else
            Fch = Date.Now.Date
        End If

        ssHTTPRoot &= "CslRsmGrclCmp"
        ' The same Fch is sent to the query and to HTML_CslRsmGrcl_Cmps below, which keeps the
        ' rendered date consistent with the data.
        dts = DMWeb.DS_CslRsmGrcl_Cmps(Fch, r, lgi, exBD)

        sb.AppendLine(GenHTML.HTML_Enc("Resumen Gerencial - Ventas - Servidor Web", False))
        sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        ' All four summary pages pass the same menu id to the navigation bar.
        sb.AppendLine(GenHTML.HTML_Nav(Ctx, GenHTML.MnuID.CslRsmGrcl, r))
        If exBD Is Nothing Then
            sHTML = GenHTML.HTML_CslRsmGrcl_Cmps(Ctx, dts, r, lgi, Fch)
        Else
            sHTML = GenHTML.HTML_AlertErr(exBD, "DS_CslRsmGrclCmp")
        End If
        sb.AppendLine(sHTML)
        GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
    End Sub

    ''' <summary>
    ''' Builds the sales part of the management summary for one day. The steps match CslRsmGrclCmp,
    ''' but with the sales-side document operation parameter and the sales dataset and renderer.
    ''' </summary>
    Public Sub CslRsmGrclVta(Ctx As System.Net.HttpListenerContext, r As RutArg)
        Dim sErr As String = ""

        Dim exBD As Exception = Nothing
        Dim ssHTTPRoot As String
        Dim sHTML As String
        Dim lgi As LoginInfo = Nothing

        Dim sb As New System.Text.StringBuilder

        ssHTTPRoot = "http://" + Ctx.Request.UserHostName.ToString + "/"
        If frmDalrenixSvcW.EsSsnVld(Ctx, lgi, r) = False Then
            sb.AppendLine(GenHTML.HTML_EncBody("CslRsmGrclVta", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
            Exit Sub
        End If

        Dim OpDocVta As String
        Dim Fch As DateTime
        Dim dts As DataSet

        If r.PmtDic.ContainsKey("OpDocVta") Then
            OpDocVta = r.PmtDic("OpDocVta")
        Else
            OpDocVta = r.CFG.RsmGrcl_OpDoc_Vta
        End If
        If r.PmtDic.ContainsKey("Fch") Then
            Fch = r.PmtDic("Fch")
        Else
            Fch = Date.Now.Date
        End If

        ssHTTPRoot &= "CslRsmGrclVta"
        ' If the query fails, the exception is left in exBD instead of being thrown, and the
        ' branch below turns it into an alert.
        dts = DMWeb.DS_CslRsmGrcl_Vtas(Fch, r, lgi, exBD)

        sb.AppendLine(GenHTML.HTML_Enc("Resumen Gerencial - Ventas - Servidor Web", False))
        sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        sb.AppendLine(GenHTML.HTML_Nav(Ctx, GenHTML.MnuID.CslRsmGrcl, r))
        If exBD Is Nothing Then
            sHTML = GenHTML.HTML_CslRsmGrcl_Vtas(Ctx, dts, r, lgi, Fch)
        Else
            sHTML = GenHTML.HTML_AlertErr(exBD, "DS_CslRsmGrclVta")
        End If
        sb.AppendLine(sHTML)
        GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
    End Sub


    ''' <summary>
    ''' Produces the sales-by-company crosstab from the values posted by the CslVtaCiaPmt form. Each
    ''' value the form omits gets a default, so a bare GET request still renders a report.
    ''' </summary>
    Public Sub CslVtaCia(Ctx As System.Net.HttpListenerContext, r As RutArg)
        Dim sErr As String = ""
        Dim ci As CultureInfo = CultureInfo.InvariantCulture

        Dim CntLap As Integer
        Dim Mil As Boolean
        Dim FchAIni As Date
        Dim FchAFin As Date
        Dim HTML As String = ""
        Dim ssHTTPRoot As String
        Dim sb As New System.Text.StringBuilder
        Dim SelCntMnt As String = ""
        Dim lgi As LoginInfo = Nothing
        Dim OpDoc As String
        Dim exBD As Exception = Nothing

        ssHTTPRoot = "http://" + Ctx.Request.UserHostName.ToString + "/"
        If frmDalrenixSvcW.EsSsnVld(Ctx, lgi, r) = False Then
            sb.AppendLine(GenHTML.HTML_EncBody("CslVtaCia", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
            Exit Sub
        End If

        ' The default of 4 months matches the initial value the parameter form shows, so a request
        ' without CntLap gives the same result as submitting the untouched form.
        If r.PmtDic.ContainsKey("CntLap") Then
            CntLap = r.PmtDic("CntLap")
        Else
            CntLap = 4
        End If

        If r.PmtDic.ContainsKey("OpDoc") Then
            OpDoc = r.PmtDic("OpDoc")
        Else
            OpDoc = ""
        End If

        ' The keys are "1" for quantity, "2" for amount and "3" for both. They come from the radio
        ' group on the form, and "3" matches its preselected option.
        If r.PmtDic.ContainsKey("SelCntMnt") Then
            SelCntMnt = r.PmtDic("SelCntMnt")
        Else
            SelCntMnt = "3"
        End If

        ' A browser sends an unchecked checkbox not at all, so a missing key means amounts are not
        ' shown in thousands. When present, the posted "true" is converted by Gen.HTMLBool2Bool.
        If r.PmtDic.ContainsKey("ExpMntMil") Then
            Mil = Gen.HTMLBool2Bool(r.PmtDic("ExpMntMil"))
        Else
            Mil = False
        End If

        Dim Ord As String
        If r.PmtDic.ContainsKey("Ord") Then
            Ord = r.PmtDic("Ord")
        End If

        Dim Cias As String
        ' Cias holds whatever the multi-select checkbox list on the form posted. When nothing was
        ' posted, an empty string is passed on to the query.
        If r.PmtDic.ContainsKey("Cias") Then
            Cias = r.PmtDic("Cias")
        Else
            Cias = ""
        End If

        Dim dts As DataSet
        ssHTTPRoot &= "CslVtaCia"

        ' The crosstab call receives the lapse count, the operation, the quantity/amount
        ' selection, the company list and the login info, and signals failure through exBD.
        dts = DMWeb.DS_CslVtaCiaCrosstab(CntLap, OpDoc, SelCntMnt, FchAIni, FchAFin, Cias, lgi, exBD)

        sb.AppendLine(GenHTML.HTML_Enc("Ventas por Compañia - Servidor Web", False))
        sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        sb.AppendLine(GenHTML.HTML_Nav(Ctx, GenHTML.MnuID.CslVtaCia, r))
        If exBD Is Nothing Then
            ' The decimal count comes from configuration, and Mil controls the thousands display.
            ' The same FchAIni and FchAFin values passed to the query are handed to the renderer.
            HTML = GenHTML.HTML_CslVtaCia(Ctx, dts, SelCntMnt, Mil, r.CFG.CslVtas_CntDec, FchAIni, FchAFin)
        Else
            HTML = GenHTML.HTML_AlertErr(exBD, "DS_CslVtaCiaCrosstab")
        End If
        sb.AppendLine(HTML)
        GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")

    End Sub

    ''' <summary>
    ''' Renders the parameter form for the sales-by-company report. Lookup failures are shown as
    ''' alerts inside the page, and the rest of the form is still built, so the page always
    ''' completes.
    ''' </summary>
    Public Sub CslVtaCiaPmt(Ctx As System.Net.HttpListenerContext, r As RutArg)
        Dim exBD As Exception = Nothing
        Dim ssHTTPRoot As String
        Dim lgi As LoginInfo = Nothing

        Dim sb As New System.Text.StringBuilder

        ssHTTPRoot = "http://" + Ctx.Request.UserHostName.ToString + "/"
        If frmDalrenixSvcW.EsSsnVld(Ctx, lgi, r) = False Then
            sb.AppendLine(GenHTML.HTML_EncBody("CslVtaCia", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
            Exit Sub
        End If

        sb.AppendLine(GenHTML.HTML_Enc("Ventas por Ciaursal - Lattice Servidor Web", True))
        sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        sb.AppendLine(GenHTML.HTML_Nav(Ctx, GenHTML.MnuID.CslVtaCia, r))

        Dim dt As DataTable
        Dim CldWhr As New Dictionary(Of String, DMWeb.OpVlrWhr)

        ' Only document operations whose ClsOpDoc equals 20 (compared as a number) are offered in
        ' the operation dropdown.
        CldWhr.Add("ClsOpDoc", New DMWeb.OpVlrWhr("=", "20", DMWeb.TipoValorWhere.Numero))
        dt = DMWeb.Tbl_Lookup_Obt("GE_OpDoc", {"Opdoc", "NomOpDoc"}, CldWhr, exBD)
        ' An alert is appended, but building continues, so the form still appears even if the
        ' lookup failed.
        If Not exBD Is Nothing Then
            sb.AppendLine(GenHTML.HTML_AlertErr(exBD, "DTOpDoc"))
        End If

        sb.AppendLine("<div class='container-fluid'>")

        Dim ssHTTPRootRef = ssHTTPRoot + "CslVtaCia"
        sb.AppendLine("<div class='row'>")
        sb.AppendLine("<div class='col-sm-8 col-sm-offset-2'>")
        sb.AppendLine("<div class='page-header text-center'><h1>Ventas por compañia</h1></div>")
        sb.AppendFormat("<form id='form1' class='form-horizontal' method='POST' action='{0}' role='form'>", ssHTTPRootRef)
        ' lgi.Usr is only read after the session check has passed.
        sb.AppendFormat("<input type='hidden' name='UsrLog' value='{0}'>", lgi.Usr)

        sb.AppendLine("<div class='panel panel-primary'>")
        sb.AppendLine("<div class='panel-heading'>")
        sb.AppendLine("Parámetros")
        sb.AppendLine("</div>")

        sb.AppendLine("<div class='panel-body'>")
        sb.AppendLine("<div class='content'>")

        ' The select is named OpDoc, which is the key CslVtaCia reads. The first column of the
        ' lookup table, Opdoc, is taken alongside the display name NomOpDoc.
        sb.AppendLine(GenHTML.HTML_Input_Select("OpDoc", "Operación de Documentos", dt, "", False, 3, 9))
        sb.AppendLine(GenHTML.HTML_Input_Number("CntLap", "Cantidad de Lapsos (meses):", 4, 4, "Cantidad de lapsos en meses", 1, 24, 1, 3, 9))

        ' The company list is fetched for the logged-in user. If the fetch fails, the Cias
        ' selector is left out entirely, and the handler then receives an empty company list.
        Dim dtCia As DataTable = DMWeb.DT_Cia(lgi.Usr, exBD)
        If Not exBD Is Nothing Then
            sb.AppendLine(GenHTML.HTML_AlertErr(exBD, "CslVtaCiaPmt - DT_Cia"))
        Else
            sb.AppendLine(GenHTML.HTML_Input_SelectCheckBox("Cias", "Compañias", "cboCia", dtCia, "", False, 3, 9))
        End If

        sb.AppendLine("<div class='row'>")
        sb.AppendLine("<div class='col-sm-5 col-sm-offset-1'>")

        ' The radio keys must stay in line with the SelCntMnt values the result handler and
        ' renderer expect, and the form preselects "3".
        sb.AppendLine(GenHTML.HTML_Input_Radio("SelCntMnt", "Selección:",
                       New Dictionary(Of String, String) From {{"1", "Cantidad"},
                                                               {"2", "Monto"},
                                                               {"3", "Cantidad y monto"}},
                                                               "3"))
        sb.AppendLine("</div>")

        sb.AppendLine("<div class='col-sm-5'>")
        ' This checkbox posts "true" only when it is ticked, and the result handler relies on
        ' that.
        sb.AppendLine(GenHTML.HTML_Input_CheckBox("ExpMntMil", "Expresar montos en miles", "true", 3, 9))
        sb.AppendLine("</div>")

        sb.AppendLine("</div>")
        sb.AppendLine("</div>")
        sb.AppendLine("</div>")


        sb.AppendLine("<div class='panel-footer'>")
        sb.AppendLine("<input name='CmdCsl' type='submit' value='Consultar' class='form-control btn btn-primary'>")
        sb.AppendLine("</div>")

        sb.AppendLine("</div>")
        sb.AppendLine("</div>")

        sb.AppendLine("</div>")

        sb.AppendLine("</form>")
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")

        ' The complete document is sent compressed as text/html, as in every handler of the class.
        GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")

    End Sub

    ''' <summary>
    ''' Produces the sales-by-branch crosstab. Its parameter handling mirrors CslVtaCia, with the
    ''' posted Sucs list in place of Cias.
    ''' </summary>
    Public Sub CslVtaSuc(Ctx As System.Net.HttpListenerContext, r As RutArg)
        Dim sErr As String = ""
        Dim ci As CultureInfo = CultureInfo.InvariantCulture

        Dim CntLap As Integer
        Dim Mil As Boolean
        Dim FchAIni As Date
        Dim FchAFin As Date
        Dim HTML As String = ""
        Dim ssHTTPRoot As String
        Dim sb As New System.Text.StringBuilder
        Dim SelCntMnt As String = ""
        Dim lgi As LoginInfo = Nothing
        Dim OpDoc As String
        Dim exBD As Exception = Nothing

        ssHTTPRoot = "http://" + Ctx.Request.UserHostName.ToString + "/"
        If frmDalrenixSvcW.EsSsnVld(Ctx, lgi, r) = False Then
            sb.AppendLine(GenHTML.HTML_EncBody("CslVtaSuc", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
            Exit Sub
        End If

        If r.PmtDic.ContainsKey("CntLap") Then
            CntLap = r.PmtDic("CntLap")
        Else
            CntLap = 4
        End If

        If r.PmtDic.ContainsKey("OpDoc") Then
            OpDoc = r.PmtDic("OpDoc")
        Else
            OpDoc = ""
        End If

        If r.PmtDic.ContainsKey("SelCntMnt") Then
            SelCntMnt = r.PmtDic("SelCntMnt")
        Else
            SelCntMnt = "3"
        End If

        If r.PmtDic.ContainsKey("ExpMntMil") Then
            Mil = Gen.HTMLBool2Bool(r.PmtDic("ExpMntMil"))
        Else
            Mil = False
        End If

        Dim Suc As String
        ' A posted Suc wins, and otherwise the branch configured for price queries is used.
        If r.PmtDic.ContainsKey("Suc") Then
            Suc = r.PmtDic("Suc")
        Else
            Suc = r.CFG.CslPrc_SucPrc
        End If
        Dim Ord As String
        If r.PmtDic.ContainsKey("Ord") Then
            Ord = r.PmtDic("Ord")
        End If

        Dim Sucs As String
        ' An empty string is passed on when no branches were selected on the form.
        If r.PmtDic.ContainsKey("Sucs") Then
            Sucs = r.PmtDic("Sucs")
        Else
            Sucs = ""
        End If

        Dim dts As DataSet
        ssHTTPRoot &= "VtaPerPrd"

        ' Failure is reported through exBD, and the branch below chooses between the crosstab and
        ' an alert.
        dts = DMWeb.DS_CslVtaSucCrosstab(CntLap, OpDoc, SelCntMnt, FchAIni, FchAFin, Sucs, exBD)

        sb.AppendLine(GenHTML.HTML_Enc("Ventas por Sucursal - Servidor Web", False))
        sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        sb.AppendLine(GenHTML.HTML_Nav(Ctx, GenHTML.MnuID.CslVtaSuc, r))
        If exBD Is Nothing Then
            HTML = GenHTML.HTML_CslVtaSuc(Ctx, dts, SelCntMnt, Mil, r.CFG.CslVtas_CntDec, FchAIni, FchAFin)
        Else
            HTML = GenHTML.HTML_AlertErr(exBD, "DS_CslVtaSucCrosstab")
        End If
        sb.AppendLine(HTML)

        GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")

    End Sub

    ''' <summary>
    ''' Renders the parameter form for sales by branch. Its layout matches CslVtaCiaPmt, but it
    ''' shows a branch list instead of a company list and posts to CslVtaSuc.
    ''' </summary>
    Public Sub CslVtaSucPmt(Ctx As System.Net.HttpListenerContext, r As RutArg)
        Dim exBD As Exception = Nothing
        Dim ssHTTPRoot As String
        Dim lgi As LoginInfo = Nothing

        Dim sb As New System.Text.StringBuilder

        ssHTTPRoot = "http://" + Ctx.Request.UserHostName.ToString + "/"
        If frmDalrenixSvcW.EsSsnVld(Ctx, lgi, r) = False Then
            sb.AppendLine(GenHTML.HTML_EncBody("CslVtaSuc", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
            Exit Sub
        End If

        sb.AppendLine(GenHTML.HTML_Enc("Ventas por Sucursal - Lattice Servidor Web", True))
        sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        sb.AppendLine(GenHTML.HTML_Nav(Ctx, GenHTML.MnuID.CslVtaSuc, r))

        Dim dt As DataTable
        Dim CldWhr As New Dictionary(Of String, DMWeb.OpVlrWhr)

        CldWhr.Add("ClsOpDoc", New DMWeb.OpVlrWhr("=", "20", DMWeb.TipoValorWhere.Numero))
        dt = DMWeb.Tbl_Lookup_Obt("GE_OpDoc", {"Opdoc", "NomOpDoc"}, CldWhr, exBD)
        If Not exBD Is Nothing Then
            sb.AppendLine(GenHTML.HTML_AlertErr(exBD, "DTOpDoc"))
        End If

        sb.AppendLine("<div class='container-fluid'>")

        Dim ssHTTPRootRef = ssHTTPRoot + "CslVtaSuc"
        sb.AppendLine("<div class='row'>")
        sb.AppendLine("<div class='col-sm-8 col-sm-offset-2'>")
        sb.AppendLine("<div class='page-header text-center'><h1>Ventas por sucursal</h1></div>")
        sb.AppendFormat("<form id='form1' class='form-horizontal' method='POST' action='{0}' role='form'>", ssHTTPRootRef)
        sb.AppendFormat("<input type='hidden' name='UsrLog' value='{0}'>", lgi.Usr)

        sb.AppendLine("<div class='panel panel-primary'>")
        sb.AppendLine("<div class='panel-heading'>")
        sb.AppendLine("Parámetros")
        sb.AppendLine("</div>")

        sb.AppendLine("<div class='panel-body'>")
        sb.AppendLine("<div class='content'>")

        sb.AppendLine(GenHTML.HTML_Input_Select("OpDoc", "Operación de Documentos", dt, "", False, 3, 9))
        sb.AppendLine(GenHTML.HTML_Input_Number("CntLap", "Cantidad de Lapsos (meses):", 4, 4, "Cantidad de lapsos en meses", 1, 24, 1, 3, 9))

        ' The branch list is fetched for the logged-in user. On failure, an alert replaces the
        ' Sucs selector, and the rest of the form is still rendered.
        Dim dtSuc As DataTable = DMWeb.DT_Suc(lgi.Usr, exBD)
        If Not exBD Is Nothing Then
            sb.AppendLine(GenHTML.HTML_AlertErr(exBD, "CslVtaSucPmt - DT_Suc"))
        Else
            sb.AppendLine(GenHTML.HTML_Input_SelectCheckBox("Sucs", "Sucursales", "cboSuc", dtSuc, "", False, 3, 9))
        End If

        sb.AppendLine("<div class='row'>")
        sb.AppendLine("<div class='col-sm-5 col-sm-offset-1'>")

        sb.AppendLine(GenHTML.HTML_Input_Radio("SelCntMnt", "Selección:",
                       New Dictionary(Of String, String) From {{"1", "Cantidad"},
                                                               {"2", "Monto"},
                                                               {"3", "Cantidad y monto"}},
                                                               "3"))
        sb.AppendLine("</div>")

        sb.AppendLine("<div class='col-sm-5'>")
        sb.AppendLine(GenHTML.HTML_Input_CheckBox("ExpMntMil", "Expresar montos en miles", "true", 3, 9))
        sb.AppendLine("</div>")

        sb.AppendLine("</div>")
        sb.AppendLine("</div>")
        sb.AppendLine("</div>")


        sb.AppendLine("<div class='panel-footer'>")
        sb.AppendLine("<input name='CmdCsl' type='submit' value='Consultar' class='form-control btn btn-primary'>")
        sb.AppendLine("</div>")

        sb.AppendLine("</div>")
        sb.AppendLine("</div>")

        sb.AppendLine("</div>")

        sb.AppendLine("</form>")
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")

        GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")

    End Sub

    ''' <summary>
    ''' Renders the product catalogue for a price list, a branch and a Vfot value. Each of these
    ''' comes from the request when posted, and otherwise from configuration or a fixed literal.
    ''' </summary>
    Public Sub CtgPrd(Ctx As System.Net.HttpListenerContext, r As RutArg)
        Dim dt As DataTable

        Dim ssHTTPRoot As String
        Dim lgi As LoginInfo = Nothing

        Dim sb As New System.Text.StringBuilder
        Dim Lprc As String
        Dim Vfot As String
        Dim Suc As String

        Dim exBD As Exception = Nothing

        ssHTTPRoot = "http://" + Ctx.Request.UserHostName.ToString + "/"
        If frmDalrenixSvcW.EsSsnVld(Ctx, lgi, r) = False Then
            sb.AppendLine(GenHTML.HTML_EncBody("CtgPrd", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")
            Exit Sub
        End If

        ' Both Lprc and Suc fall back to the price-query settings in r.CFG.
        If r.PmtDic.ContainsKey("Lprc") Then
            Lprc = r.PmtDic("Lprc")
        Else
            Lprc = r.CFG.CslPrc_Lprc
        End If
        If r.PmtDic.ContainsKey("Suc") Then
            Suc = r.PmtDic("Suc")
        Else
            Suc = r.CFG.CslPrc_SucPrc
        End If
        ' Without a posted Vfot, the literal "$THN" is passed to DT_CtgPrd unchanged.
        If r.PmtDic.ContainsKey("Vfot") Then
            Vfot = r.PmtDic("Vfot")
        Else
            Vfot = "$THN"
        End If
        ssHTTPRoot &= "CtgPrd"

        ' The catalogue query reports failure through exBD instead of throwing.
        dt = DMWeb.DT_CtgPrd(Lprc, Suc, Vfot, exBD)

        sb.AppendLine(GenHTML.HTML_Enc("Catálogo de Productos Lattice/Pro - Servidor Web", False))
        sb.AppendLine("<body>")
        sb.AppendLine("<div class='container-fluid text-center'>")
        sb.AppendLine("<div class='col-xs-12 col-md-12'>")
        sb.AppendLine("<h1>Catálogo de Productos</h1>")
        ' exBD is tested first, so dt.Rows is only read when the query reported no error. An empty
        ' table produces a "No hay datos" warning instead of an empty catalogue.
        If Not exBD Is Nothing Then
            sb.AppendLine(GenHTML.HTML_AlertErr(exBD, "CtgPrd"))
        ElseIf dt.Rows.Count > 0 Then
            sb.AppendLine(GenHTML.HTML_CtgPrd(dt, 128, 128))
        Else
            sb.AppendLine(GenHTML.HTML_AlertWarn("No hay datos"))
        End If
        sb.AppendLine("</div>")
        sb.AppendLine("</div>")

        sb.AppendLine("</body>")
        sb.AppendLine("</html>")

        ' The page is sent compressed even when it only contains the error or warning alert.
        GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html")

    End Sub

End Class
