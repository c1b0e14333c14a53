Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports System.Web
Imports Dalrenix.DMWeb
Imports Newtonsoft
Imports Dalrenix.Gen
Imports Dalrenix.GenHTML
Imports Dalrenix.Logger

Partial Public Class Rut
    ''' <summary>
    ''' Builds the parameter form for the product catalogue. The lookups run in a fixed order: first
    ''' the MonSuc value of branch Suc, then the price lists whose MonLprc equals it, then the photo
    ''' variants. Each lookup failure adds an alert to ErrMsg, but the form is still sent.
    ''' </summary>
    Public Sub CtgPrdPmt(Ctx As HttpListenerContext, ByVal r As RutArg)
        Dim ErrMsg As String = ""
        Dim e As Exception = Nothing
        Dim UrlHost As String
        Dim CllUsr As LoginInfo = Nothing
        Dim SB As New StringBuilder

        ' Form actions are built from the host name the client sent, so a submitted form returns
        ' to the same host the browser used.
        UrlHost = "http://" & Ctx.Request.UserHostName.ToString & "/"

        ' Checked before anything else. On failure only the no-session page is sent, no lookup
        ' runs and the method ends. CllUsr starts as Nothing and is later read as CllUsr.Usr, so
        ' that line depends on this call having filled it.
        If Not frmDalrenixSvcW.EsSsnVld(Ctx, CllUsr, r) Then
            SB.AppendLine(HTML_EncBody("CtgPrdPmt", HTML_NoSsn(Ctx)))
            RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)
            Exit Sub
        End If

        Dim Suc As String
        ' A posted Suc wins; otherwise the configured branch is used. The form below has no Suc
        ' field, so when it is submitted, CtgPrd applies its own Suc rule rather than this value.
        If r.PmtDic.ContainsKey("Suc") Then
            Suc = r.PmtDic("Suc")
        Else
            Suc = r.CFG.CslPrc_SucPrc
        End If

        Dim MonSuc As String
        ' Reads MonSuc from GE_Suc for the row whose Suc equals the chosen branch, compared as
        ' text. The price list filter next depends on this result, so this lookup must come first.
        MonSuc = Vlr_Lookup_Obt("GE_Suc", "MonSuc", New Dictionary(Of String, OpVlrWhr) From {{"Suc", New OpVlrWhr("=", Suc, TipoValorWhere.Cadena)}}, e)
        If e IsNot Nothing Then ErrMsg &= HTML_AlertErr(e, "MonSuc")

        Dim DTLprcs As DataTable
        ' Only price lists with UsoFac = 1, compared as a number, and whose MonLprc equals the
        ' branch's MonSuc are offered. For example, if the branch's MonSuc is M, only lists with
        ' MonLprc M and UsoFac 1 appear.
        DTLprcs = Lprcs_Obt(New Dictionary(Of String, OpVlrWhr) From {{"UsoFac", New OpVlrWhr("=", 1, TipoValorWhere.Numero)},
                                                                      {"MonLprc", New OpVlrWhr("=", MonSuc, TipoValorWhere.Cadena)}},
                            e)
        If e IsNot Nothing Then ErrMsg &= HTML_AlertErr(e, "Lprs")

        Dim DTVFot As DataTable
        DTVFot = Vfot_Obt(e)
        If e IsNot Nothing Then ErrMsg &= HTML_AlertErr(e, "VFot")

        ' Header and menu are written only after all three lookups, so ErrMsg already holds every
        ' alert when it is appended below.
        SB.AppendLine(HTML_Enc("Catálogo de productos - Lattice Servidor Web", False, False, "", False, False, False, False, False, False))
        SB.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        SB.AppendLine(HTML_Nav(Ctx, GenHTML.MnuID.CtgPrd, r))

        ' The alerts sit between the menu and the form, so the form still renders under them.
        If Not String.IsNullOrEmpty(ErrMsg) Then
            SB.AppendLine(ErrMsg)
        End If

        SB.AppendLine("<div class='container-fluid'>")

        Dim Uact As String = UrlHost & "CtgPrd"
        SB.AppendLine("<div class='row'>")
        SB.AppendLine("<div class='col-sm-8 col-sm-offset-2'>")
        SB.AppendLine("<div class='page-header text-center'>")
        SB.AppendLine("<h1>Catálogo de productos</h1></div>")
        ' The form posts to CtgPrd, not back to this page. Its select names Lprc and Vfot are the
        ' keys that handler reads; renaming either makes the handler fall back to its default.
        SB.AppendFormat("<form id='form1' method='POST' action='{0}' role='form'>", Uact)

        ' The hidden UsrLog carries the logged user into the next request.
        SB.AppendFormat("<input type='hidden' name='UsrLog' value='{0}'>", CllUsr.Usr)

        SB.AppendLine("<div class='panel panel-primary'>")
        SB.AppendLine("<div class='panel-heading'>")
        SB.AppendLine("Parámetros")
        SB.AppendLine("</div>")

        SB.AppendLine("<div class='panel-body'>")
        SB.AppendLine("<div class='content'>")
        SB.AppendLine("<div class='form-group'>")
        SB.AppendLine(Dalrenix.GenHTML.HTML_Input_Select("Lprc", "Lista de Precios", DTLprcs, "", True, 3, 9))
        SB.AppendLine(Dalrenix.GenHTML.HTML_Input_Select("Vfot", "Variante", DTVFot, "", True, 3, 9))

        SB.AppendLine("</div>")
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")

        SB.AppendLine("<div class='panel-footer'>")
        SB.AppendLine("<input name='CmdVer' type='submit' value='Ver catálogo' class='form-control'>")
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")

        SB.AppendLine("</div>")
        SB.AppendLine("</form>")
        SB.AppendLine("</div>")
        SB.AppendLine("</body>")
        SB.AppendLine("</html>")

        ' One gzip response with status 200 ends the request on this path.
        RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)
    End Sub
    ''' <summary>
    ''' Runs the stock-by-branch query for the branches ticked in the CslExsSucPmt form and shows
    ''' the result, or an alert, under the menu. Data errors arrive in e instead of being thrown, so
    ''' a failed query still yields a page with status 200.
    ''' </summary>
    Public Sub CslExsSuc(Ctx As HttpListenerContext, ByVal r As RutArg)
        Dim ResHTML As String
        Dim CI As System.Globalization.CultureInfo
        CI = System.Globalization.CultureInfo.InvariantCulture
        Dim DS As DataSet

        Dim SB As StringBuilder
        Dim RutAct As String
        Dim RutCsl As String
        Dim e As Exception = Nothing
        Dim ListSucs As String
        Dim CllUsr As LoginInfo = Nothing
        SB = New StringBuilder

        RutAct = "http://" & Ctx.Request.UserHostName.ToString & "/"

        If Not frmDalrenixSvcW.EsSsnVld(Ctx, CllUsr, r) Then
            SB.AppendLine(HTML_EncBody("CslExsSuc", HTML_NoSsn(Ctx)))
            RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)
            Exit Sub
        End If

        ' Sucs is the checkbox list from CslExsSucPmt. When no branch is ticked, or that form left
        ' the field out because the branch list failed, the key is absent and an empty string goes
        ' to DS_CslExsSuc.
        If r.PmtDic.ContainsKey("Sucs") Then
            ListSucs = r.PmtDic("Sucs")
        Else
            ListSucs = ""
        End If

        RutCsl = RutAct & "CslExsSuc"

        DS = DS_CslExsSuc(ListSucs, e)

        SB.AppendLine(HTML_Enc("Existencia por Sucursal - Servidor Web", False, False, "", False, False, False, False, False, False))
        SB.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        SB.AppendLine(HTML_Nav(Ctx, GenHTML.MnuID.CslExsSuc, r))

        ' The data set is rendered only when e stayed Nothing; otherwise the alert takes its
        ' place.
        If e Is Nothing Then
            ResHTML = HTML_CslExsSuc(Ctx, DS)
        Else
            ResHTML = HTML_AlertErr(e, "DS_CslExsSucCrosstab")
        End If

        SB.AppendLine(ResHTML)

        RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)

    End Sub
    ''' <summary>
    ''' Builds the parameter form for CslExsSuc: a checkbox list of the logged user's branches,
    ''' posted as Sucs.
    ''' </summary>
    Public Sub CslExsSucPmt(Ctx As HttpListenerContext, ByVal r As RutArg)
        Dim e As Exception = Nothing
        Dim Uact As String
        Dim CllUsr As LoginInfo = Nothing
        Dim SB As New StringBuilder

        Uact = "http://" & Ctx.Request.UserHostName.ToString & "/"

        If Not frmDalrenixSvcW.EsSsnVld(Ctx, CllUsr, r) Then
            SB.AppendLine(HTML_EncBody("CslExsSucPmt", HTML_NoSsn(Ctx)))
            RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)
            Exit Sub
        End If

        SB.AppendLine(HTML_Enc("Existencia por Sucursal - Lattice Servidor Web", True, False, "", False, False, False, False, False, False))
        SB.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        SB.AppendLine(HTML_Nav(Ctx, GenHTML.MnuID.CslExsSuc, r))

        SB.AppendLine("<div class='container-fluid'>")

        Dim RutCsl As String = Uact & "CslExsSuc"
        SB.AppendLine("<div class='row'>")
        SB.AppendLine("<div class='col-sm-8 col-sm-offset-2'>")
        SB.AppendLine("<div class='page-header text-center'><h1>Existencia por sucursal</h1></div>")
        SB.AppendFormat("<form id='form1' class='form-horizontal' method='POST' action='{0}' role='form'>", RutCsl)

        ' Reads CllUsr.Usr, which is only possible because the session check above filled CllUsr.
        SB.AppendFormat("<input type='hidden' name='UsrLog' value='{0}'>", CllUsr.Usr)

        SB.AppendLine("<div class='panel panel-primary'>")
        SB.AppendLine("<div class='panel-heading'>")
        SB.AppendLine("Parámetros")
        SB.AppendLine("</div>")

        SB.AppendLine("<div class='panel-body'>")
        SB.AppendLine("<div class='content'>")

        ' The branch list is built for CllUsr.Usr. If it fails, only an alert is shown and no Sucs
        ' field exists, so a submit sends no branches.
        Dim DTSuc As DataTable = Dalrenix.DMWeb.DT_Suc(CllUsr.Usr, e)
        If e IsNot Nothing Then
            SB.AppendLine(HTML_AlertErr(e, "CslExsSucPmt - DT_Suc"))
        Else
            SB.AppendLine(Dalrenix.GenHTML.HTML_Input_SelectCheckBox("Sucs", "Sucursales", "cboSuc", DTSuc, "", False, 3, 9))
        End If
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")

        SB.AppendLine("<div class='panel-footer'>")
        SB.AppendLine("<input name='CmdCsl' type='submit' value='Consultar' class='form-control btn btn-primary'>")
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")
        SB.AppendLine("</form>")

        SB.AppendLine("</body>")
        SB.AppendLine("</html>")

        RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)
    End Sub
    ''' <summary>
    ''' Shows the login form, or, when a user and password are both posted and accepted, opens a
    ''' session and redirects instead of rendering. It runs no session check, because it is the page
    ''' that creates one. Ctx and r are ByRef, but neither is reassigned here.
    ''' </summary>
    Public Sub Login(ByRef Ctx As HttpListenerContext, ByRef r As RutArg)
        Dim Cia As String
        Dim MsgErr As String = ""
        Dim ValidLogIn As Boolean = False
        Dim ex As Exception = Nothing
        Dim CllUsr As LoginInfo = Nothing
        Dim UrlHost As String
        Dim SB As New StringBuilder
        UrlHost = "http://" & Ctx.Request.UserHostName.ToString & "/"
        Dim Psw As String
        Dim Suc As String
        Dim Usr As String
        Dim NewSsn As String
        Dim UsrLog As String

        Dim Uact = UrlHost & "login"

        ' All five fields default to an empty string when not posted, so a first visit with no
        ' form data shows the blank form.
        If r.PmtDic.ContainsKey("txtCia") Then
            Cia = r.PmtDic("txtCia")
        Else
            Cia = ""
        End If

        If r.PmtDic.ContainsKey("txtUsr") Then
            Usr = r.PmtDic("txtUsr")
        Else
            Usr = ""
        End If

        If r.PmtDic.ContainsKey("txtPsw") Then
            Psw = r.PmtDic("txtPsw")
        Else
            Psw = ""
        End If

        If r.PmtDic.ContainsKey("txtSuc") Then
            Suc = r.PmtDic("txtSuc")
        Else
            Suc = ""
        End If

        If r.PmtDic.ContainsKey("UsrLog") Then
            UsrLog = r.PmtDic("UsrLog")
        Else
            UsrLog = ""
        End If

        ' Header and menu are written before the credentials are checked; on success this text is
        ' never sent, because the method ends with a redirect.
        SB.AppendLine(HTML_Enc("Login - Lattice Servidor Web", False, False, "", False, False, False, False, False, False))
        SB.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        SB.AppendLine(HTML_Nav(Ctx, GenHTML.MnuID.Login, r))

        SB.AppendLine("<div class='container-fluid'>")

        ' Both values must be non-empty for a check to run. With either missing, ValidLogIn stays
        ' False and the form is shown without an error message.
        If Not String.IsNullOrEmpty(Usr) And Not String.IsNullOrEmpty(Psw) Then
            ' The returned Boolean picks the branch below. CllUsr is read only on the True branch,
            ' and ex, when set, becomes a separate alert in addition to the bad-credentials
            ' message.
            ValidLogIn = EsUsrVld(Usr, Psw, Suc, Cia, CllUsr, ex)

            If ex IsNot Nothing Then SB.AppendLine(HTML_AlertErr(ex, "Login"))

            If Not ValidLogIn Then
                MsgErr = "<div class='row'>"
                MsgErr &= HTML_AlertErr(New Exception("Usuario o contraseña incorrectos"), "Error")
                MsgErr &= "</div>"
            Else
                ' If the ID returned by IDSsn_Obt is already in r.Ssn, its LoginInfo is replaced,
                ' so a repeated login overwrites the entry rather than adding a duplicate.
                NewSsn = IDSsn_Obt(Ctx)

                If Not r.Ssn.ContainsKey(NewSsn) Then
                    r.Ssn.Add(NewSsn, CllUsr)
                    UsrLog = CllUsr.Usr
                Else
                    r.Ssn(NewSsn) = CllUsr
                    UsrLog = CllUsr.Usr
                End If
                ' r.IDSsn and the IDSsn cookie carry the same value; later requests reach their
                ' session through that cookie, as LogOut does with IDSsn_Cookie_Obt.
                r.IDSsn = NewSsn
                Cookie_Set(Ctx, "IDSsn", NewSsn)
                Cookie_Set(Ctx, "Usr", UsrLog)
                WriteToUsrLog("Usr: {0} conectado", CllUsr.Usr)
                ' SucLog and CiaLog are kept so the form can prefill Sucursal and Compañia on a
                ' later visit when they are not posted.
                Cookie_Set(Ctx, "SucLog", Suc)
                Cookie_Set(Ctx, "CiaLog", Cia)

                ' Cookies and redirect headers are set on Ctx.Response before the output stream is
                ' closed. Closing ends the response, so RspHTTP_Escr2GZip must not run on this
                ' path; Exit Sub skips it and the page built in SB is dropped.
                Ctx.Response.OutputStream.Flush()

                ' Sends the browser to the site root with the user in the query. For user u1 the
                ' location is the root URL followed by ?UsrLog=u1.
                Dim Rdr As String = String.Format("{0}?UsrLog={1}", UrlHost, UsrLog)
                Ctx.Response.RedirectLocation = Rdr
                Ctx.Response.StatusCode = HttpStatusCode.Redirect
                Ctx.Response.OutputStream.Close()

                Exit Sub

            End If
        End If

        If Not ValidLogIn Then

            SB.AppendLine("<div class='row'>")
            SB.AppendLine("<div class='col-xs-8 col-xs-offset-2 col-md-8 col-md-offset-2'>")
            SB.AppendLine("<div class='page-header text-center'>")

            SB.AppendLine("<h1>Login</h1></div>")

            ' MsgErr is only set by a rejected login, so the error box appears inside the column,
            ' above the form.
            If Not String.IsNullOrEmpty(MsgErr) Then
                SB.AppendLine(MsgErr)
            End If

            SB.AppendFormat("<form id='form1' class='form-horizontal' method='POST' action='{0}' role='form'>", Uact)
            SB.AppendFormat("<input type='hidden' name='UsrLog' value='{0}'>", WebUtility.HtmlEncode(UsrLog))

            SB.AppendLine("<div class='panel panel-primary'>")

            ' Empty Cia or Suc fall back to the cookies written at the last successful login. For
            ' example, after a failed attempt with Sucursal left blank, the field shows the SucLog
            ' value from the earlier login.
            If String.IsNullOrEmpty(Cia) Then Cia = Cookie_Obt(Ctx, "CiaLog")

            If String.IsNullOrEmpty(Suc) Then Suc = Cookie_Obt(Ctx, "SucLog")

            SB.AppendLine("<div class='panel-body'>")

            ' The user field shows UsrLog, which on a failed attempt is the hidden UsrLog value
            ' that was posted, not txtUsr. The password field always starts empty, so a rejected
            ' attempt never shows the password again.
            SB.AppendLine(HTML_Input_Text("txtUsr", "Usuario", UsrLog, 20, "Usuario", False, 3, 9))
            SB.AppendLine(HTML_Input_Text("txtPsw", "Contraseña", "", 20, "Contraseña", True, 3, 9))
            SB.AppendLine(HTML_Input_Text("txtSuc", "Sucursal", Suc, 20, "Sucursal", False, 3, 9))
            SB.AppendLine(HTML_Input_Text("txtCia", "Compañia", Cia, 20, "Compañia", False, 3, 9))

            SB.AppendLine("</div>") 'panel body
            SB.AppendLine("</div>") 'panel
            SB.AppendLine("<input name='CmdLogin' type='submit' value='Login' class='form-control'>")

            SB.AppendLine("</form>")
            SB.AppendLine("</div>") 'col
            SB.AppendLine("</div>") 'row
            SB.AppendLine("</div>") 'container
        End If

        SB.AppendLine("</body>")
        SB.AppendLine("</html>")

        RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)


    End Sub
    ''' <summary>
    ''' Ends the session named by the IDSsn cookie and shows a confirmation. No session check runs:
    ''' an unknown or missing ID removes nothing, and the message names the default "Usuario".
    ''' </summary>
    Public Sub LogOut(ByRef Ctx As HttpListenerContext, ByVal r As RutArg)
        Dim NomUsr As String
        Dim Uact As String
        Dim UrlHost As String
        Dim SB As New StringBuilder

        NomUsr = "Usuario"
        UrlHost = "http://" & Ctx.Request.UserHostName.ToString & "/"

        Uact = UrlHost & "login"

        Dim IDSsn = Gen.IDSsn_Cookie_Obt(Ctx)

        ' The name is read before Remove because the entry is gone afterwards. A second logout
        ' with the same cookie finds nothing and shows the default name.
        If r.Ssn.ContainsKey(IDSsn) Then
            NomUsr = DirectCast(r.Ssn(IDSsn), LoginInfo).NomUsr
            r.Ssn.Remove(IDSsn)
        End If

        SB.AppendLine(HTML_Enc("Login - Lattice Servidor Web", False, False, "", False, False, False, False, False, False))
        SB.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        SB.AppendLine(HTML_Nav(Ctx, GenHTML.MnuID.Login, r))

        SB.AppendLine("<div class='container-fluid'>")

        SB.AppendLine("<div class='alert alert-warning' role='alert'>")
        SB.AppendFormat("Sesión finalizada para <strong>{0}</strong>.", NomUsr)
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")

        SB.AppendLine("</body>")
        SB.AppendLine("</html>")

        RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)
    End Sub
    ''' <summary>
    ''' Confirmation page for logout. Terminar submits to logout; Cancelar is type button, so on its
    ''' own it submits nothing.
    ''' </summary>
    Public Sub LogOutDlg(ByRef context As HttpListenerContext, r As RutArg)
        Dim SB As New StringBuilder
        Dim Uact As String
        Dim UrlHost As String = "http://" & context.Request.UserHostName.ToString & "/"
        Dim UsrLog As String
        If r.PmtDic.ContainsKey("UsrLog") Then
            UsrLog = r.PmtDic("UsrLog")
        Else
            UsrLog = ""
        End If
        Uact = UrlHost & "logout"

        SB.AppendLine(HTML_Enc("Login - Lattice Servidor Web", False, False, "", False, False, False, False, False, False))
        SB.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        SB.AppendLine(HTML_Nav(context, GenHTML.MnuID.Login, r))

        SB.AppendLine("<div class='container-fluid'>")
        SB.AppendLine("<div class='col-xs-8 col-xs-offset-2 col-md-8 col-md-offset-2'>")
        SB.AppendLine("<div class='page-header text-center'>")

        SB.AppendLine("<h1>Logout</h1></div>")
        SB.AppendFormat("<form id='form1' class='form' method='POST' action='{0}' role='form'>", Uact)
        ' UsrLog is passed through, HTML-encoded, so the logout request keeps the user among its
        ' parameters.
        SB.AppendFormat("<input type='hidden' name='UsrLog' value='{0}'>", WebUtility.HtmlEncode(UsrLog))
        SB.AppendLine("<div class='panel panel-primary'>")

        SB.AppendLine("<div class='panel-body'>")
        SB.AppendLine("¿Terminar la sesión?")
        SB.AppendLine("</div>")
        SB.AppendLine("<div class='panel-footer'>")
        SB.AppendLine("<div class='form-group'>")
        SB.AppendLine("<input name='CmdFinSsn' type='submit' value='Terminar' class='btn btn-primary'>")
        SB.AppendLine("<input name='CmdCnl' type='button' value='Cancelar' class='btn btn-default'>")
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")
        SB.AppendLine("</div>") 'fin panel
        SB.AppendLine("</form>")
        SB.AppendLine("</div>") 'fin col
        SB.AppendLine("</div>") 'fin container
        SB.AppendLine("</body>")
        SB.AppendLine("</html>")

        RspHTTP_Escr2GZip(context, SB.ToString, "text/html", HttpStatusCode.OK, True)
    End Sub
    ''' <summary>
    ''' Daily sales by product between FchDes and FchHas. Agpd "1" calls DT_VtaDiaPrd and
    ''' HTML_VtaDiaPrdAgp2; "2" calls DT_VtaDiaPrdCat with Cat and HTML_VtaDiaPrdAgp3. Omitted
    ''' values default to today for both dates, the configured branch, order "HstPrd.Prd" and
    ''' grouping "1".
    ''' </summary>
    Public Sub VtaDiaPrd(Ctx As HttpListenerContext, ByVal r As RutArg)
        Dim CI As System.Globalization.CultureInfo
        CI = System.Globalization.CultureInfo.InvariantCulture

        Dim Cat As String
        Dim Agpd As String
        Dim FchDes As DateTime
        Dim FchDesStr As String
        Dim FchHas As DateTime
        Dim FchHasStr As String
        Dim Suc As String
        Dim ResTmp As String = ""

        Dim CllUsr As LoginInfo = Nothing
        Dim SB As New StringBuilder
        Dim RutAct As String
        Dim RutCsl As String

        Dim e As Exception = Nothing
        Dim Dt As DataTable
        Dim Ord As String
        Dim Opdoc As String

        RutAct = "http://" & Ctx.Request.UserHostName.ToString & "/"

        If Not frmDalrenixSvcW.EsSsnVld(Ctx, CllUsr, r) Then
            SB.AppendLine(HTML_EncBody("VtaDiaPrd", HTML_NoSsn(Ctx)))
            RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)
            Exit Sub
        End If

        If r.PmtDic.ContainsKey("Cat") Then
            Cat = r.PmtDic("Cat")
        Else
            Cat = ""
        End If

        If r.PmtDic.ContainsKey("FchDes") Then
            FchDesStr = r.PmtDic("FchDes")
        Else
            ' The default is written as yyyy-MM-dd, the same format the date inputs post, so
            ' posted and default values go through the same Parse below.
            FchDesStr = String.Format("{0:yyyy-MM-dd}", Now())
        End If

        If r.PmtDic.ContainsKey("FchHas") Then
            FchHasStr = r.PmtDic("FchHas")
        Else
            FchHasStr = String.Format("{0:yyyy-MM-dd}", Now())
        End If

        If r.PmtDic.ContainsKey("OpDoc") Then
            Opdoc = r.PmtDic("OpDoc")
        Else
            Opdoc = ""
        End If

        If r.PmtDic.ContainsKey("Suc") Then
            Suc = r.PmtDic("Suc")
        Else
            Suc = r.CFG.CslPrc_SucPrc
        End If

        ' The default "HstPrd.Prd" matches the radio preselected in VtaDiaPrdPmt. A posted value
        ' such as "CntVta DESC" is passed to the query unchanged.
        If r.PmtDic.ContainsKey("Ord") Then
            Ord = r.PmtDic("Ord")
        Else
            Ord = "HstPrd.Prd"
        End If

        If r.PmtDic.ContainsKey("Agpd") Then
            Agpd = r.PmtDic("Agpd")
        Else
            Agpd = "1"
        End If

        ' DateTime.Parse without a format provider uses the current culture. Text that cannot be
        ' parsed throws here, before any response is written.
        FchDes = DateTime.Parse(FchDesStr)
        FchHas = DateTime.Parse(FchHasStr)

        RutCsl = RutAct & "VtaDiaPrd"

        SB.AppendLine(HTML_Enc("Ventas por producto - Servidor Web", False, False, "", False, False, False, False, False, False))
        SB.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        SB.AppendLine(HTML_Nav(Ctx, GenHTML.MnuID.VtaDiaPrd, r))

        SB.AppendLine("<div class='container-fluid text-center'>")
        SB.AppendLine("<div class='row'>") 'cotenedor para centrar
        SB.AppendLine("<div class='col-xs-12 col-md-12'>") 'contenido centrado

        SB.AppendLine("<h1>Venta por producto</h1>")
        ' Shows the range as day/month/year, whatever form the dates were posted in.
        SB.AppendFormat("<h4>{0:dd/MM/yyyy} de {1:dd/MM/yyyy}</h4>", FchDes, FchHas)

        ' An Agpd other than "1" or "2" matches no case, so ResTmp stays empty and the page shows
        ' only the titles.
        Select Case Agpd
            Case Is = "1"

                ' On both paths, an error reported in e replaces the table with an alert that
                ' names the query.
                Dt = DMWeb.DT_VtaDiaPrd(FchDes, FchHas, Opdoc, Ord, e)
                If e Is Nothing Then
                    ResTmp = HTML_VtaDiaPrdAgp2(Dt)
                Else
                    ResTmp = HTML_AlertErr(e, "DT_VtaDiaPrd")
                End If
            Case Is = "2"
                Dt = DMWeb.DT_VtaDiaPrdCat(FchDes, FchHas, Opdoc, Cat, Ord, e)
                If e Is Nothing Then
                    ResTmp = HTML_VtaDiaPrdAgp3(Dt)
                Else
                    ResTmp = HTML_AlertErr(e, "DT_VtaDiaPrdCat")
                End If
        End Select

        SB.AppendLine(ResTmp)

        SB.AppendLine("</div>") 'contenido centrado
        SB.AppendLine("</div>") 'cotenedor para centrar
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")
        SB.AppendLine("</body>")
        SB.AppendLine("</html>")

        RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)

    End Sub
    ''' <summary>
    ''' Parameter form for VtaDiaPrd. The field names OpDoc, FchDes, FchHas, Ord, Agpd and Cat are
    ''' the keys that handler reads.
    ''' </summary>
    Public Sub VtaDiaPrdPmt(Ctx As HttpListenerContext, ByVal r As RutArg)
        Dim e As Exception = Nothing
        Dim Uact As String
        Dim CllUsr As LoginInfo = Nothing

        Dim SB As New StringBuilder

        Uact = "http://" & Ctx.Request.UserHostName.ToString & "/"

        If Not frmDalrenixSvcW.EsSsnVld(Ctx, CllUsr, r) Then
            SB.AppendLine(HTML_EncBody("VtaDiaPrdPmt", HTML_NoSsn(Ctx)))
            RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)
            Exit Sub
        End If

        Dim DT As DataTable

        ' Operations are limited to ClsOpDoc = 20, compared as a number, and categories to Cet
        ' equal to wenCet_Prd. Both lookups report through the same e, which is checked once after
        ' the menu.
        DT = DMWeb.Tbl_Lookup_Obt("GE_OpDoc", {"Opdoc", "NomOpDoc"}, New Dictionary(Of String, OpVlrWhr) From {{"ClsOpDoc", New OpVlrWhr("=", 20, TipoValorWhere.Numero)}}, e)

        Dim DTDefCat As DataTable
        DTDefCat = Tbl_Lookup_Obt("GE_DefCat", {"Cat", "NomCat"}, New Dictionary(Of String, OpVlrWhr) From {{"Cet", New OpVlrWhr("=", wenCet_Enum.wenCet_Prd, TipoValorWhere.Numero)}}, e)

        SB.AppendLine(HTML_Enc("Ventas Diarias por Producto - Lattice Servidor Web", False, False, "", False, False, False, False, False, False))
        SB.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        SB.AppendLine(HTML_Nav(Ctx, GenHTML.MnuID.VtaDiaPrd, r))

        SB.AppendLine("<div class='container-fluid'>")
        If e IsNot Nothing Then SB.AppendLine(HTML_AlertErr(e, "VtaDiaPrdPmt"))

        Dim RutCsl As String = Uact & "VtaDiaPrd"

        ' The range starts 30 days before now and ends now. For example, opened on the 31st of a
        ' 31-day month, the From field shows the 1st of that month; the yyyy-MM-dd format drops
        ' the time part.
        Dim FchDes As DateTime = Now().Subtract(New TimeSpan(30, 0, 0, 0))
        Dim FchHas As DateTime = Now()
        SB.AppendLine("<div class='row'>")
        SB.AppendLine("<div class='col-xs-8 col-xs-offset-2'>")
        SB.AppendLine("<div class='page-header text-center'>")
        SB.AppendLine("<h1>Ventas diarias por producto</h1></div>")
        SB.AppendFormat("<form id='form1' class='form-horizontal' method='POST' action='{0}' role='form'>", RutCsl)

        ' Reads CllUsr.Usr, which depends on the session check above having filled CllUsr.
        SB.AppendFormat("<input type='hidden' name='UsrLog' value='{0}'>", CllUsr.Usr)

            SB.AppendLine("<div class='panel panel-primary'>")
            SB.AppendLine("<div class='panel-heading'>")
            SB.AppendLine("Parámetros")
            SB.AppendLine("</div>")

            SB.AppendLine("<div class='panel-body'>")
            SB.AppendLine("<div class='content'>")
            SB.AppendLine(HTML_Input_Select("OpDoc", "Operación de Documentos", DT, "", False, 3, 9))
            SB.AppendLine(HTML_Input_Date("FchDes", "Fecha desde:", FchDes, "yyyy-MM-dd", "Fecha desde", False, 3, 9))
            SB.AppendLine(HTML_Input_Date("FchHas", "Fecha hasta:", FchHas, "yyyy-MM-dd", "Fecha hasta", False, 3, 9))

            SB.AppendLine("<div class='col-sm-6'>")
            ' The keys, not the labels, are posted as Ord, and the preselected key equals
            ' VtaDiaPrd's default.
            SB.AppendLine(HTML_Input_Radio("Ord", "Ordendado por:",
                                           New Dictionary(Of String, String) From {{"HstPrd.Prd", "Código"},
                                                                                   {"DscPrd", "Descripción"},
                                                                                   {"CntVta DESC", "Cantidad"},
                                                                                   {"MntVta", "Monto"}}, "HstPrd.Prd"))
            SB.AppendLine("</div>")

            SB.AppendLine("<div class='col-sm-6'>")

            ' "1" and "2" are the only Agpd values VtaDiaPrd handles. The Cat select below is used
            ' only with "2".
            SB.AppendLine(HTML_Input_Radio("Agpd", "Agrupado por:",
                                           New Dictionary(Of String, String) From {{"1", "Sucursal/Fecha"}, {"2", "Sucursal/Fecha/Categoría"}}, "1"))

            SB.AppendLine(HTML_Input_Select("Cat", "Categoría", DTDefCat, "", True, 3, 9))

            SB.AppendLine("</div>")
            SB.AppendLine("</div>")
            SB.AppendLine("</div>")


        SB.AppendLine("<div class='panel-footer'>")
        SB.AppendLine("<input name='CmdCsl' type='submit' value='Consultar' class='form-control btn btn-primary'>")
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")
        SB.AppendLine("</div>")
        SB.AppendLine("</form>")

        SB.AppendLine("</body>")
        SB.AppendLine("</html>")

        RspHTTP_Escr2GZip(Ctx, SB.ToString, "text/html", HttpStatusCode.OK, True)
    End Sub
End Class
