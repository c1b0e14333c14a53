' Sustituto de SQL Server: separación del texto T-SQL en símbolos y en sentencias.
Imports System.Text

Public Enum TipTok
    Pal     'palabra: identificador o palabra clave
    Idq     'identificador entre comillas dobles ([x] se pasa a "x")
    Cad     'cadena '...'
    Num
    Var     '@variable
    Op
End Enum

Public Class Tok
    Public Tip As TipTok
    Public Txt As String

    Public Sub New(Tip As TipTok, Txt As String)
        Me.Tip = Tip
        Me.Txt = Txt
    End Sub

    ''' <summary>True si es la palabra u operador indicado (sin distinguir mayúsculas)</summary>
    Public Function Es(P As String) As Boolean
        Return (Tip = TipTok.Pal OrElse Tip = TipTok.Op) AndAlso String.Equals(Txt, P, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Nombre sin comillas de un identificador</summary>
    Public ReadOnly Property Nom As String
        Get
            If Tip = TipTok.Idq Then Return Txt.Substring(1, Txt.Length - 2).Replace("""""", """")
            Return Txt
        End Get
    End Property

    Public Function EsIdn() As Boolean
        Return Tip = TipTok.Pal OrElse Tip = TipTok.Idq
    End Function

    Public Overrides Function ToString() As String
        Return Txt
    End Function
End Class

Public Module Tkn

    Private ReadOnly OpsDbl As String() = {"<=", ">=", "<>", "!=", "||", "!<", "!>"}

    Public Function Tokens(Sql As String) As List(Of Tok)
        Dim L As New List(Of Tok)
        Dim i = 0
        Dim n = Sql.Length
        While i < n
            Dim c = Sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso Sql(i + 1) = "-"c Then
                While i < n AndAlso Sql(i) <> vbLf
                    i += 1
                End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso Sql(i + 1) = "*"c Then
                Dim f = Sql.IndexOf("*/", i + 2)
                i = If(f < 0, n, f + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso Sql(i + 1) = "'"c) Then
                ' The N prefix is dropped, so the literal loses the nvarchar type SQL Server gives
                ' N'...'.
                If c <> "'"c Then i += 1
                Dim Txt = Entre(Sql, i, "'"c, "'"c)
                L.Add(New Tok(TipTok.Cad, "'" & Txt.Replace("'", "''") & "'"))
            ElseIf c = "["c OrElse c = """"c Then
                Dim Txt = Entre(Sql, i, c, If(c = "["c, "]"c, """"c))
                L.Add(New Tok(TipTok.Idq, """" & Txt.Replace("""", """""") & """"))
            ElseIf c = "@"c Then
                Dim Ini = i
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(Sql(i)) OrElse Sql(i) = "_"c OrElse Sql(i) = "@"c OrElse Sql(i) = "#"c OrElse Sql(i) = "$"c)
                    i += 1
                End While
                L.Add(New Tok(TipTok.Var, Sql.Substring(Ini, i - Ini)))
            ElseIf c = "0"c AndAlso i + 1 < n AndAlso (Sql(i + 1) = "x"c OrElse Sql(i + 1) = "X"c) Then
                Dim Ini = i + 2
                i = Ini
                While i < n AndAlso Uri.IsHexDigit(Sql(i))
                    i += 1
                End While
                L.Add(New Tok(TipTok.Num, $"X'{Sql.Substring(Ini, i - Ini)}'"))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(Sql(i + 1))) Then
                Dim Ini = i
                While i < n AndAlso (Char.IsDigit(Sql(i)) OrElse Sql(i) = "."c)
                    i += 1
                End While
                L.Add(New Tok(TipTok.Num, Sql.Substring(Ini, i - Ini)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c Then
                Dim Ini = i
                While i < n AndAlso (Char.IsLetterOrDigit(Sql(i)) OrElse Sql(i) = "_"c OrElse Sql(i) = "#"c OrElse Sql(i) = "$"c)
                    i += 1
                End While
                L.Add(New Tok(TipTok.Pal, Sql.Substring(Ini, i - Ini)))
            Else
                ' Compound operators such as += are missing, so they split into two one-character
                ' operators, unlike SQL Server.
                If i + 1 < n AndAlso OpsDbl.Contains(Sql.Substring(i, 2)) Then
                    L.Add(New Tok(TipTok.Op, Sql.Substring(i, 2)))
                    i += 2
                Else
                    L.Add(New Tok(TipTok.Op, c.ToString))
                    i += 1
                End If
            End If
        End While
        Return L
    End Function

    ''' <summary>Texto entre comillas (o corchetes) desde Ini; el cierre doble es literal. Deja i después del cierre</summary>
    Private Function Entre(Sql As String, ByRef i As Integer, Abr As Char, Cie As Char) As String
        Dim Sb As New StringBuilder
        i += 1
        Do
            If i >= Sql.Length Then Throw New Exception($"Unclosed {Abr} after the character string.")
            If Sql(i) = Cie Then
                If i + 1 < Sql.Length AndAlso Sql(i + 1) = Cie Then
                    Sb.Append(Cie) : i += 2
                Else
                    i += 1
                    Return Sb.ToString
                End If
            Else
                Sb.Append(Sql(i)) : i += 1
            End If
        Loop
    End Function

    ''' <summary>Arma el texto de una lista de símbolos</summary>
    Public Function Txt(L As IEnumerable(Of Tok)) As String
        Dim Sb As New StringBuilder
        Dim Ant As Tok = Nothing
        For Each T In L
            If Ant IsNot Nothing AndAlso Not Ant.Es(".") AndAlso Not T.Es(".") Then Sb.Append(" "c)
            Sb.Append(T.Txt)
            Ant = T
        Next
        Return Sb.ToString
    End Function

    ''' <summary>Índice del paréntesis que cierra al que abre en Ini</summary>
    Public Function Cierre(L As List(Of Tok), Ini As Integer) As Integer
        Dim Prf = 0
        For i = Ini To L.Count - 1
            If L(i).Es("(") Then Prf += 1
            If L(i).Es(")") Then
                Prf -= 1
                If Prf = 0 Then Return i
            End If
        Next
        Throw New Exception("Incorrect syntax: missing ')'.")
    End Function

    ''' <summary>Índice del paréntesis que abre al que cierra en Fin</summary>
    Public Function Apertura(L As List(Of Tok), Fin As Integer) As Integer
        Dim Prf = 0
        For i = Fin To 0 Step -1
            If L(i).Es(")") Then Prf += 1
            If L(i).Es("(") Then
                Prf -= 1
                If Prf = 0 Then Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>Separa en partes por las comas de nivel 0</summary>
    Public Function PorComas(L As List(Of Tok)) As List(Of List(Of Tok))
        Dim Prts As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim Prf = 0
        For Each T In L
            If T.Es("(") Then Prf += 1
            If T.Es(")") Then Prf -= 1
            If Prf = 0 AndAlso T.Es(",") Then
                Prts.Add(New List(Of Tok))
            Else
                Prts.Last.Add(T)
            End If
        Next
        Return Prts
    End Function

    ''' <summary>
    ''' A statement opening with a keyword not listed, such as ALTER, MERGE or TRUNCATE, is not
    ''' split off and, without a ';' before it, joins the previous statement, unlike SQL Server.
    ''' </summary>
    Private ReadOnly PalIni As String() = {"DECLARE", "SET", "INSERT", "UPDATE", "DELETE", "IF", "ELSE", "SELECT", "CREATE", "DROP", "BEGIN", "END", "USE", "WHILE", "PRINT", "EXEC", "EXECUTE"}

    ''' <summary>
    ''' Separa un lote en sentencias: por ';' o por la palabra que empieza una sentencia en el nivel 0
    ''' (un SELECT que sigue a INSERT INTO o a UNION sigue en la misma sentencia; ELSE y END de un CASE tampoco cortan).
    ''' </summary>
    Public Function Sentencias(L As List(Of Tok)) As List(Of List(Of Tok))
        Dim Ss As New List(Of List(Of Tok))
        Dim Act As List(Of Tok) = Nothing
        Dim Prf = 0, Cse = 0
        For i = 0 To L.Count - 1
            Dim T = L(i)
            If Prf = 0 AndAlso T.Es(";") Then
                Act = Nothing
                Continue For
            End If
            If Prf = 0 AndAlso T.Tip = TipTok.Pal AndAlso PalIni.Contains(T.Txt.ToUpperInvariant) AndAlso Not (Cse > 0 AndAlso (T.Es("ELSE") OrElse T.Es("END"))) Then
                Dim Nva = True
                If Act IsNot Nothing AndAlso Act.Count > 0 Then
                    Dim Ant = L(i - 1)
                    Dim Pri = Act(0)
                    If T.Es("SELECT") AndAlso (Ant.Es("UNION") OrElse Ant.Es("ALL") OrElse Ant.Es("EXCEPT") OrElse Ant.Es("INTERSECT")) Then Nva = False
                    If T.Es("SELECT") AndAlso Pri.Es("INSERT") AndAlso Not Act.Skip(1).Any(Function(x) x.Es("SELECT") OrElse x.Es("VALUES")) Then Nva = False
                    If T.Es("SET") AndAlso Pri.Es("UPDATE") AndAlso Not Act.Skip(1).Any(Function(x) x.Es("SET")) Then Nva = False
                    If T.Es("SELECT") AndAlso Pri.Es("CREATE") AndAlso Act.Any(Function(x) x.Es("VIEW")) AndAlso Not Act.Skip(1).Any(Function(x) x.Es("SELECT")) Then Nva = False
                    If (T.Es("DELETE") OrElse T.Es("UPDATE") OrElse T.Es("INSERT")) AndAlso Pri.Es("CREATE") AndAlso Act.Any(Function(x) x.Es("TRIGGER")) Then Nva = False
                End If
                If Nva Then
                    Act = New List(Of Tok)
                    Ss.Add(Act)
                End If
            End If
            If Act Is Nothing Then
                Act = New List(Of Tok)
                Ss.Add(Act)
            End If
            If T.Es("(") Then Prf += 1
            If T.Es(")") Then Prf -= 1
            If T.Es("CASE") Then Cse += 1
            If T.Es("END") AndAlso Cse > 0 Then Cse -= 1
            Act.Add(T)
        Next
        Return Ss.Where(Function(s) s.Count > 0).ToList
    End Function

End Module
