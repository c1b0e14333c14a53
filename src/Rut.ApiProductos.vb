Imports System.IO.StringWriter
Imports System.Web
Imports System.Xml
Imports Dalrenix.GenHTML
Imports Dalrenix.Gen
Imports System.Data.SqlClient
Imports System
Imports System.Data
Imports System.Text
Imports Newtonsoft.Json
Partial Public Class Rut

    ''' <summary>
    ''' Returns stock by warehouse for an API session. Suc, Prd and the comma-separated LAlm list go
    ''' to XML_IvnAlmObt or JSON_IvnAlmObt according to Fmt, after the ID is checked against r.Ssn.
    ''' </summary>
    Sub IvnAlmObt(Ctx As Net.HttpListenerContext, r As RutArg)

        Dim RspStr As String = ""
        Dim ContentType As String = ""
        Dim Enc As String = ""
        Dim ID As String = ""
        Dim EsAtr As Boolean
        Dim Fmt As String = ""
        Dim LAlm() As String
        Dim SAlm As String
        Dim NoUsarEqu As Boolean
        Dim Prd As String
        Dim Suc As String

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic("ID") Else ID = ""
        ' CBool throws InvalidCastException for text that is neither a Boolean nor a number, so a
        ' malformed EsAtr or NoUsarEqu ends the request here.
        If r.PmtDic.ContainsKey("EsAtr") Then EsAtr = CBool(r.PmtDic("EsAtr")) Else EsAtr = False
        If r.PmtDic.ContainsKey("Enc") Then Enc = Encoding_Obt(r.PmtDic("Enc")) Else Enc = Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("LAlm") Then SAlm = r.PmtDic("LAlm") Else SAlm = ""
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEqu = CBool(r.PmtDic("NoUsarEqu")) Else NoUsarEqu = False
        If r.PmtDic.ContainsKey("Prd") Then Prd = r.PmtDic("Prd") Else Prd = ""
        If r.PmtDic.ContainsKey("Suc") Then Suc = r.PmtDic("Suc") Else Suc = ""

        ' Split keeps empty entries, so "A1,A2" gives {"A1","A2"}, "A1,,A2" gives three items, and
        ' an absent LAlm gives one empty string.
        LAlm = Split(SAlm, ",")

        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML"
                    ' The XML builder always receives "iso-8859-1", whatever Enc the caller asked
                    ' for. Enc changes only the header, so the two can disagree.
                    RspStr = DMXML.XML_IvnAlmObt(Suc, Prd, LAlm, EsAtr, NoUsarEqu, "iso-8859-1")
                    ContentType = "text/xml; encoding=" & Enc
                Case "JSON"
                    RspStr = CStr(DMJSON.JSON_IvnAlmObt(Suc, Prd, LAlm, NoUsarEqu))
                    ContentType = "application/json; charset=" & Enc
                ' Any other format leaves RspStr and ContentType empty, so an empty body is sent
                ' with status 200.
                Case Else

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If

        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, ContentType, Net.HttpStatusCode.OK, True)

    End Sub

    ''' <summary>
    ''' Returns stock by branch for product Prd, which is optional here and defaults to an empty
    ''' string. The format, encoding and session handling match IvnAlmObt.
    ''' </summary>
    Sub IvnSucObt(Ctx As Net.HttpListenerContext, r As RutArg)

        Dim ContentType As String = ""
        Dim Enc As String = ""
        Dim ID As String = ""
        Dim NoUsarEqu As Boolean
        Dim Prd As String = If(r.PmtDic.ContainsKey("Prd"), r.PmtDic("Prd"), "")
        Dim RspStr As String = ""
        Dim Fmt As String = ""

        If r.PmtDic.ContainsKey("Enc") Then Enc = Encoding_Obt(r.PmtDic("Enc")) Else Enc = Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEqu = CBool(r.PmtDic("NoUsarEqu")) Else NoUsarEqu = False

        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML"
                    ' As in IvnAlmObt, the XML builder gets the fixed "iso-8859-1" and not Enc.
                    RspStr = DMXML.XML_IvnSucObt(Prd, NoUsarEqu, "iso-8859-1")
                    ContentType = "text/xml; encoding=" & Enc
                Case "JSON"
                    RspStr = DMJSON.JSON_IvnSucObt(Prd, NoUsarEqu)
                    ContentType = "application/json; charset=" & Enc
                Case Else

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If

        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, ContentType, Net.HttpStatusCode.OK, True)

    End Sub

    ''' <summary>
    ''' Checks the credentials, records the user's LoginInfo in r.Ssn under a key built from the
    ''' request context, and returns that key. The key is the ID value that the data handlers in
    ''' both files look up in r.Ssn.
    ''' </summary>
    Sub LoginAuth(Ctx As Net.HttpListenerContext, r As RutArg)

        Dim dtb As New DataTable
        Dim Cia As String
        Dim e As Exception = Nothing
        Dim LI As LoginInfo = Nothing
        Dim Sb As New StringBuilder
        Dim SsPth As String = "http://" & Ctx.Request.UserHostName.ToString & "/"
        Dim Suc As String
        Dim Psw As String
        Dim Rsp As String
        Dim Usr As String

        If r.PmtDic.ContainsKey("Cia") Then Cia = r.PmtDic("Cia") Else Cia = ""
        If r.PmtDic.ContainsKey("Suc") Then Suc = r.PmtDic("Suc") Else Suc = ""
        If r.PmtDic.ContainsKey("Usr") Then Usr = r.PmtDic("Usr") Else Usr = ""
        If r.PmtDic.ContainsKey("Psw") Then Psw = r.PmtDic("Psw") Else Psw = ""

        ' Only Usr and Psw are required. Cia and Suc may be empty and are passed to EsUsrVld as
        ' given.
        If Not String.IsNullOrEmpty(Usr) And Not String.IsNullOrEmpty(Psw) Then
            If DMWeb.EsUsrVld(Usr, Psw, Suc, Cia, LI, e) Then
                ' If the key built from Ctx already exists, its LoginInfo is replaced rather than
                ' added twice, so a repeated login from the same context overwrites the earlier
                ' one.
                Dim IDSsn As String = Gen.IDSsn_Obt(Ctx)
                If Not r.Ssn.ContainsKey(IDSsn) Then
                    r.Ssn.Add(IDSsn, LI)
                Else
                    r.Ssn.Item(IDSsn) = LI
                End If

                ' Setting r.IDSsn makes the new key available to code that runs later with this r.
                r.IDSsn = IDSsn

                Rsp = "<id>" & IDSsn & "</id>"
            Else
                ' When EsUsrVld returns False with no exception, the generic wrong-credentials
                ' message is used. Otherwise the exception's own message is returned.
                Rsp = DMXML.XML_Err(If(e Is Nothing, "Usuario o contraseña incorrectos", e.Message))

            End If

        Else
            Rsp = DMXML.XML_Err("Parámetros incorrectos o vacios")

        End If

        ' The reply is sent through RspHTTP_Escr as plain text/xml, not through the gzip writer
        ' used by the other handlers.
        GenHTML.RspHTTP_Escr(Ctx, Rsp, "text/xml")

    End Sub

    ''' <summary>
    ''' Returns prices for product Prd at an effective date, for a price-list currency and branch,
    ''' optionally limited to the comma-separated LLPrc lists. Fmt selects the XML or JSON builder.
    ''' </summary>
    Sub PrcsObt(Ctx As Net.HttpListenerContext, r As RutArg)

        Dim ContentType As String = ""
        Dim Cult As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        Dim Enc As String = ""
        Dim ID As String = ""
        Dim FchEfc_s As String
        Dim FchEfc As String
        Dim Fmt As String
        Dim LLPrdc_s As String
        Dim LLPrd() As String
        Dim MonLPrc As String
        Dim NoUsarEqu As Boolean
        Dim Prd As String
        Dim SucPrc As String
        Dim RspStr As String = ""

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Enc") Then Enc = Encoding_Obt(r.PmtDic("Enc")) Else Enc = Encoding_Obt("ISO-8859-1")
        ' Without FchEfc, the default is today's date written as yyyyMMdd, so the parse below
        ' always receives that pattern in this case.
        If r.PmtDic.ContainsKey("FchEfc") Then FchEfc_s = r.PmtDic("FchEfc") Else FchEfc_s = String.Format("{0:yyyyMMdd}", Now)
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("LLPrc") Then LLPrdc_s = r.PmtDic("LLPrc") Else LLPrdc_s = ""
        ' The key looked up is "MonLprc", spelled with a lowercase p unlike the variable.
        If r.PmtDic.ContainsKey("MonLprc") Then MonLPrc = r.PmtDic("MonLprc") Else MonLPrc = ""
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEqu = CBool(r.PmtDic("NoUsarEqu")) Else NoUsarEqu = False
        If r.PmtDic.ContainsKey("Prd") Then Prd = r.PmtDic("Prd") Else Prd = ""
        If r.PmtDic.ContainsKey("SucPrc") Then SucPrc = r.PmtDic("SucPrc") Else SucPrc = ""

        ' ParseExact throws FormatException for anything that is not exactly eight digits in
        ' yyyyMMdd order. Because FchEfc is a String, the parsed midnight DateTime is turned back
        ' into text in the current culture's date format, not yyyyMMdd.
        FchEfc = DateTime.ParseExact(FchEfc_s, "yyyyMMdd", Cult)
        ' Absent LLPrc gives a one-element array holding an empty string, and "L1,L2" gives
        ' {"L1","L2"}.
        LLPrd = LLPrdc_s.Split(","c)

        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML"
                    ' A literal False is passed as the sixth argument, and the XML builder again
                    ' gets the fixed "iso-8859-1".
                    RspStr = DMXML.XML_PrcsObt(Prd, FchEfc, MonLPrc, SucPrc, LLPrd, False, NoUsarEqu, "iso-8859-1")
                    ContentType = "text/xml; encoding=" & Enc
                Case "JSON"
                    RspStr = DMJSON.JSON_PrcsObt(Prd, FchEfc, MonLPrc, SucPrc, LLPrd, NoUsarEqu)
                    ContentType = "application/json; charset=" & Enc
                Case Else

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If

        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, ContentType, Net.HttpStatusCode.OK, True)

    End Sub

    ''' <summary>
    ''' Returns the PrdEX data for product Prd, which defaults to an empty string.
    ''' </summary>
    Sub PrdEXObt(Ctx As Net.HttpListenerContext, r As RutArg)

        Dim ContentType As String = ""
        Dim Enc As String = ""
        Dim ID As String = ""
        Dim Fmt As String = ""
        Dim NoUsarEqu As Boolean
        Dim Prd As String = If(r.PmtDic.ContainsKey("Prd"), r.PmtDic("Prd"), "")
        Dim RspStr As String = ""

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Enc") Then Enc = Encoding_Obt(r.PmtDic("Enc")) Else Enc = Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEqu = CBool(r.PmtDic("NoUsarEqu")) Else NoUsarEqu = False

        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML"
                    ' Unlike the other XML product handlers, this one passes the requested Enc to
                    ' the builder instead of a fixed "iso-8859-1".
                    RspStr = DMXML.XML_PrdEXObt(Prd, NoUsarEqu, Enc)
                    ContentType = "text/xml; encoding=" & Enc
                Case "JSON"
                    RspStr = DMJSON.JSON_PrdEXObt(Prd, NoUsarEqu)
                    ContentType = "application/json; charset=" & Enc
                Case Else

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If

        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, ContentType, Net.HttpStatusCode.OK, True)

    End Sub

    ''' <summary>
    ''' Returns a filtered product list as JSON only. Access depends on the web session tested by
    ''' EsSsnVld, not on an ID parameter, and the session's CiaLog is passed with Flt and OrdBy to
    ''' JSON_PrdFltObt.
    ''' </summary>
    Sub PrdFlt(Ctx As Net.HttpListenerContext, r As RutArg)

        Dim ContentType As String = ""
        Dim e As Exception = Nothing
        Dim Enc As String = ""
        Dim Flt As String = ""
        Dim OrdBy As String
        Dim Rsp As String = ""

        Dim LI As LoginInfo = Nothing

        ' LI is read after this check, so the call must fill it whenever it returns True.
        If Not frmDalrenixSvcW.EsSsnVld(Ctx, LI, r) Then
            GenHTML.RspHTTP_Escr2GZip(Ctx, GenHTML.HTML_EncBody("PrdFlt", GenHTML.HTML_NoSsn(Ctx)), "text/html", Net.HttpStatusCode.OK, True)
            Exit Sub
        End If

        If r.PmtDic.ContainsKey("Flt") Then Flt = r.PmtDic("Flt") Else Flt = ""
        If r.PmtDic.ContainsKey("OrdBy") Then OrdBy = r.PmtDic("OrdBy") Else OrdBy = ""

        Rsp = DMJSON.JSON_PrdFltObt(Flt, LI.CiaLog, e, OrdBy)

        ' Enc is never assigned in this method, so the header is "application/json; " with nothing
        ' after the semicolon.
        ContentType = "application/json; " & Enc

        GenHTML.RspHTTP_Escr2GZip(Ctx, Rsp, ContentType, Net.HttpStatusCode.OK, True)

    End Sub

    ''' <summary>
    ''' Returns the product photo data for Prd and Vfot. Both default to empty strings, and Vfot is
    ''' passed unchanged to either builder.
    ''' </summary>
    Sub PrdFotObt(Ctx As Net.HttpListenerContext, r As RutArg)

        Dim ContentType As String = ""
        Dim Enc As String = ""
        Dim ID As String = ""
        Dim NoUsarEqu As Boolean
        Dim Prd As String = If(r.PmtDic.ContainsKey("Prd"), r.PmtDic("Prd"), "")
        Dim RspStr As String = ""
        Dim Vfot As String = If(r.PmtDic.ContainsKey("Vfot"), r.PmtDic("Vfot"), "")
        Dim Fmt As String


        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Enc") Then Enc = Encoding_Obt(r.PmtDic("Enc")) Else Enc = Encoding_Obt("ISO-8859-1")
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEqu = CBool(r.PmtDic("NoUsarEqu")) Else NoUsarEqu = False

        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML"
                    ' The XML builder receives the fixed "iso-8859-1", while the header uses Enc.
                    RspStr = DMXML.XML_PrdFotObt(Prd, Vfot, NoUsarEqu, "iso-8859-1")
                    ContentType = "text/xml; encoding=" & Enc
                Case "JSON"
                    RspStr = DMJSON.JSON_PrdFotObt(Prd, Vfot, NoUsarEqu)
                    ContentType = "application/json; charset=" & Enc
                Case Else

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If

        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, ContentType, Net.HttpStatusCode.OK, True)

    End Sub

    ''' <summary>
    ''' Returns the full product list. No filter is read; the XML builder gets an empty string and
    ''' the JSON builder gets no arguments.
    ''' </summary>
    Sub PrdsObt(Ctx As Net.HttpListenerContext, r As RutArg)

        Dim ContentType As String = ""
        Dim Enc As String = ""
        Dim ID As String = ""
        Dim Fmt As String = ""
        Dim NoUsarEqu As Boolean
        Dim RspStr As String = ""

        If r.PmtDic.ContainsKey("ID") Then ID = r.PmtDic("ID") Else ID = ""
        If r.PmtDic.ContainsKey("Fmt") Then Fmt = r.PmtDic("Fmt") Else Fmt = "XML"
        If r.PmtDic.ContainsKey("NoUsarEqu") Then NoUsarEqu = CBool(r.PmtDic("NoUsarEqu")) Else NoUsarEqu = False
        If r.PmtDic.ContainsKey("Enc") Then Enc = Encoding_Obt(r.PmtDic("Enc")) Else Enc = Encoding_Obt("ISO-8859-1")

        If r.Ssn.ContainsKey(ID) Then
            Select Case Fmt.ToUpper()
                Case "XML"
                    RspStr = DMXML.XML_PrdsObt("")
                    ContentType = "text/xml; encoding=" & Enc
                Case "JSON"
                    RspStr = DMJSON.JSON_Prds_Obt()
                    ContentType = "application/json; charset=" & Enc
                Case Else

            End Select
        Else
            RspStr = DMXML.XML_Err("Sesión invalida.")
        End If

        ' As in the other product handlers, every branch, including the session error and an
        ' unknown format, is sent with status 200.
        GenHTML.RspHTTP_Escr2GZip(Ctx, RspStr, ContentType, Net.HttpStatusCode.OK, True)

    End Sub

End Class
