' Handles the diabetes form's side controls: printing the consent text, browsing earlier forms
' through a history combo box, saving checkbox settings, copying the note to the clipboard, and
' checking values typed into the shared entry box. The print handlers form one cycle: a link click
' loads the rich text, BeginPrint resets a shared character index, PrintPage moves it forward page
' by page, and EndPrint releases the control's cache. The field named by ctrControl drives both
' the range check and the highlighting; SetGreen and ResetGreen share one list of checkbox fields.
' Most handlers do nothing until the form has finished loading.
Option Strict Off
Option Explicit On

Imports System.Drawing.Printing

Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form
	
	Private Sub cmdStartSkjema_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		
	End Sub

	
	Private Sub LinkLblByttBilde_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
		
	End Sub
	
	Private Sub LinkLblSamtykke_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLblSamtykke.LinkClicked
		
		' Print Info og samtykke
		
		Dim dialogResult As System.Windows.Forms.DialogResult
		
		Try
			
			' The file must be loaded before Print is called, because the PrintPage handler reads
			' RichTextBoxEx1 directly for its text and length.
			RichTextBoxEx1.LoadFile(Application.StartupPath & "\Tekster\DR_InfoSamtykke.rtf")
			
			PrintDialog1.Document = PrintDocument2
			
			dialogResult = PrintDialog1.ShowDialog
			If dialogResult = Windows.Forms.DialogResult.OK Then
				' Printers that support duplex are forced to one-sided output; printers without
				' duplex keep their default settings.
				If PrintDialog1.PrinterSettings.CanDuplex Then
					PrintDialog1.PrinterSettings.Duplex = Printing.Duplex.Simplex
				End If
				PrintDocument2.Print()
			End If
			
		Catch ex As System.Exception
			' Any failure, such as a missing text file or a printer error, is shown as a message
			' box instead of being thrown.
			MsgBox(ex.ToString, MsgBoxStyle.Exclamation, "VALNEVIK diabetesskjema")
		End Try
		
	End Sub

	Private Sub PrintDocument2_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocument2.BeginPrint
		' Start at the beginning of the text
		m_nFirstCharOnPage = 0
	End Sub
	''' <summary>
	''' FormatRange returns the index of the first character it could not fit on this page, which
	''' becomes the start of the next page. Example: with 5000 characters and 2000 fitting per page,
	''' the index runs 0 → 2000 → 4000 → 5000, giving three pages.
	''' </summary>
	Private Sub PrintDocument2_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument2.PrintPage
		' Print as many characters of the text as will fit on the page.
		m_nFirstCharOnPage = RichTextBoxEx1.FormatRange(False, e, m_nFirstCharOnPage, RichTextBoxEx1.TextLength)
		
		
		If m_nFirstCharOnPage < RichTextBoxEx1.TextLength Then
			' Keep printing pages until the end of the RichTextBox
			e.HasMorePages = True
		Else
			e.HasMorePages = False
		End If
	End Sub
	Private Sub PrintDocument2_EndPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocument2.EndPrint
		' Allow the RichTextBoxEx control to release cached information.
		RichTextBoxEx1.FormatRangeDone()
	End Sub

	
	Private Sub LinkLblSamtykke_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkLblSamtykke.GotFocus
		' Only clears the alternative list when the consent field is the current control, so focus
		' moving onto the link from any other field changes nothing.
		If ctrControl.Name = "lblSamtykke" Then
			HideAltList("LinkLblSamtykke")
		End If
	End Sub


	
	Private Sub btnBekreft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBekreft.Click
		' Marks the form as confirmed and hides the prompt and button, so confirmation is a
		' one-way step until something else shows them again.
		BekreftetO = 1
		lblBekreft.Visible = False
		btnBekreft.Visible = False
	End Sub

	
	Private Sub cmbHistorikk_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbHistorikk.SelectedIndexChanged
		
		' Outside history mode, the highlight is cleared and field changes are checked before
		' another entry loads. Index 0 exits here, so restoring today's form only runs when
		' Historikk is already set.
		If Not Historikk Then
			ResetGreen()
			If cmbHistorikk.SelectedIndex > 0 Then
				If Not Skjemaskifte Then
					SjekkFeltEndret()
				End If
			Else
				Exit Sub
			End If
		End If
		
		
		If cmbHistorikk.SelectedIndex > 0 Then
			lblHistorikk.Visible = True
			Dim HistorikkData As Object = cmbHistorikk.Items(cmbHistorikk.SelectedIndex)
			' Only entries exactly 19 characters long are loaded: four characters from index 7,
			' two from 16 and two from 13 are joined with slashes into the date key passed to
			' LastHistorikkData. Other entries show the history label but load nothing.
			If HistorikkData.length = 19 Then
				' Dato
				HistorikkData = HistorikkData.substring(7, 4) & "/" & HistorikkData.substring(16, 2) & "/" & HistorikkData.substring(13, 2)
				
				
				' last historikkdata
				Call LastHistorikkData(HistorikkData, "S")
				
			End If
		Else
			' gjenopprett dagens skjema
			Call GjenopprettDagensSkjema()
		End If
		
		' Content is re-checked after each switch unless a form change is already in progress.
		If Not Skjemaskifte Then
			Call SjekkInnhold(10)
		End If

	End Sub

	
	Private Sub linkInnstillinger_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles linkInnstillinger.LinkClicked
		' instillinger
		Dim Innst As System.Windows.Forms.Form = New frmInnstillinger
		
		' TopMost plus ShowDialog keeps the settings window in front and blocks this form until it
		' closes.
		Innst.TopMost = True
		Innst.ShowDialog()
	End Sub

	
	Private Sub chkFastMed_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFastMed.Enter
		HideAltList("chkFastMed")
	End Sub

	Private Sub chkFastMed_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFastMed.CheckedChanged
		
		' The handler reacts only when LoadedForms is above zero; otherwise the checkbox changes
		' state without touching medicines or stored settings.
		If LoadedForms > 0 Then
			Me.Cursor = Cursors.WaitCursor
			
			If chkFastMed.CheckState = CheckState.Checked Then
				
				Call AutoFasteMedisiner()
				
				' The setting is stored under the signed-in doctor and the patient ID with
				' apostrophes removed, as "1" when checked and "0" when unchecked.
				Call SkrivDbInnstilling(LegeSign, mPasID.ToString.Replace("'", ""), "AutoFastMed", 0, "1", "NULL")
			Else
				
				Call GjenopprettMedisiner()
				
				Call SkrivDbInnstilling(LegeSign, mPasID.ToString.Replace("'", ""), "AutoFastMed", 0, "0", "NULL")
				
			End If
			' Content is re-checked after the medicine list has been filled or restored.
			SjekkInnhold(10)
			
			Me.Cursor = Cursors.Default
		End If
	End Sub

	Private Sub chkFerdig_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFerdig.CheckedChanged
		Dim år As String = Now.Date.ToString("yyyy")
		If LoadedForms > 0 Then
			Me.Cursor = Cursors.WaitCursor
			' The earlier "Ferdig" entry for this patient is removed first. Unchecking therefore
			' leaves no entry, and checking writes a fresh one holding the current year and
			' today's date in yyyy/MM/dd form.
			SlettDbInnstilling("*", mPasID.ToString.Replace("'", ""), "Ferdig")
			If chkFerdig.CheckState = CheckState.Checked Then
				SkrivDbInnstilling("*", mPasID.ToString.Replace("'", ""), "Ferdig", 0, år.ToString, Now.ToString("yyyy/MM/dd"))
			End If
			
			Me.Cursor = Cursors.Default
		End If
	End Sub

	Private Sub LinkKopier_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkKopier.LinkClicked
		
		Dim Tekst As String
		
		Tekst = LagNotat("PeldevioDiab")
		
		' The agreement text is added under its own heading only when it is not empty.
		If Avtale <> "" Then
			Tekst = Tekst & vbCrLf & "Avtale med pasienten:" & vbCrLf & Avtale
		End If
		
		' Nothing is copied when the note is blank or only whitespace. Passing True keeps the text
		' on the clipboard after the program exits.
		If Trim(Tekst) <> "" Then
			Try
				Clipboard.SetDataObject(Tekst, True)
			Catch
				' Forårsaket av tom utklippstavle?
			End Try
		End If
		
	End Sub
	
	
	
	
	''' <summary>
	''' Returns False straight away unless the entry box belongs to the current control. FeltOK
	''' carries the result: "Error" rejects the value, an empty string accepts it without changing
	''' the caption, and any other text becomes the field's new caption.
	''' </summary>
	Private Function LovlighetskontrollOK(ByVal ControlEvent As String) As Boolean
		
		Dim FeltOK As String
		
		If EnterBoxLbl.Name = ctrControl.Name Then
			FeltOK = SjekkTekstboksVerdi(LostFocusControl)
			If FeltOK = "Error" Then
				LovlighetskontrollOK = False
				Exit Function
			End If
			If Tekstnavn.Name = "etxtEnter" Then
				' Captions named lblX or with an empty name skip all checks and are accepted at
				' the end of the function.
				If LostFocusControl.Name <> "lblX" And LostFocusControl.Name <> "" Then
					If LostFocusControl.Name = "lblMosjon" Then
						'6 Mosjon min pr uke
						If FeltOK <> "Error" Then
							If FeltOK <> "" Then
								FeltOK = FeltOK & " pr. uke"
							Else
								' When the input is empty and the caption does not yet hold a "pr.
								' uke" value, the entry box is hidden and the caption is reset to
								' "?".
								If InStr(LostFocusControl.Caption, "pr. uke") = 0 Then
									Tekstnavn.Visible = False
									LostFocusControl.Caption = "?"
									LostFocusControl.ActiveCaption = "?"
								End If
							End If
						End If
					ElseIf LostFocusControl.Name = "lblEgenktr" Then 
						'8 Stort forbruk egenkontroll
						If FeltOK <> "Error" Then
							If FeltOK <> "" Then
								FeltOK = FeltOK & " pr. uke"
							Else
								If InStr(LostFocusControl.Caption, "pr. uke") = 0 Then
									Tekstnavn.Visible = False
									LostFocusControl.Caption = "?"
									LostFocusControl.ActiveCaption = "?"
								End If
							End If
						End If
					ElseIf LostFocusControl.Name = "lblHypoglyk" Then 
						'9 Alvorlige hypoglykemi siste året
						FeltOK = SjekkAntall(Tekstnavn.Text, LostFocusControl)
						If FeltOK <> "Error" Then
							If FeltOK <> "" Then
								FeltOK = FeltOK & " x siste år"
							Else
								If InStr(LostFocusControl.Caption, "x siste år") = 0 Then
									Tekstnavn.Visible = False
									LostFocusControl.Caption = "?"
									LostFocusControl.ActiveCaption = "?"
								End If
							End If
						End If
					ElseIf LostFocusControl.Name = "lblKoronarDebut" Or LostFocusControl.Name = "lblHjerneslagDebut" Or LostFocusControl.Name = "lblLaser" Or LostFocusControl.Name = "lblAmputasjonDebut" Then 
						' Year fields are checked against the patient's birth year taken from
						' mFDato. An empty result on a caption still showing the "(åååå)" prompt
						' resets it to "?".
						FeltOK = SjekkAar(Tekstnavn.Text.Trim, mFDato.ToString("yyyy"))
						If FeltOK = "" And InStr(LostFocusControl.Caption, "(åååå)") > 0 Then
							Tekstnavn.Visible = False
							LostFocusControl.Caption = "?"
							LostFocusControl.ActiveCaption = "?"
						End If
					Else
						' The driving licence field uses its own date-format check; every other
						' field falls through to the general date check.
						If LostFocusControl.Name = "lblFkort" Then
							FeltOK = SjekkDatoFormat((Tekstnavn.Text))
						Else
							FeltOK = SjekkDato((Tekstnavn.Text))
						End If
					End If
					' A valid non-empty value becomes both the normal and the active caption, so
					' the field shows it in either state.
					If FeltOK <> "" And FeltOK <> "Error" Then
						LostFocusControl.Caption = FeltOK
						LostFocusControl.ActiveCaption = FeltOK
						ValueError = False
						LovlighetskontrollOK = True
						Exit Function
					ElseIf FeltOK = "" Then 
						ValueError = False
						LovlighetskontrollOK = True
						Exit Function
					ElseIf FeltOK = "Error" Then 
						ValueError = True
						Tekstnavn.Focus()
						LovlighetskontrollOK = False
						Exit Function
					End If
				End If
			Else
				' Entry boxes other than etxtEnter are accepted without any check.
				ValueError = False
				LovlighetskontrollOK = True
				Exit Function
			End If
			LovlighetskontrollOK = True
		Else
			LovlighetskontrollOK = False
		End If
	End Function
	
	''' <summary>
	''' ResetGreen runs first, so only one checkbox is highlighted at a time. The highlight colour
	''' goes on the current control and on the checkbox whose name matches its label with "lbl"
	''' replaced by "chk". Any exception is swallowed.
	''' </summary>
	Private Sub SetGreen()
		
		Try
			ResetGreen()
			ctrControl.CtlBackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			ctrControl.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			
			If ctrControl.Name = "lblSamtykke" Then
				chkSamtykke.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblDiabType" Then
				chkDiabType.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblKurs" Then
				chkKurs.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblFotpuls" Then
				chkFotpuls.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblVibra" Then
				chkVibra.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblHypoglyk" Then
				chkHypoglyk.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblEgenktr" Then
				chkEgenktr.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblRoyk" Then
				chkRoyk.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblMosjon" Then
				chkMosjon.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblOye" Then
				chkOye.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblIndremed" Then
				chkIndremed.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblForeldreBarn" Then
				chkForeldreBarn.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblHjerteslekt" Then
				chkHjerteslekt.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblEtnisk" Then
				chkEtnisk.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblFkort" Then
				chkFkort.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblKost" Then
				chkKost.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblMet" Then
				chkMet.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblSU" Then
				chkSU.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblGlit" Then
				chkGlit.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			
			If ctrControl.Name = "lblGLP1" Then
				chkGLP1.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			
			If ctrControl.Name = "lblDPP4" Then
				chkDPP4.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			
			If ctrControl.Name = "lblSGLT2" Then
				chkSGLT2.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			
			If ctrControl.Name = "lblAndreD" Then
				chkAndreD.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			
			If ctrControl.Name = "lblIns" Then
				chkIns.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblInsulinAdm" Then
				chkInsulinAdm.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblTromb" Then
				chkTromb.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblWarfarin" Then
				chkWarfarin.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblLipid" Then
				chkLipid.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblACE" Then
				chkACE.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblAntallBT" Then
				chkAntallBT.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblHjerte" Then
				chkHjerte.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblKoronarDebut" Then
				chkKoronarDebut.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblAtrieflimmer" Then
				chkAtrieflimmer.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblHjerne" Then
				chkHjerne.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblHjerneslagDebut" Then
				chkHjerneslagDebut.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblRetinopati" Then
				chkRetinopati.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblLaser" Then
				chkLaser.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblSyn" Then
				chkSyn.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblNyrepat" Then
				chkNyrepat.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblSirkulasjon" Then
				chkSirkulasjon.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblAmputasjon" Then
				chkAmputasjon.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblAmputasjonDebut" Then
				chkAmputasjonDebut.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblSaar" Then
				chkSaar.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			If ctrControl.Name = "lblFedme" Then
				chkFedme.BackColor = System.Drawing.ColorTranslator.FromOle(11206570)
			End If
			
		Catch ex As System.Exception
		End Try
	End Sub
	
	Private Sub ResetGreen()
		
		Dim i As Integer
		
		' This list must include every checkbox that SetGreen can colour; a checkbox left out
		' would keep its highlight after the selection moves.
		Dim Fields() As System.Windows.Forms.Control = {chkSamtykke, chkDiabType, chkKurs, chkFotpuls, chkVibra, chkEgenktr, chkRoyk, chkMosjon, chkOye, chkIndremed, chkForeldreBarn, chkHjerteslekt, chkEtnisk, chkKost, chkMet, chkSU, chkGlit, chkGLP1, chkDPP4, chkSGLT2, chkAndreD, chkIns, chkInsulinAdm, chkTromb, chkWarfarin, chkLipid, chkACE, chkAntallBT, chkHjerte, chkKoronarDebut, chkAtrieflimmer, chkHjerne, chkHjerneslagDebut, chkRetinopati, chkSyn, chkNyrepat, chkSirkulasjon, chkAmputasjon, chkAmputasjonDebut, chkSaar, chkFedme, chkHypoglyk, chkLaser, chkFkort}
		Dim Cols As Double
		Cols = &HDDFFFF
		For i = 0 To Fields.Length - 1
			With Fields(i)
				.BackColor = System.Drawing.ColorTranslator.FromOle(Cols)
			End With
		Next i
	End Sub
	
	Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
		If LabelRed Then
		Else
		End If
	End Sub

	''' <summary>
	''' A new help window is created on each click and shown without blocking this form. Load errors
	''' are reported in a message box.
	''' </summary>
	Private Sub cmdHjelp_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHjelp.Click
		Dim path As String
		
		Try
			frmHjelp = New frmHjelp
			
			path = Application.StartupPath & "\Tekster\Info_oppf.rtf"
			
			frmHjelp.rtfBoks.LoadFile(path, System.Windows.Forms.RichTextBoxStreamType.RichText)
			
			frmHjelp.Show()
			frmHjelp.TopMost = True
			frmHjelp.Focus()
		Catch ex As System.Exception
			MsgBox(ex.ToString, MsgBoxStyle.Exclamation, "VALNEVIK diabetesskjema")
		End Try
		
	End Sub

	Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
		' The mailto URI is handed to the shell, which opens a new message in the default mail
		' client.
		Process.Start("mailto:support@helpdesk.example")
	End Sub

	Private Sub lblBekreft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblBekreft.Click
	End Sub


	''' <summary>
	''' Once loading is finished, any weight edit stamps today's date in dd.MM.yyyy form on the date
	''' label, or clears the label in blnRosaModus.
	''' </summary>
	Private Sub txtVekt_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtVekt.TextChanged
		If Not Loading Then
			Dim dato As Object = ""
			If blnRosaModus Then
				dato = ""
			Else
				If Loading Then
					dato = SisteVektDato.ToString("dd.MM.yyyy")
				Else
					dato = Now.Date.ToString("dd.MM.yyyy")
				End If
			End If
			tlblVektDato.Text = CStr(dato)
		End If
	End Sub

	''' <summary>
	''' Same rule as the weight field: editing blood pressure after load stamps today's date, or
	''' blank in blnRosaModus.
	''' </summary>
	Private Sub txtBT_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBT.TextChanged
		If Not Loading Then
			Dim dato As Object = ""
			If blnRosaModus Then
				dato = ""
			Else
				If Loading Then
					dato = SistBTdato.ToString("dd.MM.yyyy")
				Else
					dato = Now.Date.ToString("dd.MM.yyyy")
				End If
			End If
			tlblBTdato.Text = CStr(dato)
		End If
	End Sub
	
End Class
