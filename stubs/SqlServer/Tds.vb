' Sustituto de SQL Server: una conexión TDS 7.4 (PRELOGIN sin encriptación, LOGIN7, lotes SQL,
' RPC sp_executesql, ATTENTION), con las formas que acepta el SqlClient de Mono.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text

Public Class CnxTds

    Private Const TamPqt As Integer = 4096
    Private Shared ReadOnly Clc As Byte() = {&H9, &H4, &HD0, &H0, &H34} 'SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Cp1252 As Encoding

    Private ReadOnly Cli As TcpClient
    Private ReadOnly Strm As NetworkStream
    Private ReadOnly Bd As BdSql

    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Cp1252 = Encoding.GetEncoding(1252)
    End Sub

    Public Sub New(Cli As TcpClient, Bd As BdSql)
        Me.Cli = Cli
        Me.Bd = Bd
        Strm = Cli.GetStream
    End Sub

    Public Sub Pro()
        Try
            Do
                Dim Tip As Byte
                Dim Msg = Msg_Lee(Tip)
                If Msg Is Nothing Then Exit Do
                Select Case Tip
                    Case &H12
                        Msg_Escr({&H0, &H0, &HB, &H0, &H6, &H1, &H0, &H11, &H0, &H1, &HFF, &HF, &H0, &H7, &HD0, &H0, &H0, &H2})
                    Case &H10
                        Msg_Escr(Login_Rsp(Msg))
                    Case &H1
                        Dim Pos = BitConverter.ToInt32(Msg, 0)
                        Msg_Escr(Lote_Rsp(Encoding.Unicode.GetString(Msg, Pos, Msg.Length - Pos), New Dictionary(Of String, Object)))
                    Case &H3
                        Msg_Escr(Rpc_Rsp(Msg))
                    Case &H6
                        Msg_Escr(Done(&H20, 0, 0))
                    Case Else
                        Msg_Escr(Done(0, 0, 0))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString)
        Finally
            Cli.Close()
        End Try
    End Sub

#Region "Paquetes"

    ''' <summary>Lee un mensaje completo (hasta el paquete con EOM); Nothing al cerrar la conexión</summary>
    Private Function Msg_Lee(ByRef Tip As Byte) As Byte()
        Dim Msg As New MemoryStream
        Dim Enc(7) As Byte
        Do
            If Not Lee(Enc, 8) Then Return Nothing
            Tip = Enc(0)
            Dim Lng = (CInt(Enc(2)) << 8) Or Enc(3)
            Dim Dat(Lng - 9) As Byte
            If Not Lee(Dat, Lng - 8) Then Return Nothing
            Msg.Write(Dat, 0, Dat.Length)
            If (Enc(1) And 1) = 1 Then Return Msg.ToArray
        Loop
    End Function

    Private Function Lee(Buf As Byte(), Cnt As Integer) As Boolean
        Dim Pos = 0
        While Pos < Cnt
            Dim N = Strm.Read(Buf, Pos, Cnt - Pos)
            If N = 0 Then Return False
            Pos += N
        End While
        Return True
    End Function

    ''' <summary>Escribe la respuesta en paquetes de tipo 4; el último lleva EOM</summary>
    Private Sub Msg_Escr(Dat As Byte())
        Dim Pos = 0
        Dim Num As Byte = 1
        Do
            Dim Cnt = Math.Min(TamPqt - 8, Dat.Length - Pos)
            Dim EsUlt = Pos + Cnt >= Dat.Length
            Dim Pqt(Cnt + 7) As Byte
            Pqt(0) = &H4
            Pqt(1) = If(EsUlt, 1, 0)
            Pqt(2) = CByte((Cnt + 8) >> 8)
            Pqt(3) = CByte((Cnt + 8) And &HFF)
            Pqt(5) = 51
            Pqt(6) = Num
            Array.Copy(Dat, Pos, Pqt, 8, Cnt)
            Strm.Write(Pqt, 0, Pqt.Length)
            Pos += Cnt
            Num = CByte((Num + 1) Mod 256)
            If EsUlt Then Exit Do
        Loop
    End Sub

#End Region

#Region "Login y lotes"

    ''' <summary>
    ''' Any LOGIN7 is accepted: the user name and password are never read or checked. The database
    ''' named at offset 68 is reported as the current one without checking that it exists. SQL
    ''' Server instead rejects a bad login or an unknown database with an error.
    ''' </summary>
    Private Function Login_Rsp(Msg As Byte()) As Byte()
        Dim BD As String = Txt_Lee(Msg, 68)
        Dim W As New BinaryWriter(New MemoryStream)

        'ENVCHANGE 7: intercalación (necesaria para los comandos con parámetros)
        W.Write(CByte(&HE3)) : W.Write(CUShort(8)) : W.Write(CByte(7)) : W.Write(CByte(5)) : W.Write(Clc) : W.Write(CByte(0))
        ' The packet size is always announced as 4096, whatever size the client asked for in
        ' LOGIN7, whereas SQL Server normally takes the size the client requested.
        EnvChg(W, 4, "4096", "4096")
        EnvChg(W, 1, BD, "")

        Dim Nom = "Microsoft SQL Server"
        W.Write(CByte(&HAD)) : W.Write(CUShort(1 + 4 + 1 + Nom.Length * 2 + 4))
        W.Write(CByte(1)) : W.Write({CByte(&H74), CByte(0), CByte(0), CByte(4)})
        W.Write(CByte(Nom.Length)) : W.Write(Encoding.Unicode.GetBytes(Nom))
        W.Write({CByte(&HF), CByte(0), CByte(7), CByte(&HD0)})
        W.Write(Done(0, 0, 0))
        Return CType(W.BaseStream, MemoryStream).ToArray
    End Function

    Private Shared Function Txt_Lee(Msg As Byte(), Off As Integer) As String
        Dim Pos = BitConverter.ToUInt16(Msg, Off)
        Dim Lng = BitConverter.ToUInt16(Msg, Off + 2)
        Return Encoding.Unicode.GetString(Msg, Pos, Lng * 2)
    End Function

    Private Shared Sub EnvChg(W As BinaryWriter, Tip As Byte, Nvo As String, Ant As String)
        W.Write(CByte(&HE3)) : W.Write(CUShort(3 + (Nvo.Length + Ant.Length) * 2))
        W.Write(Tip)
        W.Write(CByte(Nvo.Length)) : W.Write(Encoding.Unicode.GetBytes(Nvo))
        W.Write(CByte(Ant.Length)) : W.Write(Encoding.Unicode.GetBytes(Ant))
    End Sub

    ''' <summary>Ejecuta un lote y devuelve sus conjuntos de resultados y cuentas de filas; un error va como token ERROR</summary>
    Private Function Lote_Rsp(Sql As String, Pmts As Dictionary(Of String, Object)) As Byte()
        Dim W As New BinaryWriter(New MemoryStream)
        Dim Rsls As New List(Of Rsl)
        Dim Err As String = Nothing

        Try
            Bd.Lote_Ejc(Sql, Pmts, Rsls)
        Catch ex As Exception
            Err = ex.Message
        End Try

        For i = 0 To Rsls.Count - 1
            Dim Mas = i < Rsls.Count - 1 OrElse Err IsNot Nothing
            If Rsls(i).Cols Is Nothing Then
                W.Write(Done(CUShort(&H10 Or If(Mas, 1, 0)), &HC3, Rsls(i).NumFil))
            Else
                Rsl_Escr(W, Rsls(i))
                W.Write(Done(CUShort(&H10 Or If(Mas, 1, 0)), &HC1, Rsls(i).Fils.Count))
            End If
        Next

        If Err IsNot Nothing Then
            Err_Escr(W, Err)
            W.Write(Done(2, 0, 0))
        ElseIf Rsls.Count = 0 Then
            W.Write(Done(0, 0, 0))
        End If
        Return CType(W.BaseStream, MemoryStream).ToArray
    End Function

    ''' <summary>RPC sp_executesql: @stmt, @params y los valores de los parámetros</summary>
    Private Function Rpc_Rsp(Msg As Byte()) As Byte()
        Dim Pos = BitConverter.ToInt32(Msg, 0)
        Dim LngNom = BitConverter.ToUInt16(Msg, Pos) : Pos += 2
        Dim Proc As String
        If LngNom = &HFFFF Then
            Proc = BitConverter.ToUInt16(Msg, Pos).ToString : Pos += 2
        Else
            Proc = Encoding.Unicode.GetString(Msg, Pos, LngNom * 2) : Pos += LngNom * 2
        End If
        Pos += 2 'OptionFlags

        Dim Vlrs As New List(Of KeyValuePair(Of String, Object))
        While Pos < Msg.Length
            Dim LngPmt = Msg(Pos) : Pos += 1
            Dim Nom = Encoding.Unicode.GetString(Msg, Pos, LngPmt * 2) : Pos += LngPmt * 2
            Pos += 1 'Status
            Vlrs.Add(New KeyValuePair(Of String, Object)(Nom, Pmt_Lee(Msg, Pos)))
        End While

        ' Only procedure id 10 (sp_executesql) is run. Any other procedure, given by id or by
        ' name, gets an error, unlike SQL Server, which runs any stored procedure that exists.
        If Proc <> "10" Then
            Dim W As New BinaryWriter(New MemoryStream)
            Err_Escr(W, $"Procedimiento no soportado por el sustituto: {Proc}")
            W.Write(Done(2, 0, 0))
            Return CType(W.BaseStream, MemoryStream).ToArray
        End If

        Dim Pmts As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each Kv In Vlrs.Skip(2)
            Pmts(Kv.Key) = Kv.Value
        Next
        Return Lote_Rsp(CStr(Vlrs(0).Value), Pmts)
    End Function

    ''' <summary>Lee TYPE_INFO y el valor de un parámetro RPC</summary>
    Private Shared Function Pmt_Lee(M As Byte(), ByRef Pos As Integer) As Object
        Dim Tip = M(Pos) : Pos += 1
        Select Case Tip
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD 'nvarchar, nchar, varchar, char, varbinary, binary
                Dim Max = BitConverter.ToUInt16(M, Pos) : Pos += 2
                If Tip <> &HA5 AndAlso Tip <> &HAD Then Pos += 5
                Dim Byts As Byte()
                If Max = &HFFFF Then
                    Byts = Plp_Lee(M, Pos)
                Else
                    Dim Lng = BitConverter.ToUInt16(M, Pos) : Pos += 2
                    If Lng = &HFFFF Then
                        Byts = Nothing
                    Else
                        Byts = M.Skip(Pos).Take(Lng).ToArray : Pos += Lng
                    End If
                End If
                If Byts Is Nothing Then Return DBNull.Value
                If Tip = &HE7 OrElse Tip = &HEF Then Return Encoding.Unicode.GetString(Byts)
                If Tip = &HA7 OrElse Tip = &HAF Then Return Cp1252.GetString(Byts)
                Return Byts
            Case &H28 'date
                Dim Lng = M(Pos) : Pos += 1
                If Lng = 0 Then Return DBNull.Value
                Dim Dia = M(Pos) Or (CInt(M(Pos + 1)) << 8) Or (CInt(M(Pos + 2)) << 16) : Pos += 3
                Return New Date(1, 1, 1).AddDays(Dia)
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24, &H2A, &H6A, &H6C
                Dim Prc, Esc As Byte
                Dim MaxLng = M(Pos) : Pos += 1
                If Tip = &H6A OrElse Tip = &H6C Then
                    Prc = M(Pos) : Esc = M(Pos + 1) : Pos += 2
                ElseIf Tip = &H2A Then
                    Esc = MaxLng
                End If
                Dim Lng = M(Pos) : Pos += 1
                If Lng = 0 Then Return DBNull.Value
                Dim V = M.Skip(Pos).Take(Lng).ToArray : Pos += Lng
                Select Case Tip
                    Case &H26
                        Select Case Lng
                            Case 1 : Return CInt(V(0))
                            Case 2 : Return CInt(BitConverter.ToInt16(V, 0))
                            Case 4 : Return BitConverter.ToInt32(V, 0)
                            Case Else : Return BitConverter.ToInt64(V, 0)
                        End Select
                    Case &H68 : Return V(0) <> 0
                    Case &H6D : Return If(Lng = 4, CDbl(BitConverter.ToSingle(V, 0)), BitConverter.ToDouble(V, 0))
                    Case &H6F
                        If Lng = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(V, 0)).AddMinutes(BitConverter.ToUInt16(V, 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(V, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(V, 4) * 10 / 3.0))
                    Case &H6E
                        If Lng = 4 Then Return BitConverter.ToInt32(V, 0) / 10000D
                        Return ((CLng(BitConverter.ToInt32(V, 0)) << 32) Or BitConverter.ToUInt32(V, 4)) / 10000D
                    Case &H24 : Return New Guid(V).ToString
                    Case &H2A
                        Dim LngHra = Lng - 3
                        Dim Hra As Long = 0
                        For i = LngHra - 1 To 0 Step -1
                            Hra = (Hra << 8) Or V(i)
                        Next
                        Dim Dia = V(LngHra) Or (CInt(V(LngHra + 1)) << 8) Or (CInt(V(LngHra + 2)) << 16)
                        Return New Date(1, 1, 1).AddDays(Dia).AddTicks(Hra * CLng(Math.Pow(10, 7 - Esc)))
                    Case Else 'decimal / numeric
                        Dim Mag As New BigInteger(V.Skip(1).Concat({CByte(0)}).ToArray)
                        Dim Vlr = CDec(Mag) / CDec(Math.Pow(10, Esc))
                        Return If(V(0) = 0, -Vlr, Vlr)
                End Select
        End Select
        Throw New NotSupportedException($"Tipo de parámetro TDS no soportado: {Tip:X2}")
    End Function

    Private Shared Function Plp_Lee(M As Byte(), ByRef Pos As Integer) As Byte()
        Dim Tot = BitConverter.ToUInt64(M, Pos) : Pos += 8
        If Tot = UInt64.MaxValue Then Return Nothing
        Dim Dat As New List(Of Byte)
        Do
            Dim Lng = BitConverter.ToInt32(M, Pos) : Pos += 4
            If Lng = 0 Then Exit Do
            Dat.AddRange(M.Skip(Pos).Take(Lng)) : Pos += Lng
        Loop
        Return Dat.ToArray
    End Function

#End Region

#Region "Tokens de respuesta"

    Private Shared Function Done(St As UShort, Cmd As UShort, Cnt As Long) As Byte()
        Dim B(12) As Byte
        B(0) = &HFD
        BitConverter.GetBytes(St).CopyTo(B, 1)
        BitConverter.GetBytes(Cmd).CopyTo(B, 3)
        BitConverter.GetBytes(Cnt).CopyTo(B, 5)
        Return B
    End Function

    Private Shared Sub Err_Escr(W As BinaryWriter, Msg As String)
        Dim Srv = "SQLSTANDIN"
        W.Write(CByte(&HAA))
        W.Write(CUShort(4 + 1 + 1 + 2 + Msg.Length * 2 + 1 + Srv.Length * 2 + 1 + 4))
        W.Write(50000) : W.Write(CByte(1)) : W.Write(CByte(16))
        W.Write(CUShort(Msg.Length)) : W.Write(Encoding.Unicode.GetBytes(Msg))
        W.Write(CByte(Srv.Length)) : W.Write(Encoding.Unicode.GetBytes(Srv))
        W.Write(CByte(0)) : W.Write(1)
    End Sub

    ''' <summary>COLMETADATA y las filas de un conjunto de resultados</summary>
    Private Shared Sub Rsl_Escr(W As BinaryWriter, R As Rsl)
        W.Write(CByte(&H81)) : W.Write(CUShort(R.Cols.Count))
        For Each C In R.Cols
            W.Write(0) : W.Write(CUShort(9))
            Select Case C.Tip
                Case GetType(Integer) : W.Write({CByte(&H26), CByte(4)})
                Case GetType(Long) : W.Write({CByte(&H26), CByte(8)})
                Case GetType(Boolean) : W.Write({CByte(&H68), CByte(1)})
                ' Decimal columns are always described as decimal(38,4), and Vlr_Escr rounds each
                ' value to four places. SQL Server instead reports each column's declared
                ' precision and scale and sends values at that scale.
                Case GetType(Decimal) : W.Write({CByte(&H6A), CByte(17), CByte(38), CByte(4)})
                Case GetType(Date) : W.Write({CByte(&H6F), CByte(8)})
                Case GetType(Double) : W.Write({CByte(&H6D), CByte(8)})
                Case GetType(Byte()) : W.Write({CByte(&HA5), CByte(&HFF), CByte(&HFF)})
                Case Else
                    ' Any other .NET type, strings included, is described as nvarchar(4000) or
                    ' nvarchar(max) with a fixed collation. SQL Server sends each column's real
                    ' type, such as varchar or char, and its declared length.
                    W.Write(CByte(&HE7)) : W.Write(If(C.EsMax, CUShort(&HFFFF), CUShort(8000))) : W.Write(Clc)
            End Select
            W.Write(CByte(C.Nom.Length)) : W.Write(Encoding.Unicode.GetBytes(C.Nom))
        Next

        For Each Fil In R.Fils
            W.Write(CByte(&HD1))
            For i = 0 To R.Cols.Count - 1
                Vlr_Escr(W, R.Cols(i), Fil(i))
            Next
        Next
    End Sub

    Private Shared Sub Vlr_Escr(W As BinaryWriter, C As ColRsl, V As Object)
        Dim EsNul = V Is Nothing OrElse IsDBNull(V)
        Select Case C.Tip
            Case GetType(Integer), GetType(Long), GetType(Boolean), GetType(Decimal), GetType(Date), GetType(Double)
                If EsNul Then W.Write(CByte(0)) : Return
        End Select
        Select Case C.Tip
            Case GetType(Integer) : W.Write(CByte(4)) : W.Write(CInt(V))
            Case GetType(Long) : W.Write(CByte(8)) : W.Write(CLng(V))
            Case GetType(Boolean) : W.Write(CByte(1)) : W.Write(CByte(If(CBool(V), 1, 0)))
            Case GetType(Double) : W.Write(CByte(8)) : W.Write(CDbl(V))
            Case GetType(Decimal)
                Dim D = Math.Round(CDec(V), 4, MidpointRounding.AwayFromZero)
                Dim Mag = New BigInteger(Math.Abs(D) * 10000D).ToByteArray
                Dim Byts(15) As Byte
                Array.Copy(Mag, Byts, Math.Min(16, Mag.Length))
                W.Write(CByte(17)) : W.Write(CByte(If(D < 0, 0, 1))) : W.Write(Byts)
            Case GetType(Date)
                Dim F = CDate(V)
                W.Write(CByte(8))
                W.Write(CInt((F.Date - New Date(1900, 1, 1)).TotalDays))
                W.Write(CUInt(Math.Round(F.TimeOfDay.TotalMilliseconds * 3 / 10)))
            Case GetType(Byte())
                Plp_Escr(W, If(EsNul, Nothing, CType(V, Byte())))
            Case Else
                Dim Byts = If(EsNul, Nothing, Encoding.Unicode.GetBytes(CStr(V)))
                If C.EsMax Then
                    Plp_Escr(W, Byts)
                ElseIf Byts Is Nothing Then
                    W.Write(CUShort(&HFFFF))
                Else
                    W.Write(CUShort(Byts.Length)) : W.Write(Byts)
                End If
        End Select
    End Sub

    Private Shared Sub Plp_Escr(W As BinaryWriter, Byts As Byte())
        If Byts Is Nothing Then W.Write(UInt64.MaxValue) : Return
        W.Write(CULng(Byts.Length))
        If Byts.Length > 0 Then W.Write(Byts.Length) : W.Write(Byts)
        W.Write(0)
    End Sub

#End Region

End Class
