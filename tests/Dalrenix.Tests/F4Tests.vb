''' <summary>
''' Exercises the F4 product page and the prdflt product search, both behind a session opened with
''' Ssn_Abr. The first test seeds one product with equivalent code EQ-F1, stock, a price, a cost,
''' attributes, descriptions and sales and purchase history. It then points the F4_* settings of the
''' shared config at that data and checks each tab of the page, finding each tab by its div id. The
''' accounting-period insert uses NOT EXISTS because ApiTests inserts the same period into the
''' shared database.
''' </summary>
<Xunit.Collection("Svc")>
Public Class F4Tests

    Private ReadOnly F As SvcFixture
    Private ReadOnly Mes As Date = New Date(Now.Year, Now.Month, 1)

    Public Sub New(F As SvcFixture)
        Me.F = F
    End Sub

    <Fact>
    Public Sub F4_MuestraCadaPestañaDelProducto()
        For Each Txt In {
            "INSERT INTO GE_Cia SELECT '01', 'Compañía Uno' WHERE NOT EXISTS (SELECT * FROM GE_Cia WHERE Cia = '01')",
            "INSERT INTO GE_Suc VALUES ('FS', 'Sucursal F4', 'MXN', 'FS')",
            "INSERT INTO GE_Prd (Prd, DscPrd, AbvPrd, StPrd, LCiaAut) VALUES ('F1', 'Producto F4', 'F4AB', 3, '*')",
            "INSERT INTO GE_PrdxUm VALUES ('F1', 'UND', 1, 1, 1)",
            "INSERT INTO GE_PrdXEqu VALUES ('EQ-F1', 5, '', 'F1', 'UND')",
            "INSERT INTO GE_Alm VALUES ('FS', 'FA', 'Almacén F4', 1)",
            "INSERT INTO GE_IvnAlm (Suc, Alm, Prd, UmPsn, CntExs, CntAsg, CntRsvg) VALUES ('FS', 'FA', 'F1', 'UND', 25, 2, 3)",
            "INSERT INTO GE_PrdxSuc VALUES ('FS', 'F1', 1, 50, 7)",
            "INSERT INTO GE_Lprc VALUES ('FL', 'Lista F4', 'MXN', 3, 1)",
            "INSERT INTO GE_VigPrc VALUES ('FL', 'FS', '20250101', '20991231')",
            "INSERT INTO GE_Prc VALUES ('FL', 'FS', 'F1', 'UND', '', '20250101', 55.5, 0)",
            "INSERT INTO GE_DefCcmp VALUES ('$F4', 'Costo F4')",
            "INSERT INTO GE_Agp VALUES ('FG', 70, 'Agrupación F4')",
            "INSERT INTO GE_Hoj VALUES ('FG', 'F1', 'GF', 'A', 'B', 'C', 'D', 'E', 'F')",
            "INSERT INTO GE_DefCat VALUES (70, 'FCAT', 'Cat F4', 'FDOM')",
            "INSERT INTO GE_Dom VALUES ('FDOM', 'X', 'Equis'), ('$IDM', 'FI', 'Idioma F4')",
            "INSERT INTO GE_Cat VALUES (70, 'F1', 'FCAT', 'X')",
            "INSERT INTO GE_DefDscEtd VALUES ('FD', 'Desc F4')",
            "INSERT INTO GE_DscEtd VALUES ('FD', 'F1', 'FI', 'Texto F4')",
            "INSERT INTO GE_ItmOpDoc VALUES ('FV', 20, 2, 'F4V'), ('FP', 30, 3, 'F4C')"}
            F.Sql(Txt)
        Next
        ' The cost is dated in the previous month and shows on the costs tab as 12.30.
        F.Sql("INSERT INTO GE_Ccmp (Cia, Suc, Prd, TipCcmp, FchCcmp, CnsMdf, Ccmp, IdFte, MonOri, MonSuc, UmBas) VALUES ('01', 'FS', 'F1', '$F4', @p0, 1, 12.3, 77, 'MXN', 'MXN', 'UND')", Mes.AddMonths(-1))
        F.Sql("INSERT INTO GE_PerCtb SELECT @p0, @p0, @p1 WHERE NOT EXISTS (SELECT * FROM GE_PerCtb WHERE PerCtb = @p0)", Mes, Mes.AddMonths(1).AddSeconds(-1))
        F.Sql("INSERT INTO GE_HstClt VALUES ('FC', 'FS', 'F1', 2, 'F4V', @p0, 'MXN', 'UND', 4, 40, 0, 0, 'C1')", Mes)
        F.Sql("INSERT INTO GE_HstPvd VALUES ('FC', 'FS', 'F1', 3, 'F4C', @p0, 'MXN', 'UND', 6, 60, 0, 0, 0, 'V1')", Mes)
        ' These settings decide which cost type, operations and companies the page reads: FP maps
        ' to F4C purchases, FV to F4V sales, and company FC matches the history rows.
        F.CFG.F4_CstBas = "$F4"
        F.CFG.F4_OpDoc_Cmp = "FP"
        F.CFG.F4_OpDoc_Vta = "FV"
        F.CFG.F4_LCiaAut = "FC"

        ' The product is requested by its equivalent code; the page must resolve it to F1.
        Dim R = F.Pet("F4", "txtPrd=EQ-F1", F.Ssn_Abr("f4", "FC", "FS")).Cpo
        Assert.Contains("value='F1'", R)
        Assert.Contains("Producto F4", R)
        ' Returns the rest of the page, starting at the div with the given id.
        Dim Tab = Function(Id As String) R.Substring(R.IndexOf($"<div id='{Id}'"))
        Assert.Contains("Almacén F4</p>", Tab("existencia"))
        Assert.Contains(">25</p>", Tab("existencia"))
        Assert.Contains(">Lista F4</p>", Tab("precios"))
        Assert.Contains(">55.50</p>", Tab("precios"))
        Assert.Contains("<td>Sucursal F4</td>", Tab("sucursal"))
        ' Removing the space before each cell lets the match ignore how the cells are separated.
        Assert.Contains("<td class='text-right'>307.5</td><td class='text-right'>22</td>", Tab("sucursal").Replace(" <td", "<td"))
        Assert.Contains("Costo F4 - ($F4)", Tab("costos"))
        Assert.Contains(">12.30</p>", Tab("costos"))
        ' The six segment names of the hierarchy row are joined with spaces.
        Assert.Contains(">A B C D E F</p>", Tab("atributos"))
        Assert.Contains(">Equis</p>", Tab("atributos"))
        Assert.Contains(">EQ-F1</p>", Tab("propiedades"))
        Assert.Contains(">Idioma F4</p>", Tab("propiedades"))
        Dim Estd = Tab("estadisticas")
        Assert.Contains($">{Mes:MM}/{Mes:yyyy}</p>", Estd)
        ' Purchases show 6 units for 60.00; sales show 40.00.
        Assert.Contains(">6</p>", Estd)
        Assert.Contains(">60.00</p>", Estd)
        Assert.Contains(">40.00</p>", Estd)
    End Sub

    <Fact>
    Public Sub F4_CodigoDesconocidoYSinSesion()
        ' Set again here because the tests in the collection can run in any order.
        F.CFG.F4_LCiaAut = "FC"
        Assert.Contains("(NO SE ENCONTRO EL PRODUCTO)", F.Pet("F4", "txtPrd=NOHAY", F.Ssn_Abr("f4", "FC", "FS")).Cpo)
        Assert.Contains("Necesita tener una sesión activa", F.Pet("F4", "txtPrd=F1").Cpo)
    End Sub

    <Fact>
    Public Sub PrdFlt_BuscaPorCodigoODescripcionEnLaCompañia()
        ' BQ1 allows companies "BC,XX", which includes the session's BC; BQ2 allows '*'. BQ3
        ' allows only ZZ and must be filtered out.
        F.Sql("INSERT INTO GE_Prd (Prd, DscPrd, StPrd, LCiaAut) VALUES ('BQ1', 'Tornillo largo', 3, 'BC,XX'), ('BQ2', 'Tuerca TORNILLO', 3, '*'), ('BQ3', 'Tornillo ajeno', 3, 'ZZ')")
        Dim J = Newtonsoft.Json.Linq.JArray.Parse(F.Pet("prdflt?Flt=TORNILLO", IDSsn:=F.Ssn_Abr("flt", "BC", "BS")).Cpo)
        ' The upper-case filter matches both mixed-case descriptions, and the results come back as
        ' BQ1 then BQ2.
        Assert.Equal({"BQ1", "BQ2"}, J.Select(Function(t) t("Prd").ToString))
        Assert.Equal("Tornillo largo", J(0)("DscPrd").ToString)
        Assert.Contains("Necesita tener una sesión activa", F.Pet("prdflt?Flt=TORNILLO").Cpo)
    End Sub

End Class
