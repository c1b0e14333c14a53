''' <summary>
''' Exercises the price kiosk pages and the product photo endpoint through real HTTP requests to the
''' shared fixture's service. The two helpers insert products and price rows into the shared
''' database, so several tests can reuse list and branch code K1. Tests then point the CslPrc fields
''' of the shared CFG at that list and branch, or pass them in the query, and check the rendered
''' text.
''' </summary>
<Xunit.Collection("Svc")>
Public Class PrcTests

    Private ReadOnly F As SvcFixture

    Public Sub New(F As SvcFixture)
        Me.F = F
    End Sub

    Private Sub Prd_Agr(Prd As String, Dsc As String)
        ' WHERE NOT EXISTS makes both inserts idempotent. The database lives as long as the
        ' collection fixture, so a second call for the same product adds nothing instead of
        ' failing on a duplicate.
        F.Sql("INSERT INTO GE_Prd (Prd, DscPrd, StPrd) SELECT @p0, @p1, 3 WHERE NOT EXISTS (SELECT * FROM GE_Prd WHERE Prd = @p0)", Prd, Dsc)
        F.Sql("INSERT INTO GE_PrdxUm (Prd, Um, EsBas, EsVta, EsCmp) SELECT @p0, 'UND', 1, 1, 1 WHERE NOT EXISTS (SELECT * FROM GE_PrdxUm WHERE Prd = @p0)", Prd)
    End Sub

    Private Sub Prc_Agr(Prd As String, Vig As Date, Prc As Decimal, Dct As Decimal)
        ' The validity header for date Vig is created at most once per date. The price row itself
        ' is inserted on every call, so two calls with the same product and date add two price
        ' rows.
        F.Sql("INSERT INTO GE_VigPrc SELECT 'K1', 'K1', @p0, '20991231' WHERE NOT EXISTS (SELECT * FROM GE_VigPrc WHERE Lprc = 'K1' AND StmVig = @p0)", Vig)
        F.Sql("INSERT INTO GE_Prc VALUES ('K1', 'K1', @p0, 'UND', '', @p1, @p2, @p3)", Prd, Vig, Prc, Dct)
    End Sub

    <Fact>
    Public Sub CslPrc_FormularioDelKioscoEnviaACslPrcMos()
        Dim R = F.Pet("cslprc")
        Assert.Contains($"action='{F.Url}CslPrcMos'", R.Cpo)
        Assert.Contains("name='txtPrd'", R.Cpo)
        Assert.Contains(".TitAzl", R.Cpo)
    End Sub

    <Fact>
    Public Sub CslPrcMos_PrecioVigenteYDescuentoSegunCfg()
        Prd_Agr("K1", "Kiosco uno")
        ' There are three prices for K1: 100 three years ago, 1234.5 with 15% discount one year
        ' ago, and 999 starting next year. The page must show 1,234.50 and 15.00%, so neither the
        ' older price nor the future one may win.
        Prc_Agr("K1", Now.AddYears(-3), 100D, 0D)
        Prc_Agr("K1", Now.AddYears(-1), 1234.5D, 15D)
        Prc_Agr("K1", Now.AddYears(1), 999D, 0D)
        F.CFG.CslPrc_Lprc = "K1"
        F.CFG.CslPrc_SucPrc = "K1"
        ' The finally block resets MosDct because CFG belongs to the fixture and every later test
        ' in the collection sees it.
        Try
            F.CFG.CslPrc_MosDct = True
            Dim R = F.Pet("cslprcmos", "txtPrd=K1")
            Assert.Contains("Kiosco uno", R.Cpo)
            Assert.Contains(">1,234.50<", R.Cpo)
            Assert.Contains(">15.00%<", R.Cpo)

            F.CFG.CslPrc_MosDct = False
            Assert.DoesNotContain("Desc.", F.Pet("cslprcmos", "txtPrd=K1").Cpo)
            ' The message text, typo included, is matched exactly as the page writes it.
            Assert.Contains("No se encuetra el producto", F.Pet("cslprcmos", "txtPrd=NOEXISTE").Cpo)
        Finally
            F.CFG.CslPrc_MosDct = False
        End Try
    End Sub

    <Fact>
    Public Sub PrcCslObt_PaginaDelPrecioConListaDeLaPeticion()
        Prd_Agr("K2", "Kiosco dos")
        Prc_Agr("K2", Now.AddYears(-2), 45.9D, 0D)
        ' Here the list and branch come from the query string, not from CFG.
        Dim R = F.Pet("prccslobt?Prd=K2&Lprc=K1&SucPrc=K1")
        Assert.StartsWith("text/html", R.Hdr("Content-Type"))
        Assert.Contains("<h2>Kiosco dos<h2>", R.Cpo)
        Assert.Contains("<h1>45.90</h1>", R.Cpo)
        ' With the database unreachable, the page must still answer with an error alert rather
        ' than fail the request.
        F.SinBD(Sub() Assert.Contains("alert-danger", F.Pet("prccslobt?Prd=K2&Lprc=K1&SucPrc=K1").Cpo))
    End Sub

    <Fact>
    Public Sub ImgStrBase64_Obt_FotoDelProductoEnBase64()
        ' Stores four raw bytes as the '$THN' photo of K3. The reply must be a data URI holding
        ' exactly those bytes in base64.
        F.Sql("INSERT INTO GE_Fot (Cet, IdEtd, Vfot, Img) VALUES (70, 'K3', '$THN', @p0)", New Byte() {1, 2, 3, 250})
        Assert.Equal("data:image/jpg;base64," & Convert.ToBase64String({1, 2, 3, 250}), F.Pet("imgstrbase64_obt?Prd=K3&Vfot=$THN").Cpo)
    End Sub

    <Fact>
    Public Sub QRTestPmt_FiltroConSuScriptYSusArchivos()
        Dim R = F.Pet("qrtestpmt").Cpo
        Assert.Contains("<div id=""fltPrds"">", R)
        Dim Scr = Text.RegularExpressions.Regex.Match(R, "<script type=""text/javascript"">(.*?)</script>", Text.RegularExpressions.RegexOptions.Singleline).Groups(1).Value
        Assert.Contains("{id:""DscPrd"", type:""text"", label:""Descripción""},", Scr)
        Assert.Contains("{id:""CatIVA"", type:""list"", ", Scr)
        For Each Par In {"{}", "()", "[]"}
            ' Equal counts of each opening and closing bracket are a rough check that the
            ' generated filter script is not truncated.
            Assert.Equal(Scr.Count(Function(c) c = Par(0)), Scr.Count(Function(c) c = Par(1)))
        Next
        'Cada archivo que nombra la página está junto al programa
        For Each Arch As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(R, "(?:href|src)='(www/[^']+)'")
            ' Every www/ asset the page links must exist in the main project's net48 build output,
            ' found from the solution folder.
            Assert.True(IO.File.Exists(IO.Path.Combine(F.Dir, "src/bin/Debug/net48", Arch.Groups(1).Value)), Arch.Groups(1).Value)
        Next
    End Sub

End Class
