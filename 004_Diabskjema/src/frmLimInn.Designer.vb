<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLimInn
	Inherits System.Windows.Forms.Form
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
	Friend WithEvents lblInfo As System.Windows.Forms.Label
	Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
	Friend WithEvents Button1 As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.lblInfo = New System.Windows.Forms.Label()
		Me.CheckBox1 = New System.Windows.Forms.CheckBox()
		Me.Button1 = New System.Windows.Forms.Button()
		Me.SuspendLayout()
		'
		'lblInfo
		'
		Me.lblInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblInfo.Location = New System.Drawing.Point(16, 16)
		Me.lblInfo.Name = "lblInfo"
		Me.lblInfo.Size = New System.Drawing.Size(312, 32)
		Me.lblInfo.TabIndex = 2
		Me.lblInfo.Text = "Lim inn årskontroll-data i  journalnotat ved å trykke Ctrl + V når du står i notat" & _
			"feltet i journalen"
		'
		'CheckBox1
		'
		Me.CheckBox1.Location = New System.Drawing.Point(24, 96)
		Me.CheckBox1.Name = "CheckBox1"
		Me.CheckBox1.Size = New System.Drawing.Size(240, 16)
		Me.CheckBox1.TabIndex = 1
		Me.CheckBox1.Text = "Ikke vis meg denne meldingen flere ganger"
		'
		'Button1
		'
		Me.Button1.Location = New System.Drawing.Point(128, 56)
		Me.Button1.Name = "Button1"
		Me.Button1.Size = New System.Drawing.Size(88, 24)
		Me.Button1.TabIndex = 0
		Me.Button1.Text = "OK"
		'
		'frmLimInn
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(344, 125)
		Me.Controls.Add(Me.Button1)
		Me.Controls.Add(Me.CheckBox1)
		Me.Controls.Add(Me.lblInfo)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmLimInn"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "VALNEVIK diabetesskjema - Husk journalnotat"
		Me.ResumeLayout(False)

	End Sub
#End Region
End Class
