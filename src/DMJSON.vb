' Wraps data-access routines as indented JSON text, so each public function returns a string
' instead of a table and reports failure inside that same string. Most functions follow one path.
' They trim the product code and, unless NoUsarEqu is set, pass it through PrdxEqu_Bsc. They then
' call a matching DT_ or DS_ routine that may fill an exception variable, and serialize either the
' result or the exception with Json.NET. All members are Shared and keep no state between calls,
' so they can be called in any order. Error output has more than one format, so callers must
' inspect the text to tell data from failure.
Imports Dalrenix.DMWeb
Imports System.Data.SqlClient
Imports System.Globalization
Imports Newtonsoft.Json
''' <summary>
''' Holds only Shared functions; nothing here needs an instance, and the data routines and
''' PrdxEqu_Bsc are reached through the imported Dalrenix.DMWeb namespace.
''' </summary>
Public Class DMJSON

    ''' <summary>
    ''' Template for most functions below, with three separate exits for failure: a lookup error, an
    ''' error reported by the data routine through Ierr, and a thrown exception. Each exit returns
    ''' JSON text, so on success or failure the caller receives a string and never a thrown error
    ''' from the Try section.
    ''' </summary>
    Public Shared Function JSON_AgpsObt(ByVal Prd As String, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        ' With NoUsarEqu True the code is used as given after trimming, for example " ABC "
        ' becomes "ABC". Otherwise PrdxEqu_Bsc decides what Prd1 ends up holding.
        If NoUsarEqu Then
            ' A Nothing Prd fails on Trim here, before any Try block, so that exception reaches
            ' the caller instead of being turned into JSON.
            Prd1 = Prd.Trim
        Else
            ' Prd1 starts empty so it holds a value even if the lookup does not set it; afterwards
            ' Prd1 and Ierr carry whatever PrdxEqu_Bsc left in them.
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        ' A lookup failure stops the function before any data query runs. The whole exception
        ' object, including its message and stack trace, is serialized in place of rows.
        If Not Ierr Is Nothing Then
            Rta = JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            Return Rta
        End If

        Try
            ' Ierr is reused as the output of the data call. It is known to be Nothing at this
            ' point, so any value after the call comes from DT_Agps alone.
            DT = DT_Agps(Prd1, NoUsarEqu, Ierr)
            If Ierr Is Nothing Then
                ' Json.NET writes a DataTable as an array with one object per row, keyed by column
                ' name; Indented spreads it over several lines.
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            ' Catches exceptions from both the data call and the serializer and turns them into
            ' the same kind of JSON as a reported error.
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Same flow as JSON_AgpsObt, with DT_Alts as the data source.
    ''' </summary>
    Public Shared Function JSON_AltsObt(ByVal Prd As String, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            Rta = JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            Return Rta
        End If

        Try
            DT = DT_Alts(Prd1, NoUsarEqu, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Same flow as JSON_AgpsObt, with DT_Cats as the data source.
    ''' </summary>
    Public Shared Function JSON_CatsObt(ByVal Prd As String, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            Rta = JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            Return Rta
        End If

        Try
            DT = DT_Cats(Prd1, NoUsarEqu, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' The date strings and LTipCcmp are forwarded unchanged and are not parsed here, so checking
    ''' their format is left to DT_Ccmps.
    ''' </summary>
    Public Shared Function JSON_CcmpsObt(ByVal Prd As String, ByVal FchDes As String, ByVal FchHas As String, ByVal LTipCcmp() As String, Optional ByVal EsAtr As Boolean = False, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            Rta = JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            Return Rta
        End If

        Try
            DT = DT_Ccmps(Prd1, FchDes, FchHas, LTipCcmp, NoUsarEqu, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Same flow as JSON_AgpsObt, with DT_Cdus as the data source.
    ''' </summary>
    Public Shared Function JSON_CdusObt(ByVal Prd As String, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            Rta = JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            Return Rta
        End If

        Try
            DT = DT_Cdus(Prd1, NoUsarEqu, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Has no product resolution step. Clt is passed to DT_Clt_Obt without trimming, so surrounding
    ''' spaces reach the query.
    ''' </summary>
    Public Shared Function JSON_CltObt(ByVal Clt As String) As String
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Try
            DT = DT_Clt_Obt(Clt, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Takes no input and serializes the full result of DT_Clts_Obt. It is declared with no return
    ''' type, but every path returns a String.
    ''' </summary>
    Public Shared Function JSON_CltsObt()
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Try
            DT = DT_Clts_Obt(Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' FltNom goes to DT_Clt_BscXNom exactly as received. Errors come back as serialized exception
    ''' JSON, as in the other wrappers.
    ''' </summary>
    Public Shared Function JSON_Clt_BscXNom(ByVal FltNom As String)
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Try
            DT = DT_Clt_BscXNom(FltNom, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Same flow as JSON_AgpsObt, with DT_Cmus as the data source.
    ''' </summary>
    Public Shared Function JSON_CmusObt(ByVal Prd As String, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            Rta = JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            Return Rta
        End If

        Try
            DT = DT_Cmus(Prd1, NoUsarEqu, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Has no Try block, so any exception from DT_Dat or the serializer propagates to the caller.
    ''' DT_Dat receives the two dates first and then BD and Srv, which is a different order from
    ''' this function's parameters.
    ''' </summary>
    Public Shared Function JSON_DatID(ByVal BD As String, Srv As String, ByVal FchIniA As String, ByVal FchExpA As String) As String
        Dim Rta As String

        Rta = JsonConvert.SerializeObject(DT_Dat(FchIniA, FchExpA, BD, Srv), Formatting.Indented)
        Return Rta
    End Function
    ''' <summary>
    ''' Only Prd is trimmed and resolved; Suc and UmPsn go to DT_DisgObt untouched.
    ''' </summary>
    Public Shared Function JSON_DisgObt(ByVal Suc As String, ByVal Prd As String, ByVal UmPsn As String, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            Rta = JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            Return Rta
        End If

        Try
            DT = DT_DisgObt(Suc, Prd1, UmPsn, NoUsarEqu, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Same flow as JSON_AgpsObt, with DT_DscEtds as the data source.
    ''' </summary>
    Public Shared Function JSON_DscEtdsObt(ByVal Prd As String, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            Rta = JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            Return Rta
        End If

        Try
            DT = DT_DscEtds(Prd1, NoUsarEqu, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Prd is passed raw, without trimming and without the PrdxEqu_Bsc step the other product
    ''' functions use.
    ''' </summary>
    Public Shared Function JSON_EqusObt(ByVal Prd As String) As String
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Try
            DT = DT_Equs(Prd, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Returns a serialized DataSet, which Json.NET writes as one object with a property per table
    ''' name, each holding that table's rows. The declared type is Object, but every path returns a
    ''' String.
    ''' </summary>
    Public Shared Function JSON_IvnAlmObt(ByVal Suc As String, ByVal Prd As String, Optional ByVal LAlm() As String = Nothing, Optional ByVal NoUsarEqu As Boolean = False) As Object
        Dim DS As New DataSet
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            ' Here a lookup failure yields the text <Err>message</Err> instead of serialized
            ' exception JSON. Only the message survives and the stack trace is dropped.
            Rta = String.Format("<Err>{0}</Err>", Ierr.Message)
            Return Rta
        End If

        Try
            ' The DataSet created in the declaration is replaced by whatever DS_IvnAlm returns.
            ' LAlm, which may be Nothing, is forwarded unchanged after Ierr in the argument order.
            DS = DS_IvnAlm(Suc, Prd1, Ierr, LAlm, NoUsarEqu)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DS, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' NoUsarEqu affects only the lookup step here, because DS_IvnSuc receives just the code and
    ''' the error variable.
    ''' </summary>
    Public Shared Function JSON_IvnSucObt(ByVal Prd As String, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DS As New DataSet
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            Rta = String.Format("<Err>{0}</Err>", Ierr.Message)
            Return Rta
        End If

        Try
            DS = DS_IvnSuc(Prd1, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DS, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' The literal False sits between Ierr and NoUsarEqu in the call below, so callers of this
    ''' function cannot change that argument.
    ''' </summary>
    Public Shared Function JSON_PrcsObt(ByVal Prd As String, ByVal FchEfc As String, ByVal MonLprc As String, ByVal SucPrc As String, ByVal LLPrc As String(), Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DT As New DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            ' Uses the same <Err> text format as JSON_IvnAlmObt for lookup failures, while later
            ' failures still come back as serialized exceptions.
            Rta = String.Format("<Err>{0}</Err>", Ierr.Message)
            Return Rta
        End If

        Try
            DT = DT_PrcsObt(Prd1, FchEfc, MonLprc, SucPrc, LLPrc, Ierr, False, NoUsarEqu)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Serializes a DataSet, so the output is keyed by table name rather than being a single row
    ''' array.
    ''' </summary>
    Public Shared Function JSON_PrdEXObt(ByVal Prd As String, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DS As New DataSet
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            Rta = String.Format("<Err>{0}</Err>", Ierr.Message)
            Return Rta
        End If

        Try
            DS = DS_PrdEXObt(Prd1, NoUsarEqu, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DS, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function

    ''' <summary>
    ''' Has no product resolution step. Flt, Cia and OrdBy, which defaults to "DscPrd", are
    ''' forwarded to DT_F2_PrdFlt, and any error it reports is collected in the local IErrFlt before
    ''' being serialized into the returned text.
    ''' </summary>
    Public Shared Function JSON_PrdFltObt(ByVal Flt As String, Cia As String, ByRef Ierr As Exception, Optional ByVal OrdBy As String = "DscPrd") As String
        Dim DT As New DataTable
        Dim IErrFlt As Exception = Nothing
        Dim Rta As String = ""

        Try
            DT = DT_F2_PrdFlt(Flt, Cia, IErrFlt, OrdBy)
            If IErrFlt Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(IErrFlt, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try

        Return Rta
    End Function
    ''' <summary>
    ''' Reads a fixed two-column lookup of Prd and DscPrd from GE_Prd, so every call issues the same
    ''' request.
    ''' </summary>
    Public Shared Function JSON_Prds_Obt() As String
        Dim culture As CultureInfo = CultureInfo.InvariantCulture
        Dim DT As DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Try
            DT = Tbl_Lookup_Obt("GE_Prd", New String() {"Prd", "DscPrd"}, Ierr)
            If Ierr Is Nothing Then
                Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try
        Return Rta
    End Function
    ''' <summary>
    ''' Always trims both Prd and Vfot and never calls PrdxEqu_Bsc itself; NoUsarEqu is only
    ''' forwarded to DT_PrdFotObt.
    ''' </summary>
    Public Shared Function JSON_PrdFotObt(ByVal Prd As String, ByVal Vfot As String, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim SQLAdpt As New SqlDataAdapter
        Dim DT As New DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String = ""
        Dim Prd1 As String
        Dim Vfot1 As String

        Prd1 = Prd.Trim
        Vfot1 = Vfot.Trim

        Try
            DT = DT_PrdFotObt(Prd1, Vfot1, NoUsarEqu, Ierr)
            If Ierr Is Nothing Then
                ' A serializer failure is written to the console and not rethrown. Rta keeps its
                ' initial empty string, so the caller gets "" instead of JSON.
                Try
                    Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
                Catch ex As Exception
                    Console.Write(ex.Message)
                End Try
            Else
                Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
            End If
        Catch ex As Exception
            Return JsonConvert.SerializeObject(ex, Formatting.Indented)
        End Try

        Return Rta
    End Function

    ''' <summary>
    ''' Three failure formats meet here. A lookup error or a thrown exception gives
    ''' &lt;Err&gt;message&lt;/Err&gt;, while an error reported by DT_EstdObt through Ierr gives
    ''' serialized exception JSON.
    ''' </summary>
    Public Shared Function JSON_EstdObt(ByVal Prd As String, ByVal FchDes As String, ByVal FchHas As String, ByVal Suc As String, ByVal Mon As String, ByVal OpDocCmp As String, ByVal OpDocVta As String, ByVal LCia() As String, Optional ByVal EsAtr As Boolean = False, Optional ByVal NoUsarEqu As Boolean = False) As String
        Dim DT As New DataTable
        Dim Ierr As Exception = Nothing
        Dim Rta As String
        Dim Prd1 As String

        If NoUsarEqu Then
            Prd1 = Prd.Trim
        Else
            Prd1 = ""
            PrdxEqu_Bsc(Prd.Trim, Prd1, Ierr)
        End If
        If Not Ierr Is Nothing Then
            Rta = String.Format("<Err>{0}</Err>", Ierr.Message)
            Return Rta
        End If

        ' The connection built from CnxStr_Obt() is disposed at End Using, including when the
        ' Return inside the block leaves early.
        Using SqlCnt As New SqlConnection(CnxStr_Obt())
            Try
                DT = DT_EstdObt(Prd1, FchDes, FchHas, Suc, Mon, OpDocCmp, OpDocVta, LCia, NoUsarEqu, Ierr)
                If Ierr Is Nothing Then
                    Rta = JsonConvert.SerializeObject(DT, Formatting.Indented)
                Else
                    Return JsonConvert.SerializeObject(Ierr, Formatting.Indented)
                End If
            Catch ex As Exception
                ' A thrown exception does not return at once. Rta is set, flow continues past End
                ' Using, and the function returns from the final line.
                Rta = String.Format("<Err>{0}</Err>", ex.Message)
            End Try
        End Using

        Return Rta
    End Function

End Class
