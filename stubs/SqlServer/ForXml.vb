' Sustituto de SQL Server: FOR XML RAW y FOR XML AUTO[, ELEMENTS] armados con las filas del SELECT.
' RAW: un <row> por fila con las columnas como atributos. AUTO: un elemento por alias de tabla, anidados en el
' orden en que las tablas aparecen en la lista del SELECT; con ELEMENTS cada columna es un elemento hijo.
' Los NULL se omiten.
Imports System.Text
Imports System.Xml

Public Module ForXml

    Public Const NomCol As String = "XML_F52E2B61-18A1-11d1-B105-00805F49916B"

    ''' <summary>El XML como lo envía SQL Server: una columna de texto en trozos</summary>
    Public Function Rsl_Obt(Xml As String) As Rsl
        Dim R As New Rsl With {.Cols = New List(Of ColRsl) From {New ColRsl With {.Nom = NomCol, .Tip = GetType(String), .EsMax = True}}}
        For i = 0 To Xml.Length - 1 Step 2033
            R.Fils.Add({Xml.Substring(i, Math.Min(2033, Xml.Length - i))})
        Next
        Return R
    End Function

    Public Function Gnr(Bd As BdSql, S As List(Of Tok), R As Rsl, Mdo As String) As String
        Dim Sb As New StringBuilder
        Dim Cfg As New XmlWriterSettings With {.ConformanceLevel = ConformanceLevel.Fragment, .OmitXmlDeclaration = True}
        Using W = XmlWriter.Create(Sb, Cfg)
            ' Only the RAW keyword is checked, so each row is a row element with its columns as
            ' attributes. A name given in RAW('...') changes nothing here, and neither does
            ' ELEMENTS; SQL Server uses the given name and, with ELEMENTS, writes each column as a
            ' subelement.
            If Mdo.StartsWith("RAW") Then
                For Each Fil In R.Fils
                    W.WriteStartElement("row")
                    For i = 0 To R.Cols.Count - 1
                        If Not IsDBNull(Fil(i)) Then W.WriteAttributeString(XmlConvert.EncodeLocalName(R.Cols(i).Nom), Vlr_Txt(Fil(i)))
                    Next
                    W.WriteEndElement()
                Next
            Else
                Auto_Escr(W, Bd, S, R, Mdo.Contains("ELEMENTS"))
            End If
        End Using
        Return Sb.ToString
    End Function

    Private Function Vlr_Txt(V As Object) As String
        Select Case True
            Case TypeOf V Is Date
                Dim F = CDate(V)
                Return F.ToString(If(F.Millisecond = 0, "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.fff"), BdSql.Inv)
            ' Decimals always get four places here, so 1.5 is written 1.5000. SQL Server writes a
            ' decimal with the scale of its column, giving 1.50 for decimal(10,2).
            Case TypeOf V Is Decimal : Return CDec(V).ToString("0.0000", BdSql.Inv)
            Case TypeOf V Is Boolean : Return If(CBool(V), "1", "0")
            ' Binary values are always written as base64 here. SQL Server does that only with the
            ' BINARY BASE64 option; without it, AUTO gives a URL reference and RAW raises an
            ' error.
            Case TypeOf V Is Byte() : Return Convert.ToBase64String(CType(V, Byte()))
            Case Else : Return Convert.ToString(V, BdSql.Inv)
        End Select
    End Function

    ''' <summary>Tablas del FROM: (nombre del elemento, tabla)</summary>
    Private Function Tbls_Obt(S As List(Of Tok), iFrom As Integer) As List(Of KeyValuePair(Of String, String))
        Dim Tbls As New List(Of KeyValuePair(Of String, String))
        Dim Prf = 0
        Dim i = iFrom
        While i < S.Count
            Dim T = S(i)
            If T.Es("(") Then Prf += 1
            If T.Es(")") Then Prf -= 1
            If Prf = 0 AndAlso (T.Es("FROM") OrElse T.Es("JOIN")) AndAlso i + 1 < S.Count AndAlso S(i + 1).EsIdn Then
                Dim Tbl = S(i + 1).Nom
                Dim j = i + 2
                If j < S.Count AndAlso S(j).Es("AS") Then j += 1
                Dim Als = Tbl
                If j < S.Count AndAlso S(j).EsIdn AndAlso Not {"ON", "WHERE", "LEFT", "RIGHT", "INNER", "JOIN", "GROUP", "ORDER", "CROSS", "FULL", "OUTER"}.Any(Function(p) S(j).Es(p)) Then Als = S(j).Nom
                Tbls.Add(New KeyValuePair(Of String, String)(Als, Tbl))
            End If
            i += 1
        End While
        Return Tbls
    End Function

    ''' <summary>FOR XML AUTO: elemento de cada columna según su tabla; las calculadas van al nivel abierto más profundo</summary>
    Private Sub Auto_Escr(W As XmlWriter, Bd As BdSql, S As List(Of Tok), R As Rsl, EsElm As Boolean)
        Dim Prf = 0, iFrom = S.Count
        For i = 1 To S.Count - 1
            If S(i).Es("(") Then Prf += 1
            If S(i).Es(")") Then Prf -= 1
            If Prf = 0 AndAlso S(i).Es("FROM") Then iFrom = i : Exit For
        Next
        Dim Tbls = Tbls_Obt(S, iFrom)

        'Elemento de cada columna del resultado
        Dim ElmCol As New List(Of String)
        For Each Itm In PorComas(S.GetRange(1, iFrom - 1))
            Dim Als As String = Nothing
            If Itm.Count = 1 AndAlso Itm(0).Es("*") Then
                For Each Tb In Tbls
                    ElmCol.AddRange(Bd.Cols_Obt(Tb.Value).Select(Function(c) Tb.Key))
                Next
                Continue For
            End If
            If Itm.Count = 3 AndAlso Itm(2).Es("*") Then
                Dim Q = Itm(0).Nom
                ElmCol.AddRange(Bd.Cols_Obt(Tbls.First(Function(t) t.Key.Equals(Q, StringComparison.OrdinalIgnoreCase)).Value).Select(Function(c) Q))
                Continue For
            End If
            If Itm.Count >= 3 AndAlso Itm(0).EsIdn AndAlso Itm(1).Es(".") AndAlso Itm(2).EsIdn AndAlso (Itm.Count = 3 OrElse Itm(3).EsIdn OrElse Itm(3).Es("AS")) Then
                Dim Q = Itm(0).Nom
                Als = Tbls.Where(Function(t) t.Key.Equals(Q, StringComparison.OrdinalIgnoreCase)).Select(Function(t) t.Key).FirstOrDefault
            ElseIf Itm(0).EsIdn AndAlso (Itm.Count = 1 OrElse Itm(1).EsIdn OrElse Itm(1).Es("AS")) Then
                Dim C = Itm(0).Nom
                Als = Tbls.Where(Function(t) Bd.Cols_Obt(t.Value).Contains(C, StringComparer.OrdinalIgnoreCase)).Select(Function(t) t.Key).FirstOrDefault
            End If
            ElmCol.Add(Als)
        Next

        'Niveles en el orden en que aparecen; las calculadas van al último nivel abierto
        Dim Nvls As New List(Of String)
        Dim NvlCol(R.Cols.Count - 1) As Integer
        For i = 0 To R.Cols.Count - 1
            Dim Als = If(i < ElmCol.Count, ElmCol(i), Nothing)
            If Als Is Nothing Then
                If Nvls.Count = 0 Then Nvls.Add(If(Tbls.Count > 0, Tbls(0).Key, "row"))
                NvlCol(i) = Nvls.Count - 1
            Else
                If Not Nvls.Contains(Als) Then Nvls.Add(Als)
                NvlCol(i) = Nvls.IndexOf(Als)
            End If
        Next

        Dim Ant As String() = Nothing
        Dim Abts = 0
        For Each Fil In R.Fils
            Dim Clvs(Nvls.Count - 1) As String
            For n = 0 To Nvls.Count - 1
                Dim Sb As New StringBuilder
                For i = 0 To R.Cols.Count - 1
                    If NvlCol(i) = n Then Sb.Append(Convert.ToString(Fil(i), BdSql.Inv)).Append(ChrW(1))
                Next
                Clvs(n) = Sb.ToString
            Next
            Dim Dsd = Nvls.Count - 1
            If Ant IsNot Nothing Then
                For n = 0 To Nvls.Count - 1
                    If Clvs(n) <> Ant(n) Then Dsd = n : Exit For
                Next
            Else
                Dsd = 0
            End If
            While Abts > Dsd
                W.WriteEndElement()
                Abts -= 1
            End While
            For n = Dsd To Nvls.Count - 1
                W.WriteStartElement(XmlConvert.EncodeLocalName(Nvls(n)))
                For i = 0 To R.Cols.Count - 1
                    If NvlCol(i) <> n OrElse IsDBNull(Fil(i)) Then Continue For
                    If EsElm Then
                        W.WriteElementString(XmlConvert.EncodeLocalName(R.Cols(i).Nom), Vlr_Txt(Fil(i)))
                    Else
                        W.WriteAttributeString(XmlConvert.EncodeLocalName(R.Cols(i).Nom), Vlr_Txt(Fil(i)))
                    End If
                Next
                Abts += 1
            Next
            Ant = Clvs
        Next
        While Abts > 0
            W.WriteEndElement()
            Abts -= 1
        End While
    End Sub

End Module
