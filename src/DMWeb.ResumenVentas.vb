' Runs read-only SQL Server queries and returns their results as DataSets: the top 20 CxC and CxP
' balances, daily and monthly Cmp and Vta totals, and Vta crosstabs with one column per Cia or per
' Suc. Each method that reaches its queries opens a connection from GenSQL.CnxStr_Obt and fills
' named tables into a new DataSet through a single SqlDataAdapter. When a query throws, the method
' logs the SQL text and message through Logger.WriteToErrorLog, stores the exception in the ByRef
' Ierr argument and returns Nothing. The crosstab methods first fetch the Cia or Suc names through
' DT_CiaHst or DT_SucHst, because those names become the column list of the later queries. Only
' locals are used, so no state carries over between calls.
Imports Newtonsoft.Json, Newtonsoft.Json.Serialization

Imports System.Web
Imports System.Web.Configuration
Imports System.Web.HttpContext
Imports System.Security.Cryptography

Partial Public Class DMWeb

    ''' <summary>
    ''' Returns a DataSet with one table, "CxC", holding at most 20 rows, one per Cart, MonDoc and
    ''' Clt with a positive SldMov balance. Callers detect failure by a Nothing result; Ierr is
    ''' written only on failure, so a variable reused across calls has to be cleared first.
    ''' </summary>
    Public Shared Function DS_CslRsmGrcl_CxC(r As RutArg, LoginIfo As LoginInfo, ByRef Ierr As Exception) As DataSet

        Dim DAp As New SqlClient.SqlDataAdapter
        Dim DS As New DataSet
        Dim DT As New DataTable
        Dim SQL As String

        ' The inner UNION ALL splits positive SldMov by FchVncMov against the server clock: later
        ' dates go to SldxVnc, the rest to SldVncd, and each branch puts 0 in the other column.
        ' The middle level adds both per Cart, MonDoc and Clt, so a Clt with 100 due and 50 not
        ' yet due in one MonDoc gives SldVncd 100, SldxVnc 50, TotalCxC 150. TOP 20 ranks all Cart
        ' and MonDoc groups together, so one Clt can take several rows. The LEFT JOIN keeps a Clt
        ' missing from GE_Clt, with NomClt null.
        SQL = "SELECT TOP 20 Cart, MonDoc, SmbMon, CxC.Clt, NomClt, SldVncd, SldxVnc, TotalCxC
                    FROM (
                     SELECT Cart, MonDoc, Clt, SUM(SldVncd) SldVncd, SUM(SldxVnc) SldxVnc, SUM(SldVncd + SldxVnc) TotalCxC
                      FROM (
	                    SELECT Cart, MonDoc, MovCC.Clt, 0 SldVncd, SUM(SldMov)  SldxVnc
	                      FROM GE_VwMovCC MovCC
	                     WHERE SldMov > 0 
	                       AND FchVncMov > GETDATE() 
	                     GROUP BY Cart, MonDoc, MovCC.Clt
	                     UNION ALL
	                     SELECT Cart, MonDoc, MovCC.Clt, SUM(SldMov)  SldVncd, 0 SldxVnc
	                      FROM GE_VwMovCC MovCC
	                     WHERE SldMov > 0 
	                       AND FchVncMov <= GETDATE() 
	                     GROUP BY Cart, MonDoc, MovCC.Clt
	                     )	 CxC
                      GROUP BY Cart, MonDoc, Clt
                     ) CxC
                     LEFT JOIN GE_Mon Mon
                       ON Mon.Mon = CxC.MonDoc
                     LEFT JOIN GE_Clt Clt
                       ON Clt.Clt = CxC.Clt
                    ORDER BY TotalCxC DESC"

        Try
            ' The Using closes the connection whether Fill succeeds or throws, and the Return
            ' inside it still runs that disposal before the caller gets DS.
            Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
                Cnx.Open()

                Using cmd As New SqlClient.SqlCommand(SQL, Cnx)
                    DAp.SelectCommand = cmd
                    ' The table name passed to Fill is the key callers use to read the result from
                    ' DS.Tables.
                    DAp.Fill(DS, "CxC")
                End Using


                Return DS
            End Using
        Catch ex As Exception
            Dim MethodName = Reflection.MethodBase.GetCurrentMethod().Name
            ' The full SQL text goes into the log together with the message, and GetCurrentMethod
            ' supplies this function's name as the source.
            Logger.WriteToErrorLog("QryCxC: " & vbCrLf & SQL & vbCrLf & vbCrLf & ex.Message, MethodName, ex.StackTrace)
            Ierr = ex
        End Try

        ' Reached only through the Catch, so Nothing always comes with Ierr set.
        Return Nothing
    End Function


    ''' <summary>
    ''' Same shape as DS_CslRsmGrcl_CxC over GE_VwMovCP grouped by Pvd, returning one table named
    ''' "CxP" with TotalCxP as the ranking column.
    ''' </summary>
    Public Shared Function DS_CslRsmGrcl_CxP(r As RutArg, LoginIfo As LoginInfo, ByRef Ierr As Exception) As DataSet

        Dim DAp As New SqlClient.SqlDataAdapter
        Dim DS As New DataSet
        Dim DT As New DataTable
        Dim SQL As String

        ' Unlike the CxC query, GE_Pvd is joined with INNER JOIN, so a Pvd group with no GE_Pvd
        ' row is dropped before TOP 20 ranks the rest; IsNull turns a null NomPvd into an empty
        ' string.
        SQL = "SELECT TOP 20 Cart, MonDoc, SmbMon, CxP.Pvd, IsNull(NomPvd,'') NomPvd, SldVncd, SldxVnc, TotalCxP
                    FROM (
                     SELECT Cart, MonDoc, Pvd, SUM(SldVncd) SldVncd, SUM(SldxVnc) SldxVnc, SUM(SldVncd + SldxVnc) TotalCxP
                      FROM (
	                    SELECT Cart, MonDoc, MovCP.Pvd, 0 SldVncd, SUM(SldMov)  SldxVnc
	                      FROM GE_VwMovCP MovCP
	                     WHERE SldMov > 0 
	                       AND FchVncMov > GETDATE() 
	                     GROUP BY Cart, MonDoc, MovCP.Pvd
	                     UNION ALL
	                     SELECT Cart, MonDoc, MovCP.Pvd, SUM(SldMov)  SldVncd, 0 SldxVnc
	                      FROM GE_VwMovCP MovCP
	                     WHERE SldMov > 0 
	                       AND FchVncMov <= GETDATE() 
	                     GROUP BY Cart, MonDoc, MovCP.Pvd
	                     )	 CxP
                      GROUP BY Cart, MonDoc, Pvd
                     ) CxP
                     LEFT JOIN GE_Mon Mon
                       ON Mon.Mon = CxP.MonDoc
                     INNER JOIN GE_Pvd Pvd
                       ON Pvd.Pvd = CxP.Pvd
                    ORDER BY TotalCxP DESC"

        Try
            Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
                Cnx.Open()

                Using cmd As New SqlClient.SqlCommand(SQL, Cnx)
                    DAp.SelectCommand = cmd
                    DAp.Fill(DS, "CxP")
                End Using


                Return DS
            End Using
        Catch ex As Exception
            Dim MethodName = Reflection.MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog("QryCxp: " & vbCrLf & SQL & vbCrLf & vbCrLf & ex.Message, MethodName, ex.StackTrace)
            Ierr = ex
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Declared without a return type, so callers receive the DataSet as Object and must cast it.
    ''' It fills "Dia" with one MntCmp total per FchDoc and "Mes" with one per AnoMes, both over
    ''' documents selected by r.CFG.RsmGrcl_OpDoc_Cmp.
    ''' </summary>
    Public Shared Function DS_CslRsmGrcl_Cmps(Fch As DateTime, r As RutArg, LoginIfo As LoginInfo, ByRef Ierr As Exception)

        ' Number of months the monthly window reaches back from the end of the day window.
        Dim CntMesCmp As Integer = 4
        Dim DAp As New SqlClient.SqlDataAdapter
        Dim DS As New DataSet
        Dim DT_Dia As New DataTable
        Dim DT_Mes As New DataTable
        Dim DT As New DataTable

        Dim SQLDia As String
        Dim SQLMes As String
        Dim FchDesDia As DateTime
        Dim FchHasDia As DateTime
        Dim FchDesMes As DateTime
        Dim FchHasMes As DateTime

        ' The day window comes from the two Gen helpers applied to Fch; the monthly window reuses
        ' its end.
        FchDesDia = Gen.FchPrmDiaMes_Obt(Fch)
        FchHasDia = Gen.FchUltDiaMes_Obt(Fch)
        FchHasMes = FchHasDia
        ' AddMonths moves the end back CntMesCmp calendar months before Gen.FchPrmDiaMes_Obt is
        ' applied, so an end in month 6 passes a date in month 2.
        FchDesMes = Gen.FchPrmDiaMes_Obt(FchHasMes.AddMonths(-1 * CntMesCmp))

        'Monto Compra por Dia
        SQLDia = "SELECT FchDoc, SUM(IsNull(MntCmp + MntDctCmp, 0)) MntCmp  
                      FROM GE_VwHstPrd HstPrd 
                      LEFT JOIN GE_Cia Cia     
                        ON Cia.Cia = HstPrd.Cia 
                     WHERE FchDoc Between @FchDesDia And @FchHasDia  
                       And Exists (SELECT * 
                                     FROM GE_ItmOpDoc ItmOpDoc 
                                    WHERE ItmOpDoc.ClsDoc = 3 
                                      And ItmOpDoc.OpDoc = @OpDoc 
                                      And ItmOpDoc.CodDoc = HstPrd.CodDoc) 
                     GROUP BY  HstPrd.FchDoc
                     ORDER BY  FchDoc DESC"

        'Monto Compra por Mes

        SQLMes = "SELECT dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2) AnoMes 
                        , SUM(IsNull(MntCmp + MntDctCmp, 0)) MntCmp  
                      FROM GE_VwHstPrd HstPrd 
                      LEFT JOIN GE_Cia Cia 
                        ON Cia.Cia = HstPrd.Cia 
                     WHERE FchDoc Between @FchDes And @FchHas  
                       And Exists (SELECT * 
                                     FROM GE_ItmOpDoc ItmOpDoc 
                                    WHERE ItmOpDoc.ClsDoc = 3 
                                      And ItmOpDoc.OpDoc = @OpDoc 
                                      And ItmOpDoc.CodDoc = HstPrd.CodDoc) 
                     GROUP BY  dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2)
                     ORDER BY AnoMes DESC"

        Try
            Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
                Cnx.Open()

                ' The Dia query sums MntCmp + MntDctCmp per FchDoc inside the day window, newest
                ' first. The Exists keeps only HstPrd rows whose CodDoc GE_ItmOpDoc lists under
                ' ClsDoc 3 for @OpDoc. IsNull wraps the sum of both amounts, so a row with MntCmp
                ' 100 and MntDctCmp NULL adds 0, not 100.
                Using cmd As New SqlClient.SqlCommand(SQLDia, Cnx)

                    'Lo incluyo en el Using porque lo dispose
                    cmd.Parameters.AddWithValue("@FchDesDia", FchDesDia)
                    cmd.Parameters.AddWithValue("@FchHasDia", FchHasDia)
                    ' Both queries get the same @OpDoc, so Dia and Mes are drawn from the same
                    ' document codes.
                    cmd.Parameters.AddWithValue("@OpDoc", r.CFG.RsmGrcl_OpDoc_Cmp)

                    DAp.SelectCommand = cmd
                    DAp.Fill(DS, "Dia")

                End Using

                ' The Mes query applies the same filter over the wider window and groups on
                ' AnoMes, the text dbo.Pad builds from the year and month of FchDoc; ORDER BY
                ' sorts that text descending.
                Using cmd As New SqlClient.SqlCommand(SQLMes, Cnx)

                    'Lo incluyo en el Using porque lo dispose
                    cmd.Parameters.AddWithValue("@FchDes", FchDesMes)
                    cmd.Parameters.AddWithValue("@FchHas", FchHasMes)
                    cmd.Parameters.AddWithValue("@OpDoc", r.CFG.RsmGrcl_OpDoc_Cmp)

                    ' Swapping SelectCommand on the shared adapter is what sends the second result
                    ' into "Mes" rather than "Dia".
                    DAp.SelectCommand = cmd
                    DAp.Fill(DS, "Mes")

                End Using

                ' DS now holds "Dia" and then "Mes".
                Return DS

            End Using
        Catch ex As Exception
            Dim MethodName = Reflection.MethodBase.GetCurrentMethod().Name
            ' Both statements go into one log entry because the Catch cannot tell which Fill
            ' threw.
            Logger.WriteToErrorLog("QryDia: " & vbCrLf & SQLDia & "QryMes: " & vbCrLf & SQLMes & vbCrLf & vbCrLf & ex.Message, MethodName, ex.StackTrace)
            Ierr = ex
        End Try

        ' Nothing is returned only from the failure path, after Ierr has been set.
        Return Nothing
    End Function

    ''' <summary>
    ''' Mirrors DS_CslRsmGrcl_Cmps with ClsDoc 2, MntVta + MntDctVta and r.CFG.RsmGrcl_OpDoc_Vta; it
    ''' also has no declared return type and fills tables "Dia" and "Mes" with a MntVta column.
    ''' </summary>
    Public Shared Function DS_CslRsmGrcl_Vtas(Fch As DateTime, r As RutArg, LoginIfo As LoginInfo, ByRef Ierr As Exception)

        ' Months the Mes window reaches back from the end of the day window, as CntMesCmp does for
        ' Cmp.
        Dim CntMesVta As Integer = 4
        Dim DAp As New SqlClient.SqlDataAdapter
        Dim DS As New DataSet
        Dim DT_Dia As New DataTable
        Dim DT_Mes As New DataTable
        Dim DT As New DataTable

        Dim SQLDia As String
        Dim SQLMes As String
        Dim FchDesDia As DateTime
        Dim FchHasDia As DateTime
        Dim FchDesMes As DateTime
        Dim FchHasMes As DateTime

        FchDesDia = Gen.FchPrmDiaMes_Obt(Fch)
        FchHasDia = Gen.FchUltDiaMes_Obt(Fch)
        FchHasMes = FchHasDia
        ' With CntMesVta = 4, the date passed to Gen.FchPrmDiaMes_Obt lies four calendar months
        ' before FchHasMes.
        FchDesMes = Gen.FchPrmDiaMes_Obt(FchHasMes.AddMonths(-1 * CntMesVta))

        'Monto Venta por Dia
        SQLDia = "SELECT FchDoc, SUM(IsNull(MntVta + MntDctVta, 0)) MntVta  
                      FROM GE_VwHstPrd HstPrd 
                      LEFT JOIN GE_Cia Cia     
                        ON Cia.Cia = HstPrd.Cia 
                     WHERE FchDoc Between @FchDesDia And @FchHasDia  
                       And Exists (SELECT * 
                                     FROM GE_ItmOpDoc ItmOpDoc 
                                    WHERE ItmOpDoc.ClsDoc = 2 
                                      And ItmOpDoc.OpDoc = @OpDoc 
                                      And ItmOpDoc.CodDoc = HstPrd.CodDoc) 
                     GROUP BY  HstPrd.FchDoc
                     ORDER BY  FchDoc DESC"

        'Monto Venta por Mes

        SQLMes = "SELECT dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2) AnoMes 
                        , SUM(IsNull(MntVta + MntDctVta, 0)) MntVta  
                      FROM GE_VwHstPrd HstPrd 
                      LEFT JOIN GE_Cia Cia 
                        ON Cia.Cia = HstPrd.Cia 
                     WHERE FchDoc Between @FchDes And @FchHas  
                       And Exists (SELECT * 
                                     FROM GE_ItmOpDoc ItmOpDoc 
                                    WHERE ItmOpDoc.ClsDoc = 2 
                                      And ItmOpDoc.OpDoc = @OpDoc 
                                      And ItmOpDoc.CodDoc = HstPrd.CodDoc) 
                     GROUP BY  dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2)
                     ORDER BY AnoMes DESC"

        Try
            Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
                Cnx.Open()

                ' Same NULL rule as the Cmp query: a row whose MntVta or MntDctVta is NULL adds 0
                ' to its day.
                Using cmd As New SqlClient.SqlCommand(SQLDia, Cnx)

                    'Lo incluyo en el Using porque lo dispose
                    cmd.Parameters.AddWithValue("@FchDesDia", FchDesDia)
                    cmd.Parameters.AddWithValue("@FchHasDia", FchHasDia)
                    ' The operation code comes from the caller's r.CFG, so the same Fch can yield
                    ' different totals for different configurations.
                    cmd.Parameters.AddWithValue("@OpDoc", r.CFG.RsmGrcl_OpDoc_Vta)

                    DAp.SelectCommand = cmd
                    DAp.Fill(DS, "Dia")

                End Using

                Using cmd As New SqlClient.SqlCommand(SQLMes, Cnx)

                    'Lo incluyo en el Using porque lo dispose
                    cmd.Parameters.AddWithValue("@FchDes", FchDesMes)
                    cmd.Parameters.AddWithValue("@FchHas", FchHasMes)
                    cmd.Parameters.AddWithValue("@OpDoc", r.CFG.RsmGrcl_OpDoc_Vta)

                    DAp.SelectCommand = cmd
                    ' Reuses the open connection and the same adapter; only SelectCommand and the
                    ' target table name change.
                    DAp.Fill(DS, "Mes")

                End Using

                Return DS

            End Using
        Catch ex As Exception
            Dim MethodName = Reflection.MethodBase.GetCurrentMethod().Name
            ' Logs both SQL texts together with the exception message before handing the exception
            ' back through Ierr.
            Logger.WriteToErrorLog("QryDia: " & vbCrLf & SQLDia & "QryMes: " & vbCrLf & SQLMes & vbCrLf & vbCrLf & ex.Message, MethodName, ex.StackTrace)
            Ierr = ex
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns "Dia" and "Mes" tables with columns per NomCia from DT_CiaHst. SelCntMnt "1" builds
    ''' Cnt_ columns from CntVta, "2" Mnt_ columns from MntVta, "3" both. FchDes and FchHas are
    ''' overwritten with the monthly window actually queried; their incoming values are ignored.
    ''' </summary>
    Public Shared Function DS_CslVtaCiaCrosstab(CntLap As Integer, OpDoc As String, SelCntMnt As String, ByRef FchDes As Date, ByRef FchHas As Date, LstCia As String, LoginIfo As LoginInfo, ByRef Ierr As Exception) As DataSet

        Dim DAp As New SqlClient.SqlDataAdapter
        Dim DS As New DataSet
        Dim DT_Dia As New DataTable
        Dim DT_Mes As New DataTable
        Dim DT_Cias As New DataTable
        Dim SQLCiasSel As String 'lista Cias en columnas
        Dim SQLDia As String
        Dim SQLMes As String
        Dim FchDesDia As DateTime
        Dim FchHasDia As DateTime
        Dim FchDesMes As DateTime
        Dim FchHasMes As DateTime
        Dim Fch As DateTime

        ' The window is anchored on today's date, not on a parameter, and reaches CntLap months
        ' back.
        Fch = Date.Now.Date
        FchDesDia = Gen.FchPrmDiaMes_Obt(Fch)
        FchHasDia = Gen.FchUltDiaMes_Obt(Fch)
        FchHasMes = FchHasDia
        FchDesMes = Gen.FchPrmDiaMes_Obt(FchHasMes.AddMonths(-1 * CntLap))
        ' Written back through ByRef so the caller can show the range the data covers.
        FchDes = FchDesMes
        FchHas = FchHasMes

        SQLCiasSel = ""
        Dim CtrlComa As String = ""

        ' DT_CiaHst gets the same monthly window, OpDoc, LstCia and the login user, so the column
        ' list only names Cia values it returns for that scope.
        DT_Cias = DT_CiaHst(FchDesMes, FchHasMes, OpDoc, LstCia, LoginIfo.Usr, Ierr)
        ' Ierr is ByRef and never cleared here, so a non-Nothing value passed in also ends the
        ' call at this point.
        If Ierr IsNot Nothing Then

            Dim MethodName = Reflection.MethodBase.GetCurrentMethod().Name
            ' The source is logged as this method's name plus ".DT_CiaHst" to show which step
            ' failed.
            Logger.WriteToErrorLog(Ierr.Message, String.Format("{0}.DT_CiaHst", MethodName), Ierr.StackTrace)

            Return Nothing

        End If

        ' Without rows there would be no columns to build, so an empty result is reported as an
        ' error.
        If DT_Cias.Rows.Count > 0 Then

            For Each Rw As DataRow In DT_Cias.Rows

                ' IIf evaluates both arguments, and a DBNull name becomes the text "No_Cia".
                Dim NomCia As String = IIf(IsDBNull(Rw("NomCia")), "No_Cia", Rw("NomCia"))
                ' Two escapings serve two places: doubled single quotes for the string literal in
                ' CASE, doubled double quotes for the quoted column alias. A name X'Y"Z gives
                ' literal 'X''Y"Z' and alias "Cnt_X'Y""Z".
                Dim NomCiaSql As String = NomCia.Replace("'", "''")
                Dim NomCiaCol As String = NomCia.Replace("""", """""")
                ' For SelCntMnt "3" and Cia names A and B the list becomes: SUM(CASE WHEN NomCia =
                ' 'A' THEN CntVta ELSE 0 END) "Cnt_A",SUM(CASE WHEN NomCia = 'A' THEN MntVta ELSE
                ' 0 END) "Mnt_A", then the same pair for B.
                Select Case SelCntMnt
                    Case "1"
                        SQLCiasSel += CtrlComa + String.Format("SUM(CASE WHEN NomCia = '{0}' THEN CntVta ELSE 0 END) ""Cnt_{1}""", NomCiaSql, NomCiaCol)
                    Case "2"
                        SQLCiasSel += CtrlComa + String.Format("SUM(CASE WHEN NomCia = '{0}' THEN MntVta ELSE 0 END) ""Mnt_{1}""", NomCiaSql, NomCiaCol)
                    Case "3"
                        ' The comma inside this format joins the Cnt and Mnt columns of one Cia,
                        ' since CtrlComa only separates different Cia.
                        SQLCiasSel += CtrlComa + String.Format("SUM(CASE WHEN NomCia = '{0}' THEN CntVta ELSE 0 END) ""Cnt_{1}"",", NomCiaSql, NomCiaCol)
                        SQLCiasSel += String.Format("SUM(CASE WHEN NomCia = '{0}' THEN MntVta ELSE 0 END) ""Mnt_{1}""", NomCiaSql, NomCiaCol)
                End Select

                ' CtrlComa is empty for the first Cia and ", " afterwards, so the list never
                ' starts with a comma.
                CtrlComa = ", "

            Next

        Else
            ' This path sets Ierr without writing to the error log.
            Ierr = New System.Exception("No hay datos para el rango de fecha seleccionado")
            Return Nothing
        End If

        'Monto Venta por Dia
        SQLDia = "SELECT FchDoc, "
        ' The same column list is spliced into both the Dia and the Mes query, so both tables get
        ' identical value columns.
        SQLDia += SQLCiasSel & vbCrLf
        SQLDia += " FROM( "
        ' The inner query totals CntVta and MntVta per day and name; a NULL NomCia is replaced by
        ' the Cia code in parentheses.
        SQLDia += "SELECT FchDoc, IsNull(NomCia, '('+Cia.Cia+')') NomCia, SUM(IsNull(CntVta, 0)) CntVta, SUM(IsNull(MntVta + MntDctVta, 0)) MntVta  "
        SQLDia += "From GE_VwHstPrd HstPrd "
        SQLDia += "LEFT JOIN GE_Cia Cia    "
        SQLDia += "  ON Cia.Cia = HstPrd.Cia "
        SQLDia += "WHERE FchDoc Between @FchDesDia And @FchHasDia  "
        SQLDia += "And Exists (SELECT * "
        SQLDia += "            FROM GE_ItmOpDoc ItmOpDoc "
        SQLDia += "            WHERE ItmOpDoc.ClsDoc = 2 "
        SQLDia += "              And ItmOpDoc.OpDoc = @OpDoc "
        SQLDia += "              And ItmOpDoc.CodDoc = HstPrd.CodDoc) "
        SQLDia += "GROUP BY  HstPrd.FchDoc, NomCia, Cia.Cia)  Pvt " & vbCrLf
        ' The outer GROUP BY folds one day's per-Cia rows into a single row, and each CASE sum
        ' moves one Cia's total into its column: A with MntVta 10 and B with 5 give Mnt_A 10 and
        ' Mnt_B 5; a Cia with no rows that day gets 0.
        SQLDia += "GROUP BY  FchDoc "
        SQLDia += "ORDER BY  FchDoc DESC "

        'Monto Venta por Mes

        SQLMes = "SELECT AnoMes, "
        SQLMes += SQLCiasSel & vbCrLf
        SQLMes += " FROM( "
        ' The inner query still groups per day; the outer GROUP BY on AnoMes then sums those days
        ' into one row per month.
        SQLMes += "SELECT dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2) AnoMes "
        SQLMes += ", IsNull(NomCia, '('+Cia.Cia+')') NomCia, SUM(IsNull(CntVta, 0)) CntVta, SUM(IsNull(MntVta + MntDctVta, 0)) MntVta  "
        SQLMes += "From GE_VwHstPrd HstPrd "
        SQLMes += "LEFT JOIN GE_Cia Cia "
        SQLMes += "  ON Cia.Cia = HstPrd.Cia "
        SQLMes += "WHERE FchDoc Between @FchDes And @FchHas  "
        SQLMes += "And Exists (SELECT * "
        SQLMes += "            FROM GE_ItmOpDoc ItmOpDoc "
        SQLMes += "            WHERE ItmOpDoc.ClsDoc = 2 "
        SQLMes += "              And ItmOpDoc.OpDoc = @OpDoc "
        SQLMes += "              And ItmOpDoc.CodDoc = HstPrd.CodDoc) "
        SQLMes += "GROUP BY  HstPrd.FchDoc, NomCia, Cia.Cia)  Pvt " & vbCrLf
        SQLMes += "GROUP BY  AnoMes "
        SQLMes += "ORDER BY  AnoMes DESC "

        Try
            Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)

                ' These commands are built on Cnx before it is opened; the adapter only needs the
                ' connection open by the time Fill runs.
                Dim CmdDia As New SqlClient.SqlCommand(SQLDia, Cnx)
                CmdDia.Parameters.AddWithValue("@FchDesDia", FchDesDia)
                CmdDia.Parameters.AddWithValue("@FchHasDia", FchHasDia)
                CmdDia.Parameters.AddWithValue("@OpDoc", OpDoc)

                DAp.SelectCommand = CmdDia
                ' Opening explicitly keeps the connection open across both Fills, because Fill
                ' leaves an already-open connection as it found it.
                Cnx.Open()
                DAp.Fill(DS, "Dia")

                Dim CmdMes As New SqlClient.SqlCommand(SQLMes, Cnx)
                CmdMes.Parameters.AddWithValue("@FchDes", FchDesMes)
                CmdMes.Parameters.AddWithValue("@FchHas", FchHasMes)
                CmdMes.Parameters.AddWithValue("@OpDoc", OpDoc)

                DAp.SelectCommand = CmdMes
                ' The second Fill reuses the adapter and the open connection, targeting "Mes".
                DAp.Fill(DS, "Mes")

                Return DS

            End Using
        Catch ex As Exception
            Dim MethodName = Reflection.MethodBase.GetCurrentMethod().Name
            ' Logs both generated statements, including the spliced column list, so the exact SQL
            ' that failed is recorded.
            Logger.WriteToErrorLog("QryDia: " & vbCrLf & SQLDia & "QryMes: " & vbCrLf & SQLMes & vbCrLf & vbCrLf & ex.Message, MethodName, ex.StackTrace)
            Ierr = ex
        End Try

        ' Reached only after a query throws; earlier failures return from inside the method.
        Return Nothing
    End Function

    ''' <summary>
    ''' Same flow as DS_CslVtaCiaCrosstab, but columns come from NomSuc values returned by
    ''' DT_SucHst, and no login user is passed to that lookup.
    ''' </summary>
    Public Shared Function DS_CslVtaSucCrosstab(CntLap As Integer, OpDoc As String, SelCntMnt As String, ByRef FchDes As Date, ByRef FchHas As Date, LstSuc As String, ByRef Ierr As Exception) As DataSet

        Dim DAp As New SqlClient.SqlDataAdapter
        Dim DS As New DataSet
        Dim DT_Dia As New DataTable
        Dim DT_Mes As New DataTable
        Dim DT_Sucs As New DataTable
        Dim SQLSucsSel As String 'lista Sucs en columnas
        Dim SQLDia As String
        Dim SQLMes As String
        Dim FchDesDia As DateTime
        Dim FchHasDia As DateTime
        Dim FchDesMes As DateTime
        Dim FchHasMes As DateTime
        Dim Fch As DateTime

        Fch = Date.Now.Date
        FchDesDia = Gen.FchPrmDiaMes_Obt(Fch)
        FchHasDia = Gen.FchUltDiaMes_Obt(Fch)
        FchHasMes = FchHasDia
        ' CntLap months back from the end of the current window, as in the Cia crosstab.
        FchDesMes = Gen.FchPrmDiaMes_Obt(FchHasMes.AddMonths(-1 * CntLap))
        FchDes = FchDesMes
        FchHas = FchHasMes

        SQLSucsSel = ""
        Dim CtrlComa As String = ""

        ' The Suc name list is filtered by LstSuc and the same window and OpDoc as the later
        ' queries.
        DT_Sucs = DT_SucHst(FchDesMes, FchHasMes, OpDoc, LstSuc, Ierr)
        If Ierr IsNot Nothing Then

            Dim MethodName = Reflection.MethodBase.GetCurrentMethod().Name
            ' The log source is suffixed ".DT_SucHst" to mark the failing step.
            Logger.WriteToErrorLog(Ierr.Message, String.Format("{0}.DT_SucHst", MethodName), Ierr.StackTrace)

            Return Nothing

        End If

        If DT_Sucs.Rows.Count > 0 Then

            For Each Rw As DataRow In DT_Sucs.Rows

                ' A DBNull NomSuc becomes "No_Suc" before being escaped for the literal and the
                ' alias.
                Dim NomSuc As String = IIf(IsDBNull(Rw("NomSuc")), "No_Suc", Rw("NomSuc"))
                Dim NomSucSql As String = NomSuc.Replace("'", "''")
                Dim NomSucCol As String = NomSuc.Replace("""", """""")
                Select Case SelCntMnt
                    Case "1"
                        SQLSucsSel += CtrlComa + String.Format("SUM(CASE WHEN NomSuc = '{0}' THEN CntVta ELSE 0 END) ""Cnt_{1}""", NomSucSql, NomSucCol)
                    Case "2"
                        SQLSucsSel += CtrlComa + String.Format("SUM(CASE WHEN NomSuc = '{0}' THEN MntVta ELSE 0 END) ""Mnt_{1}""", NomSucSql, NomSucCol)
                    Case "3"
                        SQLSucsSel += CtrlComa + String.Format("SUM(CASE WHEN NomSuc = '{0}' THEN CntVta ELSE 0 END) ""Cnt_{1}"",", NomSucSql, NomSucCol)
                        ' With SelCntMnt "3" each Suc contributes a Cnt_ and a Mnt_ column, joined
                        ' by the comma inside the format on the line above.
                        SQLSucsSel += String.Format("SUM(CASE WHEN NomSuc = '{0}' THEN MntVta ELSE 0 END) ""Mnt_{1}""", NomSucSql, NomSucCol)
                End Select

                CtrlComa = ", "

            Next

        Else
            ' An empty Suc list sets Ierr and returns without logging.
            Ierr = New System.Exception("No hay datos para el rango de fecha seleccionado")
            Return Nothing
        End If

        'Monto Venta por Dia
        SQLDia = "SELECT FchDoc, "
        SQLDia += SQLSucsSel & vbCrLf
        SQLDia += " FROM( "
        ' The fallback name uses HstPrd.Suc, the code from the history row itself, wrapped in
        ' parentheses.
        SQLDia += "SELECT FchDoc, IsNull(NomSuc, '('+HstPrd.Suc+')') NomSuc, SUM(IsNull(CntVta, 0)) CntVta, SUM(IsNull(MntVta + MntDctVta, 0)) MntVta  "
        SQLDia += "From GE_VwHstPrd HstPrd "
        SQLDia += "LEFT JOIN GE_Suc Suc    "
        SQLDia += "  ON Suc.Suc = HstPrd.Suc "
        SQLDia += "WHERE FchDoc Between @FchDesDia And @FchHasDia  "
        SQLDia += "And Exists (SELECT * "
        SQLDia += "            FROM GE_ItmOpDoc ItmOpDoc "
        SQLDia += "            WHERE ItmOpDoc.ClsDoc = 2 "
        SQLDia += "              And ItmOpDoc.OpDoc = @OpDoc "
        SQLDia += "              And ItmOpDoc.CodDoc = HstPrd.CodDoc) "
        ' The inner grouping includes HstPrd.Suc, so two codes sharing one NomSuc stay separate
        ' until the outer GROUP BY adds them into the same column.
        SQLDia += "GROUP BY  HstPrd.FchDoc, NomSuc, HstPrd.Suc)  Pvt " & vbCrLf
        SQLDia += "GROUP BY  FchDoc "
        SQLDia += "ORDER BY  FchDoc DESC "

        'Monto Venta por Mes

        SQLMes = "SELECT AnoMes, "
        SQLMes += SQLSucsSel & vbCrLf
        SQLMes += " FROM( "
        SQLMes += "SELECT dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2) AnoMes "
        SQLMes += ", IsNull(NomSuc, '('+HstPrd.Suc+')') NomSuc, SUM(IsNull(CntVta, 0)) CntVta, SUM(IsNull(MntVta + MntDctVta, 0)) MntVta  "
        SQLMes += "From GE_VwHstPrd HstPrd "
        SQLMes += "LEFT JOIN GE_Suc Suc "
        SQLMes += "  ON Suc.Suc = HstPrd.Suc "
        SQLMes += "WHERE FchDoc Between @FchDes And @FchHas  "
        SQLMes += "And Exists (SELECT * "
        SQLMes += "            FROM GE_ItmOpDoc ItmOpDoc "
        SQLMes += "            WHERE ItmOpDoc.ClsDoc = 2 "
        SQLMes += "              And ItmOpDoc.OpDoc = @OpDoc "
        SQLMes += "              And ItmOpDoc.CodDoc = HstPrd.CodDoc) "
        ' As in the Dia query, rows are grouped per day and Suc here; the outer GROUP BY on AnoMes
        ' sums them per month.
        SQLMes += "GROUP BY  HstPrd.FchDoc, NomSuc, HstPrd.Suc)  Pvt " & vbCrLf
        SQLMes += "GROUP BY  AnoMes "
        SQLMes += "ORDER BY  AnoMes DESC "

        Try
            Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)

                Dim CmdDia As New SqlClient.SqlCommand(SQLDia, Cnx)
                CmdDia.Parameters.AddWithValue("@FchDesDia", FchDesDia)
                CmdDia.Parameters.AddWithValue("@FchHasDia", FchHasDia)
                CmdDia.Parameters.AddWithValue("@OpDoc", OpDoc)

                DAp.SelectCommand = CmdDia
                ' Opened once here so both Fills run on the same open connection.
                Cnx.Open()
                DAp.Fill(DS, "Dia")

                Dim CmdMes As New SqlClient.SqlCommand(SQLMes, Cnx)
                CmdMes.Parameters.AddWithValue("@FchDes", FchDesMes)
                CmdMes.Parameters.AddWithValue("@FchHas", FchHasMes)
                CmdMes.Parameters.AddWithValue("@OpDoc", OpDoc)

                DAp.SelectCommand = CmdMes
                DAp.Fill(DS, "Mes")

                ' The caller gets "Dia" and "Mes", and FchDes and FchHas already hold the window
                ' used.
                Return DS

            End Using
        Catch ex As Exception
            Dim MethodName = Reflection.MethodBase.GetCurrentMethod().Name
            ' Both statements and the message are logged before the exception is handed back
            ' through Ierr.
            Logger.WriteToErrorLog("QryDia: " & vbCrLf & SQLDia & "QryMes: " & vbCrLf & SQLMes & vbCrLf & vbCrLf & ex.Message, MethodName, ex.StackTrace)
            Ierr = ex
        End Try

        Return Nothing
    End Function

End Class
