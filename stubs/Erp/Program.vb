' Sustituto simple del ejecutable del ERP (un programa anfitrión que aquí no se tiene). CPD_Grd_Url lo lanza con
' Usr=... Psw=... Cia=... Suc=... Tool=... XML=<documento> Log=<bitácora>; el ERP importaría el documento.
' Este sustituto no importa nada: solo escribe en Log lo que recibió, como lo haría el ERP al terminar.
Imports System.IO
Imports System.Xml.Linq

Module Program

    Function Main(args As String()) As Integer
        Dim Pmts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Arg In args
            Dim i = Arg.IndexOf("="c)
            If i > 0 Then Pmts(Arg.Substring(0, i)) = Arg.Substring(i + 1)
        Next
        If Not Pmts.ContainsKey("Log") OrElse Not Pmts.ContainsKey("XML") Then Return 1

        Dim Rsl As String
        If File.Exists(Pmts("XML")) Then
            Rsl = $"Documento recibido ({New FileInfo(Pmts("XML")).Length} bytes)"
        Else
            Rsl = "No se encontró el documento"
        End If

        Dim Log As New XElement("Log",
            New XElement("Tool", If(Pmts.ContainsKey("Tool"), Pmts("Tool"), "")),
            New XElement("Cia", If(Pmts.ContainsKey("Cia"), Pmts("Cia"), "")),
            New XElement("Suc", If(Pmts.ContainsKey("Suc"), Pmts("Suc"), "")),
            New XElement("Usr", If(Pmts.ContainsKey("Usr"), Pmts("Usr"), "")),
            New XElement("XML", Pmts("XML")),
            New XElement("Rsl", Rsl))
        Log.Save(Pmts("Log"))
        Return 0
    End Function

End Module
