Imports System.Data.SqlClient
Imports System.Globalization

Partial Public Class DMWeb

#Region "Lookup"

#Region "Lookup General"

    ''' <summary>
    ''' Builds a SELECT over a bracket-quoted table and column list. It adds one condition for each
    ''' dictionary entry and binds each ValorWhere as a parameter of the same name, then fills a
    ''' DataTable named after the table. Any exception is handed back through Ierr, and the table is
    ''' still returned, possibly empty and with no columns. Callers must therefore check Ierr
    ''' instead of the row count.
    ''' </summary>
    Public Shared Function Tbl_Lookup_Obt(ByVal NomTbl As String, ByVal Cams() As String,
                                           PmtWhr As Dictionary(Of String, OpVlrWhr), ByRef Ierr As Exception) As DataTable
        Dim SQLCams As String = ""
        Dim TblConDat As New DataTable
        Dim daConDat As New SqlDataAdapter

        Dim Qry_SQL As String
        Dim WhrSQL As String
        Dim StrWhr As String = "WHERE "

        Dim WhrPmt As String = ""

        ' An empty column array selects every column. Each given name is wrapped in brackets with
        ' any ']' doubled, so the array {"Cia", "Nom]X"} becomes "[Cia], [Nom]]X]".
        If Cams.Count = 0 Then
            SQLCams = " * "
        Else
            Dim Prfj As String = ""
            For Each cam In Cams
                SQLCams &= Prfj & "[" + cam.Replace("]", "]]") + "]"
                Prfj = ", "
            Next
        End If

        ' The trailing line break keeps the FROM clause apart from the WHERE text appended later.
        Qry_SQL = "SELECT " & SQLCams & " FROM [" & NomTbl.Replace("]", "]]") & "]" & vbCrLf

        ' Each key goes into the SQL text twice, unquoted: once as the column name and once as the
        ' parameter name. So a key must be usable both as a column and as a parameter identifier.
        ' Only the value travels as a parameter. For example, {"Cia": ("=", "01")} gives "WHERE
        ' Cia = @Cia", and a second key "Suc" with "<>" adds " AND Suc <> @Suc".
        If PmtWhr.Count > 0 Then
            For Each Pmt As String In PmtWhr.Keys
                WhrPmt &= StrWhr & Pmt & " " & PmtWhr(Pmt).Operador & " @" & Pmt
                StrWhr = " AND "
            Next
        End If

        WhrSQL = Qry_SQL & WhrPmt

        Try
            ' The Using block closes the connection even when Fill throws, and the Catch below
            ' then receives the exception.
            Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmm As New SqlClient.SqlCommand(WhrSQL, Cnx)

                ' This loop walks the same Keys as the text-building loop, so each @name
                ' placeholder gets exactly one parameter. AddWithValue takes the SQL type from the
                ' runtime type of ValorWhere.
                For Each PmtKey As String In PmtWhr.Keys
                    Cmm.Parameters.AddWithValue("@" & PmtKey, PmtWhr(PmtKey).ValorWhere)
                Next
                daConDat.SelectCommand = Cmm
                Cnx.Open()
                'Pasamos los datos encontrados al DataSet.
                daConDat.Fill(TblConDat)
                'Damos nombre a la tabla dentro del DataSet.
                TblConDat.TableName = NomTbl
            End Using
        Catch ex As Exception
            ' Ierr is only written on failure, so a value left in it by an earlier call survives a
            ' successful call.
            Ierr = ex
        End Try

        Return TblConDat
    End Function

    ''' <summary>
    ''' Unfiltered overload that uses the same column-list building and bracket quoting. No WHERE
    ''' clause is added, so every row of the table is read.
    ''' </summary>
    Public Shared Function Tbl_Lookup_Obt(ByVal NomTbl As String, ByVal Cams() As String, ByRef Ierr As Exception) As DataTable
        Dim SQLCams As String = ""
        Dim TblConDat As New DataTable
        Dim daConDat As New SqlDataAdapter
        Dim Qry_SQL As String

        If Cams.Count = 0 Then
            SQLCams = " * "
        Else
            Dim Prfj As String = ""
            For Each cam In Cams
                SQLCams &= Prfj & "[" + cam.Replace("]", "]]") + "]"
                Prfj = ", "
            Next
        End If

        Qry_SQL = "SELECT " & SQLCams & " FROM [" & NomTbl.Replace("]", "]]") & "]" & vbCrLf

        Try
            Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmm As New SqlClient.SqlCommand(Qry_SQL, Cnx)
                daConDat.SelectCommand = Cmm
                Cnx.Open()
                'Pasamos los datos encontrados al DataSet.
                daConDat.Fill(TblConDat)
                'Damos nombre a la tabla dentro del DataSet.
                TblConDat.TableName = NomTbl
            End Using
        Catch ex As Exception
            ' On failure the empty DataTable created above is returned together with the exception
            ' in Ierr.
            Ierr = ex
        End Try

        Return TblConDat
    End Function

    ''' <summary>
    ''' Returns a single value using the same WHERE construction as the filtered table lookup.
    ''' ExecuteScalar yields the first column of the first matching row, or Nothing when no row
    ''' matches. On an exception the result stays Nothing and the error goes to Ierr.
    ''' </summary>
    Public Shared Function Vlr_Lookup_Obt(ByVal NomTbl As String, ByVal Cam As String,
                                           PmtWhr As Dictionary(Of String, OpVlrWhr), ByRef Ierr As Exception) As Object

        Dim TblConDat As New DataTable
        Dim daConDat As New SqlDataAdapter

        Dim Qry_SQL As String
        Dim WhrSQL As String
        Dim StrWhr As String = "WHERE "

        Dim RspQry_SQL As Object = Nothing
        Dim WhrPmt As String = ""

        ' Only one column is selected, so the scalar returned is always that column's value.
        Qry_SQL = "SELECT [" & Cam.Replace("]", "]]") & "] FROM [" & NomTbl.Replace("]", "]]") & "]" & vbCrLf

        If PmtWhr.Count > 0 Then
            For Each Pmt As String In PmtWhr.Keys
                ' Keys are written into the text unquoted here too; with several keys they are
                ' joined by AND, and an empty dictionary leaves the query without a WHERE clause.
                WhrPmt &= StrWhr & Pmt & " " & PmtWhr(Pmt).Operador & " @" & Pmt
                StrWhr = " AND "
            Next
        End If

        WhrSQL = Qry_SQL & WhrPmt

        Try
            Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmm As New SqlClient.SqlCommand(WhrSQL, Cnx)

                For Each PmtKey As String In PmtWhr.Keys
                    Cmm.Parameters.AddWithValue("@" & PmtKey, PmtWhr(PmtKey).ValorWhere)
                Next
                daConDat.SelectCommand = Cmm
                Cnx.Open()
                ' The command runs on the connection opened just above; the adapter is not used to
                ' read the result.
                RspQry_SQL = Cmm.ExecuteScalar
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return RspQry_SQL
    End Function

#End Region

    ''' <summary>
    ''' Reads code and name pairs from GE_Lprc. A Nothing dictionary means no query runs at all, and
    ''' an empty table with no columns is returned. An empty dictionary that is not Nothing runs the
    ''' query without WHERE and returns all rows.
    ''' </summary>
    Public Shared Function Lprcs_Obt(PmtWhr As Dictionary(Of String, OpVlrWhr), ByRef Ierr As Exception) As DataTable
        Dim TblConDat As New DataTable
        Dim daConDat As New SqlDataAdapter

        Dim Qry_SQL As String
        Dim WhrSQL As String
        Dim StrWhr As String = "WHERE "

        Dim WhrPmt As String = ""

        Qry_SQL = "SELECT Lprc, NomLprc FROM GE_Lprc" & vbCrLf

        If PmtWhr IsNot Nothing Then
            For Each Pmt As String In PmtWhr.Keys
                ' The same "key operator @key" text is built as in the general lookups, starting
                ' with WHERE and joining later conditions with AND.
                WhrPmt &= StrWhr & Pmt & " " & PmtWhr(Pmt).Operador & " @" & Pmt
                StrWhr = " AND "
            Next
            WhrSQL = Qry_SQL & WhrPmt

            Try
                Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
                    Dim Cmm As New SqlClient.SqlCommand(WhrSQL, Cnx)

                    For Each PmtKey As String In PmtWhr.Keys
                        Cmm.Parameters.AddWithValue("@" & PmtKey, PmtWhr(PmtKey).ValorWhere)
                    Next
                    daConDat.SelectCommand = Cmm
                    Cnx.Open()
                    'Pasamos los datos encontrados al DataSet.
                    daConDat.Fill(TblConDat)
                    'Damos nombre a la tabla dentro del DataSet.
                    TblConDat.TableName = "GE_Lprc"
                End Using
            Catch ex As Exception
                ' The error is reported only through Ierr; the returned table keeps whatever Fill
                ' had loaded before the failure, which is usually nothing.
                Ierr = ex
            End Try
        End If

        Return TblConDat
    End Function

    ''' <summary>
    ''' Reads the items of domain '$VFT' from GE_Dom, renamed to Vfot and NomVfot, into a table
    ''' named GE_Vfot. The SQL is stored as the text of an XElement and read back with CStr. That
    ''' yields the element's text value, the literal including its line breaks and indentation.
    ''' </summary>
    Public Shared Function Vfot_Obt(ByRef Ierr As Exception) As DataTable
        Dim TblVfot As New DataTable
        Dim daConDat As New SqlDataAdapter

        Dim Qry_SQL As New XElement("SQL")
        Qry_SQL.Add("
                    SELECT ItmDom Vfot, NomItmDom NomVfot
                    FROM GE_Dom Vfot
                    WHERE Dom = '$VFT'
                ")
        Dim StrSQL As String = CStr(Qry_SQL)
        Try
            Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmm As New SqlClient.SqlCommand(StrSQL, Cnx)

                daConDat.SelectCommand = Cmm
                Cnx.Open()
                'Pasamos los datos encontrados al DataSet.
                daConDat.Fill(TblVfot)
                'Damos nombre a la tabla dentro del DataSet.
                TblVfot.TableName = "GE_Vfot"
            End Using
        Catch ex As Exception
            ' On failure the table is returned empty, with the exception in Ierr.
            Ierr = ex
        End Try

        Return TblVfot
    End Function

    ''' <summary>
    ''' Builds the product list for the given Vfot. It takes products with StPrd = 3 that have a
    ''' GE_Fot row with Cet = 70 and the requested Vfot. Price comes from dbo.Prc_Obt for the unit
    ''' marked EsBas = 1, today's date, and the given Lprc and Suc. The ORIGEN and LINEAS category
    ''' values are left-joined, so a product without them gets nulls in those columns. Rows are
    ''' ordered by description.
    ''' </summary>
    Public Shared Function DT_CtgPrd(Lprc As String, Suc As String, VFot As String, ByRef Ierr As Exception) As DataTable
        Dim daConDat As New SqlDataAdapter
        Dim TblConDat As New DataTable

        Dim Qry_SQL As New XElement("SQL")
        Qry_SQL.Add("
                SELECT Prd.Prd, Prd.DscPrd, Fot.Img
                , dbo.Prc_Obt(Prd.Prd, Um, GetDate(), @Lprc, @Suc) Prc
                , Cat_ORIGEN.VlrCat ""Origen""
                , Cat_LINEAS.VlrCat ""Lineas""
                  FROM   GE_Prd AS Prd 
                  LEFT JOIN GE_PrdxUm PrdxUm
                    ON PrdxUm.Prd = Prd.Prd
                   AND PrdxUm.EsBas = 1
                  LEFT JOIN GE_Fot AS Fot 
                    ON Fot.IdEtd = Prd.Prd 
                   AND Fot.Cet = 70
                ---- Categoria Origen
                  LEFT JOIN GE_Cat Cat_ORIGEN
                    ON  Cat_ORIGEN.Cat = 'ORIGEN'
                   AND Cat_ORIGEN.Cet = 70 
                   AND Cat_ORIGEN.IdEtd = Prd.Prd   
                ---- Categoria Línea
                  LEFT JOIN GE_Cat Cat_LINEAS
                    ON Cat_LINEAS.Cat = 'LINEAS'
                   AND Cat_LINEAS.Cet = 70 
                   AND Cat_LINEAS.IdEtd = Prd.Prd   
                 WHERE (Fot.Vfot = @Vfot) AND (Fot.IdEtd IS NOT NULL) AND Prd.StPrd = 3
                 ORDER BY Prd.DscPrd
            ")
        ' CStr on the XElement returns its text, which is the multi-line SQL literal above.
        Dim StrSQL As String = CStr(Qry_SQL)

        Try
            Using Cnx As New SqlClient.SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmm As New SqlClient.SqlCommand(StrSQL, Cnx)
                ' The three values go in as parameters; @Lprc and @Suc feed dbo.Prc_Obt and @Vfot
                ' filters the photos.
                Cmm.Parameters.AddWithValue("@Lprc", Lprc)
                Cmm.Parameters.AddWithValue("@Suc", Suc)
                Cmm.Parameters.AddWithValue("@Vfot", VFot)

                daConDat.SelectCommand = Cmm
                Cnx.Open()
                'Pasamos los datos encontrados al DataSet.
                daConDat.Fill(TblConDat)

                ' Both paths return the same table, empty or not. Returning inside the Using still
                ' disposes the connection.
                If TblConDat.Rows.Count > 0 Then
                    Return TblConDat
                End If

            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return TblConDat
    End Function

#End Region

#Region "Login"

    ''' <summary>
    ''' Busca un usuario en la BD, devuelve True si lo encuentra y se debe indicar la compania, 
    ''' su nombre y la sucursal.
    ''' </summary>
    ''' <param name="Usr">Usuario.</param>
    ''' <param name="CiaLog">Compañia.</param>
    ''' <param name="SucLog">Sucursal.</param>
    ''' <param name="Psw">Contraseña.</param>
    ''' <param name="LoginIfo">Información del login.</param>
    ''' <param name="Ierr">Error producido.</param>
    Public Shared Function EsUsrVld2(Usr As String, Psw As String, SucLog As String, CiaLog As String,
                                     ByRef LoginIfo As LoginInfo, ByRef Ierr As Exception) As Boolean
        ' Checks the company and then the branch with two scalar lookups, and stops at the first
        ' failure, setting Ierr. Only after both pass does it query GE_Usr for the lowercased
        ' user, the password as given, and StUsr = 3. On a match it builds LoginInfo from the user
        ' row and the two looked-up values and writes the elapsed time to the console.
        Dim daConDat As New SqlDataAdapter
        Dim TblConDat As New DataTable

        Dim NomCiaLog, NomSucLog, QryIfoUsr As String
        Dim Exc_Local As Exception = Nothing
        Dim Stp As New Stopwatch
        Stp.Start()

        ' The lookup selects the Cia column filtered by Cia = CiaLog. The value returned is
        ' therefore the code itself when the company exists and Nothing when it does not; the
        ' empty-string test below treats Nothing as missing.
        NomCiaLog = Vlr_Lookup_Obt("GE_Cia", "Cia", New Dictionary(Of String, OpVlrWhr) From {
                                       {"Cia",
                                            New OpVlrWhr("=", CiaLog, TipoValorWhere.Cadena)}}, Exc_Local)
        If Exc_Local IsNot Nothing Then
            Ierr = Exc_Local
            Return False
        Else
            If String.IsNullOrEmpty(NomCiaLog) Then
                Ierr = New Exception($"Compañia '{CiaLog}' no existe.")
                Return False
            End If
        End If

        ' Exc_Local is reused here and is still Nothing, because a failed first lookup has already
        ' returned.
        NomSucLog = Vlr_Lookup_Obt("GE_Suc", "Suc", New Dictionary(Of String, OpVlrWhr) From {
                                       {"Suc",
                                            New OpVlrWhr("=", SucLog, TipoValorWhere.Cadena)}}, Exc_Local)
        If Exc_Local IsNot Nothing Then
            Ierr = Exc_Local
            Return False
        Else
            If String.IsNullOrEmpty(NomSucLog) Then
                Ierr = New Exception($"Sucursal '{SucLog}' no existe.")
                Return False
            End If
        End If

        QryIfoUsr = "SELECT Usr, NomUsr FROM GE_Usr WHERE Usr = @Usr and Psw = @Psw And StUsr = 3"

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmm As New SqlClient.SqlCommand(QryIfoUsr, Cnx)
                ' Only the user name is lowercased; the password is compared exactly as passed.
                Cmm.Parameters.AddWithValue("@Usr", Usr.ToLower)
                Cmm.Parameters.AddWithValue("@Psw", Psw)
                daConDat.SelectCommand = Cmm
                Cnx.Open()
                daConDat.Fill(TblConDat)

                ' Only the first matching row is used to build LoginInfo.
                If TblConDat.Rows.Count > 0 Then
                    With TblConDat.Rows(0)
                        LoginIfo = New LoginInfo(.Item("Usr"), .Item("NomUsr"), NomCiaLog, NomSucLog, True)
                        Stp.Stop()
                        Console.WriteLine("EsUsrVld2: " + Stp.Elapsed.ToString)
                        Return True
                    End With
                Else
                    ' Wrong credentials return False with Ierr untouched. A caller can tell this
                    ' case from a database error, which returns False with Ierr set.
                    LoginIfo = Nothing
                    Return False
                End If
            End Using
        Catch ex As Exception
            ' On an exception LoginIfo keeps whatever value the caller passed in.
            Ierr = ex
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Busca un usuario en la BD, devuelve True si lo encuentra y se debe indicar la compania, 
    ''' su nombre y la sucursal.
    ''' </summary>
    ''' <param name="Usr">Usuario.</param>
    ''' <param name="CiaLog">Compañia.</param>
    ''' <param name="SucLog">Sucursal.</param>
    ''' <param name="Psw">Contraseña.</param>
    ''' <param name="LoginIfo">Información del login.</param>
    ''' <param name="Ierr">Error producido.</param>
    Public Shared Function EsUsrVld(Usr As String, Psw As String, SucLog As String, CiaLog As String,
                                    ByRef LoginIfo As LoginInfo, ByRef Ierr As Exception) As Boolean

        ' Fills three tables (Usr, Cia, Suc) of one DataSet over a single connection. It then
        ' checks company, branch and user in that order. A missing company or branch returns False
        ' with a message in Ierr, while a missing user returns False with LoginIfo set to Nothing.
        ' The LoginInfo built here carries the codes read from the tables, plus the names and
        ' password set as extra properties.
        Dim DtsConDat As New DataSet
        Dim TblConDat As New DataTable

        Dim CiaReg, NomCiaLog, SucReg, NomSucLog As String
        Dim Exc_Query As New Exception
        Dim QryIfoUsr, QryIfoCia, QryIfoSuc As String

        Dim Stp As New Stopwatch
        Stp.Start()
        QryIfoUsr = "SELECT Usr, NomUsr FROM GE_Usr WHERE Usr = @Usr and Psw = @Psw And StUsr = 3"
        QryIfoCia = "SELECT Cia, NomCia FROM GE_Cia WHERE Cia=@Cia"
        QryIfoSuc = "SELECT Suc, NomSuc FROM GE_Suc WHERE Suc=@Suc"

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmm As New SqlCommand(QryIfoUsr, Cnx)
                ' The same lowercase-user and exact-password matching is used as in EsUsrVld2.
                Cmm.Parameters.AddWithValue("@Usr", Usr.ToLower)
                Cmm.Parameters.AddWithValue("@Psw", Psw)

                Dim CmmCia As New SqlCommand(QryIfoCia, Cnx)
                CmmCia.Parameters.AddWithValue("@Cia", CiaLog)

                Dim CmmSuc As New SqlCommand(QryIfoSuc, Cnx)
                CmmSuc.Parameters.AddWithValue("@Suc", SucLog)

                Dim daUsr As New SqlDataAdapter(Cmm)
                Dim daCia As New SqlDataAdapter(CmmCia)
                Dim daSuc As New SqlDataAdapter(CmmSuc)

                ' The connection is opened once before the three Fill calls. Since it is already
                ' open, each adapter leaves it open, and all three queries reuse it.
                Cnx.Open()
                daUsr.Fill(DtsConDat, "Usr")
                daCia.Fill(DtsConDat, "Cia")
                daSuc.Fill(DtsConDat, "Suc")

                ' The company and branch are checked before the user, so their messages take
                ' priority even when the credentials are also wrong.
                TblConDat = DtsConDat.Tables("Cia")

                If TblConDat.Rows.Count > 0 Then
                    With TblConDat.Rows(0)
                        CiaReg = .Item("Cia")
                        NomCiaLog = .Item("NomCia")
                    End With
                Else
                    Ierr = New Exception($"Compañia '{CiaLog}' no existe.")
                    Return False
                End If

                TblConDat = DtsConDat.Tables("Suc")

                If TblConDat.Rows.Count > 0 Then
                    With TblConDat.Rows(0)
                        SucReg = .Item("Suc")
                        NomSucLog = .Item("NomSuc")
                    End With
                Else
                    Ierr = New Exception($"Sucursal '{SucLog}' no existe.")
                    Return False
                End If

                TblConDat = DtsConDat.Tables("Usr")

                If TblConDat.Rows.Count > 0 Then
                    With TblConDat.Rows(0)
                        ' The constructor receives the codes read from GE_Cia and GE_Suc; the
                        ' object initializer then adds the password and the two names.
                        LoginIfo = New LoginInfo(.Item("Usr"), .Item("NomUsr"), CiaReg, SucReg, True) With {
                            .Psw = Psw, .NomCiaLog = NomCiaLog, .NomSucLog = NomSucLog
                        }

                        Stp.Stop()
                        Console.WriteLine("EsUsrVld: " + Stp.Elapsed.ToString)
                        Return True
                    End With
                Else
                    LoginIfo = Nothing
                    Return False
                End If
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return False
    End Function

#End Region

#Region "Supervisor"

    ''' <summary>
    ''' Builds a stock table with one row per product and unit, plus one count column per branch
    ''' returned by DT_SucIvnAlm. Each branch column is a SUM(CASE...) over CntExs for that branch
    ''' name. The main query has no branch filter, so a product whose only positive stock is in
    ''' other branches still appears, with zeros in every column.
    ''' </summary>
    Public Shared Function DS_CslExsSuc(LstSuc As String, ByRef Ierr As Exception) As DataSet
        Dim daConDat As New SqlDataAdapter
        Dim DtsConDat As New DataSet

        Dim QryIvnAlm, DscCntSuc As String
        Dim TblSuc As New DataTable

        QryIvnAlm = ""
        DscCntSuc = ""

        TblSuc = DT_SucIvnAlm(LstSuc, Ierr)
        ' A lookup failure is logged under the current method name plus ".DT_SucHst", and Nothing
        ' is returned while the error stays in Ierr.
        If Ierr IsNot Nothing Then
            Dim StrNomMet As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog(Ierr.Message, String.Format("{0}.DT_SucHst", StrNomMet), Ierr.StackTrace)
            Return Nothing
        End If

        Try
            If TblSuc.Rows.Count > 0 Then
                Dim Pfj As String = ""
                For Each Sc As DataRow In TblSuc.Rows
                    ' A null branch name becomes "No_Suc". Single quotes are doubled for the SQL
                    ' literal and double quotes for the column alias. For example, NomSuc = Norte
                    ' produces SUM(CASE WHEN NomSuc = 'Norte' THEN CntExs ELSE 0 END) "Cnt_Norte".
                    Dim NomSuc As String = CStr(IIf(IsDBNull(Sc.Item("NomSuc")), "No_Suc", Sc.Item("NomSuc")))
                    Dim NomSucLit As String = NomSuc.Replace("'", "''")
                    Dim NomSucCol As String = NomSuc.Replace("""", """""")
                    DscCntSuc &= Pfj & $"SUM(CASE WHEN NomSuc = '{NomSucLit}' THEN CntExs ELSE 0 END) ""Cnt_{NomSucCol}"""
                    Pfj = ", "
                Next
            Else
                ' An empty branch table is reported as an error, because the SELECT would
                ' otherwise have no count columns after the trailing comma.
                Ierr = New Exception("No hay datos para las sucursales seleccionadas")
                Return Nothing
            End If

            ' The fixed columns match the GROUP BY list, and IsNull turns missing descriptions and
            ' unit names into empty strings.
            QryIvnAlm = "SELECT IvnAlm.Prd, IsNull(DscPrd,'') DscPrd, UmPsn, IsNull(NomUm,'') NomUm," & vbCrLf &
                DscCntSuc + vbCrLf

            ' NomSuc comes from the left join to GE_Suc, so stock rows whose branch has no GE_Suc
            ' row fall into no count column.
            QryIvnAlm += $"FROM GE_VwIvnAlm IvnAlm 
                           INNER JOIN GE_Prd Prd
                              ON Prd.Prd = IvnAlm.Prd
                            LEFT JOIN GE_Um Um
                              ON Um.Um = IvnAlm.UmPsn
                            LEFT JOIN GE_Suc Suc
                              ON Suc.Suc = IvnAlm.Suc
                           WHERE CntExs > 0
                           GROUP BY IvnAlm.Prd, DscPrd, UmPsn, NomUm"

            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmm As New SqlClient.SqlCommand(QryIvnAlm, Cnx)
                daConDat.SelectCommand = Cmm
                Cnx.Open()

                daConDat.Fill(DtsConDat, "IvnAlm")

                DtsConDat.Tables("IvnAlm").Columns(0).Caption = "Producto"
                DtsConDat.Tables("IvnAlm").Columns(0).Caption = "Descripción"
                DtsConDat.Tables("IvnAlm").Columns(0).Caption = "U/M"
                DtsConDat.Tables("IvnAlm").Columns(0).Caption = "Nombre U/M"
                DtsConDat.Tables("IvnAlm").Columns(0).Caption = "NORTE"
                DtsConDat.Tables("IvnAlm").Columns(0).Caption = "SUR"
                DtsConDat.Tables("IvnAlm").AcceptChanges()

                Return DtsConDat
            End Using
        Catch ex As Exception
            ' On failure the full generated query is logged with the error message, which shows
            ' the exact pivot columns that were built.
            Dim StrNomMet As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Logger.WriteToErrorLog("IvnAlm: " & vbCrLf & QryIvnAlm & vbCrLf & vbCrLf & ex.Message, StrNomMet, ex.StackTrace)
            Ierr = ex
        End Try

        Return Nothing
    End Function

#End Region

#Region "Resumen Gerencial"

    ''' <summary>
    ''' Fills five tables of one DataSet: Vtas, Cmps, CxC, CxP and Cst. Sales and purchases are
    ''' limited to FchDes through FchHas, taken from Gen.FchPrmDiaMes_Obt and Gen.FchUltDiaMes_Obt
    ''' applied to Fch. The CxC and CxP balances and the stock cost are not limited by that range.
    ''' Any failure logs all five queries and returns Nothing.
    ''' </summary>
    Public Shared Function DS_CslRsmGrcl(Fch As Date, r As RutArg, LoginIfo As LoginInfo, ByRef Ierr As Exception) As DataSet
        Dim Cult As CultureInfo = CultureInfo.InvariantCulture
        Dim daConDat As New SqlDataAdapter
        Dim dtsResult As New DataSet
        Dim StrQryMnt As String
        Dim FchDes, FchHas As Date
        FchDes = Gen.FchPrmDiaMes_Obt(Fch)
        FchHas = Gen.FchUltDiaMes_Obt(Fch)

        ' Sales are summed as MntVta + MntDctVta per year-month key and currency. Only documents
        ' whose CodDoc has a GE_ItmOpDoc row with ClsDoc = 2 and the configured sales OpDoc are
        ' counted. ORDER BY 1 DESC puts the highest key first.
        StrQryMnt = "SELECT dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2) AnoMes, MonDoc, SmbMon, SUM(MntVta + MntDctVta) Vtas 
                      FROM GE_VwHstPrd HstPrd 
                      LEFT JOIN GE_Mon Mon 
                        ON Mon.Mon = HstPrd.MonDoc
                     WHERE FchDoc Between @FchDes And @FchHas   
                       And Exists (SELECT * 
                                     FROM GE_ItmOpDoc ItmOpDoc  
                                    WHERE ItmOpDoc.ClsDoc = 2  
                                      And ItmOpDoc.OpDoc = @OpDocVta  
                                      And ItmOpDoc.CodDoc = HstPrd.CodDoc) 
                     GROUP BY dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2), MonDoc, SmbMon 
                     ORDER BY 1 DESC"

        Dim StrQryCmp As String
        ' This mirrors the sales query for purchases: MntCmp + MntDctCmp, with ClsDoc = 3 and the
        ' configured purchase OpDoc.
        StrQryCmp = "SELECT dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2) AnoMes, MonDoc, SmbMon, SUM(MntCmp + MntDctCmp) Cmps
                      FROM GE_VwHstPrd HstPrd
                      LEFT JOIN GE_Mon Mon 
                        ON Mon.Mon = HstPrd.MonDoc
                     WHERE FchDoc Between @FchDes And @FchHas  
                       AND Exists(SELECT * 
                                    FROM GE_ItmOpDoc ItmOpDoc 
                                   WHERE ItmOpDoc.ClsDoc = 3
                                     And ItmOpDoc.OpDoc = @OpDocCmp 
                                     And ItmOpDoc.CodDoc = HstPrd.CodDoc) 
                     GROUP BY dbo.Pad(Year(HstPrd.FchDoc),'0',4)+ dbo.Pad(Month(HstPrd.FchDoc), '0',2), MonDoc, SmbMon 
                     ORDER BY 1 DESC"
        Dim StrQryCxC As String
        ' Receivables are open movements with SldMov > 0, totalled per Cart and currency, with no
        ' date filter; the payables query below has the same shape over GE_VwMovCP.
        StrQryCxC = "SELECT Cart, MonDoc, SmbMon, SUM(SldMov) Sld 
                      FROM GE_VwMovCC MovCC 
                      LEFT JOIN GE_Mon Mon 
                        ON Mon.Mon = MovCC.MonDoc 
                     WHERE SldMov > 0 
                     GROUP BY Cart, MonDoc, SmbMon "
        Dim StrQryCxP As String
        StrQryCxP = "SELECT Cart, MonDoc, SmbMon, SUM(SldMov) Sld  
                      FROM GE_VwMovCP MovCP
                      LEFT JOIN GE_Mon Mon 
                        ON Mon.Mon = MovCP.MonDoc 
                     WHERE SldMov > 0 
                     GROUP BY Cart, MonDoc, SmbMon "
        Dim strFchStr As String
        Dim StrQryCst As String

        ' Fch is formatted as yyyyMMdd with the invariant culture, so the digits do not depend on
        ' the current culture. It is embedded as a literal in the cost query, while the company
        ' and cost base go in as parameters.
        strFchStr = Fch.ToString("yyyyMMdd", Cult)

        ' Values current stock as the sum of CntExs times a unit cost from dbo.Cstu_Obt. That call
        ' receives the system currency, the date, the branch, the company, the cost base, and
        ' TipTsaClt from GE_Sis, which is passed twice.
        StrQryCst = $"SELECT SUM(CntExs * Cstu) Cst 
               FROM( 
                   SELECT Suc, Prd, UmPsn, CntExs,  
                          dbo.Cstu_Obt(Prd, UmPsn, (SELECT MonSis FROM GE_Sis), '{strFchStr}', Suc, @Cia, @Cst,  
                          (SELECT TipTsaClt FROM GE_Sis),(SELECT TipTsaClt FROM GE_Sis)) Cstu 
                          FROM GE_VwIvnAlm 
                          ) IvnAlm "

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                ' One connection is opened for all five commands. The shared adapter is given a
                ' new SelectCommand each time, and the second Fill argument names the resulting
                ' table.
                Cnx.Open()

                Using Cmm As New SqlClient.SqlCommand(StrQryMnt, Cnx)
                    Cmm.Parameters.AddWithValue("@FchDes", FchDes)
                    Cmm.Parameters.AddWithValue("@FchHas", FchHas)
                    ' The sales and purchase OpDoc values and the cost base come from r.CFG rather
                    ' than from the caller's arguments.
                    Cmm.Parameters.AddWithValue("@OpDocVta", r.CFG.RsmGrcl_OpDoc_Vta)
                    daConDat.SelectCommand = Cmm
                    daConDat.Fill(dtsResult, "Vtas")
                End Using

                Using Cmm As New SqlClient.SqlCommand(StrQryCmp, Cnx)
                    Cmm.Parameters.AddWithValue("@FchDes", FchDes)
                    Cmm.Parameters.AddWithValue("@FchHas", FchHas)
                    Cmm.Parameters.AddWithValue("@OpDocCmp", r.CFG.RsmGrcl_OpDoc_Cmp)
                    daConDat.SelectCommand = Cmm
                    daConDat.Fill(dtsResult, "Cmps")
                End Using

                Using Cmm As New SqlClient.SqlCommand(StrQryCxC, Cnx)
                    daConDat.SelectCommand = Cmm
                    daConDat.Fill(dtsResult, "CxC")
                End Using

                Using Cmm As New SqlClient.SqlCommand(StrQryCxP, Cnx)
                    daConDat.SelectCommand = Cmm
                    daConDat.Fill(dtsResult, "CxP")
                End Using

                Using Cmm As New SqlClient.SqlCommand(StrQryCst, Cnx)
                    Cmm.Parameters.AddWithValue("@Cst", r.CFG.RsmGrcl_CstBas)
                    ' The company code in @Cia comes from the logged-in session's CiaLog.
                    Cmm.Parameters.AddWithValue("@Cia", LoginIfo.CiaLog)
                    daConDat.SelectCommand = Cmm
                    daConDat.Fill(dtsResult, "Cst")
                End Using
            End Using

            ' The DataSet is returned only after all five Fills succeed. An exception in any one
            ' of them discards the tables already filled.
            Return dtsResult
        Catch ex As Exception
            Dim StrNomMet As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            ' The log entry concatenates every query text, so the failing statement can be
            ' identified even though only one exception is recorded.
            Logger.WriteToErrorLog("QryVta: " & vbCrLf & StrQryMnt & "QryCmp: " & vbCrLf & StrQryCmp & "QryCxC: " & vbCrLf & StrQryCxC & "QryCxP: " & vbCrLf & StrQryCxP & "QryCst: " & vbCrLf & StrQryCst & vbCrLf & vbCrLf & ex.Message, StrNomMet, ex.StackTrace)
            Ierr = ex
        End Try

        Return Nothing
    End Function

#End Region

End Class
