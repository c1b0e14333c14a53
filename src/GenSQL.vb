Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO

''' <summary>
''' Funciones generales de acceso a la base de datos del ERP.
''' </summary>
Public Module GenSQL

    ''' <summary>Cadena de conexión a SQL Server con los parámetros de CFG.xml</summary>
    Public Function CnxStr_Obt() As String
        Dim CFG As Cfg = New Cfg(Path.Combine(My.Application.Info.DirectoryPath, "CFG.xml")).Dz
        Dim CnxStr As New SqlConnectionStringBuilder

        If IsNothing(CFG) Then Throw New Exception("No se encuentra la configuración (CFG.xml).")

        CnxStr.DataSource = If(CFG.BD_NomSrv, "")
        CnxStr.InitialCatalog = If(CFG.BD_NomBD, "")
        CnxStr.UserID = If(CFG.BD_UsrBD, "")
        CnxStr.Password = New Simple3Des("CHANGE_ME_ENCRYPTION_KEY").DecryptData(CFG.BD_PswBD)

        Return CnxStr.ToString
    End Function

    ''' <summary>Fecha como texto para SQL: yyyyMMdd, con la hora si EsHra</summary>
    Public Function FchSQL(Fch As Date, EsHra As Boolean) As String
        Return Fch.ToString(If(EsHra, "yyyyMMdd HH:mm:ss", "yyyyMMdd"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Descripción, precio vigente en la unidad base y descuento (%) de un producto
    ''' para la lista de precios y la sucursal de precios indicadas. Tabla GE_Prc.
    ''' </summary>
    Public Function Prc_Obt(Prd As String, Lprc As String, SucPrc As String) As DataSet
        Dim DS As New DataSet
        Dim Qry As String = "SELECT TOP 1 Prd.DscPrd
              , ISNULL(dbo.Prc_Obt(Prd.Prd, PrdxUm.Um, GETDATE(), @Lprc, @SucPrc), 0) Prc
              , ISNULL(Prc.PctDct, 0) Dct
           FROM GE_Prd Prd
          INNER JOIN GE_PrdxUm PrdxUm
             ON PrdxUm.Prd = Prd.Prd
            AND PrdxUm.EsBas = 1
           LEFT JOIN GE_Prc Prc
             ON Prc.Prd = Prd.Prd
            AND Prc.UmPrc = PrdxUm.Um
            AND Prc.Lprc = @Lprc
            AND Prc.SucPrc = @SucPrc
            AND Prc.StmVig <= GETDATE()
          WHERE Prd.Prd = @Prd
          ORDER BY Prc.StmVig DESC"

        Using Cnx As New SqlConnection(CnxStr_Obt)
            Dim Cmd As New SqlCommand(Qry, Cnx)
            Cmd.Parameters.AddWithValue("@Prd", Prd)
            Cmd.Parameters.AddWithValue("@Lprc", If(Lprc, ""))
            Cmd.Parameters.AddWithValue("@SucPrc", If(SucPrc, ""))
            Dim Da As New SqlDataAdapter(Cmd)
            Da.Fill(DS, "GE_Prc")
        End Using

        Return DS
    End Function

End Module
