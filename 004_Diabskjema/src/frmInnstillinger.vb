' Lets the user switch off autotriggering at three scopes: this machine through an ini value, the
' signed-in doctor through a database setting for LegeSign, and the current patient through a
' database setting keyed by mPasID. The Load handler reads each stored value and sets the matching
' checkbox, then sets Loaded. The CheckedChanged handlers return early until Loaded is True, so
' filling the boxes during load writes nothing back. After that, each click stores or removes its
' setting at once.
Option Strict Off
Option Explicit On


Imports VB = Microsoft.VisualBasic
Public Class frmInnstillinger
    ''' <summary>
    ''' Stays False while Load sets the checkboxes, which keeps the change handlers from writing
    ''' settings that were just read.
    ''' </summary>
    Dim Loaded As Boolean = False

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        System.Windows.Forms.Application.EnableVisualStyles()

        System.Windows.Forms.Application.DoEvents()
    End Sub

	
	
	Private Sub frmInnstillinger_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim strVerdi As String
        CenterToParent()
        'Dette burde ikke være nødvendig, bra som kontroll
        strVerdi = LesIniFile(DormelixIniPath, "VALNEVIK", "AutotriggerThisMachine")
        ' Only the exact string "0" counts as switched off; any other returned value leaves the
        ' box unchecked.
        If strVerdi = "0" Then
            chkNoAutotriggerThisMachine.CheckState = System.Windows.Forms.CheckState.Checked
        Else
            chkNoAutotriggerThisMachine.CheckState = System.Windows.Forms.CheckState.Unchecked
        End If
        chkNoAutotriggerThisUser.Checked = False
        ' A stored "0" for LegeSign means this user has their own off-setting; any other value
        ' leaves the box unchecked.
        strVerdi = HentDbInnstilling(LegeSign, 0, "AutoTrigger", 0)
        If strVerdi = "0" Then  'Autotrigging er styrt av 'brukeren", dvs det ligger et egetdefinert autotrigger 0 for LegeSign
            chkNoAutotriggerThisUser.CheckState = System.Windows.Forms.CheckState.Checked
        End If

        chkNoAutotriggerThisPatient.Checked = False
        strVerdi = HentDbInnstilling("*", mPasID, "AutoTriggerPas", 0)
        If strVerdi = "0" Then  'Autotrigging for denne pasienten  er satt av
            chkNoAutotriggerThisPatient.CheckState = System.Windows.Forms.CheckState.Checked
        End If

        Loaded = True
    End Sub

    Private Sub chkAutotriggerThisUser_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkNoAutotriggerThisUser.CheckedChanged
        If Not Loaded Then Exit Sub
        If chkNoAutotriggerThisUser.CheckState = System.Windows.Forms.CheckState.Checked Then
            ' Checking stores "0", while unchecking deletes the row instead of writing another
            ' value, so no user-level setting is left.
            SkrivDbInnstilling(LegeSign, 0, "AutoTrigger", 0, "0", "NULL")
        Else
            SlettDbInnstilling(LegeSign, 0, "AutoTrigger")
        End If
    End Sub

    Private Sub chkAutotriggerThisMachine_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkNoAutotriggerThisMachine.CheckedChanged
        If Not Loaded Then Exit Sub

        If chkNoAutotriggerThisMachine.CheckState = System.Windows.Forms.CheckState.Checked Then
            ' Unlike the database settings, unchecking writes "1" to the ini key rather than
            ' removing it.
            SkrivIniFile(DormelixIniPath, "VALNEVIK", "AutotriggerThisMachine", "0")
        Else
            SkrivIniFile(DormelixIniPath, "VALNEVIK", "AutotriggerThisMachine", "1")
        End If
    End Sub

    Private Sub Button1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Button1.Click
        Close()
    End Sub

    Private Sub chkNoAutotriggerThisPatient_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkNoAutotriggerThisPatient.CheckedChanged
        If Not Loaded Then Exit Sub

        If chkNoAutotriggerThisPatient.CheckState = System.Windows.Forms.CheckState.Checked Then
            SkrivDbInnstilling("NULL", mPasID, "AutoTriggerPas", 0, "0", "NULL")
        Else
            SlettDbInnstilling("NULL", mPasID, "AutoTriggerPas")
        End If
    End Sub
End Class
