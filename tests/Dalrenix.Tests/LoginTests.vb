''' <summary>
''' Covers the login form, the loginauth route, logout and the logout dialog against a shared
''' company, branch and user seeded in L1. The constructor runs before each test, so each insert is
''' guarded with NOT EXISTS. The tests read sessions by id from F.Ssn to confirm that a login adds
''' an entry and a logout removes it.
''' </summary>
<Xunit.Collection("Svc")>
Public Class LoginTests

    Private ReadOnly F As SvcFixture

    Public Sub New(F As SvcFixture)
        Me.F = F
        F.Sql("INSERT INTO GE_Cia SELECT @p0, @p1 WHERE NOT EXISTS (SELECT * FROM GE_Cia WHERE Cia = @p0)", "L1", "Compañía Login")
        F.Sql("INSERT INTO GE_Suc SELECT @p0, @p1, 'MXN', @p0 WHERE NOT EXISTS (SELECT * FROM GE_Suc WHERE Suc = @p0)", "L1", "Sucursal Login")
        F.Sql("INSERT INTO GE_Usr SELECT @p0, @p1, @p2, 3 WHERE NOT EXISTS (SELECT * FROM GE_Usr WHERE Usr = @p0)", "ana", "Ana Login", "secreta")
    End Sub

    <Fact>
    Public Sub Login_AbreSesionYRedirigeAlInicioQueSaluda()
        ' The user name is posted in upper case and comes back in lower case in the redirect.
        Dim R = F.Pet("login", "txtUsr=ANA&txtPsw=secreta&txtSuc=L1&txtCia=L1")
        Assert.Equal(Net.HttpStatusCode.Redirect, R.St)
        Assert.EndsWith("/?UsrLog=ana", R.Hdr("Location"))
        ' Takes the session id from the Set-Cookie header, up to the first ';' or ','.
        Dim IDSsn = Text.RegularExpressions.Regex.Match(R.Hdr("Set-Cookie"), "IDSsn=([^;,]+)").Groups(1).Value
        Assert.True(F.Ssn.ContainsKey(IDSsn))

        Dim Ini = F.Pet("", IDSsn:=IDSsn)
        Assert.Contains("Ana Login", Ini.Cpo)
        Assert.Contains("Sucursal Login (L1)", Ini.Cpo)
        Assert.Contains("Compañía Login (L1)", Ini.Cpo)
    End Sub

    <Fact>
    Public Sub Login_RechazaContraseñaYCompañiaDesconocida()
        Dim R = F.Pet("login", "txtUsr=ana&txtPsw=otra&txtSuc=L1&txtCia=L1")
        Assert.Equal(Net.HttpStatusCode.OK, R.St)
        ' Messages on the HTML page are HTML-encoded, so accented letters appear as entities.
        Assert.Contains("Usuario o contrase&#241;a incorrectos", R.Cpo)
        Assert.Contains("name='txtPsw'", R.Cpo)

        R = F.Pet("login", "txtUsr=ana&txtPsw=secreta&txtSuc=L1&txtCia=ZZ")
        Assert.Contains("Compa&#241;ia &#39;ZZ&#39; no existe", R.Cpo)
    End Sub

    <Fact>
    Public Sub LoginAuth_DaElIdDeSesionOErrorXML()
        Dim R = F.Pet("loginauth?Cia=L1&Suc=L1&Usr=ana&Psw=secreta")
        Dim Id = Text.RegularExpressions.Regex.Match(R.Cpo, "<id>(.+)</id>").Groups(1).Value
        ' The id returned in <id> is the key of the stored LoginInfo.
        Assert.Equal("Ana Login", CType(F.Ssn(Id), LoginInfo).NomUsr)

        Assert.Contains("Usuario o contraseña incorrectos", F.Pet("loginauth?Cia=L1&Suc=L1&Usr=ana&Psw=mala").Cpo)
        ' A missing Psw parameter gives a different error than a wrong one.
        Assert.Contains("Parámetros incorrectos o vacios", F.Pet("loginauth?Cia=L1&Suc=L1&Usr=ana").Cpo)
    End Sub

    <Fact>
    Public Sub LogOut_TerminaLaSesion_LogOutDlgPregunta()
        Dim Id = F.Ssn_Abr("luis", "L1", "L1")
        Assert.Contains("¿Terminar la sesión?", F.Pet("logoutdlg", IDSsn:=Id).Cpo)

        Dim R = F.Pet("logout", "UsrLog=luis", Id)
        Assert.Contains("Sesión finalizada para <strong>Usuario luis</strong>", R.Cpo)
        Assert.False(F.Ssn.ContainsKey(Id))
        ' With the session already gone, logout still answers, but without a user name.
        Assert.Contains("Sesión finalizada para <strong>Usuario</strong>", F.Pet("logout", IDSsn:=Id).Cpo)
    End Sub

End Class
