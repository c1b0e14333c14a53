Imports System.Data.SqlClient

Imports System.Xml
Imports System.IO
Imports System.Text

''' <summary>
''' Groups shared functions that each return XML as a String. Most run one SQL Server query with FOR
''' XML and wrap the streamed fragment in a named root. Others build the document with XmlTextWriter
''' or DataTable.WriteXml from DMWeb results. Most failures are reported inside the returned text as
''' an &lt;Err&gt; element holding the exception message, so callers must inspect the text rather
''' than rely on exceptions. Many functions first map the incoming code through DMWeb.PrdxEqu_Bsc
''' unless NoUsarEqu is True. No state is kept between calls, and each connection opened here lives
''' in a Using block.
''' </summary>
Public Class DMXML
#Region "Consultas de Datos"

    ''' <summary>
    ''' Returns the Agp rows linked to one entity as XML under an &lt;Agps&gt; root. EsAtr selects
    ''' FOR XML RAW, which gives one &lt;row&gt; per record with columns as attributes. Otherwise
    ''' FOR XML AUTO, ELEMENTS is used: elements are named after the table aliases, columns become
    ''' child elements, and columns of a joined alias nest under the element of the first alias. In
    ''' both forms NULL columns are left out. Enc only changes the text of the XML declaration,
    ''' because the result is a .NET String and is never encoded to bytes here.
    ''' </summary>
    Public Shared Function XML_AgpsObt(ByVal Prd As String,
                                        Optional ByVal EsAtr As Boolean = False,
                                        Optional ByVal NoUsarEqu As Boolean = False,
                                        Optional ByVal Enc As String = "iso-8859-1") As String
        ' ErrNew stays Nothing unless DMWeb.PrdxEqu_Bsc reports a failure through it.
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String
        Dim Cet As GE_Enum.wenCet_Enum
        Dim Cmd As String = ""

        ' The Cet value is formatted into the join condition as its integer, so only Agp rows
        ' whose Cet equals that number are joined.
        Cet = GE_Enum.wenCet_Enum.wenCet_Prd

        ' With NoUsarEqu the trimmed input is queried as it is; otherwise PrdEqu starts empty and
        ' whatever code the lookup leaves in it is used. Prd must not be Nothing: Trim runs before
        ' any Try, so a NullReferenceException would reach the caller instead of becoming an <Err>
        ' document.
        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        ' A lookup failure ends the call early with <Err>message</Err>, before any connection is
        ' opened.
        If Not ErrNew Is Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        ' The FOR XML clause is appended as the last line of the statement, after any WHERE or
        ' ORDER BY, which is where SQL Server requires it.
        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' Only {1} and {2} occur in the template: {1} receives the Cet integer and {2} the FOR XML
        ' clause, while the code is bound as @IdEtd rather than formatted in. Because the SQL
        ' passes through String.Format, any literal brace added to it must be doubled. The LEFT
        ' JOIN keeps each GE_Hoj row for the code even when no Agp matches; the Agp columns are
        ' then NULL and missing from the XML.
        StrSql = _
            String.Format("SELECT IdEtd, NomAgp, Agp.Agp, NomSgm1, NomSgm2, NomSgm3, NomSgm4, NomSgm5, NomSgm6, Grp" & vbCrLf & _
                          "FROM GE_Hoj Hoj" & vbCrLf & _
                          "LEFT JOIN GE_Agp Agp" & vbCrLf & _
                          "  ON Agp.Agp = Hoj.Agp" & vbCrLf & _
                          " AND Agp.Cet = {1}" & vbCrLf & _
                          "WHERE IdEtd = @IdEtd" & vbCrLf & _
                          "{2}", PrdEqu, CInt(Cet), Cmd)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            ' If() turns a Nothing code into an empty string so the parameter always carries a
            ' value.
            wCmd.Parameters.AddWithValue("@IdEtd", If(PrdEqu, ""))
            Dim sb As New System.Text.StringBuilder

            Try
                ' Opening inside the Try means connection errors and query errors both come back
                ' as <Err> documents.
                wCn.Open()

                ' ExecuteXmlReader is the reader meant for FOR XML output, which SQL Server may
                ' deliver split across several result rows; the reader exposes it as one stream of
                ' top-level elements with no common root.
                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader

                ' The first Read moves onto the first row element. Each ReadOuterXml then returns
                ' that element's markup and advances to the next sibling, so the loop copies every
                ' element until the reader reaches end of file. When the query returns no rows,
                ' nothing is appended and the root comes back empty, e.g. <Agps></Agps>.
                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                ' The declaration and a fixed comment are prepended, and the fragment is wrapped
                ' in <Agps> so the caller gets a single root element; the encoding named in the
                ' declaration is only text at this point.
                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><Agps>" + sb.ToString + "</Agps>"
                Return SqlTmp

            Catch ex As Exception
                ' Any failure while opening, executing or reading becomes <Err> with the exception
                ' message, and the Using block still disposes the connection.
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns the GE_PrdxAlt rows for one code (Prd, UmPrd, Alt, UmAlt) under an &lt;Alts&gt;
    ''' root, following the same resolve, query and wrap steps as XML_AgpsObt.
    ''' </summary>
    Public Shared Function XML_AltsObt(ByVal Prd As String,
                                        Optional ByVal EsAtr As Boolean = False,
                                        Optional ByVal NoUsarEqu As Boolean = False,
                                        Optional ByVal Enc As String = "iso-8859-1") As String
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String
        Dim Cmd As String = ""

        ' Same resolution rule as in XML_AgpsObt: NoUsarEqu skips DMWeb.PrdxEqu_Bsc, and a Nothing
        ' Prd throws before the Try is reached.
        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If Not ErrNew Is Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' The template fills only {1}, the FOR XML clause, and the code travels as @Prd. With no
        ' matching rows the result is an empty <Alts> root.
        StrSql = String.Format("SELECT Prd, UmPrd, Alt, UmAlt " & vbCrLf & _
                               "FROM GE_PrdxAlt" & vbCrLf & _
                               "WHERE Prd = @Prd" & vbCrLf & _
                               "{1}", PrdEqu, Cmd)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@Prd", If(PrdEqu, ""))
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader

                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                ' Same wrapping as the other readers, with <Alts> as the root element name.
                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><Alts>" + sb.ToString + "</Alts>"
                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns the Cat values recorded for one entity, each with its definition name and the
    ''' display name of its value looked up in GE_Dom, under a &lt;Cats&gt; root.
    ''' </summary>
    Public Shared Function XML_CatsObt(ByVal Prd As String,
                                       Optional ByVal EsAtr As Boolean = False,
                                       Optional ByVal NoUsarEqu As Boolean = False,
                                       Optional ByVal Enc As String = "iso-8859-1") As String
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String
        Dim Cet As GE_Enum.wenCet_Enum
        Dim Cmd As String = ""

        ' Cet decides which GE_DefCat definitions join. A Cat value with no definition for this
        ' Cet keeps its row but loses NomCat, DefCat.Cat and DomCat, and the GE_Dom join then
        ' finds nothing either.
        Cet = GE_Enum.wenCet_Enum.wenCet_Prd

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' The SQL comment "--,*" ends at the vbCrLf that follows it, so removing that line break
        ' would comment out the FROM line and break the query. GE_Dom is matched on both the
        ' domain named by the definition and the stored value, which turns VlrCat into its
        ' NomItmDom label; a value with no item in that domain keeps only VlrCat. Rows are ordered
        ' by IdEtd, then VlrCat, before FOR XML is applied.
        StrSql = _
            String.Format("SELECT DefCat.NomCat, DefCat.Cat, IdEtd Prd, VlrCat, NomItmDom NomItm, DomCat --,* " & vbCrLf & _
                          "FROM GE_Cat Itm" & vbCrLf & _
                          "LEFT JOIN GE_DefCat DefCat" & vbCrLf & _
                          "  ON DefCat.Cat = Itm.Cat" & vbCrLf & _
                          " AND DefCat.Cet = {1}" & vbCrLf & _
                          "LEFT JOIN GE_Dom Dom" & vbCrLf & _
                          "  ON Dom.Dom = DefCat.DomCat" & vbCrLf & _
                          " AND Dom.ItmDom = Itm.VlrCat" & vbCrLf & _
                          "WHERE IdEtd = @IdEtd" & vbCrLf & _
                          "ORDER BY IdEtd, VlrCat" & vbCrLf & _
                          "{2}", PrdEqu, CInt(Cet), Cmd)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@IdEtd", If(PrdEqu, ""))
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader

                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    ' ReadOuterXml advances the reader past the element it returns, which is what
                    ' lets the loop end.
                    sb.Append(xmlRd.ReadOuterXml())
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><Cats>" + sb.ToString + "</Cats>"

                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns GE_VwCcmp rows for one code within a date range and a list of TipCcmp values, newest
    ''' first, under a &lt;Ccmps&gt; root. Each row is joined to GE_Prd for DscPrd, and through
    ''' GE_VwEncPFA on IdFte to GE_Pvd for Pvd and NomPvd.
    ''' </summary>
    Public Shared Function XML_CcmpsObt(ByVal Prd As String,
                                        ByVal FchDes As String,
                                        ByVal FchHas As String,
                                        ByVal LTipCcmp As String(),
                                        Optional ByVal EsAtr As Boolean = False,
                                        Optional ByVal NoUsarEqu As Boolean = False,
                                        Optional ByVal Enc As String = "iso-8859-1") As String
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String

        Dim InTipCcmp As String = ""
        Dim LTipCcmpPrm As New List(Of String)
        Dim Cmd As String = ""

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        ' Each non-blank entry becomes its own numbered parameter, so the values are never spliced
        ' into the SQL. For {"A", " ", " B "} the text becomes " @TipCcmp0,  @TipCcmp1" and
        ' LTipCcmpPrm holds "A" and "B". The number comes from LTipCcmpPrm.Count, so skipped
        ' blanks leave no gaps. An entry that is Nothing throws on Trim outside any Try.
        If LTipCcmp IsNot Nothing Then

            Dim sal As New System.Text.StringBuilder
            Dim Sep As String = ""

            For I = 0 To LTipCcmp.Length - 1
                If LTipCcmp(I).Trim <> "" Then
                    sal.AppendFormat("{0} @TipCcmp{1}", Sep, LTipCcmpPrm.Count)
                    LTipCcmpPrm.Add(LTipCcmp(I).Trim)
                    Sep = ", "
                End If
            Next

            InTipCcmp = sal.ToString
        End If
        ' With no usable entries the filter becomes TipCcmp IN (NULL). That is valid SQL and
        ' matches no rows, so the result is an empty <Ccmps> root, whereas an empty IN () would be
        ' a syntax error.
        If InTipCcmp = "" Then InTipCcmp = "NULL"

        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' The incoming values are copied into local variables of fixed type. @Prd is varchar(20),
        ' so a longer code is cut to 20 characters. The date strings are converted to datetime by
        ' SQL Server under its own language and date-format settings, so they must be in a form it
        ' accepts; an empty string converts to 1900-01-01. Only {3}, the IN list, and {4}, the FOR
        ' XML clause, appear in the template.
        StrSql = _
              String.Format("DECLARE @Prd  varchar(20) " & vbCrLf & _
                            "    SET @Prd=@PrdPrm" & vbCrLf & _
                            "DECLARE @FchDes  datetime" & vbCrLf & _
                            "    SET @FchDes=@FchDesPrm" & vbCrLf & _
                            "DECLARE @FchHas  datetime" & vbCrLf & _
                            "    SET @FchHas=@FchHasPrm" & vbCrLf & _
                            "SELECT Ccmp.Cia, Ccmp.Suc, Prd.Prd, DscPrd, Ccmp.TipCcmp" & vbCrLf & _
                            ", Ccmp.FchCcmp, Ccmp.Ccmp, Ccmp.CcmpOri, Ccmp.CcmpRef, Ccmp.CntCmp" & vbCrLf & _
                            ", Ccmp.IdFte, Ccmp.MonOri, Ccmp.MonSuc, Ccmp.TsaLiq, Ccmp.TsaRef, Ccmp.UmBas, Pvd.Pvd, NomPvd" & vbCrLf & _
                            "FROM GE_VwCcmp Ccmp" & vbCrLf & _
                            "LEFT JOIN GE_Prd Prd" & vbCrLf & _
                            "   ON Prd.Prd = Ccmp.Prd" & vbCrLf & _
                            "LEFT JOIN GE_VwEncPFA EncPFA" & vbCrLf & _
                            "   ON EncPFA.IdDoc=Ccmp.IdFte" & vbCrLf & _
                            "LEFT JOIN GE_Pvd Pvd" & vbCrLf & _
                            "   ON Pvd.Pvd = EncPFA.Pvd" & vbCrLf & _
                            "WHERE Ccmp.Prd=@Prd" & vbCrLf & _
                            "   AND Ccmp.FchCcmp BETWEEN @FchDes AND @FchHas" & vbCrLf & _
                            " AND TipCcmp IN ({3})" & vbCrLf & _
                            "ORDER BY FchCcmp DESC, Ccmp.CnsMdf DESC" & vbCrLf & _
                            "{4}", PrdEqu, FchDes, FchHas, InTipCcmp, Cmd)

        ' Rows with no matching GE_VwEncPFA header still appear, only without Pvd and NomPvd,
        ' because both joins after GE_Prd are LEFT joins.
        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@PrdPrm", If(PrdEqu, ""))
            wCmd.Parameters.AddWithValue("@FchDesPrm", If(FchDes, ""))
            wCmd.Parameters.AddWithValue("@FchHasPrm", If(FchHas, ""))
            For I = 0 To LTipCcmpPrm.Count - 1
                wCmd.Parameters.AddWithValue("@TipCcmp" & I, LTipCcmpPrm(I))
            Next
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader
                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                ' Same wrapping as the other readers, with <Ccmps> as the root element name.
                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><Ccmps>" + sb.ToString + "</Ccmps>"
                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns every GE_DefCdu definition for the Cet, together with this entity's value where one
    ''' exists, under a &lt;Cdus&gt; root.
    ''' </summary>
    Public Shared Function XML_CdusObt(ByVal Prd As String,
                                       Optional ByVal EsAtr As Boolean = False,
                                       Optional ByVal NoUsarEqu As Boolean = False,
                                       Optional ByVal Enc As String = "iso-8859-1") As String
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String
        Dim Cet As GE_Enum.wenCet_Enum
        Dim Cmd As String = ""

        Cet = GE_Enum.wenCet_Enum.wenCet_Prd

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' The code filter sits in the LEFT JOIN's ON clause rather than in WHERE, so every
        ' definition for the Cet is listed even when this entity has no GE_Cdu row; IdEtd and VlrA
        ' are then NULL and dropped from the XML. Placeholder order differs here: {1} is the FOR
        ' XML clause and {2} the Cet integer.
        StrSql = _
            String.Format("SELECT DefCdu.Cdu, NomCdu, IdEtd, VlrA" & vbCrLf & _
                          "FROM GE_DefCdu DefCdu" & vbCrLf & _
                          "LEFT JOIN GE_Cdu Cdu" & vbCrLf & _
                          "  ON Cdu.Cdu = DefCdu.Cdu" & vbCrLf & _
                          " AND Cdu.Cet = DefCdu.Cet" & vbCrLf & _
                          " AND Cdu.IdEtd = @IdEtd" & vbCrLf & _
                          "WHERE DefCdu.Cet = {2}" & vbCrLf & _
                          "{1}", PrdEqu, Cmd, CInt(Cet))

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@IdEtd", If(PrdEqu, ""))
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader

                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><Cdus>" + sb.ToString + "</Cdus>"
                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Serializes the DataTable that DMWeb.DT_Clt_Obt returns for one Clt as XML with an inline
    ''' schema, so a reader can rebuild the table together with its column types.
    ''' </summary>
    Public Shared Function XML_CltObt(ByVal Clt As String) As String
        Dim Dtb As DataTable
        Dim StrXml As String
        Dim ErrNew As Exception = Nothing
        Dim SW As New StringWriter

        Try
            ' An error reported through ErrNew and an exception thrown during the call or the
            ' write both yield an <Err> document. Only a clean run reaches the return of the
            ' writer's text.
            Dtb = DMWeb.DT_Clt_Obt(Clt, ErrNew)
            If ErrNew Is Nothing Then
                ' WriteSchema puts the XSD before the data, and the last argument False writes
                ' only this table, without any related tables.
                Dtb.WriteXml(SW, XmlWriteMode.WriteSchema, False)
            Else
                StrXml = String.Format("<Err>{0}</Err>", ErrNew.Message)
                Return StrXml
            End If

        Catch ex As Exception
            StrXml = String.Format("<Err>{0}</Err>", ex.Message)
            Return StrXml
        End Try

        Return SW.ToString
    End Function

    ''' <summary>
    ''' Same serialization as XML_CltObt, applied to the whole table from DMWeb.DT_Clts_Obt.
    ''' </summary>
    Public Shared Function XML_Clts_Obt() As String
        Dim Dtb As DataTable
        Dim StrXml As String
        Dim ErrNew As Exception = Nothing
        Dim SW As New StringWriter

        Try
            Dtb = DMWeb.DT_Clts_Obt(ErrNew)
            If ErrNew Is Nothing Then
                Dtb.WriteXml(SW, XmlWriteMode.WriteSchema, False)
            Else
                StrXml = String.Format("<Err>{0}</Err>", ErrNew.Message)
                Return StrXml
            End If

        Catch ex As Exception
            StrXml = String.Format("<Err>{0}</Err>", ex.Message)
            Return StrXml
        End Try

        Return SW.ToString
    End Function

    ''' <summary>
    ''' Same serialization for the rows DMWeb.DT_Clt_BscXNom returns for FltNom; how FltNom is
    ''' matched is decided by that call.
    ''' </summary>
    Public Shared Function XML_Clt_BscXNom(ByVal FltNom As String) As String
        Dim Dtb As DataTable
        Dim StrXml As String
        Dim ErrNew As Exception = Nothing
        Dim SW As New StringWriter

        Try
            Dtb = DMWeb.DT_Clt_BscXNom(FltNom, ErrNew)
            If ErrNew Is Nothing Then
                Dtb.WriteXml(SW, XmlWriteMode.WriteSchema, False)
            Else
                StrXml = String.Format("<Err>{0}</Err>", ErrNew.Message)
                Return StrXml
            End If

        Catch ex As Exception
            StrXml = String.Format("<Err>{0}</Err>", ex.Message)
            Return StrXml
        End Try

        Return SW.ToString
    End Function

    ''' <summary>
    ''' Returns the Cmu values of one entity with their definition and domain names under a
    ''' &lt;Cmus&gt; root. The query mirrors XML_CatsObt, with GE_Cmu and GE_DefCmu in place of
    ''' GE_Cat and GE_DefCat.
    ''' </summary>
    Public Shared Function XML_CmusObt(ByVal Prd As String,
                                       Optional ByVal EsAtr As Boolean = False,
                                       Optional ByVal NoUsarEqu As Boolean = False,
                                       Optional ByVal Enc As String = "iso-8859-1") As String
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String
        Dim Cet As GE_Enum.wenCet_Enum
        Dim Cmd As String = ""

        Cet = GE_Enum.wenCet_Enum.wenCet_Prd

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' As in XML_CatsObt, the "--,*" comment relies on the line break after it, and the GE_Dom
        ' join resolves VlrCmu through the domain named by DomCmu.
        StrSql = _
            String.Format("SELECT DefCmu.NomCmu, DefCmu.Cmu, IdEtd Prd, VlrCmu, NomItmDom NomItm, DomCmu --,* " & vbCrLf & _
                          "FROM GE_Cmu Itm" & vbCrLf & _
                          "LEFT JOIN GE_DefCmu DefCmu" & vbCrLf & _
                          "  ON DefCmu.Cmu = Itm.Cmu" & vbCrLf & _
                          " AND DefCmu.Cet = {1}" & vbCrLf & _
                          "LEFT JOIN GE_Dom Dom" & vbCrLf & _
                          "  ON Dom.Dom = DefCmu.DomCmu" & vbCrLf & _
                          " AND Dom.ItmDom = Itm.VlrCmu" & vbCrLf & _
                          "WHERE IdEtd = @IdEtd" & vbCrLf & _
                          "ORDER BY IdEtd, VlrCmu" & vbCrLf & _
                          "{2}", PrdEqu, CInt(Cet), Cmd)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@IdEtd", If(PrdEqu, ""))
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader

                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><Cmus>" + sb.ToString + "</Cmus>"
                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns the value of dbo.Disg_Obt for one Suc, code and UmPsn, wrapped in a &lt;Disg&gt;
    ''' root; the function's fourth argument is always an empty string.
    ''' </summary>
    Public Shared Function XML_DisgObt(ByVal Suc As String,
                                       ByVal Prd As String,
                                       ByVal UmPsn As String,
                                       Optional ByVal NoUsarEqu As Boolean = False,
                                       Optional ByVal Enc As String = "iso-8859-1") As String

        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String
        Dim Cmd As String = ""

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        ' RAW is forced here, so the result is one <row> element whose Disg attribute holds the
        ' function's value, e.g. <Disg><!-- ... --><row Disg="..."/></Disg>. If the function
        ' returns NULL, the attribute is left out.
        Cmd = "FOR XML RAW"
        ' Only {3}, the FOR XML clause, is in the template; Suc, the resolved code and UmPsn are
        ' all bound as parameters.
        StrSql = _
            String.Format("SELECT dbo.Disg_Obt(@Suc, @Prd, @UmPsn, '') Disg" & vbCrLf & _
                          "{3}", Suc, PrdEqu, UmPsn, Cmd)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@Suc", If(Suc, ""))
            wCmd.Parameters.AddWithValue("@Prd", If(PrdEqu, ""))
            wCmd.Parameters.AddWithValue("@UmPsn", If(UmPsn, ""))
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader

                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                ' No XML declaration is written here, unlike most functions of this class; the
                ' result starts directly with <Disg>.
                SqlTmp = "<Disg><!-- Dalrenix Informatica -->" + sb.ToString + "</Disg>"
                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns the GE_DscEtd texts of one entity, each with the NomDscEtd of its TipDsc from
    ''' GE_DefDscEtd, under a &lt;DscEtds&gt; root.
    ''' </summary>
    Public Shared Function XML_DscEtdsObt(ByVal Prd As String,
                                          Optional ByVal EsAtr As Boolean = False,
                                          Optional ByVal NoUsarEqu As Boolean = False,
                                          Optional ByVal Enc As String = "iso-8859-1") As String
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String
        Dim Cmd As String = ""

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' The LEFT JOIN keeps a text whose TipDsc has no definition; NomDscEtd is then missing
        ' from its element. Only {1}, the FOR XML clause, appears in the template.
        StrSql = _
            String.Format("SELECT DscEtd.TipDsc, NomDscEtd, DscEtd.IdEtd, DscEtd.IdmDsc, TxtDsc " & vbCrLf & _
                          "FROM GE_DscEtd DscEtd" & vbCrLf & _
                          "LEFT JOIN GE_DefDscEtd Def" & vbCrLf & _
                          "  ON Def.TipDsc = DscEtd.TipDsc" & vbCrLf & _
                          "WHERE DscEtd.IdEtd = @IdEtd" & vbCrLf & _
                          "{1}", PrdEqu, Cmd)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@IdEtd", If(PrdEqu, ""))
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader
                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><DscEtds>" + sb.ToString + "</DscEtds>"
                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Lists the GE_PrdxEqu rows of a code, with the name and a label for each row's origin, under
    ''' an &lt;Equs&gt; root. Unlike the other code-based functions it calls neither
    ''' DMWeb.PrdxEqu_Bsc nor Trim, so the code must be given as stored.
    ''' </summary>
    Public Shared Function XML_EqusObt(ByVal Prd As String,
                                       Optional ByVal EsAtr As Boolean = False,
                                       Optional ByVal Enc As String = "iso-8859-1") As String
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim SqlTmp As String
        Dim Cmd As String = ""

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' A table variable first gathers names from three sources: tag 2 for GE_Clt, tag 3 for
        ' GE_Pvd, and tag 4 for the GE_Dom items of one fixed domain. Each GE_PrdxEqu row then
        ' picks up NomOri by matching TipOri and Ori together. Types 1 and 5 have no source, so
        ' their NomOri is NULL and omitted. The CASE turns the number into a label; for example
        ' TipOri 3 comes out as 'Proveedor'. The explicit COLLATE fixes the collation of the text
        ' columns the join compares.
        StrSql = _
            String.Format("DECLARE @TblOri TABLE  (" & vbCrLf & _
                          "   TipOri  Int" & vbCrLf & _
                          " , Ori     varchar(60) COLLATE SQL_Latin1_General_CP1_CI_AS" & vbCrLf & _
                          " , NomOri  varchar(60) COLLATE SQL_Latin1_General_CP1_CI_AS)" & vbCrLf & _
                          "INSERT INTO @TblOri " & vbCrLf & _
                          "SELECT 2, Clt, NomClt" & vbCrLf & _
                          "FROM GE_Clt" & vbCrLf & _
                          "INSERT INTO @TblOri " & vbCrLf & _
                          "SELECT 3, Pvd, NomPvd" & vbCrLf & _
                          "FROM GE_Pvd" & vbCrLf & _
                          "INSERT INTO @TblOri" & vbCrLf & _
                          "SELECT 4, ItmDom, NomItmDom" & vbCrLf & _
                          "FROM GE_Dom" & vbCrLf & _
                          "WHERE Dom = '$FBR'" & vbCrLf & _
                          "SELECT Prd, UmPrd, Equ, Equ.Ori, NomOri" & vbCrLf & _
                          ", CASE Equ.TipOri" & vbCrLf & _
                          "  WHEN 1 THEN 'Misc'" & vbCrLf & _
                          "  WHEN 2 THEN 'Cliente'" & vbCrLf & _
                          "  WHEN 3 THEN 'Proveedor'" & vbCrLf & _
                          "  WHEN 4 THEN 'Fabricante'" & vbCrLf & _
                          "  WHEN 5 THEN 'Plu' END TipOri" & vbCrLf & _
                          "FROM GE_PrdxEqu Equ" & vbCrLf & _
                          "LEFT JOIN @TblOri Ori" & vbCrLf & _
                          "  ON Ori.TipOri = Equ.TipOri" & vbCrLf & _
                          " AND Ori.Ori = Equ.Ori" & vbCrLf & _
                          "WHERE Prd = @Prd" & vbCrLf & _
                          " ORDER BY Equ, TipOri" & vbCrLf & _
                          "{1}", Prd, Cmd)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            ' Prd is bound without trimming, and Nothing becomes an empty string.
            wCmd.Parameters.AddWithValue("@Prd", If(Prd, ""))
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader
                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><Equs>" + sb.ToString + "</Equs>"
                Return SqlTmp
            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Builds a per-period summary for one code, Suc and Mon, drawing rows from GE_VwHstPvd and
    ''' GE_VwHstClt. It returns, per PerCtb and Um, CntCmp, PrcCmp and MntCmp from the first source
    ''' and CntVta, PrcVta and MntVta from the second, under an &lt;Estds&gt; root.
    ''' </summary>
    Public Shared Function XML_EstdObt(ByVal Prd As String,
                                       ByVal FchDes As String,
                                       ByVal FchHas As String,
                                       ByVal Suc As String,
                                       ByVal Mon As String,
                                       ByVal OpDocCmp As String,
                                       ByVal OpDocVta As String,
                                       ByVal LCia As String(),
                                       Optional ByVal EsAtr As Boolean = False,
                                       Optional ByVal NoUsarEqu As Boolean = False,
                                       Optional ByVal Enc As String = "iso-8859-1") As String
        Dim InCia As String = ""
        Dim LCiaPrm As New List(Of String)

        ' These numbers are formatted as literals into SET @ClsOpDoc_Cmp and SET @ClsOpDoc_Vta.
        ' Only GE_ItmOpDoc rows with that ClsOpDoc and the given OpDoc count on each side.
        Dim ClsOpDoc_Cmp As Integer = 30
        Dim ClsOpDoc_Vta As Integer = 20

        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String

        Dim Cmd As String = ""

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' Uses the same numbered-parameter scheme as XML_CcmpsObt, producing @Cia0, @Cia1 and so
        ' on. The one list is used in both halves of the UNION through {9}.
        If LCia IsNot Nothing Then
            Dim sal As New System.Text.StringBuilder
            Dim Separador As String = ""

            For I = 0 To LCia.Length - 1
                If LCia(I).Trim <> "" Then
                    sal.AppendFormat("{0} @Cia{1}", Separador, LCiaPrm.Count)
                    LCiaPrm.Add(LCia(I).Trim)
                    Separador = ", "
                End If
            Next

            InCia = sal.ToString
        End If
        'Sin compañías ninguna fila cumple; una lista IN vacía es un error de SQL
        If InCia = "" Then InCia = "NULL"

        ' The batch runs in two stages. First, rows tagged 1 come from GE_VwHstPvd, summing its
        ' *Cnv columns, and rows tagged 2 come from GE_VwHstClt, converting each amount to @Mon
        ' through dbo.Mnt_Cnv at the current date. Both are grouped by the GE_PerCtb period
        ' containing the document date, and the WHERE tests on ItmOpDoc drop rows the LEFT JOIN
        ' left unmatched. Second, @TblFin folds the two tags side by side per period and Um. A
        ' period with MntCnt 10 under tag 1 and 4 under tag 2 yields CntCmp 10 and CntVta 4. The
        ' period text is the padded month, '/', and the year, which fits varchar(7).
        StrSql = _
              String.Format("DECLARE @TblEstd TABLE (" & vbCrLf & _
                            "  TipReg  Int" & vbCrLf & _
                            ", PerCtb  DateTime" & vbCrLf & _
                            ", MonMov  Varchar(3) COLLATE SQL_Latin1_General_CP1_CI_AS" & vbCrLf & _
                            ", Um      Varchar(8) COLLATE SQL_Latin1_General_CP1_CI_AS" & vbCrLf & _
                            ", MntCnt  Money " & vbCrLf & _
                            ", MntPpo  Money" & vbCrLf & _
                            ", MntDct  Money" & vbCrLf & _
                            ", MntCd   Money" & vbCrLf & _
                            ", Mnt     Money" & vbCrLf & _
                            ", Cstu    Money)" & vbCrLf & _
                            vbCrLf & _
                            "DECLARE @FchDes  datetime" & vbCrLf & _
                            "    SET @FchDes=@FchDesPrm" & vbCrLf & _
                            "DECLARE @FchHas  datetime" & vbCrLf & _
                            "    SET @FchHas=@FchHasPrm" & vbCrLf & _
                            "DECLARE @Prd  varchar(20) " & vbCrLf & _
                            "    SET @Prd=@PrdPrm" & vbCrLf & _
                            "DECLARE @Suc  varchar(4) " & vbCrLf & _
                            "    SET @Suc=@SucPrm" & vbCrLf & _
                            "DECLARE @ClsOpDoc_Cmp  int" & vbCrLf & _
                            "    SET @ClsOpDoc_Cmp={5}" & vbCrLf & _
                            "DECLARE @OpDoc_Cmp  varchar(8) " & vbCrLf & _
                            "    SET @OpDoc_Cmp=@OpDocCmpPrm" & vbCrLf & _
                            "DECLARE @ClsOpDoc_Vta  int" & vbCrLf & _
                            "    SET @ClsOpDoc_Vta={7}" & vbCrLf & _
                            "DECLARE @OpDoc_Vta  varchar(8) " & vbCrLf & _
                            "    SET @OpDoc_Vta=@OpDocVtaPrm" & vbCrLf & _
                            vbCrLf & _
                            "INSERT INTO @TblEstd" & vbCrLf & _
                            "SELECT '1' TipReg, PerCtb.PerCtb, VwHstPvd.MonDoc MonMov" & vbCrLf & _
                            ", VwHstPvd.UmPsn Um, SUM(VwHstPvd.CntMov) MntCnt" & vbCrLf & _
                            ", SUM(VwHstPvd.MntDctPpoCnv) MntPpo" & vbCrLf & _
                            ", SUM(VwHstPvd.MntDctHCnv + VwHstPvd.MntDctVCnv) MntDct" & vbCrLf & _
                            ", SUM(VwHstPvd.MntCmpCnv + VwHstPvd.MntDctHCnv + VwHstPvd.MntDctVCnv) MntCd" & vbCrLf & _
                            ", SUM(VwHstPvd.MntCmpCnv) Mnt" & vbCrLf & _
                            ", 0 Cstu" & vbCrLf & _
                            " FROM GE_VwHstPvd VwHstPvd" & vbCrLf & _
                            " LEFT JOIN GE_ItmOpDoc ItmOpDoc" & vbCrLf & _
                            "   ON ItmOpDoc.ClsDoc=VwHstPvd.ClsDoc" & vbCrLf & _
                            "  AND ItmOpDoc.CodDoc=VwHstPvd.CodDoc" & vbCrLf & _
                            " LEFT JOIN GE_PerCtb PerCtb" & vbCrLf & _
                            "   ON VwHstPvd.Fchdoc BETWEEN PerCtb.FchPerDes AND PerCtb.FchPerHas" & vbCrLf & _
                            "WHERE VwHstPvd.Cia IN ({9})" & vbCrLf & _
                            "  AND VwHstPvd.FchDoc BETWEEN @FchDes AND @FchHas " & vbCrLf & _
                            "  AND VwHstPvd.Suc=@Suc" & vbCrLf & _
                            "  AND VwHstPvd.Prd=@Prd" & vbCrLf & _
                            "  AND ItmOpDoc.ClsOpDoc=@ClsOpDoc_Cmp" & vbCrLf & _
                            "  AND ItmOpDoc.OpDoc=@OpDoc_Cmp" & vbCrLf & _
                            "GROUP BY PerCtb.PerCtb, VwHstPvd.UmPsn, VwHstPvd.MonDoc" & vbCrLf & _
                            "UNION ALL" & vbCrLf & _
                            "SELECT '2' TipReg, PerCtb.PerCtb, VwHstClt.MonMov, VwHstClt.UmPsn Um" & vbCrLf & _
                            ", SUM(VwHstClt.CntMov) MntCnt" & vbCrLf & _
                            ", 0 MntPpo" & vbCrLf & _
                            ", SUM(dbo.Mnt_Cnv(VwHstClt.MntDctH + VwHstClt.MntDctV, VwHstClt.MonMov, @Mon, 'BCCT', GETDATE (), 'GE')) MntDct" & vbCrLf & _
                            ", SUM(dbo.Mnt_Cnv(VwHstClt.MntVta + VwHstClt.MntDctH + VwHstClt.MntDctV, VwHstClt.MonMov, @Mon, 'BCCT', GETDATE (), 'GE')) MntCd" & vbCrLf & _
                            ", SUM(dbo.Mnt_Cnv(VwHstClt.MntVta, VwHstClt.MonMov, @Mon, 'BCCT', GETDATE (), 'GE')) Mnt" & vbCrLf & _
                            ", dbo.Cstu_Obt(@PrdPrm, VwHstClt.UmPsn, @Mon" & vbCrLf & _
                            ", PerCtb.PerCtb, @SucPrm, VwHstClt.Cia" & vbCrLf & _
                            ", '$PMD', 'BCCT', 'GE') Cstu" & vbCrLf & _
                            " FROM GE_VwHstClt VwHstClt" & vbCrLf & _
                            " LEFT JOIN GE_ItmOpDoc ItmOpDoc" & vbCrLf & _
                            "   ON ItmOpDoc.ClsDoc=VwHstClt.ClsDoc" & vbCrLf & _
                            "  AND ItmOpDoc.CodDoc=VwHstClt.CodDoc" & vbCrLf & _
                            " LEFT JOIN GE_PerCtb PerCtb" & vbCrLf & _
                            "   ON VwHstClt.Fchdoc BETWEEN PerCtb.FchPerDes AND PerCtb.FchPerHas" & vbCrLf & _
                            "WHERE VwHstClt.Cia IN ({9})" & vbCrLf & _
                            "  AND VwHstClt.FchDoc BETWEEN @FchDes AND @FchHas" & vbCrLf & _
                            "  AND VwHstClt.Suc=@Suc" & vbCrLf & _
                            "  AND VwHstClt.Prd=@Prd" & vbCrLf & _
                            "  AND ItmOpDoc.ClsOpDoc=@ClsOpDoc_Vta" & vbCrLf & _
                            "  AND ItmOpDoc.OpDoc=@OpDoc_Vta" & vbCrLf & _
                            "GROUP BY PerCtb.PerCtb, VwHstClt.Cia, VwHstClt.UmPsn, VwHstClt.MonMov" & vbCrLf & _
                            "ORDER BY PerCtb, Um, TipReg" & vbCrLf & _
                            vbCrLf & _
                            "DECLARE @TblFin TABLE (" & vbCrLf & _
                            "  PerCtb Varchar(7) COLLATE SQL_Latin1_General_CP1_CI_AS " & vbCrLf & _
                            ", CntCmp   Money " & vbCrLf & _
                            ", PrcCmp   Money " & vbCrLf & _
                            ", MntCmp   Money" & vbCrLf & _
                            ", CntVta  Money " & vbCrLf & _
                            ", PrcVta   Money " & vbCrLf & _
                            ", MntVta   Money" & vbCrLf & _
                            ", Um Varchar(8) COLLATE SQL_Latin1_General_CP1_CI_AS " & vbCrLf & _
                            ")" & vbCrLf & _
                            "INSERT INTO @TblFin" & vbCrLf & _
                            "SELECT dbo.Pad(CONVERT(varchar(2), Month(PerCtb)), '0', 2) + '/' + CONVERT(varchar(4), Year(PerCtb)) PerCtb" & vbCrLf & _
                            ", SUM(CASE WHEN TipReg = 1 THEN MntCnt ELSE 0 END) CntCmp" & vbCrLf & _
                            ", SUM(CASE WHEN TipReg = 1 THEN MntCd ELSE 0 END) PrcCmp" & vbCrLf & _
                            ", SUM(CASE WHEN TipReg = 1 THEN Mnt ELSE 0 END) MntCmp" & vbCrLf & _
                            ", SUM(CASE WHEN TipReg = 2 THEN MntCnt ELSE 0 END) CntVta" & vbCrLf & _
                            ", SUM(CASE WHEN TipReg = 2 THEN MntCd ELSE 0 END) PrcVta" & vbCrLf & _
                            ", SUM(CASE WHEN TipReg = 2 THEN Mnt ELSE 0 END) MntVta" & vbCrLf & _
                            ", Um" & vbCrLf & _
                            "FROM @TblEstd Estd " & vbCrLf & _
                            "GROUP BY PerCtb, Um" & vbCrLf & _
                            "SELECT * FROM @TblFin Estd  " & vbCrLf & _
                            "{10}", PrdEqu, FchDes, FchHas, Suc, Mon, ClsOpDoc_Cmp,
                            OpDocCmp, ClsOpDoc_Vta, OpDocVta, InCia, Cmd)

        ' The Prm parameters are read through the typed variables declared in the batch, so @Suc
        ' keeps at most 4 characters, @Prd 20 and each OpDoc 8, and the date strings follow SQL
        ' Server's conversion rules. dbo.Cstu_Obt, however, reads @PrdPrm and @SucPrm directly.
        ' @Mon is referenced by name in the GE_VwHstClt half, so it is bound without a local copy.
        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@FchDesPrm", If(FchDes, ""))
            wCmd.Parameters.AddWithValue("@FchHasPrm", If(FchHas, ""))
            wCmd.Parameters.AddWithValue("@PrdPrm", If(PrdEqu, ""))
            wCmd.Parameters.AddWithValue("@SucPrm", If(Suc, ""))
            wCmd.Parameters.AddWithValue("@OpDocCmpPrm", If(OpDocCmp, ""))
            wCmd.Parameters.AddWithValue("@OpDocVtaPrm", If(OpDocVta, ""))
            wCmd.Parameters.AddWithValue("@Mon", If(Mon, ""))
            ' Binds @Cia0, @Cia1 and so on in the same order in which the IN list was numbered.
            For I = 0 To LCiaPrm.Count - 1
                wCmd.Parameters.AddWithValue("@Cia" & I, LCiaPrm(I))
            Next
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader
                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                ' Same wrapping as the other readers, with <Estds> as the root element name.
                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><Estds>" + sb.ToString + "</Estds>"
                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns stock per Alm for one code at one Suc, with NomAlm and PrdxUbi.Ubi, under an
    ''' &lt;IvnAlms&gt; root. LAlm can limit which Alm codes are listed.
    ''' </summary>
    Public Shared Function XML_IvnAlmObt(ByVal Suc As String,
                                         ByVal Prd As String,
                                         Optional ByVal LAlm As String() = Nothing,
                                         Optional ByVal EsAtr As Boolean = False,
                                         Optional ByVal NoUsarEqu As Boolean = False,
                                         Optional ByVal Enc As String = "iso-8859-1") As String
        Dim InAlm As String = ""
        Dim LAlmPrm As New List(Of String)
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        ' Uses the same numbered-parameter scheme (@Alm0, @Alm1, ...), but here an empty list
        ' means no filter at all rather than IN (NULL).
        If LAlm IsNot Nothing Then

            Dim sal As New System.Text.StringBuilder
            Dim Separador As String = ""

            For I = 0 To LAlm.Length - 1
                If LAlm(I).Trim <> "" Then
                    sal.AppendFormat("{0} @Alm{1}", Separador, LAlmPrm.Count)
                    LAlmPrm.Add(LAlm(I).Trim)
                    Separador = ", "
                End If
            Next

            InAlm = sal.ToString
        End If

        Dim Cmd As String = ""

        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' The IN line is added only when InAlm is non-empty, so with LAlm Nothing or all blank,
        ' every Alm of the Suc is returned. GE_VwPrdUm drives the query. Because the joins to
        ' stock are LEFT, a code with no stock at @Suc still yields a row with only its own
        ' columns. Once an Alm filter is added, the WHERE test on IvnAlm.Alm removes such rows.
        ' The {2} inside the IIf text is still replaced, because the concatenation happens before
        ' String.Format runs.
        StrSql = String.Format("DECLARE @Prd varchar(20) " & vbCrLf &
                               "    SET @Prd = @PrdPrm  " & vbCrLf &
                               "DECLARE @Suc  varchar(4) " & vbCrLf &
                               "    SET @Suc= @SucPrm" & vbCrLf &
                               "SELECT Prd.Prd " & vbCrLf &
                               "     , Prd.UmPsn   " & vbCrLf &
                               "     , DscPrd" & vbCrLf &
                               "     , IvnAlm.Suc, Alm.Alm, Alm.NomAlm" & vbCrLf &
                               "     , IvnAlm.CntExs, IvnAlm.CntPdph, IvnAlm.CntTrst, IvnAlm.CntEnkt" & vbCrLf &
                               "     , IvnAlm.CntExs CntDua, IvnAlm.CntTrst CntTrstDua, IvnAlm.UmPsn UmPsnDua" & vbCrLf &
                               "     , PrdxUbi.Ubi" & vbCrLf &
                               "FROM GE_VwPrdUm Prd" & vbCrLf &
                               "LEFT JOIN GE_VwIvnAlm IvnAlm" & vbCrLf &
                               "  ON IvnAlm.Suc=@Suc" & vbCrLf &
                               " AND IvnAlm.Prd = Prd.Prd" & vbCrLf &
                               "LEFT JOIN GE_VwIvnAlmDua IvnAlmDua" & vbCrLf &
                               "  ON IvnAlmDua.Suc=IvnAlm.Suc" & vbCrLf &
                               " AND IvnAlmDua.Alm=IvnAlm.Alm" & vbCrLf &
                               " AND IvnAlmDua.Prd=IvnAlm.Prd" & vbCrLf &
                               " AND IvnAlmDua.UmPsn=IvnAlm.UmPsn" & vbCrLf &
                               " LEFT JOIN GE_Alm Alm " & vbCrLf &
                               "   ON Alm.Suc = IvnAlm.Suc" & vbCrLf &
                               "  AND Alm.Alm = IvnAlm.Alm" & vbCrLf &
                               " LEFT JOIN GE_PrdxUbi PrdxUbi " & vbCrLf &
                               "   ON PrdxUbi.Suc = IvnAlm.Suc" & vbCrLf &
                               "  AND PrdxUbi.Alm = IvnAlm.Alm" & vbCrLf &
                               "  AND PrdxUbi.Prd = IvnAlm.Prd" & vbCrLf &
                               "WHERE Prd.Prd = @Prd" & vbCrLf &
                               IIf(InAlm <> "", "AND IvnAlm.Alm IN ({2})" & vbCrLf, "") &
                               "{3}", PrdEqu, Suc, InAlm, Cmd)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            ' @PrdPrm and @SucPrm reach typed variables, so the Suc compared keeps at most 4
            ' characters.
            wCmd.Parameters.AddWithValue("@PrdPrm", If(PrdEqu, ""))
            wCmd.Parameters.AddWithValue("@SucPrm", If(Suc, ""))
            For I = 0 To LAlmPrm.Count - 1
                wCmd.Parameters.AddWithValue("@Alm" & I, LAlmPrm(I))
            Next
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader
                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><IvnAlms>" + sb.ToString + "</IvnAlms>"
                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns stock figures per Suc for one code as an indented XML document built with
    ''' XmlTextWriter. Each row becomes one &lt;IvnSuc&gt; element holding a nested &lt;Suc&gt; with
    ''' NomSuc and Suc, followed by eight quantities written as text.
    ''' </summary>
    Public Shared Function XML_IvnSucObt(ByVal Prd As String,
                                         Optional ByVal NoUsarEqu As Boolean = False,
                                         Optional ByVal Enc As String = "iso-8859-1") As String
        ' CultureInfo("") is the invariant culture, so quantities are written with a point as the
        ' decimal separator whatever the server culture is.
        Dim InfoNumerica As New Globalization.CultureInfo("")
        Dim Dta As New SqlDataAdapter
        Dim Dtb As New DataTable
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String

        ' SqlTmp stays empty unless rows are found, so a code without stock rows returns an empty
        ' string rather than an empty root element.
        SqlTmp = ""

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        StrSql = _
            String.Format("SELECT 1       Tag" & vbCrLf & _
                          "     , NULL    Parent" & vbCrLf & _
                          "     , Prd.Prd [Prd!1!Prd]" & vbCrLf & _
                          "     , DscPrd  [Prd!1!DscPrd]" & vbCrLf & _
                          "     , NULL    [IvnSuc!2!CntExs]" & vbCrLf & _
                          "FROM GE_Prd Prd" & vbCrLf & _
                          "WHERE Prd.Prd = '{0}'" & vbCrLf & _
                          "UNION ALL" & vbCrLf & _
                          "SELECT 2 Tag" & vbCrLf & _
                          "	   , 1 Parent" & vbCrLf & _
                          "	   , Prd.Prd" & vbCrLf & _
                          "	   , NULL DscPrd " & vbCrLf & _
                          "     , dbo.CntExs_Obt(IvnSuc.Suc, IvnSuc.Prd, IvnSuc.UmPsn) CntExs" & vbCrLf & _
                          "    FROM GE_VwIvnSuc IvnSuc" & vbCrLf & _
                          "    LEFT JOIN GE_Suc Suc" & vbCrLf & _
                          "      ON Suc.Suc=IvnSuc.Suc" & vbCrLf & _
                          "    LEFT JOIN GE_Prd Prd" & vbCrLf & _
                          "      ON Prd.Prd = IvnSuc.Prd" & vbCrLf & _
                          "    WHERE IvnSuc.Prd='{0}'" & vbCrLf & _
                          "    AND IvnSuc.UmPsn IS NOT NULL   " & vbCrLf & _
                          "    FOR XML EXPLICIT", PrdEqu)

        ' This assignment replaces the text built just above, so the statement actually sent is
        ' this plain row set with @Prd bound, and the XML is shaped in code below instead of by
        ' FOR XML. Rows with a NULL UmPsn are excluded. CntDisg and CntExs come from dbo.Disg_Obt
        ' and dbo.CntExs_Obt for each row.
        StrSql = _
            String.Format("SELECT IvnSuc.Suc, Suc.NomSuc, IvnSuc.CntAsg, IvnSuc.CntMin" & vbCrLf & _
                          ", IvnSuc.CntOpnd, IvnSuc.CntPpnd, IvnSuc.CntReord, IvnSuc.CntRsvg" & vbCrLf & _
                          ", IvnSuc.FchUent, IvnSuc.FchUsal, IvnSuc.CntMax, IvnSuc.UmPsn" & vbCrLf & _
                          ", dbo.Disg_Obt(IvnSuc.Suc, IvnSuc.Prd, IvnSuc.UmPsn, '') CntDisg" & vbCrLf & _
                          ", dbo.CntExs_Obt(IvnSuc.Suc, IvnSuc.Prd, IvnSuc.UmPsn) CntExs" & vbCrLf & _
                          "FROM GE_VwIvnSuc IvnSuc" & vbCrLf & _
                          "LEFT JOIN GE_Suc Suc" & vbCrLf & _
                          "   ON Suc.Suc=IvnSuc.Suc" & vbCrLf & _
                          "WHERE IvnSuc.Prd=@Prd" & vbCrLf & _
                          "   AND IvnSuc.UmPsn IS NOT NULL" & vbCrLf & _
                          "ORDER BY IvnSuc.Suc", PrdEqu)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dta.SelectCommand = New SqlCommand(StrSql, wCn)
            Dta.SelectCommand.Parameters.AddWithValue("@Prd", If(PrdEqu, ""))

            Try
                Dim ms As New System.IO.MemoryStream
                ' The writer encodes into ms using the encoding named by Enc, and
                ' WriteStartDocument puts that same name into the declaration. An unknown name
                ' makes GetEncoding throw, which the Catch turns into <Err>.
                Dim Xmd As New XmlTextWriter(ms, System.Text.Encoding.GetEncoding(Enc))

                Xmd.Formatting = Formatting.Indented

                wCn.Open()
                ' Fill loads every row before any XML is written, so a failing query produces
                ' <Err> and never a partial document.
                Dta.Fill(Dtb)

                If Dtb.Rows.Count > 0 Then

                    With Xmd
                        ' Write the Xml declaration.
                        .WriteStartDocument()

                        ' Write the root Parent element.
                        .WriteStartElement("IvnSucs")

                        ' Write the Parent elements.
                        For Each Dtr As DataRow In Dtb.Rows
                            .WriteStartElement("IvnSuc")

                            ' NomSuc and Suc go through CStr, so a DBNull in either one throws and
                            ' the whole result becomes <Err>. NomSuc can be NULL through the LEFT
                            ' JOIN to GE_Suc.
                            .WriteStartElement("Suc")
                            ' Write the first child.
                            .WriteElementString("NomSuc", CStr(Dtr("NomSuc")))
                            ' Write the second child.
                            .WriteElementString("Suc", CStr(Dtr("Suc")))
                            .WriteEndElement()

                            ' "##0.0000" always shows four decimals and no grouping: 1234.5
                            ' becomes "1234.5000" and 0 becomes "0.0000".
                            .WriteElementString("CntAsg", String.Format(InfoNumerica, "{0:##0.0000}", Dtr("CntAsg")))
                            .WriteElementString("CntMin", String.Format(InfoNumerica, "{0:##0.0000}", Dtr("CntMin")))
                            .WriteElementString("CntOpnd", String.Format(InfoNumerica, "{0:##0.0000}", Dtr("CntOpnd")))
                            .WriteElementString("CntPpnd", String.Format(InfoNumerica, "{0:##0.0000}", Dtr("CntPpnd")))
                            .WriteElementString("CntReord", String.Format(InfoNumerica, "{0:##0.0000}", Dtr("CntReord")))
                            .WriteElementString("CntMax", String.Format(InfoNumerica, "{0:##0.0000}", Dtr("CntMax")))
                            .WriteElementString("CntDisg", String.Format(InfoNumerica, "{0:##0.0000}", Dtr("CntDisg")))
                            .WriteElementString("CntExs", String.Format(InfoNumerica, "{0:##0.0000}", Dtr("CntExs")))

                            .WriteEndElement()

                        Next

                        ' Write the End tag for the root element.
                        .WriteEndElement()

                        .WriteEndDocument()
                        ' Flush pushes buffered output into ms before it is read; without it the
                        ' text could come back cut short.
                        .Flush()

                        ' After writing, the stream sits at its end, so it must be rewound or
                        ' ReadToEnd returns nothing. The StreamReader decodes with the same
                        ' encoding the writer used, so characters round-trip.
                        ms.Position = 0
                        Using stream As New StreamReader(ms, System.Text.Encoding.GetEncoding(Enc))
                            SqlTmp = stream.ReadToEnd
                        End Using

                        .Close()
                    End With
                End If

                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Runs the same query as XML_IvnSucObt but lets FOR XML RAW shape it, under a &lt;rows&gt;
    ''' root. Each Suc gives one &lt;row&gt;, with every non-NULL column as an attribute, including
    ''' CntRsvg, FchUent, FchUsal and UmPsn. Unlike XML_IvnSucObt, no rows gives an empty
    ''' &lt;rows&gt; root rather than an empty string, and numbers keep SQL Server's own formatting.
    ''' </summary>
    Public Shared Function XML_IvnSucObt_Atr(ByVal Prd As String,
                                             Optional ByVal NoUsarEqu As Boolean = False,
                                             Optional ByVal Enc As String = "iso-8859-1") As String
        Dim InfoNumerica As New Globalization.CultureInfo("")
        Dim Dta As New SqlDataAdapter
        Dim Dtb As New DataTable
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String

        SqlTmp = ""

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        ' Only @Prd is bound; the FOR XML RAW clause is fixed in the text, after the ORDER BY.
        StrSql = _
            String.Format("SELECT IvnSuc.Suc, Suc.NomSuc, IvnSuc.CntAsg, IvnSuc.CntMin" & vbCrLf & _
                          ", IvnSuc.CntOpnd, IvnSuc.CntPpnd, IvnSuc.CntReord, IvnSuc.CntRsvg" & vbCrLf & _
                          ", IvnSuc.FchUent, IvnSuc.FchUsal, IvnSuc.CntMax, IvnSuc.UmPsn" & vbCrLf & _
                          ", dbo.Disg_Obt(IvnSuc.Suc, IvnSuc.Prd, IvnSuc.UmPsn, '') CntDisg" & vbCrLf & _
                          ", dbo.CntExs_Obt(IvnSuc.Suc, IvnSuc.Prd, IvnSuc.UmPsn) CntExs" & vbCrLf & _
                          "FROM GE_VwIvnSuc IvnSuc" & vbCrLf & _
                          "LEFT JOIN GE_Suc Suc" & vbCrLf & _
                          "   ON Suc.Suc=IvnSuc.Suc" & vbCrLf & _
                          "WHERE IvnSuc.Prd=@Prd" & vbCrLf & _
                          "   AND IvnSuc.UmPsn IS NOT NULL" & vbCrLf & _
                          "ORDER BY IvnSuc.Suc FOR XML RAW", PrdEqu)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@Prd", If(PrdEqu, ""))
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader
                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><rows>" + sb.ToString + "</rows>"
                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns the prices in force for one code at one SucPrc on the date FchEfc, for the listed
    ''' price lists in currency MonLprc, under an &lt;Lprcs&gt; root. Each price is passed through
    ''' dbo.Cur_Rdn together with the currency's RdnVta.
    ''' </summary>
    Public Shared Function XML_PrcsObt(ByVal Prd As String,
                                       ByVal FchEfc As String,
                                       ByVal MonLprc As String,
                                       ByVal SucPrc As String,
                                       ByVal LLPrc As String(),
                                       Optional ByVal EsAtr As Boolean = False,
                                       Optional ByVal NoUsarEqu As Boolean = False,
                                       Optional ByVal Enc As String = "iso-8859-1") As String
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String

        Dim InLPrc As String = ""
        Dim LLPrcPrm As New List(Of String)
        Dim Cmd As String = ""

        ' InvariantCulture is passed to String.Format so RdnVta is written with a point: 0.01
        ' becomes "0.01". A comma culture would give "0,01", which SQL would read as two function
        ' arguments.
        Dim InfCta As Globalization.CultureInfo
        InfCta = Globalization.CultureInfo.InvariantCulture
        Dim RdnVta As Decimal

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            ' Here Prd reaches the lookup untrimmed; the trimmed form is used only when NoUsarEqu
            ' is True.
            DMWeb.PrdxEqu_Bsc(Prd, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        ' Uses the same numbered-parameter scheme (@Lprc0, @Lprc1, ...). With no usable entry the
        ' list becomes NULL, so both IN tests match nothing and the result is an empty <Lprcs>
        ' root.
        If LLPrc IsNot Nothing Then
            Dim sal As New System.Text.StringBuilder
            Dim Sep As String = ""

            For I = 0 To LLPrc.Length - 1
                If LLPrc(I).Trim <> "" Then
                    sal.AppendFormat("{0} @Lprc{1}", Sep, LLPrcPrm.Count)
                    LLPrcPrm.Add(LLPrc(I).Trim)
                    Sep = ", "
                End If
            Next

            InLPrc = sal.ToString
        End If
        If InLPrc = "" Then InLPrc = "NULL"

        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' A first round trip fetches the currency's RdnVta from GE_Mon, on a connection separate
        ' from the price query.
        StrSql = String.Format("SELECT RdnVta " & vbCrLf & _
                               "FROM GE_Mon" & vbCrLf & _
                               "WHERE Mon = @Mon", MonLprc)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@Mon", If(MonLprc, ""))

            Try
                wCn.Open()

                ' When no row matches, ExecuteScalar gives Nothing, which VB converts to 0. Any
                ' failure, such as a NULL RdnVta that cannot convert or a connection error, falls
                ' back to 0.01, and the method carries on to the price query.
                RdnVta = wCmd.ExecuteScalar()
            Catch ex As Exception
                RdnVta = 0.01D
            End Try
        End Using

        ' The derived table Vig finds, for each SucPrc, Lprc, Prd and UmPrc, the latest StmVig not
        ' after @FchEfc. Joining back on all five columns keeps just that price row: with stamps
        ' t1 < t2 < t3 and @FchEfc between t2 and t3, the t2 row is returned. The outer WHERE then
        ' keeps only lists whose MonLprc equals @MonLprc. The template uses {4}, the IN list,
        ' twice, {5} for RdnVta, and {6} for the FOR XML clause.
        StrSql = _
            String.Format(InfCta, "DECLARE @Prd varchar(20)      " & vbCrLf & _
            "SET @Prd = @PrdPrm   " & vbCrLf & _
            "DECLARE @FchEfc DateTime     " & vbCrLf & _
            "SET @FchEfc = @FchEfcPrm " & vbCrLf & _
            "DECLARE @SucPrc varchar(4)      " & vbCrLf & _
            "SET @SucPrc = @SucPrcPrm     " & vbCrLf & _
            vbCrLf & _
            "SELECT Prc.SucPrc, MonLprc, NomLprc, Prc.Lprc, Prc.StmVig, Prc.Prd, Prc.UmPrc, dbo.Cur_Rdn(PrcEln1, {5}) Prc" & vbCrLf & _
            "  FROM GE_Prc Prc" & vbCrLf & _
            "  LEFT JOIN GE_Lprc Lprc" & vbCrLf & _
            "    ON Lprc.Lprc = Prc.LPrc" & vbCrLf & _
            " INNER JOIN (" & vbCrLf & _
            "	 SELECT SucPrc, Lprc, MAX(StmVig) StmVig, Prd, UmPrc" & vbCrLf & _
            "  	   FROM GE_Prc Prc" & vbCrLf & _
            " 	  WHERE Prc.Prd = @Prd" & vbCrLf & _
            " 	    AND Prc.SucPrc = @SucPrc" & vbCrLf & _
            " 	    AND Prc.StmVig <= @FchEfc" & vbCrLf & _
            "	    AND Prc.Lprc IN ({4})" & vbCrLf & _
            "	  GROUP BY SucPrc, Lprc, Prd, UmPrc" & vbCrLf & _
            " ) Vig" & vbCrLf & _
            "    ON Vig.SucPrc = Prc.SucPrc" & vbCrLf & _
            "   AND Vig.Lprc = Prc.Lprc" & vbCrLf & _
            "   AND Vig.StmVig = Prc.StmVig" & vbCrLf & _
            "   AND Vig.Prd = Prc.Prd" & vbCrLf & _
            "   AND Vig.UmPrc = Prc.UmPrc" & vbCrLf & _
            " WHERE Prc.Prd = @Prd" & vbCrLf & _
            "   AND Prc.Lprc IN ({4})" & vbCrLf & _
            "   AND Lprc.MonLprc = @MonLprc" & vbCrLf & _
            " {6}", PrdEqu, FchEfc, SucPrc, MonLprc, InLPrc, RdnVta, Cmd)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@PrdPrm", If(PrdEqu, ""))
            wCmd.Parameters.AddWithValue("@FchEfcPrm", If(FchEfc, ""))
            wCmd.Parameters.AddWithValue("@SucPrcPrm", If(SucPrc, ""))
            ' @MonLprc is referenced directly in the outer WHERE, so it is bound under that exact
            ' name.
            wCmd.Parameters.AddWithValue("@MonLprc", If(MonLprc, ""))
            For I = 0 To LLPrcPrm.Count - 1
                wCmd.Parameters.AddWithValue("@Lprc" & I, LLPrcPrm(I))
            Next
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader
                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                ' No XML declaration is written; the fragment is wrapped only in <Lprcs>.
                SqlTmp = "<Lprcs><!-- Dalrenix Informatica -->" + sb.ToString + "</Lprcs>"
                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns Prd and DscPrd of GE_Prd rows as an indented UTF-8 document under a &lt;Prds&gt;
    ''' root, with one &lt;Itm&gt; element per row carrying both values as attributes.
    ''' </summary>
    Public Shared Function XML_PrdsObt(ByVal Whr As String) As String
        Dim Dta As New SqlDataAdapter
        Dim StrSql As String
        Dim Dtb As New DataTable
        Dim StrXml As String
        Dim SalXml As String
        Dim CodPrd As String
        Dim DscPrd As String

        StrXml = ""
        ' Whr is appended after the FROM line as it is, so it must be a complete clause including
        ' its keyword. Nothing or "" adds nothing, because VB treats Nothing as equal to "". Since
        ' Whr becomes part of the format string, braces in it make String.Format throw, and that
        ' happens before the Try.
        StrSql = String.Format("SELECT Prd, DscPrd " & vbCrLf & _
                               "  FROM GE_Prd " & vbCrLf & _
                               IIf(Whr <> "", Whr, ""))

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dta.SelectCommand = New SqlCommand(StrSql, wCn)

            Try

                wCn.Open()
                Dta.Fill(Dtb)

                ' With no rows StrXml stays "" and is returned as is, not as an empty root.
                If Dtb.Rows.Count > 0 Then

                    Dim Ms As New System.IO.MemoryStream
                    Dim Xmd As New XmlTextWriter(Ms, System.Text.Encoding.UTF8)
                    Xmd.Formatting = Formatting.Indented

                    With Xmd
                        ' Write the Xml declaration.
                        .WriteStartDocument()
                        .WriteStartElement("Prds")  ' Write the root Parent element.

                        For Each Dtr As DataRow In Dtb.Rows
                            ' CStr throws on a DBNull Prd or DscPrd, which turns the whole result
                            ' into <Err>.
                            CodPrd = CStr(Dtr("Prd"))
                            DscPrd = CStr(Dtr("DscPrd"))

                            .WriteStartElement("Itm")

                            ' WriteAttributeString escapes quotes, ampersands and angle brackets
                            ' in the values it writes.
                            .WriteAttributeString("Prd", CodPrd)
                            .WriteAttributeString("DscPrd", DscPrd)

                            .WriteEndElement()
                        Next
                        ' Write the End tag for the root element.
                        .WriteEndElement()
                        .WriteEndDocument()
                        .Flush()

                        Ms.Position = 0
                        ' StreamReader defaults to UTF-8, matching the writer, and the rewind just
                        ' above lets it read from the start of the stream.
                        Using stream As New StreamReader(Ms)
                            StrXml = stream.ReadToEnd
                        End Using

                        .Close()
                    End With
                End If

                Return StrXml

            Catch ex As Exception
                SalXml = String.Format("<Err>{0}</Err>", ex.Message)
                Return SalXml
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns one stored image for a code as Base64 inside a small UTF-8 document.
    ''' DMWeb.DT_PrdFotObt receives the trimmed code, the trimmed Vfot and NoUsarEqu, and decides
    ''' how equivalences are resolved.
    ''' </summary>
    Public Shared Function XML_PrdFotObt(ByVal Prd As String,
                                         ByVal Vfot As String,
                                        Optional ByVal NoUsarEqu As Boolean = False,
                                        Optional ByVal Enc As String = "iso-8859-1") As String
        Dim Dta As New SqlDataAdapter
        Dim Dtb As New DataTable
        Dim ErrNew As Exception = Nothing
        Dim SqlTmp As String
        Dim BinImg As String

        Dim Tb As DataTable
        Dim Dr As DataRow
        Dim PrdEqu As String
        Dim _IdEtd As String

        SqlTmp = ""

        PrdEqu = Prd.Trim
        _IdEtd = Vfot.Trim

        Try
            Tb = DMWeb.DT_PrdFotObt(PrdEqu, _IdEtd, NoUsarEqu, ErrNew)
            ' Rethrowing sends a reported failure into the same Catch as unexpected exceptions, so
            ' both give <Err>.
            If ErrNew IsNot Nothing Then Throw ErrNew

            ' Only the first row is used; with no rows the result is an empty string.
            If Tb.Rows.Count > 0 Then
                Dim Ms As New System.IO.MemoryStream
                Dr = Tb.Rows(0)

                ' The IdEtd from the row replaces the requested code in the output, so the
                ' document names the code under which the image was found.
                PrdEqu = Dr("IdEtd")

                ' Base64 makes the bytes valid as element text and grows them by a third: 4
                ' characters for each started group of 3 bytes, so a 10-byte image becomes 16
                ' characters. A DBNull Img fails the cast and yields <Err>.
                BinImg = Convert.ToBase64String(CType(Dr("Img"), Byte()))

                Dim Ms2 As New System.IO.MemoryStream

                Dim Xmd As New XmlTextWriter(Ms2, System.Text.Encoding.UTF8)
                Xmd.Formatting = Formatting.Indented

                With Xmd
                    ' Write the Xml declaration.
                    .WriteStartDocument()
                    ' The output shape is <PrdFot><IdEtd><IdEtd>code</IdEtd></IdEtd><Image
                    ' type="image/jpeg"><Image>data</Image></Image></PrdFot>. The type attribute
                    ' is fixed text, and the bytes themselves are not inspected.
                    .WriteStartElement("PrdFot")
                    .WriteStartElement("IdEtd")
                    .WriteElementString("IdEtd", PrdEqu)
                    .WriteEndElement()
                    .WriteStartElement("Image")
                    .WriteAttributeString("type", "image/jpeg")
                    .WriteElementString("Image", BinImg)
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndDocument()
                    .Flush()

                    ' The stream must be rewound before reading, and the reader's UTF-8 default
                    ' matches the writer's encoding.
                    Ms2.Position = 0
                    Using stream As New StreamReader(Ms2)
                        SqlTmp = stream.ReadToEnd
                    End Using

                    .Close()
                    Xmd = Nothing

                End With

            End If

        Catch ex As Exception
            SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
        End Try

        Return SqlTmp

    End Function

    ''' <summary>
    ''' Returns the GE_Prd record of one code under a &lt;rows&gt; root, whatever EsAtr selects.
    ''' LUmVta and LUmCmp are lists built by SQL functions with ',' as the separator, and the
    ''' numeric StPrd is turned into a label.
    ''' </summary>
    Public Shared Function XML_PrdObt(ByVal Prd As String,
                                      Optional ByVal EsAtr As Boolean = False,
                                      Optional ByVal NoUsarEqu As Boolean = False,
                                      Optional ByVal Enc As String = "iso-8859-1") As String
        Dim Dta As New SqlDataAdapter
        Dim Dtb As New DataTable
        Dim ErrNew As Exception = Nothing
        Dim StrSql As String
        Dim PrdEqu As String
        Dim SqlTmp As String
        Dim Cmd As String = ""

        SqlTmp = ""

        If NoUsarEqu Then
            PrdEqu = Prd.Trim
        Else
            PrdEqu = ""
            DMWeb.PrdxEqu_Bsc(Prd.Trim, PrdEqu, ErrNew)
        End If

        If ErrNew IsNot Nothing Then
            SqlTmp = String.Format("<Err>{0}</Err>", ErrNew.Message)
            Return SqlTmp
        End If

        If EsAtr Then
            Cmd = "FOR XML RAW"
        Else
            Cmd = "FOR XML AUTO, ELEMENTS"
        End If

        ' The CASE maps 3, 2 and 1 to labels; any other StPrd gives NULL, which FOR XML leaves
        ' out. Only {1}, the FOR XML clause, is in the template.
        StrSql = _
            String.Format("SELECT Prd.Prd, Prd.AbvPrd, Prd.DscPrd" & vbCrLf & _
                          ", dbo.LUmVta_Obt(Prd.Prd, ',') LUmVta" & vbCrLf & _
                          ", dbo.LUmCmp_Obt(Prd.Prd, ',') LUmCmp" & vbCrLf & _
                          ", LCiaAut" & vbCrLf & _
                          ", Case StPrd" & vbCrLf & _
                          "  When 3 Then 'Activo'" & vbCrLf & _
                          "  When 2 Then 'Bloqueado'" & vbCrLf & _
                          "  When 1 Then 'Inactivo' End StPrd" & vbCrLf & _
                          "  FROM GE_Prd Prd" & vbCrLf & _
                          " WHERE Prd.Prd = @Prd {1}", PrdEqu, Cmd)

        Using wCn As New SqlConnection(GenSQL.CnxStr_Obt)
            Dim wCmd As New SqlCommand(StrSql, wCn)
            wCmd.Parameters.AddWithValue("@Prd", If(PrdEqu, ""))
            Dim sb As New System.Text.StringBuilder

            Try
                wCn.Open()

                Dim xmlRd As XmlReader = wCmd.ExecuteXmlReader
                xmlRd.Read()

                'Mientras no termine el Dataset
                While (xmlRd.ReadState <> ReadState.EndOfFile)
                    sb.Append(xmlRd.ReadOuterXml)
                End While

                ' Close the XmlReader.
                xmlRd.Close()

                SqlTmp = "<?xml version='1.0' encoding='" + Enc + "' standalone='yes'?><!-- Dalrenix Informatica --><rows>" + sb.ToString + "</rows>"
                Return SqlTmp

            Catch ex As Exception
                SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
                Return SqlTmp
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Builds one nested document from the DataSet that DMWeb.DS_PrdEXObt returns. For each row of
    ''' its "Prd" table, the code's own fields are followed by &lt;Cats&gt;, &lt;Cdus&gt;,
    ''' &lt;Cmus&gt;, &lt;Equs&gt;, &lt;Agps&gt; and &lt;Lprcs&gt; groups, filled from child rows
    ''' through the named relations.
    ''' </summary>
    Public Shared Function XML_PrdEXObt(ByVal Prd As String,
                                        Optional ByVal NoUsarEqu As Boolean = False,
                                        Optional ByVal Enc As String = "iso-8859-1") As String
        ' InvariantCulture keeps the Prc text independent of the server culture.
        Dim InfCta As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim Ds As New DataSet
        Dim ErrNew As Exception = Nothing
        Dim PrdEqu As String
        Dim SqlTmp As String

        SqlTmp = ""
        PrdEqu = Prd.Trim

        Try
            Ds = DMWeb.DS_PrdEXObt(PrdEqu, NoUsarEqu, ErrNew)
            ' Reported failures are rethrown so the Catch below gives <Err> for them as well.
            If ErrNew IsNot Nothing Then Throw ErrNew

            Dim ms As New System.IO.MemoryStream
            Dim Xmd As New XmlTextWriter(ms, System.Text.Encoding.GetEncoding(Enc))

            Xmd.Formatting = Formatting.Indented

            ' The DataSet must contain a "Prd" table, the relations FKPrd_Cat, FKPrd_Cdu,
            ' FKPrd_Cmu, FKPrd_Equ, FKPrd_Agp and FKPrd_Prc, and the column names read below. A
            ' missing table or relation makes the lookup return Nothing or throw, and the result
            ' becomes <Err>.
            With Xmd
                ' Write the Xml declaration.
                .WriteStartDocument()

                ' Write the root Parent element.
                .WriteStartElement("Prd")

                ' Write the Parent elements.
                For Each dtrPrd As DataRow In Ds.Tables("Prd").Rows
                    ' Write the first child.
                    .WriteElementString("Prd", dtrPrd("Prd").ToString)    ' Allow for NULL data.
                    ' The root element is itself named Prd, and each product row writes its fields
                    ' directly under it. With several rows the document still has one root, and
                    ' the sequence of fields and groups repeats once per row.
                    .WriteElementString("AbvPrd", dtrPrd("AbvPrd").ToString)    ' Allow for NULL data.
                    .WriteElementString("DscPrd", dtrPrd("DscPrd").ToString)    ' Allow for NULL data.
                    .WriteElementString("LUmVta", dtrPrd("LUmVta").ToString)    ' Allow for NULL data.
                    .WriteElementString("LUmCmp", dtrPrd("LUmCmp").ToString)    ' Allow for NULL data.
                    .WriteElementString("LCiaAut", dtrPrd("LCiaAut").ToString)    ' Allow for NULL data.
                    .WriteElementString("StPrd", dtrPrd("StPrd").ToString)    ' Allow for NULL data.

                    ' Each group element is written even when it has no child rows, producing for
                    ' instance an empty <Cats /> element.
                    .WriteStartElement("Cats")

                    ' GetChildRows follows the relation from this product row, so each group lists
                    ' only rows whose key matches this Prd.
                    For Each dtrChild As Data.DataRow In dtrPrd.GetChildRows(Ds.Relations("FKPrd_Cat"))
                        .WriteStartElement("Cat")
                        .WriteElementString("Cat", dtrChild("Cat").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomCat", dtrChild("NomCat").ToString)    ' Allow for NULL data.
                        .WriteElementString("VlrCat", dtrChild("VlrCat").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomVlrCat", dtrChild("NomVlrCat").ToString)    ' Allow for NULL data.
                        .WriteEndElement()    ' Write the Child element.
                    Next

                    .WriteEndElement()

                    .WriteStartElement("Cdus")

                    For Each dtrChild As Data.DataRow In dtrPrd.GetChildRows(Ds.Relations("FKPrd_Cdu"))
                        .WriteStartElement("Cdu")
                        .WriteElementString("Cdu", dtrChild("Cdu").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomCdu", dtrChild("NomCdu").ToString)    ' Allow for NULL data.
                        .WriteElementString("VlrA", dtrChild("VlrA").ToString)    ' Allow for NULL data.
                        .WriteEndElement()    ' Write the Child element.
                    Next

                    .WriteEndElement()

                    .WriteStartElement("Cmus")

                    For Each dtrChild As Data.DataRow In dtrPrd.GetChildRows(Ds.Relations("FKPrd_Cmu"))
                        .WriteStartElement("Cmu")
                        .WriteElementString("Cmu", dtrChild("Cmu").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomCmu", dtrChild("NomCmu").ToString)    ' Allow for NULL data.
                        .WriteElementString("VlrCmu", dtrChild("VlrCmu").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomVlrCmu", dtrChild("NomVlrCmu").ToString)    ' Allow for NULL data.
                        .WriteEndElement()    ' Write the Child element.
                    Next

                    .WriteEndElement()

                    .WriteStartElement("Equs")

                    For Each dtrChild As Data.DataRow In dtrPrd.GetChildRows(Ds.Relations("FKPrd_Equ"))
                        .WriteStartElement("Equ")
                        .WriteElementString("Equ", dtrChild("Equ").ToString)    ' Allow for NULL data.
                        .WriteElementString("UmPrd", dtrChild("UmPrd").ToString)    ' Allow for NULL data.
                        .WriteElementString("TipOri", dtrChild("TipOri").ToString)    ' Allow for NULL data.
                        .WriteElementString("Ori", dtrChild("Ori").ToString)    ' Allow for NULL data.
                        .WriteEndElement()    ' Write the Child element.
                    Next

                    .WriteEndElement()

                    .WriteStartElement("Agps")

                    For Each dtrChild As Data.DataRow In dtrPrd.GetChildRows(Ds.Relations("FKPrd_Agp"))
                        .WriteStartElement("Agp")
                        .WriteElementString("Agp", dtrChild("Agp").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomAgp", dtrChild("NomAgp").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomSgm1", dtrChild("NomSgm1").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomSgm2", dtrChild("NomSgm2").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomSgm3", dtrChild("NomSgm3").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomSgm4", dtrChild("NomSgm4").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomSgm5", dtrChild("NomSgm5").ToString)    ' Allow for NULL data.
                        .WriteElementString("NomSgm6", dtrChild("NomSgm6").ToString)    ' Allow for NULL data.
                        .WriteElementString("Grp", dtrChild("Grp").ToString)    ' Allow for NULL data.
                        .WriteEndElement()    ' Write the Child element.
                    Next

                    .WriteEndElement()

                    .WriteStartElement("Lprcs")

                    For Each dtrChild As Data.DataRow In dtrPrd.GetChildRows(Ds.Relations("FKPrd_Prc"))
                        .WriteStartElement("Prc")
                        ' Lprc becomes an element whose text is the list code and whose attributes
                        ' carry MonLprc and SucPrc.
                        .WriteStartElement("Lprc")
                        .WriteAttributeString("MonLprc", dtrChild("MonLprc").ToString)    ' Allow for NULL data.
                        .WriteAttributeString("SucPrc", dtrChild("SucPrc").ToString)    ' Allow for NULL data.
                        .WriteString(dtrChild("Lprc").ToString)    ' Allow for NULL data.
                        .WriteEndElement()    ' Write the Child element.
                        ' StmVig goes through ToString, so a date comes out in the current
                        ' culture's format, while Prc uses a fixed invariant pattern.
                        .WriteElementString("StmVig", dtrChild("StmVig").ToString)    ' Allow for NULL data.
                        .WriteElementString("UmPrc", dtrChild("UmPrc").ToString)    ' Allow for NULL data.
                        ' "#,##0.00" groups thousands with commas and keeps two decimals, so
                        ' 1234.5 becomes "1,234.50".
                        .WriteElementString("Prc", String.Format(InfCta, "{0:#,##0.00}", dtrChild("PrcEln1")))
                        .WriteEndElement()    ' Write the Child element.
                    Next

                    .WriteEndElement()

                Next
                ' Write the End tag for the root element.
                .WriteEndElement()

                .WriteEndDocument()
                .Flush()

                ' The stream is rewound before reading, and the reader decodes with the same Enc
                ' encoding the writer used.
                ms.Position = 0
                Using stream As New StreamReader(ms, System.Text.Encoding.GetEncoding(Enc))
                    SqlTmp = stream.ReadToEnd
                End Using

                .Close()
                Xmd = Nothing
            End With

        Catch ex As Exception
            SqlTmp = String.Format("<Err>{0}</Err>", ex.Message)
        End Try

        Return SqlTmp
    End Function

    ''' <summary>
    ''' Builds a standalone error document whose root is lowercase &lt;err&gt;, unlike the
    ''' &lt;Err&gt; fragment the other functions return. XML names are case-sensitive, so a caller
    ''' matching element names must check both spellings.
    ''' </summary>
    Public Shared Function XML_Err(ByVal Msg As String) As String
        Return "<?xml version='1.0' encoding='ISO-8859-1' standalone='yes'?>" & vbCrLf &
                "<err>" + Msg + "</err>"
    End Function

#End Region

End Class
