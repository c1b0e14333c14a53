Imports System.IO


Public Class UploadArch
  Public Property Name As String
  Public Property Filename As String
  ''' <summary>
  ''' Holds this generic binary type until a caller assigns another.
  ''' </summary>
  Public Property ContentType As String = "application/octet-stream"
  Public Property Stream As Stream
End Class
