' Sustituto de SQL Server: ejecuta lotes T-SQL sobre SQLite en memoria. Traduce lo que el programa envía
' (TOP, + de cadenas, ISNULL, CONVERT/CAST, [nombres], dbo., variables, variables tabla, IF/ELSE, FOR XML)
' y devuelve columnas con los tipos que enviaría SQL Server.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class ColRsl
    Public Nom As String
    Public Tip As Type
    Public EsMax As Boolean
End Class

''' <summary>Un conjunto de resultados, o solo una cuenta de filas cuando Cols es Nothing</summary>
Public Class Rsl
    Public Cols As List(Of ColRsl)
    Public Fils As New List(Of Object())
    Public NumFil As Integer
End Class

Public Class BdSql

    Public Const Clc As String = "SQL_Latin1_General_CP1_CI_AS"
    Public Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly RgxFch As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}(\.\d{1,3})?$")

    Public ReadOnly Cnx As SqliteConnection
    Private ReadOnly Blq As New Object
    Private ReadOnly ColsTxt As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly ColsTbl As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private NumTmp As Integer

    Public Sub New()
        Cnx = New SqliteConnection("Data Source=:memory:")
        Cnx.Open()
        Fns.Reg(Me)
    End Sub

    Public Sub Arch_Ejc(Arch As String)
        Lote_Ejc(File.ReadAllText(Arch), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), New List(Of Rsl))
    End Sub

    Public Sub Lote_Ejc(Sql As String, Pmts As Dictionary(Of String, Object), Rsls As List(Of Rsl))
        SyncLock Blq
            Dim Lt As New Lote(Me, Pmts)
            Try
                Lt.Ejc(Sentencias(Tokens(Sql)), Rsls)
            Finally
                Lt.Tmps_Brr()
            End Try
        End SyncLock
    End Sub

#Region "Esquema"

    Public Function EsColTxt(Nom As String) As Boolean
        Return ColsTxt.Contains(Nom)
    End Function

    ''' <summary>Columnas de una tabla o vista (o tabla temporal), en orden</summary>
    Public Function Cols_Obt(Tbl As String) As List(Of String)
        Dim Cols As List(Of String) = Nothing
        If ColsTbl.TryGetValue(Tbl, Cols) Then Return Cols
        Cols = New List(Of String)
        Using Cmd = Cnx.CreateCommand
            Cmd.CommandText = $"PRAGMA table_info(""{Tbl.Replace("""", """""")}"")"
            Using Rdr = Cmd.ExecuteReader
                While Rdr.Read
                    Cols.Add(Rdr.GetString(1))
                    If Not Rdr.IsDBNull(2) AndAlso Tip_Dcl(Rdr.GetString(2)) Is GetType(String) Then ColsTxt.Add(Rdr.GetString(1))
                End While
            End Using
        End Using
        If Cols.Count > 0 Then ColsTbl(Tbl) = Cols
        Return Cols
    End Function

    Public Sub Esq_Act(Tbl As String)
        ColsTbl.Remove(Tbl)
        Cols_Obt(Tbl)
    End Sub

    Public Function Tmp_Nom(Nom As String) As String
        NumTmp += 1
        Return $"tv{NumTmp}_{Nom.TrimStart("@"c)}"
    End Function

    ''' <summary>Tipo .NET del tipo declarado de una columna; Nothing si no hay tipo declarado</summary>
    Public Shared Function Tip_Dcl(Dcl As String) As Type
        If String.IsNullOrEmpty(Dcl) Then Return Nothing
        Dim D = Dcl.ToUpperInvariant
        If D = "INTEGER" OrElse D = "REAL" OrElse D = "TEXT" OrElse D = "BLOB" Then Return Nothing
        If D.Contains("DATE") Then Return GetType(Date)
        If D.Contains("CHAR") OrElse D.Contains("TEXT") OrElse D.Contains("SYSNAME") Then Return GetType(String)
        If D.Contains("BIGINT") Then Return GetType(Long)
        If D.Contains("INT") Then Return GetType(Integer)
        If D.StartsWith("BIT") Then Return GetType(Boolean)
        If D.Contains("DEC") OrElse D.Contains("NUMERIC") OrElse D.Contains("MONEY") OrElse D.Contains("REAL") OrElse D.Contains("FLOAT") Then Return GetType(Decimal)
        If D.Contains("DATE") OrElse D.Contains("TIME") Then Return GetType(Date)
        If D.Contains("IMAGE") OrElse D.Contains("BINARY") Then Return GetType(Byte())
        Return GetType(String)
    End Function

    ''' <summary>Tipo SQLite de una columna declarada con un tipo T-SQL; las cadenas usan la intercalación sin mayúsculas</summary>
    Public Shared Function Tip_Trd(TipTs As String) As String
        Dim Bas = Regex.Match(TipTs, "^\w+").Value.ToUpperInvariant
        Select Case Bas
            Case "VARCHAR", "NVARCHAR", "CHAR", "NCHAR", "TEXT", "NTEXT", "SYSNAME"
                Return TipTs & " COLLATE " & Clc
            Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY", "FLOAT", "REAL"
                Return Bas.ToLowerInvariant & " REAL" & TipTs.Substring(Bas.Length)
            Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2"
                Return "datetime TEXT"
            Case Else
                Return TipTs
        End Select
    End Function

#End Region

#Region "Valores"

    Public Shared Function FchTxt(F As Date) As String
        ' Dates keep whole milliseconds here, whereas a SQL Server datetime rounds fractions to
        ' .000, .003 or .007 seconds.
        Return F.ToString(If(F.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), Inv)
    End Function

    Private Shared ReadOnly FmtFch As String() = {"yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF",
        "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm", "yyyyMM"}

    ''' <summary>Fecha de un texto como la convierte SQL Server (us_english: mdy); '' es 1900-01-01</summary>
    Public Shared Function Fch_Obt(V As Object) As Date?
        If V Is Nothing OrElse IsDBNull(V) Then Return Nothing
        If TypeOf V Is Date Then Return CDate(V)
        If TypeOf V Is Long OrElse TypeOf V Is Double Then Return New Date(1900, 1, 1).AddDays(CDbl(V))
        Dim S = CStr(V).Trim
        If S = "" Then Return New Date(1900, 1, 1)
        Dim F As Date
        If Date.TryParseExact(S, FmtFch, Inv, DateTimeStyles.None, F) Then Return F
        If Date.TryParse(S, Inv, DateTimeStyles.None, F) Then Return F
        Throw New Exception("Conversion failed when converting date and/or time from character string.")
    End Function

    ''' <summary>Valor .NET para enlazar en SQLite</summary>
    Public Shared Function Vlr_Sqlite(V As Object) As Object
        If V Is Nothing OrElse IsDBNull(V) Then Return DBNull.Value
        Select Case True
            Case TypeOf V Is Date : Return FchTxt(CDate(V))
            ' Decimals are bound as doubles, and Tip_Trd declares decimal columns REAL, so stored
            ' values keep only double precision, unlike the exact decimal of SQL Server.
            Case TypeOf V Is Decimal : Return CDbl(V)
            Case TypeOf V Is Boolean : Return If(CBool(V), 1L, 0L)
            Case Else : Return V
        End Select
    End Function

    ''' <summary>Valor de una celda SQLite en el tipo de la columna</summary>
    Public Shared Function Vlr_Cnv(V As Object, Tip As Type) As Object
        If V Is Nothing OrElse IsDBNull(V) Then Return DBNull.Value
        Select Case Tip
            Case GetType(String)
                If TypeOf V Is Double Then Return CDbl(V).ToString(Inv)
                If TypeOf V Is Byte() Then Return Text.Encoding.UTF8.GetString(CType(V, Byte()))
                Return Convert.ToString(V, Inv)
            ' A string such as '1.5' becomes 2 here, because Num_Obt parses a double and
            ' Convert.ToInt32 rounds it, whereas SQL Server fails the conversion to int.
            Case GetType(Integer) : Return Convert.ToInt32(Num_Obt(V))
            Case GetType(Long) : Return Convert.ToInt64(Num_Obt(V))
            Case GetType(Decimal) : Return Convert.ToDecimal(Num_Obt(V))
            ' The strings 'TRUE' and 'FALSE' throw here because Num_Obt parses them as numbers,
            ' while SQL Server converts them to bit 1 and 0.
            Case GetType(Boolean) : Return Convert.ToDouble(Num_Obt(V)) <> 0
            Case GetType(Date) : Return Fch_Obt(V).Value
            Case Else : Return V
        End Select
    End Function

    Private Shared Function Num_Obt(V As Object) As Object
        If TypeOf V Is String Then
            Dim D As Double
            If Double.TryParse(CStr(V), NumberStyles.Float, Inv, D) Then Return D
            Throw New Exception($"Conversion failed when converting the varchar value '{V}' to a numeric data type.")
        End If
        Return V
    End Function

    ''' <summary>Tipo de una columna sin tipo declarado, según sus valores</summary>
    Public Shared Function Tip_Inf(Vlrs As IEnumerable(Of Object)) As Type
        Dim NoNul = Vlrs.Where(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v)).ToList
        If NoNul.Count = 0 Then Return GetType(String)
        If NoNul.All(Function(v) TypeOf v Is Long) Then
            Return If(NoNul.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), GetType(Integer), GetType(Long))
        End If
        If NoNul.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then Return GetType(Decimal)
        If NoNul.All(Function(v) TypeOf v Is Byte()) Then Return GetType(Byte())
        If NoNul.All(Function(v) TypeOf v Is String AndAlso RgxFch.IsMatch(CStr(v))) Then Return GetType(Date)
        Return GetType(String)
    End Function

#End Region

End Class
