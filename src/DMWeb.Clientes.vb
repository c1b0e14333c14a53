Imports System.Data.SqlClient

Partial Public Class DMWeb

    ''' <summary>
    ''' Holds one condition for a WHERE lookup: an operator, its value as text and a TipoValorWhere
    ''' that says how the value is typed. DT_PrcsObt builds one with "=" and Cadena to look up the
    ''' currency row in GE_Mon through Vlr_Lookup_Obt.
    ''' </summary>
    Public Class OpVlrWhr

        Public Property Operador As String
        Public Property ValorWhere As String
        Public Property TipoValorWhere As TipoValorWhere

        Public Sub New(ByVal OperadorVlr As String, ByVal ValorWhereVlr As String, ByVal TipoValorVlr As TipoValorWhere)
            Operador = OperadorVlr
            ValorWhere = ValorWhereVlr
            Me.TipoValorWhere = TipoValorVlr
        End Sub

    End Class

    ''' <summary>
    ''' The members carry explicit numbers, so each name stays tied to the same integer if members
    ''' are reordered or added.
    ''' </summary>
    Public Enum TipoValorWhere As Integer
        Booleano = 0
        Cadena = 1
        Fecha = 2
        Numero = 3
    End Enum

    ''' <summary>
    ''' Builds a monthly table of purchases and sales for one product, branch and set of companies
    ''' between two dates. One SQL batch stages purchase rows (TipReg 1) and sales rows (TipReg 2),
    ''' then folds them into one row per period and unit. The result is Nothing both when the query
    ''' fails and when it finds no rows, so callers tell the two apart by Ierr.
    ''' </summary>
    Public Shared Function DT_EstdObt(ByVal Prd As String, ByVal FchDes As String, ByVal FchHas As String _
                                      , ByVal Suc As String, ByVal Mon As String, ByVal OpDocCmp As String _
                                      , ByVal OpDocVta As String, ByVal LCia As String(), ByVal NoUsarEqu As Boolean _
                                     , ByRef Ierr As Exception) As DataTable

        Dim ldaDat = New SqlDataAdapter()
        Dim ldtb = New DataTable()
        Dim Cia As String = ""
        ' These two values are formatted into the batch as literals for @ClsOpDoc_Cmp and
        ' @ClsOpDoc_Vta, which filter ItmOpDoc.ClsOpDoc in the purchase and sales halves
        ' respectively.
        Dim ClsOpDoc_Cmp As Int32 = 30
        Dim ClsOpDoc_Vta As Int32 = 20
        Dim Err As Exception = Nothing
        Dim Prd_Bsc As String
        Dim LCiaVlr As New System.Collections.Generic.List(Of String)

        ' With NoUsarEqu the trimmed code is used directly. Otherwise PrdxEqu_Bsc resolves the
        ' code, which may be an equivalence code, and leaves Prd_Bsc empty when nothing matches.
        If NoUsarEqu = True Then
            Prd_Bsc = Prd.Trim
        Else
            Prd_Bsc = ""
            PrdxEqu_Bsc(Prd.Trim, Prd_Bsc, Err)
        End If

        ' Err is set only by PrdxEqu_Bsc, for example when the code exists both as a product and
        ' as an equivalence, so the query never runs in that case.
        If Err IsNot Nothing Then
            Ierr = Err
            Return Nothing
        End If

        If LCia IsNot Nothing Then

            Dim lscCmd = New Text.StringBuilder
            Dim lscPrt_Cia As String = ""
            ' Placeholder numbers come from LCiaVlr.Count before each Add, so blank entries leave
            ' no gaps. For example, {"01", "", "03"} builds " @Cia0,  @Cia1" bound to 01 and 03.
            For liN = 0 To LCia.Length - 1
                If LCia(liN).Trim <> "" Then
                    lscCmd.AppendFormat("{0} @Cia{1}", lscPrt_Cia, LCiaVlr.Count)
                    LCiaVlr.Add(LCia(liN).Trim)
                    lscPrt_Cia = ", "
                End If
            Next
            Cia = lscCmd.ToString

        End If
        ' With no company in the list no row matches; an empty IN list is an SQL error.
        If Cia = "" Then Cia = "NULL"

        ' The purchase half sums GE_VwHstPvd, whose amounts are already converted columns, so
        ' @pMon is not applied there. The sales half converts GE_VwHstClt amounts to @pMon with
        ' dbo.Mnt_Cnv at the current server time. Both halves take the period from GE_PerCtb by
        ' document date. In each half MntCd adds the discounts back, so an amount of 90 with 10 of
        ' discounts gives 100. @TblFin then keeps MntCd as the price column and Mnt as the amount,
        ' so the staged Cstu never reaches the result.
        Dim scmBld As String = String.Format("DECLARE @TblEstd TABLE (
  TipReg  Int
, PerCtb  DateTime
, MonMov  Varchar(3) COLLATE SQL_Latin1_General_CP1_CI_AS
, Um      Varchar(8) COLLATE SQL_Latin1_General_CP1_CI_AS
, MntCnt  Money 
, MntPpo  Money
, MntDct  Money
, MntCd   Money
, Mnt     Money
, Cstu    Money)

DECLARE @FchDes  datetime
    SET @FchDes='{0:yyyyMMdd}'
DECLARE @FchHas  datetime
    SET @FchHas='{1:yyyyMMdd}'
DECLARE @Prd  varchar(20) 
    SET @Prd=@pPrd
DECLARE @Suc  varchar(4) 
    SET @Suc=@pSuc
DECLARE @ClsOpDoc_Cmp  int
    SET @ClsOpDoc_Cmp={2}
DECLARE @OpDoc_Cmp  varchar(8) 
    SET @OpDoc_Cmp=@pOpDoc_Cmp
DECLARE @ClsOpDoc_Vta  int
    SET @ClsOpDoc_Vta={3}
DECLARE @OpDoc_Vta  varchar(8) 
    SET @OpDoc_Vta=@pOpDoc_Vta

INSERT INTO @TblEstd
SELECT '1' TipReg, PerCtb.PerCtb, VwHstPvd.MonDoc MonMov
, VwHstPvd.UmPsn Um, SUM(VwHstPvd.CntMov) MntCnt
, SUM(VwHstPvd.MntDctPpoCnv) MntPpo
, SUM(VwHstPvd.MntDctHCnv + VwHstPvd.MntDctVCnv) MntDct
, SUM(VwHstPvd.MntCmpCnv + VwHstPvd.MntDctHCnv + VwHstPvd.MntDctVCnv) MntCd
, SUM(VwHstPvd.MntCmpCnv) Mnt
, 0 Cstu
 FROM GE_VwHstPvd VwHstPvd
 LEFT JOIN GE_ItmOpDoc ItmOpDoc
   ON ItmOpDoc.ClsDoc=VwHstPvd.ClsDoc
  AND ItmOpDoc.CodDoc=VwHstPvd.CodDoc
 LEFT JOIN GE_PerCtb PerCtb
   ON VwHstPvd.Fchdoc BETWEEN PerCtb.FchPerDes AND PerCtb.FchPerHas
WHERE VwHstPvd.Cia IN ({4})
  AND VwHstPvd.FchDoc BETWEEN @FchDes AND @FchHas 
  AND VwHstPvd.Suc=@Suc
  AND VwHstPvd.Prd=@Prd
  AND ItmOpDoc.ClsOpDoc=@ClsOpDoc_Cmp
  AND ItmOpDoc.OpDoc=@OpDoc_Cmp
GROUP BY PerCtb.PerCtb, VwHstPvd.UmPsn, VwHstPvd.MonDoc
UNION ALL
SELECT '2' TipReg, PerCtb.PerCtb, VwHstClt.MonMov, VwHstClt.UmPsn Um
, SUM(VwHstClt.CntMov) MntCnt
, 0 MntPpo
, SUM(dbo.Mnt_Cnv(VwHstClt.MntDctH + VwHstClt.MntDctV, VwHstClt.MonMov, @pMon, 'BCCT', GETDATE (), 'GE')) MntDct
, SUM(dbo.Mnt_Cnv(VwHstClt.MntVta + VwHstClt.MntDctH + VwHstClt.MntDctV, VwHstClt.MonMov, @pMon, 'BCCT', GETDATE (), 'GE')) MntCd
, SUM(dbo.Mnt_Cnv(VwHstClt.MntVta, VwHstClt.MonMov, @pMon, 'BCCT', GETDATE (), 'GE')) Mnt
, dbo.Cstu_Obt(@pPrd, VwHstClt.UmPsn, @pMon
, PerCtb.PerCtb, @pSuc, VwHstClt.Cia
, '$PMD', 'BCCT', 'GE') Cstu
 FROM GE_VwHstClt VwHstClt
 LEFT JOIN GE_ItmOpDoc ItmOpDoc
   ON ItmOpDoc.ClsDoc=VwHstClt.ClsDoc
  AND ItmOpDoc.CodDoc=VwHstClt.CodDoc
 LEFT JOIN GE_PerCtb PerCtb
   ON VwHstClt.Fchdoc BETWEEN PerCtb.FchPerDes AND PerCtb.FchPerHas
WHERE VwHstClt.Cia IN ({4})
  AND VwHstClt.FchDoc BETWEEN @FchDes AND @FchHas
  AND VwHstClt.Suc=@Suc
  AND VwHstClt.Prd=@Prd
  AND ItmOpDoc.ClsOpDoc=@ClsOpDoc_Vta
  AND ItmOpDoc.OpDoc=@OpDoc_Vta
GROUP BY PerCtb.PerCtb, VwHstClt.Cia, VwHstClt.UmPsn, VwHstClt.MonMov
ORDER BY PerCtb, Um, TipReg

DECLARE @TblFin TABLE (
  PerCtb Varchar(7) COLLATE SQL_Latin1_General_CP1_CI_AS 
, CntCmp   Money 
, PrcCmp   Money 
, MntCmp   Money
, CntVta  Money 
, PrcVta   Money 
, MntVta   Money
, Um Varchar(8) COLLATE SQL_Latin1_General_CP1_CI_AS 
)
INSERT INTO @TblFin
SELECT dbo.Pad(CONVERT(varchar(2), Month(PerCtb)), '0', 2) + '/' + CONVERT(varchar(4), Year(PerCtb)) PerCtb
, SUM(CASE WHEN TipReg = 1 THEN MntCnt ELSE 0 END) CntCmp
, SUM(CASE WHEN TipReg = 1 THEN MntCd ELSE 0 END) PrcCmp
, SUM(CASE WHEN TipReg = 1 THEN Mnt ELSE 0 END) MntCmp
, SUM(CASE WHEN TipReg = 2 THEN MntCnt ELSE 0 END) CntVta
, SUM(CASE WHEN TipReg = 2 THEN MntCd ELSE 0 END) PrcVta
, SUM(CASE WHEN TipReg = 2 THEN Mnt ELSE 0 END) MntVta
, Um
FROM @TblEstd Estd 
GROUP BY PerCtb, Um
SELECT * FROM @TblFin Estd  " _
                                            , FchSQL(CDate(FchDes), False), FchSQL(CDate(FchHas), False) _
                                            , ClsOpDoc_Cmp, ClsOpDoc_Vta, Cia)

        Try

            ' Every named parameter used in the batch is bound here. Nothing is replaced by an
            ' empty string, and each company value is bound under the same @Cia index it received
            ' in the placeholder loop.
            Using lcnx = New SqlConnection(CnxStr_Obt)
                Dim lcmd = New SqlCommand(scmBld, lcnx)
                lcmd.Parameters.Add("@pPrd", SqlDbType.VarChar).Value = If(Prd_Bsc, "")
                lcmd.Parameters.Add("@pSuc", SqlDbType.VarChar).Value = If(Suc, "")
                lcmd.Parameters.Add("@pMon", SqlDbType.VarChar).Value = If(Mon, "")
                lcmd.Parameters.Add("@pOpDoc_Cmp", SqlDbType.VarChar).Value = If(OpDocCmp, "")
                lcmd.Parameters.Add("@pOpDoc_Vta", SqlDbType.VarChar).Value = If(OpDocVta, "")
                For liC = 0 To LCiaVlr.Count - 1
                    lcmd.Parameters.Add("@Cia" & liC.ToString(), SqlDbType.VarChar).Value = LCiaVlr(liC)
                Next
                ldaDat.SelectCommand = lcmd
                lcnx.Open()
                ldaDat.Fill(ldtb)

                ' An empty result falls through to Return Nothing without setting Ierr.
                If ldtb.Rows.Count > 0 Then
                    Return ldtb
                End If
            End Using

        Catch ex As Exception
            Ierr = ex
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the image of one product photo version as a data URI string, or an empty string when
    ''' no row is found or the read fails. The prefix always says jpg, whatever the stored bytes
    ''' are.
    ''' </summary>
    Public Shared Function FotPrd_Obt(ByVal Prd As String, ByVal VFot As String, ByRef Ierr As Exception) As String

        Dim Dtb As New DataTable
        Dim scmcFto As String = ""
        Dim LscCmdFto As XElement = <SQL>
                                        SELECT IdEtd, Img
                                          FROM GE_Fot 
                                         WHERE IdEtd = @Prd
                                           AND Vfot = @Vfot
                                    </SQL>

        Dim scmFto As String = LscCmdFto
        Dim Cnx As New SqlConnection(CnxStr_Obt)
        Dim adpImg As SqlDataAdapter

        Using Cnx
            Dim cmdImg As New SqlCommand(scmFto, Cnx)
            cmdImg.Parameters.AddWithValue("@Prd", Prd)
            cmdImg.Parameters.AddWithValue("@Vfot", VFot)
            adpImg = New SqlDataAdapter(cmdImg)
            adpImg.Fill(Dtb)

            Try : Cnx.Open()

                adpImg.Fill(Dtb)

                If Dtb.Rows.Count > 0 Then

                    Dim drwImg As DataRow = Dtb.Rows(0)
                    ' Only the first row is used. A NULL Img makes DirectCast throw, which lands
                    ' in the Catch, so Ierr is set and the empty string is returned.
                    scmcFto = "data:image/jpg;base64," & Convert.ToBase64String(DirectCast(drwImg("Img"), Byte()))

                End If

            Catch lxEr As Exception

                Ierr = lxEr

            End Try

        End Using

        Return scmcFto

    End Function

    ''' <summary>
    ''' Resolves a code to a product code. A match only in GE_PrdxEqu yields the mapped product, a
    ''' match only in GE_Prd yields the code itself, and no match yields an empty string. Errors
    ''' come back through lxIerr instead of being thrown.
    ''' </summary>
    Public Shared Sub PrdxEqu_Bsc(ByVal Equ As String, ByRef Prd As String, ByRef lxIerr As Exception)

        Dim EsEqu, EsPrd As Boolean

        Dim scmCmd2, scmCmd1 As String
        Dim lPrdBscCsl, lPrdEquExs As String
        scmCmd1 = "SELECT Prd FROM GE_Prd WHERE  Prd = @Equ"
        scmCmd2 = "SELECT Prd FROM GE_PrdxEqu WHERE  Equ = @Equ"
        Using lcnx As New SqlConnection(CnxStr_Obt())

            Dim lcmd2 As New SqlCommand(scmCmd2, lcnx)
            Dim lcmd1 As New SqlCommand(scmCmd1, lcnx)
            lcmd2.Parameters.AddWithValue("@Equ", Equ)
            lcmd1.Parameters.AddWithValue("@Equ", Equ)
            Try

                lcnx.Open()

                ' Each ExecuteScalar returns the first column of the first row, or Nothing when no
                ' row exists. Nothing becomes an empty string for the checks below.
                lPrdEquExs = CStr(lcmd2.ExecuteScalar())
                lPrdBscCsl = CStr(lcmd1.ExecuteScalar())

                EsEqu = Not String.IsNullOrEmpty(lPrdEquExs)
                EsPrd = Not String.IsNullOrEmpty(lPrdBscCsl)

                ' When the code matches in both tables the error is set but Prd is not reassigned,
                ' so the caller keeps whatever value it passed in.
                If EsEqu And EsPrd Then

                    lxIerr = New Exception("Prd:Amb")

                End If

                If EsEqu And Not EsPrd Then

                    Prd = lPrdEquExs

                End If
                If Not EsEqu And EsPrd Then

                    Prd = lPrdBscCsl

                End If
                If Not EsEqu And Not EsPrd Then

                    Prd = ""

                End If

            Catch lxEr As SqlException

                ' Database errors keep their message, while any other exception is reported with
                ' the same "Prd:Amb" message as the two-table case.
                lxIerr = New Exception(lxEr.Message)
                Exit Sub

            Catch exErr As Exception

                lxIerr = New Exception("Prd:Amb")
                Exit Sub

            End Try

        End Using

    End Sub

    ''' <summary>
    ''' Reads one client by trimmed code and turns its numeric class, status and sale-type columns
    ''' into labels. Returns Nothing when the client is missing or the query fails, and only a
    ''' failure sets Ierr.
    ''' </summary>
    Public Shared Function DT_Clt_Obt(ByVal Clt As String _
                                      , ByRef Ierr As Exception) As DataTable

        Dim ldaDat = New SqlDataAdapter()
        Dim ldtb = New DataTable("GE_Clt")

        Dim Clt_BSC = Clt.Trim
        ' Codes outside each CASE list give NULL labels. For class 5 the name is the first and
        ' last name joined by a space, and under SQL Server's default null concatenation a missing
        ' part makes the whole name NULL. String.Format with no arguments returns the text
        ' unchanged.
        Dim scmCmd = String.Format("SELECT Clt
, CASE ClsClt
  WHEN 1 THEN 'Compañia'
  WHEN 2 THEN 'Prospecto'
  WHEN 5 THEN 'Persona'
  WHEN 9 THEN 'Genérico'
  END ClsClt
, CASE ClsClt
  WHEN 5 THEN NmbClt + ' ' + ApeClt
  ELSE NomClt END NomClt
, PolPrc
, Case StClt
  When 3 Then 'Activo'
  When 2 Then 'Bloqueado'
  When 1 Then 'Inactivo' End StClt
, Case TipOpVta
  WHEN 0  THEN 'Ninguno'
  WHEN 10 THEN 'Mostrador'
  WHEN 20 THEN 'Crédito'
  WHEN 90 THEN 'Todas'
  END TipOpVta
FROM GE_Clt Clt
WHERE (Clt = @Clt)")

        Try
            Using lcnx = New SqlConnection(CnxStr_Obt)

                Dim lcmd = New SqlCommand(scmCmd, lcnx)
                lcmd.Parameters.AddWithValue("@Clt", Clt_BSC)
                ldaDat.SelectCommand = lcmd
                lcnx.Open()
                ldaDat.Fill(ldtb)

                If ldtb.Rows.Count > 0 Then
                    Return ldtb
                End If

            End Using

        Catch ex As Exception
            Ierr = ex
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Same columns and labels as DT_Clt_Obt for every client, with no filter. An empty client
    ''' table gives Nothing, just as an error does.
    ''' </summary>
    Public Shared Function DT_Clts_Obt(ByRef Ierr As Exception) As DataTable

        Dim ldaDat = New SqlDataAdapter()
        Dim ldtb = New DataTable("GE_Clt")

        Dim scmCmd = String.Format("SELECT Clt
, CASE ClsClt
  WHEN 1 THEN 'Compañia'
  WHEN 2 THEN 'Prospecto'
  WHEN 5 THEN 'Persona'
  WHEN 9 THEN 'Genérico'
  END ClsClt
, CASE ClsClt
  WHEN 5 THEN NmbClt + ' ' + ApeClt
  ELSE NomClt END NomClt
, PolPrc
, Case StClt
  When 3 Then 'Activo'
  When 2 Then 'Bloqueado'
  When 1 Then 'Inactivo' End StClt
, Case TipOpVta
  WHEN 0  THEN 'Ninguno'
  WHEN 10 THEN 'Mostrador'
  WHEN 20 THEN 'Crédito'
  WHEN 90 THEN 'Todas'
  END TipOpVta
FROM GE_Clt Clt")
        Try
            Using lcnx = New SqlConnection(CnxStr_Obt)

                Dim lcmd = New SqlCommand(scmCmd, lcnx)
                ldaDat.SelectCommand = lcmd
                lcnx.Open()
                ldaDat.Fill(ldtb)

                If ldtb.Rows.Count > 0 Then
                    Return ldtb
                End If

            End Using

        Catch ex As Exception
            Ierr = ex
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Matches the trimmed filter anywhere in the company name, last name or first name. An empty
    ''' filter matches every row where one of those columns is not NULL, and any % or _ typed by the
    ''' user still acts as a LIKE wildcard.
    ''' </summary>
    Public Shared Function DT_Clt_BscXNom(ByVal FltNom As String _
                                      , ByRef Ierr As Exception) As DataTable

        Dim ldaDat = New SqlDataAdapter()
        Dim ldtb = New DataTable("GE_Clt")

        Dim Nom_BSC = FltNom.Trim
        Dim scmCmd = String.Format("SELECT Clt
, CASE ClsClt
  WHEN 1 THEN 'Compañia'
  WHEN 2 THEN 'Prospecto'
  WHEN 5 THEN 'Persona'
  WHEN 9 THEN 'Genérico'
  END ClsClt
, CASE ClsClt
  WHEN 5 THEN NmbClt + ' ' + ApeClt
  ELSE NomClt END NomClt
, PolPrc
, Case StClt
  When 3 Then 'Activo'
  When 2 Then 'Bloqueado'
  When 1 Then 'Inactivo' End StClt
, Case TipOpVta
  WHEN 0  THEN 'Ninguno'
  WHEN 10 THEN 'Mostrador'
  WHEN 20 THEN 'Crédito'
  WHEN 90 THEN 'Todas'
  END TipOpVta
FROM GE_Clt Clt
WHERE (NomClt Like '%' + @Nom + '%') OR (ApeClt Like '%' + @Nom + '%') OR (NmbClt Like '%' + @Nom + '%')")

        Try
            Using lcnx = New SqlConnection(CnxStr_Obt)

                Dim lcmd = New SqlCommand(scmCmd, lcnx)
                lcmd.Parameters.AddWithValue("@Nom", Nom_BSC)
                ldaDat.SelectCommand = lcmd
                lcnx.Open()
                ldaDat.Fill(ldtb)

                If ldtb.Rows.Count > 0 Then
                    Return ldtb
                End If

            End Using

        Catch ex As Exception
            Ierr = ex
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' No return type is declared, so callers receive Object. Unlike the client readers, an empty
    ''' result comes back as an empty table named Tbl_CslMsa, and Nothing means the query failed.
    ''' </summary>
    Public Shared Function DT_VD_CslMsa(ByVal Suc As String, ByRef Ierr As Exception)

        Dim Dtb As New DataTable
        Dim lscCmd As New Text.StringBuilder
        ' CntCta counts the GE_EncCPD documents tied to a table through GE_ZItfT rows whose NomCol
        ' is 'Msa'. A table with no such documents, or with no colour values, shows 0. Only active
        ' tables of the branch are listed.
        Dim lXscCmd As XElement = <SQL>
                                        SELECT Msa.Suc, Msa.Asrv, Asrv.NomAsrv, Msa.Msa, NomMsa, IsNull(CntCta, 0) CntCta
                                               , IsNull(BkClrAsrv,0) BkClrAsrv, IsNull(FoClrAsrv,0) FoClrAsrv
                                          FROM GE_VD_Msa Msa
                                          LEFT JOIN GE_VD_Asrv Asrv
                                            ON Asrv.Asrv = Msa.Asrv
                                           AND Asrv.Suc = Msa.Suc
                                          LEFT JOIN (
	                                           SELECT VlrACol Msa, Count(EncCPD.IdDoc) CntCta
	                                             FROM GE_EncCPD EncCPD
	                                            INNER JOIN GE_ZItfT ZitfT
	                                               ON ZitfT.PkReg = EncCPD.IdDoc
	                                              And ZitfT.NomTbl = 'GE_EncCPD'
	                                              ANd ZitfT.NomCol = 'Msa'
	                                            GROUP BY VlrACol
                                            ) EncCPD
                                            ON EncCPD.Msa = Msa.Msa
                                         WHERE EsInactv = 0
                                           AND Msa.Suc = @Suc
                                         ORDER BY Asrv.NomAsrv, Msa.Msa
                                   </SQL>
        Dim Cmd As String = lXscCmd

        Using lcnx = New SqlConnection(CnxStr_Obt)
            Dim lcmd = New SqlCommand(Cmd, lcnx)
            lcmd.Parameters.AddWithValue("@Suc", Suc)

            Try : lcnx.Open()
                Dim ldaDat = New SqlDataAdapter(lcmd)
                ldaDat.Fill(Dtb)
                Dtb.TableName = "Tbl_CslMsa"

            Catch ex As Exception
                Ierr = ex
                Return Nothing
            End Try

        End Using

        Return Dtb

    End Function

    ''' <summary>
    ''' Builds a one-row table named Auth without touching the database. ID holds the value from
    ''' Gen.MacAddress_Obt, and Data holds BD, Srv, FchIniA and FchExpA joined by commas in that
    ''' order and encrypted with Simple3Des.
    ''' </summary>
    Public Shared Function DT_Dat(ByVal FchIniA As String, ByVal FchExpA As String _
                             , ByVal BD As String, ByVal Srv As String) As DataTable

        Dim Cfdt As New Simple3Des("YOUR_ENCRYPTION_KEY")
        Dim Dtb As New DataTable("Auth")
        Dim drwRow As DataRow

        Dim Mac, Data As String

        Dim scmIDGen = Gen.MacAddress_Obt()
        Mac = scmIDGen
        Data = Cfdt.EncryptData(BD & "," & Srv & "," & FchIniA & "," & FchExpA)

        With Dtb.Columns
            .Add("ID", Type.GetType("System.String"))
            .Add("Data", Type.GetType("System.String"))
        End With

        drwRow = Dtb.NewRow()
        drwRow("ID") = Mac
        drwRow("Data") = Data
        Dtb.Rows.Add(drwRow)

        Return Dtb

    End Function

    ''' <summary>
    ''' Returns every GE_Qry row. On failure Ierr is set and the table still comes back, possibly
    ''' empty, instead of Nothing. TableName is set only after a successful fill.
    ''' </summary>
    Public Shared Function DT_QryCslDrct(ByRef Ierr As Exception) As DataTable

        Dim Ldtb As New DataTable()
        Dim ldaDat As New SqlDataAdapter()
        Dim scmCmd As String = "SELECT * FROM GE_Qry 
"

        Try
            Using lcnx = New SqlConnection(CnxStr_Obt)

                Dim lcmd = New SqlCommand(scmCmd, lcnx)
                ldaDat.SelectCommand = lcmd
                lcnx.Open()
                ldaDat.Fill(Ldtb)

                Ldtb.TableName = "GE_Qry"

            End Using

        Catch ex As Exception
            Ierr = ex
        End Try

        Return (Ldtb)

    End Function

    ''' <summary>
    ''' Same as the overload above, limited to one IdQry bound as a parameter. A missing id gives an
    ''' empty table rather than Nothing.
    ''' </summary>
    Public Shared Function DT_QryCslDrct(ByVal IdQry As String, ByRef Ierr As Exception) As DataTable

        Dim Ldtb As New DataTable()
        Dim ldaDat As New SqlDataAdapter()
        Dim scmCmd As String = "SELECT * FROM GE_Qry WHERE IdQry = @IdQry
"

        Try
            Using lcnx = New SqlConnection(CnxStr_Obt)

                Dim lcmd = New SqlCommand(scmCmd, lcnx)
                lcmd.Parameters.AddWithValue("@IdQry", IdQry)
                ldaDat.SelectCommand = lcmd
                lcnx.Open()
                ldaDat.Fill(Ldtb)

                Ldtb.TableName = "GE_Qry"

            End Using

        Catch ex As Exception
            Ierr = ex
        End Try

        Return (Ldtb)

    End Function

End Class
