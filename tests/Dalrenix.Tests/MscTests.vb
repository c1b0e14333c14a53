Imports System.IO
Imports System.Net
Imports System.Text

<Xunit.Collection("Svc")>
Public Class MscTests

    Private ReadOnly F As SvcFixture
    ''' <summary>
    ''' xUnit constructs the class once for every test, so each test gets its own folder under the
    ''' system temp path. No file left by another test can then satisfy its assertions.
    ''' </summary>
    Private ReadOnly DirTmp As String = Path.Combine(Path.GetTempPath, "dalrenix-msc-" & Guid.NewGuid.ToString("N"))

    Public Sub New(F As SvcFixture)
        Me.F = F
        Directory.CreateDirectory(DirTmp)
    End Sub

    <Fact>
    Public Sub VD_CslMsa_MesasDeLaSucursalYCuentaDeUnaMesa()
        ' Area T of branch MS holds both tables, which differ only in the last column (0 for
        ' seven, 1 for eight). The listing must show seven and leave out eight.
        F.Sql("INSERT INTO GE_VD_Asrv VALUES ('MS', 'T', 'Terraza MS', 33023, 0)")
        F.Sql("INSERT INTO GE_VD_Msa VALUES ('MS', 7, 'T', 'Mesa siete', 0), ('MS', 8, 'T', 'Mesa ocho', 1)")
        F.Sql("INSERT INTO GE_Prd (Prd, DscPrd, StPrd) VALUES ('MP1', 'Platillo MS', 3)")
        F.Sql("INSERT INTO GE_EncCPD VALUES (7001, 'Cuenta siete')")
        F.Sql("INSERT INTO GE_DetPP VALUES (7001, 1, 'MP1', 3)")
        ' This GE_ZItfT row ties document 7001 of GE_EncCPD to table '7'. The account page relies
        ' on it to reach IdDoc=7001 and its single line of 3 × MP1.
        F.Sql("INSERT INTO GE_ZItfT VALUES ('GE_EncCPD', 'Msa', 7001, '7')")
        Dim Id = F.Ssn_Abr("msa", "01", "MS")

        Dim R = F.Pet("VD_CslMsa?Suc=MS", IDSsn:=Id).Cpo
        Assert.Contains("Mesa siete", R)
        Assert.DoesNotContain("Mesa ocho", R)
        ' The link is read out of the listing instead of being written by hand, so the test also
        ' proves the listing points to VD_MsaCta for table 7. If it does not, Lnk is empty.
        Dim Lnk = Text.RegularExpressions.Regex.Match(R, "href='" & F.Url & "(VD_MsaCta\?Msa=7)'").Groups(1).Value
        Dim Cta = F.Pet(Lnk, IDSsn:=Id).Cpo
        Assert.Contains("VD_MsaCta?Msa=7&IdDoc=7001", Cta)
        Assert.Contains(">Platillo MS</p>", Cta)
        Assert.Contains(">3</p>", Cta)
    End Sub

    <Fact>
    Public Sub LstCslDrct_ListaLasConsultasDirectas()
        ' The query text is stored as bytes through @p0. Only the name and the description are
        ' checked on the listing.
        F.Sql("INSERT INTO GE_Qry VALUES ('QX', 'Consulta X', 'Descripción X', 'MX', @p0)", Encoding.ASCII.GetBytes("SELECT 1"))
        Dim R = F.Pet("LstCslDrct").Cpo
        Assert.Contains(">Consulta X</p>", R)
        Assert.Contains(">Descripción X</p>", R)
    End Sub

    <Fact>
    Public Sub CPD_Grd_Url_LanzaElErpYDevuelveSuBitacora()
        ' Points the ERP launcher at the stub executable built inside the solution folder that the
        ' fixture located.
        F.CFG.RutLat = Path.Combine(F.Dir, "stubs/Erp/bin/Debug/net48/Erp.exe")
        Dim Doc = Path.Combine(DirTmp, "doc.xml"), Log = Path.Combine(DirTmp, "log.xml")
        File.WriteAllText(Doc, "<Doc/>")
        Dim Id = Guid.NewGuid.ToString
        ' Unlike a session opened with Ssn_Abr, this one also carries Psw.
        F.Ssn(Id) = New LoginInfo("erp", "Usuario ERP", "01", "01", True) With {.Psw = "clave"}

        Dim R = F.Pet("CPD_Grd_Url", $"CPD={Uri.EscapeDataString(Doc)}&Log={Uri.EscapeDataString(Log)}", Id)
        Assert.StartsWith("text/xml", R.Hdr("Content-Type"))
        Assert.Contains("<Usr>erp</Usr>", R.Cpo)
        ' 6 bytes is the length of the "<Doc/>" text written above, so the reply reflects the file
        ' actually passed in CPD.
        Assert.Contains("<Rsl>Documento recibido (6 bytes)</Rsl>", R.Cpo)
        ' Appending "x" names a file that does not exist, which must produce a message.
        Assert.Contains("No se encontró el archivo", F.Pet("CPD_Grd_Url", $"CPD={Uri.EscapeDataString(Doc & "x")}&Log={Uri.EscapeDataString(Log)}", Id).Cpo)
        'La bitácora solo se lee de la carpeta temporal, y sin bitácora hay respuesta
        R = F.Pet("CPD_Grd_Url", $"CPD={Uri.EscapeDataString(Doc)}&Log={Uri.EscapeDataString(F.NomArchCFG)}", Id)
        ' The log path here is CFG.xml, which is outside the temp folder, so it is refused. Its
        ' contents, including the BD_NomSrv setting, must not appear in the reply.
        Assert.Contains("Parámetro de archivo no válido", R.Cpo)
        Assert.DoesNotContain("BD_NomSrv", R.Cpo)
        ' This log path is inside the temp folder but in a missing subfolder, so it passes the
        ' folder check and yields the not-found message.
        Assert.Contains("No se encontró la bitácora", F.Pet("CPD_Grd_Url", $"CPD={Uri.EscapeDataString(Doc)}&Log={Uri.EscapeDataString(Path.Combine(DirTmp, "no-hay", "log.xml"))}", Id).Cpo)
    End Sub

    <Fact>
    Public Sub Dir_ListaConDescargaYVistaDeImagen_ArchDLYDat()
        ' A folder under www beside CFG.xml, named after this test's temp folder so that runs do
        ' not share it.
        Dim DirWww = Path.Combine(Path.GetDirectoryName(F.NomArchCFG), "www", Path.GetFileName(DirTmp))
        ' Both folders get the same image and text file, so the refusals for DirTmp below depend
        ' only on where the files are.
        For Each DirAct In {DirWww, DirTmp}
            Directory.CreateDirectory(DirAct)
            Using Bmp As New Drawing.Bitmap(3, 2)
                Bmp.Save(Path.Combine(DirAct, "foto.png"), Drawing.Imaging.ImageFormat.Png)
            End Using
            File.WriteAllText(Path.Combine(DirAct, "nota.txt"), "hola nota")
        Next
        ' The ampersand in this folder name must come out escaped as &amp; in the listing.
        Directory.CreateDirectory(Path.Combine(DirWww, "Ventas & Compras"))

        Dim R = F.Pet("_Dir?Pth=" & Uri.EscapeDataString(DirWww)).Cpo
        Dim Dl = Text.RegularExpressions.Regex.Match(R, "href='" & F.Url & "(_ArchDL\?Arc=[^']*nota\.txt)'").Groups(1).Value
        Assert.Equal("hola nota", F.Pet(Dl).Cpo)
        Dim Img = Text.RegularExpressions.Regex.Match(R, "href='" & F.Url & "(getimg\?Pth=[^']*&Img=foto\.png)'").Groups(1).Value
        ' The image is fetched as raw bytes with WebClient, because Pet turns every body into text
        ' and would corrupt the PNG. A width of 3 matches the 3×2 bitmap saved above.
        Using Bmp As New Drawing.Bitmap(New MemoryStream(New WebClient().DownloadData(F.Url & Img)))
            Assert.Equal(3, Bmp.Width)
        End Using
        Assert.Contains(">Ventas &amp; Compras</a>", R)

        ' _Dat reads from the temp folder and sends the file as an attachment named Dat.txt,
        ' whatever its real name is.
        Dim Dat = F.Pet("_Dat?a=" & Uri.EscapeDataString(Path.Combine(DirTmp, "nota.txt")))
        Assert.Equal("hola nota", Dat.Cpo)
        Assert.Contains("filename=Dat.txt", Dat.Hdr("Content-disposition"))

        'Fuera de su carpeta (www; la temporal para _Dat) no se lista ni se entrega nada
        R = F.Pet("_Dir?Pth=" & Uri.EscapeDataString(DirTmp)).Cpo
        Assert.Contains("alert-danger", R)
        Assert.DoesNotContain("nota.txt", R)
        ' Outside the allowed folders, _ArchDL and getimg answer 404, and _Dat must not return
        ' CFG.xml's contents.
        Assert.Equal(HttpStatusCode.NotFound, F.Pet("_ArchDL?Arc=" & Uri.EscapeDataString(F.NomArchCFG)).St)
        Assert.Equal(HttpStatusCode.NotFound, F.Pet($"getimg?Pth={Uri.EscapeDataString(DirTmp)}&Img=foto.png").St)
        Assert.DoesNotContain("BD_NomSrv", F.Pet("_Dat?a=" & Uri.EscapeDataString(F.NomArchCFG)).Cpo)

        'El error de una ruta se muestra; no es una ruta que falte
        R = F.Pet("getimg").Cpo
        ' getimg with no Pth must show an error alert, not the missing-path message.
        Assert.Contains("alert-danger", R)
        Assert.DoesNotContain("No se encuentra la Ruta", R)
    End Sub

    <Fact>
    Public Sub Upload_Pro_GuardaLosArchivosEnviadosEnDst()
        ' The multipart body is assembled byte by byte so the file part goes on the wire
        ' unencoded.
        Dim Lim = "---------------------------8dc1a"
        Dim Cpo As New MemoryStream
        Dim Escr = Sub(B As Byte()) Cpo.Write(B, 0, B.Length)
        ' The Dst field gives Upload_Pro its destination folder.
        Escr(Encoding.ASCII.GetBytes($"--{Lim}{vbCrLf}Content-Disposition: form-data; name=""Dst""{vbCrLf}{vbCrLf}{DirTmp}{vbCrLf}"))
        ' The client filename carries a full Windows path, yet the file is expected in DirTmp as
        ' plain datos.zip.
        Escr(Encoding.ASCII.GetBytes($"--{Lim}{vbCrLf}Content-Disposition: form-data; name=""datos.zip""; filename=""C:\docs\datos.zip""{vbCrLf}Content-Type: application/zip{vbCrLf}{vbCrLf}"))
        Escr(New Byte() {0, 1, 2, 255, 13, 10, 45, 45})
        ' The CRLF before the closing boundary belongs to the delimiter, so the stored file must
        ' end at the last payload byte.
        Escr(Encoding.ASCII.GetBytes($"{vbCrLf}--{Lim}--"))

        Using Clt As New WebClient
            Clt.Headers.Add("Content-Type", "multipart/form-data; boundary=" & Lim)
            ' Posted with WebClient because Pet sends only url-encoded string bodies.
            Clt.UploadData(F.Url & "Upload_Pro", Cpo.ToArray)
        End Using
        Assert.Equal(New Byte() {0, 1, 2, 255, 13, 10, 45, 45}, File.ReadAllBytes(Path.Combine(DirTmp, "datos.zip")))
    End Sub

End Class
