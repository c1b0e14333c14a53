''' <summary>
''' Datos del usuario que inició sesión: usuario, compañía y sucursal.
''' </summary>
Public Class LoginInfo

    ''' <summary>
    ''' Usr, CiaLog, SucLog and Psw are the fields that CPD_Grd_Url reads back from the session
    ''' entry.
    ''' </summary>
    Public Property Usr As String
    Public Property NomUsr As String
    Public Property CiaLog As String
    Public Property SucLog As String
    Public Property EsLogin As Boolean
    ''' <summary>
    ''' CPD_Grd_Url refuses to run when the session's Psw is null or empty.
    ''' </summary>
    Public Property Psw As String
    Public Property NomCiaLog As String
    Public Property NomSucLog As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets only five of the eight properties, so Psw, NomCiaLog and NomSucLog stay Nothing until
    ''' they are assigned.
    ''' </summary>
    Public Sub New(Usr As String, NomUsr As String, CiaLog As String, SucLog As String, EsLogin As Boolean)
        Me.Usr = Usr
        Me.NomUsr = NomUsr
        Me.CiaLog = CiaLog
        Me.SucLog = SucLog
        Me.EsLogin = EsLogin
    End Sub

End Class
