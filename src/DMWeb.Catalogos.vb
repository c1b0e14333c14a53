' Loads product catalog data from SQL Server into DataTables, plus one DataSet that pairs a
' product with its branch inventory rows. Most product readers share one path. Unless NoUsarEqu is
' True, they first pass the trimmed code to PrdxEqu_Bsc to get a base product. They then run one
' parameterized query on a connection built from GenSQL.CnxStr_Obt, which the method opens and
' disposes itself, and name the filled table. Failures come back through the ByRef Ierr instead of
' as exceptions. The company readers also log the SQL and the error through Logger. The F2 product
' lookups filter rows by the company access list, and the filtered lookup checks the caller's sort
' text with OrdBy_Vld before putting it into the SQL.
#Region "Imports"
Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Data
Imports System.Reflection
Imports System.Web.UI.Page
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports System.Web.HttpContext
Imports System.Data.Common
Imports Newtonsoft.Json

#End Region

Partial Public Class DMWeb

#Region "DS_IvnSuc"

    ''' <summary>
    ''' Returns a DataSet with table "Prd" (the product plus an EsFot flag) and table "IvnSuc" (one
    ''' row per branch that has a position unit), linked by FKPrd_IvnSuc. Errors are caught and
    ''' handed back in Ierr, and the DataSet comes back with whatever was filled before the failure.
    ''' </summary>
    Public Shared Function DS_IvnSuc(ByVal Prd As String, ByRef Ierr As Exception) As DataSet
        Dim Da As New SqlDataAdapter
        Dim Da2 As New SqlDataAdapter
        Dim Ds As New DataSet
        Dim Sql As String
        ' The LEFT JOIN keeps the product row when no GE_Fot row matches; Fot.Vfot is then NULL
        ' and EsFot is '0'. The Cet and Vfot conditions sit in the ON clause, so they narrow the
        ' photo rows and never remove the product.
        Sql = "SELECT Prd, DscPrd, LSpfUmPsn, Img" &
                          vbCrLf & ", CASE Fot.Vfot WHEN '$THN' THEN '1' ELSE '0' END EsFot" &
                          vbCrLf & "FROM GE_Prd Prd" &
                          vbCrLf & "LEFT JOIN GE_Fot Fot" &
                          vbCrLf & "  ON Fot.IdEtd = Prd.Prd" &
                          vbCrLf & " AND  Fot.Cet = 70" &
                          vbCrLf & " AND  Fot.Vfot ='$THN'" &
                          vbCrLf & "WHERE Prd.Prd =@Prd"

        ' Only rows with a UmPsn are returned. CntDisg and CntExs are worked out per row by the
        ' database functions Disg_Obt and CntExs_Obt from branch, product and that unit. NomSuc is
        ' NULL when the branch has no GE_Suc row.
        Dim SqlIvnSuc As String = "SELECT IvnSuc.Prd, IvnSuc.Suc, Suc.NomSuc, IvnSuc.CntAsg, IvnSuc.CntMin" &
                                            vbCrLf & ", IvnSuc.CntOpnd, IvnSuc.CntPpnd, IvnSuc.CntReord, IvnSuc.CntRsvg" &
                                            vbCrLf & ", IvnSuc.FchUent, IvnSuc.FchUsal, IvnSuc.CntMax, IvnSuc.UmPsn" &
                                            vbCrLf & ", dbo.Disg_Obt(IvnSuc.Suc, IvnSuc.Prd, IvnSuc.UmPsn, '') CntDisg" &
                                            vbCrLf & ", dbo.CntExs_Obt(IvnSuc.Suc, IvnSuc.Prd, IvnSuc.UmPsn) CntExs" &
                                            vbCrLf & "FROM GE_VwIvnSuc IvnSuc" &
                                            vbCrLf & "LEFT JOIN GE_Suc Suc" &
                                            vbCrLf & "  ON Suc.Suc=IvnSuc.Suc" &
                                            vbCrLf & "WHERE IvnSuc.Prd=@Prd" &
                                            vbCrLf & "AND IvnSuc.UmPsn IS NOT NULL" &
                                            vbCrLf & "ORDER BY IvnSuc.Suc"

        Try
            Dim CnxStr As String = GenSQL.CnxStr_Obt()
            Using Cnx As New SqlConnection(CnxStr)
                Cnx.Open()
                Da = New SqlDataAdapter(Sql, Cnx)
                ' A Nothing product is sent as the empty string, so the parameter always carries a
                ' value.
                Da.SelectCommand.Parameters.AddWithValue("@Prd", If(Prd, ""))
                Da2 = New SqlDataAdapter(SqlIvnSuc, Cnx)
                Da2.SelectCommand.Parameters.AddWithValue("@Prd", If(Prd, ""))
                ' Both adapters use the connection opened above. Each Fill names its table, and
                ' the relation below looks both tables up by those names.
                Da.Fill(Ds, "Prd")
                Da2.Fill(Ds, "IvnSuc")
                ' A DataRelation built this way also adds a unique constraint on Prd.Prd and a
                ' foreign key on IvnSuc.Prd when it joins the DataSet. Two cases make Add throw:
                ' branch rows exist but no product row does, or the photo join yields two product
                ' rows. The exception then lands in Ierr, and both tables come back without the
                ' relation.
                Dim relKey As New DataRelation("FKPrd_IvnSuc", Ds.Tables("Prd").Columns("Prd"), Ds.Tables("IvnSuc").Columns("Prd"))
                Ds.Relations.Add(relKey)

            End Using

        Catch ex As Exception
            Ierr = ex
        End Try
        Return Ds
    End Function

#End Region

#Region "DT_Agps"
    ''' <summary>
    ''' Returns the GE_Hoj rows of the product, or of its base product, joined to their GE_Agp
    ''' grouping, as table "GE_Agp". The result is Nothing when the base-product lookup reports an
    ''' error. Otherwise it is the table, which stays empty when the query fails and Ierr is set.
    ''' Prd must not be Nothing, because Trim runs before any Try.
    ''' </summary>
    Public Shared Function DT_Agps(ByVal Prd As String, ByVal NoUsarEqu As Boolean, ByRef Ierr As Exception)
        Dim tbl As New DataTable
        Dim Err As Exception = Nothing
        Dim Sql As New StringBuilder

        Dim PrdBsc As String
        ' With NoUsarEqu True the given code is used as is. Otherwise PrdxEqu_Bsc is handed the
        ' trimmed code with PrdBsc and Err, and only Err is checked afterwards.
        If NoUsarEqu Then  'NO se require saber el Producto Base
            PrdBsc = Prd.Trim
        Else
            PrdBsc = ""
            PrdxEqu_Bsc(Prd.Trim, PrdBsc, Err)
        End If
        ' Ierr is written only on failure. On success it keeps whatever the caller passed in, so
        ' callers should pass Nothing and test it afterwards.
        If Err IsNot Nothing Then  'Hubo un error
            Ierr = Err
            Return Nothing
        End If

        Dim Sql2 As String
        ' The Agp.Cet condition lives in the ON clause, so every GE_Hoj row of the product is
        ' kept. A row whose grouping is not defined for that entity type comes back with NULL
        ' NomAgp and NULL segment names.
        Sql2 = "SELECT IdEtd, NomAgp, Agp.Agp, NomSgm1, NomSgm2, NomSgm3, NomSgm4, NomSgm5, NomSgm6, Grp" & vbCrLf
        Sql2 &= "  FROM GE_Hoj Hoj" & vbCrLf
        Sql2 &= "  LEFT JOIN GE_Agp Agp" & vbCrLf
        Sql2 &= "    ON Agp.Agp = Hoj.Agp" & vbCrLf
        Sql2 &= "   AND Agp.Cet = @Cet" & vbCrLf
        Sql2 &= " WHERE IdEtd = @Prd"
        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql2, Cnx)
                ' AddWithValue infers the SQL type of the enum from its underlying integer type.
                Cmd.Parameters.AddWithValue("@Cet", GE_Enum.wenCet_Enum.wenCet_Prd)
                Cmd.Parameters.AddWithValue("@Prd", PrdBsc)
                Cnx.Open()
                Dim da As New SqlDataAdapter(Cmd)
                da.Fill(tbl)
                ' The name is set only after a successful Fill. A failed query leaves an unnamed,
                ' empty table.
                tbl.TableName = "GE_Agp"
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return tbl
    End Function
#End Region

#Region "DT_Alts"
    ''' <summary>
    ''' Returns the alternates of the product or its base product, each with its own unit and the
    ''' alternate's unit, as table "GE_Alts". Resolution and error handling follow DT_Agps.
    ''' </summary>
    Public Shared Function DT_Alts(ByVal Prd As String, ByVal NoUsarEqu As Boolean, ByRef Ierr As Exception) As DataTable
        Dim Tbl As New DataTable
        Dim Err As Exception = Nothing

        Dim PrdBsc As String
        If NoUsarEqu Then  'NO se require saber el Producto Base
            PrdBsc = Prd.Trim
        Else
            PrdBsc = ""
            PrdxEqu_Bsc(Prd.Trim, PrdBsc, Err)
        End If
        If Err IsNot Nothing Then  'Hubo un error
            Ierr = Err
            Return Nothing
        End If

        Dim Sql2 As String
        Sql2 = "SELECT Prd, UmPrd, Alt, UmAlt " & vbCrLf &
               "FROM GE_PrdxAlt" & vbCrLf &
               "WHERE Prd = @Prd"
        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql2, Cnx)
                Cmd.Parameters.AddWithValue("@Prd", PrdBsc)
                Cnx.Open()
                Dim da As New SqlDataAdapter(Cmd)
                da.Fill(Tbl)
                Tbl.TableName = "GE_Alts"
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return Tbl
    End Function

#End Region

#Region "DT_Cats"
    ''' <summary>
    ''' Returns the category values recorded for the product or its base product as table "GE_Cats".
    ''' Each row carries the category definition and, when available, the display name of the value.
    ''' Resolution and error handling follow DT_Agps.
    ''' </summary>
    Public Shared Function DT_Cats(ByVal Prd As String, ByVal NoUsarEqu As Boolean, ByRef Ierr As Exception) As DataTable
        Dim Tbl As New DataTable
        Dim Err As Exception = Nothing
        Dim Cet As GE_Enum.wenCet_Enum

        ' Fixing Cet to the product entity type keeps category definitions of other entity types
        ' out of the DefCat join.
        Cet = GE_Enum.wenCet_Enum.wenCet_Prd
        Dim PrdBsc As String
        If NoUsarEqu Then  'NO se require saber el Producto Base
            PrdBsc = Prd.Trim
        Else
            PrdBsc = ""
            PrdxEqu_Bsc(Prd.Trim, PrdBsc, Err)
        End If
        If Err IsNot Nothing Then  'Hubo un error
            Ierr = Err
            Return Nothing
        End If


        Dim Sql As String
        ' The "--,*" is a SQL comment that ends at the vbCrLf after it; without that line break it
        ' would swallow the FROM and everything after it. The GE_Dom join fills NomItm only when
        ' the category names a domain and the stored value is an item of it; other rows keep NULL
        ' NomItm.
        Sql = "SELECT DefCat.NomCat, DefCat.Cat, IdEtd Prd, VlrCat, NomItmDom NomItm, DomCat --,* " & vbCrLf &
              "FROM GE_Cat Itm" & vbCrLf &
              "LEFT JOIN GE_DefCat DefCat" & vbCrLf &
              "  ON DefCat.Cat = Itm.Cat" & vbCrLf &
              " AND DefCat.Cet = @Cet" & vbCrLf &
              "LEFT JOIN GE_Dom Dom" & vbCrLf &
              "  ON Dom.Dom = DefCat.DomCat" & vbCrLf &
              " AND Dom.ItmDom = Itm.VlrCat" & vbCrLf &
              "WHERE IdEtd = @Prd" & vbCrLf &
              "ORDER BY IdEtd, VlrCat"

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql, Cnx)
                Cmd.Parameters.AddWithValue("@Prd", PrdBsc)
                Cmd.Parameters.AddWithValue("@Cet", Cet)
                Cnx.Open()
                Dim da As New SqlDataAdapter(Cmd)
                da.Fill(Tbl)
                Tbl.TableName = "GE_Cats"
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return Tbl
    End Function

#End Region

#Region "DT_Cia"
    ''' <summary>
    ''' Lists the companies linked to UsrLog through GE_UsrXCia, using "(code)" as the name when
    ''' NomCia is NULL. It returns the filled table, or Nothing with Ierr set after logging the SQL
    ''' and the error.
    ''' </summary>
    Public Shared Function DT_Cia(ByVal UsrLog As String, ByRef Ierr As Exception) As DataTable
        Dim da As New SqlDataAdapter
        Dim Tbl As New DataTable
        ' The XML literal holds the SQL as text. Value returns it with its indentation and line
        ' breaks, which SQL Server ignores. Grouping on both columns folds repeated links between
        ' the user and one company into a single row.
        Dim xSql As XElement = <SQL>
                SELECT Cia.Cia, IsNull(NomCia, '('+Cia.Cia+')') NomCia
                  FROM GE_Cia Cia 
                  INNER JOIN GE_UsrXCia UsrxCia
	                ON Cia.Cia = UsrxCia.Cia
                   AND UsrxCia.Usr = @UsrLog
                 GROUP BY NomCia, Cia.Cia
            </SQL>
        Dim Sql As String = xSql.Value
        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql, Cnx)
                Cmd.Parameters.AddWithValue("@UsrLog", UsrLog)
                da.SelectCommand = Cmd
                Cnx.Open()
                da.Fill(Tbl)
                ' Returning inside the Using disposes the connection first. The final Return
                ' Nothing is reached only after one of the Catch blocks has run.
                Return Tbl
            End Using
        Catch ex As SqlException
            ' The log entry is the full SQL text, a blank line and the message, tagged with the
            ' method name read through reflection. Both Catch branches write the same entry.
            Logger.WriteToErrorLog(Sql & vbCrLf & vbCrLf &
                                   ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name, ex.StackTrace)
            Ierr = ex
        Catch ex As Exception
            Logger.WriteToErrorLog(Sql & vbCrLf & vbCrLf &
                                   ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name, ex.StackTrace)
            Ierr = ex
        End Try
        Return Nothing
    End Function

#End Region

#Region "DT_CiaHst"
    ''' <summary>
    ''' Lists the names of the user's companies that have product history documents dated between
    ''' FchDes and FchHas. A document counts only if its code is an item of operation OpDoc with
    ''' ClsDoc 2. Grouping returns each company once. Logging and return values follow DT_Cia.
    ''' </summary>
    Public Shared Function DT_CiaHst(ByVal FchDes As Date,
                                     ByVal FchHas As Date,
                                     ByVal OpDoc As String,
                                     ByVal LstCia As String,
                                     ByVal UsrLog As String,
                                     ByRef Ierr As Exception) As DataTable
        Dim da As New SqlDataAdapter
        Dim Tbl As New DataTable
        Dim Sql As String = "SELECT IsNull(NomCia, '('+Cia.Cia+')') NomCia " & vbCrLf
        Sql &= "  FROM GE_VwHstPrd HstPrd " & vbCrLf
        Sql &= "  LEFT JOIN GE_Cia Cia " & vbCrLf
        Sql &= "    ON Cia.Cia = HstPrd.Cia " & vbCrLf
        ' The INNER JOIN on GE_UsrXCia requires a company row linked to UsrLog. History rows of
        ' companies the user is not linked to therefore drop out.
        Sql &= "    INNER Join GE_UsrXCia UsrxCia" & vbCrLf
        Sql &= "       ON Cia.Cia = UsrxCia.Cia " & vbCrLf
        Sql &= "      And UsrxCia.Usr = @UsrLog" & vbCrLf
        ' BETWEEN includes both ends. If FchDoc holds a time of day, a document later than FchHas
        ' on its last day falls outside the range.
        Sql &= " WHERE FchDoc Between @FchDes AND @FchHas " & vbCrLf
        Sql &= "   And Exists ( SELECT * " & vbCrLf
        Sql &= "                FROM GE_ItmOpDoc ItmOpDoc " & vbCrLf
        Sql &= "                WHERE ItmOpDoc.ClsDoc = 2 " & vbCrLf
        Sql &= "                  And ItmOpDoc.OpDoc = @OpDoc " & vbCrLf
        Sql &= "                  And ItmOpDoc.CodDoc = HstPrd.CodDoc)" & vbCrLf
        Sql &= "        GROUP BY NomCia, Cia.Cia "

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql, Cnx)
                Cmd.Parameters.AddWithValue("@FchDes", FchDes)
                Cmd.Parameters.AddWithValue("@FchHas", FchHas)
                Cmd.Parameters.AddWithValue("@OpDoc", OpDoc)
                Cmd.Parameters.AddWithValue("@UsrLog", UsrLog)
                da.SelectCommand = Cmd
                Cnx.Open()
                da.Fill(Tbl)
                Return Tbl
            End Using
        Catch ex As SqlException
            Logger.WriteToErrorLog(Sql & vbCrLf & vbCrLf &
                                   ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name, ex.StackTrace)
            Ierr = ex
        Catch ex As Exception
            Logger.WriteToErrorLog(Sql & vbCrLf & vbCrLf &
                                   ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name, ex.StackTrace)
            Ierr = ex
        End Try
        Return Nothing
    End Function

#End Region

#Region "DT_Ccmps"
    ''' <summary>Datatable de Ccmps</summary>
    ''' <param name="Prd">Producto</param>
    ''' <param name="FchDes">Fecha Desde para la consulta </param>
    ''' <param name="FchHas">Fecha Hasta para la consulta</param>
    ''' <param name="LTipCcmp">Lista con los Tipos a Considerar</param>
    ''' <param name="NoUsarEqu">Indica Si NO se Debe Considerar un Equs del Producto</param>
    ''' <param name="Ierr">Retorna el Error</param>
    ''' <returns>Datatble con el Historico de Cmps</returns>
    ''' <remarks>Si NoUsarEqu="S" NO se Verifica si viene un Equs del Producto</remarks>
    Public Shared Function DT_Ccmps(ByVal Prd As String, ByVal FchDes As String, ByVal FchHas As String,
                                ByVal LTipCcmp As String(), ByVal NoUsarEqu As Boolean,
                                ByRef Ierr As Exception) As DataTable
        Dim Tbl As New DataTable
        Dim Err As Exception = Nothing
        Dim LTipCcmpX As String = ""
        Dim PrmTip As New List(Of String)
        Dim PrdBsc As String
        ' With NoUsarEqu True the trimmed code is used as is. Otherwise PrdxEqu_Bsc is asked for
        ' the base product, and any Err ends the method with Nothing.
        If NoUsarEqu Then  'NO se require saber el Producto Base
            PrdBsc = Prd.Trim
        Else
            PrdBsc = ""
            PrdxEqu_Bsc(Prd.Trim, PrdBsc, Err)
        End If
        If Err IsNot Nothing Then  'Hubo un error
            Ierr = Err
            Return Nothing
        End If

        'Verifica la Lista de los Cmps
        If LTipCcmp IsNot Nothing Then
            Dim StrBuilText As New StringBuilder
            Dim Separdor As String = ""
            ' Blank entries are skipped without using up an index, so the placeholder numbers stay
            ' contiguous. For example, {"A", " ", " B"} gives the text " @Tip0,  @Tip1" and PrmTip
            ' {"A", "B"}. A Nothing entry would throw at Trim, outside the Try.
            For I As Integer = 0 To LTipCcmp.Length - 1
                If LTipCcmp(I).Trim = "" Then Continue For
                ' PrmTip.Count is read before the Add, so it equals the position this value will
                ' take in PrmTip. That keeps each @TipN paired with PrmTip(N).
                StrBuilText.AppendFormat("{0} @Tip{1}", Separdor, PrmTip.Count)
                PrmTip.Add(LTipCcmp(I).Trim)
                Separdor = ", "
            Next
            LTipCcmpX = StrBuilText.ToString
        End If
        ' A Nothing list and a list of only blanks both end here as "NULL".
        If LTipCcmpX = "" Then LTipCcmpX = "NULL"

        Dim Sql As String
        ' {0} receives the placeholder list, or NULL when no type is non-blank, so that no row
        ' matches. @Prd is varchar(20), so a
        ' longer base code is cut to 20 characters on SET. The server converts the date texts to
        ' datetime, so how they are read follows the session's date format unless they come in an
        ' unambiguous form such as yyyyMMdd. CnsMdf breaks ties within the same FchCcmp in the
        ' newest-first order.
        Sql = String.Format("DECLARE @Prd  varchar(20) " & vbCrLf &
                            "    SET @Prd=@PrdBsc" & vbCrLf &
                            "DECLARE @FchDes  datetime" & vbCrLf &
                            "    SET @FchDes=@FchDesTxt" & vbCrLf &
                            "DECLARE @FchHas  datetime" & vbCrLf &
                            "    SET @FchHas=@FchHasTxt" & vbCrLf &
                            "SELECT Ccmp.Cia, Ccmp.Suc, Prd.Prd, DscPrd, Ccmp.TipCcmp" & vbCrLf &
                            ", Ccmp.FchCcmp, Ccmp.Ccmp, Ccmp.CcmpOri, Ccmp.CcmpRef, Ccmp.CntCmp" & vbCrLf &
                            ", Ccmp.IdFte, Ccmp.MonOri, Ccmp.MonSuc, Ccmp.TsaLiq, Ccmp.TsaRef, Ccmp.UmBas, Pvd.Pvd, NomPvd" & vbCrLf &
                            "FROM GE_VwCcmp Ccmp" & vbCrLf &
                            "LEFT JOIN GE_Prd Prd" & vbCrLf &
                            "   ON Prd.Prd = Ccmp.Prd" & vbCrLf &
                            "LEFT JOIN GE_VwEncPFA EncPFA" & vbCrLf &
                            "   ON EncPFA.IdDoc=Ccmp.IdFte" & vbCrLf &
                            "LEFT JOIN GE_Pvd Pvd" & vbCrLf &
                            "   ON Pvd.Pvd = EncPFA.Pvd" & vbCrLf &
                            "WHERE Ccmp.Prd=@Prd" & vbCrLf &
                            "   AND Ccmp.FchCcmp BETWEEN @FchDes AND @FchHas" & vbCrLf &
                            " AND TipCcmp IN ({0})" & vbCrLf &
                            "ORDER BY FchCcmp DESC, Ccmp.CnsMdf DESC", LTipCcmpX)
        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql, Cnx)
                Cmd.Parameters.AddWithValue("@PrdBsc", PrdBsc)
                ' Nothing dates are sent as "". The server turns '' into its base datetime value,
                ' which moves the range bound to that value instead of raising an error.
                Cmd.Parameters.AddWithValue("@FchDesTxt", If(FchDes, ""))
                Cmd.Parameters.AddWithValue("@FchHasTxt", If(FchHas, ""))
                ' Binds each @TipN placeholder to its value, in the same order the list text was
                ' built.
                For I As Integer = 0 To PrmTip.Count - 1
                    Cmd.Parameters.AddWithValue("@Tip" & I, PrmTip(I))
                Next
                Cnx.Open()
                Dim da As New SqlDataAdapter(Cmd)
                da.Fill(Tbl)
                Tbl.TableName = "GE_Ccmps"
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try
        Return Tbl
    End Function

#End Region

#Region "DT_Cdus"
    ''' <summary>
    ''' Returns one row per custom-field definition of the product entity type, with the product's
    ''' value VlrA where one exists, as table "GE_Cdus". Resolution and error handling follow
    ''' DT_Agps.
    ''' </summary>
    Public Shared Function DT_Cdus(ByVal Prd As String, ByVal NoUsarEqu As Boolean, ByRef Ierr As Exception) As DataTable
        Dim Tbl As New DataTable
        Dim Err As Exception = Nothing
        Dim Cet As GE_Enum.wenCet_Enum

        Cet = GE_Enum.wenCet_Enum.wenCet_Prd
        Dim PrdBsc As String
        If NoUsarEqu Then  'NO se require saber el Producto Base
            PrdBsc = Prd.Trim
        Else
            PrdBsc = ""
            PrdxEqu_Bsc(Prd.Trim, PrdBsc, Err)
        End If
        If Err IsNot Nothing Then  'Hubo un error
            Ierr = Err
            Return Nothing
        End If


        Dim Sql As String
        ' The product filter sits in the ON clause, not in WHERE. Definitions with no value for
        ' this product therefore still appear, with NULL IdEtd and VlrA; moving the filter to
        ' WHERE would drop them.
        Sql = "SELECT DefCdu.Cdu, NomCdu, IdEtd, VlrA" & vbCrLf &
              "FROM GE_DefCdu DefCdu" & vbCrLf &
              "LEFT JOIN GE_Cdu Cdu" & vbCrLf &
              "  ON Cdu.Cdu = DefCdu.Cdu" & vbCrLf &
              " AND Cdu.Cet = DefCdu.Cet" & vbCrLf &
              " AND Cdu.IdEtd = @Prd " & vbCrLf &
              "WHERE DefCdu.Cet = @Cet"

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql, Cnx)
                Cmd.Parameters.AddWithValue("@Prd", PrdBsc)
                Cmd.Parameters.AddWithValue("@Cet", Cet)
                Cnx.Open()
                Dim da As New SqlDataAdapter(Cmd)
                da.Fill(Tbl)
                Tbl.TableName = "GE_Cdus"
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return Tbl
    End Function

#End Region

#Region "DT_Cmus"
    ''' <summary>
    ''' Same shape as DT_Cats, over GE_Cmu and GE_DefCmu. It returns the product's values with their
    ''' definition and domain item name, as table "GE_Cmus".
    ''' </summary>
    Public Shared Function DT_Cmus(ByVal Prd As String, ByVal NoUsarEqu As Boolean, ByRef Ierr As Exception) As DataTable
        Dim Tbl As New DataTable
        Dim Err As Exception = Nothing
        Dim Cet As GE_Enum.wenCet_Enum

        Cet = GE_Enum.wenCet_Enum.wenCet_Prd
        Dim PrdBsc As String
        If NoUsarEqu Then  'NO se require saber el Producto Base
            PrdBsc = Prd.Trim
        Else
            PrdBsc = ""
            PrdxEqu_Bsc(Prd.Trim, PrdBsc, Err)
        End If
        If Err IsNot Nothing Then  'Hubo un error
            Ierr = Err
            Return Nothing
        End If


        Dim Sql As String
        ' Every row has IdEtd equal to @Prd, so the rows are in effect ordered by VlrCmu alone.
        ' NomItm is NULL unless DomCmu names a domain that holds the value.
        Sql = "SELECT DefCmu.NomCmu, DefCmu.Cmu, IdEtd Prd, VlrCmu, NomItmDom NomItm, DomCmu " & vbCrLf &
              "FROM GE_Cmu Itm" & vbCrLf &
              "LEFT JOIN GE_DefCmu DefCmu" & vbCrLf &
              "  ON DefCmu.Cmu = Itm.Cmu" & vbCrLf &
              " AND DefCmu.Cet = @Cet" & vbCrLf &
              "LEFT JOIN GE_Dom Dom" & vbCrLf &
              "  ON Dom.Dom = DefCmu.DomCmu" & vbCrLf &
              " AND Dom.ItmDom = Itm.VlrCmu" & vbCrLf &
              "WHERE IdEtd = @Prd" & vbCrLf &
              "ORDER BY IdEtd, VlrCmu"

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql, Cnx)
                Cmd.Parameters.AddWithValue("@Prd", PrdBsc)
                Cmd.Parameters.AddWithValue("@Cet", Cet)
                Cnx.Open()
                Dim da As New SqlDataAdapter(Cmd)
                da.Fill(Tbl)
                Tbl.TableName = "GE_Cmus"
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return Tbl
    End Function

#End Region
#Region "Disg"
    ''' <summary>
    ''' Returns a one-row, one-column table "GE_Disg" whose Disg column is what the database
    ''' function Disg_Obt gives for the branch, the resolved product and the unit, with '' as the
    ''' fourth argument. Resolution and error handling follow DT_Agps.
    ''' </summary>
    Public Shared Function DT_DisgObt(ByVal Suc As String, ByVal Prd As String, ByVal UmPsn As String, ByVal NoUsarEqu As Boolean, ByRef Ierr As Exception) As DataTable
        Dim Tbl As New DataTable
        Dim Err As Exception = Nothing

        Dim PrdBsc As String
        If NoUsarEqu Then  'NO se require saber el Producto Base
            PrdBsc = Prd.Trim
        Else
            PrdBsc = ""
            PrdxEqu_Bsc(Prd.Trim, PrdBsc, Err)
        End If
        If Err IsNot Nothing Then  'Hubo un error
            Ierr = Err
            Return Nothing
        End If

        Dim Sql As String
        Sql = "SELECT dbo.Disg_Obt(@Suc, @Prd, @UmPsn, '') Disg"
        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql, Cnx)
                ' Nothing arguments are sent as "", so every parameter carries a value.
                Cmd.Parameters.AddWithValue("@Suc", If(Suc, ""))
                Cmd.Parameters.AddWithValue("@Prd", If(PrdBsc, ""))
                Cmd.Parameters.AddWithValue("@UmPsn", If(UmPsn, ""))
                Cnx.Open()
                Dim da As New SqlDataAdapter(Cmd)
                da.Fill(Tbl)
                Tbl.TableName = "GE_Disg"
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return Tbl
    End Function

#End Region

#Region "DT_DscEtds"

    ''' <summary>Datatable de Descripciones Adicionales</summary>
    ''' <param name="Prd">Producto</param>
    ''' <param name="NoUsarEqu">Indica Si NO se Debe Considerar un Equs del Producto</param>
    ''' <param name="Ierr">Retorna el Error</param>
    ''' <returns></returns>
    ''' <remarks>Si NoUsarEqu="S" NO se Verifica si se debe Usar un Equs del Producto</remarks>
    Public Shared Function DT_DscEtds(ByVal Prd As String,
                                  ByVal NoUsarEqu As Boolean,
                                  ByRef Ierr As Exception) As DataTable
        Dim Tbl As New DataTable
        Dim Err As Exception = Nothing
        Dim Cet As GE_Enum.wenCet_Enum

        Cet = GE_Enum.wenCet_Enum.wenCet_Prd
        Dim PrdBsc As String
        If NoUsarEqu Then  'NO se require saber el Producto Base
            PrdBsc = Prd.Trim
        Else
            PrdBsc = ""
            PrdxEqu_Bsc(Prd.Trim, PrdBsc, Err)
        End If
        If Err IsNot Nothing Then  'Hubo un error
            Ierr = Err
            Return Nothing
        End If


        Dim Sql As String
        ' Each description row of the product comes with its type name from GE_DefDscEtd. The name
        ' is NULL when the description type has no definition row.
        Sql = "SELECT DscEtd.TipDsc, NomDscEtd, DscEtd.IdEtd, DscEtd.IdmDsc, TxtDsc " & vbCrLf &
              "FROM GE_DscEtd DscEtd" & vbCrLf &
              "LEFT JOIN GE_DefDscEtd Def" & vbCrLf &
              "  ON Def.TipDsc = DscEtd.TipDsc" & vbCrLf &
              "WHERE DscEtd.IdEtd = @Prd"

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql, Cnx)
                Cmd.Parameters.AddWithValue("@Prd", PrdBsc)
                Cmd.Parameters.AddWithValue("@Cet", Cet)
                Cnx.Open()
                Dim da As New SqlDataAdapter(Cmd)
                da.Fill(Tbl)
                Tbl.TableName = "GE_DscEts"
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return Tbl
    End Function

#End Region

#Region "DT_Equs"

    ''' <summary>Datatable de Equivalencias del Producto</summary>
    ''' <param name="Prd">Producto</param>
    ''' <param name="Ierr">Retorna el Error</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DT_Equs(ByVal Prd As String,
                                   ByRef Ierr As Exception) As DataTable
        Dim Tbl As New DataTable


        Dim Sql As String
        ' The table variable gathers code and name pairs from three sources under type codes 2, 3
        ' and 4, so one LEFT JOIN on (TipOri, Ori) can fill NomOri. Types 1 and 5 have no source
        ' and always get a NULL NomOri, and a type outside 1 to 5 gets a NULL label. The explicit
        ' COLLATE makes the join compare with that collation and not with tempdb's default.
        Sql = "DECLARE @TblOri TABLE  (" & vbCrLf &
                            "   TipOri  Int" & vbCrLf &
                            " , Ori     varchar(60) COLLATE SQL_Latin1_General_CP1_CI_AS" & vbCrLf &
                            " , NomOri  varchar(60) COLLATE SQL_Latin1_General_CP1_CI_AS)" & vbCrLf &
                            "INSERT INTO @TblOri " & vbCrLf &
                            "SELECT 2, Clt, NomClt" & vbCrLf &
                            "FROM GE_Clt" & vbCrLf &
                            "INSERT INTO @TblOri " & vbCrLf &
                            "SELECT 3, Pvd, NomPvd" & vbCrLf &
                            "FROM GE_Pvd" & vbCrLf &
                            "INSERT INTO @TblOri" & vbCrLf &
                            "SELECT 4, ItmDom, NomItmDom" & vbCrLf &
                            "FROM GE_Dom" & vbCrLf &
                            "WHERE Dom = '$FBR'" & vbCrLf &
                            "SELECT Prd, UmPrd, Equ, Equ.Ori, NomOri" & vbCrLf &
                            ", CASE Equ.TipOri" & vbCrLf &
                            "  WHEN 1 THEN 'Misc'" & vbCrLf &
                            "  WHEN 2 THEN 'Cliente'" & vbCrLf &
                            "  WHEN 3 THEN 'Proveedor'" & vbCrLf &
                            "  WHEN 4 THEN 'Fabricante'" & vbCrLf &
                            "  WHEN 5 THEN 'Plu' END TipOri" & vbCrLf &
                            "FROM GE_PrdxEqu Equ" & vbCrLf &
                            "LEFT JOIN @TblOri Ori" & vbCrLf &
                            "  ON Ori.TipOri = Equ.TipOri" & vbCrLf &
                            " AND Ori.Ori = Equ.Ori" & vbCrLf &
                            "WHERE Prd = @Prd" & vbCrLf &
                            " ORDER BY Equ, TipOri"

        Try
            Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
                Dim Cmd As New SqlCommand(Sql, Cnx)
                ' Prd is used as given here: it is neither trimmed nor resolved to a base product,
                ' and Nothing becomes "".
                Cmd.Parameters.AddWithValue("@Prd", If(Prd, ""))
                Cnx.Open()
                Dim da As New SqlDataAdapter(Cmd)
                da.Fill(Tbl)
                Tbl.TableName = "GE_Equs"
            End Using
        Catch ex As Exception
            Ierr = ex
        End Try

        Return Tbl
    End Function

#End Region

#Region "DT_F2"
    ''' <summary>Datatable de la Ayuda F2 de Productos</summary>
    ''' <param name="CiaLog">Compaña del Usr Loggeado</param>
    ''' <param name="Ierr">Retorna el Error</param>
    ''' <returns>Datatatable</returns>
    ''' <remarks>Considera los Accesos por Compaña</remarks>
    Public Shared Function DT_F2(ByVal CiaLog As String, ByRef Ierr As Exception) As DataTable
        Dim Tbl As New DataTable
        Dim sql As String
        ' The access check is a substring match on LCiaAut, with '*' granting every company. An
        ' empty CiaLog makes the pattern '%%', which matches any non-NULL LCiaAut, and a product
        ' with NULL LCiaAut never matches.
        sql = "SELECT Prd, DscPrd   FROM GE_Prd Prd " &
        " WHERE (Prd.LCiaAut LIKE '%' + @CiaLog + '%' OR Prd.LCiaAut ='*')"
        ' The Try sits inside the Using, so only Open and Fill errors go to Ierr and return
        ' Nothing. Building the connection or the command happens before the Try.
        Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim Cmd As New SqlCommand(sql, Cnx)
            Cmd.Parameters.AddWithValue("@CiaLog", If(CiaLog, ""))
            Try
                Cnx.Open()
                Dim da As New SqlDataAdapter(Cmd)
                da.Fill(Tbl)
                Tbl.TableName = "Prd"
            Catch ex As Exception
                Ierr = ex
                Return Nothing
            End Try
        End Using
        Return Tbl
    End Function

#End Region

#Region "DT_F2_PrdFlt"

    ''' <summary>Datatable con los 100 Primeros de la Ayuda F2 de Productos Filtrados</summary>
    ''' <param name="Flt">Filtro</param>
    ''' <param name="CiaLog">Compaña del Usr Loggeado</param>
    ''' <param name="Ierr">Retorna el Error</param>
    ''' <returns>Datatatable</returns>
    ''' <remarks>Considera los Accesos por Compaña</remarks>
    Public Shared Function DT_F2_PrdFlt(ByVal Flt As String,
                                        ByVal CiaLog As String,
                                        ByRef Ierr As Exception,
                                        Optional ByVal OrdBy As String = "DscPrd") As DataTable
        Dim Tbl As New DataTable
        Dim SQL As String

        ' The sort text goes into the SQL as literal text because ORDER BY cannot take a
        ' parameter. Any value that OrdBy_Vld rejects is replaced by "DscPrd" without telling the
        ' caller.
        If Not OrdBy_Vld(OrdBy) Then OrdBy = "DscPrd"

        ' The filter clause is added only when Flt has text, and matches the text anywhere in the
        ' code or the description. TOP 100 is applied after the ORDER BY, so the first 100 rows in
        ' the requested order come back.
        SQL = "SELECT TOP 100 Prd, DscPrd   FROM GE_Prd Prd " &
        " WHERE (Prd.LCiaAut LIKE '%' + @CiaLog + '%' OR Prd.LCiaAut ='*')" &
        IIf(String.IsNullOrEmpty(Flt), "", "   AND ((Prd Like '%' + @Flt + '%') OR (DscPrd Like '%' + @Flt + '%'))") &
        String.Format(" ORDER BY {0}", OrdBy)

        Using Cnx As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim Cmd As New SqlCommand(SQL, Cnx)
            Cmd.Parameters.AddWithValue("@CiaLog", If(CiaLog, ""))
            ' @Flt is bound even when the filter clause is left out. The server ignores a
            ' parameter that the text does not reference.
            Cmd.Parameters.AddWithValue("@Flt", If(Flt, ""))
            Try
                Cnx.Open()
                Dim da As New SqlDataAdapter(Cmd)
                da.Fill(Tbl)
                Tbl.TableName = "Prd"
            Catch ex As Exception
                Ierr = ex
                Return Nothing
            End Try
        End Using
        Return Tbl
    End Function

    ''' <summary>
    ''' Accepts a comma-separated list where each item is a plain or bracketed name, optionally
    ''' qualified once with a dot, and optionally followed by ASC or DESC in any letter case. For
    ''' example, "Prd.DscPrd desc, [Prd]" passes, while "DscPrd(1)" and "DscPrd," fail.
    ''' </summary>
    Private Shared Function OrdBy_Vld(ByVal OrdBy As String) As Boolean
        If String.IsNullOrWhiteSpace(OrdBy) Then Return False
        ' The bracketed form takes any characters except brackets, so "[Dsc Prd]" with a space
        ' passes. The plain form must start with a letter or an underscore.
        Const Idn As String = "(\[[^\[\]]+\]|[A-Za-z_][A-Za-z0-9_]*)"
        Dim Ptr As String = "^\s*" & Idn & "(\." & Idn & ")?(\s+(ASC|DESC))?\s*$"
        ' Split keeps empty items, so a trailing or doubled comma produces "", which fails the
        ' pattern. Spaces around an item are allowed by the \s* at each end.
        For Each Itm As String In OrdBy.Split(","c)
            If Not Regex.IsMatch(Itm, Ptr, RegexOptions.IgnoreCase) Then Return False
        Next
        Return True
    End Function

#End Region

End Class
