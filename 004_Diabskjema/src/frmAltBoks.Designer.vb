Partial Public Class frmAltBoks
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	Private components As System.ComponentModel.IContainer
	Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
	Friend WithEvents btnJa As System.Windows.Forms.Button
	Friend WithEvents btnNei As System.Windows.Forms.Button
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents Timer1 As System.Windows.Forms.Timer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAltBoks))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnJa = New System.Windows.Forms.Button()
        Me.btnNei = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(8, 16)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 56)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'btnJa
        '
        Me.btnJa.Location = New System.Drawing.Point(120, 80)
        Me.btnJa.Name = "btnJa"
        Me.btnJa.Size = New System.Drawing.Size(72, 24)
        Me.btnJa.TabIndex = 1
        Me.btnJa.Text = "&Ja"
        '
        'btnNei
        '
        Me.btnNei.Location = New System.Drawing.Point(224, 80)
        Me.btnNei.Name = "btnNei"
        Me.btnNei.Size = New System.Drawing.Size(72, 24)
        Me.btnNei.TabIndex = 0
        Me.btnNei.Text = "&Nei"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(72, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(312, 61)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "VALNEVIK tekst"
        '
        'frmAltBoks
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(392, 126)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnNei)
        Me.Controls.Add(Me.btnJa)
        Me.Controls.Add(Me.PictureBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmAltBoks"
        Me.Text = "VALNEVIK diabetesskjema - melding"
        Me.TopMost = True
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
