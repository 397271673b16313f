' A message form with a shared default instance. DefInstance creates and caches one form and
' builds a new one once the cached form has been disposed. The constructor records itself as the
' default only while DefInstance is creating it, or when its type is the entry point's declaring
' type. On load, the form and both labels get the same gray background and the form is centred on
' screen.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Friend Class frmMelding
	Inherits System.Windows.Forms.Form

	Private Shared m_vb6FormDefInstance As frmMelding
	Private Shared m_InitializingDefInstance As Boolean

	Public Sub New()
		MyBase.New()
		If m_vb6FormDefInstance Is Nothing Then
			' This flag is True only inside the DefInstance getter, so a form built there is
			' always taken as the default.
			If m_InitializingDefInstance Then
				m_vb6FormDefInstance = Me
			Else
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

	Public Shared Property DefInstance() As frmMelding
		Get
			If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
				m_InitializingDefInstance = True
				m_vb6FormDefInstance = New frmMelding()
				m_InitializingDefInstance = False
			End If
			DefInstance = m_vb6FormDefInstance
		End Get
		Set(ByVal Value As frmMelding)
			' Setting Nothing clears the cache, so the next Get builds a fresh form.
			m_vb6FormDefInstance = Value
		End Set
	End Property

	Private Sub frmMelding_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		BackColor = System.Drawing.ColorTranslator.FromOle(&HDDDDDD)
		lblOverskrift.BackColor = BackColor
		lblMelding.BackColor = BackColor
        CenterToScreen()
     End Sub
End Class
