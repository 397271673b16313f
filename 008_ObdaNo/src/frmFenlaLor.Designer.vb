Partial Class frmFenlaLor
#Region "Windows Form Designer generated code "
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdAdm As System.Windows.Forms.Button
	Public WithEvents cmdAvslutt As System.Windows.Forms.Button
	Public WithEvents txtStatus As System.Windows.Forms.TextBox
	Public WithEvents imaLogo As System.Windows.Forms.PictureBox
	Public WithEvents Label8 As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents Label4 As System.Windows.Forms.Label
	Public WithEvents Label6 As System.Windows.Forms.Label
	Friend WithEvents lblFraDato As System.Windows.Forms.Label
	Friend WithEvents lblTilDato As System.Windows.Forms.Label
	Public WithEvents cmdSendDiabData As System.Windows.Forms.Button
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Label5 As System.Windows.Forms.Label
	Public WithEvents Label7 As System.Windows.Forms.Label
	Friend WithEvents RButHelsenett As System.Windows.Forms.RadioButton
	Friend WithEvents RButPinne As System.Windows.Forms.RadioButton
	Public WithEvents Label9 As System.Windows.Forms.Label
	Friend WithEvents lblRoSa As System.Windows.Forms.Label
	Friend WithEvents lblTestMode As System.Windows.Forms.Label
	Friend WithEvents lblStatus As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFenlaLor))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.cmdAdm = New System.Windows.Forms.Button
		Me.cmdAvslutt = New System.Windows.Forms.Button
		Me.txtStatus = New System.Windows.Forms.TextBox
		Me.imaLogo = New System.Windows.Forms.PictureBox
		Me.Label8 = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.Label4 = New System.Windows.Forms.Label
		Me.Label6 = New System.Windows.Forms.Label
		Me.lblFraDato = New System.Windows.Forms.Label
		Me.lblTilDato = New System.Windows.Forms.Label
		Me.cmdSendDiabData = New System.Windows.Forms.Button
		Me.Label3 = New System.Windows.Forms.Label
		Me.Label5 = New System.Windows.Forms.Label
		Me.Label7 = New System.Windows.Forms.Label
		Me.RButHelsenett = New System.Windows.Forms.RadioButton
		Me.RButPinne = New System.Windows.Forms.RadioButton
		Me.Label9 = New System.Windows.Forms.Label
		Me.lblStatus = New System.Windows.Forms.Label
		Me.lblRoSa = New System.Windows.Forms.Label
		Me.lblTestMode = New System.Windows.Forms.Label
		CType(Me.imaLogo, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'cmdAdm
		'
		Me.cmdAdm.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.cmdAdm.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdAdm.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.cmdAdm.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdAdm.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdAdm.Location = New System.Drawing.Point(474, 420)
		Me.cmdAdm.Name = "cmdAdm"
		Me.cmdAdm.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdAdm.Size = New System.Drawing.Size(116, 43)
		Me.cmdAdm.TabIndex = 12
		Me.cmdAdm.Text = "&Prøvekoblinger"
		Me.cmdAdm.UseVisualStyleBackColor = False
		Me.cmdAdm.Visible = False
		'
		'cmdAvslutt
		'
		Me.cmdAvslutt.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.cmdAvslutt.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdAvslutt.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.cmdAvslutt.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdAvslutt.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdAvslutt.Location = New System.Drawing.Point(651, 420)
		Me.cmdAvslutt.Name = "cmdAvslutt"
		Me.cmdAvslutt.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdAvslutt.Size = New System.Drawing.Size(116, 43)
		Me.cmdAvslutt.TabIndex = 11
		Me.cmdAvslutt.Text = "&Avbryt"
		Me.cmdAvslutt.UseVisualStyleBackColor = False
		'
		'txtStatus
		'
		Me.txtStatus.AcceptsReturn = True
		Me.txtStatus.BackColor = System.Drawing.SystemColors.Window
		Me.txtStatus.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtStatus.Enabled = False
		Me.txtStatus.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtStatus.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtStatus.Location = New System.Drawing.Point(34, 346)
		Me.txtStatus.MaxLength = 0
		Me.txtStatus.Multiline = True
		Me.txtStatus.Name = "txtStatus"
		Me.txtStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtStatus.Size = New System.Drawing.Size(377, 132)
		Me.txtStatus.TabIndex = 14
		Me.txtStatus.TabStop = False
		'
		'imaLogo
		'
		Me.imaLogo.Cursor = System.Windows.Forms.Cursors.Default
		Me.imaLogo.Location = New System.Drawing.Point(608, 15)
		Me.imaLogo.Name = "imaLogo"
		Me.imaLogo.Size = New System.Drawing.Size(184, 65)
		Me.imaLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
		Me.imaLogo.TabIndex = 27
		Me.imaLogo.TabStop = False
		'
		'Label8
		'
		Me.Label8.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label8.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label8.Location = New System.Drawing.Point(31, 326)
		Me.Label8.Name = "Label8"
		Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label8.Size = New System.Drawing.Size(177, 17)
		Me.Label8.TabIndex = 17
		Me.Label8.Text = " Meldingsvindu:"
		'
		'Label2
		'
		Me.Label2.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.Font = New System.Drawing.Font("Arial", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
		Me.Label2.Location = New System.Drawing.Point(12, 15)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(550, 117)
		Me.Label2.TabIndex = 13
		Me.Label2.Text = resources.GetString("Label2.Text")
		'
		'Label1
		'
		Me.Label1.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.Label1.Location = New System.Drawing.Point(31, 488)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(404, 17)
		Me.Label1.TabIndex = 2
		Me.Label1.Text = "Telrelix Software AS - Eksempelveien 1,  0000 Eksempelby. Tlf. 00000000"
		'
		'Label4
		'
		Me.Label4.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label4.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label4.Location = New System.Drawing.Point(237, 157)
		Me.Label4.Name = "Label4"
		Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label4.Size = New System.Drawing.Size(97, 29)
		Me.Label4.TabIndex = 30
		Me.Label4.Text = "F.o.m.-dato:"
		'
		'Label6
		'
		Me.Label6.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label6.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label6.Location = New System.Drawing.Point(430, 159)
		Me.Label6.Name = "Label6"
		Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label6.Size = New System.Drawing.Size(95, 25)
		Me.Label6.TabIndex = 31
		Me.Label6.Text = "T.o.m.-dato:"
		'
		'lblFraDato
		'
		Me.lblFraDato.BackColor = System.Drawing.SystemColors.Window
		Me.lblFraDato.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.lblFraDato.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblFraDato.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lblFraDato.Location = New System.Drawing.Point(340, 157)
		Me.lblFraDato.Name = "lblFraDato"
		Me.lblFraDato.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblFraDato.Size = New System.Drawing.Size(84, 18)
		Me.lblFraDato.TabIndex = 32
		Me.lblFraDato.Text = "lblFraDato"
		'
		'lblTilDato
		'
		Me.lblTilDato.BackColor = System.Drawing.SystemColors.Window
		Me.lblTilDato.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.lblTilDato.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTilDato.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lblTilDato.Location = New System.Drawing.Point(525, 157)
		Me.lblTilDato.Name = "lblTilDato"
		Me.lblTilDato.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblTilDato.Size = New System.Drawing.Size(74, 18)
		Me.lblTilDato.TabIndex = 33
		Me.lblTilDato.Text = "lblTilDato"
		'
		'cmdSendDiabData
		'
		Me.cmdSendDiabData.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.cmdSendDiabData.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdSendDiabData.Enabled = False
		Me.cmdSendDiabData.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.cmdSendDiabData.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdSendDiabData.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdSendDiabData.Location = New System.Drawing.Point(66, 253)
		Me.cmdSendDiabData.Name = "cmdSendDiabData"
		Me.cmdSendDiabData.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdSendDiabData.Size = New System.Drawing.Size(116, 41)
		Me.cmdSendDiabData.TabIndex = 35
		Me.cmdSendDiabData.UseVisualStyleBackColor = False
		'
		'Label3
		'
		Me.Label3.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label3.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label3.Location = New System.Drawing.Point(31, 157)
		Me.Label3.Name = "Label3"
		Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label3.Size = New System.Drawing.Size(200, 29)
		Me.Label3.TabIndex = 36
		Me.Label3.Text = "1. Tidsintervall for rapport:"
		'
		'Label5
		'
		Me.Label5.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label5.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label5.Location = New System.Drawing.Point(605, 159)
		Me.Label5.Name = "Label5"
		Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label5.Size = New System.Drawing.Size(187, 18)
		Me.Label5.TabIndex = 37
		Me.Label5.Text = "(datoene kan ikke endres)"
		'
		'Label7
		'
		Me.Label7.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label7.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label7.Location = New System.Drawing.Point(31, 206)
		Me.Label7.Name = "Label7"
		Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label7.Size = New System.Drawing.Size(224, 29)
		Me.Label7.TabIndex = 38
		Me.Label7.Text = "2. Velg innsendingsmetode:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
		'
		'RButHelsenett
		'
		Me.RButHelsenett.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.RButHelsenett.Location = New System.Drawing.Point(290, 200)
		Me.RButHelsenett.Name = "RButHelsenett"
		Me.RButHelsenett.Size = New System.Drawing.Size(116, 28)
		Me.RButHelsenett.TabIndex = 39
		Me.RButHelsenett.Text = "Helsenett "
		'
		'RButPinne
		'
		Me.RButPinne.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.RButPinne.Location = New System.Drawing.Point(448, 200)
		Me.RButPinne.Name = "RButPinne"
		Me.RButPinne.Size = New System.Drawing.Size(131, 30)
		Me.RButPinne.TabIndex = 40
		Me.RButPinne.Text = "Minnepinne"
		'
		'Label9
		'
		Me.Label9.BackColor = System.Drawing.SystemColors.ControlLightLight
		Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label9.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label9.Location = New System.Drawing.Point(31, 253)
		Me.Label9.Name = "Label9"
		Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label9.Size = New System.Drawing.Size(29, 29)
		Me.Label9.TabIndex = 41
		Me.Label9.Text = "3. "
		'
		'lblStatus
		'
		Me.lblStatus.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblStatus.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
		Me.lblStatus.Location = New System.Drawing.Point(251, 265)
		Me.lblStatus.Name = "lblStatus"
		Me.lblStatus.Size = New System.Drawing.Size(528, 45)
		Me.lblStatus.TabIndex = 42
		Me.lblStatus.Text = "lblStatus"
		Me.lblStatus.Visible = False
		'
		'lblRoSa
		'
		Me.lblRoSa.BackColor = System.Drawing.SystemColors.Window
		Me.lblRoSa.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.lblRoSa.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblRoSa.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.lblRoSa.Location = New System.Drawing.Point(450, 347)
		Me.lblRoSa.Name = "lblRoSa"
		Me.lblRoSa.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblRoSa.Size = New System.Drawing.Size(342, 18)
		Me.lblRoSa.TabIndex = 43
		Me.lblRoSa.Text = "RoSa modus er aktivert for innsending av data"
		Me.lblRoSa.Visible = False
		'
		'lblTestMode
		'
		Me.lblTestMode.BackColor = System.Drawing.SystemColors.Window
		Me.lblTestMode.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.lblTestMode.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTestMode.ForeColor = System.Drawing.Color.Red
		Me.lblTestMode.Location = New System.Drawing.Point(450, 324)
		Me.lblTestMode.Name = "lblTestMode"
		Me.lblTestMode.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblTestMode.Size = New System.Drawing.Size(342, 18)
		Me.lblTestMode.TabIndex = 44
		Me.lblTestMode.Text = "Testmodus er aktivert"
		Me.lblTestMode.Visible = False
		'
		'frmFenlaLor
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.BackColor = System.Drawing.Color.White
		Me.ClientSize = New System.Drawing.Size(832, 514)
		Me.Controls.Add(Me.lblTestMode)
		Me.Controls.Add(Me.lblRoSa)
		Me.Controls.Add(Me.lblStatus)
		Me.Controls.Add(Me.Label9)
		Me.Controls.Add(Me.RButPinne)
		Me.Controls.Add(Me.RButHelsenett)
		Me.Controls.Add(Me.Label7)
		Me.Controls.Add(Me.Label5)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.cmdSendDiabData)
		Me.Controls.Add(Me.lblTilDato)
		Me.Controls.Add(Me.lblFraDato)
		Me.Controls.Add(Me.Label6)
		Me.Controls.Add(Me.Label4)
		Me.Controls.Add(Me.cmdAdm)
		Me.Controls.Add(Me.cmdAvslutt)
		Me.Controls.Add(Me.txtStatus)
		Me.Controls.Add(Me.imaLogo)
		Me.Controls.Add(Me.Label8)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.Label1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(316, 144)
		Me.Name = "frmFenlaLor"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
		Me.Text = "Norsk diabetesregister for voksne - Innsending av data til VALNEVIK"
		CType(Me.imaLogo, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
#End Region 
End Class
