Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic

Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	''' <summary>
	''' Public gives no more reach than Friend here, because the class itself is Friend and cannot
	''' be seen outside the assembly.
	''' </summary>
	Public ToolTip1 As System.Windows.Forms.ToolTip
	''' <summary>
	''' Each PrintDocument keeps its own printer settings and its own PrintPage handlers, so
	''' settings chosen for one do not carry over to the other.
	''' </summary>
	Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
	Friend WithEvents picX As System.Windows.Forms.PictureBox
	''' <summary>
	''' The dialog only changes the settings of the document assigned to its Document property, not
	''' those of both print documents.
	''' </summary>
	Friend WithEvents PrintDialog1 As System.Windows.Forms.PrintDialog
	Friend WithEvents PrintDocument2 As System.Drawing.Printing.PrintDocument
	Friend WithEvents RichTextBoxEx1 As RichTextBoxEx

	''' <summary>
	''' Shared fields hold one value for the whole process rather than one per PeldevioDiab, so every
	''' instance of the form sees the same stored form and the same flag.
	''' </summary>
	Private Shared m_vb6FormDefInstance As PeldevioDiab
	Private Shared m_InitializingDefInstance As Boolean
	Dim Lengde As Short 'TB skjema velges bredde 53 hvis ikkd arveskjema
	Dim Siffer As Short 'Ant. siffer i cmbvekt
	Dim PeldevioDiabGotFocus As Boolean 'True => Hele vinduet gotFocus
	Dim sglVenteTid As Single
	''' <summary>
	''' Boolean fields start False for each new form, so every flag here begins cleared without an
	''' explicit reset.
	''' </summary>
	Dim blnNormalAvslut As Boolean
	Dim blnKaltFraUnload As Boolean
	Dim EnterBoks As Boolean
	Dim SavedCaption As String 'For en EnterBoksLabel
	''' <summary>
	''' These three only point at link controls already on the form. Each stays Nothing until code
	''' assigns it, and reading a member through it before then throws NullReferenceException.
	''' </summary>
	Dim LostFocusControl As AxMBActiveLink.AxActiveLink
	Dim EnterBoxLbl As AxMBActiveLink.AxActiveLink
	Dim AltListLbl As AxMBActiveLink.AxActiveLink
	''' <summary>
	''' Win32 combo box message 0x14F (335). Sent through SendMessage, a nonzero wParam opens the
	''' drop-down list and zero closes it; it only has that meaning for a combo box handle. The s
	''' suffix makes the constant a Short, which widens to the Integer wMsg without loss.
	''' </summary>
	Const CB_SHOWDROPDOWN As Short = &H14Fs
	Dim AltListActive As Boolean
	Dim SisteKostSvar As String
	Dim m_nFirstCharOnPage As Integer
	Friend Loading As Boolean 'True => under Load again. Forhindrer sending til LIS
	''' <summary>
	''' Win32 SendMessage, bound to its ANSI entry point. It runs the target window's procedure
	''' synchronously and returns only after that window has handled the message, using that
	''' procedure's return value. Window handles are taken as Integer here, so an IntPtr handle has
	''' to be converted before the call.
	''' </summary>
	Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Object) As Integer 'Switcher
End Class
