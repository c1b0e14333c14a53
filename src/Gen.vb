''' <summary>
''' Shared helper routines for a web application built on HttpListener. They split raw URLs into a
''' path and a query string, turn query strings into dictionaries, read and write cookies, and
''' format numbers, dates, months and file sizes for HTML output. Other routines convert images and
''' QR codes to Base64, convert colors, list local network data, send a multipart POST, and add or
''' remove a netsh firewall rule. State is shared only through the Port constant used by both
''' firewall subs and the Static Random in HTML_RGBRdm_Obt. DicPmt_Obt relies on IzqDe and DerDe,
''' and ArchImgTOBase64String relies on DerDe.
''' </summary>
Module Gen

    ''' <summary>
    ''' TCP port number that AddException and DeleteException put into the netsh rule, so adding and
    ''' deleting always target the same rule.
    ''' </summary>
    Private Const Port = 55748

    ''' <summary>
    ''' Expects the year in the first four characters and the month number in the rest. For example,
    ''' a month part of "03" gives "Mar" followed by Sep and the year. A string shorter than four
    ''' characters, or a month that is not numeric, throws and returns "Invalido &lt;input&gt;".
    ''' Month 13 gives "Invalido &lt;year&gt;" through NomMes_Obt.
    ''' </summary>
    Public Function AnoMes_Edt(ByVal AnoMes As String, Optional Sep As String = " ") As String
        Dim Ano As String, vNomMes As String
        Try
            Ano = AnoMes.Substring(0, 4)
            vNomMes = NomMes_Obt(CInt(AnoMes.Substring(4)), True)
            Return $"{vNomMes}{Sep}{Ano}"
        Catch ex As Exception
            Return $"Invalido {AnoMes}"
        End Try
    End Function

    ''' <summary>
    ''' The file is decoded by GDI+ and re-encoded, so the Base64 holds re-saved bytes rather than
    ''' the original file bytes.
    ''' </summary>
    Public Function ArchImgTOBase64String(ByVal Arch As String) As String

        Using bmp As New Bitmap(Arch)
            Using m As New IO.MemoryStream()
                ' The text after the last dot, lowercased, picks the encoder. A missing or unknown
                ' extension, where DerDe returns "", falls to PNG.
                Select Case DerDe(Arch, "."c).ToLower()
                    Case "bmp"
                        bmp.Save(m, System.Drawing.Imaging.ImageFormat.Bmp)
                    Case "gif"
                        bmp.Save(m, System.Drawing.Imaging.ImageFormat.Gif)
                    Case "jpeg", "jpg", "jpe"
                        bmp.Save(m, System.Drawing.Imaging.ImageFormat.Jpeg)
                    Case "tiff", "tif"
                        bmp.Save(m, System.Drawing.Imaging.ImageFormat.Tiff)
                    Case Else
                        bmp.Save(m, System.Drawing.Imaging.ImageFormat.Png)
                End Select
                Return Convert.ToBase64String(m.ToArray())
            End Using
        End Using

    End Function

    ''' <summary>
    ''' The file name is resolved against the executable's folder, not the working directory. If
    ''' NomArch is already rooted, Path.Combine returns it unchanged.
    ''' </summary>
    Public Function Arch_Impt(NomArch As String) As String

        Dim Prg = My.Application.Info.DirectoryPath
        Using sr As New IO.StreamReader(IO.Path.Combine(Prg, NomArch))

            Return sr.ReadToEnd()

        End Using

    End Function

    ''' <summary>
    ''' Wraps each element in Cmll and joins with Sep. For example, {"a","b"} gives "'a', 'b'", and
    ''' an empty array gives "".
    ''' </summary>
    Public Function ArrayTOLstStr(arr As String(), Optional ByVal Sep As String = ", ", Optional Cmll As String = "'") As String
        If (arr Is Nothing) Then
            Throw New ArgumentNullException("arr")
        End If

        Dim LstStr As String = ""
        Dim IncSep As String = ""
        For Each value As String In arr
            LstStr += $"{IncSep}{Cmll}{value}{Cmll}"
            IncSep = Sep
        Next

        Return LstStr

    End Function

    ''' <summary>
    ''' When Fmt is given, each element is formatted with the invariant culture, so Fmt "0.00" turns
    ''' 1.5 into '1.50' whatever the machine's culture. Without Fmt, the element is converted to
    ''' String implicitly.
    ''' </summary>
    Public Function ArrayTOLstStr(arr As ArrayList, Optional ByVal Sep As String = ", ", Optional Cmll As String = "'", Optional Fmt As String = "") As String

        If (arr Is Nothing) Then
            Throw New ArgumentNullException("arr")
        End If

        Dim Ctr = System.Globalization.CultureInfo.InvariantCulture
        Dim LstStr As String = ""
        Dim IncSep As String = ""
        For Each elto As Object In arr

            Dim Vlr As String = ""
            If Not String.IsNullOrEmpty(Fmt) = True Then
                Vlr = String.Format(Ctr, "{0:" & Fmt & "}", elto)
            Else
                Vlr = elto
            End If
            LstStr += $"{IncSep}{Cmll}{Vlr}{Cmll}"
            IncSep = Sep

        Next

        Return LstStr

    End Function


    ''' <summary>
    ''' Decimal values are written with the current culture's ToString, and Cmll defaults to "", so
    ''' {1.5D, 2D} gives "1.5, 2" on an invariant-style culture.
    ''' </summary>
    Public Function ArrayTOLstStr(arr As Decimal(), Optional ByVal Sep As String = ", ", Optional Cmll As String = "") As String
        If (arr Is Nothing) Then
            Throw New ArgumentNullException("arr")
        End If

        Dim LstStr As String = ""
        Dim IncSep As String = ""
        For Each valor As Decimal In arr
            LstStr += $"{IncSep}{Cmll}{valor}{Cmll}"
            IncSep = Sep
        Next

        Return LstStr

    End Function


    ''' <summary>
    ''' The Using disposes the Bitmap passed in, so the caller must not use it after this call.
    ''' Output is always PNG.
    ''' </summary>
    Public Function BmpTOBase64Str(Bmp As Drawing.Bitmap)
        Using b = Bmp
            Using m As New IO.MemoryStream()
                b.Save(m, Drawing.Imaging.ImageFormat.Png)
                Return Convert.ToBase64String(m.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' ASCII decoding turns every byte above 127 into '?'.
    ''' </summary>
    Public Function ByteArrayTOString(ByVal BytArr() As Byte) As String
        Return Text.Encoding.ASCII.GetString(BytArr)
    End Function


    Public Function ByteArrayPbTOString(ByVal ByteArr() As Byte) As String

        ' Decodes with the system default code page, then strips NUL and tab characters. It maps
        ' character 29 to "=" and the pair character 8 followed by character 7 to ";".
        Return Text.Encoding.[Default].GetString(ByteArr).Replace(vbNullChar, "").Replace(Chr(29), "=").Replace(Chr(9), "").Replace(Chr(8) & Chr(7), ";")

    End Function

    ''' <summary>
    ''' Splits a packed integer with blue in the high part, green in the middle and red in the low
    ''' byte. For example, 197121 = 3*65536 + 2*256 + 1 gives R=1, G=2, B=3, fully opaque.
    ''' </summary>
    Public Function Color_Long2RGB(ByVal Lng As Integer) As Color
        Dim B As Integer = Lng \ 65536
        Dim G As Integer = (Lng - (B * 65536)) \ 256
        Dim R As Integer = Lng - (B * 65536) - (G * 256)
        Return Color.FromArgb(255, R, G, B)
    End Function

    ''' <summary>
    ''' Inverse of Color_Long2RGB: R=1, G=2, B=3 packs to 3*65536 + 2*256 + 1 = 197121.
    ''' </summary>
    Public Function Color_RGB2Long(ByVal R As Integer, G As Integer, B As Integer) As Integer
        Return B * 65536 + G * 256 + R
    End Function

    Public Function ContentType_Obt(ByVal TxtContentType As String) As String
        If IsNothing(TxtContentType) Then
            Return ""
        End If

        ' The match is case-insensitive and by substring, so "Text/XML; charset=utf-8" returns
        ' "text/xml". XML is tested before multipart, and anything else returns "".
        If TxtContentType.ToLower().Contains("text/xml") Then
            Return "text/xml"
        ElseIf TxtContentType.ToLower().Contains("multipart/form-data") Then
            Return "multipart/form-data"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Returns "" when the request has no cookie with that name, so callers cannot tell a missing
    ''' cookie from an empty one.
    ''' </summary>
    Public Function Cookie_Obt(ByVal Ctx As Net.HttpListenerContext, ByVal NomCookie As String) As String
        Dim VlrCookie As Net.Cookie = Ctx.Request.Cookies(NomCookie)
        If VlrCookie IsNot Nothing Then
            Return VlrCookie.Value
        End If

        Return ""
    End Function

    Public Sub Cookie_Set(ByVal Ctx As Net.HttpListenerContext, ByVal NomCookie As String, ByVal VlrCookie As String)
        Dim Cok As New Net.Cookie(NomCookie, VlrCookie)
        ' Encabezado propio: con SetCookie, Mono solo envía la última cookie de la respuesta.
        Ctx.Response.AppendHeader("Set-Cookie", Cok.ToString)
    End Sub

    ''' <summary>
    ''' True when the path Pth, once '..' and '\' are resolved, is the folder Dir or lies inside it.
    ''' </summary>
    Public Function PthEnDir(ByVal Dir As String, ByVal Pth As String) As Boolean
        Try
            ' Both paths have backslashes turned into "/" and are made absolute. A trailing
            ' separator is forced onto the base, so a sibling such as "/srv/webx" does not match
            ' the folder "/srv/web".
            Dim Bas As String = IO.Path.GetFullPath(Dir.Replace("\"c, "/"c)).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            ' Pth also gets a separator appended, so Pth equal to Dir yields True. "/srv/web/../x"
            ' resolves to "/srv/x/" and yields False. The comparison ignores case.
            Return (IO.Path.GetFullPath(Pth.Replace("\"c, "/"c)) & IO.Path.DirectorySeparatorChar).StartsWith(Bas, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Any path that GetFullPath rejects counts as outside the folder.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Text after the last occurrence of c. Returns "" when c is absent, and also when c is the
    ''' final character.
    ''' </summary>
    Public Function DerDe(ByVal Str As String, ByVal c As Char) As String
        Dim Idx As Integer = Str.LastIndexOf(c)
        If Idx <> -1 Then
            Return Str.Substring(Idx + 1)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Splits on "&amp;". The key is the text before the first "=", and the value is the
    ''' URL-decoded text after the last "=". For example, "a=1&amp;a=2&amp;b=x%20y" gives a="1,2"
    ''' and b="x y". A part with no "=" gets key "" and value "".
    ''' </summary>
    Public Function DicPmt_Obt(ByVal QryStr As String) As Dictionary(Of String, String)
        Dim Lst As Array = QryStr.Split("&"c)
        Dim DicParm As New Dictionary(Of String, String)
        Try
            For Each Parm In Lst
                Dim Clv As String = IzqDe(CStr(Parm), "="c)
                Dim Vlr As String = System.Web.HttpUtility.UrlDecode(DerDe(CStr(Parm), "="c))
                If Not DicParm.ContainsKey(Clv) Then
                    DicParm.Add(Clv, Vlr)

                Else
                    ' A repeated key keeps every value, joined with commas in arrival order.
                    Dim VlrDic = DicParm.Item(Clv)
                    DicParm.Item(Clv) = VlrDic & "," & Vlr
                End If

            Next
        Catch ex As Exception
        End Try

        ' The Catch above is empty, so an exception part-way through still returns the pairs
        ' gathered so far.
        Return DicParm

    End Function

    ''' <summary>
    ''' Maps the shorthands "8" and "16" to UTF-8 and UTF-16. Any other text, including the
    ''' ISO-8859-1 default, is returned unchanged.
    ''' </summary>
    Public Function Encoding_Obt(Optional enc As String = "ISO-8859-1") As String
        Select Case enc
            Case "8"
                Return "UTF-8"
            Case "16"
                Return "UTF-16"
            Case Else
                Return enc
        End Select
    End Function

    Public Function EsSop_GZip(ByVal Ctx As Net.HttpListenerContext) As Boolean
        Dim Encoding As String = Ctx.Request.Headers("Accept-Encoding")

        ' The substring test is case-sensitive and accepts either gzip or deflate. A missing
        ' header returns False.
        If Not String.IsNullOrEmpty(Encoding) AndAlso (Encoding.Contains("gzip") Or Encoding.Contains("deflate")) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' With Etd "A" and NomEtd "Open", the suffix form gives "Open (A)" and the prefix form gives
    ''' "A - Open".
    ''' </summary>
    Public Function Etd_Edt(ByVal Etd As String, ByVal NomEtd As String, Optional ByVal EsSfj As Boolean = True) As String
        If EsSfj Then
            Return NomEtd & " (" & Etd & ")"
        Else
            Return Etd & " - " & NomEtd
        End If
    End Function

    ''' <summary>
    ''' Moves back Day-1 days, so the time of day in Fch is kept. A date already on day 1 is
    ''' returned as is.
    ''' </summary>
    Public Function FchPrmDiaMes_Obt(ByVal Fch As Date) As Date
        Dim FchPrmDiaMes = Fch
        Dim Dia = FchPrmDiaMes.Day
        If (Dia > 1) Then
            FchPrmDiaMes = FchPrmDiaMes.AddDays(-1 * (Dia - 1))
        End If
        Return FchPrmDiaMes
    End Function

    ''' <summary>
    ''' Goes to day 1, adds one month and steps back one day. A day-15 date in a 30-day month
    ''' becomes day 1, then day 1 of the next month, then day 30.
    ''' </summary>
    Public Function FchUltDiaMes_Obt(ByVal Fch As Date) As Date
        Dim PrmDiaMes = Fch.AddDays(-(Fch.Day - 1))
        PrmDiaMes = PrmDiaMes.AddMonths(1)
        Return (PrmDiaMes.AddDays(-1))
    End Function

    Public Function FmtMnt_Obt(ByVal CntDec As Integer, Optional ByVal UsaCmaMil As Boolean = True) As String
        Dim FmtObj As String

        ' Counts 0 to 4 give that many decimals. Any other count, including negatives, falls back
        ' to two decimals.
        Select Case CntDec
            Case 0
                FmtObj = IIf(UsaCmaMil, "#,##0", "###0")
            Case 1
                FmtObj = IIf(UsaCmaMil, "#,##0.0", "###0.0")
            Case 2
                FmtObj = IIf(UsaCmaMil, "#,##0.00", "###0.00")
            Case 3
                FmtObj = IIf(UsaCmaMil, "#,##0.000", "###0.000")
            Case 4
                FmtObj = IIf(UsaCmaMil, "#,##0.0000", "###0.0000")
            Case Else
                FmtObj = IIf(UsaCmaMil, "#,##0.00", "###0.00")
        End Select

        Return FmtObj
    End Function

    Public Function HTML_ALnk(ByVal href As String, ByVal txt As String, ByVal PmtUsrLog As String) As String
        ' PmtUsrLog is appended straight after href with no separator, so the caller must supply
        ' the leading "?" or "&".
        Return String.Format("<a href='{0}{1}'>{2}</a>", href, PmtUsrLog, txt)
    End Function

    Public Function HTML_LINav(ByVal IdxActive As GenHTML.MnuID, ByVal Idx As GenHTML.MnuID, ByVal Cont As String) As String
        ' Only the item whose Idx equals IdxActive gets the active class.
        Dim EstLI As String = IIf(IdxActive = Idx, " class='active'", "")
        Return String.Format("<li{0}>{1}</li>", EstLI, Cont)
    End Function

    Public Function HTML_RGBRdm_Obt(Optional ByVal Alpha As String = "1") As String
        ' Static keeps a single Random for all calls, so quick successive calls do not reuse the
        ' same seed. Next(0, 255) excludes 255, so each channel is 0 to 254.
        Static rnd As New Random
        Dim R As Integer = rnd.Next(0, 255)
        Dim G As Integer = rnd.Next(0, 255)
        Dim B As Integer = rnd.Next(0, 255)
        Return String.Format("rgba({0}, {1}, {2}, {3})", R, G, B, Alpha)
    End Function

    Public Function HTMLBool2Bool(ByVal Vlr As String) As Boolean

        ' Matching is exact and case-sensitive. Any other value, including Nothing or "true",
        ' gives False.
        Select Case Vlr
            Case "checked", "on", "yes"
                Return True
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Same lookup as Cookie_Obt with the cookie name fixed to "IDSsn".
    ''' </summary>
    Public Function IDSsn_Cookie_Obt(ByVal Ctx As Net.HttpListenerContext) As String
        Dim VlrCookie As Net.Cookie = Ctx.Request.Cookies("IDSsn")
        If VlrCookie IsNot Nothing Then
            Return VlrCookie.Value
        End If
        Return ""
    End Function

    Public Function IDSsn_Obt(ByVal Context As System.Net.HttpListenerContext) As String
        ' Ignores the context and returns a new random GUID string on every call.
        Return System.Guid.NewGuid.ToString()
    End Function

    Public Function IsDBNullEx(ByVal Val As Object, ByVal Oms As Object) As Object
        ' Only DBNull is replaced. Nothing passes through unchanged.
        If IsDBNull(Val) Then Return Oms
        Return Val
    End Function

    ''' <summary>
    ''' For DBNull input, returns ObjRtn converted to its own runtime type when that type is Byte,
    ''' SByte, Int32, Int64, Double or String. Any other type, such as Decimal or Boolean, yields
    ''' Nothing. ObjRtn must not be Nothing, because GetType is called on it first.
    ''' </summary>
    Public Function IsNull(Obj As Object, ObjRtn As Object) As Object
        Dim tipoOR As Type
        tipoOR = ObjRtn.GetType
        If IsDBNull(Obj) Then
            If tipoOR.Equals(GetType(Byte)) Then
                Return CByte(ObjRtn)
            ElseIf tipoOR.Equals(GetType(SByte)) Then
                Return CSByte(ObjRtn)
            ElseIf tipoOR.Equals(GetType(Int32)) Then
                Return CInt(ObjRtn)
            ElseIf tipoOR.Equals(GetType(Int64)) Then
                Return CLng(ObjRtn)
            ElseIf tipoOR.Equals(GetType(Double)) Then
                Return CDbl(ObjRtn)
            ElseIf tipoOR.Equals(GetType(String)) Then
                Return CStr(ObjRtn)
            End If
            Return Nothing
        Else
            Return Obj
        End If
    End Function

    ''' <summary>
    ''' Text before the first occurrence of c. Returns "" when c is absent, the same as when c is
    ''' the first character.
    ''' </summary>
    Public Function IzqDe(ByVal Str As String, ByVal c As Char) As String
        Dim Idx = Str.IndexOf(c)
        If Idx <> -1 Then
            Return Str.Substring(0, Idx)
        End If
        Return ""
    End Function

    Public Function LocalHostIPs_Obt() As List(Of Net.IPAddress)
        ' Keeps only IPv4 addresses of the host-name lookup.
        Return Net.Dns.GetHostEntry(Net.Dns.GetHostName) _
                      .AddressList _
                      .Where(Function(ip) ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork) _
                      .ToList()
    End Function

    Public Function LstIP_Arm(ByVal LstIPs As List(Of Net.IPAddress), Optional Sep As String = ", ") As String
        Dim LstIPStr As String = ""
        Dim IncSep As String = ""
        ' A Nothing list gives "". Otherwise the addresses are joined with Sep.
        If IsNothing(LstIPs) Then
            Return ""
        End If
        For Each ip In LstIPs
            LstIPStr &= IncSep & ip.ToString()
            IncSep = Sep
        Next

        Return LstIPStr

    End Function

    Public Function MacAddress_Obt() As String

        Dim nics = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
        Dim pos = 0
        ' Returns the address of the first interface whose description has none of the three
        ' substrings. pos follows the loop so nics(pos) is that same interface.
        For Each nic In nics
            If Not (nic.Description.Contains("LogMeIn") Or
                    nic.Description.Contains("Virtual") Or
                    nic.Description.Contains("TAP-Windows")) Then
                Return nics(pos).GetPhysicalAddress.ToString
            End If
            pos += 1
        Next

        ' When every interface is excluded, the first interface's address is used.
        Return nics(0).GetPhysicalAddress.ToString

    End Function

    ''' <summary>
    ''' Spanish month names, abbreviated when EsAbr is True. Values outside 1 to 12 return
    ''' "Invalido".
    ''' </summary>
    Public Function NomMes_Obt(ByVal Mes As Integer, ByVal EsAbr As Boolean) As String

        Select Case Mes
            Case 1
                Return IIf(EsAbr, "Ene", "Enero")
            Case 2
                Return IIf(EsAbr, "Feb", "Febrero")
            Case 3
                Return IIf(EsAbr, "Mar", "Marzo")
            Case 4
                Return IIf(EsAbr, "Abr", "Abril")
            Case 5
                Return IIf(EsAbr, "May", "Mayo")
            Case 6
                Return IIf(EsAbr, "Jun", "Junio")
            Case 7
                Return IIf(EsAbr, "Jul", "Julio")
            Case 8
                Return IIf(EsAbr, "Ago", "Agosto")
            Case 9
                Return IIf(EsAbr, "Sep", "Septiembre")
            Case 10
                Return IIf(EsAbr, "Oct", "Octubre")
            Case 11
                Return IIf(EsAbr, "Nov", "Noviembre")
            Case 12
                Return IIf(EsAbr, "Dic", "Diciembre")
            Case Else
                Return "Invalido"
        End Select

    End Function

    ''' <summary>
    ''' Everything before the first "?", or the whole URL when there is no query.
    ''' </summary>
    Public Function Pth_Obt(ByVal RawURL As String) As String
        Dim Idx = RawURL.IndexOf("?")
        If (Idx <> -1) Then
            Return RawURL.Substring(0, Idx)
        End If

        Return RawURL
    End Function

    Public Function QRCode_Gnr(URL As String, DarkColor As Drawing.Color, LightColor As Drawing.Color) As Drawing.Bitmap

        ' Error-correction level L. The bitmap gets one pixel per module and no quiet zone, and
        ' the caller owns and must dispose it.
        Dim ResQR As Gma.QrCodeNet.Encoding.QrCode = New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.L).Encode(URL)
        Dim ImgQR As New Bitmap(ResQR.Matrix.Width, ResQR.Matrix.Height)
        For xw = 0 To (ResQR.Matrix.Width - 1)
            For yw = 0 To (ResQR.Matrix.Height - 1)
                ' A set module is painted DarkColor and an unset one LightColor, so every pixel is
                ' written.
                If (ResQR.Matrix.InternalArray(xw, yw)) Then
                    ImgQR.SetPixel(xw, yw, DarkColor)
                Else
                    ImgQR.SetPixel(xw, yw, LightColor)
                End If

            Next
        Next
        Return ImgQR

    End Function

    Public Function QRCode_Stream_Gnr(URL As String, Optional ByVal Wdt As Integer = 200, Optional ByVal Hgt As Integer = 200) As IO.Stream

        Dim qrEncoder = New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.M)
        Dim qrRes As Gma.QrCodeNet.Encoding.QrCode = Nothing
        ' If TryEncode fails, qrRes stays Nothing and reading qrRes.Matrix below throws.
        qrEncoder.TryEncode(URL, qrRes)
        Dim rndQR As New Gma.QrCodeNet.Encoding.Windows.Render.WriteableBitmapRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(2, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two), System.Windows.Media.Color.FromRgb(0, 0, 0), System.Windows.Media.Color.FromRgb(255, 255, 255))
        Dim bmp = New System.Windows.Media.Imaging.WriteableBitmap(Wdt, Hgt, 96, 96, System.Windows.Media.PixelFormats.Gray8, Nothing)
        rndQR.Draw(bmp, qrRes.Matrix)
        Dim ms As New IO.MemoryStream
        ' The JPEG is produced from the matrix with 2-pixel modules and a two-module quiet zone.
        ' The stream is returned with its position at the end, so the caller must rewind before
        ' reading.
        rndQR.WriteToStream(qrRes.Matrix, Gma.QrCodeNet.Encoding.Windows.Render.ImageFormatEnum.JPEG, ms)
        Return ms
    End Function

    Public Function QRCode_Base64Str_Gnr(URL As String, Optional ByVal Wdt As Integer = 200, Optional ByVal Hgt As Integer = 200) As String

        ' Same encoding and rendering as QRCode_Stream_Gnr, but the JPEG is re-encoded as PNG and
        ' returned as Base64.
        Dim qrEncoder = New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.M)
        Dim qrRes As Gma.QrCodeNet.Encoding.QrCode = Nothing
        qrEncoder.TryEncode(URL, qrRes)
        Dim rndQR As New Gma.QrCodeNet.Encoding.Windows.Render.WriteableBitmapRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(2, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two), System.Windows.Media.Color.FromRgb(0, 0, 0), System.Windows.Media.Color.FromRgb(255, 255, 255))
        Dim bmp = New System.Windows.Media.Imaging.WriteableBitmap(Wdt, Hgt, 96, 96, System.Windows.Media.PixelFormats.Gray8, Nothing)
        rndQR.Draw(bmp, qrRes.Matrix)
        Using m As New IO.MemoryStream()
            rndQR.WriteToStream(qrRes.Matrix, Gma.QrCodeNet.Encoding.Windows.Render.ImageFormatEnum.JPEG, m)
            ' Rewinding is required because WriteToStream leaves the position at the end, and
            ' Bitmap would then read nothing.
            m.Position = 0
            Using b As New Bitmap(m), p As New IO.MemoryStream()
                b.Save(p, System.Drawing.Imaging.ImageFormat.Png)
                Return Convert.ToBase64String(p.ToArray())
            End Using
        End Using

    End Function

    ''' <summary>
    ''' RawURL has no declared type and is late-bound. The result is everything after the first "?",
    ''' or "" when there is none.
    ''' </summary>
    Public Function QryStr_Obt(ByVal RawURL) As String

        Dim Idx As Integer = RawURL.IndexOf("?")
        If (Idx <> -1) Then
            Return RawURL.Substring(Idx + 1)
        End If

        Return ""

    End Function

    Public Function Slud() As String
        ' Hour 0 fails the first test, so midnight to 00:59 falls to "Buenas noches", as does
        ' 19:00 onwards.
        If (Now.Hour > 0 And Now.Hour < 12) Then
            Return "Buenos días"
        ElseIf (Now.Hour >= 12 And Now.Hour < 19) Then
            Return "Buenas tardes"
        Else
            Return "Buenas noches"
        End If
    End Function

    ''' <summary>
    ''' Quotes each item and doubles embedded apostrophes for SQL literals. For example, "a,b'c"
    ''' gives "'a','b''c'". Items are rejoined with the same Sep, and an empty string gives "''".
    ''' </summary>
    Public Function Str2LstSQL(ByVal Str As String, Optional ByVal Sep As String = ",") As String

        Dim Lst() As String = Str.Split(Sep)
        Dim LstSQL As String = ""
        Dim IncSep As String = ""
        For i = 0 To Lst.Count - 1
            LstSQL = LstSQL & IncSep & String.Format("'{0}'", Lst(i).Replace("'", "''"))
            IncSep = Sep
        Next

        Return LstSQL

    End Function

    Public Function FmtCnt(ByVal Vlr As Object) As String

        ' "#,###" shows no digit for zero, so 0 and Nothing both become "&nbsp;" instead of "0".
        Dim VlrFmt = String.Format("{0:#,###}", Vlr)
        If (String.IsNullOrEmpty(VlrFmt)) Then
            Return "&nbsp;"
        End If

        Return VlrFmt

    End Function

    ''' <summary>
    ''' 30/12/1899 is the OLE Automation zero date, which stands for an empty date, so it is shown
    ''' as a blank cell like DBNull.
    ''' </summary>
    Public Function FmtFch(ByVal Vlr As Object) As String
        If (IsDBNull(Vlr)) Then
            Return "&nbsp;"
        End If

        Dim VlrFmt = String.Format("{0:dd/MM/yyyy}", Vlr)
        If (VlrFmt = "30/12/1899") Then
            Return "&nbsp;"
        End If

        Return VlrFmt
    End Function

    Public Function FmtPrc(ByVal Vlr As Object) As String
        ' Invariant culture with up to two decimals, so 1234.5 gives "1,234.5" and 0 gives "".
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:#,###.##}", Vlr)
    End Function

    ''' <summary>
    ''' Div 0 means no scaling. Cfd is the number of fixed decimals. For example, Vlr 1234567 with
    ''' Div 1000 and Cfd 1 gives format "#,##0.0" and output "1,234.6". Cfd 0 gives "#,##0", and a
    ''' negative Cfd makes the String constructor throw.
    ''' </summary>
    Public Function FmtMntMil(ByVal Vlr As Object, ByVal Div As Integer, ByVal Cfd As Integer) As String
        Dim Ctr = Globalization.CultureInfo.InvariantCulture
        Dim VlrDec = CDec(Vlr)
        Dim VlrAju As Decimal
        If Div = 0 Then
            VlrAju = VlrDec
        Else
            VlrAju = VlrDec / Div
        End If
        Dim StrCfd As New String("0"c, Cfd)
        Dim Fmt As String = "#,##0" & IIf(StrCfd.Length > 0, ".", "") & StrCfd
        Return String.Format(Ctr, "{0:" & Fmt & "}", VlrAju)
    End Function

    Public Function TamArch_Edt(ByVal TamBytes As Long) As String
        ' Select Case takes the first match, so boundaries that appear in two ranges go to the
        ' smaller unit: 1024 gives "1,024 Bytes" and 1536 gives "1.5 Kb". Zero prints no digits
        ' because of "#,###". Sizes above 1024^4 fall to Case Else in plain bytes.
        Select Case TamBytes
            Case Is <= 1024
                Return $"{TamBytes:#,###} Bytes"
            Case 1024 To 1048576
                Return $"{TamBytes / 1024:#,###.0} Kb"
            Case 1048576 To 1073741824
                Return $"{TamBytes / 1048576:#,###.0} Mb"
            Case 1073741824 To 1099511627776
                Return $"{TamBytes / 1073741824:#,###.0} Gb"
            Case Else
                Return String.Format("{0:#,###} Bytes", TamBytes)
        End Select
    End Function

    Private Sub AddException()
        ' The rule with the same name and port is deleted before adding, so repeated calls do not
        ' pile up duplicate rules. Neither process is awaited.
        DeleteException()
        Dim pro As New Process
        Dim Arg = "advfirewall firewall add rule name=""MyApp"" dir=in action=allow protocol=TCP localport=" & Port.ToString()
        pro.StartInfo.FileName = "netsh"
        pro.StartInfo.Arguments = Arg
        pro.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        pro.Start()
    End Sub

    Private Sub DeleteException()
        Dim pro As New Process
        Dim Arg = "advfirewall firewall delete rule name=""MyApp"" dir=in protocol=TCP localport=" & Port.ToString()
        pro.StartInfo.FileName = "netsh"
        pro.StartInfo.Arguments = Arg
        pro.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        pro.Start()
    End Sub

    Public Function Sml_Obt() As String
        Dim Str As String = ""
        For i = 1 To 20
            ' Each character's code is the base letter's code plus 2*i - 1, so codes rise by two
            ' per step. Twenty steps stay within the Byte range.
            Dim b As Byte = (Asc("a") + (i - 1)) + i
            Str &= Chr(b)
        Next
        Return Str
    End Function

    Public Function SmlPub_Obt() As String
        Dim Str As String = ""
        For i = 1 To 20
            ' Same sequence as Sml_Obt, starting from the next letter.
            Dim b As Byte = (Asc("b") + (i - 1)) + i
            Str &= Chr(b)
        Next
        Return Str
    End Function

    Public Function UploadFiles(ByVal address As String,
                                    ByVal files As IEnumerable(Of UploadArch),
                                    ByVal values As Specialized.NameValueCollection) As Byte()

        Dim request = Net.WebRequest.Create(address)
        request.Method = "POST"
        ' The boundary is derived from the current tick count in hex. The header carries it bare,
        ' while the body lines use it with a "--" prefix, as multipart/form-data requires.
        Dim boundary As String = "---------------------------" & DateTime.Now.Ticks.ToString("x", Globalization.NumberFormatInfo.InvariantInfo)
        request.ContentType = "multipart/form-data; boundary=" & boundary
        boundary = "--" & boundary

        Using requestStream = request.GetRequestStream()
            ' Write the values 
            For Each name As String In values.Keys
                Dim buffer As Byte() = Text.Encoding.ASCII.GetBytes(boundary & Environment.NewLine)
                requestStream.Write(buffer, 0, buffer.Length)
                buffer = Text.Encoding.ASCII.GetBytes(String.Format("Content-Disposition: form-data; name=""{0}""{1}{1}", name, Environment.NewLine))
                requestStream.Write(buffer, 0, buffer.Length)
                buffer = Text.Encoding.UTF8.GetBytes(values(name) + Environment.NewLine)
                requestStream.Write(buffer, 0, buffer.Length)
            Next

            ' Write the files 
            For Each Uplo In files

                Dim buffer As Byte() = Text.Encoding.ASCII.GetBytes(boundary & Environment.NewLine)
                requestStream.Write(buffer, 0, buffer.Length)
                buffer = Text.Encoding.UTF8.GetBytes(String.Format("Content-Disposition: form-data; name=""{0}""; filename=""{1}""{2}", Uplo.Name, Uplo.Filename, Environment.NewLine))
                requestStream.Write(buffer, 0, buffer.Length)
                buffer = Text.Encoding.ASCII.GetBytes(String.Format("Content-Type: {0}{1}{1}", Uplo.ContentType, Environment.NewLine))
                requestStream.Write(buffer, 0, buffer.Length)
                ' Each file stream is copied from its current position, so a stream already read
                ' to the end contributes an empty body.
                Uplo.Stream.CopyTo(requestStream)
                buffer = Text.Encoding.ASCII.GetBytes(Environment.NewLine)
                requestStream.Write(buffer, 0, buffer.Length)

            Next

            ' The closing delimiter is the boundary followed by "--". It must come after the last
            ' part, or the server cannot find the end of the body.
            Dim boundaryBytes As Byte() = Text.Encoding.ASCII.GetBytes(boundary & "--")
            requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)

        End Using

        ' The response is requested only after the request stream is closed. The whole body is
        ' buffered into memory and returned as bytes.
        Using response = request.GetResponse()
            Using responseStream = response.GetResponseStream()
                Using stream2 As New IO.MemoryStream()
                    responseStream.CopyTo(stream2)
                    Return stream2.ToArray()
                End Using
            End Using
        End Using

    End Function

End Module
