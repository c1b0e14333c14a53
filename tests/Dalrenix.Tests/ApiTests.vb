Imports Newtonsoft.Json.Linq

<Xunit.Collection("Svc")>
Public Class ApiTests

    Private Shared Dat As Boolean
    Private ReadOnly F As SvcFixture
    Private ReadOnly Id As String
    ''' <summary>
    ''' First day of the current month at midnight. The seeded cost, history and accounting-period
    ''' rows are dated from it, so the date filters in the tests work in any month they are run.
    ''' </summary>
    Private ReadOnly Mes As Date = New Date(Now.Year, Now.Month, 1)

    Public Sub New(F As SvcFixture)
        Me.F = F
        ' A new session is opened on every construction, before the seeding guard. xUnit builds a
        ' new instance for each test, so each test requests with its own session for company AC
        ' and branch AS.
        Id = F.Ssn_Abr("api", "AC", "AS")
        ' Dat is Shared, so the seed rows below go into the fixture database only once per run. It
        ' is set before the inserts so that later instances skip them.
        If Dat Then Return
        Dat = True
        ' Seeds product A1 and EQ-A1, an equivalent code that resolves to A1. Stock for A1 at
        ' branch AS is 30 existing, 4 assigned and 1 reserved in W1, plus 10 existing in W2. List
        ' AL has two validity starts at AS and one at AT, and the currency MXN has a rounding step
        ' of 0.05.
        For Each Txt In {
            "INSERT INTO GE_Prd (Prd, DscPrd, AbvPrd, StPrd, LCiaAut) VALUES ('A1', 'Artículo API', 'ART', 3, '*')",
            "INSERT INTO GE_PrdxUm VALUES ('A1', 'UND', 1, 1, 1), ('A1', 'PAQ', 0, 0, 1)",
            "INSERT INTO GE_PrdXEqu VALUES ('EQ-A1', 3, 'PA', 'A1', 'UND')",
            "INSERT INTO GE_Pvd VALUES ('PA', 'Proveedor API')",
            "INSERT INTO GE_Agp VALUES ('AG', 70, 'Agrupación API')",
            "INSERT INTO GE_Hoj VALUES ('AG', 'A1', 'G1', 'Seg uno', 'Seg dos', NULL, NULL, NULL, NULL)",
            "INSERT INTO GE_PrdXAlt VALUES ('A1', 'UND', 'A2', 'PAQ')",
            "INSERT INTO GE_DefCat VALUES (70, 'CAT1', 'Categoría API', 'DAPI')",
            "INSERT INTO GE_Dom VALUES ('DAPI', 'V1', 'Valor uno')",
            "INSERT INTO GE_Cat VALUES (70, 'A1', 'CAT1', 'V1')",
            "INSERT INTO GE_DefCdu VALUES (70, 'CD1', 'Dato API')",
            "INSERT INTO GE_Cdu VALUES (70, 'CD1', 'A1', 'valor A')",
            "INSERT INTO GE_DefCmu VALUES (70, 'CM1', 'Múltiple API', 'DAPI')",
            "INSERT INTO GE_Cmu VALUES ('CM1', 'A1', 'V1')",
            "INSERT INTO GE_DefDscEtd VALUES ('DT', 'Descripción API')",
            "INSERT INTO GE_DscEtd VALUES ('DT', 'A1', 'ES', 'Texto del artículo')",
            "INSERT INTO GE_Suc VALUES ('AS', 'Sucursal API Peñón', 'MXN', 'AS')",
            "INSERT INTO GE_Alm VALUES ('AS', 'W1', 'Almacén uno', 1), ('AS', 'W2', 'Almacén dos', 0)",
            "INSERT INTO GE_IvnAlm (Suc, Alm, Prd, UmPsn, CntExs, CntAsg, CntRsvg, CntOpnd) VALUES ('AS', 'W1', 'A1', 'UND', 30, 4, 1, 2), ('AS', 'W2', 'A1', 'UND', 10, 0, 0, 0)",
            "INSERT INTO GE_PrdxSuc VALUES ('AS', 'A1', 5, 80, 12)",
            "INSERT INTO GE_Mon VALUES ('MXN', '$', 0.05)",
            "INSERT INTO GE_Lprc VALUES ('AL', 'Lista API', 'MXN', 3, 1)",
            "INSERT INTO GE_Prc VALUES ('AL', 'AS', 'A1', 'UND', '', '20250101', 10.456, 0), ('AL', 'AS', 'A1', 'UND', '', '20240101', 9, 0), ('AL', 'AT', 'A1', 'UND', '', '20250101', 12, 0)",
            "INSERT INTO GE_VigPrc VALUES ('AL', 'AS', '20250101', '20991231'), ('AL', 'AS', '20240101', '20991231'), ('AL', 'AT', '20250101', '20991231')",
            "INSERT INTO GE_Fot (Cet, IdEtd, Vfot, Img) VALUES (70, 'A1', '$THN', 0x0A0B0C)",
            "INSERT INTO GE_Clt VALUES ('CA1', 5, 'Nombre', 'Rosa', 'Díaz', 'P1', 3, 20), ('CA2', 1, 'Abarrotes Río', NULL, NULL, 'P2', 2, 10)",
            "INSERT INTO GE_EncPFA VALUES (900, 'PA')",
            "INSERT INTO GE_ItmOpDoc VALUES ('AV', 20, 2, 'AFA'), ('AP', 30, 3, 'AFC')"}
            ' The statements run one at a time and in order. The price rows need their list and
            ' branch rows to exist first.
            F.Sql(Txt)
        Next
        ' The cost row is dated two days into the month. Its source 900 matches the GE_EncPFA row
        ' above, which links it to supplier PA, and ccmpsobt reports that supplier.
        F.Sql("INSERT INTO GE_Ccmp (Cia, Suc, Prd, TipCcmp, FchCcmp, CnsMdf, Ccmp, IdFte, MonSuc, UmBas) VALUES ('AC', 'AS', 'A1', '$API', @p0, 1, 12.5, 900, 'MXN', 'UND')", Mes.AddDays(2))
        ' Inserts the accounting period from Mes to the last second of the month. NOT EXISTS keeps
        ' it from being inserted twice, because F4Tests inserts the same period into the shared
        ' database.
        F.Sql("INSERT INTO GE_PerCtb SELECT @p0, @p0, @p1 WHERE NOT EXISTS (SELECT * FROM GE_PerCtb WHERE PerCtb = @p0)", Mes, Mes.AddMonths(1).AddSeconds(-1))
        For Each Cia In {"AC", "AD"}
            ' Each company gets two sales rows of document AFA: 3 units for 30 and 2 units for 20.
            ' That is 5 units and 50 per company, which EstdObt checks both for AC alone and for
            ' AC plus AD.
            F.Sql("INSERT INTO GE_HstClt VALUES (@p1, 'AS', 'A1', 2, 'AFA', @p0, 'MXN', 'UND', 3, 30, 0, 0, 'CA1'), (@p1, 'AS', 'A1', 2, 'AFA', @p0, 'MXN', 'UND', 2, 20, 0, 0, 'CA1')", Mes, Cia)
        Next
        ' One purchase row of document AFC: 10 units for 70.
        F.Sql("INSERT INTO GE_HstPvd VALUES ('AC', 'AS', 'A1', 3, 'AFC', @p0, 'MXN', 'UND', 10, 70, 0, 0, 0, 'PA')", Mes)
    End Sub

    ''' <summary>
    ''' Appends the session with '&amp;', so Rut must already contain the '?' that starts the query.
    ''' </summary>
    Private Function Xml(Rut As String) As String
        Return F.Pet($"{Rut}&ID={Id}").Cpo
    End Function

    ''' <summary>
    ''' Same as Xml, plus Fmt=JSON. The body is parsed as a token because some routes answer with an
    ''' array and others with an object.
    ''' </summary>
    Private Function Json(Rut As String) As JToken
        Return JToken.Parse(F.Pet($"{Rut}&ID={Id}&Fmt=JSON").Cpo)
    End Function

    <Fact>
    Public Sub SinSesionValida_CadaRutaDaErrorXML()
        ' Each route is called with an unknown ID and must answer with the XML error. This
        ' includes the routes that ask for Fmt=JSON.
        For Each Rut In {"agpsobt?Prd=A1", "altsobt?Prd=A1", "catsobt?Prd=A1", "ccmpsobt?Prd=A1&FchDes=&FchHas=&LTipCcmp=", "cdusobt?Prd=A1",
                         "cmusobt?Prd=A1", "disgobt?Prd=A1", "dscetdsobt?Prd=A1", "equsobt?Prd=A1", "ivnalmobt?Prd=A1", "ivnsucobt?Prd=A1",
                         "prcsobt?Prd=A1", "prdexobt?Prd=A1", "prdfotobt?Prd=A1&Vfot=$THN", "prdsobt?Fmt=JSON", "estdobt?Prd=A1",
                         "clts_obt?Fmt=JSON", "clt_obt?Clt=CA1", "clt_bscxnom?Flt=Rosa"}
            Assert.Contains("<err>Sesión invalida.</err>", F.Pet(Rut & "&ID=otra").Cpo)
        Next
    End Sub

    <Fact>
    Public Sub AgpsObt_AgrupacionesPorCodigoEquivalente()
        ' Querying by the equivalent code returns the hierarchy of A1.
        Assert.Contains("<Hoj><IdEtd>A1</IdEtd><NomSgm1>Seg uno</NomSgm1><NomSgm2>Seg dos</NomSgm2><Grp>G1</Grp><Agp><NomAgp>Agrupación API</NomAgp><Agp>AG</Agp></Agp></Hoj>", Xml("agpsobt?Prd=EQ-A1"))
        ' EsAtr=true makes the response use the attribute-style row form.
        Assert.Contains("<row IdEtd=""A1"" NomAgp=""Agrupación API""", Xml("agpsobt?Prd=A1&EsAtr=true&NoUsarEqu=true"))
        Assert.Equal("Seg dos", Json("agpsobt?Prd=EQ-A1")(0)("NomSgm2").ToString)
    End Sub

    <Fact>
    Public Sub AltsObt_Alternativas()
        Assert.Contains("<GE_PrdxAlt><Prd>A1</Prd><UmPrd>UND</UmPrd><Alt>A2</Alt><UmAlt>PAQ</UmAlt></GE_PrdxAlt>", Xml("altsobt?Prd=EQ-A1"))
        Assert.Equal("A2", Json("altsobt?Prd=A1")(0)("Alt").ToString)
    End Sub

    <Fact>
    Public Sub CatsObt_Categorias()
        Assert.Contains("<DefCat><NomCat>Categoría API</NomCat><Cat>CAT1</Cat><DomCat>DAPI</DomCat><Itm><Prd>A1</Prd><VlrCat>V1</VlrCat><Dom><NomItm>Valor uno</NomItm></Dom></Itm></DefCat>", Xml("catsobt?Prd=A1"))
        Assert.Equal("Valor uno", Json("catsobt?Prd=A1")(0)("NomItm").ToString)
    End Sub

    <Fact>
    Public Sub CcmpsObt_HistoriaDeCostos()
        ' The range runs from the first of this month to the first of next month, which contains
        ' the cost dated two days in.
        Dim Rut = $"ccmpsobt?Prd=A1&FchDes={Mes:yyyyMMdd}&FchHas={Mes.AddMonths(1):yyyyMMdd}&LTipCcmp=$API"
        Dim X = Xml(Rut)
        Assert.Contains("<Ccmp><Cia>AC</Cia><Suc>AS</Suc><TipCcmp>$API</TipCcmp>", X)
        Assert.Contains($"<FchCcmp>{Mes.AddDays(2):yyyy-MM-dd}T00:00:00</FchCcmp><Ccmp>12.5000</Ccmp>", X)
        Assert.Contains("<Pvd><Pvd>PA</Pvd><NomPvd>Proveedor API</NomPvd></Pvd>", X)
        Assert.Equal(12.5D, CDec(Json(Rut)(0)("Ccmp")))
        ' A range that ends the day before Mes excludes the only cost row, so the array is empty.
        Assert.Empty(Json($"ccmpsobt?Prd=A1&FchDes={Mes.AddMonths(-2):yyyyMMdd}&FchHas={Mes.AddDays(-1):yyyyMMdd}&LTipCcmp=$API"))
    End Sub

    <Fact>
    Public Sub CdusObt_Caracteristicas()
        Assert.Contains("<DefCdu><Cdu>CD1</Cdu><NomCdu>Dato API</NomCdu><Cdu><IdEtd>A1</IdEtd><VlrA>valor A</VlrA></Cdu></DefCdu>", Xml("cdusobt?Prd=A1"))
        ' Picks the CD1 entry by its code instead of by its position.
        Assert.Equal("valor A", Json("cdusobt?Prd=A1").Children.Where(Function(t) t("Cdu").ToString = "CD1").First()("VlrA").ToString)
    End Sub

    <Fact>
    Public Sub CmusObt_CaracteristicasMultiples()
        Assert.Contains("<DefCmu><NomCmu>Múltiple API</NomCmu><Cmu>CM1</Cmu><DomCmu>DAPI</DomCmu><Itm><Prd>A1</Prd><VlrCmu>V1</VlrCmu><Dom><NomItm>Valor uno</NomItm></Dom></Itm></DefCmu>", Xml("cmusobt?Prd=A1"))
        Assert.Equal("V1", Json("cmusobt?Prd=A1")(0)("VlrCmu").ToString)
    End Sub

    <Fact>
    Public Sub DisgObt_DisponibleEsExistenciaMenosAsignadoYReservado()
        ' Worked example: existence 30+10=40, minus assigned 4+0, minus reserved 1+0, gives 35.
        ' CntOpnd (2) is not subtracted. The lookup by EQ-A1 gives the same result as the lookup
        ' by A1.
        Assert.Contains("<row Disg=""35.0000"" />", Xml("disgobt?Suc=AS&Prd=EQ-A1&UmPsn=UND"))
        Assert.Equal(35D, CDec(Json("disgobt?Suc=AS&Prd=A1&UmPsn=UND")(0)("Disg")))
    End Sub

    <Fact>
    Public Sub DscEtdsObt_Descripciones()
        Assert.Contains("<DscEtd><TipDsc>DT</TipDsc><IdEtd>A1</IdEtd><IdmDsc>ES</IdmDsc><TxtDsc>Texto del artículo</TxtDsc><Def><NomDscEtd>Descripción API</NomDscEtd></Def></DscEtd>", Xml("dscetdsobt?Prd=A1"))
        Assert.Equal("Texto del artículo", Json("dscetdsobt?Prd=A1")(0)("TxtDsc").ToString)
    End Sub

    <Fact>
    Public Sub EqusObt_CodigosEquivalentesConSuOrigen()
        Assert.Contains("<Equ><Prd>A1</Prd><UmPrd>UND</UmPrd><Equ>EQ-A1</Equ><Ori>PA</Ori><Ori><NomOri>Proveedor API</NomOri><TipOri>Proveedor</TipOri></Ori></Equ>", Xml("equsobt?Prd=A1"))
        Assert.Equal("Proveedor API", Json("equsobt?Prd=A1")(0)("NomOri").ToString)
    End Sub

    <Fact>
    Public Sub IvnAlmObt_ExistenciaPorAlmacen()
        Dim X = Xml("ivnalmobt?Suc=AS&Prd=A1&LAlm=W1")
        Assert.Contains("<CntExs>30.0000</CntExs>", X)
        Assert.Contains("<NomAlm>Almacén uno</NomAlm>", X)
        Assert.DoesNotContain("Almacén dos", X)
        ' Without LAlm both warehouses come back under "IvnAlm", so existence sums to 30+10=40.
        Dim J = Json("ivnalmobt?Suc=AS&Prd=A1")("IvnAlm")
        Assert.Equal(40D, J.Sum(Function(t) CDec(t("CntExs"))))
    End Sub

    <Fact>
    Public Sub IvnSucObt_ExistenciaPorSucursal()
        Dim X = Xml("ivnsucobt?Prd=A1")
        Assert.Contains("<NomSuc>Sucursal API Peñón</NomSuc>", X)
        Assert.Contains("<CntMin>5.0000</CntMin>", X)
        ' The branch totals repeat the availability figure: 35 available out of 40 existing.
        Assert.Contains("<CntDisg>35.0000</CntDisg>", X)
        Assert.Contains("<CntExs>40.0000</CntExs>", X)
        Assert.Equal(80D, CDec(Json("ivnsucobt?Prd=A1")("IvnSuc")(0)("CntMax")))
        ' Inside F.SinBD the JSON response must contain a "Message" member instead of data.
        F.SinBD(Sub() Assert.Contains("Message", Json("ivnsucobt?Prd=A1&NoUsarEqu=true").ToString))
    End Sub

    <Fact>
    Public Sub PrcsObt_PrecioVigenteRedondeadoALaMoneda()
        ' Both AS validity periods are still open on today's date. Only the one with the later
        ' start is returned, and 10.456 comes out as 10.45, a multiple of the 0.05 currency step.
        Dim X = Xml($"prcsobt?Prd=A1&SucPrc=AS&MonLprc=MXN&LLPrc=AL&FchEfc={Now:yyyyMMdd}")
        Assert.Contains("<StmVig>2025-01-01T00:00:00</StmVig>", X)
        Assert.Contains("<Prc>10.4500</Prc>", X)
        Assert.DoesNotContain("2024-01-01", X)
        ' An effective date before the later start selects the older price of 9.
        Assert.Equal(9D, CDec(Json("prcsobt?Prd=A1&SucPrc=AS&MonLprc=MXN&LLPrc=AL&FchEfc=20240601")(0)("Prc")))
    End Sub

    <Fact>
    Public Sub PrdEXObt_ProductoConSusDetalles()
        Dim X = Xml("prdexobt?Prd=EQ-A1")
        Assert.Contains("<DscPrd>Artículo API</DscPrd>", X)
        ' Both units of A1 are listed, and PAQ comes first even though it was inserted second.
        Assert.Contains("<LUmCmp>PAQ,UND</LUmCmp>", X)
        Assert.Contains("<VlrCmu>V1</VlrCmu>", X)
        ' This route shows the same price with two decimals, 10.46, and not at the 0.05 step seen
        ' in prcsobt.
        Assert.Contains("<Prc>10.46</Prc>", X)
        'El mismo inicio de vigencia en dos sucursales: cada precio con la suya
        Assert.Matches("SucPrc=""AT"">AL</Lprc>\s*<StmVig>[^<]*</StmVig>\s*<UmPrc>UND</UmPrc>\s*<Prc>12.00</Prc>", X)
        Assert.Equal("Valor uno", Json("prdexobt?Prd=A1")("Cat")(0)("NomVlrCat").ToString)
    End Sub

    <Fact>
    Public Sub PrdFotObt_FotoEnBase64()
        Assert.Contains("<Image>CgsM</Image>", Xml("prdfotobt?Prd=A1&Vfot=$THN"))
        Assert.Equal("CgsM", Json("prdfotobt?Prd=A1&Vfot=$THN")(0)("Img").ToString)
        F.SinBD(Sub() Assert.Contains("Message", Json("prdfotobt?Prd=A1&Vfot=$THN").ToString))
    End Sub

    <Fact>
    Public Sub PrdsObt_TodosLosProductos()
        Assert.Contains("<Itm Prd=""A1"" DscPrd=""Artículo API"" />", Xml("prdsobt?Fmt=XML"))
        ' x=1 only starts the query string so that the helper can append &ID and &Fmt.
        Assert.Contains(Json("prdsobt?x=1"), Function(t) t("Prd").ToString = "A1")
    End Sub

    <Fact>
    Public Sub EstdObt_ComprasYVentasDelPeriodo()
        ' The period covers the current month. AP and AV map through GE_ItmOpDoc to the seeded
        ' purchase document AFC and sales document AFA. LCia=AC is last, so the tests below can
        ' extend it.
        Dim Pmt = $"estdobt?Prd=EQ-A1&FchDes={Mes:yyyy-MM-dd}&FchHas={Mes.AddMonths(1).AddDays(-1):yyyy-MM-dd}&Suc=AS&Mon=MXN&OpDocCmp=AP&OpDocVta=AV&LCia=AC"
        ' Worked example: purchases are 10 units for 70; sales for AC are 3+2=5 units for
        ' 30+20=50, all grouped into a single row for the period.
        Assert.Contains($"<Estd><PerCtb>{Mes:MM}/{Mes:yyyy}</PerCtb><CntCmp>10.0000</CntCmp><PrcCmp>70.0000</PrcCmp><MntCmp>70.0000</MntCmp><CntVta>5.0000</CntVta><PrcVta>50.0000</PrcVta><MntVta>50.0000</MntVta><Um>UND</Um></Estd>", Xml(Pmt))
        Dim J = Assert.Single(Json(Pmt))
        Assert.Equal(70D, CDec(J("MntCmp")))
        Assert.Equal(50D, CDec(J("MntVta")))
        'Dos compañías con las mismas cifras: cuentan las dos
        Assert.Contains("<CntVta>10.0000</CntVta><PrcVta>100.0000</PrcVta><MntVta>100.0000</MntVta>", Xml(Pmt & ", AD"))
        Assert.Equal(100D, CDec(Assert.Single(Json(Pmt & ", AD"))("MntVta")))
        'Sin compañías no hay filas
        Assert.Contains("<Estds></Estds>", Xml(Pmt.Replace("&LCia=AC", "")))
    End Sub

    <Fact>
    Public Sub Clientes_ListaUnoYBusquedaPorNombre()
        ' The display name for CA1 joins its given-name and family-name columns.
        Assert.Contains("<NomClt>Rosa Díaz</NomClt>", Xml("clt_obt?Clt=CA1"))
        Assert.Equal("Bloqueado", Json("clt_obt?Clt=CA2")(0)("StClt").ToString)
        Assert.Contains(Json("clts_obt?x=1"), Function(t) t("Clt").ToString = "CA2")
        Assert.Contains("<Clt>CA2</Clt>", Xml("clts_obt?x=1"))
        ' The accented filter matches only CA2's name.
        Dim B = Json("clt_bscxnom?Flt=Río")
        Assert.Equal("CA2", Assert.Single(B)("Clt").ToString)
        Assert.Contains("<Clt>CA1</Clt>", Xml("clt_bscxnom?Flt=Rosa"))
    End Sub

End Class
