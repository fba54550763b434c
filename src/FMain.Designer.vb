<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FMain
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblPorta = New System.Windows.Forms.Label()
        Me.txtPorta = New System.Windows.Forms.TextBox()
        Me.cmdPorta = New System.Windows.Forms.Button()
        Me.cmdConfigurazione = New System.Windows.Forms.Button()
        Me.cmdContatore = New System.Windows.Forms.Button()
        Me.cmdFirmware = New System.Windows.Forms.Button()
        Me.chkTieniSetup = New System.Windows.Forms.CheckBox()
        Me.cmdFirmwareSD = New System.Windows.Forms.Button()
        Me.cmdEthernet = New System.Windows.Forms.Button()
        Me.cmdUSB = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.cmdStop = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'lblPorta
        '
        Me.lblPorta.AutoSize = True
        Me.lblPorta.Location = New System.Drawing.Point(12, 15)
        Me.lblPorta.Name = "lblPorta"
        Me.lblPorta.TabIndex = 0
        Me.lblPorta.Text = "&Port:"
        '
        'txtPorta
        '
        Me.txtPorta.Location = New System.Drawing.Point(60, 12)
        Me.txtPorta.Size = New System.Drawing.Size(220, 20)
        Me.txtPorta.Name = "txtPorta"
        Me.txtPorta.TabIndex = 1
        '
        'cmdPorta
        '
        Me.cmdPorta.Location = New System.Drawing.Point(290, 10)
        Me.cmdPorta.Size = New System.Drawing.Size(130, 25)
        Me.cmdPorta.Name = "cmdPorta"
        Me.cmdPorta.TabIndex = 2
        Me.cmdPorta.Text = "&Instrument..."
        '
        'cmdConfigurazione
        '
        Me.cmdConfigurazione.Location = New System.Drawing.Point(12, 45)
        Me.cmdConfigurazione.Size = New System.Drawing.Size(200, 25)
        Me.cmdConfigurazione.Name = "cmdConfigurazione"
        Me.cmdConfigurazione.TabIndex = 3
        Me.cmdConfigurazione.Text = "&Configuration..."
        '
        'cmdContatore
        '
        Me.cmdContatore.Location = New System.Drawing.Point(220, 45)
        Me.cmdContatore.Size = New System.Drawing.Size(200, 25)
        Me.cmdContatore.Name = "cmdContatore"
        Me.cmdContatore.TabIndex = 4
        Me.cmdContatore.Text = "Total &counter..."
        '
        'cmdFirmware
        '
        Me.cmdFirmware.Location = New System.Drawing.Point(12, 80)
        Me.cmdFirmware.Size = New System.Drawing.Size(200, 25)
        Me.cmdFirmware.Name = "cmdFirmware"
        Me.cmdFirmware.TabIndex = 5
        Me.cmdFirmware.Text = "&Firmware update..."
        '
        'chkTieniSetup
        '
        Me.chkTieniSetup.AutoSize = True
        Me.chkTieniSetup.Checked = True
        Me.chkTieniSetup.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTieniSetup.Location = New System.Drawing.Point(222, 84)
        Me.chkTieniSetup.Name = "chkTieniSetup"
        Me.chkTieniSetup.TabIndex = 6
        Me.chkTieniSetup.Text = "&Keep setup"
        '
        'cmdFirmwareSD
        '
        Me.cmdFirmwareSD.Location = New System.Drawing.Point(12, 110)
        Me.cmdFirmwareSD.Size = New System.Drawing.Size(200, 25)
        Me.cmdFirmwareSD.Name = "cmdFirmwareSD"
        Me.cmdFirmwareSD.TabIndex = 7
        Me.cmdFirmwareSD.Text = "&VIO card update..."
        '
        'cmdEthernet
        '
        Me.cmdEthernet.Location = New System.Drawing.Point(12, 140)
        Me.cmdEthernet.Size = New System.Drawing.Size(200, 25)
        Me.cmdEthernet.Name = "cmdEthernet"
        Me.cmdEthernet.TabIndex = 8
        Me.cmdEthernet.Text = "&Ethernet setup..."
        '
        'cmdUSB
        '
        Me.cmdUSB.Location = New System.Drawing.Point(220, 140)
        Me.cmdUSB.Size = New System.Drawing.Size(200, 25)
        Me.cmdUSB.Name = "cmdUSB"
        Me.cmdUSB.TabIndex = 9
        Me.cmdUSB.Text = "&USB serial number..."
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 177)
        Me.ProgressBar1.Size = New System.Drawing.Size(300, 20)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.TabIndex = 10
        '
        'cmdStop
        '
        Me.cmdStop.Enabled = False
        Me.cmdStop.Location = New System.Drawing.Point(320, 175)
        Me.cmdStop.Size = New System.Drawing.Size(100, 25)
        Me.cmdStop.Name = "cmdStop"
        Me.cmdStop.TabIndex = 11
        Me.cmdStop.Text = "&Stop"
        '
        'FMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(432, 212)
        Me.Controls.Add(Me.cmdStop)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.cmdUSB)
        Me.Controls.Add(Me.cmdEthernet)
        Me.Controls.Add(Me.cmdFirmwareSD)
        Me.Controls.Add(Me.chkTieniSetup)
        Me.Controls.Add(Me.cmdFirmware)
        Me.Controls.Add(Me.cmdContatore)
        Me.Controls.Add(Me.cmdConfigurazione)
        Me.Controls.Add(Me.cmdPorta)
        Me.Controls.Add(Me.txtPorta)
        Me.Controls.Add(Me.lblPorta)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "FMain"
        Me.Text = "ValnoNex"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblPorta As System.Windows.Forms.Label
    Friend WithEvents txtPorta As System.Windows.Forms.TextBox
    Friend WithEvents cmdPorta As System.Windows.Forms.Button
    Friend WithEvents cmdConfigurazione As System.Windows.Forms.Button
    Friend WithEvents cmdContatore As System.Windows.Forms.Button
    Friend WithEvents cmdFirmware As System.Windows.Forms.Button
    Friend WithEvents chkTieniSetup As System.Windows.Forms.CheckBox
    Friend WithEvents cmdFirmwareSD As System.Windows.Forms.Button
    Friend WithEvents cmdEthernet As System.Windows.Forms.Button
    Friend WithEvents cmdUSB As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents cmdStop As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
End Class
