Partial Public Class frmHjelp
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
	Friend WithEvents rtfBoks As System.Windows.Forms.RichTextBox
	
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.rtfBoks = New System.Windows.Forms.RichTextBox
		Me.SuspendLayout()
		'
		'rtfBoks
		'
		Me.rtfBoks.DetectUrls = False
		Me.rtfBoks.Location = New System.Drawing.Point(0, 0)
		Me.rtfBoks.Name = "rtfBoks"
		Me.rtfBoks.Size = New System.Drawing.Size(296, 272)
		Me.rtfBoks.TabIndex = 0
		Me.rtfBoks.Text = "rtfBoks"
		'
		'frmHjelp
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(296, 273)
		Me.Controls.Add(Me.rtfBoks)
		Me.Name = "frmHjelp"
		Me.Text = "VALNEVIK diabetesskjema - Informasjon"
		Me.ResumeLayout(False)

	End Sub
End Class
