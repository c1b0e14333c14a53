<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDalrenixSvcW
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtPrto = New System.Windows.Forms.TextBox()
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.ArchivoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIniSvcW = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDetSvcW = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCFGGrd = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSal = New System.Windows.Forms.ToolStripMenuItem()
        Me.ctxMnu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ctxRstr = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ctxIniSvcW = New System.Windows.Forms.ToolStripMenuItem()
        Me.ctxDetSvcW = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ctxSal = New System.Windows.Forms.ToolStripMenuItem()
        Me.chkEsAutoIni = New System.Windows.Forms.CheckBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lblStMsg = New System.Windows.Forms.ToolStripStatusLabel()
        Me.mnuMainToolBar = New System.Windows.Forms.ToolStrip()
        Me.toolIniSvcW = New System.Windows.Forms.ToolStripButton()
        Me.toolDetSvcW = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.toolGrdCfg = New System.Windows.Forms.ToolStripButton()
        Me.LstIP = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtMAC = New System.Windows.Forms.TextBox()
        Me.mnuMain.SuspendLayout()
        Me.ctxMnu.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.mnuMainToolBar.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblPort
        '
        Me.lblPort.AutoSize = True
        Me.lblPort.Location = New System.Drawing.Point(12, 59)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(66, 13)
        Me.lblPort.TabIndex = 1
        Me.lblPort.Text = "Puerto local:"
        '
        'txtPrto
        '
        Me.txtPrto.Location = New System.Drawing.Point(130, 56)
        Me.txtPrto.Name = "txtPrto"
        Me.txtPrto.Size = New System.Drawing.Size(49, 20)
        Me.txtPrto.TabIndex = 2
        Me.txtPrto.Text = "8080"
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ArchivoToolStripMenuItem})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(304, 24)
        Me.mnuMain.TabIndex = 0
        Me.mnuMain.Text = "MenuStrip1"
        '
        'ArchivoToolStripMenuItem
        '
        Me.ArchivoToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuIniSvcW, Me.mnuDetSvcW, Me.ToolStripMenuItem3, Me.mnuCFGGrd, Me.ToolStripMenuItem4, Me.mnuSal})
        Me.ArchivoToolStripMenuItem.Name = "ArchivoToolStripMenuItem"
        Me.ArchivoToolStripMenuItem.Size = New System.Drawing.Size(60, 20)
        Me.ArchivoToolStripMenuItem.Text = "&Archivo"
        '
        'mnuIniSvcW
        '
        Me.mnuIniSvcW.Image = My.Resources.Resources.Play2
        Me.mnuIniSvcW.Name = "mnuIniSvcW"
        Me.mnuIniSvcW.Size = New System.Drawing.Size(186, 22)
        Me.mnuIniSvcW.Text = "&Iniciar Servicio web"
        '
        'mnuDetSvcW
        '
        Me.mnuDetSvcW.Image = My.Resources.Resources.Stop2
        Me.mnuDetSvcW.Name = "mnuDetSvcW"
        Me.mnuDetSvcW.Size = New System.Drawing.Size(186, 22)
        Me.mnuDetSvcW.Text = "&Detener Servicio Web"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(183, 6)
        '
        'mnuCFGGrd
        '
        Me.mnuCFGGrd.Image = My.Resources.Resources.Save
        Me.mnuCFGGrd.Name = "mnuCFGGrd"
        Me.mnuCFGGrd.Size = New System.Drawing.Size(186, 22)
        Me.mnuCFGGrd.Text = "&Guardar parámetros"
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(183, 6)
        '
        'mnuSal
        '
        Me.mnuSal.Name = "mnuSal"
        Me.mnuSal.Size = New System.Drawing.Size(186, 22)
        Me.mnuSal.Text = "&Salir"
        '
        'ctxMnu
        '
        Me.ctxMnu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ctxRstr, Me.ToolStripMenuItem1, Me.ctxIniSvcW, Me.ctxDetSvcW, Me.ToolStripMenuItem2, Me.ctxSal})
        Me.ctxMnu.Name = "ctxMnu"
        Me.ctxMnu.Size = New System.Drawing.Size(191, 104)
        '
        'ctxRstr
        '
        Me.ctxRstr.Name = "ctxRstr"
        Me.ctxRstr.Size = New System.Drawing.Size(190, 22)
        Me.ctxRstr.Text = "&Restaurar"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(187, 6)
        '
        'ctxIniSvcW
        '
        Me.ctxIniSvcW.Image = My.Resources.Resources.Play2
        Me.ctxIniSvcW.Name = "ctxIniSvcW"
        Me.ctxIniSvcW.Size = New System.Drawing.Size(190, 22)
        Me.ctxIniSvcW.Text = "&Iniciar Servicio Web"
        '
        'ctxDetSvcW
        '
        Me.ctxDetSvcW.Image = My.Resources.Resources.Stop2
        Me.ctxDetSvcW.Name = "ctxDetSvcW"
        Me.ctxDetSvcW.Size = New System.Drawing.Size(190, 22)
        Me.ctxDetSvcW.Text = "&Deterner Servicio Web"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(187, 6)
        '
        'ctxSal
        '
        Me.ctxSal.Name = "ctxSal"
        Me.ctxSal.Size = New System.Drawing.Size(190, 22)
        Me.ctxSal.Text = "&Salir"
        '
        'chkEsAutoIni
        '
        Me.chkEsAutoIni.AutoSize = True
        Me.chkEsAutoIni.Location = New System.Drawing.Point(201, 58)
        Me.chkEsAutoIni.Name = "chkEsAutoIni"
        Me.chkEsAutoIni.Size = New System.Drawing.Size(79, 17)
        Me.chkEsAutoIni.TabIndex = 5
        Me.chkEsAutoIni.Text = "Auto Iniciar"
        Me.chkEsAutoIni.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStMsg})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 179)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(304, 22)
        Me.StatusStrip1.TabIndex = 8
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'lblStMsg
        '
        Me.lblStMsg.Name = "lblStMsg"
        Me.lblStMsg.Size = New System.Drawing.Size(289, 17)
        Me.lblStMsg.Spring = True
        Me.lblStMsg.Text = "..."
        Me.lblStMsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'mnuMainToolBar
        '
        Me.mnuMainToolBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolIniSvcW, Me.toolDetSvcW, Me.ToolStripSeparator1, Me.toolGrdCfg})
        Me.mnuMainToolBar.Location = New System.Drawing.Point(0, 24)
        Me.mnuMainToolBar.Name = "mnuMainToolBar"
        Me.mnuMainToolBar.Size = New System.Drawing.Size(304, 25)
        Me.mnuMainToolBar.TabIndex = 9
        Me.mnuMainToolBar.Text = "ToolStrip1"
        '
        'toolIniSvcW
        '
        Me.toolIniSvcW.Image = My.Resources.Resources.Play2
        Me.toolIniSvcW.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolIniSvcW.Name = "toolIniSvcW"
        Me.toolIniSvcW.Size = New System.Drawing.Size(59, 22)
        Me.toolIniSvcW.Text = "&Iniciar"
        Me.toolIniSvcW.ToolTipText = "Iniciar Servicio Web"
        '
        'toolDetSvcW
        '
        Me.toolDetSvcW.Image = My.Resources.Resources.Stop2
        Me.toolDetSvcW.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolDetSvcW.Name = "toolDetSvcW"
        Me.toolDetSvcW.Size = New System.Drawing.Size(68, 22)
        Me.toolDetSvcW.Text = "&Detener"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'toolGrdCfg
        '
        Me.toolGrdCfg.Image = My.Resources.Resources.Save
        Me.toolGrdCfg.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolGrdCfg.Name = "toolGrdCfg"
        Me.toolGrdCfg.Size = New System.Drawing.Size(69, 22)
        Me.toolGrdCfg.Text = "&Guardar"
        Me.toolGrdCfg.ToolTipText = "Guardar parámetros"
        '
        'LstIP
        '
        Me.LstIP.FormattingEnabled = True
        Me.LstIP.Location = New System.Drawing.Point(130, 82)
        Me.LstIP.Name = "LstIP"
        Me.LstIP.Size = New System.Drawing.Size(160, 56)
        Me.LstIP.TabIndex = 10
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(11, 82)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Direcciones:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 149)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(21, 13)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "ID:"
        '
        'txtMAC
        '
        Me.txtMAC.Location = New System.Drawing.Point(130, 146)
        Me.txtMAC.Name = "txtMAC"
        Me.txtMAC.ReadOnly = True
        Me.txtMAC.Size = New System.Drawing.Size(159, 20)
        Me.txtMAC.TabIndex = 13
        '
        'frmDalrenixSvcW
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(304, 201)
        Me.Controls.Add(Me.txtMAC)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.LstIP)
        Me.Controls.Add(Me.mnuMainToolBar)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.chkEsAutoIni)
        Me.Controls.Add(Me.txtPrto)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.mnuMain)
        Me.MainMenuStrip = Me.mnuMain
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(320, 240)
        Me.Name = "frmDalrenixSvcW"
        Me.Text = "Servicio Web Dalrenix"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.ctxMnu.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.mnuMainToolBar.ResumeLayout(False)
        Me.mnuMainToolBar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents txtPrto As System.Windows.Forms.TextBox
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents ArchivoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ctxMnu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ctxRstr As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ctxIniSvcW As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ctxDetSvcW As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ctxSal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIniSvcW As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDetSvcW As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCFGGrd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents chkEsAutoIni As System.Windows.Forms.CheckBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStMsg As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuMainToolBar As System.Windows.Forms.ToolStrip
    Friend WithEvents toolIniSvcW As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolDetSvcW As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents toolGrdCfg As System.Windows.Forms.ToolStripButton
    Friend WithEvents LstIP As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtMAC As System.Windows.Forms.TextBox

End Class
