Imports System.IO

<Xunit.Collection("Svc")>
Public Class CfgTests

    Private ReadOnly F As SvcFixture

    Public Sub New(F As SvcFixture)
        Me.F = F
    End Sub

    ''' <summary>
    ''' Builds the url-encoded form body for _CfgGrd. The server name is copied from the fixture
    ''' config so that the saved file still points at the test database. With ConLCia False both
    ''' LCiaAut_F4 fields are left out, which the save must reject.
    ''' </summary>
    Private Function Frm_Cpo(Optional ConLCia As Boolean = True) As String
        Dim Cpo = $"txtNomSrv={Uri.EscapeDataString(F.CFG.BD_NomSrv)}&txtNomBD=DALRENIX&txtUsrBD=sa&txtPswBD=clave&txtSucPrc=C1&txtLprc=C1&chkMosDct=on" &
                  "&CstBas_f4=%24PMD&OpDocCmp_f4=CMP&OpDocVta_f4=VTA&txtRutLat=%2Fopt%2Ferp&CntDec_CslVtas=3&OpDoc_CslVtas=VTA" &
                  "&CfdPsn_RsmGrcl=1&CstBas_RsmGrcl=%24PMD&DivPsn_RsmGrcl=1000&OpDocCmp_RsmGrcl=CMP&OpDocVta_RsmGrcl=VTA&SmbPsn_RsmGrcl=%24"
        ' The key is sent twice on purpose; the saved F4_LCiaAut value is "C1,C2".
        Return If(ConLCia, Cpo & "&LCiaAut_F4=C1&LCiaAut_F4=C2", Cpo)
    End Function

    <Fact>
    Public Sub Cfg_LlenaLasListasDeLaBase()
        F.Sql("INSERT INTO GE_OpDoc VALUES ('CFV', 'Venta cfg', 20), ('CFC', 'Compra cfg', 30)")
        F.Sql("INSERT INTO GE_Lprc VALUES ('CF1', 'Lista cfg', 'MXN', 3, 1), ('CF2', 'Lista inactiva', 'MXN', 1, 1)")
        F.Sql("INSERT INTO GE_Suc VALUES ('CF', 'Sucursal cfg', 'MXN', 'CF')")
        F.Sql("INSERT INTO GE_Cia VALUES ('CF', 'Compañía cfg')")
        F.Sql("INSERT INTO GE_DefCcmp VALUES ('$CFG', 'Costo cfg')")

        Dim R = F.Pet("_Cfg")
        ' Cuts the page down to the sales document select, from its name to its closing tag. CFV
        ' (type 20) must appear there and purchase document CFC (type 30) must not.
        Dim Vta = R.Cpo.Substring(R.Cpo.IndexOf("name='OpDocVta_f4'"))
        Assert.Contains("value='CFV' >Venta cfg - (CFV)", Vta.Substring(0, Vta.IndexOf("</select>")))
        Assert.DoesNotContain("CFC", Vta.Substring(0, Vta.IndexOf("</select>")))
        Assert.Contains("value='CFC' >Compra cfg - (CFC)", R.Cpo)
        Assert.Contains("value='CF1' >Lista cfg", R.Cpo)
        ' CF2 has 1 in the column where CF1 has 3, and it is left out of the lists.
        Assert.DoesNotContain("Lista inactiva", R.Cpo)
        Assert.Contains("value='CF' >Sucursal cfg", R.Cpo)
        Assert.Contains("value='CF'>Compañía cfg", R.Cpo)
        Assert.Contains("value='$CFG' >Costo cfg", R.Cpo)
        Assert.DoesNotContain("alert-danger", R.Cpo)
        ' The UsrLog value is echoed back HTML-encoded.
        Assert.Contains("name='UsrLog' value='O&#39;Brien'", F.Pet("_Cfg?UsrLog=O'Brien").Cpo)
    End Sub

    <Fact>
    Public Sub CfgGrd_GuardaElFormulario_ConErrorNoGuarda()
        ' The value is kept so the test can prove that the rejected post left the file unchanged.
        Dim Ant = F.CFG.CslPrc_Lprc
        Try
            Dim R = F.Pet("_CfgGrd", Frm_Cpo(False))
            Assert.Contains("alert-danger", R.Cpo)
            Assert.DoesNotContain("Configuración guardada.", R.Cpo)
            Assert.Equal(Ant, New Cfg(F.NomArchCFG).Dz.CslPrc_Lprc)

            R = F.Pet("_CfgGrd", Frm_Cpo())
            Assert.Contains("Configuración guardada.", R.Cpo)
            Dim G = New Cfg(F.NomArchCFG).Dz
            Assert.Equal("C1", G.CslPrc_Lprc)
            Assert.True(G.CslPrc_MosDct)
            Assert.Equal("C1,C2", G.F4_LCiaAut)
            Assert.Equal(3, G.CslVtas_CntDec)
            Assert.Equal(1000, G.RsmGrcl_DivPsn)
            ' The password is stored encrypted, so it is compared after decrypting with
            ' Simple3Des.
            Assert.Equal("clave", New Simple3Des("CHANGE_ME_ENCRYPTION_KEY").DecryptData(G.BD_PswBD))
            Assert.Equal(F.CFG.BD_NomSrv, G.BD_NomSrv)

            'La página no lleva la contraseña guardada; en blanco, se conserva
            Assert.DoesNotContain("clave", F.Pet("_Cfg").Cpo)
            ' A blank password field keeps the stored value instead of overwriting it.
            F.Pet("_CfgGrd", Frm_Cpo().Replace("txtPswBD=clave", "txtPswBD="))
            Assert.Equal("clave", New Simple3Des("CHANGE_ME_ENCRYPTION_KEY").DecryptData(New Cfg(F.NomArchCFG).Dz.BD_PswBD))
        Finally
            ' Blanks the password and writes F.CFG back with Sz, so the file no longer holds the
            ' values this test saved.
            F.CFG.BD_PswBD = ""
            F.CFG.Sz()
        End Try
    End Sub

    <Fact>
    Public Sub DatID_DaElRegistroDeLicenciaDelEquipo()
        ' _DatID answers with a JSON list; the test expects one entry whose ID is the machine's
        ' MAC address.
        Dim Dat = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of LWS_DatID))(F.Pet("_DatID?BD=BD1&Srv=SRV1&FchIni=20260101&FchExp=20260201").Cpo)
        Assert.Single(Dat)
        Assert.Equal(MacAddress_Obt, Dat(0).ID)
        ' The same parameters give the same Data; changing only BD changes it.
        Assert.Equal(Dat(0).Data, Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of LWS_DatID))(F.Pet("_DatID?BD=BD1&Srv=SRV1&FchIni=20260101&FchExp=20260201").Cpo)(0).Data)
        Assert.NotEqual(Dat(0).Data, Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of LWS_DatID))(F.Pet("_DatID?BD=BD2&Srv=SRV1&FchIni=20260101&FchExp=20260201").Cpo)(0).Data)
    End Sub

End Class
