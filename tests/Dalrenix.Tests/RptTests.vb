''' <summary>
''' Checks the summary pages and the sales, purchases, stock and catalog reports against one data
''' set inserted into the shared database. xUnit builds a new instance for each test, so the
''' constructor reapplies the report settings to the shared CFG every time, but the Shared Dat flag
''' lets the inserts run only once. Dates are relative to today: Mes is day 1 of this month, Dia2 is
''' day 2, and MesAnt is day 2 of the previous month. The expected totals come from adding the rows
''' by day, month, branch and company. Every page is requested through Pag with a session for user
''' rep in company RC1 and branch RS1.
''' </summary>
<Xunit.Collection("Svc")>
Public Class RptTests

    ''' <summary>
    ''' Shared across instances. It is set before the inserts run, so if one insert throws, later
    ''' constructors skip the remaining inserts rather than retry them.
    ''' </summary>
    Private Shared Dat As Boolean
    Private ReadOnly F As SvcFixture
    Private ReadOnly Id As String
    Private Shared ReadOnly Mes As Date = New Date(Now.Year, Now.Month, 1)
    Private Shared ReadOnly Dia2 As Date = Mes.AddDays(1)
    ''' <summary>
    ''' For a run in month M, Mes is M/1, Dia2 is M/2 and MesAnt is (M-1)/2. These are computed once
    ''' when the type loads.
    ''' </summary>
    Private Shared ReadOnly MesAnt As Date = Mes.AddMonths(-1).AddDays(1)

    Public Sub New(F As SvcFixture)
        Me.F = F
        Id = F.Ssn_Abr("rep", "RC1", "RS1")
        ' Sales are taken from operation RV and purchases from RP. Cost type $RG matches the
        ' TipCcmp of the cost row inserted below.
        F.CFG.RsmGrcl_OpDoc_Vta = "RV"
        F.CFG.RsmGrcl_OpDoc_Cmp = "RP"
        F.CFG.RsmGrcl_CstBas = "$RG"
        F.CFG.RsmGrcl_DivPsn = 0
        F.CFG.RsmGrcl_CfdPsn = 2
        F.CFG.RsmGrcl_SmbPsn = "miles"
        F.CFG.CslVtas_CntDec = 2
        F.CFG.CslVtas_OpDoc = "RV"
        F.CFG.CslPrc_Lprc = "RL"
        F.CFG.CslPrc_SucPrc = "RS1"
        ' Settings are reapplied on every construction, but the data is inserted only on the first
        ' one.
        If Dat Then Return
        Dat = True
        For Each Txt In {
            "INSERT INTO GE_Cia VALUES ('RC1', 'Compañía R1'), ('RC2', 'Compañía R2')",
            "INSERT INTO GE_Suc VALUES ('RS1', 'Sucursal R1', 'RMN', 'RS1'), ('RS2', 'Sucursal R2', 'RMN', 'RS1')",
            "INSERT INTO GE_UsrXCia VALUES ('rep', 'RC1', '*'), ('rep', 'RC2', '*')",
            "INSERT INTO GE_Mon VALUES ('RMN', 'R$', 0.01)",
            "INSERT INTO GE_Prd (Prd, DscPrd, StPrd, LCiaAut) VALUES ('R1', 'Producto R1', 3, '*'), ('R2', 'Producto R2', 3, '*')",
            "INSERT INTO GE_PrdxUm VALUES ('R1', 'UND', 1, 1, 1), ('R2', 'UND', 1, 1, 1)",
            "INSERT INTO GE_Um SELECT 'UND', 'Unidad' WHERE NOT EXISTS (SELECT * FROM GE_Um WHERE Um = 'UND')",
            "INSERT INTO GE_OpDoc VALUES ('RV', 'Ventas R', 20), ('RP', 'Compras R', 30)",
            "INSERT INTO GE_ItmOpDoc VALUES ('RV', 20, 2, 'RSV'), ('RP', 30, 3, 'RSP')",
            "INSERT INTO GE_DefCat VALUES (70, 'RCAT', 'Cat R', 'RDOM')",
            "INSERT INTO GE_Dom VALUES ('RDOM', 'RX', 'Línea RX')",
            "INSERT INTO GE_Cat VALUES (70, 'R1', 'RCAT', 'RX'), (70, 'R2', 'RCAT', 'RX')",
            "INSERT INTO GE_Pvd VALUES ('RPV', 'Proveedor R')",
            "INSERT INTO GE_MovCC VALUES ('RC1', 'RCC', 'RCL', 'RMN', 2500, '20200101')",
            "INSERT INTO GE_MovCP VALUES ('RC1', 'RCP', 'RPV', 'RMN', 4200, '20200101')",
            "INSERT INTO GE_Alm VALUES ('RS1', 'RA', 'Almacén R', 1)",
            "INSERT INTO GE_IvnAlm (Suc, Alm, Prd, UmPsn, CntExs) VALUES ('RS1', 'RA', 'R1', 'UND', 10), ('RS2', 'RA', 'R1', 'UND', 4)",
            "INSERT INTO GE_Lprc VALUES ('RL', 'Lista R', 'RMN', 3, 1)",
            "INSERT INTO GE_VigPrc VALUES ('RL', 'RS1', '20200101', '20991231')",
            "INSERT INTO GE_Prc VALUES ('RL', 'RS1', 'R1', 'UND', '', '20200101', 77.7, 0)",
            "INSERT INTO GE_Fot (Cet, IdEtd, Vfot, Img) VALUES (70, 'R1', '$RFT', 0x01020304)",
            "INSERT INTO GE_Dom VALUES ('$VFT', '$RFT', 'Foto R')"}
            F.Sql(Txt)
        Next
        ' These are the RV sales. On Dia2 there are RS1 R1 (3 units, 300), RS2 R2 (5 units, 250)
        ' and RS1 R2 (2 units, 100), so the day total is 650, company RC1 has 5 units for 400, and
        ' RC2 has 5 units for 250. On MesAnt there is RS1 R1 (1 unit, 100).
        F.Sql("INSERT INTO GE_HstClt VALUES ('RC1', 'RS1', 'R1', 2, 'RSV', @p0, 'RMN', 'UND', 3, 300, 0, 0, 'RCL'), ('RC2', 'RS2', 'R2', 2, 'RSV', @p0, 'RMN', 'UND', 5, 250, 0, 0, 'RCL'), ('RC1', 'RS1', 'R2', 2, 'RSV', @p0, 'RMN', 'UND', 2, 100, 0, 0, 'RCL'), ('RC1', 'RS1', 'R1', 2, 'RSV', @p1, 'RMN', 'UND', 1, 100, 0, 0, 'RCL')", Dia2, MesAnt)
        F.Sql("INSERT INTO GE_HstPvd VALUES ('RC1', 'RS1', 'R1', 3, 'RSP', @p0, 'RMN', 'UND', 10, 700, 0, 0, 0, 'RPV')", Dia2)
        'Día 1 del mes, en una sucursal que no piden los otros reportes
        F.Sql("INSERT INTO GE_HstClt VALUES ('RC2', 'RS3', 'R1', 2, 'RSV', @p0, 'RMN', 'UND', 1, 1040, 0, 0, 'RCL')", Mes)
        ' Day 1 adds 1040 in sales and 1030 in purchases. With Dia2's purchase of 700, the month
        ' totals become 650 + 1040 = 1690 in sales and 700 + 1030 = 1730 in purchases.
        F.Sql("INSERT INTO GE_HstPvd VALUES ('RC2', 'RS3', 'R1', 3, 'RSP', @p0, 'RMN', 'UND', 1, 1030, 0, 0, 0, 'RPV')", Mes)
        ' This is a cost of 150 for R1 at RS1, dated in the previous month, of the cost type CFG
        ' names.
        F.Sql("INSERT INTO GE_Ccmp (Cia, Suc, Prd, TipCcmp, FchCcmp, CnsMdf, Ccmp, MonSuc) VALUES ('RC1', 'RS1', 'R1', '$RG', @p0, 1, 150, 'RMN')", MesAnt)
        'Una sucursal sin nombre, con ventas de otra operación que no piden los otros reportes
        F.Sql("INSERT INTO GE_Suc VALUES ('RS4', NULL, 'RMN', 'RS1')")
        ' Item RSW belongs to operation RW, not RV. Its 640 sale at RS4 therefore stays out of
        ' every RV total above and is seen only when RW is requested.
        F.Sql("INSERT INTO GE_ItmOpDoc VALUES ('RW', 20, 2, 'RSW')")
        F.Sql("INSERT INTO GE_HstClt VALUES ('RC1', 'RS4', 'R1', 2, 'RSW', @p0, 'RMN', 'UND', 4, 640, 0, 0, 'RCL')", Dia2)
    End Sub

    ''' <summary>
    ''' Sends a POST when Cpo is given and a GET otherwise, always with this instance's session
    ''' cookie.
    ''' </summary>
    Private Function Pag(Rut As String, Optional Cpo As String = Nothing) As String
        Return F.Pet(Rut, Cpo, Id).Cpo
    End Function

    <Fact>
    Public Sub CslRsmGrcl_ResumenDelMes()
        Dim R = Pag("CslRsmGrcl")
        ' Sales are 1,690 and purchases 1,730, so the difference is -40. The 2,500 and 4,200 come
        ' from the GE_MovCC and GE_MovCP rows.
        Assert.Contains("<span class='small'>R$</span> 1,690.00 <span class='small'>[miles]</span>", R)
        Assert.Contains("<span class='small'>R$</span> 1,730.00 <span class='small'>[miles]</span>", R)
        Assert.Contains("<h3>1,690.00 - 1,730.00 = -40.00", R)
        Assert.Contains("R$</span> 2,500.00", R)
        Assert.Contains("R$</span> 4,200.00", R)
        Assert.Contains("<h1>1,500.00  <span class='small'>[miles]</span>", R)
    End Sub

    <Fact>
    Public Sub CslRsmGrclVta_VentasPorDiaYMes()
        Dim R = Pag("CslRsmGrclVta")
        ' The 650.00 on Dia2 is 300 + 250 + 100. The month row is that plus day 1's 1,040.
        Assert.Contains($"<td class='text-center'>{Dia2:dd/MM/yyyy}</td><td class='text-right'>650.00</td>", R)
        Assert.Contains($"<td class='text-center'>{Mes:dd/MM/yyyy}</td><td class='text-right'>1,040.00</td>", R)
        Assert.Contains($"<b>{NomMes_Obt(Mes.Month, True)} {Mes.Year}</b></td><td class='text-right'><b>1,690.00</b>", R)
        'Los gráficos reciben los mismos montos como números
        Assert.Contains("var arrVlr = ['1040.00', '650.00']", R)
        ' The month chart lists the previous month (100) and then the current one (1690), with no
        ' thousands separator.
        Assert.Contains("var arrVlr = ['100.00', '1690.00']", R)
        ' The previous month holds only the MesAnt sale of 100.
        Assert.Contains($"<b>{NomMes_Obt(MesAnt.Month, True)} {MesAnt.Year}</b></td><td class='text-right'><b>100.00</b>", R)
    End Sub

    <Fact>
    Public Sub CslRsmGrclCmp_ComprasPorDia()
        Dim R = Pag("CslRsmGrclCmp")
        Assert.Contains($"<td class='text-center'>{Dia2:dd/MM/yyyy}</td><td class='text-right'>700.00</td>", R)
        Assert.Contains($"<td class='text-center'>{Mes:dd/MM/yyyy}</td><td class='text-right'>1,030.00</td>", R)
        Assert.Contains($"<b>{NomMes_Obt(Mes.Month, True)} {Mes.Year}</b></td><td class='text-right'><b>1,730.00</b>", R)
        Assert.Contains("var arrVlr = ['1030.00', '700.00']", R)
        ' The purchases month chart has a single value, because no purchases fall in the previous
        ' month.
        Assert.Contains("var arrVlr = ['1730.00']", R)
    End Sub

    <Fact>
    Public Sub CslRsmGrclCxP_PorProveedor()
        Dim R = Pag("CslRsmGrclCxp")
        ' Line feeds are removed so that a row whose cells span several lines matches as one
        ' string.
        Assert.Contains("<td class='text-left'>Proveedor R (RPV)</td><td class='text-right'>4,200.00</td><td class='text-right'>0.00</td><td class='text-right'>4,200.00</td>", R.Replace(vbLf, ""))
        Assert.Contains("var arrVlr = ['4200.00']", R)
    End Sub

    <Fact>
    Public Sub CslVtaCia_ParametrosYVentasPorCompañia()
        Dim P = Pag("CslVtaCiaPmt")
        Assert.Contains("<option value='RV' >Ventas R</option>", P)
        ' Line breaks and indentation are stripped so the two company options compare as adjacent
        ' text.
        Assert.Contains("<option value='RC1'>Compañía R1</option><option value='RC2'>Compañía R2</option>", P.Replace(vbCrLf, "").Replace("    ", ""))
        Dim R = Pag("CslVtaCia", "OpDoc=RV&CntLap=2&SelCntMnt=3")
        Assert.Contains(">Compañía R1</th>", R)
        ' Slices from the Dia2 row so the pattern checks that day's figures. RC1 has 3 + 2 = 5
        ' units for 300 + 100 = 400, and RC2 has 5 units for 250.
        Dim Dia = R.Substring(R.IndexOf($"{Dia2:dd/MM/yyyy}</p>"))
        Assert.Matches("^[^\n]*?>5</p>.*?>400.00</p>.*?>5</p>.*?>250.00</p>", Dia.Replace(vbCrLf, " ").Replace(vbLf, " "))
    End Sub

    <Fact>
    Public Sub CslVtaSuc_ParametrosVentasPorSucursalYExportacion()
        Dim P = Pag("CslVtaSucPmt")
        Assert.Contains("<option value='RS1'>Sucursal R1</option>", P)
        ' Branches are sent by repeating the Sucs key.
        Dim R = Pag("CslVtaSuc", "OpDoc=RV&CntLap=2&SelCntMnt=3&Sucs=RS1&Sucs=RS2")
        Assert.Contains(">Sucursal R2</th>", R)
        Assert.Contains("<p class='text-right'><b>400.00</b></p>", R)
        ' The export link has an unquoted href. Its _Dat path is followed without a session
        ' cookie, and the file must hold the month label and RS2's 250.
        Dim Exp = Text.RegularExpressions.Regex.Match(R, "href=http://[^/]+/(_Dat\?a=[^>]+)>Exportar").Groups(1).Value
        Dim Dat = F.Pet(Exp).Cpo
        Assert.Contains($"{NomMes_Obt(Mes.Month, True)} {Mes.Year}", Dat)
        Assert.Contains("250", Dat)
    End Sub

    <Fact>
    Public Sub VtaDiaPrd_ParametrosYVentasDiarias()
        Dim P = Pag("VtaDiaPrdPmt")
        Assert.Contains("<option value='RV' >Ventas R</option>", P)
        Assert.Contains("<option value='RCAT' >Cat R - (RCAT)</option>", P)
        ' A one-day range on Dia2, grouped, gives RS1 400 and RS2 250.
        Dim R = Pag("VtaDiaPrd", $"OpDoc=RV&FchDes={Dia2:yyyy-MM-dd}&FchHas={Dia2:yyyy-MM-dd}&Agpd=1&Ord=HstPrd.Prd")
        Assert.Contains("Sucursal R1", R)
        Assert.Contains(">Producto R2</p>", R)
        Assert.Contains(">400.00</b>", R)
        Assert.Contains(">250.00</b>", R)
    End Sub

    <Fact>
    Public Sub VtaPerPrd_ParametrosYVentasPorPeriodo()
        Assert.Contains($"action='{F.Url}VtaPerPrd'", Pag("VtaPerPrdPmt"))
        Dim R = Pag("VtaPerPrd", $"OpDoc=RV&FchDes={Now:yyyy-MM-dd}&CntLap=2&SelCntMnt=3&Ord=Prd")
        ' With the database down, the error shown must name the VtaPerPrd route.
        F.SinBD(Sub() Assert.Contains("<strong>VtaPerPrd:</strong>", Pag("VtaPerPrd", $"OpDoc=RV&FchDes={Now:yyyy-MM-dd}&CntLap=2&SelCntMnt=3&Ord=Prd")))
        ' Cuts the text between the two branch headers so the R1 figures belong to RS1. They are 1
        ' unit for 100 in the previous month, then 3 units for 300 in this month.
        Dim Suc1 = R.Substring(R.IndexOf("<b>Sucursal Sucursal R1</b>"), R.IndexOf("<b>Sucursal Sucursal R2</b>") - R.IndexOf("<b>Sucursal Sucursal R1</b>"))
        Assert.Matches(">Producto R1</p>.*?>1</p>.*?>100.00</p>.*?>3</p>.*?>300.00</p>", Suc1.Replace(vbCrLf, " ").Replace(vbLf, " "))
    End Sub

    <Fact>
    Public Sub VtaPerSuc_ParametrosYVentasPorPeriodoYSucursal()
        Dim P = Pag("VtaPerSucPmt")
        Assert.Contains("<option value='RV' SELECTED  >Ventas R</option>", P)
        Assert.Contains("<option value='RS2'>Sucursal R2</option>", P)
        ' Dates go as year-month here, and the branches as one comma-separated Sucs value.
        Dim R = Pag("VtaPerSuc", $"OpDoc=RV&FchDes={MesAnt:yyyy-MM}&FchHas={Now:yyyy-MM}&SelCntMnt=3&Ord=Prd&Sucs=RS1,RS2&Cat=RCAT")
        Assert.Contains("<b>Categoría Línea RX</b>", R)
        Dim Mes1 = R.Substring(R.IndexOf($"<b>Período {NomMes_Obt(Mes.Month, True)} {Mes.Year}</b>"))
        ' From the current month's header, R2 shows RS1 with 2 units for 100 and RS2 with 5 units
        ' for 250.
        Assert.Matches(">Producto R2</p>.*?>2</p>.*?>100.00</p>.*?>5</p>.*?>250.00</p>", Mes1.Replace(vbCrLf, " ").Replace(vbLf, " "))
        'La sucursal sin nombre sale con su código y con sus ventas
        Dim S4 = Pag("VtaPerSuc", $"OpDoc=RW&FchDes={Mes:yyyy-MM}&FchHas={Now:yyyy-MM}&SelCntMnt=3&Ord=Prd&Sucs=RS4&Cat=RCAT")
        ' RS4 has a NULL name, so the page can show only its code.
        Assert.Contains("(RS4)", S4)
        ' RS4's only RW sale is 4 units for 640.
        Assert.Matches(">Producto R1</p>.*?>4</p>.*?>640.00</p>", S4.Replace(vbCrLf, " ").Replace(vbLf, " "))
    End Sub

    <Fact>
    Public Sub CslExsSuc_ParametrosYExistenciaPorSucursal()
        Assert.Contains("<option value='RS1'>Sucursal R1</option>", Pag("CslExsSucPmt"))
        Dim R = Pag("CslExsSuc", "Sucs=RS1&Sucs=RS2")
        ' R1's stock is 10 at RS1 and 4 at RS2, in branch order.
        Assert.Matches(">R1</p>.*?>Unidad</p>.*?>10</p>.*?>4</p>", R.Replace(vbCrLf, " ").Replace(vbLf, " "))
    End Sub

    <Fact>
    Public Sub CtgPrd_ParametrosYCatalogoDeUnaSolaRespuesta()
        Dim P = Pag("CtgPrdPmt")
        Assert.Contains("<option value='RL' >Lista R - (RL)</option>", P)
        Assert.Contains("<option value='$RFT' >Foto R - ($RFT)</option>", P)
        Dim R = Pag("CtgPrd", "Lprc=RL&Vfot=$RFT")
        Assert.Contains("<h1>Catálogo de Productos</h1>", R)
        ' The bytes inserted for R1 under $RFT come back inline as a base64 image.
        Assert.Contains("<img src='data:image/jpg;base64,AQIDBA==' alt='R1' width='128px' height='128px'/><p>Producto R1</p>", R)
        ' The whole catalog arrives in a single response that ends with the closing html tag.
        Assert.EndsWith("</html>", R.TrimEnd)
        ' A photo type with no photos gives the no-data message.
        Assert.Contains("No hay datos", Pag("CtgPrd", "Lprc=RL&Vfot=$NADA"))
    End Sub

End Class
