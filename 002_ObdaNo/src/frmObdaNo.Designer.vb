<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmObdaNo
#Region "Windows Form Designer generated code "
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub

	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmObdaNo))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.RButListe = New System.Windows.Forms.RadioButton
        Me.RButTabell = New System.Windows.Forms.RadioButton
        Me.RButSammendrag = New System.Windows.Forms.RadioButton
        Me.cmdAdm = New System.Windows.Forms.Button
        Me.Label9 = New System.Windows.Forms.Label
        Me.txtStatus = New System.Windows.Forms.TextBox
        Me.imaLogo = New System.Windows.Forms.PictureBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cdiPrDialog = New AxMSComDlg.AxCommonDialog
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtSign = New System.Windows.Forms.TextBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtFraDatoR = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.txtTilDatoR = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.cmdVisRapport = New System.Windows.Forms.Button
        Me.cmdAvslutt = New System.Windows.Forms.Button
        Me.lblHjelpetext = New System.Windows.Forms.Label
        CType(Me.imaLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cdiPrDialog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RButListe
        '
        Me.RButListe.Location = New System.Drawing.Point(145, 185)
        Me.RButListe.Name = "RButListe"
        Me.RButListe.Size = New System.Drawing.Size(119, 17)
        Me.RButListe.TabIndex = 40
        Me.RButListe.Text = "Enkel pasientliste"
        Me.ToolTip1.SetToolTip(Me.RButListe, resources.GetString("RButListe.ToolTip"))
        '
        'RButTabell
        '
        Me.RButTabell.Location = New System.Drawing.Point(270, 185)
        Me.RButTabell.Name = "RButTabell"
        Me.RButTabell.Size = New System.Drawing.Size(141, 17)
        Me.RButTabell.TabIndex = 41
        Me.RButTabell.Text = "Detaljert pasient-tabell"
        Me.ToolTip1.SetToolTip(Me.RButTabell, "Detaljert pasienttabell: Er er regneark med alle pasienter" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "og variabler som er registrert i diabe" & _
                "tesskjemaet.")
        '
        'RButSammendrag
        '
        Me.RButSammendrag.Location = New System.Drawing.Point(417, 186)
        Me.RButSammendrag.Name = "RButSammendrag"
        Me.RButSammendrag.Size = New System.Drawing.Size(228, 17)
        Me.RButSammendrag.TabIndex = 42
        Me.RButSammendrag.Text = "Utførte prosedyrer og behandlingsmål"
        Me.ToolTip1.SetToolTip(Me.RButSammendrag, "Utførte prosedyrer og behandlingsmål: Er en samletabell som viser" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "andelen som har fått utført viktige" & _
                " prosedyrer, gjennomsnittsverdier" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "for HbA1c og oversikt over behandlingsmål.")
        '
        'cmdAdm
        '
        Me.cmdAdm.BackColor = System.Drawing.Color.White
        Me.cmdAdm.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdm.FlatAppearance.BorderColor = System.Drawing.Color.Black
        Me.cmdAdm.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAdm.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAdm.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdm.Location = New System.Drawing.Point(435, 409)
        Me.cmdAdm.Name = "cmdAdm"
        Me.cmdAdm.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdm.Size = New System.Drawing.Size(113, 33)
        Me.cmdAdm.TabIndex = 12
        Me.cmdAdm.Text = "&Prøvekoblinger"
        Me.cmdAdm.UseVisualStyleBackColor = False
        Me.cmdAdm.Visible = False
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.White
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(16, 283)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(416, 41)
        Me.Label9.TabIndex = 22
        '
        'txtStatus
        '
        Me.txtStatus.AcceptsReturn = True
        Me.txtStatus.BackColor = System.Drawing.SystemColors.Window
        Me.txtStatus.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtStatus.Enabled = False
        Me.txtStatus.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStatus.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtStatus.Location = New System.Drawing.Point(19, 353)
        Me.txtStatus.MaxLength = 0
        Me.txtStatus.Multiline = True
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtStatus.Size = New System.Drawing.Size(377, 89)
        Me.txtStatus.TabIndex = 14
        Me.txtStatus.TabStop = False
        '
        'imaLogo
        '
        Me.imaLogo.Cursor = System.Windows.Forms.Cursors.Default
        Me.imaLogo.Location = New System.Drawing.Point(528, 12)
        Me.imaLogo.Name = "imaLogo"
        Me.imaLogo.Size = New System.Drawing.Size(180, 65)
        Me.imaLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imaLogo.TabIndex = 27
        Me.imaLogo.TabStop = False
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.Color.White
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(16, 333)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(177, 17)
        Me.Label8.TabIndex = 17
        Me.Label8.Text = " Meldingsvindu:"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.White
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(12, 445)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(384, 17)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Telrelix Software AS - Eksempelveien 1,  0000 Eksempelby. Tlf. 00000000"
        '
        'cdiPrDialog
        '
        Me.cdiPrDialog.Enabled = True
        Me.cdiPrDialog.Location = New System.Drawing.Point(676, 214)
        Me.cdiPrDialog.Name = "cdiPrDialog"
        Me.cdiPrDialog.OcxState = CType(resources.GetObject("cdiPrDialog.OcxState"), System.Windows.Forms.AxHost.State)
        Me.cdiPrDialog.Size = New System.Drawing.Size(32, 32)
        Me.cdiPrDialog.TabIndex = 28
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.White
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(16, 12)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(478, 88)
        Me.Label2.TabIndex = 30
        Me.Label2.Text = resources.GetString("Label2.Text")
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.White
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(16, 100)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(336, 23)
        Me.Label3.TabIndex = 31
        Me.Label3.Text = "1. Tast inn signaturen du bruker i journalen:"
        '
        'txtSign
        '
        Me.txtSign.AcceptsReturn = True
        Me.txtSign.BackColor = System.Drawing.SystemColors.Window
        Me.txtSign.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSign.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSign.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSign.Location = New System.Drawing.Point(341, 98)
        Me.txtSign.MaxLength = 0
        Me.txtSign.Name = "txtSign"
        Me.txtSign.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSign.Size = New System.Drawing.Size(62, 23)
        Me.txtSign.TabIndex = 32
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.Color.White
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label10.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label10.Location = New System.Drawing.Point(417, 101)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(311, 17)
        Me.Label10.TabIndex = 33
        Me.Label10.Text = "(ved å taste * får du alle pasientene på legekontoret)"
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.Color.White
        Me.Label11.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label11.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Black
        Me.Label11.Location = New System.Drawing.Point(16, 142)
        Me.Label11.Name = "Label11"
        Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label11.Size = New System.Drawing.Size(232, 23)
        Me.Label11.TabIndex = 34
        Me.Label11.Text = "2. Velg tidsintervall for rapport:"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.White
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(246, 144)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(78, 17)
        Me.Label5.TabIndex = 35
        Me.Label5.Text = "F.o.m.-dato:"
        '
        'txtFraDatoR
        '
        Me.txtFraDatoR.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFraDatoR.Location = New System.Drawing.Point(323, 142)
        Me.txtFraDatoR.Name = "txtFraDatoR"
        Me.txtFraDatoR.Size = New System.Drawing.Size(80, 23)
        Me.txtFraDatoR.TabIndex = 36
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.White
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(417, 144)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(85, 17)
        Me.Label7.TabIndex = 37
        Me.Label7.Text = "T.o.m.-dato:"
        '
        'txtTilDatoR
        '
        Me.txtTilDatoR.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTilDatoR.Location = New System.Drawing.Point(504, 142)
        Me.txtTilDatoR.Name = "txtTilDatoR"
        Me.txtTilDatoR.Size = New System.Drawing.Size(87, 23)
        Me.txtTilDatoR.TabIndex = 38
        '
        'Label12
        '
        Me.Label12.BackColor = System.Drawing.Color.White
        Me.Label12.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label12.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.Black
        Me.Label12.Location = New System.Drawing.Point(16, 185)
        Me.Label12.Name = "Label12"
        Me.Label12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label12.Size = New System.Drawing.Size(141, 23)
        Me.Label12.TabIndex = 39
        Me.Label12.Text = "3. Velg rapport:"
        '
        'Label13
        '
        Me.Label13.BackColor = System.Drawing.Color.White
        Me.Label13.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label13.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.Color.Black
        Me.Label13.Location = New System.Drawing.Point(16, 223)
        Me.Label13.Name = "Label13"
        Me.Label13.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label13.Size = New System.Drawing.Size(31, 23)
        Me.Label13.TabIndex = 44
        Me.Label13.Text = "4."
        '
        'cmdVisRapport
        '
        Me.cmdVisRapport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdVisRapport.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdVisRapport.Location = New System.Drawing.Point(60, 223)
        Me.cmdVisRapport.Name = "cmdVisRapport"
        Me.cmdVisRapport.Size = New System.Drawing.Size(133, 41)
        Me.cmdVisRapport.TabIndex = 45
        Me.cmdVisRapport.Text = "Lag &Rapport"
        Me.cmdVisRapport.UseVisualStyleBackColor = True
        '
        'cmdAvslutt
        '
        Me.cmdAvslutt.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAvslutt.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAvslutt.Location = New System.Drawing.Point(595, 409)
        Me.cmdAvslutt.Name = "cmdAvslutt"
        Me.cmdAvslutt.Size = New System.Drawing.Size(113, 33)
        Me.cmdAvslutt.TabIndex = 46
        Me.cmdAvslutt.Text = "&Avslutt"
        Me.cmdAvslutt.UseVisualStyleBackColor = True
        '
        'lblHjelpetext
        '
        Me.lblHjelpetext.BackColor = System.Drawing.Color.White
        Me.lblHjelpetext.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblHjelpetext.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHjelpetext.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblHjelpetext.Location = New System.Drawing.Point(211, 223)
        Me.lblHjelpetext.Name = "lblHjelpetext"
        Me.lblHjelpetext.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblHjelpetext.Size = New System.Drawing.Size(337, 88)
        Me.lblHjelpetext.TabIndex = 47
        '
        'frmObdaNo
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(728, 469)
        Me.Controls.Add(Me.lblHjelpetext)
        Me.Controls.Add(Me.cmdAvslutt)
        Me.Controls.Add(Me.cmdVisRapport)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.RButSammendrag)
        Me.Controls.Add(Me.RButTabell)
        Me.Controls.Add(Me.RButListe)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.txtTilDatoR)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtFraDatoR)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.txtSign)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cdiPrDialog)
        Me.Controls.Add(Me.cmdAdm)
        Me.Controls.Add(Me.txtStatus)
        Me.Controls.Add(Me.imaLogo)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(316, 144)
        Me.Name = "frmObdaNo"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Norsk diabetesregister for voksne - Lokal diabetesrapport"
        CType(Me.imaLogo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cdiPrDialog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout

End Sub
	Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents cmdAdm As System.Windows.Forms.Button
    Public WithEvents Label9 As System.Windows.Forms.Label
    Public WithEvents txtStatus As System.Windows.Forms.TextBox
    Public WithEvents imaLogo As System.Windows.Forms.PictureBox
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cdiPrDialog As AxMSComDlg.AxCommonDialog
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents txtSign As System.Windows.Forms.TextBox
	Public WithEvents Label10 As System.Windows.Forms.Label
    Public WithEvents Label11 As System.Windows.Forms.Label
    Public WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtFraDatoR As System.Windows.Forms.TextBox
	Public WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtTilDatoR As System.Windows.Forms.TextBox
    Public WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents RButListe As System.Windows.Forms.RadioButton
    Friend WithEvents RButTabell As System.Windows.Forms.RadioButton
    Friend WithEvents RButSammendrag As System.Windows.Forms.RadioButton
    Friend WithEvents cmdVisRapport As System.Windows.Forms.Button
    Friend WithEvents cmdAvslutt As System.Windows.Forms.Button
    Public WithEvents lblHjelpetext As System.Windows.Forms.Label
    Public WithEvents Label13 As System.Windows.Forms.Label
#End Region 
End Class
