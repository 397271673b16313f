<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SetupMenu
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SetupMenu))
        Me.Image1 = New System.Windows.Forms.PictureBox
        Me.btnWM = New System.Windows.Forms.Button
        Me.btnID = New System.Windows.Forms.Button
        Me.btnPV = New System.Windows.Forms.Button
        Me.btnSX = New System.Windows.Forms.Button
        Me.btnW3 = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.Frame2 = New System.Windows.Forms.Panel
        Me.Option2 = New System.Windows.Forms.RadioButton
        Me.Option1 = New System.Windows.Forms.RadioButton
        Me.Button1 = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Button5 = New System.Windows.Forms.Button
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Frame2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Image1
        '
        Me.Image1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Image1.Image = CType(resources.GetObject("Image1.Image"), System.Drawing.Image)
        Me.Image1.Location = New System.Drawing.Point(0, 0)
        Me.Image1.Name = "Image1"
        Me.Image1.Size = New System.Drawing.Size(161, 317)
        Me.Image1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.Image1.TabIndex = 12
        Me.Image1.TabStop = False
        '
        'btnWM
        '
        Me.btnWM.Enabled = False
        Me.btnWM.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnWM.Image = CType(resources.GetObject("btnWM.Image"), System.Drawing.Image)
        Me.btnWM.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnWM.Location = New System.Drawing.Point(352, 36)
        Me.btnWM.Name = "btnWM"
        Me.btnWM.Size = New System.Drawing.Size(105, 56)
        Me.btnWM.TabIndex = 3
        Me.btnWM.Text = "Winmed 2"
        Me.btnWM.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnWM.UseVisualStyleBackColor = True
        '
        'btnID
        '
        Me.btnID.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnID.Image = CType(resources.GetObject("btnID.Image"), System.Drawing.Image)
        Me.btnID.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnID.Location = New System.Drawing.Point(198, 36)
        Me.btnID.Name = "btnID"
        Me.btnID.Size = New System.Drawing.Size(105, 56)
        Me.btnID.TabIndex = 0
        Me.btnID.Text = "Infodoc Plenario"
        Me.btnID.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnID.UseVisualStyleBackColor = True
        '
        'btnPV
        '
        Me.btnPV.Enabled = False
        Me.btnPV.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPV.Image = CType(resources.GetObject("btnPV.Image"), System.Drawing.Image)
        Me.btnPV.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnPV.Location = New System.Drawing.Point(352, 106)
        Me.btnPV.Name = "btnPV"
        Me.btnPV.Size = New System.Drawing.Size(105, 56)
        Me.btnPV.TabIndex = 4
        Me.btnPV.Text = "ProfdocVision"
        Me.btnPV.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnPV.UseVisualStyleBackColor = True
        '
        'btnSX
        '
        Me.btnSX.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSX.Image = CType(resources.GetObject("btnSX.Image"), System.Drawing.Image)
        Me.btnSX.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSX.Location = New System.Drawing.Point(198, 176)
        Me.btnSX.Name = "btnSX"
        Me.btnSX.Size = New System.Drawing.Size(105, 56)
        Me.btnSX.TabIndex = 2
        Me.btnSX.Text = "SystemX"
        Me.btnSX.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSX.UseVisualStyleBackColor = True
        '
        'btnW3
        '
        Me.btnW3.BackColor = System.Drawing.Color.White
        Me.btnW3.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnW3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnW3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnW3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnW3.Image = CType(resources.GetObject("btnW3.Image"), System.Drawing.Image)
        Me.btnW3.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnW3.Location = New System.Drawing.Point(198, 106)
        Me.btnW3.Name = "btnW3"
        Me.btnW3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnW3.Size = New System.Drawing.Size(105, 56)
        Me.btnW3.TabIndex = 1
        Me.btnW3.Text = "WinMed3"
        Me.btnW3.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnW3.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.White
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(329, 242)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(153, 56)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Velg journalsystemet du benytter. Trykk deretter fortsett"
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.Color.White
        Me.Frame2.Controls.Add(Me.Option2)
        Me.Frame2.Controls.Add(Me.Option1)
        Me.Frame2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Frame2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(328, 178)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(169, 52)
        Me.Frame2.TabIndex = 5
        '
        'Option2
        '
        Me.Option2.BackColor = System.Drawing.Color.White
        Me.Option2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Option2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Option2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Option2.Location = New System.Drawing.Point(8, 31)
        Me.Option2.Name = "Option2"
        Me.Option2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Option2.Size = New System.Drawing.Size(137, 17)
        Me.Option2.TabIndex = 1
        Me.Option2.TabStop = True
        Me.Option2.Text = "Installasjon på server"
        Me.Option2.UseVisualStyleBackColor = False
        '
        'Option1
        '
        Me.Option1.BackColor = System.Drawing.Color.White
        Me.Option1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Option1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Option1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Option1.Location = New System.Drawing.Point(8, 2)
        Me.Option1.Name = "Option1"
        Me.Option1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Option1.Size = New System.Drawing.Size(158, 23)
        Me.Option1.TabIndex = 0
        Me.Option1.TabStop = True
        Me.Option1.Text = "Installasjon på arbeidsplass"
        Me.Option1.UseVisualStyleBackColor = False
        '
        'Button1
        '
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.Button1.Location = New System.Drawing.Point(328, 312)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(73, 22)
        Me.Button1.TabIndex = 7
        Me.Button1.Text = "&Fortsett"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.White
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(185, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(297, 25)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Installasjon av VALNEVIK diabetesprogram"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Button5
        '
        Me.Button5.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button5.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.Button5.Location = New System.Drawing.Point(409, 312)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(73, 22)
        Me.Button5.TabIndex = 8
        Me.Button5.Text = "&Avbryt"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'SetupMenu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(494, 359)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Frame2)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnW3)
        Me.Controls.Add(Me.btnSX)
        Me.Controls.Add(Me.btnPV)
        Me.Controls.Add(Me.btnID)
        Me.Controls.Add(Me.btnWM)
        Me.Controls.Add(Me.Image1)
        Me.Controls.Add(Me.Label1)
        Me.Name = "SetupMenu"
        Me.Text = "Installasjon av VALNEVIK diabetes"
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Frame2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents Image1 As System.Windows.Forms.PictureBox
    Friend WithEvents btnWM As System.Windows.Forms.Button
    Friend WithEvents btnID As System.Windows.Forms.Button
    Friend WithEvents btnPV As System.Windows.Forms.Button
    Friend WithEvents btnSX As System.Windows.Forms.Button
    Public WithEvents btnW3 As System.Windows.Forms.Button
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents Frame2 As System.Windows.Forms.Panel
    Public WithEvents Option2 As System.Windows.Forms.RadioButton
    Public WithEvents Option1 As System.Windows.Forms.RadioButton
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Public WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button5 As System.Windows.Forms.Button
End Class
