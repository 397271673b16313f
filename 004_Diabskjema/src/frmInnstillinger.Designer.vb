<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInnstillinger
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
    Friend WithEvents chkNoAutotriggerThisUser As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents chkNoAutotriggerThisPatient As System.Windows.Forms.CheckBox
    Friend WithEvents chkNoAutotriggerThisMachine As System.Windows.Forms.CheckBox
    'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.chkNoAutotriggerThisUser = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.chkNoAutotriggerThisPatient = New System.Windows.Forms.CheckBox
        Me.chkNoAutotriggerThisMachine = New System.Windows.Forms.CheckBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkNoAutotriggerThisUser
        '
        Me.chkNoAutotriggerThisUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNoAutotriggerThisUser.Location = New System.Drawing.Point(16, 16)
        Me.chkNoAutotriggerThisUser.Name = "chkNoAutotriggerThisUser"
        Me.chkNoAutotriggerThisUser.Size = New System.Drawing.Size(336, 24)
        Me.chkNoAutotriggerThisUser.TabIndex = 0
        Me.chkNoAutotriggerThisUser.Text = "Stopp automatisk trigging for meg som bruker (alle maskiner)"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkNoAutotriggerThisPatient)
        Me.GroupBox1.Controls.Add(Me.chkNoAutotriggerThisMachine)
        Me.GroupBox1.Controls.Add(Me.chkNoAutotriggerThisUser)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(8, 16)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(360, 95)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Automatisk trigging av diabetesskjema"
        '
        'chkNoAutotriggerThisPatient
        '
        Me.chkNoAutotriggerThisPatient.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNoAutotriggerThisPatient.Location = New System.Drawing.Point(16, 64)
        Me.chkNoAutotriggerThisPatient.Name = "chkNoAutotriggerThisPatient"
        Me.chkNoAutotriggerThisPatient.Size = New System.Drawing.Size(336, 24)
        Me.chkNoAutotriggerThisPatient.TabIndex = 2
        Me.chkNoAutotriggerThisPatient.Text = "Stopp automatisk trigging for denne pasienten"
        '
        'chkNoAutotriggerThisMachine
        '
        Me.chkNoAutotriggerThisMachine.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNoAutotriggerThisMachine.Location = New System.Drawing.Point(16, 40)
        Me.chkNoAutotriggerThisMachine.Name = "chkNoAutotriggerThisMachine"
        Me.chkNoAutotriggerThisMachine.Size = New System.Drawing.Size(336, 24)
        Me.chkNoAutotriggerThisMachine.TabIndex = 1
        Me.chkNoAutotriggerThisMachine.Text = "Stopp automatisk trigging for alle brukere på denne maskinen"
        '
        'Button1
        '
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.Button1.Location = New System.Drawing.Point(296, 128)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(72, 24)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "Ferdig"
        '
        'frmInnstillinger
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(376, 164)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.GroupBox1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmInnstillinger"
        Me.Text = "VALNEVIK diabetesskjema - Innstillinger"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
