Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic


Partial Public Module modSkjSjekk
	
	''' <summary>
	''' Writes "?" back into xML0 for every empty answer it reads. Later readers of xML0 therefore
	''' see "?" rather than "" at indices 20-23, 25-32 and 56-59.
	''' </summary>
	Public Sub GjenopprettMedikamenter()
		' indeks moves forward one step at a time, so each label's index depends on every
		' increment above it. Adding or removing one increment shifts all later labels onto
		' different answers.
		Dim indeks As Integer
		'Diabetesmedisiner
		indeks = 20
		' In Visual Basic a Nothing entry compares equal to "", so unset entries also become "?".
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		' The label is read after the empty check, so an empty answer shows as "?" on the form. If
		' this line were moved above the If, the label would show "" while xML0 still received
		' "?".
		PeldevioDiab.DefInstance.lblKost.Caption = xML0(indeks)
        ' Every label in this method gets the same text in both Caption and ActiveCaption, so a
        ' new label should set both properties to match.
        PeldevioDiab.DefInstance.lblKost.ActiveCaption = xML0(indeks)
		indeks = indeks + 1
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		PeldevioDiab.DefInstance.lblMet.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblMet.ActiveCaption = xML0(indeks)
		indeks = indeks + 1
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		PeldevioDiab.DefInstance.lblSU.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblSU.ActiveCaption = xML0(indeks)
		indeks = indeks + 1
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		PeldevioDiab.DefInstance.lblGlit.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblGlit.ActiveCaption = xML0(indeks)
		
		' Two increments skip index 24, so lblAndreD shows index 25.
		indeks = indeks + 1
		indeks = indeks + 1
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		PeldevioDiab.DefInstance.lblAndreD.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblAndreD.ActiveCaption = xML0(indeks)
		indeks = indeks + 1
		' Index 26 is given "?" when empty but no label shows it. The next increment moves on to
		' 27 for lblIns.
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		indeks = indeks + 1
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		PeldevioDiab.DefInstance.lblIns.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblIns.ActiveCaption = xML0(indeks)
		indeks = indeks + 1
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		PeldevioDiab.DefInstance.lblTromb.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblTromb.ActiveCaption = xML0(indeks)
		indeks = indeks + 1
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		PeldevioDiab.DefInstance.lblWarfarin.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblWarfarin.ActiveCaption = xML0(indeks)
		indeks = indeks + 1
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		PeldevioDiab.DefInstance.lblLipid.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblLipid.ActiveCaption = xML0(indeks)
		indeks = indeks + 1
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		PeldevioDiab.DefInstance.lblACE.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblACE.ActiveCaption = xML0(indeks)
		indeks = indeks + 1
		If xML0(indeks) = "" Then
			xML0(indeks) = "?"
		End If
		' Trace of the block: 25 lblAndreD, 26 no label, 27 lblIns, 28 lblTromb, 29 lblWarfarin,
		' 30 lblLipid, 31 lblACE, so indeks is 32 here, the end of the contiguous block.
		PeldevioDiab.DefInstance.lblAntallBT.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblAntallBT.ActiveCaption = xML0(indeks)
        
        ' The newer drug classes sit at fixed indices 56-59, not after index 32.
        indeks = 56
        ' From here each index is assigned directly rather than incremented. Indices 33-55 are
        ' never checked or shown, and neither is 24.
        If xML0(indeks) = "" Then
            xML0(indeks) = "?"
        End If
        PeldevioDiab.DefInstance.lblGLP1.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblGLP1.ActiveCaption = xML0(indeks)

        indeks = 57
        If xML0(indeks) = "" Then
            xML0(indeks) = "?"
        End If
        PeldevioDiab.DefInstance.lblDPP4.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblDPP4.ActiveCaption = xML0(indeks)

        indeks = 58
        If xML0(indeks) = "" Then
            xML0(indeks) = "?"
        End If
        PeldevioDiab.DefInstance.lblSGLT2.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblSGLT2.ActiveCaption = xML0(indeks)

        ' Index 59 is the highest index read, so xML0 must have an entry at index 59 when this
        ' method runs.
        indeks = 59
        If xML0(indeks) = "" Then
            xML0(indeks) = "?"
        End If
        PeldevioDiab.DefInstance.lblInsulinAdm.Caption = xML0(indeks)
        PeldevioDiab.DefInstance.lblInsulinAdm.ActiveCaption = xML0(indeks)
	End Sub
	
End Module
