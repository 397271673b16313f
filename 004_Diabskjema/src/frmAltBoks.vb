' Shows an always-on-top yes/no prompt that remembers its screen position between runs. Load
' restores the position saved by the Disposed handler, or places the form near the right edge of
' the primary screen. Each button stops Timer1 and acts on either mouse press or click. Yes sets
' the shared JaSvar flag and disposes the form. No disposes PeldevioDiab and ends the whole
' process. While the prompt is open, Timer1 keeps pulling it back to the front.
Option Strict Off
Option Explicit On
Partial Public Class frmAltBoks

	Public Sub New()
		MyBase.New()
		
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
		'Add any initialization after the InitializeComponent() call
		System.Windows.Forms.Application.EnableVisualStyles()
		System.Windows.Forms.Application.DoEvents()
		
	End Sub
	
	''' <summary>
	''' Runs on every dispose path, including both answer buttons, so the last position is saved
	''' before the process ends.
	''' </summary>
	Private Sub frmAltBoks_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Disposed
		SaveSetting("DiabskjemaAltBox", "Position", "Left", Me.Left.ToString)
		SaveSetting("DiabskjemaAltBox", "Position", "Top", Me.Top.ToString)
	End Sub
	
	Private Sub frmAltBoks_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim posisjonLeft As String
		Dim posisjonTop As String
		
		posisjonLeft = GetSetting("DiabskjemaAltBox", "Position", "Left", "")
		posisjonTop = GetSetting("DiabskjemaAltBox", "Position", "Top", "")
		
		' Saved values are used only when both are present; Integer.Parse throws if a stored value
		' is not numeric.
		If posisjonLeft <> "" And posisjonTop <> "" Then
			Me.Left = Integer.Parse(posisjonLeft)
			Me.Top = Integer.Parse(posisjonTop)
		Else
			' With a 1920-pixel screen and a 400-pixel form, Left is 1920 - 400 - 200 = 1320.
			Me.Left = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - Me.Width - 200
			' The division gives a Double that Option Strict Off rounds when it is assigned; with
			' a 1080-pixel screen and a 201-pixel form, 540 - 100.5 = 439.5 rounds to 440.
			Me.Top = (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height / 2) - (Me.Height / 2)
		End If
		
		Me.WindowState = System.Windows.Forms.FormWindowState.Normal
		Me.Focus()
		' No gets the initial focus, so pressing Enter picks the answer that exits.
		Me.btnNei.Focus()
        Me.TopMost = True
        Me.Refresh()
    End Sub

    Private Sub btnJa_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnJa.Click
        Timer1.Stop()
        JaSvar = True
        Me.Dispose()
    End Sub
	
	''' <summary>
	''' MouseDown fires before Click, so pressing the mouse button answers at once.
	''' </summary>
	Private Sub btnJa_MouseClick(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles btnJa.MouseDown
        Timer1.Stop()
        JaSvar = True
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Answering no disposes PeldevioDiab, ignoring any error, then ends the process.
    ''' </summary>
    Private Sub btnNei_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles btnNei.Click
        Timer1.Stop()
        Try
            'Unload peldevio
            PeldevioDiab.DefInstance.Dispose()
        Catch ex As Exception

        End Try
        Me.Dispose()
        End
    End Sub

    Private Sub btnNei_MouseClick(ByVal eventSender As Object, ByVal eventArgs As MouseEventArgs) Handles btnNei.MouseDown
        Timer1.Stop()
        Try
            'Unload peldevio
            PeldevioDiab.DefInstance.Dispose()
        Catch ex As Exception

        End Try
        Me.Dispose()
        End
    End Sub

    ''' <summary>
    ''' Each tick brings the prompt back to the front and keeps it topmost over other windows until
    ''' Timer1 is stopped.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Me.Activate()
        Me.Focus()
        Me.TopMost = True
    End Sub

    Private Sub frmAltBoks_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Me.Activate()
    End Sub
End Class
