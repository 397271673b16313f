' Handles colouring, treatment targets, cardiovascular risk display and screen printing for the
' diabetes form. ChangeColor paints input panels, checkboxes and value labels one fixed green, and
' paints buttons and caption labels the form background. SettBehandlingsMaal fills empty target
' fields based on the patient's age and copies them into xML0 slots 47 to 52. BeregnRisiko gathers
' age, sex, smoking, blood pressure, lab values and diabetes duration from labels, text boxes and
' Sist* values. It then either calls AllRisk or lists the missing inputs in a tooltip.
' CaptureScreen must run before printing, since the PrintPage handler draws the bitmap it leaves
' in memoryImage.
Option Strict Off
Option Explicit On

Imports System.Drawing.Printing
Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Created on first use in BeregnRisiko and reused on later calls, so one tooltip stays bound
	''' to txtRisiko and each call overwrites its text.
	''' </summary>
	Private mRisikoTip As ToolTip
	
	
	Private Sub ChangeColor()
		' The class's dblBackColor is an OLE colour number; ColorTranslator.FromOle turns it into
		' a Color, as for every control painted below.
		Me.BackColor = System.Drawing.ColorTranslator.FromOle(dblBackColor)
		
		Dim dblGreen As Double
		dblGreen = 14548990
		' Panels behind the input fields get the green; the array only groups them so one loop can
		' set them all.
		Dim xTxt() As Control = {picSamtykke, picDiabType, picDiagAar, picKurs, picHoyde, picRisiko, picBT, picVekt, picKMI, _
		                         picMidje, picFotpuls, picVibra, picEgenktr, picRoyk, picMosjon, picOye, picIndremed, picForeldreBarn, picHjerteslekt, picEtnisk, picKost, picMet, picSU, picGlit, picGLP1, picDPP4, picSGLT2, picAndreD, picIns, picInsulinAdm, _
		                         picTromb, picWarfarin, picLipid, picACE, picAntallBT, picHjerte, picAtrieflimmer, picHjerne, picRetinopati, _
		                         picSyn, picNyrepat, picSirkulasjon, picAmputasjon, picSaar, picFedme, picHypoglyk, _
		                         picM_HbA1c, picM_KolRatio, picM_LDL, picM_Trigl, picM_BT, picM_Vekt, picFkort}
		Dim i As Integer = 0
		For i = 0 To xTxt.Length - 1
			xTxt(i).BackColor = System.Drawing.ColorTranslator.FromOle(dblGreen)
		Next 
		xTxt = Nothing
		
		Dim xchk() As Control = {chkSamtykke, chkDiabType, chkKurs, chkFotpuls, chkVibra, chkEgenktr, chkRoyk, chkMosjon, chkOye, chkIndremed, chkForeldreBarn, _
		                         chkHjerteslekt, chkEtnisk, chkKost, chkMet, chkSU, chkGlit, _
		                         chkGLP1, chkDPP4, chkSGLT2, chkAndreD, chkIns, chkInsulinAdm, _
		                         chkTromb, chkWarfarin, chkLipid, chkACE, chkAntallBT, chkHjerte, chkAtrieflimmer, chkHjerne, chkRetinopati, chkSyn, chkNyrepat, chkSirkulasjon, chkAmputasjon, chkAmputasjonDebut, chkSaar, chkFedme, chkHypoglyk, chkFkort}
		i = 0
		For i = 0 To xchk.Length - 1
			xchk(i).BackColor = System.Drawing.ColorTranslator.FromOle(dblGreen)
		Next 
		xchk = Nothing
		
		' Buttons and the caption labels that follow take the form's own background rather than
		' green.
		Dim xcmd() As Control = {btnSave, cmdAvbryt, cmdHjelp, cmdPrint, cmdMineDiabetespasienter}
		i = 0
		For i = 0 To xcmd.Length - 1
			xcmd(i).BackColor = System.Drawing.ColorTranslator.FromOle(dblBackColor)
		Next 
		xcmd = Nothing
		
		Dim xLbl() As Control = {xlblA, xlblB, xlblC, xlblD, xlblE, xlblF, xlblG, xlblUtfylt, xlblKMI, xlblKreatinin, xlbleGFR, xlblACR, lblBekreft, lblFooter, lblEndret}
		i = 0
		For i = 0 To xLbl.Length - 1
			xLbl(i).BackColor = System.Drawing.ColorTranslator.FromOle(dblBackColor)
		Next 
		xLbl = Nothing
		
		Dim tLbl() As Control = {tlblKMI, tlblM_HbA1c, tlblM_KolRatio, tlblM_LDL, tlblM_Trigl, tlblM_BT, tlblM_Vekt}
		i = 0
		For i = 0 To tLbl.Length - 1
			tLbl(i).BackColor = System.Drawing.ColorTranslator.FromOle(dblGreen)
		Next 
		tLbl = Nothing
		
		' These value labels are set one by one and share the green of the tLbl group.
		tlblDiagAar.BackColor = System.Drawing.ColorTranslator.FromOle(dblGreen)
		tlblHoyde.BackColor = System.Drawing.ColorTranslator.FromOle(dblGreen)
		tlblVekt.BackColor = System.Drawing.ColorTranslator.FromOle(dblGreen)
		tlblMidje.BackColor = System.Drawing.ColorTranslator.FromOle(dblGreen)
		tlblRisiko.BackColor = System.Drawing.ColorTranslator.FromOle(dblGreen)
		tlblBT.BackColor = System.Drawing.ColorTranslator.FromOle(dblGreen)
		
		lblHistorikk.BackColor = System.Drawing.ColorTranslator.FromOle(dblBackColor)
		lblTakst.BackColor = System.Drawing.ColorTranslator.FromOle(dblBackColor)
		tlblNavn.BackColor = System.Drawing.ColorTranslator.FromOle(dblBackColor)
		tlblFodt.BackColor = System.Drawing.ColorTranslator.FromOle(dblBackColor)
		TextBox1.BackColor = System.Drawing.ColorTranslator.FromOle(dblBackColor)
		
	End Sub
	Private Sub SettBehandlingsMaal()
		Dim xdato As Date = Now
		' DateDiff by year counts calendar-year boundaries, not birthdays, so one year is taken
		' off before the birthday.
		Dim xAar As Object = DateDiff(DateInterval.Year, mFDato, xdato)
		If xdato < DateAdd(DateInterval.Year, xAar, mFDato) Then xAar = xAar - 1
		' Patients aged 80 or over only get an HbA1c default; every other default applies below
		' 80. A field counts as empty after Trim, so one holding only spaces is also replaced.
		If xAar >= 80 Then
			If txtM_HbA1c.Text.Trim = "" Then txtM_HbA1c.Text = "75  "
		Else
			If txtM_HbA1c.Text.Trim = "" Then txtM_HbA1c.Text = "53   "
			If txtM_KolRatio.Text.Trim = "" Then txtM_KolRatio.Text = ""
			' Written as text with a decimal comma.
			If txtM_LDL.Text.Trim = "" Then txtM_LDL.Text = "2,5  "
			If txtM_Trigl.Text.Trim = "" Then txtM_Trigl.Text = ""
			If txtM_BT.Text.Trim = "" Then txtM_BT.Text = "135/85  "
			
			Dim xH As String = txtHoyde.Text.Trim
			Dim xHoyde As Double
			Dim xKMI As Short
			If xH <> "" Then
				If IsNumeric(xH) = True Then
					xHoyde = CDbl(xH)
					' Heights above 3 are taken as centimetres: 175 becomes 1.75, and 25 × 1.75 ×
					' 1.75 = 76.56, which CShort rounds to 77.
					If xHoyde > 3 Then xHoyde = xHoyde / 100
					If xHoyde > 0 Then xKMI = CShort(25 * xHoyde * xHoyde)
					If txtM_Vekt.Text.Trim = "" Then txtM_Vekt.Text = ""
				End If
			End If
		End If
		
		' The text boxes, whether defaulted or typed, are copied into xML0 slots 47 to 52 before
		' SjekkInnhold(10) is called, so it sees the current targets.
		xML0(47) = txtM_HbA1c.Text
		xML0(48) = txtM_KolRatio.Text
		xML0(49) = txtM_LDL.Text
		xML0(50) = txtM_Trigl.Text
		xML0(51) = txtM_BT.Text
		xML0(52) = txtM_Vekt.Text
		Call SjekkInnhold(10)
		
	End Sub
	Private Sub BeregnRisiko()
		
		Dim xreturn(9) As String
		System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
		Dim xsTmp As String
		Dim vbBullet As String
		Dim i As Short
		Dim rBlodtrykk As Object
		Dim rDiabetesVarighetAar As Object
		Dim rPrediksjonsPeriodeAar As Object
		Dim rAlder As Object
		Dim rKvinne As Object
		Dim rRoyker As Object
		Dim rEtnisitet As Short
		Dim rHDLKolesterol As Object
		Dim rHbA1c As Object
		Dim rKolesterol As Object
		Dim rKolesterolHDLRatio As Object
		Dim rAtrieflimmer As Double
		Dim xBtnFont As Font = CType(System.Windows.Forms.Control.DefaultFont.Clone, Font)
		
		Dim dblBackColor As Double = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.FromArgb(255, 255, 255))
		Dim risikoStr As String
		If mRisikoTip Is Nothing Then mRisikoTip = New ToolTip
		Dim ToolTip1 As ToolTip = mRisikoTip
		
		ToolTip1.AutoPopDelay = 30000
		ToolTip1.InitialDelay = 100
		ToolTip1.ReshowDelay = 100
		
		' Clearing the tooltip first means a message from an earlier run does not survive a later
		' successful calculation.
		ToolTip1.SetToolTip(txtRisiko, "")
		
		Try
			
			rAlder = DateDiff(DateInterval.Year, mFDato, Now)
			' Same birthday correction as in SettBehandlingsMaal: DateDiff counts year boundaries,
			' so one year is subtracted if this year's birthday has not yet come.
			If Now < DateAdd(DateInterval.Year, rAlder, mFDato) Then rAlder = rAlder - 1
			
			' From 80 the risk box is emptied and only the tooltip explains why; nothing else is
			' computed.
			If rAlder >= 80 Then
				txtRisiko.Text = ""
				ToolTip1.SetToolTip(txtRisiko, "Pasienten er eldre enn 80 år. Risikoberegning er derfor ikke aktuelt.")
				Exit Sub
			End If
			
			Dim rFemale As Object
			rFemale = -1
			
			' Only the codes M and K are recognised; anything else stays -1 and is listed as
			' missing sex.
			If mPasKjonn = "M" Then rFemale = 0
			If mPasKjonn = "K" Then rFemale = 1
			rKvinne = rFemale
			
			Dim rRoyk As Object
			rRoyk = -1
			' Checks run in order and later matches win; a caption matching none leaves -1, which
			' reports smoking status as missing.
			If lblRoyk.Caption = "dagligrøyker" Then rRoyk = 2 'Røyker
			If InStr(LCase(lblRoyk.Caption), "x-") > 0 Then rRoyk = 1 'Slutta
			If InStr(LCase(lblRoyk.Caption), "aldri") > 0 Then rRoyk = 0 'Har aldri røykt
			rRoyker = rRoyk
			
			Dim rAF As Object
			rAF = 0
			If lblAtrieflimmer.Caption = "ja" Then rAF = 1
			rAtrieflimmer = rAF
			
			Dim rSyst As Object
			rSyst = -1
			If txtBT.Text.Trim.Length > 0 Then
				' A reading such as 140/90 gives 140 as systolic via SjkNum; an empty box falls
				' back to SistSyst, and with neither the value stays -1.
				Dim xBT() As String = txtBT.Text.Trim.Split("/")
				rSyst = SjkNum(xBT(0))
			ElseIf SistSyst > 0 Then 
				rSyst = SistSyst
			End If
			rBlodtrykk = rSyst
			
			rHbA1c = -1
			If SistHbA1c > 0 Then rHbA1c = SistHbA1c
			
			Dim rKol As Object
			rKol = -1
			If SistKol > 0 Then rKol = SistKol
			rKolesterol = rKol
			
			Dim rHDL As Object
			rHDL = -1
			If SistHdl > 0 Then rHDL = SistHdl
			rHDLKolesterol = rHDL
			
			Dim rKolHDL As Object
			rKolHDL = -1
			' The ratio is only formed when both values are positive, e.g. 5.0 / 1.25 = 4.0;
			' otherwise it stays -1.
			If rKolesterol > 0 And rHDLKolesterol > 0 Then rKolHDL = rKolesterol / rHDLKolesterol
			rKolesterolHDLRatio = rKolHDL
			
			Dim rDiagAar As Object
			rDiagAar = -1
			' Only a four-character numeric year is accepted; a year ten before the current one
			' gives a duration of 10.
			If txtDiagAar.Text.Trim.Length = 4 Then
				If IsNumeric(txtDiagAar.Text.Trim) = True Then
					rDiagAar = CInt(txtDiagAar.Text.Trim)
					rDiagAar = Year(Now) - rDiagAar
				End If
			End If
			rDiabetesVarighetAar = rDiagAar
			
			' rAlder becomes age at diagnosis, e.g. 60 with 10 years of diabetes gives 50. With a
			' missing year the -1 duration adds one, but the year is still reported missing
			' through xreturn(7).
			rAlder = rAlder - rDiabetesVarighetAar
			
			Dim rYears As Object
			rYears = 10
			rPrediksjonsPeriodeAar = rYears
			
			Dim rEthnic As Object
			' Any caption other than the two listed, empty included, counts as code 1, so
			' ethnicity is never reported missing.
			rEthnic = 1 '1=kaukasisk, 2=afrikansk, 3=asiatisk
			If lblEtnisk.Caption = "afrikansk" Then rEthnic = 2
			If lblEtnisk.Caption = "asiatisk" Then rEthnic = 3
			
			rEtnisitet = rEthnic
			
			Cursor.Current = System.Windows.Forms.Cursors.Default
			
			For i = 0 To 8
				xreturn(i) = ""
			Next 
			
			Dim valgtDatamaskin As String
			
			valgtDatamaskin = System.Environment.MachineName
			
			' On one named machine the three cholesterol inputs are replaced by fixed values
			' before the checks, so they never count as missing there.
			If valgtDatamaskin = "DEVPC01.example" Then
				rKolesterolHDLRatio = 3.2
				rHDLKolesterol = 1.0
				rKolesterol = 3.2
			End If
			
			' Each missing input adds its label plus two spaces; only slots 0 to 8 of xreturn are
			' used, and an empty joined string means all inputs are present.
			If rAlder = -1 Then xreturn(0) = "Alder" & "  "
			If rKvinne = -1 Then xreturn(1) = "Kjønnsangivelse" & "  "
			If rRoyker = -1 Then xreturn(2) = "Røykestatus" & "  "
			If rBlodtrykk = -1 Then xreturn(3) = "Blodtrykk" & "  "
			If rHbA1c = -1 Then xreturn(4) = "HBa1c" & "  "
			If rKolesterol = -1 Then xreturn(5) = "Kolesterol" & "  "
			If rHDLKolesterol = -1 Then xreturn(6) = "HDL-kol" & "  "
			If rDiabetesVarighetAar = -1 Then xreturn(7) = "År for første DM diagnose" & "  "
			If rPrediksjonsPeriodeAar = -1 Then xreturn(8) = "Prediksjonsperiode" & "  "
			
			risikoStr = ""
			For i = 0 To 8
				risikoStr = risikoStr & xreturn(i)
			Next i
			
			If risikoStr.Trim = "" Then
				Dim risiko As Object = 0
				' Maps the latest HbA1c linearly before passing it on; 53 gives 53 × 0.09148 +
				' 2.152 ≈ 7.0.
				Dim hba1c As Single = SistHbA1c * 0.09148 + 2.152
				' Known heart disease ends the calculation with an empty risk box.
				If lblHjerte.Caption = "ja" Then
					txtRisiko.Text = ""
					Exit Sub
				End If
				
				Dim rGender As String
				rGender = "M"
				If rKvinne = 1 Then rGender = "F"
				
				Dim rAtf As Boolean
				rAtf = False
				If rAtrieflimmer = 1 Then rAtf = True
				' Call function in UKPDS Dll to calculate risiko
				
				If rAlder >= 20 Then
					' AllRisk only runs when age at diagnosis is at least 20; otherwise risiko
					' stays 0 and the box is cleared further down.
					risiko = AllRisk(CShort(rAlder), CShort(rDiabetesVarighetAar), rGender, rAtrieflimmer, rEtnisitet, CShort(rRoyker), CShort(rBlodtrykk), hba1c, CDbl(rKolesterolHDLRatio), CShort(rPrediksjonsPeriodeAar), 1, 1, 1)
					risiko = risiko * 100 'Multiplise med 100 for å lage fra %
				End If
				
				If risiko > 0 Then
					' Family history raises the result by half, e.g. 12 becomes 18 and is shown as
					' Middels (18%).
					If lblHjerteslekt.Caption = "ja" Then risiko = risiko * 1.5
					
					' Bands: above 50 shows a fixed Høy text, below 15 Lav, 15 to 20 Middels,
					' above 20 Høy, each with the rounded percentage.
					If risiko > 50 Then
						txtRisiko.Text = "Høy (>50%)"
					Else 
						If risiko < 15 Then txtRisiko.Text = "Lav (" & Format(risiko, "##0") & "%)"
						If risiko >= 15 And risiko <= 20 Then txtRisiko.Text = "Middels (" & Format(risiko, "##0") & "%)"
						If risiko > 20 Then txtRisiko.Text = "Høy (" & Format(risiko, "##0") & "%)"
					End If
					
				Else 
					txtRisiko.Text = ""
				End If
			Else 
				' Missing inputs leave the box text unchanged and list the gaps in the tooltip
				' instead.
				ToolTip1.SetToolTip(txtRisiko, "Følgende opplysninger mangler for å kunne beregne risiko:" & vbNewLine & risikoStr)
			End If
			
		Catch ex As Exception
			' Any exception shows the inputs gathered so far and the exception text in the tooltip
			' rather than propagating.
			ToolTip1.SetToolTip(txtRisiko, "Feil i risikoberegning basert på følgende parametre:" & vbNewLine & _
				"Alder: " & rAlder & vbNewLine & _
				"Kvinne: " & rKvinne & vbNewLine & _
				"Røykestatus: " & rRoyker & vbNewLine & _
				"Systolisk blodtrykk: " & rBlodtrykk & vbNewLine & _
				"HbA1c: " & rHbA1c & vbNewLine & _
				"Kolesterol: " & rKolesterol & vbNewLine & _
				"HDL-Kolesterol: " & rHDLKolesterol & vbNewLine & _
				"Kol/HDL ratio: " & rKolesterolHDLRatio & vbNewLine & _
				"Antall år med diabetes: " & rDiabetesVarighetAar & vbNewLine & _
				vbNewLine & "Teknisk feilmelding: " & vbNewLine & ex.ToString)
		End Try
		
	End Sub
	Private Sub CaptureScreen()
		' Create a graphics object from the current form.

		Dim myGraphics As Graphics = Me.CreateGraphics()
		' Get the size of the form.
		Dim s As Size = Me.Size
		' Create a bitmap object from the form's graphics object.
		If memoryImage IsNot Nothing Then memoryImage.Dispose()
		' The previous capture is disposed just above before this one replaces it. The bitmap
		' takes the whole form size, but only the client area is copied into it.
		memoryImage = New Bitmap(s.Width, s.Height, myGraphics)
		Dim myGraphics2 As Graphics = Graphics.FromImage(memoryImage)
		Dim hdcScreen As IntPtr
		Dim hdcBitmap As IntPtr
		'    Save graphics properites.
		hdcScreen = myGraphics.GetHdc
		' Each GetHdc is paired with a ReleaseHdc further down, and the Graphics objects are only
		' disposed after both handles are released.
		hdcBitmap = myGraphics2.GetHdc
		'    Paint the graphics.
		BitBlt(hdcBitmap, 0, 0, Me.ClientRectangle.Width, Me.ClientRectangle.Height, hdcScreen, 0, 0, 13369376)
		'    Release the device context resources back to the operating system.
		myGraphics.ReleaseHdc(hdcScreen)
		myGraphics2.ReleaseHdc(hdcBitmap)
		myGraphics2.Dispose()
		myGraphics.Dispose()
		
	End Sub
	Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
		' Draws the last capture 50 units in from the page's top-left corner; memoryImage must
		' have been set by CaptureScreen before printing starts.
		e.Graphics.DrawImage(memoryImage, 50, 50)
	End Sub
End Class
