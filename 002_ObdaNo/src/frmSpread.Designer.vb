<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSpread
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
        Application.EnableVisualStyles()
        Application.DoEvents()
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSpread))
        Me.AxvaSpread1 = New AxFPSpread.AxvaSpread()
        Me.SpreadArk = New AxFPSpread.AxvaSpread()
        Me.cmdPrint = New System.Windows.Forms.Button()
        Me.cmdExcel = New System.Windows.Forms.Button()
        Me.Overskrift1 = New System.Windows.Forms.TextBox()
        Me.cmdAvslutt = New System.Windows.Forms.Button()
        Me.KunSiste = New System.Windows.Forms.Button()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.imaLogo = New System.Windows.Forms.PictureBox()
        CType(Me.AxvaSpread1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SpreadArk, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imaLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxvaSpread1
        '
        Me.AxvaSpread1.Location = New System.Drawing.Point(0, 0)
        Me.AxvaSpread1.Name = "AxvaSpread1"
        Me.AxvaSpread1.OcxState = CType(resources.GetObject("AxvaSpread1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxvaSpread1.Size = New System.Drawing.Size(75, 23)
        Me.AxvaSpread1.TabIndex = 0
        Me.AxvaSpread1.Visible = False
        '
        'SpreadArk
        '
        Me.SpreadArk.Location = New System.Drawing.Point(12, 97)
        Me.SpreadArk.Name = "SpreadArk"
        Me.SpreadArk.OcxState = CType(resources.GetObject("SpreadArk.OcxState"), System.Windows.Forms.AxHost.State)
        Me.SpreadArk.Size = New System.Drawing.Size(784, 479)
        Me.SpreadArk.TabIndex = 2
        '
        'cmdPrint
        '
        Me.cmdPrint.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdPrint.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPrint.Location = New System.Drawing.Point(488, 588)
        Me.cmdPrint.Name = "cmdPrint"
        Me.cmdPrint.Size = New System.Drawing.Size(85, 31)
        Me.cmdPrint.TabIndex = 3
        Me.cmdPrint.Text = "Print"
        Me.cmdPrint.UseVisualStyleBackColor = True
        '
        'cmdExcel
        '
        Me.cmdExcel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdExcel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdExcel.Location = New System.Drawing.Point(601, 588)
        Me.cmdExcel.Name = "cmdExcel"
        Me.cmdExcel.Size = New System.Drawing.Size(85, 31)
        Me.cmdExcel.TabIndex = 4
        Me.cmdExcel.Text = "Excel"
        Me.cmdExcel.UseVisualStyleBackColor = True
        '
        'Overskrift1
        '
        Me.Overskrift1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.Overskrift1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Overskrift1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Overskrift1.Location = New System.Drawing.Point(24, 12)
        Me.Overskrift1.Multiline = True
        Me.Overskrift1.Name = "Overskrift1"
        Me.Overskrift1.Size = New System.Drawing.Size(537, 79)
        Me.Overskrift1.TabIndex = 5
        '
        'cmdAvslutt
        '
        Me.cmdAvslutt.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAvslutt.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAvslutt.Location = New System.Drawing.Point(711, 588)
        Me.cmdAvslutt.Name = "cmdAvslutt"
        Me.cmdAvslutt.Size = New System.Drawing.Size(85, 31)
        Me.cmdAvslutt.TabIndex = 8
        Me.cmdAvslutt.Text = "Avslutt"
        Me.cmdAvslutt.UseVisualStyleBackColor = True
        '
        'KunSiste
        '
        Me.KunSiste.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.KunSiste.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.KunSiste.Location = New System.Drawing.Point(166, 588)
        Me.KunSiste.Name = "KunSiste"
        Me.KunSiste.Size = New System.Drawing.Size(85, 31)
        Me.KunSiste.TabIndex = 9
        Me.KunSiste.Text = "Vis Siste"
        Me.KunSiste.UseVisualStyleBackColor = True
        Me.KunSiste.Visible = False
        '
        'imaLogo
        '
        Me.imaLogo.Cursor = System.Windows.Forms.Cursors.Default
        Me.imaLogo.Location = New System.Drawing.Point(616, 12)
        Me.imaLogo.Name = "imaLogo"
        Me.imaLogo.Size = New System.Drawing.Size(180, 65)
        Me.imaLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.imaLogo.TabIndex = 28
        Me.imaLogo.TabStop = False
        '
        'frmSpread
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(808, 629)
        Me.Controls.Add(Me.imaLogo)
        Me.Controls.Add(Me.KunSiste)
        Me.Controls.Add(Me.cmdAvslutt)
        Me.Controls.Add(Me.Overskrift1)
        Me.Controls.Add(Me.cmdExcel)
        Me.Controls.Add(Me.cmdPrint)
        Me.Controls.Add(Me.SpreadArk)
        Me.Controls.Add(Me.AxvaSpread1)
        Me.Name = "frmSpread"
        Me.Text = "VALNEVIK lokale rapporter"
        CType(Me.AxvaSpread1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SpreadArk, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imaLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents AxvaSpread1 As AxFPSpread.AxvaSpread
    Friend WithEvents SpreadArk As AxFPSpread.AxvaSpread
    Friend WithEvents cmdPrint As System.Windows.Forms.Button
    Friend WithEvents cmdExcel As System.Windows.Forms.Button
    Friend WithEvents Overskrift1 As System.Windows.Forms.TextBox
    Friend WithEvents cmdAvslutt As System.Windows.Forms.Button
    Friend WithEvents KunSiste As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Public WithEvents imaLogo As System.Windows.Forms.PictureBox
End Class
