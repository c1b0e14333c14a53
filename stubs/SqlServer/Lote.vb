' Sustituto de SQL Server: ejecución de un lote T-SQL (variables, variables tabla, IF/ELSE, SELECT @v = ...,
' FOR XML) y traducción de cada sentencia a SQLite.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class Lote

    Private Class Vrb
        Public Tip As String
        Public Vlr As Object = DBNull.Value
    End Class

    Private ReadOnly Bd As BdSql
    Private ReadOnly Pmts As Dictionary(Of String, Object)
    Private ReadOnly Vrbs As New Dictionary(Of String, Vrb)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Tmps As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Shared ReadOnly FnsTxt As String() = {"PAD", "LUMVTA_OBT", "LUMCMP_OBT", "UPPER", "LOWER", "LTRIM", "RTRIM", "TRIM", "SUBSTR", "REPLACE", "LEFT", "RIGHT", "CHAR", "CONCAT"}

    Public Sub New(Bd As BdSql, Pmts As Dictionary(Of String, Object))
        Me.Bd = Bd
        Me.Pmts = Pmts
    End Sub

    Public Sub Ejc(Ss As List(Of List(Of Tok)), Rsls As List(Of Rsl))
        Dim i = 0
        While i < Ss.Count
            i = Unidad_Ejc(Ss, i, Rsls, True)
        End While
    End Sub

    ''' <summary>Borra las tablas temporales de las variables tabla del lote</summary>
    Public Sub Tmps_Brr()
        For Each Tmp In Tmps.Values
            NoQry($"DROP TABLE IF EXISTS temp.""{Tmp}""")
        Next
    End Sub

    ''' <summary>Ejecuta una sentencia, un IF con sus ramas o un bloque BEGIN ... END; devuelve el índice siguiente</summary>
    Private Function Unidad_Ejc(Ss As List(Of List(Of Tok)), i As Integer, Rsls As List(Of Rsl), Ejecutar As Boolean) As Integer
        Dim S = Ss(i)
        If S(0).Es("IF") Then
            Dim Cnd = Ejecutar AndAlso Cnd_Evl(S.Skip(1).ToList)
            Dim j = Unidad_Ejc(Ss, i + 1, Rsls, Ejecutar AndAlso Cnd)
            If j < Ss.Count AndAlso Ss(j).Count = 1 AndAlso Ss(j)(0).Es("ELSE") Then
                j = Unidad_Ejc(Ss, j + 1, Rsls, Ejecutar AndAlso Not Cnd)
            End If
            Return j
        ElseIf S.Count = 1 AndAlso S(0).Es("BEGIN") Then
            Dim j = i + 1
            While j < Ss.Count AndAlso Not (Ss(j).Count = 1 AndAlso Ss(j)(0).Es("END"))
                j = Unidad_Ejc(Ss, j, Rsls, Ejecutar)
            End While
            Return j + 1
        End If
        If Ejecutar Then Sent_Ejc(S, Rsls)
        Return i + 1
    End Function

    Private Sub Sent_Ejc(S As List(Of Tok), Rsls As List(Of Rsl))
        Select Case S(0).Txt.ToUpperInvariant
            Case "DECLARE"
                Dcl_Ejc(S)
            Case "SET"
                If S.Count > 2 AndAlso S(1).Tip = TipTok.Var Then
                    Vrb_Obt(S(1).Txt).Vlr = Crc(Vrb_Obt(S(1).Txt).Tip, Exp_Evl(S.Skip(3).ToList))
                End If
            ' These statements are skipped. BEGIN TRAN, COMMIT and ROLLBACK open or close no
            ' transaction, so a ROLLBACK undoes nothing already run, and PRINT sends no message.
            ' SQL Server does all of these.
            Case "USE", "PRINT", "BEGIN", "COMMIT", "ROLLBACK", "ELSE", "END"
            Case "SELECT"
                If S.Count > 2 AndAlso S(1).Tip = TipTok.Var AndAlso S(2).Es("=") Then
                    SelVrb_Ejc(S)
                Else
                    Rsls.Add(Sel_Ejc(S))
                End If
            Case "INSERT", "UPDATE", "DELETE"
                Rsls.Add(New Rsl With {.NumFil = NoQry(S)})
            Case "CREATE"
                Create_Ejc(S)
            Case Else
                NoQry(S)
                If S(0).Es("DROP") AndAlso S.Count > 2 Then Bd.Esq_Act(S.Last.Nom)
        End Select
    End Sub

#Region "Variables"

    Private Function Vrb_Obt(Nom As String) As Vrb
        Dim V As Vrb = Nothing
        If Not Vrbs.TryGetValue(Nom, V) Then Throw New Exception($"Must declare the scalar variable ""{Nom}"".")
        Return V
    End Function

    Private Sub Dcl_Ejc(S As List(Of Tok))
        For Each P In PorComas(S.Skip(1).ToList)
            Dim Nom = P(0).Txt
            Dim k = If(P(1).Es("AS"), 2, 1)
            If P(k).Es("TABLE") Then
                Dim Tmp = Bd.Tmp_Nom(Nom)
                Dim Defs = P.GetRange(k + 2, Cierre(P, k + 1) - k - 2)
                NoQry($"CREATE TEMP TABLE ""{Tmp}"" ({ColDefs_Trd(Defs)})")
                Tmps(Nom) = Tmp
                Bd.Esq_Act(Tmp)
            Else
                Dim iIgl = P.FindIndex(Function(t) t.Es("="))
                Dim V As New Vrb With {.Tip = Txt(P.GetRange(k, If(iIgl < 0, P.Count, iIgl) - k))}
                If iIgl > 0 Then V.Vlr = Crc(V.Tip, Exp_Evl(P.Skip(iIgl + 1).ToList))
                Vrbs(Nom) = V
            End If
        Next
    End Sub

    ''' <summary>Conversión al asignar una variable, según su tipo T-SQL</summary>
    Private Shared Function Crc(Tip As String, V As Object) As Object
        If V Is Nothing OrElse IsDBNull(V) Then Return DBNull.Value
        Dim M = Regex.Match(Tip, "^\s*(\w+)\s*(\(\s*(\d+))?")
        Select Case M.Groups(1).Value.ToUpperInvariant
            Case "VARCHAR", "NVARCHAR", "CHAR", "NCHAR", "SYSNAME"
                Dim S = CStr(BdSql.Vlr_Cnv(V, GetType(String)))
                ' Text is cut only when the type has a numeric length, and it is never padded. SQL
                ' Server gives a varchar or char declared without a length a length of 1, and pads
                ' char(n) with spaces up to n.
                If M.Groups(3).Success AndAlso S.Length > CInt(M.Groups(3).Value) Then S = S.Substring(0, CInt(M.Groups(3).Value))
                Return S
            Case "INT", "BIGINT", "SMALLINT", "TINYINT"
                ' Convert.ToInt64 rounds a decimal to the nearest even integer, so 2.7 becomes 3
                ' and 2.5 becomes 2, and every integer type takes the 64-bit range. SQL Server
                ' truncates 2.7 to 2 and raises an overflow for values outside int, smallint or
                ' tinyint.
                Return Convert.ToInt64(BdSql.Vlr_Cnv(V, GetType(Decimal)))
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY", "FLOAT", "REAL"
                ' Decimal types become a Double with no rounding to the declared scale. So 1.239
                ' stays 1.239 in a decimal(10,2) variable, where SQL Server keeps 1.24.
                Return CDbl(BdSql.Vlr_Cnv(V, GetType(Decimal)))
            Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2"
                Return BdSql.FchTxt(BdSql.Fch_Obt(V).Value)
            Case "BIT"
                Return If(CBool(BdSql.Vlr_Cnv(V, GetType(Boolean))), 1L, 0L)
        End Select
        Return V
    End Function

    Private Function Exp_Evl(Exp As List(Of Tok)) As Object
        Using Cmd = Cmd_Obt(New List(Of Tok) From {New Tok(TipTok.Pal, "SELECT")}.Concat(Exp).ToList)
            Return Cmd.ExecuteScalar
        End Using
    End Function

    Private Function Cnd_Evl(Cnd As List(Of Tok)) As Boolean
        Dim L As New List(Of Tok) From {New Tok(TipTok.Pal, "CASE"), New Tok(TipTok.Pal, "WHEN")}
        L.AddRange(Cnd)
        L.AddRange(Tokens("THEN 1 ELSE 0 END"))
        Return CLng(Exp_Evl(L)) = 1
    End Function

    ''' <summary>SELECT @a = x, @b = y FROM ...: la última fila gana; sin filas quedan los valores anteriores</summary>
    Private Sub SelVrb_Ejc(S As List(Of Tok))
        Dim iFin = S.Count
        Dim Prf = 0
        For i = 1 To S.Count - 1
            If S(i).Es("(") Then Prf += 1
            If S(i).Es(")") Then Prf -= 1
            If Prf = 0 AndAlso (S(i).Es("FROM") OrElse S(i).Es("WHERE") OrElse S(i).Es("ORDER")) Then iFin = i : Exit For
        Next
        Dim Nvs As New List(Of String)
        Dim L As New List(Of Tok) From {S(0)}
        For Each P In PorComas(S.GetRange(1, iFin - 1))
            Nvs.Add(P(0).Txt)
            If L.Count > 1 Then L.Add(New Tok(TipTok.Op, ","))
            L.AddRange(P.Skip(2))
        Next
        L.AddRange(S.Skip(iFin))
        Using Cmd = Cmd_Obt(L)
            Using Rdr = Cmd.ExecuteReader
                While Rdr.Read
                    For i = 0 To Nvs.Count - 1
                        Vrb_Obt(Nvs(i)).Vlr = Crc(Vrb_Obt(Nvs(i)).Tip, Rdr.GetValue(i))
                    Next
                End While
            End Using
        End Using
    End Sub

#End Region

#Region "Ejecución"

    Private Function NoQry(S As List(Of Tok)) As Integer
        Using Cmd = Cmd_Obt(S)
            Return Cmd.ExecuteNonQuery
        End Using
    End Function

    Private Function NoQry(Sql As String) As Integer
        Using Cmd = Bd.Cnx.CreateCommand
            Cmd.CommandText = Sql
            Return Cmd.ExecuteNonQuery
        End Using
    End Function

    ''' <summary>CREATE TABLE con los tipos T-SQL traducidos y un disparador que normaliza las fechas; CREATE VIEW traducida</summary>
    Private Sub Create_Ejc(S As List(Of Tok))
        If S(1).Es("TABLE") Then
            Dim Nom = S(2).Nom
            Dim iPar = S.FindIndex(Function(t) t.Es("("))
            NoQry($"CREATE TABLE ""{Nom}"" ({ColDefs_Trd(S.GetRange(iPar + 1, Cierre(S, iPar) - iPar - 1))})")
            Dim ColsFch As New List(Of String)
            Using Cmd = Bd.Cnx.CreateCommand
                Cmd.CommandText = $"PRAGMA table_info(""{Nom}"")"
                Using Rdr = Cmd.ExecuteReader
                    While Rdr.Read
                        If BdSql.Tip_Dcl(Rdr.GetString(2)) Is GetType(Date) Then ColsFch.Add(Rdr.GetString(1))
                    End While
                End Using
            End Using
            If ColsFch.Count > 0 Then
                Dim Asg = String.Join(", ", ColsFch.Select(Function(c) $"""{c}"" = DTCANON(""{c}"")"))
                For Each Evt In {"INSERT", "UPDATE"}
                    NoQry($"CREATE TRIGGER ""tg{Evt}_{Nom}"" AFTER {Evt} ON ""{Nom}"" BEGIN UPDATE ""{Nom}"" SET {Asg} WHERE rowid = NEW.rowid; END")
                Next
            End If
            Bd.Esq_Act(Nom)
        Else
            NoQry(S)
            Dim iAs = S.FindIndex(Function(t) t.Es("AS"))
            If S(1).Es("VIEW") AndAlso iAs > 2 Then Bd.Esq_Act(S(iAs - 1).Nom)
        End If
    End Sub

    ''' <summary>Definiciones de columnas T-SQL en SQLite (tipos, intercalación, coma antes de PRIMARY KEY)</summary>
    Private Shared Function ColDefs_Trd(Defs As List(Of Tok)) As String
        Dim Prts As New List(Of List(Of Tok))
        For Each P In PorComas(Defs)
            Dim iPk = -1
            For i = 1 To P.Count - 3
                If P(i).Es("PRIMARY") AndAlso P(i + 1).Es("KEY") AndAlso P(i + 2).Es("(") Then iPk = i
            Next
            If iPk > 0 Then
                Prts.Add(P.GetRange(0, iPk))
                Prts.Add(P.Skip(iPk).ToList)
            Else
                Prts.Add(P)
            End If
        Next
        Dim Sal As New List(Of String)
        For Each P In Prts
            If P(0).Es("PRIMARY") OrElse P(0).Es("UNIQUE") OrElse P(0).Es("CONSTRAINT") OrElse P(0).Es("FOREIGN") OrElse P(0).Es("CHECK") Then
                Sal.Add(Txt(P))
                Continue For
            End If
            Dim k = 2
            If k < P.Count AndAlso P(k).Es("(") Then k = Cierre(P, k) + 1
            Dim Tip = Txt(P.GetRange(1, k - 1)).Replace(" ", "")
            Dim Rst = P.Skip(k).ToList
            If Rst.Any(Function(t) t.Es("COLLATE")) Then
                Sal.Add($"{P(0).Txt} {Tip} {Txt(Rst)}")
            Else
                Sal.Add($"{P(0).Txt} {BdSql.Tip_Trd(Tip)} {Txt(Rst)}")
            End If
        Next
        Return String.Join(", ", Sal)
    End Function

    Private Function Sel_Ejc(S As List(Of Tok)) As Rsl
        Dim ModXml As String = Nothing
        Dim Prf = 0
        For i = 0 To S.Count - 2
            If S(i).Es("(") Then Prf += 1
            If S(i).Es(")") Then Prf -= 1
            If Prf = 0 AndAlso S(i).Es("FOR") AndAlso S(i + 1).Es("XML") Then
                ModXml = Txt(S.Skip(i + 2)).ToUpperInvariant
                S = S.GetRange(0, i)
                Exit For
            End If
        Next

        Dim R As Rsl
        Using Cmd = Cmd_Obt(S)
            R = Qry_Lee(Cmd)
        End Using
        If ModXml Is Nothing Then Return R
        Return ForXml.Rsl_Obt(ForXml.Gnr(Bd, Tmps_Trd(S), R, ModXml))
    End Function

    ''' <summary>Lee las filas y da a cada columna el tipo declarado, o el de sus valores</summary>
    Private Shared Function Qry_Lee(Cmd As SqliteCommand) As Rsl
        Dim R As New Rsl With {.Cols = New List(Of ColRsl)}
        Using Rdr = Cmd.ExecuteReader
            Dim Dcls(Rdr.FieldCount - 1) As String
            For i = 0 To Rdr.FieldCount - 1
                Try
                    Dcls(i) = Rdr.GetDataTypeName(i)
                Catch ex As Exception
                End Try
            Next
            While Rdr.Read
                Dim Fil(Rdr.FieldCount - 1) As Object
                Rdr.GetValues(Fil)
                R.Fils.Add(Fil)
            End While
            For i = 0 To Rdr.FieldCount - 1
                Dim Col = i
                Dim Tip = If(BdSql.Tip_Dcl(Dcls(i)), BdSql.Tip_Inf(R.Fils.Select(Function(f) f(Col))))
                For Each Fil In R.Fils
                    Fil(i) = BdSql.Vlr_Cnv(Fil(i), Tip)
                Next
                R.Cols.Add(New ColRsl With {.Nom = Rdr.GetName(i), .Tip = Tip,
                    .EsMax = Tip Is GetType(String) AndAlso R.Fils.Any(Function(f) TypeOf f(Col) Is String AndAlso CStr(f(Col)).Length > 4000)})
            Next
        End Using
        Return R
    End Function

    ''' <summary>Comando SQLite de una sentencia traducida, con sus parámetros y variables enlazados</summary>
    Private Function Cmd_Obt(S As List(Of Tok)) As SqliteCommand
        Dim L = Trd(S)
        Dim Cmd = Bd.Cnx.CreateCommand
        Cmd.CommandText = Txt(L)
        For Each Nom In L.Where(Function(t) t.Tip = TipTok.Var).Select(Function(t) t.Txt).Distinct
            Dim V As Object = Nothing
            Dim Vr As Vrb = Nothing
            If Vrbs.TryGetValue(Nom, Vr) Then
                V = Vr.Vlr
            ElseIf Not Pmts.TryGetValue(Nom, V) Then
                Cmd.Dispose()
                Throw New Exception($"Must declare the scalar variable ""{Nom}"".")
            End If
            Cmd.Parameters.AddWithValue(Nom, BdSql.Vlr_Sqlite(V))
        Next
        Return Cmd
    End Function

#End Region

#Region "Traducción"

    Private Function Tmps_Trd(S As List(Of Tok)) As List(Of Tok)
        Return S.Select(Function(t) If(t.Tip = TipTok.Var AndAlso Tmps.ContainsKey(t.Txt), New Tok(TipTok.Idq, $"""{Tmps(t.Txt)}"""), t)).ToList
    End Function

    ''' <summary>Traduce una sentencia T-SQL a SQLite</summary>
    Private Function Trd(S As List(Of Tok)) As List(Of Tok)
        Dim L = Tmps_Trd(S)

        'dbo.
        For i = L.Count - 2 To 0 Step -1
            If L(i).Es("dbo") AndAlso L(i + 1).Es(".") Then L.RemoveRange(i, 2)
        Next

        For i = 0 To L.Count - 1
            If L(i).Tip = TipTok.Var Then L(i) = New Tok(TipTok.Var, L(i).Txt.ToLowerInvariant)
            If L(i).Tip <> TipTok.Pal OrElse i + 1 >= L.Count OrElse Not L(i + 1).Es("(") Then Continue For
            Select Case L(i).Txt.ToUpperInvariant
                ' IFNULL returns the replacement as it is. SQL Server's ISNULL converts it to the
                ' type of the first argument, so a null varchar(2) with 'abcd' gives 'ab' there
                ' and 'abcd' here.
                Case "ISNULL" : L(i) = New Tok(TipTok.Pal, "IFNULL")
                ' SQLite's LENGTH counts trailing spaces, which SQL Server's LEN leaves out: 'ab
                ' ' gives 4 here and 2 there.
                Case "LEN" : L(i) = New Tok(TipTok.Pal, "LENGTH")
                ' SQLite's SUBSTR counts a negative start from the end of the text. So
                ' SUBSTRING('abc', -1, 3) gives 'c' here and 'a' in SQL Server.
                Case "SUBSTRING" : L(i) = New Tok(TipTok.Pal, "SUBSTR")
            End Select
        Next

        'CONVERT(tipo, exp) y CAST(exp AS tipo)
        For i = L.Count - 1 To 0 Step -1
            If i + 1 < L.Count AndAlso L(i + 1).Es("(") AndAlso (L(i).Es("CONVERT") OrElse L(i).Es("CAST")) Then
                Dim iFin = Cierre(L, i + 1)
                Dim Args = PorComas(L.GetRange(i + 2, iFin - i - 2))
                Dim Exp As List(Of Tok), Tip As String
                If L(i).Es("CONVERT") Then
                    ' Only the type and the expression of CONVERT are used, so a third style
                    ' argument such as 112 for dates is dropped and the value keeps its own
                    ' format. SQL Server formats the value by that style.
                    Tip = Txt(Args(0))
                    Exp = Args(1)
                Else
                    Dim iAs = Args(0).FindLastIndex(Function(t) t.Es("AS"))
                    Tip = Txt(Args(0).Skip(iAs + 1))
                    Exp = Args(0).GetRange(0, iAs)
                End If
                Dim Nvo As New List(Of Tok)
                Dim TipTrd = BdSql.Tip_Dcl(Tip)
                If TipTrd Is GetType(Date) Then
                    Nvo.Add(New Tok(TipTok.Pal, "DTCANON")) : Nvo.Add(New Tok(TipTok.Op, "("))
                    Nvo.AddRange(Exp)
                    Nvo.Add(New Tok(TipTok.Op, ")"))
                Else
                    Nvo.Add(New Tok(TipTok.Pal, "CAST")) : Nvo.Add(New Tok(TipTok.Op, "("))
                    Nvo.AddRange(Exp)
                    Nvo.Add(New Tok(TipTok.Pal, "AS"))
                    ' The cast names only TEXT, REAL, BLOB or INTEGER, so the length or scale of
                    ' the target type is lost. CAST('abcd' AS varchar(2)) stays 'abcd' and
                    ' CAST(1.239 AS decimal(10,2)) stays 1.239, where SQL Server gives 'ab' and
                    ' 1.24.
                    Nvo.Add(New Tok(TipTok.Pal, If(TipTrd Is GetType(String), "TEXT", If(TipTrd Is GetType(Decimal), "REAL", If(TipTrd Is GetType(Byte()), "BLOB", "INTEGER")))))
                    Nvo.Add(New Tok(TipTok.Op, ")"))
                End If
                L.RemoveRange(i, iFin - i + 1)
                L.InsertRange(i, Nvo)
            End If
        Next

        'Cad_Tbl(x): tabla con la columna ID
        For i = L.Count - 2 To 0 Step -1
            If L(i).Es("Cad_Tbl") AndAlso L(i + 1).Es("(") Then
                Dim iFin = Cierre(L, i + 1)
                Dim Nvo = Tokens("( SELECT TRIM(value) AS ID FROM json_each(CAD_JSON(")
                Nvo.AddRange(L.GetRange(i + 2, iFin - i - 2))
                Nvo.AddRange(Tokens(")))"))
                L.RemoveRange(i, iFin - i + 1)
                L.InsertRange(i, Nvo)
            End If
        Next

        'TOP n: LIMIT n al final de ese SELECT
        For i = L.Count - 2 To 1 Step -1
            If L(i).Es("TOP") AndAlso (L(i - 1).Es("SELECT") OrElse L(i - 1).Es("DISTINCT")) Then
                Dim LngTop = If(L(i + 1).Es("("), 3, 1)
                Dim Num = L(i + If(LngTop = 3, 2, 1))
                L.RemoveRange(i, LngTop + 1)
                Dim Prf = 0, iFin = L.Count
                For j = i To L.Count - 1
                    If L(j).Es("(") Then Prf += 1
                    If L(j).Es(")") Then Prf -= 1
                    If Prf < 0 Then iFin = j : Exit For
                Next
                L.InsertRange(iFin, {New Tok(TipTok.Pal, "LIMIT"), Num})
            End If
        Next

        '+ entre cadenas
        For i = 1 To L.Count - 2
            ' A + with a text operand on either side always becomes ||, so '1' + 1 gives '11'
            ' here. SQL Server converts the text to int and gives 2.
            If L(i).Es("+") AndAlso (EsTxtIzq(L, i - 1) OrElse EsTxtDer(L, i + 1)) Then L(i) = New Tok(TipTok.Op, "||")
        Next

        Return L
    End Function

    ''' <summary>True si el operando que termina en Fin es una cadena</summary>
    Private Function EsTxtIzq(L As List(Of Tok), Fin As Integer) As Boolean
        Dim T = L(Fin)
        If T.Es(")") Then
            Dim Ini = Apertura(L, Fin)
            If Ini < 0 Then Return False
            Return EsTxtPar(L, Ini, Fin)
        End If
        If T.Es("END") Then
            Dim Prf = 0
            For j = Fin To 0 Step -1
                If L(j).Es("END") Then Prf += 1
                If L(j).Es("CASE") Then
                    Prf -= 1
                    If Prf = 0 Then Return EsTxtCase(L, j, Fin)
                End If
            Next
            Return False
        End If
        Return EsTxtSmp(L, Fin)
    End Function

    ''' <summary>True si el operando que empieza en Ini es una cadena</summary>
    Private Function EsTxtDer(L As List(Of Tok), Ini As Integer) As Boolean
        Dim T = L(Ini)
        If T.Es("(") Then Return EsTxtPar(L, Ini, Cierre(L, Ini))
        If T.Tip = TipTok.Pal AndAlso Ini + 1 < L.Count AndAlso L(Ini + 1).Es("(") Then Return EsTxtPar(L, Ini + 1, Cierre(L, Ini + 1))
        If T.Es("CASE") Then
            Dim Prf = 0
            For j = Ini To L.Count - 1
                If L(j).Es("CASE") Then Prf += 1
                If L(j).Es("END") Then
                    Prf -= 1
                    If Prf = 0 Then Return EsTxtCase(L, Ini, j)
                End If
            Next
            Return False
        End If
        Dim Fin = Ini
        While Fin + 2 < L.Count AndAlso L(Fin + 1).Es(".") AndAlso L(Fin + 2).EsIdn
            Fin += 2
        End While
        Return EsTxtSmp(L, Fin)
    End Function

    ''' <summary>Literal, variable o columna</summary>
    Private Function EsTxtSmp(L As List(Of Tok), i As Integer) As Boolean
        Dim T = L(i)
        Select Case T.Tip
            Case TipTok.Cad : Return True
            Case TipTok.Var
                Dim Vr As Vrb = Nothing
                If Vrbs.TryGetValue(T.Txt, Vr) Then Return Regex.IsMatch(Vr.Tip, "CHAR|TEXT|SYSNAME", RegexOptions.IgnoreCase)
                Dim V As Object = Nothing
                Return Pmts.TryGetValue(T.Txt, V) AndAlso TypeOf V Is String
            Case TipTok.Pal, TipTok.Idq
                Return Bd.EsColTxt(T.Nom)
        End Select
        Return False
    End Function

    ''' <summary>Paréntesis (Ini, Fin): función de cadena, CAST(... AS TEXT), IFNULL/COALESCE de cadenas o expresión de cadena</summary>
    Private Function EsTxtPar(L As List(Of Tok), Ini As Integer, Fin As Integer) As Boolean
        If Ini > 0 AndAlso L(Ini - 1).Tip = TipTok.Pal Then
            Dim Fn = L(Ini - 1).Txt.ToUpperInvariant
            If FnsTxt.Contains(Fn) Then Return True
            If Fn = "CAST" Then Return L(Fin - 1).Es("TEXT")
            If Fn <> "IFNULL" AndAlso Fn <> "COALESCE" Then Return False
        End If
        For Each P In PorComas(L.GetRange(Ini + 1, Fin - Ini - 1))
            If P.Count = 0 Then Continue For
            Dim Sub_ = P
            If EsTxtDer(Sub_, 0) OrElse EsTxtIzq(Sub_, Sub_.Count - 1) Then Return True
            For j = 1 To Sub_.Count - 2
                If Sub_(j).Es("||") Then Return True
            Next
        Next
        Return False
    End Function

    Private Function EsTxtCase(L As List(Of Tok), Ini As Integer, Fin As Integer) As Boolean
        Dim Prf = 0
        For j = Ini + 1 To Fin - 1
            If L(j).Es("(") OrElse L(j).Es("CASE") Then Prf += 1
            If L(j).Es(")") OrElse L(j).Es("END") Then Prf -= 1
            If Prf = 0 AndAlso (L(j).Es("THEN") OrElse L(j).Es("ELSE")) AndAlso EsTxtDer(L, j + 1) Then Return True
        Next
        Return False
    End Function

#End Region

End Class
