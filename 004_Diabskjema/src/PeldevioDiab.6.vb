Option Strict Off
Option Explicit On
Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Closes the list when focus leaves this field. Nothing happens in history mode or while
	''' ValueError is set, so the list stays as it is while either flag is on.
	''' </summary>
	Private Sub lblAmputasjon_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAmputasjon.LostFocus
		If Historikk Or ValueError Then Exit Sub
		' This name check makes a field close only the list it opened itself. If another field has
		' since set ctrControl, this handler leaves that list alone. The name is compared as a
		' literal string, so renaming the control in the designer breaks the match without any
		' compiler error. If ctrControl is still Nothing, reading Name throws.
		If CType(ctrControl, Control).Name = "lblAmputasjon" Then
			' AltListActive means the list itself is in use, so moving focus into the list does
			' not close it.
			If Not AltListActive Then
				' The extra parentheses make the argument an expression, so HideAltList gets a
				' copy of the name even if its parameter is ByRef.
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblAmputasjon.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblAmputasjon_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAmputasjon.ClickEvent
		' Focus is moved only when this field is not already active and no list is showing. Moving
		' focus raises GotFocus, which opens the list. So a click on a field that already has
		' focus does not reopen it, and a click while a list is shown leaves focus where it is.
		' Both sides of And are evaluated, so ActiveControl is read even when the list is visible.
		If Me.ActiveControl.Name <> "lblAmputasjon" And Not altList.Visible Then
			' sender is typed Object. Under Option Strict Off this call is bound at run time to
			' the control's Focus method, and the lower-case spelling still matches because VB
			' names are not case-sensitive.
			sender.focus()
		End If
	End Sub
	''' <summary>
	''' Mouse leave closes the list in the same way as LostFocus, but only history mode blocks it.
	''' ValueError does not, so a list kept open on focus loss can still close here.
	''' </summary>
	Private Sub lblAmputasjon_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblAmputasjon.MouseLeaveEvent
		If Historikk Then Exit Sub
		' Same ownership rule as on focus loss: only the field named in ctrControl may close the
		' list.
		If CType(ctrControl, Control).Name = "lblAmputasjon" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	''' <summary>
	''' Makes this field the owner of the list and opens it. The leave handlers compare against
	''' ctrControl, so setting it here is what lets this field close the list later.
	''' </summary>
	Private Sub lblAmputasjon_AltList()
		' Checked again here so that history mode keeps the list closed whichever caller reaches
		' this method.
		If Historikk Then Exit Sub
		' ctrPicture and ctrControl are set as a pair before Prosess_AltList runs. Each field
		' pairs its own pic control with its own lbl control, and mixing them across fields would
		' leave the picture and the owner out of step.
		ctrPicture = picAmputasjon
		ctrControl = lblAmputasjon
		Prosess_AltList()
	End Sub
	Private Sub lblAmputasjonDebut_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAmputasjonDebut.GotFocus
		' Unlike the other fields, this one also opens no list while RepeatCounter is above zero.
		If Historikk Or ValueError Or RepeatCounter > 0 Then Exit Sub
		' Sjekknavn marks this field as the one being checked. It is set before the list opens.
		Sjekknavn = lblAmputasjonDebut
		lblAmputasjonDebut_AltList()
	End Sub
	Private Sub lblAmputasjonDebut_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAmputasjonDebut.LostFocus
		' RepeatCounter only gates opening. Closing on focus loss checks the same two flags as
		' every other field.
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblAmputasjonDebut" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblAmputasjonDebut.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblAmputasjonDebut_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAmputasjonDebut.ClickEvent
		If Me.ActiveControl.Name <> "lblAmputasjonDebut" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblAmputasjonDebut_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblAmputasjonDebut.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblAmputasjonDebut" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblAmputasjonDebut_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picAmputasjonDebut
		ctrControl = lblAmputasjonDebut
		Prosess_AltList()
	End Sub
	''' <summary>
	''' Opens this field's list: the field is recorded as the one being checked, then its AltList
	''' method makes it the list owner.
	''' </summary>
	Private Sub lblSaar_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSaar.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblSaar
		lblSaar_AltList()
	End Sub
	Private Sub lblSaar_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSaar.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblSaar" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblSaar.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblSaar_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSaar.ClickEvent
		If Me.ActiveControl.Name <> "lblSaar" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblSaar_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblSaar.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblSaar" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblSaar_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picSaar
		ctrControl = lblSaar
		Prosess_AltList()
	End Sub
	Private Sub lblFedme_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFedme.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblFedme
		lblFedme_AltList()
	End Sub
	Private Sub lblFedme_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFedme.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblFedme" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblFedme.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblFedme_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblFedme.ClickEvent
		If Me.ActiveControl.Name <> "lblFedme" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblFedme_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblFedme.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblFedme" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblFedme_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picFedme
		ctrControl = lblFedme
		Prosess_AltList()
	End Sub
	Private Sub lblKost_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblKost.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblKost
		lblKost_AltList()
	End Sub
	Private Sub lblKost_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblKost.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblKost" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblKost.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblKost_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblKost.ClickEvent
		If Me.ActiveControl.Name <> "lblKost" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblKost_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblKost.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblKost" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblKost_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picKost
		ctrControl = lblKost
		Prosess_AltList()
	End Sub
	Private Sub lblMet_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMet.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblMet
		lblMet_AltList()
	End Sub
	Private Sub lblMet_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMet.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblMet" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblMet.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblMet_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMet.ClickEvent
		If Me.ActiveControl.Name <> "lblMet" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblMet_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblMet.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblMet" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblMet_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picMet
		ctrControl = lblMet
		Prosess_AltList()
	End Sub
	Private Sub lblSU_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSU.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblSU
		lblSU_AltList()
	End Sub
	Private Sub lblSU_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSU.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblSU" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblSU.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblSU_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSU.ClickEvent
		If Me.ActiveControl.Name <> "lblSU" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblSU_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblSU.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblSU" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblSU_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picSU
		ctrControl = lblSU
		Prosess_AltList()
	End Sub
	Private Sub lblGlit_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblGlit.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblGlit
		lblGlit_AltList()
	End Sub
	Private Sub lblGlit_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblGlit.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblGlit" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblGlit.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblGlit_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblGlit.ClickEvent
		If Me.ActiveControl.Name <> "lblGlit" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblGlit_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblGlit.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblGlit" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblGlit_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picGlit
		ctrControl = lblGlit
		Prosess_AltList()
	End Sub
	Private Sub lblGLP1_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblGLP1.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblGLP1
		lblGLP1_AltList()
	End Sub
	Private Sub lblGLP1_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblGLP1.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblGLP1" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblGLP1.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblGLP1_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblGLP1.ClickEvent
		If Me.ActiveControl.Name <> "lblGLP1" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblGLP1_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblGLP1.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblGLP1" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblGLP1_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picGLP1
		ctrControl = lblGLP1
		Prosess_AltList()
	End Sub
	Private Sub lblDPP4_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDPP4.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblDPP4
		lblDPP4_AltList()
	End Sub
	Private Sub lblDPP4_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDPP4.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblDPP4" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblDPP4.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblDPP4_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDPP4.ClickEvent
		If Me.ActiveControl.Name <> "lblDPP4" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblDPP4_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblDPP4.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblDPP4" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblDPP4_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picDPP4
		ctrControl = lblDPP4
		Prosess_AltList()
	End Sub
	Private Sub lblSGLT2_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSGLT2.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblSGLT2
		lblSGLT2_AltList()
	End Sub
	Private Sub lblSGLT2_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSGLT2.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblSGLT2" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblSGLT2.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblSGLT2_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSGLT2.ClickEvent
		If Me.ActiveControl.Name <> "lblSGLT2" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblSGLT2_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblSGLT2.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblSGLT2" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblSGLT2_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picSGLT2
		ctrControl = lblSGLT2
		Prosess_AltList()
	End Sub
	Private Sub lblIns_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblIns.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblIns
		lblIns_AltList()
	End Sub
	Private Sub lblIns_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblIns.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblIns" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblIns.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblIns_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblIns.ClickEvent
		If Me.ActiveControl.Name <> "lblIns" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblIns_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblIns.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblIns" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblIns_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picIns
		ctrControl = lblIns
		Prosess_AltList()
	End Sub
	Private Sub lblInsulinAdm_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblInsulinAdm.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblInsulinAdm
		lblInsulinAdm_AltList()
	End Sub
	Private Sub lblInsulinAdm_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblInsulinAdm.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblInsulinAdm" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblInsulinAdm.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblInsulinAdm_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblInsulinAdm.ClickEvent
		If Me.ActiveControl.Name <> "lblInsulinAdm" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblInsulinAdm_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblInsulinAdm.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblInsulinAdm" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblInsulinAdm_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picInsulinAdm
		ctrControl = lblInsulinAdm
		Prosess_AltList()
	End Sub
	''' <summary>
	''' The method name differs from the control name. The Handles clause alone binds this method to
	''' lblAndreD.GotFocus, so the method name has no effect on which event it handles.
	''' </summary>
	Private Sub lblAndre_D_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAndreD.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblAndreD
		lblAndreD_AltList()
	End Sub
	''' <summary>
	''' The name literal here is lblAndreD, the control name, not the method's spelling. It must
	''' match what lblAndreD_AltList stores in ctrControl.
	''' </summary>
	Private Sub lblAndreD_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAndreD.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblAndreD" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblAndreD.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblAndreD_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAndreD.ClickEvent
		If Me.ActiveControl.Name <> "lblAndreD" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblAndreD_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblAndreD.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblAndreD" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblAndreD_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picAndreD
		ctrControl = lblAndreD
		Prosess_AltList()
	End Sub
	Private Sub lblTromb_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblTromb.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblTromb
		lblTromb_AltList()
	End Sub
	Private Sub lblTromb_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblTromb.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblTromb" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblTromb.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblTromb_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblTromb.ClickEvent
		If Me.ActiveControl.Name <> "lblTromb" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblTromb_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblTromb.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblTromb" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblTromb_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picTromb
		ctrControl = lblTromb
		Prosess_AltList()
	End Sub
	Private Sub lblWarfarin_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblWarfarin.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblWarfarin
		lblWarfarin_AltList()
	End Sub
	Private Sub lblWarfarin_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblWarfarin.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblWarfarin" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblWarfarin.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblWarfarin_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblWarfarin.ClickEvent
		If Me.ActiveControl.Name <> "lblWarfarin" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
	Private Sub lblWarfarin_MouseLeaveEvent(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lblWarfarin.MouseLeaveEvent
		If Historikk Then Exit Sub
		If CType(ctrControl, Control).Name = "lblWarfarin" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	
	Private Sub lblWarfarin_AltList()
		If Historikk Then Exit Sub
		ctrPicture = picWarfarin
		ctrControl = lblWarfarin
		Prosess_AltList()
	End Sub
	Private Sub lblLipid_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLipid.GotFocus
		If Historikk Or ValueError Then Exit Sub
		Sjekknavn = lblLipid
		lblLipid_AltList()
	End Sub
	Private Sub lblLipid_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLipid.LostFocus
		If Historikk Or ValueError Then Exit Sub
		If CType(ctrControl, Control).Name = "lblLipid" Then
			If Not AltListActive Then
				HideAltList((CType(ctrControl, Control).Name))
			End If
		End If
	End Sub
	'UPGRADE_WARNING: Event lblLipid.Click may fire when form is initialized. Ensure that code in the event does not assume that form initialization is finished. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
	Private Sub lblLipid_ClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLipid.ClickEvent
		If Me.ActiveControl.Name <> "lblLipid" And Not altList.Visible Then
			sender.focus()
		End If
	End Sub
End Class
