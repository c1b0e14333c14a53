Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Parámetros del Servidor Web. Sz los guarda y Dz los lee como XML en el archivo indicado (CFG.xml junto al programa).
''' </summary>
Public Class Cfg

    Private NomArch As String

    Public Property PrtoSvcW As String
    Public Property EsAutoIni As Boolean

    Public Property BD_NomSrv As String
    Public Property BD_NomBD As String
    Public Property BD_UsrBD As String
    Public Property BD_PswBD As String

    Public Property RutLat As String

    Public Property CslPrc_SucPrc As String
    Public Property CslPrc_Lprc As String
    Public Property CslPrc_MosDct As Boolean

    Public Property CslVtas_OpDoc As String
    Public Property CslVtas_CntDec As Integer

    Public Property F4_CstBas As String
    Public Property F4_OpDoc_Cmp As String
    Public Property F4_OpDoc_Vta As String
    Public Property F4_LCiaAut As String

    Public Property RsmGrcl_CstBas As String
    Public Property RsmGrcl_OpDoc_Cmp As String
    Public Property RsmGrcl_OpDoc_Vta As String
    Public Property RsmGrcl_DivPsn As Integer
    Public Property RsmGrcl_SmbPsn As String
    Public Property RsmGrcl_CfdPsn As Integer

    Public Sub New()
    End Sub

    Public Sub New(NomArch As String)
        Me.NomArch = NomArch
    End Sub

    ''' <summary>Guarda los parámetros en su archivo</summary>
    Public Sub Sz()
        Dim Srz As New XmlSerializer(GetType(Cfg))
        Using Wrt As New StreamWriter(NomArch)
            Srz.Serialize(Wrt, Me)
        End Using
    End Sub

    ''' <summary>Lee los parámetros de su archivo; Nothing si no existe o no se puede leer</summary>
    Public Function Dz() As Cfg
        Dim CfgLdo As Cfg
        Try
            Dim Srz As New XmlSerializer(GetType(Cfg))
            Using Rdr As New StreamReader(NomArch)
                CfgLdo = CType(Srz.Deserialize(Rdr), Cfg)
            End Using
            CfgLdo.NomArch = NomArch
            Return CfgLdo
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
