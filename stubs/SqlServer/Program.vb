' Sustituto de SQL Server para el Servidor Web Dalrenix (SQL Server no corre aquí).
' Escucha en 127.0.0.1 en el puerto del primer argumento, habla TDS 7.4 con el SqlClient del programa
' y ejecuta las sentencias sobre una base SQLite en memoria creada con schema.sql y los archivos de datos
' indicados después del puerto.
'   dotnet SqlServer.dll 14330 demo.sql
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Sub Main(args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("Uso: SqlServer <puerto> [archivo.sql ...]")
            Environment.Exit(2)
        End If

        Dim Bd As New BdSql
        Bd.Arch_Ejc(Path.Combine(AppContext.BaseDirectory, "schema.sql"))
        For Each Arch In args.Skip(1)
            Bd.Arch_Ejc(Arch)
        Next

        Dim Lsn As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Lsn.Start()
        Console.WriteLine($"SQL Server (sustituto) en 127.0.0.1:{args(0)}")

        Do
            Dim Cli As TcpClient = Lsn.AcceptTcpClient()
            Dim Th As New Thread(Sub() Call New CnxTds(Cli, Bd).Pro())
            Th.IsBackground = True
            Th.Start()
        Loop
    End Sub

End Module
