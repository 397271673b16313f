' Validates and reformats the measurement text boxes (cholesterol/HDL ratio, LDL, triglycerides,
' blood pressure, weight) when focus leaves them, and runs two pop-up helpers beside clickable
' labels: a choice list, altList, and a free-entry box, etxtEnter. Each Leave handler first points
' the shared Tekstnavn at its box. Bad or out-of-range input gets a message, focus goes back to
' the box, and the handler returns. Only input that passes is reformatted and followed by
' JusterTekst and SjekkInnhold(10). Prosess_AltList and Prosess_Enterboks place their pop-up from
' ctrControl (the label) and ctrPicture, and record the label in CurrentControl; HideAltList and
' HideEnterBox undo that state.
Option Strict Off
Option Explicit On
Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form
	
	'------------------------------------------------------------------------------------
	'*********** SUBRUTINER, EVENTS ******************************
	
    Private Sub txtM_KolRatio_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_KolRatio.Leave
		' Tekstnavn is pointed at this box before anything else, because SettKomma and JusterTekst
		' take no argument and are called later in the handler.
		Tekstnavn = txtM_KolRatio
		
		With Tekstnavn
			
			' An empty or blank field is accepted silently: the handler returns without a message
			' and also skips JusterTekst and SjekkInnhold.
			If Trim(.Text) = "" Then Exit Sub
			
			' SettKomma runs before the IsNumeric test, so the test and the later CDbl see the
			' text as SettKomma leaves it.
			SettKomma()
			
			If IsNumeric(.Text) Then
				
				' Accepted range is 1 to 10 inclusive; 0.9 or 10.5 is rejected. On rejection Focus
				' sends the user back and Exit Sub skips the reformat below, so the bad text stays
				' visible for correction.
				If (CDbl(.Text) > 10) Or (CDbl(.Text) < 1) Then
					MsgBox("Urimelig mål for Kolesterol/HDL ratio!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
					Tekstnavn.Focus()
					Exit Sub
				End If
				
			Else
				MsgBox("Kun tall og komma er tillatt i feltet!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
				Tekstnavn.Focus()
				Exit Sub
			End If 
			
			' Only reached with a valid number. It is rounded to one decimal with the culture's
			' separator, so 5.67 becomes 5.7 and 4 becomes 4.0.
			.Text = CDbl(.Text).ToString("##0.0")
			
		End With 
		
		' JusterTekst and SjekkInnhold(10) run only after the value has passed every check and
		' been rewritten.
		JusterTekst()
		
		SjekkInnhold(10)
	End Sub
	
    ''' <summary>
    ''' Enter behaves like Tab: SelectNextControl moves forward through tab stops, including nested
    ''' controls, and wraps at the end. Handled = True stops the Enter key from reaching the text
    ''' box.
    ''' </summary>
    Private Sub txtM_KolRatio_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtM_KolRatio.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub
	
    Private Sub txtM_LDL_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_LDL.Enter
        ' Any open choice list is closed before this box takes over. HideAltList does nothing
        ' while AltListActive is set.
        Call HideAltList(ctrControl.Name)
        Tekstnavn = txtM_LDL
        ' FromOle reads the value in BGR order, so &HC0FFFF gives red FF, green FF, blue C0 as the
        ' highlight for the focused box.
        Tekstnavn.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        Tekstnavn.Focus()
        Tekstnavn.SelectAll()
    End Sub
	
    Private Sub txtM_LDL_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_LDL.Leave
        Tekstnavn = txtM_LDL
        With Tekstnavn
            If Trim(.Text) = "" Then Exit Sub
            SettKomma()
            If IsNumeric(.Text) Then
                ' LDL accepts 0 to 20 inclusive. Otherwise this handler follows the same order as
                ' the ratio handler: blank exit, SettKomma, numeric check, range check,
                ' one-decimal format.
                If (CDbl(.Text) > 20) Or (CDbl(.Text) < 0) Then
                    MsgBox("Urimelig mål for LDL!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
                    Tekstnavn.Focus()
                    Exit Sub
                End If
            Else
                MsgBox("Kun tall og komma er tillatt i feltet!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
                Tekstnavn.Focus()
                Exit Sub
            End If 
            .Text = CDbl(.Text).ToString("##0.0")
        End With 
        JusterTekst()
        SjekkInnhold(10)
    End Sub
	
    Private Sub txtM_LDL_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtM_LDL.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub
	
    Private Sub txtM_Trigl_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_Trigl.Enter
        Call HideAltList(ctrControl.Name)
        Tekstnavn = txtM_Trigl
        Tekstnavn.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        Tekstnavn.Focus()
        Tekstnavn.SelectAll()
    End Sub
	
    Private Sub txtM_Trigl_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_Trigl.Leave
        Tekstnavn = txtM_Trigl
        With Tekstnavn
            If Trim(.Text) = "" Then Exit Sub
            SettKomma()
            If IsNumeric(.Text) Then
                ' Triglycerides accept 0 to 10 inclusive. Rejection returns focus without
                ' reformatting.
                If (CDbl(.Text) > 10) Or (CDbl(.Text) < 0) Then
                    MsgBox("Urimelig mål for triglyserider!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
                    Tekstnavn.Focus()
                    Exit Sub
                End If
            Else
                MsgBox("Kun tall og komma er tillatt i feltet!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
                Tekstnavn.Focus()
                Exit Sub
            End If 
            .Text = CDbl(.Text).ToString("##0.0")
        End With 
        JusterTekst()
        SjekkInnhold(10)
    End Sub
	
    Private Sub txtM_Trigl_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtM_Trigl.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub
	
    Private Sub txtM_BT_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_BT.Enter
        Call HideAltList(ctrControl.Name)
        Tekstnavn = txtM_BT
        Tekstnavn.SelectAll()
        Tekstnavn.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        Tekstnavn.Focus()
        Tekstnavn.SelectAll()
    End Sub
	
    Private Sub txtM_BT_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_BT.Leave
        Dim VenstreDel, HoyreDel As String
        Dim VenstreNum, HoyreNum As Integer
        Tekstnavn = txtM_BT
        With Tekstnavn
            ' Blank blood pressure is allowed. Otherwise the text is trimmed and split on "/".
            ' Only the first two parts are used, so "140/90/80" ends up as "140/90".
            If Trim(.Text) = "" Then Exit Sub
            .Text = Trim(.Text)
            Dim rs() As String = .Text.Split("/")
            ' A value without a slash, such as "140", yields a single part and is rejected before
            ' any number is read.
            If rs.Length < 2 Then
                MsgBox("Blodtrykk må skrives som systolisk/diastolisk!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
                Tekstnavn.Focus()
                Exit Sub
            End If
            VenstreDel = rs(0).Trim
            HoyreDel = rs(1).Trim
            ' Each range check runs only when that part is numeric; a non-numeric part is skipped
            ' here and caught by the combined check below. Systolic accepts 0 to 300 and diastolic
            ' 0 to 200, both inclusive. CInt rounds a decimal such as 120.6 to 121 before the
            ' comparison.
            If IsNumeric(VenstreDel) Then
                VenstreNum = CInt(VenstreDel)
                If (VenstreNum > 300) Or (VenstreNum < 0) Then
                    MsgBox("Urimelig mål for Systolisk blodtrykk!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
                    Tekstnavn.Focus()
                    Exit Sub
                End If
            End If
            If IsNumeric(HoyreDel) Then
                HoyreNum = CInt(HoyreDel)
                If (HoyreNum > 200) Or (HoyreNum < 0) Then
                    MsgBox("Urimelig mål for Diastolisk blodtrykk!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
                    Tekstnavn.Focus()
                    Exit Sub
                End If
            End If
            ' This check comes after the range checks, so "abc/90" passes the diastolic range test
            ' and is then rejected here.
            If Not IsNumeric(VenstreDel) Or Not IsNumeric(HoyreDel) Then
                MsgBox("Kun tall og skråstrek er tillatt i feltet!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
                Tekstnavn.Focus()
                Exit Sub
            End If
            ' Systolic must be strictly greater than diastolic. " 140 / 90 " is trimmed to "140"
            ' and "90", and since 140 > 90 the text is rewritten as "140/90" without spaces.
            ' "90/90" is rejected.
            If CInt(VenstreDel) > CInt(HoyreDel) Then
                .Text = VenstreDel & "/" & HoyreDel
            Else
                MsgBox("Systolisk blodtrykk må være høyere enn diastolisk!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
                Tekstnavn.Focus()
                Exit Sub
            End If
        End With
        JusterTekst()
        SjekkInnhold(10)
    End Sub
	
    Private Sub txtM_BT_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtM_BT.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub
	
    Private Sub txtM_Vekt_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_Vekt.Enter
        Call HideAltList(ctrControl.Name)
        Tekstnavn = txtM_Vekt
        Tekstnavn.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        Tekstnavn.Focus()
        Tekstnavn.SelectAll()
    End Sub
	
    Private Sub txtM_Vekt_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtM_Vekt.Leave
        Tekstnavn = txtM_Vekt
        With Tekstnavn
            If .Text.Trim = "" Then Exit Sub
            If IsNumeric(.Text) Then
                ' Weight accepts 3 to 300 inclusive. The text goes straight to IsNumeric here,
                ' with no SettKomma call first.
                If (CDbl(.Text) > 300) Or (CDbl(.Text) < 3) Then
                    MsgBox("Urimelig verdi for vekt!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
                    Tekstnavn.Focus()
                    Exit Sub
                End If
            Else
                MsgBox("Feltet kan bare inneholde tall og komma!", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "MELDING")
                Tekstnavn.Focus()
                Exit Sub
            End If
            ' Round-tripping through CDbl and CStr normalises the text, so "070" becomes "70" and
            ' "72,50" becomes "72,5" under a comma-decimal culture. No fixed decimal count is
            ' imposed.
            .Text = CStr(CDbl(.Text))
        End With
        JusterTekst()
        SjekkInnhold(10)
    End Sub
	
    Private Sub txtM_Vekt_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtM_Vekt.KeyPress
        Dim KeyAscii As Short = Asc(e.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Enter Then
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
            e.Handled = True
        End If
    End Sub
	
    Private Sub Prosess_AltList()
        Dim CtrlH As Short
        ' The list is hidden at the start of every call. It becomes visible again only in the
        ' rebuild branch below.
        altList.Visible = False
        AltListLbl = ctrControl
        ' On the first call CurrentControl is Nothing. Setting it to lblX gives the Name
        ' comparison an object to read.
        If CurrentControl Is Nothing Then
            CurrentControl = lblX
        End If
        ' If the same label is processed again, the list stays hidden and keeps its old items, but
        ' the tab index, selection and colour steps below still run.
        If ctrControl.Name = CurrentControl.Name Then
            'Do Nothing
        Else
            altList.Items.Clear()
            CtrlH = 14
            If ctrControl.Name = "lblSamtykke" Then
                altList.Width = 50
                altList.Items.Add("ja")
                altList.Items.Add("nei")
                altList.Items.Add("ubesvart")
                altList.Items.Add("utmeldt")
            ElseIf ctrControl.Name = "lblDiabType" Then
                altList.Width = 155
                altList.Items.Add("type 1 (inkl. LADA)")
                altList.Items.Add("type 2")
                altList.Items.Add("annen (inkl. pankreatitt, MODY)")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblKurs" Then
                altList.Width = 50
                altList.Items.Add("ja")
                altList.Items.Add("nei")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblEgenktr" Then
                altList.Width = 180
                altList.Items.Add("Kontinuerlig glukosemåler")
                altList.Items.Add("Freestyle libre 1")
                altList.Items.Add("Daglig (glukometer)")
                altList.Items.Add("Ukentlig eller oftere (glukometer)")
                altList.Items.Add("Sjeldnere enn ukentlig (glukometer)")
                altList.Items.Add("Nei")
                altList.Items.Add("Vet ikke")
            ElseIf ctrControl.Name = "lblFotpuls" Then
                altList.Width = 80
                altList.Items.Add("ja, begge ft.")
                altList.Items.Add("ja, hø. fot")
                altList.Items.Add("ja, ve. fot")
                altList.Items.Add("nei")
                altList.Items.Add("ikke us.")
            ElseIf ctrControl.Name = "lblVibra" Then
                ' This branch sets no width, so the list keeps the width from its previous use. It
                ' is still widened to the label's width further down.
                altList.Items.Add("0/8")
                altList.Items.Add("1/8")
                altList.Items.Add("2/8")
                altList.Items.Add("3/8")
                altList.Items.Add("4/8")
                altList.Items.Add("5/8")
                altList.Items.Add("6/8")
                altList.Items.Add("7/8")
                altList.Items.Add("8/8")
                altList.Items.Add("ikke us.")
            ElseIf ctrControl.Name = "lblRoyk" Then
                altList.Width = 155
                altList.Items.Add("aldri røykt daglig")
                altList.Items.Add("eks-dagligrøyker (minst 3 mndr)")
                altList.Items.Add("dagligrøyker")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblMosjon" Then
                altList.Width = 70
                altList.Items.Add("nei")
                altList.Items.Add("antall/uke")
                altList.Items.Add("fysisk umulig")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblOye" Then
                altList.Width = 55
                altList.Items.Add("mm/åå")
                altList.Items.Add("aldri us.")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblIndremed" Then
                altList.Width = 55
                altList.Items.Add("mm/åå")
                altList.Items.Add("aldri us.")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblEtnisk" Then
                altList.Width = 70
                altList.Items.Add("europeisk")
                altList.Items.Add("afrikansk")
                altList.Items.Add("asiatisk")
                altList.Items.Add("annen")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblKoronarDebut" Or ctrControl.Name = "lblHjerneslagDebut" Or ctrControl.Name = "lblLaser" Or ctrControl.Name = "lblAmputasjonDebut" Then
                altList.Width = 75
                altList.Items.Add("årstall (åååå)")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblRetinopati" Then
                altList.Width = 70
                altList.Items.Add("nei")
                altList.Items.Add("ikke laser")
                altList.Items.Add("laserbeh.")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblNyrepat" Then
                altList.Width = 80
                altList.Items.Add("nei")
                altList.Items.Add("tidl. mikroalb.")
                altList.Items.Add("mikroalbuminuri")
                altList.Items.Add("proteinuri")
                altList.Items.Add("dialyse")
                altList.Items.Add("nyretranspl.")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblAmputasjon" Then
                altList.Width = 75
                altList.Items.Add("nei")
                altList.Items.Add("fot tom. ankel")
                altList.Items.Add("over ankel")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblSaar" Then
                altList.Width = 70
                altList.Items.Add("aldri")
                altList.Items.Add("ja, en gang")
                altList.Items.Add("ja, flere ggr.")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblHypoglyk" Then
                altList.Width = 70
                altList.Items.Add("aldri")
                altList.Items.Add("antall siste år")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblInsulinAdm" Then
                altList.Width = 70
                altList.Items.Add("sprøyte/penn")
                altList.Items.Add("pumpe")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblAntallBT" Then
                altList.Width = 60
                altList.Items.Add("0")
                altList.Items.Add("1")
                altList.Items.Add("2")
                altList.Items.Add("3")
                altList.Items.Add("4")
                altList.Items.Add("5")
                altList.Items.Add("mer enn 5")
                altList.Items.Add("vet ikke")
            ElseIf ctrControl.Name = "lblFkort" Then
                altList.Width = 55
                altList.Items.Add("nei")
                altList.Items.Add("mm/åå")
                altList.Items.Add("vet ikke")
            Else
                altList.Width = 50
                altList.Items.Add("nei")
                altList.Items.Add("ja")
                altList.Items.Add("vet ikke")
            End If
            ' Height allows one 14-pixel row per item plus one extra row. Four items give 14 * 4 +
            ' 14 = 70.
            altList.Height = CtrlH * altList.Items.Count + CtrlH
            altList.Top = ctrPicture.Top + ctrControl.Top
            ' The list normally opens just right of the label, overlapping it by 3 pixels. If that
            ' left edge passes 700, it opens on the label's left side instead. Example: picture
            ' Left 500, label Left 150, Width 60 gives 707, so Left becomes 650 minus the list
            ' width plus 3.
            altList.Left = ctrPicture.Left + ctrControl.Left + ctrControl.Width - 3
            If altList.Left > 700 Then
                altList.Left = ctrPicture.Left + ctrControl.Left - altList.Width + 3
            End If
            ' The list ends up 14 pixels below the label's top, beside the label, or left of it
            ' near the right edge.
            altList.Top = altList.Top + 14
            If altList.Width < ctrControl.Width Then
                altList.Width = ctrControl.Width
            End If
            ' The list is shown before AltListActive is set and focused, so the focus move has a
            ' visible target.
            altList.Visible = True
            ' The focus moves from the link into its list: the link's LostFocus must not hide it.
            AltListActive = True
            altList.Focus()
            ' The flag is cleared right after the focus move, so later Enter events can close the
            ' list again.
            AltListActive = False
        End If
        ' CurrentControl is updated on both branches, which is what the next call compares
        ' against.
        CurrentControl = ctrControl
        ' The list takes the tab slot right after the picture, or the picture's own slot when
        ' ShiftKey is set, so Tab and Shift+Tab lead on from the list in the expected direction.
        If ShiftKey = False Then
            altList.TabIndex = ctrPicture.TabIndex + 1
        Else
            altList.TabIndex = ctrPicture.TabIndex
        End If
        ' The first choice is preselected. On the same-label branch this applies to the kept,
        ' hidden items.
        altList.SelectedIndex = 0
        Call SetGreen()
        ' After SetGreen, the check boxes of these five rows are given the background colour of
        ' their pictures so both show the same colour.
        DefInstance.chkKoronarDebut.BackColor = DefInstance.picKoronarDebut.BackColor
        DefInstance.chkHjerneslagDebut.BackColor = DefInstance.picHjerneslagDebut.BackColor
        DefInstance.chkLaser.BackColor = DefInstance.picLaser.BackColor
        DefInstance.chkAmputasjonDebut.BackColor = DefInstance.picAmputasjonDebut.BackColor
        DefInstance.chkInsulinAdm.BackColor = DefInstance.picInsulinAdm.BackColor
    End Sub
	
    Private Sub HideAltList(ByRef SourceControl As String)
        ' While Prosess_AltList moves focus into the list this call is ignored; otherwise the list
        ' would be cleared as it opens.
        If AltListActive = True Then
            Exit Sub
        End If
        altList.Items.Clear()
        altList.Visible = False
        ' Resetting CurrentControl to lblX makes the next Prosess_AltList on any real label
        ' rebuild the list.
        CurrentControl = lblX
        Call ResetGreen()
        ' An Escape close stops here. It leaves ctrPicture and EnterBoks as they are and skips
        ' SjekkInnhold; every other caller also resets those and rechecks content.
        If SourceControl = "EscKey" Then
            Exit Sub
        End If
        ctrPicture = picX
        EnterBoks = False
        SjekkInnhold(10)
    End Sub
	
    Private Sub Prosess_Enterboks()
        Dim CtrlH, CtrlT As Short
        EnterBoxLbl = ctrControl
        ' CtrlT shrinks the box: width is 79 - 10 = 69. CtrlH is 0 in every branch, so the box
        ' sits 1 pixel above the picture's top.
        CtrlT = -10
        ' Only the nine listed labels choose a picture. Any other label reuses whatever ctrPicture
        ' already holds.
        If ctrControl.Name = "lblEgenktr" Then
            ctrPicture = picEgenktr
            CtrlH = 0
        ElseIf ctrControl.Name = "lblOye" Then 
            ctrPicture = picOye
            CtrlH = 0
        ElseIf ctrControl.Name = "lblIndremed" Then 
            ctrPicture = picIndremed
            CtrlH = 0
        ElseIf ctrControl.Name = "lblKoronarDebut" Then 
            ctrPicture = picKoronarDebut
            CtrlH = 0
        ElseIf ctrControl.Name = "lblHjerneslagDebut" Then 
            ctrPicture = picHjerneslagDebut
            CtrlH = 0
        ElseIf ctrControl.Name = "lblLaser" Then 
            ctrPicture = picLaser
            CtrlH = 0
        ElseIf ctrControl.Name = "lblAmputasjonDebut" Then 
            ctrPicture = picAmputasjonDebut
            CtrlH = 0
        ElseIf ctrControl.Name = "lblHypoglyk" Then 
            ctrPicture = picHypoglyk
            CtrlH = 0
        ElseIf ctrControl.Name = "lblFkort" Then 
            ctrPicture = picFkort
            CtrlH = 0
        End If
        etxtEnter.Text = ""
        ' The box is right-aligned inside the picture. With picture Left 400 and Width 120 its
        ' Left is 447, so its 69-pixel width ends 4 pixels short of the picture's right edge.
        etxtEnter.Left = ctrPicture.Left + ctrPicture.Width - 73
        etxtEnter.Top = ctrPicture.Top - 1 + CtrlH
        etxtEnter.Width = 79 + CtrlT
        etxtEnter.Visible = True
        etxtEnter.Focus()
        etxtEnter.BackColor = System.Drawing.ColorTranslator.FromOle(&HC0FFFF)
        CurrentControl = ctrControl
        ' LostFocusControl records the label so that HideEnterBox can later restore its caption.
        LostFocusControl = ctrControl
        ' Tab order follows the same ShiftKey rule as the choice list, so the box sits next to its
        ' picture in the Tab sequence.
        If ShiftKey = False Then
            etxtEnter.TabIndex = ctrPicture.TabIndex + 1
        Else
            etxtEnter.TabIndex = ctrPicture.TabIndex
        End If
        ' The choice list is hidden only after the box is shown and focused. The label choice that
        ' led here does not stay open behind it.
        altList.Visible = False
    End Sub
	
    Private Sub HideEnterBox(ByVal Source As String)
        etxtEnter.Text = ""
        etxtEnter.Visible = False
        ' A Nothing LostFocusControl is replaced by lblX so the Name and Caption reads below have
        ' an object.
        If LostFocusControl Is Nothing Then
            LostFocusControl = lblX
        End If
        If LostFocusControl.Name <> "lblX" And LostFocusControl.Name <> "" Then
            ' These four captions are the list entries that ask for a typed value. If the label
            ' still shows one when the box closes, the caption saved earlier in SavedCaption is
            ' put back on both Caption and ActiveCaption.
            If LostFocusControl.Caption = "mm/åå" Or LostFocusControl.Caption = "årstall (åååå)" Or LostFocusControl.Caption = "antall/uke" Or LostFocusControl.Caption = "antall siste år" Then
                LostFocusControl.Caption = SavedCaption
                LostFocusControl.ActiveCaption = SavedCaption
            End If
        End If
        ' The form content is rechecked after every close of the box, whichever label it served.
        SjekkInnhold(10)
	End Sub
End Class
