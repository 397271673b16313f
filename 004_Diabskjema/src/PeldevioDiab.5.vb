' Gives each of a set of labels on the form the same focus, click and mouse-leave handlers, which
' open or close one shared pop-up list. A click moves focus to the label. GotFocus then records
' the label in Sjekknavn and calls that label's AltList routine, which stores the label and its
' matching picture in the shared fields ctrControl and ctrPicture before calling Prosess_AltList.
' LostFocus and MouseLeave later compare ctrControl's name with their own label, and call
' HideAltList only when they match and AltListActive is false. While the form-wide flag Historikk
' is set, every handler here returns at once, and ValueError does the same for the focus handlers.
Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Leaving lblMosjon closes the list only if ctrControl still names lblMosjon. If another label
	''' has since stored itself in ctrControl, the name check fails, so a late LostFocus here cannot
	''' close a list that was opened for that other label.
	''' </summary>
	Private Sub lblMosjon_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMosjon.LostFocus
		' While either flag is set, the list is left exactly as it is, open or closed.
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblMosjon" Then
			' A true AltListActive keeps the list open even though focus has gone. HideAltList is
			' passed the name read from ctrControl, which the line above has just proved equal to
			' "lblMosjon".
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	''' <summary>
	''' The click does not open the list itself. It only moves focus, and the GotFocus handler does
	''' the real work.
	''' </summary>
	Private Sub lblMosjon_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMosjon.ClickEvent


		' Focus is forced only when some other control is active and the list is hidden. A second
		' click on the already active label, or any click while altList is showing, does nothing.
		' VB's And evaluates both sides, so altList.Visible is read even when the name test is
		' already false.
		If ActiveControl.Name <> "lblMosjon" And altList.Visible = False Then
			' sender is typed Object, so focus() is a late-bound call resolved at run time on the
			' label that raised the event. Moving focus raises that label's GotFocus handler.
			sender.focus()
		End If
	End Sub
	
	''' <summary>
	''' Mirrors LostFocus but is guarded only by Historikk. A mouse leaving lblMosjon can therefore
	''' hide its list even while ValueError is set, when the LostFocus handler would not.
	''' </summary>
	Private Sub lblMosjon_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblMosjon.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblMosjon" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	''' <summary>
	''' Selects which label and which picture the shared list-processing routine works on.
	''' </summary>
	Private Sub lblMosjon_AltList()


		' This check repeats the one in GotFocus, so the routine also stops if it is reached by
		' any other route.
		If Historikk Then Exit Sub
		' Prosess_AltList takes no arguments, so the target picture and label reach it only
		' through ctrPicture and ctrControl. Both are assigned before the call, and ctrControl is
		' what the later LostFocus and MouseLeave checks compare against.
		ctrPicture = picMosjon
		ctrControl = lblMosjon
		Prosess_AltList()
	End Sub
	
	''' <summary>
	''' Sjekknavn is assigned only here, not in lblOye_AltList. A direct call to lblOye_AltList
	''' therefore leaves Sjekknavn pointing at whichever label last received focus.
	''' </summary>
	Private Sub lblOye_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOye.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblOye
		' Calling the AltList routine from GotFocus means keyboard tabbing and clicks both open
		' the list by the same path.
		lblOye_AltList()
	End Sub
	
	Private Sub lblOye_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOye.LostFocus
		If Historikk Or ValueError Then Exit Sub
		' For example, focus moves from lblOye to lblHypoglyk. If lblHypoglyk's handler has
		' already stored itself in ctrControl, the test here compares "lblHypoglyk" with "lblOye",
		' fails, and the new list stays up.
		If ctrControl.Name = "lblOye" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblOye_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOye.ClickEvent


		' Example: lblMosjon is active and the list is closed. Clicking lblOye focuses it, its
		' GotFocus runs, and picOye and lblOye become the shared pair.
		If ActiveControl.Name <> "lblOye" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblOye_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblOye.MouseLeaveEvent


		' Without the ValueError guard, this handler can still close lblOye's list in a state
		' where the focus handlers do nothing.
		If Historikk Then Exit Sub
		If ctrControl.Name = "lblOye" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblOye_AltList()


		If Historikk Then Exit Sub
		' picOye is paired with lblOye. Each label is wired to its own picture, and that pairing
		' lives only in these assignments.
		ctrPicture = picOye
		ctrControl = lblOye
		Prosess_AltList()
	End Sub
	
	''' <summary>
	''' Gate, then record, then open: Sjekknavn is set before the AltList call, so it already names
	''' lblHypoglyk when Prosess_AltList runs.
	''' </summary>
	Private Sub lblHypoglyk_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHypoglyk.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblHypoglyk
		lblHypoglyk_AltList()
	End Sub
	
	Private Sub lblHypoglyk_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHypoglyk.LostFocus
		If Historikk Or ValueError Then Exit Sub
		' The string compared here must equal the control's Name property exactly. Renaming the
		' control without updating this literal would stop its list from ever being hidden by this
		' handler.
		If ctrControl.Name = "lblHypoglyk" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblHypoglyk_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHypoglyk.ClickEvent


		' A click while another label's list is showing does not steal focus, so that list has to
		' close before lblHypoglyk can take over.
		If ActiveControl.Name <> "lblHypoglyk" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblHypoglyk_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblHypoglyk.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblHypoglyk" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblHypoglyk_AltList()


		If Historikk Then Exit Sub
		' The picHypoglyk and lblHypoglyk pair replaces whatever pair the previous label left in
		' the shared fields.
		ctrPicture = picHypoglyk
		ctrControl = lblHypoglyk
		Prosess_AltList()
	End Sub
	
	''' <summary>
	''' lblForeldreBarn follows the same three-step focus path: flag check, Sjekknavn, then its
	''' AltList routine.
	''' </summary>
	Private Sub lblForeldreBarn_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblForeldreBarn.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblForeldreBarn
		lblForeldreBarn_AltList()
	End Sub
	
	Private Sub lblForeldreBarn_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblForeldreBarn.LostFocus
		If Historikk Or ValueError Then Exit Sub
		' AltListActive is consulted only after the ownership check, so a label that does not own
		' the list never hides it, whatever that flag holds.
		If ctrControl.Name = "lblForeldreBarn" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblForeldreBarn_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblForeldreBarn.ClickEvent


		' ActiveControl is the form's own focused child, so this compares against the control that
		' currently has focus, not the one the mouse is over.
		If ActiveControl.Name <> "lblForeldreBarn" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblForeldreBarn_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblForeldreBarn.MouseLeaveEvent


		If Historikk Then Exit Sub
		' Mouse leave can fire without any focus change. This check keeps lblForeldreBarn from
		' hiding a list that another label opened while the pointer was still over
		' lblForeldreBarn.
		If ctrControl.Name = "lblForeldreBarn" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblForeldreBarn_AltList()


		If Historikk Then Exit Sub
		' picForeldreBarn is stored first and lblForeldreBarn second. Both are set before
		' Prosess_AltList reads the shared state.
		ctrPicture = picForeldreBarn
		ctrControl = lblForeldreBarn
		Prosess_AltList()
	End Sub
	
	Private Sub lblHjerteslekt_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerteslekt.GotFocus
		' For lblHjerteslekt, as for the other labels, no list is opened while history mode or a
		' value error is flagged.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblHjerteslekt
		lblHjerteslekt_AltList()
	End Sub
	
	Private Sub lblHjerteslekt_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerteslekt.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblHjerteslekt" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblHjerteslekt_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerteslekt.ClickEvent


		' Focusing a label the user clicked makes GotFocus the single entry point, so click and
		' keyboard focus produce the same list state.
		If ActiveControl.Name <> "lblHjerteslekt" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblHjerteslekt_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblHjerteslekt.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblHjerteslekt" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblHjerteslekt_AltList()


		If Historikk Then Exit Sub
		' picHjerteslekt and lblHjerteslekt become the current pair for the shared list.
		ctrPicture = picHjerteslekt
		ctrControl = lblHjerteslekt
		Prosess_AltList()
	End Sub
	
	Private Sub lblEtnisk_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEtnisk.GotFocus
		' Focus on lblEtnisk records it in Sjekknavn before its list is prepared.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblEtnisk
		lblEtnisk_AltList()
	End Sub
	
	Private Sub lblEtnisk_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEtnisk.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblEtnisk" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblEtnisk_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEtnisk.ClickEvent


		' For lblEtnisk, clicking while it is already the active control is ignored, so
		' re-clicking does not run Prosess_AltList a second time.
		If ActiveControl.Name <> "lblEtnisk" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblEtnisk_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblEtnisk.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblEtnisk" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblEtnisk_AltList()


		If Historikk Then Exit Sub
		' The ctrPicture assignment pairs picEtnisk with lblEtnisk for this list.
		ctrPicture = picEtnisk
		ctrControl = lblEtnisk
		Prosess_AltList()
	End Sub
	
	Private Sub lblHjerte_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerte.GotFocus
		' lblHjerte uses the same guard pair as the other labels before touching Sjekknavn.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblHjerte
		lblHjerte_AltList()
	End Sub
	
	Private Sub lblHjerte_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerte.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblHjerte" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblHjerte_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerte.ClickEvent


		If ActiveControl.Name <> "lblHjerte" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblHjerte_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblHjerte.MouseLeaveEvent


		If Historikk Then Exit Sub
		' For lblHjerte, a stale mouse-leave after another label took over is a no-op because
		' ctrControl.Name no longer matches.
		If ctrControl.Name = "lblHjerte" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblHjerte_AltList()


		If Historikk Then Exit Sub
		' picHjerte and lblHjerte are stored together, so the picture always matches the label
		' named in ctrControl.
		ctrPicture = picHjerte
		ctrControl = lblHjerte
		Prosess_AltList()
	End Sub
	
	Private Sub lblKoronarDebut_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblKoronarDebut.GotFocus
		' lblKoronarDebut takes the plain guard. Only the HjerneslagDebut label adds a
		' RepeatCounter check.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblKoronarDebut
		lblKoronarDebut_AltList()
	End Sub
	
	Private Sub lblKoronarDebut_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblKoronarDebut.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblKoronarDebut" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblKoronarDebut_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblKoronarDebut.ClickEvent


		If ActiveControl.Name <> "lblKoronarDebut" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblKoronarDebut_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblKoronarDebut.MouseLeaveEvent


		If Historikk Then Exit Sub
		' While AltListActive is true, leaving lblKoronarDebut with the mouse leaves its list
		' open.
		If ctrControl.Name = "lblKoronarDebut" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblKoronarDebut_AltList()


		If Historikk Then Exit Sub
		' The picKoronarDebut and lblKoronarDebut pair is set before processing, in the same order
		' as every other label.
		ctrPicture = picKoronarDebut
		ctrControl = lblKoronarDebut
		Prosess_AltList()
	End Sub
	
	Private Sub lblAtrieflimmer_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAtrieflimmer.GotFocus
		' lblAtrieflimmer focus records it in Sjekknavn and then prepares its list.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblAtrieflimmer
		lblAtrieflimmer_AltList()
	End Sub
	
	Private Sub lblAtrieflimmer_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAtrieflimmer.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblAtrieflimmer" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblAtrieflimmer_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAtrieflimmer.ClickEvent


		' For lblAtrieflimmer, the Visible test blocks focus changes while any label's list is
		' showing, not only its own.
		If ActiveControl.Name <> "lblAtrieflimmer" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblAtrieflimmer_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblAtrieflimmer.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblAtrieflimmer" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblAtrieflimmer_AltList()


		If Historikk Then Exit Sub
		' picAtrieflimmer goes with lblAtrieflimmer here.
		ctrPicture = picAtrieflimmer
		ctrControl = lblAtrieflimmer
		Prosess_AltList()
	End Sub
	
	Private Sub lblHjerne_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerne.GotFocus
		' lblHjerne handles focus like the other labels: flag check, record, then open.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblHjerne
		lblHjerne_AltList()
	End Sub
	
	Private Sub lblHjerne_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerne.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblHjerne" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblHjerne_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerne.ClickEvent


		If ActiveControl.Name <> "lblHjerne" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblHjerne_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblHjerne.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblHjerne" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblHjerne_AltList()


		If Historikk Then Exit Sub
		' picHjerne and lblHjerne are the pair for this list.
		ctrPicture = picHjerne
		ctrControl = lblHjerne
		Prosess_AltList()
	End Sub
	
	Private Sub lblHjerneslagDebut_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerneslagDebut.GotFocus
		' This handler also stops when RepeatCounter is above zero. For example, with
		' RepeatCounter at 1, focusing lblHjerneslagDebut neither updates Sjekknavn nor prepares a
		' list, while its LostFocus and MouseLeave handlers still run normally.
		If Historikk Or ValueError Or RepeatCounter > 0 Then Exit Sub
		Sjekknavn = lblHjerneslagDebut
		' VB identifiers are case-insensitive, so lblHjerneSlagDebut_AltList is the routine
		' declared below despite the different capitalisation.
		lblHjerneSlagDebut_AltList()
	End Sub
	
	Private Sub lblHjerneSlagDebut_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerneslagDebut.LostFocus
		If Historikk Or ValueError Then Exit Sub
		' This string comparison, unlike identifier lookup, depends on the control's Name matching
		' the literal's spelling.
		If ctrControl.Name = "lblHjerneslagDebut" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblHjerneslagDebut_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblHjerneslagDebut.ClickEvent


		If ActiveControl.Name <> "lblHjerneslagDebut" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblHjerneSlagDebut_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblHjerneslagDebut.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblHjerneslagDebut" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblHjerneSlagDebut_AltList()


		If Historikk Then Exit Sub
		' picHjerneslagDebut and lblHjerneSlagDebut refer to the same picture and label pair
		' however the names are capitalised.
		ctrPicture = picHjerneslagDebut
		ctrControl = lblHjerneSlagDebut
		Prosess_AltList()
	End Sub
	
	Private Sub lblRetinopati_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRetinopati.GotFocus
		' lblRetinopati uses the standard two-flag guard before preparing its list.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblRetinopati
		lblRetinopati_AltList()
	End Sub
	
	Private Sub lblRetinopati_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRetinopati.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblRetinopati" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblRetinopati_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblRetinopati.ClickEvent


		If ActiveControl.Name <> "lblRetinopati" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblRetinopati_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblRetinopati.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblRetinopati" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblRetinopati_AltList()


		If Historikk Then Exit Sub
		' picRetinopati is paired with lblRetinopati.
		ctrPicture = picRetinopati
		ctrControl = lblRetinopati
		Prosess_AltList()
	End Sub
	
	Private Sub lblLaser_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLaser.GotFocus
		' Focus on lblLaser records it in Sjekknavn, then hands over to its AltList routine.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblLaser
		lblLaser_AltList()
	End Sub
	
	Private Sub lblLaser_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLaser.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblLaser" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblLaser_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLaser.ClickEvent


		If ActiveControl.Name <> "lblLaser" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblLaser_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblLaser.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblLaser" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblLaser_AltList()


		If Historikk Then Exit Sub
		' picLaser and lblLaser become the active pair.
		ctrPicture = picLaser
		ctrControl = lblLaser
		Prosess_AltList()
	End Sub
	
	Private Sub lblSyn_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSyn.GotFocus
		' lblSyn takes the same focus path as the labels above.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblSyn
		lblSyn_AltList()
	End Sub
	
	Private Sub lblSyn_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSyn.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblSyn" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblSyn_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSyn.ClickEvent


		If ActiveControl.Name <> "lblSyn" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblSyn_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblSyn.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblSyn" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblSyn_AltList()


		If Historikk Then Exit Sub
		' The shared fields now hold picSyn and lblSyn.
		ctrPicture = picSyn
		ctrControl = lblSyn
		Prosess_AltList()
	End Sub
	
	Private Sub lblNyrepat_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblNyrepat.GotFocus
		' lblNyrepat records itself in Sjekknavn, then prepares its list.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblNyrepat
		lblNyrepat_AltList()
	End Sub
	
	Private Sub lblNyrepat_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblNyrepat.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblNyrepat" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblNyrepat_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblNyrepat.ClickEvent


		If ActiveControl.Name <> "lblNyrepat" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblNyrepat_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblNyrepat.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblNyrepat" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblNyrepat_AltList()


		If Historikk Then Exit Sub
		' picNyrepat is set alongside lblNyrepat.
		ctrPicture = picNyrepat
		ctrControl = lblNyrepat
		Prosess_AltList()
	End Sub
	
	Private Sub lblSirkulasjon_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSirkulasjon.GotFocus
		' lblSirkulasjon follows the standard gate-record-open sequence.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblSirkulasjon
		lblSirkulasjon_AltList()
	End Sub
	
	Private Sub lblSirkulasjon_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSirkulasjon.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If ctrControl.Name = "lblSirkulasjon" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	
	Private Sub lblSirkulasjon_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSirkulasjon.ClickEvent


		If ActiveControl.Name <> "lblSirkulasjon" And altList.Visible = False Then
			sender.focus()
		End If
	End Sub
	
	Private Sub lblSirkulasjon_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblSirkulasjon.MouseLeaveEvent


		If Historikk Then Exit Sub
		If ctrControl.Name = "lblSirkulasjon" Then
			If Not AltListActive Then HideAltList(ctrControl.Name)
		End If
	End Sub
	Private Sub lblSirkulasjon_AltList()


		If Historikk Then Exit Sub
		' picSirkulasjon and lblSirkulasjon replace the previous pair.
		ctrPicture = picSirkulasjon
		ctrControl = lblSirkulasjon
		Prosess_AltList()
	End Sub
	
	Private Sub lblAmputasjon_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAmputasjon.GotFocus
		' lblAmputasjon is gated by the same two flags before anything is recorded.
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblAmputasjon
		' Sjekknavn is set on the line above, so it names lblAmputasjon before its AltList routine
		' runs.
		lblAmputasjon_AltList()
	End Sub
	
	
End Class
