' Builds cross-tab sales reports from the product history view for one document operation, along
' with the branch lists that shape them. Each cross-tab runs in two steps. First it reads the
' values that will become columns: year-month keys, or branch names from DT_SucHst. Then it
' generates one SUM(CASE ...) column per value and wraps a grouped detail query in an outer GROUP
' BY. Both steps must share the date range, the OpDoc filter and the name fallback, or the
' generated CASE values will not match the detail rows. Errors are logged with their SQL text and
' returned through the ByRef Ierr, and some failures still return a table.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Collections.Generic
Imports System.Text
Imports System.Linq


#End Region

Partial Public Class DMWeb

#Region "Resumen Diario por Producto"

    ''' <summary>
    ''' Pivots sales by product, with one column per month in the period. The period ends at FchHas
    ''' and starts on day 1 of the month CntLap-1 months earlier. The computed start is written back
    ''' through the ByRef FchDes.
    ''' </summary>
    Public Shared Function DT_VtaDiaPrdCrossTab(ByVal FchHas As Date, ByRef FchDes As Date, ByVal CntLap As Integer, ByVal OpDoc As String,
                                               ByVal OrdBy As String, ByVal SelCntMnt As String,
                                               ByRef Ierr As Exception) As DataTable
        Dim Dt As New DataTable                 'Donde se guardara el resultado final
        Dim DAd As New SqlDataAdapter
        Dim SBSelect As New StringBuilder
        Dim ItmDom As String = ""
        Dim CPyItmDom As String = ""
        FchHas = FchHas
        ' Worked example: FchHas 15-Mar with CntLap 3 gives AddMonths(-2), which is 15-Jan, and
        ' the next step moves that back to 1-Jan. CntLap 1 keeps the month of FchHas.
        FchDes = FchHas.AddMonths(-1 * (CntLap - 1))
        Dim NumDia As Integer
        NumDia = FchDes.Day

        ' Day 15 subtracts 14 days, which lands on day 1, so the period always covers whole months
        ' from its start.
        If NumDia > 1 Then FchDes = FchDes.AddDays(-1 * (NumDia - 1))

        'Cargar las fechas a traer 
        Dim StrSQLs = <SQL>
                  SELECT dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2) AnoMes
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
                 GROUP BY dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2)
            </SQL>.Value
        ' Receives one row per distinct AnoMes key found in the range. These keys become the pivot
        ' columns, so their format must match the AnoMes expression in the detail query.
        Dim DtFchs As New DataTable
        Try
            Using SqlCnx As New SqlConnection(GenSQL.CnxStr_Obt())
                Dim SqlCmd As New SqlCommand(StrSQLs, SqlCnx)
                SqlCmd.Parameters.AddWithValue("@FchDes", FchDes)
                SqlCmd.Parameters.AddWithValue("@FchHas", FchHas)
                SqlCmd.Parameters.AddWithValue("@OpDoc", OpDoc)
                DAd.SelectCommand = SqlCmd
                SqlCnx.Open()

                DAd.Fill(DtFchs)
                If DtFchs.Rows.Count > 0 Then
                    For Each vRw As DataRow In DtFchs.Rows
                        ' AnoMes comes from the query above, not from the caller, and is placed
                        ' inside the quoted literal and the column alias.
                        Dim AnoMes As String = vRw("AnoMes")
                        ' "1" adds Cnt_ columns, "2" adds Mnt_ columns and "3" adds both for each
                        ' month. Any other value adds no column for that month.
                        Select Case SelCntMnt
                            Case "1" 'Cantidad s Monto
                                ItmDom += CPyItmDom + String.Format("SUM(CASE WHEN AnoMes = '{0}' THEN CntVta ELSE 0 END) ""Cnt_{0}""", AnoMes)
                            Case "2" 'Monto Solo
                                ItmDom += CPyItmDom + String.Format("SUM(CASE WHEN AnoMes = '{0}' THEN MntVta ELSE 0 END) ""Mnt_{0}""", AnoMes)
                            Case "3" 'Dos Tablas
                                ItmDom += CPyItmDom + String.Format("SUM(CASE WHEN AnoMes = '{0}' THEN CntVta ELSE 0 END) ""Cnt_{0}"",", AnoMes)
                                ItmDom += String.Format("SUM(CASE WHEN AnoMes = '{0}' THEN MntVta ELSE 0 END) ""Mnt_{0}""", AnoMes)
                        End Select
                        ' The separator is empty only before the first generated column, which
                        ' keeps the list free of a leading comma.
                        CPyItmDom = ", "
                    Next
                Else
                    ' No matching history means no columns can be built, so the method stops here
                    ' before running the pivot.
                    Ierr = New Exception("No hay datos para la fecha seleccionada")
                    Return Nothing
                End If

            End Using
        Catch ex As Exception
            Dim methodName As String = MethodBase.GetCurrentMethod().Name
            ' The ".AnoMes" suffix in the log tells this month-loading failure apart from the
            ' later pivot failure, which logs the bare method name.
            Logger.WriteToErrorLog(StrSQLs + vbCrLf + vbCrLf + ex.Message, String.Format("{0}.AnoMes", methodName), ex.StackTrace)
            Ierr = ex
            Return Nothing
        End Try
        'Termina cargar las fechas

        SBSelect.Append("SELECT Suc.NomSuc, dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2) AnoMes")
        SBSelect.Append(", HstPrd.Prd, HstPrd.UmPsn, DscPrd ")
        ' Amount is MntVta plus MntDctVta. If either value is NULL the sum is NULL, and IsNull
        ' then counts that row as 0.
        SBSelect.Append(", SUM(IsNull(CntVta,0)) CntVta, SUM(IsNull(MntVta + MntDctVta,0)) MntVta ")
        SBSelect.Append(" FROM GE_VwHstPrd HstPrd ")
        ' The INNER JOIN drops history rows whose product is missing from GE_Prd. The LEFT JOINs
        ' keep rows whose company or branch is missing, and those rows get a NULL NomSuc.
        SBSelect.Append("INNER JOIN GE_Prd Prd")
        SBSelect.Append("  On  Prd.Prd = HstPrd.Prd ")
        SBSelect.Append("Left JOIN GE_Cia Cia ")
        SBSelect.Append("  On Cia.Cia = HstPrd.Cia ")
        SBSelect.Append("Left JOIN GE_Suc Suc  ")
        SBSelect.Append("  On Suc.Suc = HstPrd.Suc ")
        SBSelect.Append("WHERE FchDoc Between @FchDes AND @FchHas ")
        SBSelect.Append("  And Exists ( SELECT *  ")
        SBSelect.Append("               From GE_ItmOpDoc ItmOpDoc ")
        SBSelect.Append("               WHERE ItmOpDoc.ClsDoc = 2 ")
        SBSelect.Append("               And ItmOpDoc.OpDoc = @OpDoc ")
        SBSelect.Append("               And ItmOpDoc.CodDoc = HstPrd.CodDoc) ")
        ' Detail rows are grouped by day, not by AnoMes, so one month can yield several rows. The
        ' outer SUM folds them into the month's column.
        SBSelect.Append("GROUP BY Suc.NomSuc, HstPrd.FchDoc, HstPrd.Prd, HstPrd.UmPsn, DscPrd  ")


        Dim StrSQL As String

        ' The outer query groups by branch and product only, so rows of the same product under
        ' different UmPsn add into one line. Output is ordered by branch name and then product
        ' description.
        StrSQL = String.Format("Select NomSuc, Prd, DscPrd, {0}  FROM ({1})  " +
                               "Pvt GROUP BY NomSuc, Prd, DscPrd  ORDER BY NomSuc, DscPrd ", ItmDom, SBSelect.ToString())

        Try
            Using SqlCnx As New SqlConnection(GenSQL.CnxStr_Obt())
                Dim SqlCmd As New SqlCommand(StrSQL, SqlCnx)
                DAd.SelectCommand = SqlCmd
                SqlCmd.Parameters.AddWithValue("@FchDes", FchDes)
                SqlCmd.Parameters.AddWithValue("@FchHas", FchHas)
                SqlCmd.Parameters.AddWithValue("@OpDoc", OpDoc)
                ' DAd is reused from the month query, so its SelectCommand must point at this
                ' command before Fill runs.
                DAd.SelectCommand = SqlCmd
                SqlCnx.Open()
                DAd.Fill(Dt)
            End Using

        Catch ex As Exception
            Dim methodName As String = MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(StrSQL + vbCrLf + vbCrLf + ex.Message, methodName, ex.StackTrace)
            ' On failure here Ierr is set but the method still returns Dt, which may be empty, so
            ' callers must check Ierr and not only Nothing.
            Ierr = ex
        End Try
        Return Dt
    End Function

#End Region

#Region "Resumen Diario por Sucursal"

    ''' <summary>
    ''' Pivots sales by month, category and product, with one column per branch. Columns come only
    ''' from the branches DT_SucHst returns for the same range, OpDoc and LstSuc. FchDes is used as
    ''' given, with no month alignment.
    ''' </summary>
    Public Shared Function DT_VtaPerSucCrossTab(ByVal FchHas As Date, ByVal FchDes As Date, ByVal OpDoc As String,
                                               ByVal OrdBy As String, ByVal SelCntMnt As String, ByVal LstSuc As String,
                                                ByVal Cat As String, ByRef Ierr As Exception) As DataTable
        Dim DtMstr As New DataTable             'Donde se guarda el cruce maestro de SUcES
        Dim DtSuc As New DataTable
        Dim DAd As New SqlDataAdapter
        Dim Err As Exception = Nothing
        Dim StrSQL As String
        Dim ItmDom As String = ""
        Dim CPyItmDom As String = ""
        Dim DomCat As String

        ''Cargar las Suxs de facturacion

        DtSuc = DT_SucHst(FchDes, FchHas, OpDoc, LstSuc, Ierr)
        ' Any non-Nothing Ierr after the branch lookup aborts the method with Nothing.
        If Ierr IsNot Nothing Then
            Dim methodName As String = MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(Ierr.Message, String.Format("{0}.DT_SucHst", methodName), Ierr.StackTrace)
            Return Nothing
        End If

        ' Reads the DomCat domain for category Cat from GE_DefCat. The detail query uses it to
        ' resolve category names.
        DomCat = Vlr_Lookup_Obt("GE_DefCat", "DomCat", New Dictionary(Of String, OpVlrWhr) From {{"Cat", New OpVlrWhr("=", Cat, TipoValorWhere.Cadena)}}, Err)
        If Err IsNot Nothing Then
            Ierr = Err
            Dim methodName As String = MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(Ierr.Message, String.Format("{0}.DomCat", methodName), Ierr.StackTrace)
            Return Nothing
        End If

        'Crear las Columnas para el cruce maestro
        If DtSuc.Rows.Count > 0 Then
            For Each vRw As DataRow In DtSuc.Rows
                Dim RowSuc As String = vRw("NomSuc")
                ' Single quotes are doubled for the SQL string literal and double quotes for the
                ' quoted alias. For example, a branch named Sur "B" gets the alias "Cnt_Sur
                ' ""B""".
                Dim SqlSuc As String = RowSuc.Replace("'", "''")
                Dim AliasSuc As String = RowSuc.Replace("""", """""")
                Select Case SelCntMnt
                    Case "1" 'Cantidad s Monto
                        ItmDom += CPyItmDom + String.Format("SUM(CASE WHEN NomSuc = '{0}' THEN CntVta ELSE 0 END) ""Cnt_{1}""", SqlSuc, AliasSuc)
                    Case "2" 'Monto Solo
                        ItmDom += CPyItmDom + String.Format("SUM(CASE WHEN NomSuc = '{0}' THEN MntVta ELSE 0 END) ""Mnt_{1}""", SqlSuc, AliasSuc)
                    Case "3" 'Dos Tablas
                        ItmDom += CPyItmDom + String.Format("SUM(CASE WHEN NomSuc = '{0}' THEN CntVta ELSE 0 END) ""Cnt_{1}"",", SqlSuc, AliasSuc)
                        ItmDom += String.Format("SUM(CASE WHEN NomSuc = '{0}' THEN MntVta ELSE 0 END) ""Mnt_{1}""", SqlSuc, AliasSuc)
                End Select
                CPyItmDom = ", "
            Next
        Else
            ' With no branches there are no columns to generate, so the method returns Nothing
            ' with an explanatory Ierr.
            Ierr = New Exception("No hay datos para la fecha seleccionada")
            Return Nothing
        End If
        'Termina Cargar las sedes para el Cruce

        StrSQL = "SELECT dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2) AnoMes, IsNull(NomSuc, '('+HstPrd.Suc+')') NomSuc, "
        ' NomSuc falls back to the branch code in parentheses, the same expression DT_SucHst uses,
        ' so unnamed branches still match their generated column. Categories and their names fall
        ' back to N/A.
        StrSQL += "IsNull(Cat.VlrCat, 'N/A') Cat, IsNull(NomItmDom, 'N/A') NomCat,  "
        StrSQL += "HstPrd.Prd, HstPrd.UmPsn, DscPrd , SUM(IsNull(CntVta,0)) CntVta, SUM(IsNull(MntVta + MntDctVta,0)) MntVta  "
        StrSQL += " FROM GE_VwHstPrd HstPrd "
        StrSQL += "INNER JOIN GE_Prd Prd"
        StrSQL += "  On  Prd.Prd = HstPrd.Prd "
        StrSQL += "Left JOIN GE_Cia Cia "
        StrSQL += "  On Cia.Cia = HstPrd.Cia "
        StrSQL += "Left JOIN GE_Suc Suc  "
        StrSQL += "  On Suc.Suc = HstPrd.Suc "
        StrSQL += "LEFT JOIN GE_Cat Cat "
        ' Joins the product's row in GE_Cat for category @Cat. Dom_Cat then maps its VlrCat to a
        ' display name within the @DomCat domain.
        StrSQL += "  ON (Cat.Cet=70 "
        StrSQL += " And Cat.IdEtd = Prd.Prd "
        StrSQL += " And Cat.Cat=@Cat) "
        StrSQL += "LEFT JOIN GE_VwDom Dom_Cat "
        StrSQL += "  On (Dom_Cat.Dom=@DomCat "
        StrSQL += "AND Dom_Cat.ItmDom=Cat.VlrCat) "
        ' LstSuc does not filter this query. Branches outside the list still appear in the detail
        ' but have no column, so they never reach the output.
        StrSQL += "WHERE FchDoc Between @FchDes And @FchHas "
        StrSQL += "  And Exists ( Select *  "
        StrSQL += "               From GE_ItmOpDoc ItmOpDoc "
        StrSQL += "               WHERE ItmOpDoc.ClsDoc = 2 "
        StrSQL += "               And ItmOpDoc.OpDoc = @OpDoc "
        StrSQL += "               And ItmOpDoc.CodDoc = HstPrd.CodDoc) "
        StrSQL += "GROUP BY  HstPrd.FchDoc, Suc.NomSuc, HstPrd.Suc, VlrCat, NomItmDom , HstPrd.Prd, HstPrd.UmPsn, DscPrd "

        ' Rows are one per month, category and product, with branches as columns. The AnoMes order
        ' is the string order of the generated keys.
        StrSQL = String.Format("Select AnoMes, Cat, NomCat, Prd, DscPrd, {0}  FROM ({1})  " +
                               "Pvt GROUP BY AnoMes, Cat, NomCat, Prd, DscPrd  ORDER BY AnoMes, Cat, NomCat, DscPrd ", ItmDom, StrSQL)

        Try
            Using SqlCnx As New SqlConnection(GenSQL.CnxStr_Obt())
                Dim SqlCmd As New SqlCommand(StrSQL, SqlCnx)
                DAd.SelectCommand = SqlCmd
                SqlCmd.Parameters.AddWithValue("@FchDes", FchDes)
                SqlCmd.Parameters.AddWithValue("@FchHas", FchHas)
                SqlCmd.Parameters.AddWithValue("@OpDoc", OpDoc)
                SqlCmd.Parameters.AddWithValue("@Cat", Cat)
                ' A NULL DomCat is sent as an empty string, so no domain item matches and NomCat
                ' falls back to N/A.
                SqlCmd.Parameters.AddWithValue("@DomCat", If(DomCat, ""))

                DAd.SelectCommand = SqlCmd
                SqlCnx.Open()
                DAd.Fill(DtMstr)
            End Using

        Catch ex As Exception
            Dim methodName As String = MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(StrSQL + vbCrLf + vbCrLf + ex.Message, methodName, ex.StackTrace)
            ' As in the product pivot, a failure here leaves an empty DtMstr to be returned while
            ' Ierr carries the error.
            Ierr = ex
        End Try

        Return DtMstr
    End Function

#End Region

#Region "Auxiliares Compartidos"

    ''' <summary>
    ''' Lists the branches that appear in product history and that user UsrLog may see. The list
    ''' comes from the SpfsSucAut setting in GE_UsrxCia.
    ''' </summary>
    Public Shared Function DT_Suc(ByVal UsrLog As String, ByRef Ierr As Exception) As DataTable
        Dim DAd As New SqlDataAdapter
        Dim DT As New DataTable

        ' The value '*' returns every branch with history. Any other value is expanded through
        ' dbo.Cad_Tbl and joined on its ID. If the user has several GE_UsrxCia rows, @Spf keeps
        ' the value from one of them.
        Dim StrSQLS = <SQL>
                DECLARE @Spf as varchar(1000)
                SELECT  @Spf = SpfsSucAut FROM GE_UsrxCia WHERE  Usr = @UsrLog

                IF @Spf = '*' 
	                SELECT Suc.Suc, IsNull(NomSuc, '('+Suc.Suc+')') NomSuc
	                    FROM GE_VwHstPrd HstPrd
	                    INNER JOIN GE_Suc Suc 
		                ON Suc.Suc = HstPrd.Suc
	                    GROUP BY NomSuc, Suc.Suc
                ELSE
	                SELECT Suc.Suc, IsNull(NomSuc, '('+Suc.Suc+')') NomSuc
	                    FROM GE_VwHstPrd HstPrd
	                    INNER JOIN GE_Suc Suc 
		                ON Suc.Suc = HstPrd.Suc
	                    INNER JOIN dbo.Cad_Tbl(@Spf) SucAut
	                    ON Suc.Suc = SucAut.ID
	                    GROUP BY NomSuc, Suc.Suc
            </SQL>.Value

        Try
            Using SqlCnx As New SqlConnection(GenSQL.CnxStr_Obt())
                Dim SqlCmd As New SqlCommand(StrSQLS, SqlCnx)

                SqlCmd.Parameters.AddWithValue("@UsrLog", UsrLog)
                DAd.SelectCommand = SqlCmd
                SqlCnx.Open()
                DAd.Fill(DT)
                ' Returning inside the Using still closes the connection. The final Return Nothing
                ' is reached only after an error has been logged and stored in Ierr.
                Return DT
            End Using
        Catch ex As SqlException
            Dim methodName As String = MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(StrSQLS + vbCrLf + vbCrLf + ex.Message, methodName, ex.StackTrace)
            Ierr = ex
        Catch ex As Exception
            Dim methodName As String = MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(StrSQLS + vbCrLf + vbCrLf + ex.Message, methodName, ex.StackTrace)
            Ierr = ex
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the distinct branch names found in the inventory view, optionally limited to LstSuc.
    ''' The name falls back to the branch code in parentheses.
    ''' </summary>
    Public Shared Function DT_SucIvnAlm(ByVal LstSuc As String, ByRef Ierr As Exception) As DataTable
        Dim DAd As New SqlDataAdapter
        Dim DT As New DataTable
        Dim StrSQL As String = "SELECT IsNull(NomSuc, '('+Suc.Suc+')') NomSuc " & vbCrLf
        StrSQL += " FROM GE_VwIvnAlm IvnAlm " & vbCrLf
        StrSQL += " LEFT JOIN GE_Suc Suc " & vbCrLf
        StrSQL += "   ON Suc.Suc = IvnAlm.Suc " & vbCrLf
        ' An empty or Nothing LstSuc applies no filter. Otherwise the text Gen.Str2LstSQL builds
        ' from LstSuc is placed inside the IN list. Rows with no GE_Suc match then fail the WHERE
        ' and drop out despite the LEFT JOIN.
        If Not String.IsNullOrEmpty(LstSuc) Then
            StrSQL += String.Format("  WHERE Suc.Suc In ({0}) ", Gen.Str2LstSQL(LstSuc, ","))
        End If
        ' Grouping by the code as well as the name keeps two codes that share a name as separate
        ' rows.
        StrSQL += "GROUP BY NomSuc, Suc.Suc "

        Try
            Using SqlCnx As New SqlConnection(GenSQL.CnxStr_Obt())
                Dim SqlCmd As New SqlCommand(StrSQL, SqlCnx)
                DAd.SelectCommand = SqlCmd
                SqlCnx.Open()
                DAd.Fill(DT)
                Return DT
            End Using
        Catch ex As SqlException
            Dim methodName As String = MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(StrSQL + vbCrLf + vbCrLf + ex.Message, methodName, ex.StackTrace)
            Ierr = ex
        Catch ex As Exception
            Dim methodName As String = MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(StrSQL + vbCrLf + vbCrLf + ex.Message, methodName, ex.StackTrace)
            Ierr = ex
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the branches with sales history in the date range for documents of operation OpDoc.
    ''' DT_VtaPerSucCrossTab uses these rows to generate its branch columns.
    ''' </summary>
    Public Shared Function DT_SucHst(ByVal FchDes As Date, ByVal FchHas As Date, ByVal OpDoc As String,
                                     ByVal LstSuc As String, ByRef Ierr As Exception) As DataTable
        Dim DAd As New SqlDataAdapter
        Dim DT As New DataTable
        ' This fallback expression must stay identical to the one in DT_VtaPerSucCrossTab's detail
        ' query, or unnamed branches will get columns that match no rows.
        Dim StrSQL As String = "SELECT IsNull(NomSuc, '('+HstPrd.Suc+')') NomSuc " & vbCrLf
        StrSQL += "  FROM GE_VwHstPrd HstPrd " & vbCrLf
        StrSQL += "  LEFT JOIN GE_Suc Suc " & vbCrLf
        StrSQL += "    ON Suc.Suc = HstPrd.Suc " & vbCrLf
        StrSQL += " WHERE FchDoc Between @FchDes AND @FchHas " & vbCrLf
        StrSQL += "   And Exists ( SELECT * " & vbCrLf
        StrSQL += "                FROM GE_ItmOpDoc ItmOpDoc " & vbCrLf
        StrSQL += "                WHERE ItmOpDoc.ClsDoc = 2 " & vbCrLf
        StrSQL += "                  And ItmOpDoc.OpDoc = @OpDoc " & vbCrLf
        StrSQL += "                  And ItmOpDoc.CodDoc = HstPrd.CodDoc)" & vbCrLf
        ' The optional LstSuc filter works as in DT_SucIvnAlm. Because it compares Suc.Suc,
        ' history rows with no GE_Suc match are excluded whenever a list is given.
        If Not String.IsNullOrEmpty(LstSuc) Then
            StrSQL += String.Format("  And Suc.Suc In ({0}) ", Gen.Str2LstSQL(LstSuc, ","))
        End If
        ' Results are grouped by name and code, so each row is one branch code with history in the
        ' range.
        StrSQL += "        GROUP BY NomSuc, HstPrd.Suc "

        Try
            Using SqlCnx As New SqlConnection(GenSQL.CnxStr_Obt())
                Dim SqlCmd As New SqlCommand(StrSQL, SqlCnx)
                SqlCmd.Parameters.AddWithValue("@FchDes", FchDes)
                SqlCmd.Parameters.AddWithValue("@FchHas", FchHas)
                SqlCmd.Parameters.AddWithValue("@OpDoc", OpDoc)
                DAd.SelectCommand = SqlCmd
                SqlCnx.Open()
                DAd.Fill(DT)
                Return DT
            End Using
        Catch ex As SqlException
            Dim methodName As String = MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(StrSQL + vbCrLf + vbCrLf + ex.Message, methodName, ex.StackTrace)
            Ierr = ex
        Catch ex As Exception
            Dim methodName As String = MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(StrSQL + vbCrLf + vbCrLf + ex.Message, methodName, ex.StackTrace)
            Ierr = ex
        End Try
        Return Nothing
    End Function

#End Region

End Class
