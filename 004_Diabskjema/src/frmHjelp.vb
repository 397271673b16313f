' Shows help text in a rich text box sized relative to the primary screen. Resize keeps the box
' inset inside the form. Closing hides the form.
Option Strict Off
Option Explicit On
Partial Public Class frmHjelp

	Public Sub New()
		MyBase.New()
		
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
		'Add any initialization after the InitializeComponent() call
		System.Windows.Forms.Application.EnableVisualStyles()
		System.Windows.Forms.Application.DoEvents()
		
	End Sub
	
	Private Sub frmHjelp_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		
		' KeyPreview lets the form see key presses before the focused control does.
		Me.KeyPreview = True
		
        ' The form is 400 pixels smaller than the screen in each direction; 1920x1080 gives
        ' 1520x680, and then it is centred.
        Me.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - 400
        Me.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - 400
		Me.CenterToScreen()

    End Sub
	
    Private Sub frmHjelp_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        rtfBoks.Height = Me.Height - 20
        rtfBoks.Width = Me.Width - 20
        ' The box is 20 smaller than the form, so (W - (W - 20)) / 2 leaves a 10-pixel margin on
        ' each side.
        rtfBoks.Left = (Me.Width - rtfBoks.Width) / 2
        rtfBoks.Top = (Me.Height - rtfBoks.Height) / 2
    End Sub

    Private Sub frmHjelp_Closing(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Me.Hide()
    End Sub
End Class
