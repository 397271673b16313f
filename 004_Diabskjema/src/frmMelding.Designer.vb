<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMelding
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
	Public WithEvents lblMelding As System.Windows.Forms.Label
	Public WithEvents Image1 As System.Windows.Forms.PictureBox
	Public WithEvents lblOverskrift As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMelding))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.lblMelding = New System.Windows.Forms.Label
		Me.Image1 = New System.Windows.Forms.PictureBox
		Me.lblOverskrift = New System.Windows.Forms.Label
		Me.SuspendLayout()
		'
		'lblMelding
		'
		Me.lblMelding.BackColor = System.Drawing.SystemColors.Control
		Me.lblMelding.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblMelding.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblMelding.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblMelding.Location = New System.Drawing.Point(64, 48)
		Me.lblMelding.Name = "lblMelding"
		Me.lblMelding.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblMelding.Size = New System.Drawing.Size(281, 17)
		Me.lblMelding.TabIndex = 1
		'
		'Image1
		'
		Me.Image1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Image1.Image = CType(resources.GetObject("Image1.Image"), System.Drawing.Image)
		Me.Image1.Location = New System.Drawing.Point(16, 24)
		Me.Image1.Name = "Image1"
		Me.Image1.Size = New System.Drawing.Size(32, 32)
		Me.Image1.TabIndex = 2
		Me.Image1.TabStop = False
		'
		'lblOverskrift
		'
		Me.lblOverskrift.BackColor = System.Drawing.SystemColors.Control
		Me.lblOverskrift.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblOverskrift.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblOverskrift.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.lblOverskrift.Location = New System.Drawing.Point(64, 24)
		Me.lblOverskrift.Name = "lblOverskrift"
		Me.lblOverskrift.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblOverskrift.Size = New System.Drawing.Size(289, 17)
		Me.lblOverskrift.TabIndex = 0
		Me.lblOverskrift.Text = "Vent litt, data hentes fra journalsystemet..."
		'
		'frmMelding
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(361, 88)
		Me.ControlBox = False
		Me.Controls.Add(Me.lblMelding)
		Me.Controls.Add(Me.Image1)
		Me.Controls.Add(Me.lblOverskrift)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(4, 4)
		Me.Name = "frmMelding"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.TopMost = True
		Me.ResumeLayout(False)

	End Sub
#End Region 

End Class
