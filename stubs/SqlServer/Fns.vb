' Sustituto de SQL Server: funciones del sistema y de la base del ERP (dbo.Pad, Prc_Obt, Cstu_Obt, Mnt_Cnv,
' Disg_Obt, CntExs_Obt, LUmVta_Obt, LUmCmp_Obt, Cur_Rdn, Cad_Tbl) calculadas con las tablas del sustituto,
' y la intercalación SQL_Latin1_General_CP1_CI_AS.
Imports System.Globalization
Imports Microsoft.Data.Sqlite

Public Module Fns

    Private Bd As BdSql

    Public Sub Reg(BdSql As BdSql)
        Bd = BdSql
        Dim C = Bd.Cnx
        C.CreateCollation(BdSql.Clc, Function(a, b) String.Compare(a.TrimEnd, b.TrimEnd, CultureInfo.InvariantCulture, CompareOptions.IgnoreCase))

        C.CreateFunction("GETDATE", Function() BdSql.FchTxt(Now), False)
        C.CreateFunction("DTCANON", Function(v As Object) FchSql(v), True)
        C.CreateFunction("YEAR", Function(v As Object) As Object
                                     Return If(FchNul(v), DBNull.Value, CObj(Fch(v).Year))
                                 End Function, True)
        C.CreateFunction("MONTH", Function(v As Object) As Object
                                     Return If(FchNul(v), DBNull.Value, CObj(Fch(v).Month))
                                 End Function, True)
        C.CreateFunction("DAY", Function(v As Object) As Object
                                     Return If(FchNul(v), DBNull.Value, CObj(Fch(v).Day))
                                 End Function, True)
        C.CreateFunction("CAD_JSON", Function(s As Object) If(IsDBNull(s), "[]", Json_Lst(CStr(s))), True)

        C.CreateFunction("PAD", Function(v As Object, ch As Object, n As Object) Pad(v, ch, n), True)
        C.CreateFunction("CUR_RDN", Function(v As Object, u As Object) Cur_Rdn(v, u), True)
        C.CreateFunction("PRC_OBT", Function(Prd As Object, Um As Object, F As Object, Lprc As Object, Suc As Object) Prc_Obt(Prd, Um, F, Lprc, Suc), False)
        C.CreateFunction("MNT_CNV", Function(Mnt As Object, MonOri As Object, MonDst As Object, TipTsa As Object, F As Object, Mdl As Object) Mnt_Cnv(Mnt, MonOri, MonDst, TipTsa, F), False)
        C.CreateFunction("CSTU_OBT", Function(Prd As Object, Um As Object, Mon As Object, F As Object, Suc As Object, Cia As Object, TipCcmp As Object, TipTsa As Object, Mdl As Object) Cstu_Obt(Prd, Mon, F, Suc, Cia, TipCcmp, TipTsa), False)
        C.CreateFunction("DISG_OBT", Function(Suc As Object, Prd As Object, Um As Object, Alm As Object) Esc("SELECT SUM(CntExs - IFNULL(CntAsg, 0) - IFNULL(CntRsvg, 0)) FROM GE_IvnAlm WHERE Suc = $1 AND Prd = $2 AND UmPsn = $3 AND ($4 = '' OR Alm = $4)", Suc, Prd, Um, If(IsDBNull(Alm), "", Alm)), False)
        C.CreateFunction("CNTEXS_OBT", Function(Suc As Object, Prd As Object, Um As Object) Esc("SELECT SUM(CntExs) FROM GE_VwIvnAlm WHERE Suc = $1 AND Prd = $2 AND UmPsn = $3", Suc, Prd, Um), False)
        C.CreateFunction("LUMVTA_OBT", Function(Prd As Object, Sep As Object) Esc("SELECT GROUP_CONCAT(Um, $2) FROM (SELECT Um FROM GE_PrdxUm WHERE Prd = $1 AND EsVta = 1 ORDER BY Um)", Prd, Sep), False)
        C.CreateFunction("LUMCMP_OBT", Function(Prd As Object, Sep As Object) Esc("SELECT GROUP_CONCAT(Um, $2) FROM (SELECT Um FROM GE_PrdxUm WHERE Prd = $1 AND EsCmp = 1 ORDER BY Um)", Prd, Sep), False)
    End Sub

    ''' <summary>Consulta escalar sobre la misma base; los argumentos son $1, $2, ...</summary>
    Private Function Esc(Sql As String, ParamArray Args() As Object) As Object
        Using Cmd = Bd.Cnx.CreateCommand
            Cmd.CommandText = Sql
            For i = 0 To Args.Length - 1
                Cmd.Parameters.AddWithValue("$" & (i + 1), If(Args(i), DBNull.Value))
            Next
            Dim V = Cmd.ExecuteScalar
            Return If(V, DBNull.Value)
        End Using
    End Function

    Private Function FchNul(V As Object) As Boolean
        Return V Is Nothing OrElse IsDBNull(V)
    End Function

    Private Function Fch(V As Object) As Date
        Return BdSql.Fch_Obt(V).Value
    End Function

    Private Function FchSql(V As Object) As Object
        If FchNul(V) Then Return DBNull.Value
        Return BdSql.FchTxt(Fch(V))
    End Function

    Private Function Json_Lst(S As String) As String
        Return "[" & String.Join(",", S.Split(","c).Select(Function(x) """" & x.Trim.Replace("\", "\\").Replace("""", "\""") & """")) & "]"
    End Function

    ''' <summary>Pad(v, c, n): el texto de v rellenado a la izquierda con c hasta n caracteres</summary>
    Private Function Pad(V As Object, Ch As Object, N As Object) As Object
        If FchNul(V) Then Return DBNull.Value
        Dim S = Convert.ToString(V, CultureInfo.InvariantCulture)
        Dim C = If(FchNul(Ch) OrElse CStr(Ch) = "", " "c, CStr(Ch)(0))
        Return S.PadLeft(CInt(N), C)
    End Function

    ''' <summary>Cur_Rdn(v, u): v redondeado a la unidad de redondeo u de la moneda</summary>
    Private Function Cur_Rdn(V As Object, U As Object) As Object
        If FchNul(V) Then Return DBNull.Value
        Dim Vlr = Convert.ToDecimal(V, CultureInfo.InvariantCulture)
        Dim Und = If(FchNul(U), 0D, Convert.ToDecimal(U, CultureInfo.InvariantCulture))
        If Und = 0 Then Return CDbl(Vlr)
        Return CDbl(Math.Round(Vlr / Und, 0, MidpointRounding.AwayFromZero) * Und)
    End Function

    ''' <summary>Precio del producto en la unidad, lista y sucursal: el de la última vigencia que empezó a la fecha y no ha expirado</summary>
    Private Function Prc_Obt(Prd As Object, Um As Object, F As Object, Lprc As Object, Suc As Object) As Object
        Return Esc("SELECT Prc.PrcEln1 FROM GE_Prc Prc
                    INNER JOIN GE_VigPrc Vig ON Vig.Lprc = Prc.Lprc AND Vig.SucPrc = Prc.SucPrc AND Vig.StmVig = Prc.StmVig
                    WHERE Prc.Prd = $1 AND Prc.UmPrc = $2 AND Prc.Lprc = $4 AND Prc.SucPrc = $5
                      AND Prc.StmVig <= $3 AND Vig.StmExp >= $3
                    ORDER BY Prc.StmVig DESC LIMIT 1", Prd, Um, FchSql(F), Lprc, Suc)
    End Function

    ''' <summary>Tasa de una moneda en la moneda del sistema (GE_TsaCmb) a la fecha; la moneda del sistema vale 1</summary>
    Private Function Tsa_Obt(Mon As Object, TipTsa As Object, F As Object) As Object
        If String.Equals(CStr(Esc("SELECT MonSis FROM GE_Sis")), CStr(Mon), StringComparison.OrdinalIgnoreCase) Then Return 1.0
        Return Esc("SELECT Tsa FROM GE_TsaCmb WHERE Mon = $1 AND TipTsa = $2 AND FchTsa <= $3 ORDER BY FchTsa DESC LIMIT 1", Mon, TipTsa, FchSql(F))
    End Function

    ''' <summary>Mnt_Cnv: el mismo monto en la misma moneda; si no, convertido con las tasas de GE_TsaCmb</summary>
    Private Function Mnt_Cnv(Mnt As Object, MonOri As Object, MonDst As Object, TipTsa As Object, F As Object) As Object
        If FchNul(Mnt) Then Return DBNull.Value
        If FchNul(MonOri) OrElse FchNul(MonDst) OrElse CStr(MonDst) = "" OrElse String.Equals(CStr(MonOri).Trim, CStr(MonDst).Trim, StringComparison.OrdinalIgnoreCase) Then Return Mnt
        Dim TsaOri = Tsa_Obt(MonOri, TipTsa, F)
        Dim TsaDst = Tsa_Obt(MonDst, TipTsa, F)
        If IsDBNull(TsaOri) OrElse IsDBNull(TsaDst) OrElse CDbl(TsaDst) = 0 Then Return DBNull.Value
        Return CDbl(Mnt) * CDbl(TsaOri) / CDbl(TsaDst)
    End Function

    ''' <summary>Costo unitario: el último costo (GE_VwCcmp) del tipo indicado a la fecha, en la moneda pedida</summary>
    Private Function Cstu_Obt(Prd As Object, Mon As Object, F As Object, Suc As Object, Cia As Object, TipCcmp As Object, TipTsa As Object) As Object
        Using Cmd = Bd.Cnx.CreateCommand
            Cmd.CommandText = "SELECT Ccmp, MonSuc FROM GE_VwCcmp WHERE Prd = $1 AND Suc = $2 AND Cia = $3 AND TipCcmp = $4 AND FchCcmp <= $5
                               ORDER BY FchCcmp DESC, CnsMdf DESC LIMIT 1"
            Cmd.Parameters.AddWithValue("$1", Prd)
            Cmd.Parameters.AddWithValue("$2", Suc)
            Cmd.Parameters.AddWithValue("$3", Cia)
            Cmd.Parameters.AddWithValue("$4", TipCcmp)
            Cmd.Parameters.AddWithValue("$5", FchSql(F))
            Using Rdr = Cmd.ExecuteReader
                If Not Rdr.Read Then Return DBNull.Value
                Return Mnt_Cnv(Rdr.GetValue(0), Rdr.GetValue(1), Mon, TipTsa, F)
            End Using
        End Using
    End Function

End Module
