' Event handlers on this form drive keyboard and mouse data entry through a shared pop-up choice
' list (altList) and a set of validated text boxes. Focusing a label records it in Sjekknavn,
' stores the label and its picture in the shared fields ctrControl and ctrPicture, and calls
' Prosess_AltList. Picking a list item by key or mouse writes a possibly shortened caption to
' AltListLbl and may open an entry box through Prosess_Enterboks. Text boxes set Tekstnavn on
' Enter, and on Leave they check and rewrite their text, then either continue with
' SjekkInnhold(10) or take focus back while ValueError is set. Handlers return at once while
' Historikk is true, and AltListActive, set while the mouse is over the list, stops label handlers
' from hiding the list.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form
	
    ''' <summary>
    ''' Hides the list only when this label is the one that opened it (ctrControl) and the mouse is
    ''' not over the list, because altList_MouseEnter sets AltListActive to True.
    ''' </summary>
    Private Sub lblLipid_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblLipid.MouseLeaveEvent
        If Historikk Then Exit Sub
        ' ctrControl is shared by every label, so the test goes by Name to check which label
        ' currently owns the list.
        If ctrControl.Name = "lblLipid" Then
            If AltListActive = False Then
                ' The extra parentheses pass the name as an expression, so a ByRef parameter in
                ' HideAltList cannot write back into ctrControl.Name.
                HideAltList((ctrControl.Name))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both shared fields must be set before Prosess_AltList runs, since it works from ctrPicture
    ''' and ctrControl rather than from arguments.
    ''' </summary>
    Private Sub lblLipid_AltList()
        If Historikk Then Exit Sub
        ctrPicture = picLipid
        ctrControl = lblLipid
        Prosess_AltList()
    End Sub

    ''' <summary>
    ''' Opening the list happens on focus, not on click. It is skipped while ValueError is set, so a
    ''' field with a rejected value elsewhere does not have a list opened over it.
    ''' </summary>
    Private Sub lblACE_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblACE.GotFocus
        If Historikk Or ValueError Then Exit Sub
        Sjekknavn = lblACE
        lblACE_AltList()
    End Sub
    Private Sub lblACE_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblACE.LostFocus
        If Historikk Or ValueError Then Exit Sub
        If ctrControl.Name = "lblACE" Then
            If AltListActive = False Then
                HideAltList((ctrControl.Name))
            End If
        End If
    End Sub
    ''' <summary>
    ''' A click only moves focus, and GotFocus then opens the list. Focus is not taken again while
    ''' this label is already active or the list is showing. sender.focus() is a late-bound call,
    ''' which Option Strict Off allows.
    ''' </summary>
    Private Sub lblACE_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblACE.ClickEvent
        If Me.ActiveControl.Name <> "lblACE" And altList.Visible = False Then
            sender.focus()
        End If
    End Sub
    Private Sub lblACE_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblACE.MouseLeaveEvent
        If Historikk Then Exit Sub
        If ctrControl.Name = "lblACE" Then
            If AltListActive = False Then
                HideAltList((ctrControl.Name))
            End If
        End If
    End Sub
    Private Sub lblACE_AltList()
        If Historikk Then Exit Sub
        ctrPicture = picACE
        ctrControl = lblACE
        Prosess_AltList()
    End Sub

    ''' <summary>
    ''' Same focus, leave and click pattern as lblACE, tied to picAntallBT.
    ''' </summary>
    Private Sub lblAntallBT_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAntallBT.GotFocus
        If Historikk Or ValueError Then Exit Sub
        Sjekknavn = lblAntallBT
        lblAntallBT_AltList()
    End Sub
    Private Sub lblAntallBT_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAntallBT.LostFocus
        If Historikk Or ValueError Then Exit Sub
        If ctrControl.Name = "lblAntallBT" Then
            If AltListActive = False Then
                HideAltList((ctrControl.Name))
            End If
        End If
    End Sub
    Private Sub lblAntallBT_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAntallBT.ClickEvent
        If Me.ActiveControl.Name <> "lblAntallBT" And altList.Visible = False Then
            sender.focus()
        End If
    End Sub
    Private Sub lblAntallBT_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblAntallBT.MouseLeaveEvent
        If Historikk Then Exit Sub
        If ctrControl.Name = "lblAntallBT" Then
            If AltListActive = False Then
                HideAltList((ctrControl.Name))
            End If
        End If
    End Sub
    Private Sub lblAntallBT_AltList()
        If Historikk Then Exit Sub
        ctrPicture = picAntallBT
        ctrControl = lblAntallBT
        Prosess_AltList()
    End Sub
    ''' <summary>
    ''' Escape returns before Handled is set, so that key is not consumed here. Every other key is
    ''' marked handled and goes through the choice logic below.
    ''' </summary>
    Private Sub AltList_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles altList.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Escape Then Exit Sub
        eventArgs.Handled = True
        ' lblX works as the "no label" value. AltList_MouseDown resets AltListLbl to lblX after a
        ' mouse pick, so a later key press does not write into the label again.
        If AltListLbl.Name <> "lblX" And AltListLbl.Name <> "" Then
            ' The caption from before this choice is kept in SavedCaption before it is
            ' overwritten.
            SavedCaption = AltListLbl.Caption
            If altList.SelectedIndex > -1 Then
                If KeyAscii = System.Windows.Forms.Keys.Enter Then
                    ' Long list entries are cut down to fit the label. "mikroalbuminuri" must
                    ' match exactly, and the others match on a substring, so an item containing
                    ' "type 1 (inkl" becomes just "type 1". Caption and ActiveCaption always end
                    ' up with the same text.
                    If altList.Items(altList.SelectedIndex) = "mikroalbuminuri" Then
                        AltListLbl.Caption = "mikroalb."
                        AltListLbl.ActiveCaption = AltListLbl.Caption
                    ElseIf InStr(altList.Items(altList.SelectedIndex), "type 1 (inkl") > 0 Then
                        AltListLbl.Caption = "type 1"
                        AltListLbl.ActiveCaption = AltListLbl.Caption
                    ElseIf InStr(altList.Items(altList.SelectedIndex), "annen (inkl") > 0 Then
                        AltListLbl.Caption = "annen"
                        AltListLbl.ActiveCaption = AltListLbl.Caption
                    ElseIf InStr(altList.Items(altList.SelectedIndex), "dagligrøyker (minst") > 0 Then
                        AltListLbl.Caption = "x-dagligrøyk"
                        AltListLbl.ActiveCaption = AltListLbl.Caption
                    ElseIf InStr(altList.Items(altList.SelectedIndex), "aldri røykt daglig") > 0 Then
                        AltListLbl.Caption = "aldri daglig"
                        AltListLbl.ActiveCaption = AltListLbl.Caption
                    Else
                        AltListLbl.Caption = altList.Items(altList.SelectedIndex)
                        AltListLbl.ActiveCaption = AltListLbl.Caption
                    End If
                    ' Follow-up fields depend on the shortened caption. For lblHjerte, "ja"
                    ' enables lblKoronarDebut and adds it to the tab order, and any other caption
                    ' disables it and takes it out. The next blocks do the same for their own
                    ' labels.
                    If ctrControl.Name = "lblHjerte" Then
                        If AltListLbl.Caption = "ja" Then
                            lblKoronarDebut.CtlEnabled = True : lblKoronarDebut.TabStop = True
                        Else
                            lblKoronarDebut.CtlEnabled = False : lblKoronarDebut.TabStop = False
                        End If
                    End If
                    If ctrControl.Name = "lblHjerne" Then
                        If AltListLbl.Caption = "ja" Then
                            lblHjerneslagDebut.CtlEnabled = True : lblHjerneslagDebut.TabStop = True
                        Else
                            lblHjerneslagDebut.CtlEnabled = False : lblHjerneslagDebut.TabStop = False
                        End If
                    End If
                    If ctrControl.Name = "lblRetinopati" Then
                        ' Only the exact caption "laserbeh." enables lblLaser.
                        If AltListLbl.Caption = "laserbeh." Then
                            lblLaser.CtlEnabled = True : lblLaser.TabStop = True
                        Else : lblLaser.CtlEnabled = False : lblLaser.TabStop = False

                        End If
                    End If

                    If ctrControl.Name = "lblAmputasjon" Then
                        ' This is a case-sensitive substring test, so any caption containing
                        ' "ankel" enables lblAmputasjonDebut.
                        If AltListLbl.Caption.Contains("ankel") Then
                            lblAmputasjonDebut.CtlEnabled = True : lblAmputasjonDebut.TabStop = True
                        Else
                            lblAmputasjonDebut.CtlEnabled = False : lblAmputasjonDebut.TabStop = False
                        End If
                    End If

                    If ctrControl.Name = "lblIns" Then
                        If AltListLbl.Caption = "ja" Then
                            lblInsulinAdm.CtlEnabled = True : lblInsulinAdm.TabStop = True
                        Else
                            lblInsulinAdm.CtlEnabled = False : lblInsulinAdm.TabStop = False

                        End If

                    End If

                End If

                ' These four items name a format or a count rather than a value, so choosing one
                ' opens the entry box for typing. The test sits outside the Enter check, so any
                ' key other than Escape reaches it while such an item is selected.
                If altList.Items(altList.SelectedIndex) = "mm/åå" Or altList.Items(altList.SelectedIndex) = "årstall (åååå)" Or altList.Items(altList.SelectedIndex) = "antall/uke" Or altList.Items(altList.SelectedIndex) = "antall siste år" Then
                    EnterBoks = True
                    Prosess_Enterboks()
                End If
            End If
        End If

        ' strActive stays empty when nothing is selected, and that case counts as a plain advance
        ' below.
        Dim strActive As String = ""
        If altList.SelectedIndex > -1 Then strActive = altList.Items(altList.SelectedIndex)

        Dim blnKost_Ja As Boolean = False
        ' The lblKost flags and strControl are captured before focus moves. Moving focus can run
        ' another label's GotFocus, which overwrites ctrControl.
        If ctrControl.Name = "lblKost" And strActive = "ja" Then blnKost_Ja = True
        Dim blnKost_Nei As Boolean = False
        If ctrControl.Name = "lblKost" And strActive = "nei" Then blnKost_Nei = True

        Dim strControl As String = ctrControl.Name
        ' On Enter, a format item keeps focus so the entry box can take input. Any other item, or
        ' no selection, moves forward through the tab order, wrapping at the end.
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            If strActive <> "" Then
                If strActive = "mm/åå" Or strActive = "årstall (åååå)" Or strActive = "antall/uke" Or strActive = "antall siste år" Then
                Else
                    Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
                    eventArgs.Handled = True
                End If
            Else
                Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
                eventArgs.Handled = True
            End If
        End If
        ' These jumps run after SelectNextControl and override its target. For lblKost, "ja" skips
        ' ahead to lblTromb, while "nei" puts the medication labels back in the tab order and
        ' starts at lblMet.
        If blnKost_Ja = True Then
            lblTromb.Focus()
        End If
        If blnKost_Nei = True Then
            lblMet.TabStop = True
            lblSU.TabStop = True
            lblGlit.TabStop = True
            lblGLP1.TabStop = True
            lblDPP4.TabStop = True
            lblSGLT2.TabStop = True
            lblIns.TabStop = True
            lblAndreD.TabStop = True
            lblMet.Focus()
        End If
        ' Fixed next fields: after lblDiabType focus goes to txtDiagAar, after lblKurs to
        ' txtHoyde, and after lblFedme to txtM_HbA1c.
        If strControl = "lblDiabType" Then
            txtDiagAar.Focus()
        End If

        If strControl = "lblKurs" Then
            txtHoyde.Focus()
        End If

        If strControl = "lblFedme" Then
            txtM_HbA1c.Focus()
        End If

        If strControl = "lblEtnisk" Then
            ' With chkFastMed checked, the lblKost block is skipped and entry goes on at
            ' lblHjerte.
            ' The move above (altList_Leave focuses the form's new active control) may already have
            ' opened that field's list: a second activation of the same label would close it.
            CurrentControl = lblX
            If chkFastMed.CheckState = CheckState.Checked Then
                lblHjerte.Focus()
            Else
                lblKost.Focus()
            End If
        End If

    End Sub

    Private Sub AltList_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles altList.MouseDown
        Dim Button As Short = CShort(eventArgs.Button \ &H100000)
        Dim Shift As Short = (System.Windows.Forms.Control.ModifierKeys \ &H10000)
        Dim mX As Single = eventArgs.X
        Dim mY As Single = eventArgs.Y

        ' With no selected item there is nothing to apply, which is the case when the pointer is
        ' below the last entry.
        If altList.SelectedIndex < 0 Then Exit Sub
        ' Applies the same caption shortening and entry-box check as AltList_KeyPress, without the
        ' key-specific focus moves.
        SavedCaption = AltListLbl.Caption
        If altList.Items(altList.SelectedIndex) = "mikroalbuminuri" Then
            AltListLbl.Caption = "mikroalb."
            AltListLbl.ActiveCaption = AltListLbl.Caption
        ElseIf InStr(altList.Items(altList.SelectedIndex), "type 1 (inkl") > 0 Then
            AltListLbl.Caption = "type 1"
            AltListLbl.ActiveCaption = AltListLbl.Caption
        ElseIf InStr(altList.Items(altList.SelectedIndex), "annen (inkl") > 0 Then
            AltListLbl.Caption = "annen"
            AltListLbl.ActiveCaption = AltListLbl.Caption
        ElseIf InStr(altList.Items(altList.SelectedIndex), "dagligrøyker (minst") > 0 Then
            AltListLbl.Caption = "x-dagligrøyk"
            AltListLbl.ActiveCaption = AltListLbl.Caption
        ElseIf InStr(altList.Items(altList.SelectedIndex), "aldri røykt daglig") > 0 Then
            AltListLbl.Caption = "aldri daglig"
            AltListLbl.ActiveCaption = AltListLbl.Caption
        Else
            AltListLbl.Caption = altList.Items(altList.SelectedIndex)
            AltListLbl.ActiveCaption = AltListLbl.Caption
        End If
        If altList.Items(altList.SelectedIndex) = "mm/åå" Or altList.Items(altList.SelectedIndex) = "årstall (åååå)" Or altList.Items(altList.SelectedIndex) = "antall/uke" Or altList.Items(altList.SelectedIndex) = "antall siste år" Then
            EnterBoks = True
            Prosess_Enterboks()
        End If
        altList.TabIndex = altList.TabIndex - 1
        ' After a mouse pick the list is closed and AltListLbl goes back to lblX. That makes the
        ' guard at the top of AltList_KeyPress skip later key presses until a label opens the list
        ' again.
        AltListActive = False
        HideAltList("AltList_MouseDown")
        AltListLbl = lblX
    End Sub
    ''' <summary>
    ''' While this flag is True, the label MouseLeave and LostFocus handlers leave the list open.
    ''' </summary>
    Private Sub altList_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles altList.MouseEnter
        AltListActive = True
    End Sub
    ''' <summary>
    ''' Moving the mouse off the list closes it, and Tekstnavn returns to txtKMI, the same as in
    ''' altList_Leave.
    ''' </summary>
    Private Sub altList_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles altList.MouseLeave
        Tekstnavn = txtKMI
        AltListActive = False
        HideAltList("AltList_MouseLeave")
    End Sub
    Private Sub altList_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles altList.MouseMove
        ' The selection follows the pointer. IndexFromPoint returns ListBox.NoMatches (-1) over
        ' empty space below the items, which clears the selection.
        altList.SelectedIndex = altList.IndexFromPoint(e.X, e.Y)
    End Sub

    ''' <summary>
    ''' Leaving the list continues with the same SjekkInnhold(10) step that text boxes use after an
    ''' accepted value.
    ''' </summary>
    Private Sub altList_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles altList.Leave
        Tekstnavn = txtKMI
        AltListActive = False
        SjekkInnhold(10)
    End Sub

    ''' <summary>
    ''' Enter moves to the next tab stop instead of being typed into the box.
    ''' </summary>
    Private Sub etxtEnter_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles etxtEnter.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            eventArgs.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' DoEvents lets pending window messages run, then the thread waits dblDelay milliseconds
    ''' before the value is checked.
    ''' </summary>
    Private Sub etxtEnter_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles etxtEnter.Leave
        Tekstnavn = etxtEnter
        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(CInt(dblDelay))
        ' A passing check clears ValueError and hides the entry box. A failing check leaves
        ' ValueError as it stands, and that value decides below whether to continue or to refocus
        ' and select the text for retyping.
        Dim blnReturn As Boolean = LovlighetskontrollOK("")
        If blnReturn = True Then
            ValueError = False
            HideEnterBox("Leave")
        End If
        If ValueError = False Then
            SjekkInnhold(10)
        Else
            Tekstnavn.Focus()
            Tekstnavn.SelectAll()
        End If
    End Sub
    ''' <summary>
    ''' Each text box Enter handler closes any open list, makes the box the current Tekstnavn, gives
    ''' it the highlight colour (an OLE BGR value) and selects its text so typing replaces it.
    ''' </summary>
    Private Sub txtDiagAar_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtDiagAar.Enter
        HideAltList((ctrControl.Name))
        Tekstnavn = txtDiagAar
        Tekstnavn.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        Tekstnavn.Focus()
        Tekstnavn.SelectAll()
    End Sub
    ''' <summary>
    ''' SjekkAar gets the trimmed text and the four-digit year of mFDato. A result of "" or "Error"
    ''' leaves both the text and ValueError unchanged, and any other result replaces the text and
    ''' clears ValueError.
    ''' </summary>
    Private Sub txtDiagAar_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtDiagAar.Leave
        Tekstnavn = txtDiagAar
        Dim strTmp As String = SjekkAar((Tekstnavn.Text.Trim), mFDato.ToString("yyyy"))
        If strTmp <> "" And strTmp <> "Error" Then
            Tekstnavn.Text = strTmp : ValueError = False
        End If
        ' A still-set ValueError keeps the user in this box. Otherwise entry continues through
        ' SjekkInnhold(10).
        If ValueError = False Then
            SjekkInnhold(10)
        Else
            Tekstnavn.Focus()
        End If
    End Sub

    Private Sub txtDiagAar_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtDiagAar.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub

    Private Sub txtHoyde_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtHoyde.Enter
        HideAltList((ctrControl.Name))
        Tekstnavn = txtHoyde
        Tekstnavn.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        Tekstnavn.Focus()
        Tekstnavn.SelectAll()
    End Sub
    ''' <summary>
    ''' Height is handled like the year field. SetGridBMI runs only after an accepted value has been
    ''' written back into the box.
    ''' </summary>
    Private Sub txtHoyde_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtHoyde.Leave
        Tekstnavn = txtHoyde
        Dim strTmp As String = SjekkHoyde((Tekstnavn.Text.Trim))
        If strTmp <> "" And strTmp <> "Error" Then
            Tekstnavn.Text = strTmp : ValueError = False
            SetGridBMI()
        End If
        If ValueError = False Then
            SjekkInnhold(10)
        Else
            Tekstnavn.Focus()
        End If

    End Sub
    Private Sub txtHoyde_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtHoyde.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub

    Private Sub txtVekt_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtVekt.Enter
        HideAltList((ctrControl.Name))
        Tekstnavn = txtVekt
        Tekstnavn.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        Tekstnavn.Focus()
        Tekstnavn.SelectAll()
    End Sub
    ''' <summary>
    ''' Weight follows the same steps as height, including the SetGridBMI call after an accepted
    ''' value.
    ''' </summary>
    Private Sub txtVekt_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtVekt.Leave
        Tekstnavn = txtVekt
        Dim strTmp As String = SjekkVekt((Tekstnavn.Text.Trim))
        If strTmp <> "" And strTmp <> "Error" Then
            Tekstnavn.Text = strTmp : ValueError = False
            SetGridBMI()

        End If
        If ValueError = False Then
            SjekkInnhold(10)
        Else
            Tekstnavn.Focus()
        End If
    End Sub
    Private Sub txtVekt_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtVekt.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub
    Private Sub txtBT_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtBT.Enter
        HideAltList((ctrControl.Name))
        Tekstnavn = txtBT
        Tekstnavn.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        Tekstnavn.Focus()
        Tekstnavn.SelectAll()
    End Sub
    ''' <summary>
    ''' Both blood-pressure numbers are zeroed first, so an empty or rejected reading leaves them at
    ''' 0. After an accepted reading they are filled from SystNum and DiasNum. ValueError is not
    ''' reset here.
    ''' </summary>
    Private Sub txtBT_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtBT.Leave
        Tekstnavn = txtBT
        KtrSystBT = 0
        KtrDiasBT = 0
        Dim strTmp As String = sjekkBlodtrykk(Tekstnavn.Text.Trim)
        If strTmp <> "" And strTmp <> "Error" Then
            Tekstnavn.Text = strTmp
            KtrSystBT = SystNum
            KtrDiasBT = DiasNum
        End If
        If ValueError = False Then
            SjekkInnhold(10)
        Else
            Tekstnavn.Focus()
        End If
    End Sub

    Private Sub txtBT_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtBT.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub

    Private Sub txtMidje_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMidje.Enter
        HideAltList((ctrControl.Name))
        Tekstnavn = txtMidje
        Tekstnavn.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        Tekstnavn.Focus()
        Tekstnavn.SelectAll()
    End Sub
    ''' <summary>
    ''' Waist follows the same check, rewrite and continue-or-refocus steps as the year field, using
    ''' SjekkMidje.
    ''' </summary>
    Private Sub txtMidje_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtMidje.Leave
        Tekstnavn = txtMidje
        Dim strTmp As String = SjekkMidje((Tekstnavn.Text.Trim))
        If strTmp <> "" And strTmp <> "Error" Then
            Tekstnavn.Text = strTmp : ValueError = False
        End If

        If ValueError = False Then
            SjekkInnhold(10)
        Else
            Tekstnavn.Focus()
        End If

    End Sub
    Private Sub txtMidje_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtMidje.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub
    Private Sub txtM_HbA1c_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_HbA1c.Enter
        HideAltList((ctrControl.Name))
        Tekstnavn = txtM_HbA1c
        Tekstnavn.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        Tekstnavn.Focus()
        Tekstnavn.SelectAll()
    End Sub

    ''' <summary>
    ''' Unlike the other fields, an empty box simply returns, so neither a message nor
    ''' SjekkInnhold(10) runs.
    ''' </summary>
    Private Sub txtM_HbA1c_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_HbA1c.Leave
        Tekstnavn = txtM_HbA1c
        Dim sngTmp As Double
        With Tekstnavn
            If Trim(.Text) = "" Then Exit Sub
            ' SettKomma runs before IsNumeric so that the text it leaves is what gets tested and
            ' converted.
            SettKomma()
            If IsNumeric(.Text) Then
                sngTmp = CDbl(.Text)
                ' The accepted range is 20 to 200 inclusive. An input of 7 shows the message and
                ' returns focus, while 53 passes and is rewritten as "53.0" by the "##0.0" format.
                If sngTmp < 20 Or sngTmp > 200 Then
                    MsgBox("Urimelig mål for HbA1c i mmol/mol!", MsgBoxStyle.Exclamation, "MELDING")
                    Tekstnavn.Focus()
                    Exit Sub
                End If
            Else
                MsgBox("Kun tall og komma er tillatt i feltet!", MsgBoxStyle.Exclamation, "MELDING")
                Tekstnavn.Focus()
                Exit Sub
            End If
            .Text = Format(sngTmp, "##0.0")
        End With
        ' JusterTekst and SjekkInnhold(10) run only after a value has passed both the numeric test
        ' and the range test.
        JusterTekst()
        SjekkInnhold(10)
    End Sub

    Private Sub txtM_HbA1c_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtM_HbA1c.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The cholesterol-ratio box gets the same Enter treatment as the other text boxes.
    ''' </summary>
    Private Sub txtM_KolRatio_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_KolRatio.Enter
        HideAltList((ctrControl.Name))
        Tekstnavn = txtM_KolRatio
        Tekstnavn.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        Tekstnavn.Focus()
        Tekstnavn.SelectAll()
    End Sub

End Class
