<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVelgLab
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		If m_vb6FormDefInstance Is Nothing Then
			If m_InitializingDefInstance Then
				m_vb6FormDefInstance = Me
			Else
				Try 
					'For the start-up form, the first instance created is the default instance.
					If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
						m_vb6FormDefInstance = Me
					End If
				Catch
				End Try
			End If
		End If
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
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
	Public WithEvents txtKontorKode As System.Windows.Forms.TextBox
	Public WithEvents cmdByggData As System.Windows.Forms.Button
	Public WithEvents txtStatus As System.Windows.Forms.TextBox
	Public WithEvents lstLabGr As System.Windows.Forms.ListBox
	Public WithEvents cmdFjern As System.Windows.Forms.Button
	Public WithEvents cmdLeggTil As System.Windows.Forms.Button
	Public WithEvents lstBrukerTxt As System.Windows.Forms.ListBox
	Public WithEvents lstLabTxt As System.Windows.Forms.ListBox
	Public WithEvents cmdAvslutt As System.Windows.Forms.Button
	Public WithEvents lstOperator As System.Windows.Forms.ListBox
	Public WithEvents cmdSign As System.Windows.Forms.Button
	Public WithEvents Label7 As System.Windows.Forms.Label
	Public WithEvents Label6 As System.Windows.Forms.Label
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents Label5 As System.Windows.Forms.Label
	Public WithEvents Label4 As System.Windows.Forms.Label
	Public WithEvents lblProveOverskr As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents lblOperator As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmVelgLab))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.txtKontorKode = New System.Windows.Forms.TextBox
        Me.cmdByggData = New System.Windows.Forms.Button
        Me.txtStatus = New System.Windows.Forms.TextBox
        Me.lstLabGr = New System.Windows.Forms.ListBox
        Me.cmdFjern = New System.Windows.Forms.Button
        Me.cmdLeggTil = New System.Windows.Forms.Button
        Me.lstBrukerTxt = New System.Windows.Forms.ListBox
        Me.lstLabTxt = New System.Windows.Forms.ListBox
        Me.cmdAvslutt = New System.Windows.Forms.Button
        Me.lstOperator = New System.Windows.Forms.ListBox
        Me.cmdSign = New System.Windows.Forms.Button
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.lblProveOverskr = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblOperator = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'txtKontorKode
        '
        Me.txtKontorKode.AcceptsReturn = True
        Me.txtKontorKode.AutoSize = False
        Me.txtKontorKode.BackColor = System.Drawing.SystemColors.Window
        Me.txtKontorKode.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtKontorKode.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtKontorKode.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtKontorKode.Location = New System.Drawing.Point(448, 392)
        Me.txtKontorKode.MaxLength = 0
        Me.txtKontorKode.Name = "txtKontorKode"
        Me.txtKontorKode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtKontorKode.Size = New System.Drawing.Size(49, 25)
        Me.txtKontorKode.TabIndex = 18
        Me.txtKontorKode.Text = ""
        Me.txtKontorKode.Visible = False
        '
        'cmdByggData
        '
        Me.cmdByggData.BackColor = System.Drawing.SystemColors.Control
        Me.cmdByggData.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdByggData.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdByggData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdByggData.Location = New System.Drawing.Point(344, 424)
        Me.cmdByggData.Name = "cmdByggData"
        Me.cmdByggData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdByggData.Size = New System.Drawing.Size(81, 49)
        Me.cmdByggData.TabIndex = 17
        Me.cmdByggData.Text = "Start uttrekk"
        Me.cmdByggData.Visible = False
        '
        'txtStatus
        '
        Me.txtStatus.AcceptsReturn = True
        Me.txtStatus.AutoSize = False
        Me.txtStatus.BackColor = System.Drawing.SystemColors.Window
        Me.txtStatus.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtStatus.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStatus.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtStatus.Location = New System.Drawing.Point(16, 392)
        Me.txtStatus.MaxLength = 0
        Me.txtStatus.Multiline = True
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtStatus.Size = New System.Drawing.Size(305, 81)
        Me.txtStatus.TabIndex = 16
        Me.txtStatus.Text = ""
        '
        'lstLabGr
        '
        Me.lstLabGr.BackColor = System.Drawing.SystemColors.Window
        Me.lstLabGr.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstLabGr.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstLabGr.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstLabGr.ItemHeight = 14
        Me.lstLabGr.Location = New System.Drawing.Point(16, 64)
        Me.lstLabGr.Name = "lstLabGr"
        Me.lstLabGr.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstLabGr.Size = New System.Drawing.Size(241, 130)
        Me.lstLabGr.TabIndex = 13
        '
        'cmdFjern
        '
        Me.cmdFjern.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFjern.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFjern.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdFjern.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFjern.Location = New System.Drawing.Point(272, 336)
        Me.cmdFjern.Name = "cmdFjern"
        Me.cmdFjern.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFjern.Size = New System.Drawing.Size(41, 25)
        Me.cmdFjern.TabIndex = 8
        Me.cmdFjern.Text = ">>"
        '
        'cmdLeggTil
        '
        Me.cmdLeggTil.BackColor = System.Drawing.SystemColors.Control
        Me.cmdLeggTil.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdLeggTil.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdLeggTil.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdLeggTil.Location = New System.Drawing.Point(272, 264)
        Me.cmdLeggTil.Name = "cmdLeggTil"
        Me.cmdLeggTil.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdLeggTil.Size = New System.Drawing.Size(41, 25)
        Me.cmdLeggTil.TabIndex = 7
        Me.cmdLeggTil.Text = "<<"
        '
        'lstBrukerTxt
        '
        Me.lstBrukerTxt.BackColor = System.Drawing.SystemColors.Window
        Me.lstBrukerTxt.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstBrukerTxt.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstBrukerTxt.ItemHeight = 14
        Me.lstBrukerTxt.Location = New System.Drawing.Point(16, 248)
        Me.lstBrukerTxt.Name = "lstBrukerTxt"
        Me.lstBrukerTxt.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstBrukerTxt.Size = New System.Drawing.Size(241, 130)
        Me.lstBrukerTxt.TabIndex = 6
        '
        'lstLabTxt
        '
        Me.lstLabTxt.BackColor = System.Drawing.SystemColors.Window
        Me.lstLabTxt.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstLabTxt.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstLabTxt.ItemHeight = 14
        Me.lstLabTxt.Location = New System.Drawing.Point(336, 64)
        Me.lstLabTxt.Name = "lstLabTxt"
        Me.lstLabTxt.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstLabTxt.Size = New System.Drawing.Size(249, 312)
        Me.lstLabTxt.TabIndex = 5
        '
        'cmdAvslutt
        '
        Me.cmdAvslutt.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAvslutt.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAvslutt.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAvslutt.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAvslutt.Location = New System.Drawing.Point(440, 416)
        Me.cmdAvslutt.Name = "cmdAvslutt"
        Me.cmdAvslutt.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAvslutt.Size = New System.Drawing.Size(81, 49)
        Me.cmdAvslutt.TabIndex = 4
        Me.cmdAvslutt.Text = "Avslutt"
        '
        'lstOperator
        '
        Me.lstOperator.BackColor = System.Drawing.SystemColors.Window
        Me.lstOperator.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstOperator.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstOperator.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstOperator.ItemHeight = 14
        Me.lstOperator.Location = New System.Drawing.Point(384, 0)
        Me.lstOperator.Name = "lstOperator"
        Me.lstOperator.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstOperator.Size = New System.Drawing.Size(49, 46)
        Me.lstOperator.TabIndex = 2
        Me.lstOperator.Visible = False
        '
        'cmdSign
        '
        Me.cmdSign.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSign.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSign.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSign.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSign.Location = New System.Drawing.Point(456, 8)
        Me.cmdSign.Name = "cmdSign"
        Me.cmdSign.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSign.Size = New System.Drawing.Size(81, 25)
        Me.cmdSign.TabIndex = 1
        Me.cmdSign.Text = "Velg signatur"
        Me.cmdSign.Visible = False
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(344, 400)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(89, 17)
        Me.Label7.TabIndex = 19
        Me.Label7.Text = "Angi kontorkode:"
        Me.Label7.Visible = False
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(16, 48)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(161, 17)
        Me.Label6.TabIndex = 15
        Me.Label6.Text = """Diabetes-prøver"":"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(16, 232)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(240, 17)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "Prøven er koblet mot følgende prøver hos deg:"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(272, 312)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(65, 17)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "Fjern prøve"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(272, 240)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(65, 17)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "Velg prøve"
        '
        'lblProveOverskr
        '
        Me.lblProveOverskr.BackColor = System.Drawing.SystemColors.Control
        Me.lblProveOverskr.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblProveOverskr.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProveOverskr.ForeColor = System.Drawing.Color.Red
        Me.lblProveOverskr.Location = New System.Drawing.Point(16, 216)
        Me.lblProveOverskr.Name = "lblProveOverskr"
        Me.lblProveOverskr.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblProveOverskr.Size = New System.Drawing.Size(241, 17)
        Me.lblProveOverskr.TabIndex = 10
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(336, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(193, 17)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Prøveregister siste 2 år, antall i ( )."
        '
        'lblOperator
        '
        Me.lblOperator.BackColor = System.Drawing.SystemColors.Control
        Me.lblOperator.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblOperator.Font = New System.Drawing.Font("Arial", 18!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOperator.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblOperator.Location = New System.Drawing.Point(440, 32)
        Me.lblOperator.Name = "lblOperator"
        Me.lblOperator.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblOperator.Size = New System.Drawing.Size(49, 25)
        Me.lblOperator.TabIndex = 3
        Me.lblOperator.Visible = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 12!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(16, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(201, 25)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Kobling av prøver"
        '
        'frmVelgLab
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(597, 479)
        Me.Controls.Add(Me.txtKontorKode)
        Me.Controls.Add(Me.txtStatus)
        Me.Controls.Add(Me.cmdByggData)
        Me.Controls.Add(Me.lstLabGr)
        Me.Controls.Add(Me.cmdFjern)
        Me.Controls.Add(Me.cmdLeggTil)
        Me.Controls.Add(Me.lstBrukerTxt)
        Me.Controls.Add(Me.lstLabTxt)
        Me.Controls.Add(Me.cmdAvslutt)
        Me.Controls.Add(Me.lstOperator)
        Me.Controls.Add(Me.cmdSign)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lblProveOverskr)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblOperator)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(13, 121)
        Me.Name = "frmVelgLab"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "VALNEVIK - Kobling av diabetesprøver"
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
