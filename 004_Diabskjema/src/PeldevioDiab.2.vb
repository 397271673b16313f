' Part of a Windows form class that holds its state fields, sets the form up as the default
' instance when needed, runs its termination routine once on disposal, and declares the controls
' it uses. The default-instance check in the constructor runs before InitializeComponent.
Imports RTBExVB

Partial Friend Class PeldevioDiab
    Inherits System.Windows.Forms.Form

	''' <summary>
	''' Declared with upper bound 15, so the array has 16 elements, indexes 0 through 15.
	''' </summary>
	Dim arrVekt(15) As String

	Dim ShiftKey As Boolean = False
	Dim FormLoad As Boolean = False
	Dim LabelRed As Boolean = False

	Dim frmHjelp As New frmHjelp

	Public Sub New()
		MyBase.New()
		' Each new instance adds another handler to the application-wide ThreadException event.
		AddHandler System.Windows.Forms.Application.ThreadException, AddressOf OnThreadException
		' The default instance is assigned only once; later instances leave it unchanged.
		If m_vb6FormDefInstance Is Nothing Then
			If m_InitializingDefInstance Then
				m_vb6FormDefInstance = Me
			Else
				' EntryPoint can be Nothing, for example when the assembly has no entry point, so
				' reading DeclaringType would throw; the empty Catch lets construction continue
				' without a default instance.
				Try
					'For the start-up form, the first instance created is the default instance.
					If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
						m_vb6FormDefInstance = Me
					End If
				Catch
				End Try
			End If
		End If
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		System.Windows.Forms.Application.EnableVisualStyles()
		System.Windows.Forms.Application.DoEvents()
	End Sub

    ''' <summary>
    ''' Disposing is False when called from the finalizer, so termination logic and component
    ''' disposal then run only on an explicit Dispose.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            ' A Static local in an instance method keeps its value per instance, so
            ' Form_Terminate_Renamed runs at most once even if Dispose(True) is called again.
            Static vbMustInit As Boolean
            If Not vbMustInit Then
                Form_Terminate_Renamed()
                vbMustInit = True
            End If
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base Dispose runs on every call, whichever branch was taken above.
        MyBase.Dispose(Disposing)
    End Sub

    ''' <summary>
    ''' Declaring the controls WithEvents lets event handlers bind to them with Handles clauses.
    ''' </summary>
    Public WithEvents picPrint As System.Windows.Forms.PictureBox
    Public WithEvents lstSkjema As System.Windows.Forms.ListBox
    Public WithEvents etxtEnter As System.Windows.Forms.TextBox
    Public WithEvents altList As System.Windows.Forms.ListBox
    Public WithEvents cmdPrint As System.Windows.Forms.Button
    Public WithEvents cmdAvbryt As System.Windows.Forms.Button
    Public WithEvents btnSave As System.Windows.Forms.Button
    Public WithEvents xlblUtfylt As System.Windows.Forms.TextBox
    Public WithEvents imaValnevik As System.Windows.Forms.PictureBox
    Public WithEvents tlblFodt As System.Windows.Forms.Label
    Public WithEvents tlblNavn As System.Windows.Forms.Label
    Public WithEvents xlblControl As AxMBActiveLink.AxActiveLink
    Public WithEvents lblX As AxMBActiveLink.AxActiveLink
    Public WithEvents chkX As System.Windows.Forms.CheckBox
    Public WithEvents xlblA As System.Windows.Forms.Label
    Public WithEvents picSamtykke As System.Windows.Forms.Panel
    Public WithEvents lblSamtykke As AxMBActiveLink.AxActiveLink
    Public WithEvents chkSamtykke As System.Windows.Forms.CheckBox
    Public WithEvents lblDiabType As AxMBActiveLink.AxActiveLink
    Public WithEvents chkDiabType As System.Windows.Forms.CheckBox
    Public WithEvents picDiabType As System.Windows.Forms.Panel
    Public WithEvents picDiagAar As System.Windows.Forms.Panel
    Public WithEvents txtDiagAar As System.Windows.Forms.TextBox
    Public WithEvents picKurs As System.Windows.Forms.Panel
    Public WithEvents lblKurs As AxMBActiveLink.AxActiveLink
    Public WithEvents chkKurs As System.Windows.Forms.CheckBox
    Public WithEvents picHoyde As System.Windows.Forms.Panel
    Public WithEvents txtHoyde As System.Windows.Forms.TextBox
    Public WithEvents picRisiko As System.Windows.Forms.Panel
    Public WithEvents txtRisiko As System.Windows.Forms.TextBox
    Public WithEvents xlblB As System.Windows.Forms.Label
    Public WithEvents picIndremed As System.Windows.Forms.Panel
    Public WithEvents lblIndremed As AxMBActiveLink.AxActiveLink
    Public WithEvents chkIndremed As System.Windows.Forms.CheckBox
    Public WithEvents picOye As System.Windows.Forms.Panel
    Public WithEvents lblOye As AxMBActiveLink.AxActiveLink
    Public WithEvents chkOye As System.Windows.Forms.CheckBox
    Public WithEvents picMosjon As System.Windows.Forms.Panel
    Public WithEvents lblMosjon As AxMBActiveLink.AxActiveLink
    Public WithEvents chkMosjon As System.Windows.Forms.CheckBox
    Public WithEvents picRoyk As System.Windows.Forms.Panel
    Public WithEvents lblRoyk As AxMBActiveLink.AxActiveLink
    Public WithEvents chkRoyk As System.Windows.Forms.CheckBox
End Class
