Imports System.Windows.Forms
Imports System.Net
Imports System.Security.Principal

<Xunit.Collection("Svc")>
Public Class FrmTests

    Private ReadOnly F As SvcFixture

    Public Sub New(F As SvcFixture)
        Me.F = F
    End Sub

    ''' <summary>
    ''' Sends the session as the IDSsn cookie. DownloadString throws WebException on an error status
    ''' or a refused connection, and the tests rely on that.
    ''' </summary>
    Private Shared Function Get_(Url As String, Optional IDSsn As String = "") As String
        Using Clt As New WebClient
            Clt.Headers.Add("Cookie", "IDSsn=" & IDSsn)
            Return Clt.DownloadString(Url)
        End Using
    End Function

    ''' <summary>
    ''' DoEvents lets the form's load and show handlers run before the test inspects it.
    ''' </summary>
    Private Shared Function Frm_Abr() As frmDalrenixSvcW
        Dim Frm As New frmDalrenixSvcW
        Frm.Show()
        Application.DoEvents()
        Return Frm
    End Function

    <Fact>
    Public Sub Ventana_IniciaDetieneGuardaYAutoInicia()
        ' My.User takes its roles from the thread principal, so the principal is set to the
        ' current account before the Administrator check.
        Threading.Thread.CurrentPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent)
        Dim Prto = SvcFixture.PrtoLbr_Obt().ToString
        Dim Url = $"http://127.0.0.1:{Prto}/"
        Dim Frm = Frm_Abr()
        Try
            ' The IP list holds one entry for each local address.
            Assert.Equal(LocalHostIPs_Obt.Count, Frm.LstIP.Items.Count)
            Assert.Equal(MacAddress_Obt, Frm.txtMAC.Text)
            Assert.Equal(F.CFG.PrtoSvcW, Frm.txtPrto.Text)

            ' The port is set both in the text box and in the form's config, which is the value
            ' the start uses.
            Frm.txtPrto.Text = Prto
            Frm.CFG.PrtoSvcW = Prto
            Frm.toolIniSvcW.PerformClick()
            Assert.Equal("Servicio Web Iniciado", Frm.lblStMsg.Text)
            Assert.False(Frm.mnuIniSvcW.Enabled)
            Assert.True(Frm.ctxDetSvcW.Enabled)
            Assert.Contains("Servidor Web Dalrenix", Get_(Url))
            Assert.Contains(".TitAzl", Get_(Url & "www/css/Base.css"))
            'Solo las carpetas de las páginas: la configuración junto al programa no se sirve
            Assert.Throws(Of WebException)(Function() Get_(Url & "CFG.xml"))
            Assert.Contains("<h1>Debug</h1>", Get_(Url & "_Dbg?f=a.png"))

            'Detrás de la licencia la ruta no corre: la sesión sigue abierta
            Frm.Ssn("s1") = New LoginInfo("u1", "Uno", "01", "01", True)
            Assert.Contains("Licencia expirada.", Get_(Url & "logout", "s1"))
            Assert.True(Frm.Ssn.ContainsKey("s1"))

            Frm.mnuDetSvcW.PerformClick()
            Assert.Equal("Servicio Web Detenido", Frm.lblStMsg.Text)
            Assert.True(Frm.toolIniSvcW.Enabled)
            ' After the server stops, the connection is refused and the call throws.
            Assert.Throws(Of WebException)(Function() Get_(Url))

            Assert.True(My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator), "Guardar parámetros requiere Administrador")
            Frm.chkEsAutoIni.Checked = True
            Frm.toolGrdCfg.PerformClick()
            ' Reads the saved file back to check the port, the auto-start flag and the server name
            ' it saved.
            Dim G = New Cfg(F.NomArchCFG).Dz
            Assert.Equal(Prto, G.PrtoSvcW)
            Assert.True(G.EsAutoIni)
            Assert.Equal(F.CFG.BD_NomSrv, G.BD_NomSrv)
        Finally
            Frm.Dispose()
        End Try

        'Con auto inicio, el programa arranca el servidor al abrir
        Dim Prc = Process.Start(New ProcessStartInfo("mono", $"""{GetType(Rut).Assembly.Location}""") With {.UseShellExecute = False})
        Try
            Dim Rsp As String = Nothing
            ' Polls up to 100 times with 200 ms pauses, about 20 seconds, while the process starts
            ' listening.
            For i = 1 To 100
                Try
                    Rsp = Get_(Url)
                    Exit For
                Catch ex As WebException
                    Threading.Thread.Sleep(200)
                End Try
            Next
            Assert.Contains("Servidor Web Dalrenix", Rsp)
        Finally
            ' Stops the process and writes F.CFG back with Sz, replacing the port and auto-start
            ' values saved above.
            Prc.Kill()
            F.CFG.Sz()
        End Try
    End Sub

    <Fact>
    Public Sub Ventana_AutoInicioVaALaBandeja_RestaurarLaTrae()
        Dim Prto = SvcFixture.PrtoLbr_Obt().ToString
        ' Writes a config with auto start turned on before the form opens, so the form starts the
        ' server and goes to the tray.
        Dim G = New Cfg(F.NomArchCFG).Dz
        G.PrtoSvcW = Prto
        G.EsAutoIni = True
        G.Sz()
        Dim Frm = Frm_Abr()
        Try
            Application.DoEvents()
            Assert.False(Frm.ShowInTaskbar)
            Assert.Contains("Servidor Web Dalrenix", Get_($"http://127.0.0.1:{Prto}/"))
            Frm.ctxRstr.PerformClick()
            Application.DoEvents()
            Assert.True(Frm.ShowInTaskbar)
            Assert.Equal(FormWindowState.Normal, Frm.WindowState)
            Frm.ctxDetSvcW.PerformClick()
        Finally
            Frm.Dispose()
            F.CFG.Sz()
        End Try
    End Sub

    <Fact>
    Public Sub Ventana_CerrarVaALaBandeja_RestaurarYDobleClicLaTraen()
        Dim Frm = Frm_Abr()
        Try
            ' Closing hides the window to the tray instead of disposing it.
            Frm.Close()
            Assert.False(Frm.ShowInTaskbar)
            Assert.False(Frm.IsDisposed)

            Frm.ctxRstr.PerformClick()
            Assert.Equal(FormWindowState.Normal, Frm.WindowState)
            Assert.True(Frm.ShowInTaskbar)

            Frm.Close()
            ' The tray double-click handler is private, so it is invoked by reflection.
            GetType(frmDalrenixSvcW).GetMethod("_Tray_DoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Frm, {Nothing, EventArgs.Empty})
            Assert.Equal(FormWindowState.Normal, Frm.WindowState)
            Assert.True(Frm.Visible)

            'Salir detiene el servidor y cierra la ventana
            Dim Prto = SvcFixture.PrtoLbr_Obt().ToString
            Frm.CFG.PrtoSvcW = Prto
            Frm.ctxIniSvcW.PerformClick()
            Assert.Contains("Servidor Web Dalrenix", Get_($"http://127.0.0.1:{Prto}/"))
            ' The exit item stops the server and disposes the form.
            Frm.ctxSal.PerformClick()
            Assert.Throws(Of WebException)(Function() Get_($"http://127.0.0.1:{Prto}/"))
            Assert.True(Frm.IsDisposed)
        Finally
            Frm.Dispose()
        End Try
    End Sub

End Class
