''' <summary>Un registro del archivo de licencias: MAC del equipo y datos encriptados</summary>
Public Class LWS_DatID
    Public Property ID As String
    Public Property Data As String
End Class
