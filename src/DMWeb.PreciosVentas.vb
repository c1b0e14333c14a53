' Runs read-only SQL Server queries for one product's warehouse stock, price lists, branch
' inventory, picture and daily sales. Each query opens its own connection from GenSQL.CnxStr_Obt
' and fills a new DataTable. Failures go to the ByRef Ierr instead of being thrown, and Ierr is
' written only on failure. The three F4 methods return Nothing when the query fails, while the
' others return the table even if it is empty. DT_PrcsObt and DT_PrdFotObt first map the product
' code through PrdxEqu_Bsc unless NoUsarEqu is set. The two sales reports add a caller's ORDER BY
' tail only after OrdByOrdn_Vld accepts it.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class DMWeb

    ''' <summary>
    ''' Lists every warehouse of branch Suc, ordered by Alm, with the product's stock columns from
    ''' GE_VwIvnAlm. The LEFT JOIN keeps warehouses that have no inventory row for Prd, and their
    ''' stock columns come back NULL. CntDua, CntTrstDua and UmDua are constant columns (0, 0, '').
    ''' READ UNCOMMITTED lets the read see uncommitted rows rather than wait on writers' locks.
    ''' </summary>
    Public Shared Function DT_F4_Exs(Prd As String, Suc As String,
                                     ByRef Ierr As Exception) As DataTable

        Dim Dt As New DataTable
        Dim SQL As New StringBuilder

        Dim X As XElement =
            <SQL>
                SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED
                SELECT Alm.Alm, Alm.NomAlm, Alm.IndAlmVta, IvnAlm.CntExs
                   , IvnAlm.CntPdph, IvnAlm.CntTrst, IvnAlm.CntEnkt, IvnAlm.UmPsn
                   , 0 CntDua, 0 CntTrstDua, '' UmDua, FchUent, FchUsal
                FROM GE_Alm Alm
                LEFT JOIN GE_VwIvnAlm IvnAlm
                   ON IvnAlm.Suc=Alm.Suc
                   AND IvnAlm.Alm=Alm.Alm
                   AND IvnAlm.Prd=@Prd
                LEFT JOIN GE_Um Um
                   ON Um.Um=IvnAlm.UmPsn
                WHERE Alm.Suc=@Suc
                ORDER BY Alm.Alm
            </SQL>

        ' Converting the XElement to String yields only its text content, so the <SQL> tags are
        ' not sent to the server.
        Dim SelectCommand As String = X

        Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)

            Dim Cmd As New SqlCommand(SelectCommand, Cnx)
            Cmd.Parameters.AddWithValue("@Prd", Prd)
            Cmd.Parameters.AddWithValue("@Suc", Suc)

            Try

                Cnx.Open()
                Dim Da As New SqlDataAdapter(Cmd)
                Da.Fill(Dt)
                ' The table is named only after a successful fill, because the catch returns
                ' before this point.
                Dt.TableName = "Tbl_Exs"

            Catch ex As Exception
                ' Returning inside Using still disposes the connection; the caller gets Nothing
                ' and must read Ierr.
                Ierr = ex
                Return Nothing
            End Try

        End Using

        Return Dt
    End Function
    ''' <summary>
    ''' For each price list in currency Mon, the subquery picks the latest StmVig not after StmEfc
    ''' whose GE_VigPrc period has not expired by StmEfc, grouped by list, Ltp, branch, product and
    ''' unit. Example: rows valid from Jan 1 and Mar 1 with StmEfc Feb 15 select the Jan 1 row, but
    ''' only if its StmExp is Feb 15 or later. The outer joins then add StmExp and the list's name
    ''' and currency.
    ''' </summary>
    Public Shared Function DT_F4_Prc(Prd As String, SucPrc As String, Mon As String, StmEfc As Date,
                                      ByRef Ierr As Exception) As DataTable

        Dim Dt As New DataTable
        Dim Sql As New StringBuilder

        Dim Cons As String =
                 "SELECT Prc.*, VigPrc.StmExp, Lprc.NomLprc, Lprc.MonLprc
                 FROM GE_Prc Prc
                 INNER JOIN  (SELECT Prc.Lprc, Prc.Ltp, Prc.Prd, MAX(Prc.StmVig) StmVigMax, Prc.SucPrc, Prc.UmPrc
                    FROM GE_Prc Prc
                    INNER JOIN GE_Lprc Lprc
                        ON Lprc.Lprc=Prc.Lprc
                        AND Lprc.MonLprc=@Mon
                    INNER JOIN GE_VigPrc VigPrc
                        ON VigPrc.Lprc=Prc.Lprc
                        AND VigPrc.SucPrc=Prc.SucPrc
                        AND VigPrc.StmVig=Prc.StmVig
                        AND VigPrc.StmExp>=@StmEfc
                    WHERE Prc.Prd=@Prd
                        AND Prc.SucPrc=@SucPrc
                        AND Prc.StmVig<=@StmEfc
                    GROUP BY Prc.Lprc, Prc.Ltp, Prc.Prd, Prc.SucPrc, Prc.UmPrc) SqVig
                    ON SqVig.Lprc=Prc.Lprc
                    AND Prc.Prd=@Prd
                    AND SqVig.Ltp=Prc.Ltp
                    AND SqVig.SucPrc=Prc.SucPrc
                    AND SqVig.UmPrc=Prc.UmPrc
                    AND SqVig.StmVigMax=Prc.StmVig
                LEFT JOIN GE_VigPrc VigPrc
                    ON VigPrc.Lprc=Prc.Lprc
                    AND VigPrc.SucPrc=Prc.SucPrc
                    AND VigPrc.StmVig=SqVig.StmVigMax
                LEFT JOIN GE_Lprc Lprc
                    ON Lprc.Lprc = Prc.Lprc
                ORDER BY Prc.Lprc, Prc.SucPrc, Prc.Prd, Prc.UmPrc, Prc.Ltp"

        Using cnx As New SqlConnection(GenSQL.CnxStr_Obt)

            Dim cmd As New SqlCommand(Cons, cnx)
            cmd.Parameters.AddWithValue("@Prd", Prd)
            cmd.Parameters.AddWithValue("@SucPrc", SucPrc)
            cmd.Parameters.AddWithValue("@Mon", Mon)
            ' StmEfc is a Date, so it is sent as a DateTime parameter and compared as a date, not
            ' as text.
            cmd.Parameters.AddWithValue("@StmEfc", StmEfc)

            Try
                cnx.Open()
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(dt)
                dt.TableName = "Tbl_Prc"

            Catch ex As Exception
                Ierr = ex
                Return Nothing
            End Try

        End Using

        Return dt
    End Function
    ''' <summary>
    ''' Returns one row per branch whose inventory of Prd has a UmPsn, ordered by branch. The scalar
    ''' functions Disg_Obt, CntExs_Obt and Cstu_Obt run on the server for every row. The cost uses
    ''' unit 'UND', currency MonSuc and the server's current time, and CstBas and TipTsa are passed
    ''' through unchanged.
    ''' </summary>
    Public Shared Function DT_F4_Suc(Prd As String, Suc As String, MonSuc As String,
                                     CstBas As String, TipTsa As String,
                                      ByRef Ierr As Exception) As DataTable

        Dim Dt As New DataTable
        Dim SQL As New StringBuilder

        Dim X As XElement =
            <SQL>
                SELECT IvnSuc.Suc, Suc.NomSuc, IvnSuc.CntAsg, IvnSuc.CntMin
                , IvnSuc.CntOpnd, IvnSuc.CntPpnd, IvnSuc.CntReord, IvnSuc.CntRsvg
                , IvnSuc.FchUent, IvnSuc.FchUsal, IvnSuc.CntMax, IvnSuc.UmPsn
                , dbo.Disg_Obt(IvnSuc.Suc, IvnSuc.Prd, IvnSuc.UmPsn, '') CntDisg
                , dbo.CntExs_Obt(IvnSuc.Suc, IvnSuc.Prd, IvnSuc.UmPsn) CntExs
                , dbo.Cstu_Obt(IvnSuc.Prd, 'UND', @MonSuc, GetDate(), IvnSuc.Suc, '01', @CstBas, @TipTsa, 'GE') Ccmp
                FROM GE_VwIvnSuc IvnSuc
                LEFT JOIN GE_Suc Suc
                   ON Suc.Suc=IvnSuc.Suc
                WHERE IvnSuc.Prd=@Prd
                   AND IvnSuc.UmPsn IS NOT NULL
                ORDER BY IvnSuc.Suc
            </SQL>

        Dim SelectCommand As String = X

        Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)

            Dim Cmd As New SqlCommand(SelectCommand, Cnx)
            Cmd.Parameters.AddWithValue("@Prd", Prd)
            Cmd.Parameters.AddWithValue("@Suc", Suc)
            Cmd.Parameters.AddWithValue("@MonSuc", MonSuc)
            Cmd.Parameters.AddWithValue("@CstBas", CstBas)
            Cmd.Parameters.AddWithValue("@TipTsa", TipTsa)

            Try

                Cnx.Open()
                Dim Da As New SqlDataAdapter(cmd)
                Da.Fill(Dt)
                Dt.TableName = "Tbl_Suc"

            Catch ex As Exception
                Ierr = ex
                Return Nothing
            End Try

        End Using

        Return Dt
    End Function
    ''' <summary>
    ''' Returns, for one product, the latest price per branch, list and unit effective at FchEfc,
    ''' limited to the lists in LLPrc whose currency is MonLprc. PrcEln1 is rounded on the server by
    ''' dbo.Cur_Rdn using the currency's RdnVta step.
    ''' </summary>
    Public Shared Function DT_PrcsObt(Prd As String, FchEfc As String, MonLprc As String, SucPrc As String, LLPrc() As String,
                               ByRef Ierr As Exception, Optional EsAtr As Boolean = False, Optional NoUsarEqu As Boolean = False) As DataTable

        Dim Dt As New DataTable
        Dim Err As Exception = Nothing
        Dim Sql As String
        Dim Prdx As String
        Dim LLPrcStr As String = ""
        Dim LLPrcVal As New List(Of String)
        Dim Prc As Decimal
        Dim Cu = Globalization.CultureInfo.InvariantCulture

        ' With NoUsarEqu the code is used as given, only trimmed. Otherwise Prdx starts empty and
        ' goes through PrdxEqu_Bsc. An Err set there ends the call with Nothing.
        If NoUsarEqu Then
            Prdx = Prd.Trim
        Else
            Prdx = ""
            PrdxEqu_Bsc(Prd, Prdx, Err)
        End If

        If Err IsNot Nothing Then
            Ierr = Err
            Return Nothing
        End If

        ' Builds one numbered placeholder per non-blank list code. Example: {" A ", "", "B"} gives
        ' LLPrcStr " @Lprc0, @Lprc1" and LLPrcVal {"A", "B"}. The index comes from LLPrcVal.Count,
        ' so skipped blanks leave no gaps in the numbering.
        If LLPrc IsNot Nothing Then
            Dim Sb As New StringBuilder
            Dim Sep As String = ""
            For I = 0 To LLPrc.Length - 1
                If LLPrc(I).Trim <> "" Then
                    Sb.AppendFormat("{0} @Lprc{1}", Sep, LLPrcVal.Count)
                    LLPrcVal.Add(LLPrc(I).Trim)
                    Sep = ", "
                End If
            Next
            LLPrcStr = Sb.ToString
        End If
        ' With no usable list codes the filter becomes IN (NULL), which matches no row, so the
        ' query returns an empty table instead of failing on empty parentheses.
        If LLPrcStr = "" Then LLPrcStr = "NULL"

        Try
            ' Reads the rounding step RdnVta of currency MonLprc from GE_Mon. If the lookup or the
            ' CDec conversion throws, 0.01 is used instead.
            Prc = CDec(Vlr_Lookup_Obt("GE_Mon", "RdnVta", New Dictionary(Of String, OpVlrWhr) From {{"Mon", New OpVlrWhr("=", MonLprc, TipoValorWhere.Cadena)}}, Err))
        Catch ex As Exception
            Prc = 0.01D
        End Try

        ' Only the placeholder list and the rounding number are formatted into the text, and all
        ' values travel as parameters. The invariant culture writes the decimal with a period,
        ' e.g. 0.05 stays "0.05" under a comma culture. The SETs copy the text parameters into
        ' typed variables: values longer than 20 or 4 characters are cut, and FchEfc must be a
        ' date string the server can convert. Unlike DT_F4_Prc, no expiry date is checked. Rows
        ' whose list has no GE_Lprc entry are dropped by the MonLprc filter.
        Sql = String.Format(Cu, "DECLARE @Prd varchar(20)      
SET @Prd = @PrdTxt   
DECLARE @FchEfc DateTime     
SET @FchEfc = @FchEfcTxt 
DECLARE @SucPrc varchar(4)      
SET @SucPrc = @SucPrcTxt     

SELECT Prc.SucPrc, MonLprc, NomLprc, Prc.Lprc, Prc.StmVig, Prc.Prd, Prc.UmPrc, dbo.Cur_Rdn(PrcEln1, {1}) Prc
  FROM GE_Prc Prc
  LEFT JOIN GE_Lprc Lprc
    ON Lprc.Lprc = Prc.LPrc
 INNER JOIN (
	 SELECT SucPrc, Lprc, MAX(StmVig) StmVig, Prd, UmPrc
  	   FROM GE_Prc Prc
 	  WHERE Prc.Prd = @Prd
 	    AND Prc.SucPrc = @SucPrc
 	    AND Prc.StmVig <= @FchEfc
	    AND Prc.Lprc IN ({0})
	  GROUP BY SucPrc, Lprc, Prd, UmPrc
 ) Vig
    ON Vig.SucPrc = Prc.SucPrc
   AND Vig.Lprc = Prc.Lprc
   AND Vig.StmVig = Prc.StmVig
   AND Vig.Prd = Prc.Prd
   AND Vig.UmPrc = Prc.UmPrc
 WHERE Prc.Prd = @Prd
   AND Prc.Lprc IN ({0})
   AND Lprc.MonLprc = @MonLprc", LLPrcStr, Prc)

        Try

            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql, Cnx)
                ' If() turns a Nothing argument into an empty string, because AddWithValue would
                ' otherwise get a null value.
                Cmd.Parameters.AddWithValue("@PrdTxt", If(Prdx, ""))
                Cmd.Parameters.AddWithValue("@FchEfcTxt", If(FchEfc, ""))
                Cmd.Parameters.AddWithValue("@SucPrcTxt", If(SucPrc, ""))
                Cmd.Parameters.AddWithValue("@MonLprc", If(MonLprc, ""))
                For J = 0 To LLPrcVal.Count - 1
                    Cmd.Parameters.AddWithValue("@Lprc" & J, LLPrcVal(J))
                Next
                Cnx.Open()
                Dim Da As New SqlDataAdapter(cmd)
                Da.Fill(Dt)
                Dt.TableName = "Prcs"
            End Using
        Catch ex As Exception
            ' The table is returned even after an error, so an empty result can mean either no
            ' prices or a failure shown in Ierr.
            Ierr = ex
        End Try

        Return Dt
    End Function
    ''' <summary>
    ''' Returns one row per GE_Prc row of the product, with its description and the price from
    ''' dbo.Prc_Obt for that row's unit at the server's current time. The price is computed for list
    ''' Lprc and branch SucPrc. Only Prd filters the rows, so a unit that appears in several GE_Prc
    ''' rows is listed several times, each with the same computed price.
    ''' </summary>
    Public Shared Function DT_PrcCsl(Lprc As String, Prd As String, SucPrc As String, ByRef Ierr As Exception) As DataTable

        Dim dt As New DataTable

        Dim X As XElement =
                    <SQL>
                    SELECT Prc.Prd, Prc.UmPrc, DscPrd, dbo.Prc_Obt(Prc.Prd, Prc.UmPrc, GETDATE(), @Lprc, @SucPrc) Prc
                    FROM GE_Prc Prc
                    LEFT JOIN GE_Prd Prd
                    ON Prd.Prd = Prc.Prd
                    WHERE Prc.Prd = @Prd
                </SQL>

        Dim SelectCommand As String = X

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(SelectCommand, Cnx)
                Cmd.Parameters.AddWithValue("@Prd", Prd)
                Cmd.Parameters.AddWithValue("@Lprc", Lprc)
                Cmd.Parameters.AddWithValue("@SucPrc", SucPrc)

                Cnx.Open()
                Dim Da As New SqlDataAdapter(Cmd)
                Da.Fill(dt)
                dt.TableName = "Prc"
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Returns the product header with its thumbnail, the GE_Fot row whose Vfot is '$THN'. Through
    ''' the LEFT JOIN, a product with no such picture still comes back with Img NULL. The table
    ''' keeps its default name.
    ''' </summary>
    Public Shared Function DT_Prd(Prd As String, ByRef Ierr As Exception) As DataTable
        Dim Dt As New DataTable
        Dim Sql As New StringBuilder

        Dim X As XElement =
                <SQL>
                SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED
                SELECT Prd.Prd, DscPrd, AbvPrd, StPrd, FchIni, Prd.StmMdf, TipIvn, Prd.UsrMdf, Img
                  FROM GE_Prd Prd
                  LEFT JOIN GE_Fot Fot
                    ON Fot.IdEtd = Prd.Prd
                   AND Fot.Vfot = '$THN'
                WHERE Prd.Prd = @Prd
            </SQL>

        Dim SelectCommand As String = X

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(SelectCommand, Cnx)
                Cmd.Parameters.AddWithValue("@Prd", Prd)

                Cnx.Open()
                Dim Da As New SqlDataAdapter(Cmd)
                Da.Fill(Dt)
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return Dt
    End Function
    ''' <summary>
    ''' Returns the GE_Fot rows of picture version Vfot for the resolved product code. Vfot.Trim and
    ''' Prd.Trim run before any Try, so a Nothing argument raises an exception to the caller instead
    ''' of setting Ierr.
    ''' </summary>
    Public Shared Function DT_PrdFotObt(Prd As String, Vfot As String, NoUsarEqu As Boolean, ByRef Ierr As Exception) As DataTable
        Dim Da As New SqlDataAdapter
        Dim Dt As New DataTable
        Dim Err As Exception = Nothing
        Dim Sql As String
        Dim Prdx As String
        Dim Vfotx As String = Vfot.Trim

        If NoUsarEqu Then
            Prdx = Prd.Trim
        Else
            Prdx = ""
            PrdxEqu_Bsc(Prd.Trim, Prdx, Err)
        End If

        If Err IsNot Nothing Then
            Ierr = Err
            Return Nothing
        End If

        Sql = "Select IdEtd, Img 
  FROM GE_Fot 
 WHERE IdEtd = @IdEtd
   AND Vfot = @Vfot"

        Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)

            Da.SelectCommand = New SqlCommand(Sql, Cnx)
            Da.SelectCommand.Parameters.AddWithValue("@IdEtd", If(Prdx, ""))
            Da.SelectCommand.Parameters.AddWithValue("@Vfot", Vfotx)
            Try
                Cnx.Open()
                Da.Fill(Dt)
                Dt.TableName = "GE_Fot"
            Catch ex As Exception
                ' On failure Ierr is set and the unnamed table is still returned.
                Ierr = ex
            End Try

        End Using

        Return Dt
    End Function
    ''' <summary>
    ''' Sums daily sales from GE_VwHstPrd per branch name, date, category label, product and unit.
    ''' Only document codes listed in GE_ItmOpDoc under OpDoc with ClsDoc 2 are counted. The label
    ''' comes from the product's GE_Cat row with Cet 70 and category Cat, looked up in domain Cat,
    ''' and products without one are grouped under '(Sin Categoría)'. MntVta adds MntDctVta back
    ''' into each sale before summing. BETWEEN includes both FchDes and FchHas.
    ''' </summary>
    Public Shared Function DT_VtaDiaPrdCat(FchDes As Date, FchHas As Date, OpDoc As String, Cat As String, OrdBy As String, ByRef Ierr As Exception) As DataTable
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        Dim SQL As New StringBuilder

        Dim X As XElement =
            <SQL>
                 SELECT IsNull(NomSuc, '') NomSuc, HstPrd.FchDoc, IsNull(NomItmDom,'(Sin Categoría)') Cat, HstPrd.Prd, IsNull(HstPrd.UmPsn, '') UmPsn, DscPrd
                 , SUM(CntVta) CntVta, SUM(CntIvn) CntIvn, SUM(MntDctVta) MntDctVta, SUM(MntVta + MntDctVta) MntVta
                  FROM GE_VwHstPrd HstPrd
                  INNER JOIN GE_Prd Prd
                    ON  Prd.Prd = HstPrd.Prd
                  LEFT JOIN GE_Cia Cia
                    ON Cia.Cia = HstPrd.Cia
                  LEFT JOIN GE_Suc Suc 
                    ON Suc.Suc = HstPrd.Suc
                  LEFT JOIN GE_Cat Cat_Cat
                     ON (Cat_Cat.Cet = 70
                     AND Cat_Cat.IdEtd = Prd.Prd
                     AND Cat_Cat.Cat = @Cat)
                  LEFT JOIN GE_VwDom Dom_Cat_Cat
                     ON (Dom_Cat_Cat.Dom = @Cat
                     AND Dom_Cat_Cat.ItmDom = Cat_Cat.VlrCat)
                 WHERE FchDoc Between @FchDes AND @FchHas
                   AND Exists ( SELECT * 
                                FROM GE_ItmOpDoc ItmOpDoc
                                WHERE ItmOpDoc.ClsDoc = 2
                                  AND ItmOpDoc.OpDoc = @OpDoc
                                  AND ItmOpDoc.CodDoc = HstPrd.CodDoc)
                   --AND HstPrd.Prd In('10','21', '42')
                GROUP BY NomSuc, HstPrd.FchDoc, NomItmDom, HstPrd.Prd, HstPrd.UmPsn, DscPrd
            </SQL>

        ' OrdBy is checked before any connection opens; a rejected value returns the empty table
        ' with an ArgumentException in Ierr.
        If Not OrdByOrdn_Vld(OrdBy) Then
            Ierr = New ArgumentException("OrdBy", "OrdBy")
            Return dt
        End If

        Dim SelectCommand As String = X
        ' OrdBy is appended only after OrdByOrdn_Vld accepted it. The grouping columns come first, so
        ' the caller's order only breaks ties within a branch, day and category.
        SelectCommand += " ORDER BY NomSuc, HstPrd.FchDoc, NomItmDom, " & OrdBy

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(SelectCommand, Cnx)
                Cmd.Parameters.AddWithValue("@FchDes", FchDes)
                Cmd.Parameters.AddWithValue("@FchHas", FchHas)
                Cmd.Parameters.AddWithValue("@OpDoc", OpDoc)
                Cmd.Parameters.AddWithValue("@Cat", Cat)

                da.SelectCommand = Cmd
                Cnx.Open()
                da.Fill(dt)
            End Using
        Catch ex As Exception
            ' The log entry carries the full SQL text with the appended ORDER BY, so the failing
            ' statement can be rerun as written.
            Dim Name As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(SelectCommand & vbCrLf & vbCrLf & ex.Message, Name, ex.StackTrace)
            Ierr = ex
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Same daily sales totals as DT_VtaDiaPrdCat without the category, and grouped by branch code
    ''' as well as name.
    ''' </summary>
    Public Shared Function DT_VtaDiaPrd(FchDes As Date, FchHas As Date, OpDoc As String, OrdBy As String, ByRef Ierr As Exception) As DataTable
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        Dim SQL As New StringBuilder

        Dim X As XElement =
            <SQL>
                SELECT HstPrd.Suc, NomSuc, HstPrd.FchDoc, HstPrd.Prd, HstPrd.UmPsn, DscPrd
                 , SUM(CntVta) CntVta, SUM(CntIvn) CntIvn, SUM(MntDctVta) MntDctVta, SUM(MntVta + MntDctVta) MntVta
                  FROM GE_VwHstPrd HstPrd
                 INNER JOIN GE_Prd Prd
                    ON  Prd.Prd = HstPrd.Prd
                  LEFT JOIN GE_Cia Cia
                    ON Cia.Cia = HstPrd.Cia
                  LEFT JOIN GE_Suc Suc 
                    ON Suc.Suc = HstPrd.Suc
                 WHERE FchDoc Between @FchDes AND @FchHas
                   AND Exists ( SELECT * 
                                FROM GE_ItmOpDoc ItmOpDoc
                                WHERE ItmOpDoc.ClsDoc = 2
                                  AND ItmOpDoc.OpDoc = @OpDoc
                                  AND ItmOpDoc.CodDoc = HstPrd.CodDoc)
                   --AND HstPrd.Prd In('10', '11', '20')
                 GROUP BY HstPrd.Suc, NomSuc, HstPrd.FchDoc, HstPrd.Prd, HstPrd.UmPsn, DscPrd
            </SQL>

        If Not OrdByOrdn_Vld(OrdBy) Then
            Ierr = New ArgumentException("OrdBy", "OrdBy")
            Return dt
        End If

        Dim SelectCommand As String = X
        ' Branch code and date always lead the ordering; the validated OrdBy only orders rows
        ' within one branch and day.
        SelectCommand += " ORDER BY HstPrd.Suc, HstPrd.FchDoc, " & OrdBy

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(SelectCommand, Cnx)
                Cmd.Parameters.AddWithValue("@FchDes", FchDes)
                Cmd.Parameters.AddWithValue("@FchHas", FchHas)
                Cmd.Parameters.AddWithValue("@OpDoc", OpDoc)

                da.SelectCommand = Cmd
                Cnx.Open()
                da.Fill(dt)
            End Using
        Catch ex As Exception
            Dim Name As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(SelectCommand & vbCrLf & vbCrLf & ex.Message, Name, ex.StackTrace)
            Ierr = ex
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Accepts a comma-separated list of terms, each a column ordinal or a dotted name, optionally
    ''' followed by ASC or DESC. Example: "HstPrd.Prd DESC, 3" passes. "Prd ASC x" fails with three
    ''' parts, "a,,b" fails on the empty term, and "Prd;x" fails the name pattern. Terms are split
    ''' on whitespace before bracket checks, so "[Dsc Prd]" becomes two parts whose second is not
    ''' ASC or DESC, and it is rejected.
    ''' </summary>
    Private Shared Function OrdByOrdn_Vld(OrdBy As String) As Boolean
        If String.IsNullOrWhiteSpace(OrdBy) Then Return False
        For Each Trm As String In OrdBy.Split(","c)
            Dim Ptes = Trm.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            If Ptes.Length = 0 OrElse Ptes.Length > 2 Then Return False
            If Ptes.Length = 2 AndAlso Not (Ptes(1).Equals("ASC", StringComparison.OrdinalIgnoreCase) OrElse Ptes(1).Equals("DESC", StringComparison.OrdinalIgnoreCase)) Then Return False
            ' Any digit string passes as an ordinal; it is not checked against the select list, so
            ' an out-of-range number is rejected only by the server.
            If Regex.IsMatch(Ptes(0), "^\d+$") Then Continue For
            For Each Idt As String In Ptes(0).Split("."c)
                ' Each dotted segment must be a bracketed name without inner brackets or an
                ' identifier starting with a letter or underscore, so an empty segment as in
                ' "dbo..x" fails.
                If Not Regex.IsMatch(Idt, "^(\[[^\[\]]+\]|[A-Za-z_][A-Za-z0-9_]*)$") Then Return False
            Next
        Next
        Return True
    End Function
End Class
