' Detects unsaved edits on the form. It copies the current control values, plus fields on
' frmRosaInstance, into fixed positions of xML1. It then compares each position with the saved
' value at the same position in xML0. The index layout must match the layout used to fill xML0, so
' moving a control to another slot makes every comparison after it misleading. Some slots are left
' unwritten or written blank, and the loop jumps over those slots and over duplicated or optional
' ones.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Friend Class PeldevioDiab
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True when any compared position in xML1 differs from the saved value at the same
    ''' position in xML0 and either value is neither blank nor "?" (for dates, the new value).
    ''' </summary>
    Private Function SjekkFeltEndret() As Boolean
        'Sjekker om noen av feltene på skjemaet er endret
        Dim Endret As Boolean = False

        ' Slots are written by index up to 72, so xML1 must hold at least 73 elements.
        xML1.Initialize()

        Dim i As Integer = 0

        xML1(i) = lblSamtykke.Caption : i += 1

        xML1(i) = lblDiabType.Caption : i += 1

        xML1(i) = txtDiagAar.Text : i += 1

        xML1(i) = lblKurs.Caption : i += 1

        xML1(i) = txtHoyde.Text : i += 1
        ' Each group ends by setting i to its next fixed position (here 6, equal to i + 1). Adding
        ' a field inside a group therefore overwrites the first slot of the next group unless
        ' these numbers are updated too.
        xML1(i) = txtRisiko.Text : i = 6

        xML1(i) = txtBT.Text : i += 1
        xML1(i) = txtVekt.Text : i += 1
        xML1(i) = txtKMI.Text : i += 1
        xML1(i) = txtMidje.Text : i += 1
        xML1(i) = lblFotpuls.Caption : i += 1
        xML1(i) = lblVibra.Caption : i += 1
        xML1(i) = lblEgenktr.Caption : i += 1
        xML1(i) = lblRoyk.Caption : i += 1
        xML1(i) = lblMosjon.Caption : i += 1
        xML1(i) = lblOye.Caption : i += 1
        xML1(i) = lblIndremed.Caption : i = 17

        xML1(i) = lblForeldreBarn.Caption : i += 1
        xML1(i) = lblHjerteslekt.Caption : i += 1
        xML1(i) = lblEtnisk.Caption : i = 20

        xML1(i) = lblKost.Caption : i += 1
        xML1(i) = lblMet.Caption : i += 1
        xML1(i) = lblSU.Caption : i += 1
        xML1(i) = lblGlit.Caption : i += 1
        xML1(i) = lblGLP1.Caption : i += 1
        xML1(i) = lblAndreD.Caption : i += 1
        ' Position 26 is always blank, and the loop always skips it.
        xML1(i) = "" : i += 1
        xML1(i) = lblIns.Caption : i += 1
        xML1(i) = lblTromb.Caption : i += 1
        xML1(i) = lblWarfarin.Caption : i += 1
        xML1(i) = lblLipid.Caption : i += 1
        xML1(i) = lblACE.Caption : i += 1
        xML1(i) = lblAntallBT.Caption : i = 33

        xML1(i) = lblHjerte.Caption : i += 1
        xML1(i) = lblKoronarDebut.Caption : i += 1
        xML1(i) = lblAtrieflimmer.Caption : i += 1
        xML1(i) = lblHjerne.Caption : i += 1
        xML1(i) = lblHjerneslagDebut.Caption : i += 1
        xML1(i) = lblRetinopati.Caption : i += 1
        xML1(i) = lblLaser.Caption : i += 1
        xML1(i) = lblSyn.Caption : i += 1
        xML1(i) = lblNyrepat.Caption : i += 1
        ' Position 42 is left unwritten, and the comparison skips it.
        i += 1
        xML1(i) = lblSirkulasjon.Caption : i += 1
        xML1(i) = lblAmputasjon.Caption : i += 1
        xML1(i) = lblSaar.Caption : i += 1
        xML1(i) = lblHypoglyk.Caption : i = 47

        xML1(i) = txtM_HbA1c.Text : i += 1
        xML1(i) = txtM_KolRatio.Text : i += 1
        xML1(i) = txtM_LDL.Text : i += 1
        xML1(i) = txtM_Trigl.Text : i += 1
        xML1(i) = txtM_BT.Text : i += 1
        ' Jumping to 54 leaves position 53 unwritten, and the loop also skips 53.
        xML1(i) = txtM_Vekt.Text : i = 54

        xML1(i) = BekreftetO : i = 55

        xML1(i) = lblFkort.Caption : i += 1 'Fkort
        ' lblGLP1 is stored a second time here, after position 24. The loop always skips 24, so
        ' only this copy is compared, and chkFastMed can exclude this copy as well.
        xML1(i) = lblGLP1.Caption : i += 1 'GLP1
        xML1(i) = lblDPP4.Caption : i += 1 'DPP4
        xML1(i) = lblSGLT2.Caption : i += 1 'SGTL2-hemmere
        xML1(i) = lblInsulinAdm.Caption : i += 1
        xML1(i) = lblAmputasjonDebut.Caption : i += 1 'Amputasjon debut
        xML1(i) = lblFedme.Caption : i = 62

        ' Positions 62 and 63 are stored but never compared, because the loop jumps from 62
        ' straight to 64.
        xML1(i) = tlblBTdato.Text : i = 63
        xML1(i) = tlblVektDato.Text : i = 64

        'bivirkningsfortegnelse
        xML1(i) = frmRosaInstance.ComboBox1.Text : i = 65
        ' Positions 64 through 72 come from frmRosaInstance, so that instance must be set before
        ' this runs.
        xML1(i) = frmRosaInstance.ComboBox2.Text : i = 66
        xML1(i) = frmRosaInstance.ComboBox3.Text : i = 67
        xML1(i) = frmRosaInstance.TextBox1.Text : i = 68
        xML1(i) = frmRosaInstance.ComboBox4.Text : i = 69
        xML1(i) = frmRosaInstance.ComboBox5.Text : i = 70
        xML1(i) = frmRosaInstance.ComboBox0.Text : i = 71
        xML1(i) = frmRosaInstance.ComboBox6.Text : i = 72
        ' Resetting i to 0 has no effect on the loop, because the For statement assigns i itself.
        xML1(i) = frmRosaInstance.ComboBox7.Text : i = 0

        ' The bound comes from xML0, so only as many positions as the saved array holds are
        ' compared. Assigning i inside the body makes the loop continue from the new value, which
        ' is how slots are skipped.
        For i = 0 To xML0.Length - 1
            If chkFastMed.CheckState = CheckState.Checked Then
                ' With chkFastMed checked, reaching 20 jumps to 33, so the group from lblKost to
                ' lblAntallBT (20 to 32) is ignored. Likewise, jumping from 56 to 59 drops 56, 57
                ' and 58.
                If i = 20 Then i = 33
                If i = 56 Then i = 59
            End If
            'angi hvilke pos. som kan utelates ved sammenligning
            If i = 24 Then i = 25
            If i = 26 Then i = 27
            If i = 42 Then i = 43
            If i = 53 Then i = 54
            ' This single jump skips both 62 and 63.
            If i = 62 Then i = 64

            ' A blank or "?" value in a date field never counts as a change. Clearing any other
            ' field that had a saved value counts as a change.
            If xML1(i) <> xML0(i) Then
                ' Position 67 (TextBox1) lies inside this range but follows the non-date rule
                ' below.
                If i = 59 Or i = 60 Or i = 64 Or i = 65 Or i = 66 Or i = 68 Or i = 69 Or i = 70 Then 'samtlige dato-posisjoner
                    If Not (xML1(i) = "" Or xML1(i) = "?") Then Endret = True
                Else
                    ' For example, a saved "?" and a current "" differ as strings but both count
                    ' as empty, so no change is recorded. A saved "Ja" with a current "" does
                    ' count as a change.
                    If Not (xML1(i) = "" Or xML1(i) = "?") Or Not (xML0(i) = "" Or xML0(i) = "?") Then Endret = True
                End If
            End If
        Next

        ' Endret is never reset to False, so one differing position is enough, although the loop
        ' still runs to the end.
        Return Endret
    End Function

End Class
