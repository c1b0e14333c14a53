Imports System.Net

Partial Public Class Rut
  ''' <summary>
  ''' Answers the VtaPerPrd form post. After the session check it reads each parameter from
  ''' r.PmtDic, substituting a default for any absent key, asks DMWeb for the product crosstab and
  ''' writes a full page holding either the table or an error alert. The keys and defaults mirror
  ''' the fields VtaPerPrdPmt puts on its form, so a renamed field must be renamed in both places.
  ''' </summary>
  Public Sub VtaPerPrd(Ctx As HttpListenerContext, r As RutArg)
    ''Ventas por período de productos
    Dim Inf As LoginInfo = Nothing
    Dim wFchDes As String
    Dim wFchHas As Date
    Dim wCntLap As Integer
    Dim wFchHasNew As Date
    Dim html As String = ""
    Dim sbRsp As New Text.StringBuilder
    Dim QSVtas As String = ""
    Dim OpDoc As String
    Dim SelCntMnt As String

    Dim DTCsl As DataTable

    Dim ex As Exception = Nothing
    Dim UrlHost As String
    Dim wOrd As String
    '
    UrlHost = "http://" & Ctx.Request.UserHostName.ToString & "/"
    '
    If Not frmDalrenixSvcW.EsSsnVld(Ctx, Inf, r) Then
      ' An invalid session gets a no-session page, and the method returns before any parameter is
      ' read or any query runs.
      sbRsp.AppendLine(HTML_EncBody("VtaPerPrd", HTML_NoSsn(Ctx)))
      RspHTTP_Escr2GZip(Ctx, sbRsp.ToString)
      Exit Sub
    End If
    ''
    If r.PmtDic.ContainsKey("CntLap") Then
      ' PmtDic holds strings, so this is an implicit String to Integer conversion; a non-numeric
      ' CntLap raises InvalidCastException, which nothing in this method catches.
      wCntLap = r.PmtDic.Item("CntLap")
    Else
      wCntLap = 4
    End If
    ''
    If r.PmtDic.ContainsKey("FchDes") Then
      wFchDes = r.PmtDic.Item("FchDes")
    Else
      ' The default is today in the same yyyy-MM-dd form the parameter form's date input uses, so
      ' the Date.Parse below receives one format either way.
      wFchDes = Format(Now, "yyyy-MM-dd")
    End If
    ''
    If r.PmtDic.ContainsKey("OpDoc") Then
      OpDoc = r.PmtDic.Item("OpDoc")
    Else
      OpDoc = ""
    End If
    ''
    If r.PmtDic.ContainsKey("SelCntMnt") Then
      SelCntMnt = r.PmtDic.Item("SelCntMnt")
    Else
      ' Assigned to a String, so the default becomes "3", the value the form's radio preselects;
      ' the form labels 1 as quantity, 2 as amount and 3 as both.
      SelCntMnt = 3
    End If
    ''
    If r.PmtDic.ContainsKey("Ord") Then
      wOrd = r.PmtDic.Item("Ord")
    Else
      ' Prd matches the form's default ordering; the form's other choice is DscPrd.
      wOrd = "Prd"
    End If
    '
    wFchHas = Date.Parse(wFchDes)
    QSVtas = UrlHost & "VtaPerPrd"
    ' wFchHas now holds FchDes parsed with Date.Parse, which throws on a malformed date because no
    ' Try surrounds this method. Errors from the crosstab itself come back through ex instead,
    ' which lets the branch below choose between table and alert.
    DTCsl = DMWeb.DT_VtaDiaPrdCrossTab(wFchHas, wFchHasNew, wCntLap, OpDoc, wOrd, SelCntMnt, ex)

    sbRsp.AppendLine(HTML_Enc("Ventas por período - Servidor Web"))
    ''
    sbRsp.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
    sbRsp.AppendLine(HTML_Nav(Ctx, MnuID.VtaPerPrd, r))
    sbRsp.AppendLine("<div class='container-fluid text-center'>")
    sbRsp.AppendLine("<div class='row'>")
    sbRsp.AppendLine("<div class='col-xs-12 col-md-12'>")
    sbRsp.AppendLine("<h1>Venta por período</h1>")
    ' AppendFormat adds no line break; the heading prints wFchHasNew, as passed to the crosstab
    ' call, ahead of the parsed start date.
    sbRsp.AppendFormat("<h4>{0:dd/MM/yyyy} de {1:dd/MM/yyyy}</h4>", wFchHasNew, wFchHas)
    ' The surrounding page frame is written whether or not the query failed; only the inner
    ' content switches.
    If ex Is Nothing Then
      html = HTML_VtaPerPrd(DTCsl, SelCntMnt)
    Else
      html = HTML_AlertErr(ex, "VtaPerPrd")
    End If
    ''
    sbRsp.AppendLine(html)
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("</body>")
    sbRsp.AppendLine("</html>")
    ''      
    RspHTTP_Escr2GZip(Ctx, sbRsp.ToString)
  End Sub

  ''' <summary>
  ''' Builds the parameter form whose POST goes to VtaPerPrd, with field names OpDoc, FchDes,
  ''' CntLap, Ord and SelCntMnt matching the keys that route reads. Unlike VtaPerPrd, the body runs
  ''' inside a Try.
  ''' </summary>
  Public Sub VtaPerPrdPmt(Ctx As HttpListenerContext, r As RutArg)
    '' Ventas
    Dim ex As Exception = Nothing
    Dim QSVtas As String
    Dim Inf As LoginInfo = Nothing
    Dim sbRsp As New Text.StringBuilder

    QSVtas = "http://" & Ctx.Request.UserHostName.ToString & "/"
    If Not frmDalrenixSvcW.EsSsnVld(Ctx, Inf, r) Then
      sbRsp.AppendLine(HTML_EncBody("VtaPerPrdPmt", HTML_NoSsn(Ctx)))
      RspHTTP_Escr2GZip(Ctx, sbRsp.ToString)
      Exit Sub
    End If
    ''
    Try
      ' Lists operations whose ClsOpDoc is 20 for the OpDoc select; a lookup failure lands in ex
      ' and is shown as an alert while the rest of the form still renders.
      Dim DTOpDoc As DataTable = DMWeb.Tbl_Lookup_Obt("GE_OpDoc",
                                    New String() {"Opdoc", "NomOpDoc"},
                                    New Dictionary(Of String, DMWeb.OpVlrWhr) From {
                                      {"ClsOpDoc", New DMWeb.OpVlrWhr("=", 20, DMWeb.TipoValorWhere.Numero)}
                                    }, ex)
      ''
      sbRsp.AppendLine(HTML_Enc("Ventas por período - Lattice Servidor Web"))
      ''
      sbRsp.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
      sbRsp.AppendLine(HTML_Nav(Ctx, MnuID.VtaPerPrd, r))
      ''
      sbRsp.AppendLine("<div class='container-fluid'>")
      If ex IsNot Nothing Then sbRsp.AppendLine(HTML_AlertErr(ex, "OpDoc"))
      ' QSVtas holds just the host root here, so appending the route name makes the form post to
      ' VtaPerPrd on the same host the request used.
      Dim wAction As String = QSVtas & "VtaPerPrd"
      ''
      sbRsp.AppendLine("<div class='row'>")
      sbRsp.AppendLine("<div class='col-xs-8 col-xs-offset-2'>")
      ''
      sbRsp.AppendLine("<div class='page-header text-center'>")
      sbRsp.AppendLine("<h1>Ventas por período</h1></div>")
      ''
      sbRsp.AppendFormat("<form id='form1' class='form-horizontal' method='POST' action='{0}' role='form'>", wAction)
      ' Inf is the login info as left by the session check; its user is echoed back in a hidden
      ' UsrLog field.
      sbRsp.AppendFormat("<input type='hidden' name='UsrLog' value='{0}'>", Inf.Usr)
      sbRsp.AppendLine("<div class='panel panel-primary'>")
      sbRsp.AppendLine("<div class='panel-heading'>")
      sbRsp.AppendLine("Parámetros")
      sbRsp.AppendLine("</div>")
      sbRsp.AppendLine("<div class='panel-body'>")
      sbRsp.AppendLine("<div class='content'>")
      ''
      sbRsp.AppendLine(HTML_Input_Select("OpDoc", "Operación de Documentos", DTOpDoc, "", False, 3, 9))
      Dim wFchDes As Date = Now
      '
      sbRsp.AppendLine(HTML_Input_Date("FchDes", "Fecha desde:", wFchDes, "yyyy-MM-dd", "Fecha desde", False, 3, 9))
      sbRsp.AppendLine(HTML_Input_Number("CntLap", "Cantidad de Lapsos (meses):", 4, 5, "Cantidad de lapsos en meses", 1, 20, 1, 3, 9))
      sbRsp.AppendLine("<br/>")
      sbRsp.AppendLine("<div class='row'>")
      sbRsp.AppendLine("<div class='col-xs-6'>")
      sbRsp.AppendLine(HTML_Input_Radio("Ord", "Ordendado por:", New Dictionary(Of String, String) From {{"Prd", "Código"}, {"DscPrd", "Descripción"}}, "Prd"))
      sbRsp.AppendLine("</div>")
      sbRsp.AppendLine("<div class='col-xs-6'>")
      sbRsp.AppendLine(HTML_Input_Radio("SelCntMnt", "Selección:", New Dictionary(Of String, String) From {{"1", "Cantidad"}, {"2", "Monto"}, {"3", "Cantidad y monto"}}, "3"))
      sbRsp.AppendLine("</div>")
      sbRsp.AppendLine("</div>")
      sbRsp.AppendLine("</div>")
      sbRsp.AppendLine("</div>")
      sbRsp.AppendLine("<div class='panel-footer'>")
      sbRsp.AppendLine("<input name='CmdCsl' type='submit' value='Consultar' class='form-control btn btn-primary'>")
      sbRsp.AppendLine("</div>")
      ''
      sbRsp.AppendLine("</div>")
      sbRsp.AppendLine("</div>")
      sbRsp.AppendLine("</div>")
      sbRsp.AppendLine("</div>")
      sbRsp.AppendLine("</form>")

      ''
      sbRsp.AppendLine("</body>")
      sbRsp.AppendLine("</html>")
      RspHTTP_Escr2GZip(Ctx, sbRsp.ToString)
      ''
    Catch ex
      ' Catch reuses the local ex. On any exception only the alert fragment is sent, and whatever
      ' page text was already built in sbRsp is dropped.
      RspHTTP_Escr2GZip(Ctx, HTML_AlertErr(ex))
    End Try
  End Sub

  ''' <summary>
  ''' Answers the VtaPerSuc form post in the same way as VtaPerPrd, with extra parameters for
  ''' category, end month and a set of branches. Missing keys fall back to empty strings, the
  ''' current month, "3", "Prd" or the configured branch.
  ''' </summary>
  Public Sub VtaPerSuc(Ctx As HttpListenerContext, r As RutArg)
    ''Ventas por período de productos
    Dim Inf As LoginInfo = Nothing
    Dim wFchDes As String
    Dim wFchHas As String
    Dim html As String = ""
    Dim sbRsp As New Text.StringBuilder
    Dim OpDoc As String
    Dim SelCntMnt As String

    Dim ex As Exception = Nothing
    Dim wUrlHost As String
    Dim wAccion As String
    Dim wCat As String = ""
    Dim wSuc As Object
    Dim wOrd As String
    Dim wSucs As String
    '
    Dim wFchDesD As Date
    Dim wFchHasD As Date
    Dim wFchHasDesde As Date
    '
    wUrlHost = "http://" & Ctx.Request.UserHostName.ToString & "/"
    '
    If Not frmDalrenixSvcW.EsSsnVld(Ctx, Inf, r) Then
      sbRsp.AppendLine(HTML_EncBody("VtaPerSuc", HTML_NoSsn(Ctx)))
      RspHTTP_Escr2GZip(Ctx, sbRsp.ToString)
      Exit Sub
    End If
    ''
    If r.PmtDic.ContainsKey("Cat") Then
      wCat = r.PmtDic.Item("Cat")
    Else
      wCat = ""
    End If
    ''
    If r.PmtDic.ContainsKey("FchDes") Then
      wFchDes = r.PmtDic.Item("FchDes")
    Else
      ' The yyyy-MM default matches the month inputs on VtaPerSucPmt's form, so FchDes and FchHas
      ' both arrive as year-month text.
      wFchDes = Format(Now, "yyyy-MM")
    End If
    '
    If r.PmtDic.ContainsKey("FchHas") Then
      wFchHas = r.PmtDic.Item("FchHas")
    Else
      wFchHas = Format(Now, "yyyy-MM")
    End If
    ''
    If r.PmtDic.ContainsKey("OpDoc") Then
      OpDoc = r.PmtDic.Item("OpDoc")
    Else
      OpDoc = ""
    End If
    ''
    If r.PmtDic.ContainsKey("SelCntMnt") Then
      SelCntMnt = r.PmtDic.Item("SelCntMnt")
    Else
      SelCntMnt = 3
    End If
    ''
    If r.PmtDic.ContainsKey("Suc") Then
      wSuc = r.PmtDic.Item("Suc")
    Else
      ' Without a Suc key, the branch comes from the configuration value CslPrc_SucPrc.
      wSuc = r.CFG.CslPrc_SucPrc
    End If
    ''
    If r.PmtDic.ContainsKey("Ord") Then
      wOrd = r.PmtDic.Item("Ord")
    Else
      wOrd = "Prd"
    End If
    ''
    If r.PmtDic.ContainsKey("Sucs") Then
      wSucs = r.PmtDic.Item("Sucs")
    Else
      ' Sucs is the checkbox select on the parameter form; when it is absent the value is an empty
      ' string, which is passed to the crosstab as is.
      wSucs = ""
    End If
    '
    wFchDesD = Date.Parse(wFchDes)
    wFchHasD = Date.Parse(wFchHas)
    ' Both dates are parsed, then the FchHas date goes through Gen.FchUltDiaMes_Obt. The crosstab
    ' call below takes that value first and the FchDes date second, while HTML_VtaPerSuc2 takes
    ' them in the opposite order.
    wFchHasDesde = Gen.FchUltDiaMes_Obt(wFchHasD)
    '
    wAccion = wUrlHost & "VtaPerSuc"
    '
    sbRsp.AppendLine(HTML_Enc("Ventas por período por sucursal - Servidor Web"))
    ''
    sbRsp.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
    sbRsp.AppendLine(HTML_Nav(Ctx, MnuID.VtaPerSuc, r))
    ''
    Dim dtVtaPerSuc As DataTable = DMWeb.DT_VtaPerSucCrossTab(wFchHasDesde, wFchDesD, OpDoc, wOrd, SelCntMnt, wSucs, wCat, ex)
    ''
    If ex Is Nothing Then
      ' The rendering receives Ctx and both dates besides the table and the SelCntMnt choice; on
      ' error only the alert is appended.
      html = HTML_VtaPerSuc2(Ctx, dtVtaPerSuc, SelCntMnt, wFchDesD, wFchHasDesde)
    Else
      html = HTML_AlertErr(ex, "DT_VtaPerSucCrossTab")
    End If

    sbRsp.AppendLine(html)
    RspHTTP_Escr2GZip(Ctx, sbRsp.ToString)
  End Sub

  ''' <summary>
  ''' Builds the form that posts to VtaPerSuc, first loading three lists: operations, product
  ''' categories and branches for the logged-in user. Each lookup reports failure through ex and
  ''' only adds an alert, so the form is still produced with whatever lists did load; none of this
  ''' is inside a Try.
  ''' </summary>
  Public Sub VtaPerSucPmt(Ctx As HttpListenerContext, r As RutArg)
    ''Ventas por período de productos
    Dim ex As Exception = Nothing
    Dim wAccion As String
    Dim Inf As LoginInfo = Nothing
    Dim sbRsp As New Text.StringBuilder
    '
    wAccion = "http://" & Ctx.Request.UserHostName.ToString & "/"
    If Not frmDalrenixSvcW.EsSsnVld(Ctx, Inf, r) Then
      sbRsp.AppendLine(HTML_EncBody("VtaPerSuc", HTML_NoSsn(Ctx)))
      RspHTTP_Escr2GZip(Ctx, sbRsp.ToString)
      Exit Sub
    End If
    ''
    sbRsp.AppendLine(HTML_Enc("Ventas período por Sucursal - Lattice Servidor Web", True))
    ''
    sbRsp.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
    sbRsp.AppendLine(HTML_Nav(Ctx, MnuID.VtaPerSuc, r))
    ''
    Dim DTOpDoc As DataTable = DMWeb.Tbl_Lookup_Obt("GE_OpDoc",
                              New String() {"Opdoc", "NomOpDoc"},
                              New Dictionary(Of String, DMWeb.OpVlrWhr) From {
                                {"ClsOpDoc", New DMWeb.OpVlrWhr("=", 20, DMWeb.TipoValorWhere.Numero)}
                              }, ex)
    If ex IsNot Nothing Then
      sbRsp.AppendLine(HTML_AlertErr(ex, "CslPerSucPmt - DTOpDoc"))
    End If
    '
    Dim DTCat As DataTable = DMWeb.Tbl_Lookup_Obt("GE_DefCat",
                                 New String() {"Cat", "NomCat"},
                                 New Dictionary(Of String, DMWeb.OpVlrWhr) From {
                                   {"Cet", New DMWeb.OpVlrWhr("=", wenCet_Enum.wenCet_Prd, DMWeb.TipoValorWhere.Numero)}
                               }, ex)
    ' The category lookup above filters Cet on wenCet_Enum.wenCet_Prd, so the value 70, not the
    ' member name, is what the query compares.
    If ex IsNot Nothing Then
      sbRsp.AppendLine(HTML_AlertErr(ex, "CslPerSucPmt - DTCat"))
    End If
    ' Branches are fetched for Inf.Usr, the user found by the session check.
    Dim DTSuc As DataTable = DMWeb.DT_Suc(Inf.Usr, ex)

    If ex IsNot Nothing Then
      sbRsp.AppendLine(HTML_AlertErr(ex, "CslPerSucPmt - DTSucs"))
    End If

    sbRsp.AppendLine("<div class='container-fluid'>")
    Dim wAction As String = wAccion & "VtaPerSuc"
    ' Starts 30 days back, but the yyyy-MM input shows only the month. From day 15 of a month that
    ' is the previous month, while from day 31 of a 31-day month it is still the current month.
    Dim wFchDes As Date = Now.Subtract(New TimeSpan(30, 0, 0, 0))
    Dim wFchHas As Date = Now

    ''
    sbRsp.AppendLine("<div class='row'>")
    sbRsp.AppendLine("<div class='col-xs-8 col-xs-offset-2'>")
    sbRsp.AppendLine("<div class='page-header text-center'>")
    sbRsp.AppendLine("<h1>Ventas por período por sucursal</h1></div>")
    ''
    sbRsp.AppendFormat("<form id='form1' class='form-horizontal' method='POST' action='{0}' role='form'>", wAction)
    sbRsp.AppendFormat("<input type='hidden' name='UsrLog' value='{0}'>", Inf.Usr)
    sbRsp.AppendLine("<div class='panel panel-primary'>")
    sbRsp.AppendLine("<div class='panel-heading'>")
    sbRsp.AppendLine("Parámetros")
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("<div class='panel-body'>")
    sbRsp.AppendLine("<div class='content'>")
    ''
    sbRsp.AppendLine(HTML_Input_Select("OpDoc", "Operación de Documentos", DTOpDoc, r.CFG.CslVtas_OpDoc, False, 3, 9))
    sbRsp.AppendLine(HTML_Input_Date("FchDes", "Fecha desde:", wFchDes, "yyyy-MM", "", True, 3, 9))
    sbRsp.AppendLine(HTML_Input_Date("FchHas", "Fecha hasta:", wFchHas, "yyyy-MM", "", True, 3, 9))
    sbRsp.AppendLine(HTML_Input_Select("Cat", "Categoría", DTCat, "", True, 3, 9))
    ' Multi-select of branches posted under the name Sucs, which VtaPerSuc reads into wSucs.
    sbRsp.AppendLine(HTML_Input_SelectCheckBox("Sucs", "Sucursales", "cboSuc", DTSuc, "", False, 3, 9))
    sbRsp.AppendLine("<div class='row'>")
    sbRsp.AppendLine("<div class='col-sm-5 col-sm-offset-1'>")
    sbRsp.AppendLine(HTML_Input_Radio("Ord", "Ordendado por:", New Dictionary(Of String, String) From {{"Prd", "Código"}, {"DscPrd", "Descripción"}}, "Prd"))
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("<div class='col-sm-6'>")
    sbRsp.AppendLine(HTML_Input_Radio("SelCntMnt", "Selección:", New Dictionary(Of String, String) From {{"1", "Cantidad"}, {"2", "Monto"}, {"3", "Cantidad y monto"}}, "3"))
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("<div class='panel-footer'>")
    sbRsp.AppendLine("<input name='CmdCsl' type='submit' value='Consultar' class='form-control btn btn-primary'>")
    sbRsp.AppendLine("</div>")
    ''
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("</div>")
    sbRsp.AppendLine("</form>")

    ''
    sbRsp.AppendLine("</body>")
    sbRsp.AppendLine("</html>")
    RspHTTP_Escr2GZip(Ctx, sbRsp.ToString)
  End Sub

End Class
