Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Globalization

Partial Public Class Rut

    ''' <summary>
    ''' Renders the account page for one table. The Msa parameter, or 1 when absent, selects what
    ''' DMWeb.DS_MsaCta loads, and GenHTML.HTML_VD_MsaCta turns that data into markup after the
    ''' shared header, body tag and navigation bar.
    ''' </summary>
    Public Sub VD_MsaCta(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg) 'Ver Detalle Cuenta Mesa

        Dim culture As CultureInfo = CultureInfo.InvariantCulture
        Dim dt As New DataSet
        Dim RspStr As String = ""
        Dim msa As Integer
        Dim suc As String
        Dim URL As String
        Dim NomMtod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim sb As New StringBuilder
        Dim lf As LoginInfo = Nothing
        Dim Ex As Exception = Nothing

        URL = "http://" + Ctx.Request.UserHostName.ToString + "/"

        ' EsSsnVld gets the context, lf and r. When it returns False, a no-session page goes out
        ' with status 200 rather than an HTTP error code, so a client must read the body to tell
        ' the cases apart.
        If Not frmDalrenixSvcW.EsSsnVld(Ctx, lf, r) Then
            sb.AppendLine(GenHTML.HTML_EncBody("VD_CslMsa", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html", HttpStatusCode.OK)
            Exit Sub
        End If

        If r.PmtDic.ContainsKey("Msa") Then
            ' The dictionary value is converted implicitly to Integer, so a Msa that is not
            ' numeric throws here, before any output is written.
            msa = r.PmtDic.Item("Msa")
        Else
            msa = 1
        End If

        If r.PmtDic.ContainsKey("Suc") Then
            suc = r.PmtDic.Item("Suc")
        Else
            ' Without a Suc parameter, the configured CslPrc_SucPrc value is used.
            suc = r.CFG.CslPrc_SucPrc
        End If

        RspStr = URL + "VDMsaCta"
        ' Ex is inspected after this call to choose between the detail markup and an error alert.
        ' That is why it must start as Nothing on every request.
        dt = DMWeb.DS_MsaCta(msa, Ex)

        sb.AppendLine(GenHTML.HTML_Enc("Cuenta Mesa - Servidor Web"))
        sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        sb.AppendLine(GenHTML.HTML_Nav(Ctx, GenHTML.MnuID.Ninguno, r))

        ' HTML_AlertErr receives NomMtod, which is taken by reflection at the top of the method,
        ' so the alert names VD_MsaCta even if the call is copied elsewhere.
        If Ex Is Nothing Then
            RspStr = GenHTML.HTML_VD_MsaCta(Ctx, r.PmtDic, dt)
        Else
            RspStr = GenHTML.HTML_AlertErr(Ex, NomMtod)
        End If
        sb.AppendLine(RspStr)
        ' The page is gzip-compressed and sent as text/html with status 200, whether it carries
        ' the detail or the error alert.
        GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html", HttpStatusCode.OK)


    End Sub

    ''' <summary>
    ''' Builds an HTML page that lists the stored direct queries from DMWeb.DT_QryCslDrct, with one
    ''' table row each for the query's name, description and module, framed by a Bootstrap panel.
    ''' </summary>
    Public Sub LstCslDrct(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg)

        Dim EX As Exception = Nothing
        Dim sb As New StringBuilder
        Dim URL As String = "http://" + Ctx.Request.UserHostName.ToString + "/"

        sb.AppendLine(GenHTML.HTML_Enc("Consultas Directas - Lattice Servidor Web", True))
        sb.AppendLine("<body data-spy='scroll' data-target='.navbar' data-offset='60'>")
        sb.AppendLine(GenHTML.HTML_Nav(Ctx, GenHTML.MnuID.CslDrct, r))
        sb.AppendLine("<div class='container'>")

        ''   --------------- ACá SE CONSTRUYE EL CONTENIDO DE LA TABLA DE CONSULTAS --------------------
        sb.AppendLine("<br/>")
        ' DT_QryCslDrct reports a failure through EX. The test below looks at EX before dt, so a
        ' failed load never reaches dt.Rows.
        Dim dt As DataTable = DMWeb.DT_QryCslDrct(EX)
        sb.AppendLine("<div class='row'>")
        sb.AppendLine("<div class='panel panel-primary'>")
        sb.AppendLine("<div class='panel-heading'>") : sb.AppendLine("Consultas directas") : sb.AppendLine("</div>")
        sb.AppendLine("<div class='panel-body'>")
        sb.AppendLine("<div class='content'>")

        ' There are three outcomes: an error alert when EX is set, the table when at least one row
        ' came back, and otherwise a no-data warning inside the same panel.
        If EX IsNot Nothing Then
            sb.AppendLine(GenHTML.HTML_AlertErr(EX, "LstCslDrct"))
        ElseIf dt.Rows.Count > 0 Then

            sb.AppendLine("<table class='table table-striped table-responsive'>")
            sb.AppendLine("<tr>")
            sb.AppendLine(" <th class='text-left'>Cosulta</th>")
            sb.AppendLine(" <th class='text-left'>Descripción</th>")
            sb.AppendLine(" <th class='text-left'>Módulo</th>")
            sb.AppendLine("</tr>")
            For Each dr As DataRow In dt.Rows
                ' HTML_Tbl_Det_Agr appends one row for dr, taking the columns NomQry, DscQry and
                ' Mdl in that order with the matching left-aligned classes. The three header cells
                ' above must stay in the same order.
                GenHTML.HTML_Tbl_Det_Agr(sb, dr, "", New String() {"NomQry", "DscQry", "Mdl"}, New String() {"", "", "", ""}, New String() {"text-left", "text-left", "text-left"})
                Dim NcmQry As String = Gen.ByteArrayPbTOString(dr("VlrQry"))

            Next
            sb.AppendLine("</table>")

        Else
            sb.AppendLine(GenHTML.HTML_AlertWarn("No hay datos."))
        End If
        sb.AppendLine("</div>")
        sb.AppendLine("</div>")
        sb.AppendLine("</div>")

        'Bloque final de formateo
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")
        ' This page closes its body and html elements before sending, and it goes out
        ' gzip-compressed with status 200 in all three outcomes.
        GenHTML.RspHTTP_Escr2GZip(Ctx, sb.ToString, "text/html", HttpStatusCode.OK)

    End Sub

    ''' <summary>
    ''' Returns the DisgObt data as XML or JSON for an API session. The caller sends the ID that
    ''' LoginAuth returned, and Suc, Prd, UmPsn and NoUsarEqu are forwarded unchanged to the DMXML
    ''' or DMJSON builder.
    ''' </summary>
    Public Sub DisgObt(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg)
        Dim CTP As String = ""
        Dim ID As String = ""
        Dim Enc As String = ""
        Dim Fmt As String = ""
        Dim EsAtr As Boolean



        Dim NoUsarEqu As Boolean
        Dim Prd As String
        Dim Suc As String
        Dim UmPsn As String

        Dim RspStr As String = ""

        ' Every parameter here is optional. Missing ones fall back to an empty string, the XML
        ' format, ISO-8859-1 and False.
        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"
        ' Enc is the requested name passed through Gen.Encoding_Obt. In this handler it only feeds
        ' the Content-Type header built in the Select below.
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("EsAtr") Then EsAtr = r.PmtDic.Item("EsAtr")
        ' A present NoUsarEqu is converted implicitly to Boolean, so a value that does not convert
        ' throws before the session check is reached.
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEqu = r.PmtDic.Item("NoUsarEqu") Else NoUsarEqu = False

        If r.PmtDic.ContainsKey("Prd") Then Prd = r.PmtDic.Item("Prd") Else Prd = ""
        If r.PmtDic.ContainsKey("Suc") Then Suc = r.PmtDic.Item("Suc") Else Suc = ""
        If r.PmtDic.ContainsKey("UmPsn") Then UmPsn = r.PmtDic.Item("UmPsn") Else UmPsn = ""

        ' This is the session check for the data API: ID must be a key of r.Ssn, which LoginAuth
        ' fills with the identifier it returns. An empty or unknown ID gets the XML error "Sesión
        ' invalida.".
        If r.Ssn.ContainsKey(ID) Then
            ' Matching ignores case, so "json" and "Json" both select JSON. Any other format hits
            ' no Case, which leaves RspStr and CTP empty, so an empty body is sent with an empty
            ' content type.
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    RspStr = DMXML.XML_DisgObt(Suc, Prd, UmPsn, NoUsarEqu)
                    ' XML replies name the character set with "encoding=", while JSON replies use
                    ' "charset="; both take the same Enc value.
                    CTP = "text/xml; encoding=" & Enc


                Case "JSON"

                    RspStr = DMJSON.JSON_DisgObt(Suc, Prd, UmPsn, NoUsarEqu)
                    CTP = "application/json; charset=" & Enc


            End Select

        Else
            ' The session error is always XML, even when JSON was requested, and CTP stays empty
            ' on this path.
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If


        ' Every outcome, including the session error, is sent gzip-compressed with status 200.
        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub

    ''' <summary>
    ''' Returns the DscEtds data for product Prd. EsAtr reaches only the XML builder, while
    ''' NoUsarEqu is forwarded to both builders under the local name NoUsarEquiv.
    ''' </summary>
    Public Sub DscEtdsObt(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg) 'dscetds
        Dim CTP As String = ""
        Dim ID As String = ""
        Dim Enc As String = ""

        Dim EsAtr As Boolean

        ' Prd is read without a ContainsKey check, so every request to this handler must carry a
        ' Prd parameter.
        Dim Prd As String = r.PmtDic.Item("Prd")
        Dim Fmt As String = ""
        Dim NoUsarEquiv As Boolean
        Dim RspStr As String = ""

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("EsAtr") Then EsAtr = r.PmtDic.Item("EsAtr") Else EsAtr = False
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEquiv = r.PmtDic.Item("NoUsarEqu") Else NoUsarEquiv = False

        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    ' XML_DscEtdsObt takes EsAtr as its second argument and JSON_DscEtdsObt takes
                    ' no such flag, so two requests that differ only in EsAtr give the same JSON.
                    RspStr = DMXML.XML_DscEtdsObt(Prd, EsAtr, NoUsarEquiv)
                    CTP = "text/xml; encoding=" & Enc


                Case "JSON"

                    RspStr = DMJSON.JSON_DscEtdsObt(Prd, NoUsarEquiv)
                    CTP = "application/json; charset=" & Enc

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If


        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub

    ''' <summary>
    ''' Returns the Equs data for product Prd. Only Prd and EsAtr are read here; NoUsarEqu is not,
    ''' and the JSON builder receives Prd alone.
    ''' </summary>
    Public Sub EqusObt(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg)
        Dim CTP As String = ""
        Dim ID As String = ""
        Dim Enc As String = ""
        ' As in DscEtdsObt, Prd has no ContainsKey guard and must be present in the request.
        Dim Prd As String = r.PmtDic.Item("Prd")
        Dim Fmt As String = ""
        Dim EsAtr As Boolean
        Dim RspStr As String = ""

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("EsAtr") Then EsAtr = r.PmtDic.Item("EsAtr") Else EsAtr = False


        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    ' EsAtr is passed only on the XML path, and no equivalence flag is given to
                    ' either builder.
                    RspStr = DMXML.XML_EqusObt(Prd, EsAtr)
                    CTP = "text/xml; encoding=" & Enc


                Case "JSON"

                    RspStr = DMJSON.JSON_EqusObt(Prd)
                    CTP = "application/json; charset=" & Enc

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If

        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub

    ''' <summary>
    ''' Returns the Agps data for product Prd, with the same request shape as DscEtdsObt: Prd is
    ''' required, EsAtr applies only to XML, and NoUsarEqu goes to both builders.
    ''' </summary>
    Public Sub AgpsObt(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg)
        Dim CTP As String = ""
        Dim ID As String = ""
        Dim Enc As String = ""
        Dim Fmt As String = ""
        Dim EsAtr As Boolean
        Dim RspStr As String = ""
        ' This direct read needs the Prd key to be present; the other parameters below all have
        ' defaults.
        Dim Prd As String = r.PmtDic.Item("Prd")
        Dim NoUsarEquiv As Boolean

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("EsAtr") Then EsAtr = r.PmtDic.Item("EsAtr") Else EsAtr = False
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEquiv = r.PmtDic.Item("NoUsarEqu") Else NoUsarEquiv = False



        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    RspStr = DMXML.XML_AgpsObt(Prd, EsAtr, NoUsarEquiv)
                    CTP = "text/xml; encoding=" & Enc


                Case "JSON"

                    RspStr = DMJSON.JSON_AgpsObt(Prd, NoUsarEquiv)
                    CTP = "application/json; charset=" & Enc

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If

        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub

    ''' <summary>
    ''' Returns the Alts data for product Prd through XML_AltsObt or JSON_AltsObt. It reads the same
    ''' parameters as AgpsObt, in a different order that has no effect.
    ''' </summary>
    Public Sub AltsObt(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg)
        Dim CTP As String = ""
        Dim ID As String = ""
        Dim Enc As String = ""
        Dim Fmt As String = ""
        Dim EsAtr As Boolean
        Dim RspStr As String = ""
        ' Prd is required here as well, because it is read before and outside the ContainsKey
        ' checks.
        Dim Prd As String = r.PmtDic.Item("Prd")
        Dim NoUsarEquiv As Boolean


        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("EsAtr") Then EsAtr = r.PmtDic.Item("EsAtr") Else EsAtr = False
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEquiv = r.PmtDic.Item("NoUsarEqu") Else NoUsarEquiv = False

        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    RspStr = DMXML.XML_AltsObt(Prd, EsAtr, NoUsarEquiv)
                    CTP = "text/xml; encoding=" & Enc


                Case "JSON"

                    RspStr = DMJSON.JSON_AltsObt(Prd, NoUsarEquiv)
                    CTP = "application/json; charset=" & Enc

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If

        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub


    ''' <summary>
    ''' Returns the Cats data for product Prd. EsAtr goes to XML only and NoUsarEquiv goes to both
    ''' builders, as in the handlers above.
    ''' </summary>
    Public Sub CatsObt(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg)
        Dim CTP As String = ""
        Dim ID As String = ""
        Dim Enc As String = ""
        Dim Fmt As String = ""
        Dim EsAtr As Boolean
        Dim RspStr As String = ""
        ' Prd must be sent; the other parameters fall back to defaults.
        Dim Prd As String = r.PmtDic.Item("Prd")


        Dim NoUsarEquiv As Boolean

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("EsAtr") Then EsAtr = r.PmtDic.Item("EsAtr") Else EsAtr = False
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEquiv = r.PmtDic.Item("NoUsarEqu") Else NoUsarEquiv = False


        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    RspStr = DMXML.XML_CatsObt(Prd, EsAtr, NoUsarEquiv)
                    CTP = "text/xml; encoding=" & Enc


                Case "JSON"

                    RspStr = DMJSON.JSON_CatsObt(Prd, NoUsarEquiv)
                    CTP = "application/json; charset=" & Enc

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If


        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub

    ''' <summary>
    ''' Returns the Ccmps data. Unlike the handlers above, every input here is optional and EsAtr is
    ''' passed to both the XML and the JSON builder. FchDes and FchHas are forwarded as raw strings,
    ''' without any parsing of dates.
    ''' </summary>
    Public Sub CcmpsObt(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg)
        Dim CTP As String = ""
        Dim ID As String = ""
        Dim Enc As String = ""
        Dim Fmt As String = ""
        Dim EsAtr As Boolean

        ' Prd, FchDes, FchHas and LTipCcmp each default to an empty string when absent, so this
        ' handler never fails on a missing key.
        Dim Prd As String = If(r.PmtDic.ContainsKey("Prd"), r.PmtDic.Item("Prd"), "")
        Dim FchDes As String = If(r.PmtDic.ContainsKey("FchDes"), r.PmtDic.Item("FchDes"), "")
        Dim FchHas As String = If(r.PmtDic.ContainsKey("FchHas"), r.PmtDic.Item("FchHas"), "")
        Dim LTip As String = If(r.PmtDic.ContainsKey("LTipCcmp"), r.PmtDic.Item("LTipCcmp"), "")
        Dim NoUsarEquiv As Boolean

        Dim RspStr As String = ""

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("EsAtr") Then EsAtr = r.PmtDic.Item("EsAtr") Else EsAtr = False
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEquiv = r.PmtDic.Item("NoUsarEqu") Else NoUsarEquiv = False

        ' The list is split on commas only and spaces are kept, so "A,B" gives {"A","B"} and "A,
        ' B" gives {"A"," B"}. An absent or empty list gives a one-element array holding an empty
        ' string, not an empty array.
        Dim LTipCcmp As String() = LTip.Split(","c)

        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    RspStr = DMXML.XML_CcmpsObt(Prd, FchDes, FchHas, LTipCcmp, EsAtr, NoUsarEquiv)
                    CTP = "text/xml; encoding=" & Enc


                Case "JSON"

                    RspStr = DMJSON.JSON_CcmpsObt(Prd, FchDes, FchHas, LTipCcmp, EsAtr, NoUsarEquiv)
                    CTP = "application/json; charset=" & Enc

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If


        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub


    ''' <summary>
    ''' Returns the Cdus data for product Prd. Its shape matches CatsObt: Prd is required, EsAtr is
    ''' XML only, and NoUsarEqu goes to both builders.
    ''' </summary>
    Public Sub CdusObt(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg)
        Dim CTP As String = ""
        Dim ID As String = ""
        Dim Enc As String = ""
        Dim Fmt As String = ""
        Dim EsAtr As Boolean
        Dim RspStr As String = ""
        ' Prd is read directly, so a request without it fails before the session is checked.
        Dim Prd As String = r.PmtDic.Item("Prd")
        Dim NoUsarEquiv As Boolean

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("EsAtr") Then EsAtr = r.PmtDic.Item("EsAtr") Else EsAtr = False
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEquiv = r.PmtDic.Item("NoUsarEqu") Else NoUsarEquiv = False

        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    RspStr = DMXML.XML_CdusObt(Prd, EsAtr, NoUsarEquiv)
                    CTP = "text/xml; encoding=" & Enc


                Case "JSON"

                    RspStr = DMJSON.JSON_CdusObt(Prd, NoUsarEquiv)
                    CTP = "application/json; charset=" & Enc

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If


        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub

    ''' <summary>
    ''' Returns the whole Clts list. No filter is read, and only ID, Enc and Fmt shape the request.
    ''' </summary>
    Public Sub Clts_Obt(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg)
        Dim CTP As String = ""
        Dim ID As String = ""
        Dim Enc As String = ""
        Dim Fmt As String = ""
        Dim RspStr As String = ""

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"


        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    ' The XML builder is named XML_Clts_Obt while the JSON one is JSON_CltsObt;
                    ' both are called without arguments.
                    RspStr = DMXML.XML_Clts_Obt()
                    CTP = "text/xml; encoding=" & Enc


                Case "JSON"

                    RspStr = DMJSON.JSON_CltsObt()
                    CTP = "application/json; charset=" & Enc

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If

        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub

    ''' <summary>
    ''' Passes the Flt text, or an empty string when absent, unchanged to the XML and JSON builders.
    ''' What an empty filter returns is decided by those builders.
    ''' </summary>
    Public Sub Clt_BscxNom(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg)
        Dim CTP As String = ""
        Dim ID As String = ""
        Dim Enc As String = ""
        Dim Flt As String
        Dim Fmt As String = ""
        Dim RspStr As String = ""


        If r.PmtDic.ContainsKey("Flt") Then Flt = r.PmtDic.Item("Flt") Else Flt = ""
        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"


        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    RspStr = DMXML.XML_Clt_BscXNom(Flt)
                    CTP = "text/xml; encoding=" & Enc


                Case "JSON"

                    RspStr = DMJSON.JSON_Clt_BscXNom(Flt)
                    CTP = "application/json; charset=" & Enc

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If


        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub

    ''' <summary>
    ''' Returns the item chosen by the Clt parameter. An absent Clt is sent to the builders as an
    ''' empty string rather than being rejected here.
    ''' </summary>
    Public Sub Clt_Obt(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg)
        Dim CTP As String = ""
        Dim Clt As String
        Dim ID As String = ""
        Dim Fmt As String = ""
        Dim Enc As String = ""
        Dim RspStr As String = ""

        If r.PmtDic.ContainsKey("Clt") Then Clt = r.PmtDic.Item("Clt") Else Clt = ""
        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"


        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    RspStr = DMXML.XML_CltObt(Clt)
                    CTP = "text/xml; encoding=" & Enc

                Case "JSON"

                    RspStr = DMJSON.JSON_CltObt(Clt)
                    CTP = "application/json; charset=" & Enc

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If

        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub

    ''' <summary>
    ''' Returns the Cmus data for product Prd. Prd is read without a guard, EsAtr applies only to
    ''' XML, and NoUsarEqu is forwarded to both builders.
    ''' </summary>
    Public Sub CmusObt(ByVal Ctx As System.Net.HttpListenerContext, ByVal r As RutArg) 'CmusObt
        Dim CTP As String = ""
        Dim ID As String = ""
        Dim Enc As String = ""
        Dim Fmt As String = ""
        Dim EsAtr As Boolean
        Dim RspStr As String = ""
        Dim Prd As String = r.PmtDic.Item("Prd")
        Dim NoUsarEquiv As Boolean

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic.Item("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic.Item("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("EsAtr") Then EsAtr = r.PmtDic.Item("EsAtr") Else EsAtr = False
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEquiv = r.PmtDic.Item("NoUsarEqu") Else NoUsarEquiv = False

        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML" '-------Quiere retornar en formato XML

                    ' EsAtr and NoUsarEquiv are passed in this order, matching the other XML
                    ' builders that take both flags.
                    RspStr = DMXML.XML_CmusObt(Prd, EsAtr, NoUsarEquiv)
                    CTP = "text/xml; encoding=" & Enc


                Case "JSON"

                    RspStr = DMJSON.JSON_CmusObt(Prd, NoUsarEquiv)
                    CTP = "application/json; charset=" & Enc

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If


        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, CTP, HttpStatusCode.OK)

    End Sub

    ''' <summary>
    ''' Runs the external program at r.CFG.RutLat with the session's company, branch, user and
    ''' password to process the XML file named by CPD. It waits for the program to finish, then
    ''' returns the log file it wrote as the response body. Each failed check sends an HTML warning
    ''' with status 200 and stops.
    ''' </summary>
    Public Sub CPD_Grd_Url(ByRef Ctx As HttpListenerContext, ByVal r As RutArg)
        Dim Arguments As String : Dim Cia As String : Dim Suc As String : Dim Usr As String : Dim Psw As String
        Dim lf As LoginInfo = Nothing
        Dim Log As String
        Dim RutLat = r.CFG.RutLat

        Dim sbrError As New StringBuilder

        ' This value is replaced by the session user below before it is used, so the UsrLog
        ' parameter does not reach the command line.
        If r.PmtDic.ContainsKey("UsrLog") Then Usr = r.PmtDic.Item("UsrLog") Else Usr = ""

        Dim Enc As String
        If r.PmtDic.ContainsKey("Enc") Then Enc = Gen.Encoding_Obt(r.PmtDic.Item("Enc")) Else Enc = Gen.Encoding_Obt("ISO-8859-1")

        If Not frmDalrenixSvcW.EsSsnVld(Ctx, lf, r) Then
            sbrError.AppendLine(GenHTML.HTML_EncBody("CPD_Grd_Url", GenHTML.HTML_NoSsn(Ctx)))
            GenHTML.RspHTTP_Escr2GZip(Ctx, sbrError.ToString, "text/html", HttpStatusCode.OK)
            Exit Sub
        Else

            ' r.IDSsn must name an existing entry of r.Ssn once EsSsnVld has passed, otherwise
            ' Item throws here.
            lf = r.Ssn.Item(r.IDSsn)
            Cia = lf.CiaLog : Suc = lf.SucLog : Usr = lf.Usr : Psw = lf.Psw

            ' Or evaluates all four tests. Any null or empty value stops the request, because the
            ' command line needs all four credentials.
            If String.IsNullOrEmpty(Cia) Or String.IsNullOrEmpty(Suc) Or String.IsNullOrEmpty(Usr) Or String.IsNullOrEmpty(Psw) Then
                sbrError.AppendLine(GenHTML.HTML_AlertWarn("Parámetro de login vacios o incorrectos"))
                GenHTML.RspHTTP_Escr2GZip(Ctx, sbrError.ToString, "text/html", HttpStatusCode.OK)
                Exit Sub
            End If

            ' CPD is a path on the server's disk. When it is absent it becomes an empty string,
            ' and File.Exists returns False for that, so the next check rejects it.
            Dim CPD As String = If(r.PmtDic.ContainsKey("CPD"), r.PmtDic.Item("CPD"), "")

            Dim dato As String
            Dim pathFichero As String

            Log = If(r.PmtDic.ContainsKey("Log"), r.PmtDic.Item("Log"), "")
            pathFichero = CPD

            If Not File.Exists(pathFichero) Then
                ' The path is HTML-encoded before it goes into the alert, so characters such as <
                ' in a file name are shown as text and not read as markup.
                sbrError.AppendLine(GenHTML.HTML_AlertWarn(String.Format("No se encontró el archivo '{0}'.", WebUtility.HtmlEncode(pathFichero))))
                GenHTML.RspHTTP_Escr2GZip(Ctx, sbrError.ToString, "text/html", HttpStatusCode.OK)
                Exit Sub
            End If

            ' The arguments are joined with single spaces and no quoting, so any of these
            ' characters in the file or log path would split or change the argument list. For
            ' example, C:\in files\a.xml contains a space and is refused.
            Dim CarNoVld As Char() = New Char() {" "c, """"c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}
            'La bitácora va en la carpeta temporal: es lo único que se lee y se devuelve
            If pathFichero.IndexOfAny(CarNoVld) >= 0 OrElse (Not String.IsNullOrEmpty(Log) AndAlso Log.IndexOfAny(CarNoVld) >= 0) OrElse Not PthEnDir(Path.GetTempPath, Log) Then
                ' This branch is also taken when PthEnDir does not accept Log against
                ' Path.GetTempPath. An empty Log skips the character test but still goes through
                ' PthEnDir.
                sbrError.AppendLine(GenHTML.HTML_AlertWarn("Parámetro de archivo no válido."))
                GenHTML.RspHTTP_Escr2GZip(Ctx, sbrError.ToString, "text/html", HttpStatusCode.OK)
                Exit Sub
            End If

            ' The string begins with RutLat itself, so the program receives its own path as its
            ' first argument. With RutLat C:\L\t.exe it reads: C:\L\t.exe Usr=u1 Psw=p1 Cia=01
            ' Suc=02 Tool=GEVT_ProImptXML XML=C:\d\in.xml Log=C:\Tmp\o.log.
            Arguments = String.Format("{0} Usr={1} Psw={2} Cia={3} Suc={4} Tool=GEVT_ProImptXML XML={5} Log={6}", RutLat, Usr, Psw, Cia, Suc, pathFichero, Log)

            Using oProcess As New System.Diagnostics.Process()
                oProcess.StartInfo.FileName = RutLat
                oProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                oProcess.StartInfo.Arguments = Arguments

                oProcess.Start()
                ' The wait lasts at most 15000 ms, which is 15 seconds. A process still running
                ' then is killed, no exit code is checked, and the code goes on to read the log in
                ' whatever state the process left it.
                If Not oProcess.WaitForExit(15000) Then oProcess.Kill()
            End Using


            ' The whole log is read into memory and sent as text/xml with status 200. Its content
            ' is not checked to be XML first.
            If File.Exists(Log) Then
                Using s As New System.IO.StreamReader(Log)
                    dato = s.ReadToEnd()
                End Using
                GenHTML.RspHTTP_Escr2GZip(Ctx, dato, "text/xml", HttpStatusCode.OK)
            Else
                ' A missing log produces an HTML warning page even though a successful run replies
                ' with XML, so a caller has to check the content type to know which one it
                ' received.
                sbrError.AppendLine(GenHTML.HTML_AlertWarn(String.Format("No se encontró la bitácora '{0}'.", WebUtility.HtmlEncode(Log))))
                GenHTML.RspHTTP_Escr2GZip(Ctx, sbrError.ToString, "text/html", HttpStatusCode.OK)
            End If

        End If

    End Sub

End Class
