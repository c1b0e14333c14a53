Imports System.IO

<Xunit.Collection("Svc")>
Public Class GenTests

    Private ReadOnly F As SvcFixture

    Public Sub New(F As SvcFixture)
        Me.F = F
    End Sub

    <Fact>
    Public Sub Dbg_MuestraPeticionCfgYSesiones()
        ' The session is added only for this request and removed right away.
        F.Ssn("ssn-dbg") = New LoginInfo("dbgusr", "Usuario Dbg", "01", "01", True)
        Dim R = F.Pet("_Dbg?q=1<2")
        F.Ssn.Remove("ssn-dbg")
        Assert.Contains("<h3>REQUEST</h3>", R.Cpo)
        Assert.Contains("<b>BD_NomBD</b>: DALRENIX", R.Cpo)
        Assert.Contains("<b>dbgusr</b><br/>", R.Cpo)
        'Sin el id de la sesión, y los valores de la petición como texto
        Assert.DoesNotContain("ssn-dbg", R.Cpo)
        ' Request values are HTML-encoded, so the literal '<' never reaches the page.
        Assert.Contains("q=1&lt;2", R.Cpo)
        Assert.DoesNotContain("q=1<2", R.Cpo)
    End Sub

    <Fact>
    Public Sub Cfg_SzDz_GuardaYLee_SinArchivoNothing()
        ' A random name in the temp folder means no file exists yet, so Dz returns Nothing.
        Dim Arch = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString & ".xml")
        Assert.Null(New Cfg(Arch).Dz)

        Dim C As New Cfg(Arch) With {.PrtoSvcW = "9090", .EsAutoIni = True, .RsmGrcl_DivPsn = 1000, .F4_LCiaAut = "01,02"}
        C.Sz()
        Dim L = New Cfg(Arch).Dz
        Assert.Equal("9090", L.PrtoSvcW)
        Assert.True(L.EsAutoIni)
        Assert.Equal(1000, L.RsmGrcl_DivPsn)
        Assert.Equal("01,02", L.F4_LCiaAut)

        'Lo leído se guarda en el mismo archivo
        L.PrtoSvcW = "9191"
        L.Sz()
        Assert.Equal("9191", New Cfg(Arch).Dz.PrtoSvcW)
        File.Delete(Arch)
    End Sub

End Class
