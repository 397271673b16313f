' Collects a free-text agreement with the patient and stores it in the shared Avtale variable. The
' button and the Enter key both trim the text, store it and close the form. Avtale is not changed
' if the form is closed any other way.
Option Strict Off
Option Explicit On
Partial Public Class frmAvtale

	Public Sub New()
		MyBase.New()
		
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
		'Add any initialization after the InitializeComponent() call
		System.Windows.Forms.Application.EnableVisualStyles()
		System.Windows.Forms.Application.DoEvents()
		
	End Sub
	
	Private Sub frmAvtale_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Label1.Text = "Om du skriver inn avtale med pasienten her, så legges dette automatisk til i det genererte notatet."
	End Sub
	
	
	Private Sub Button1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Button1.Click
		Avtale = Trim(TextBox1.Text)
		Me.Close()
	End Sub
	
	Private Sub TextBox1_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
		' Enter is key code 13, which fits in a Short, so the comparison works.
		Dim KeyCode As Short = eventArgs.KeyCode
        If KeyCode = System.Windows.Forms.Keys.Enter Then
            Avtale = Trim(TextBox1.Text)
            Me.Close()
        End If

    End Sub
End Class
