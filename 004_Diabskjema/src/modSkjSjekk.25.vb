' Validates and extracts values typed into the diabetes form. SjekkTekstboksVerdi sends the text
' in the shared Tekstnavn editor to a count, year or date check, chosen by which cell lost focus.
' strWashBP pulls a blood pressure pair out of free text, and HentInfodocVerdiFraStreng pulls the
' number that follows a lab name. Smaller helpers append timestamped log lines to an open print
' file, keep only letters and digits, cut out a ten-character date around the first dot, and read
' the build time from a PE file header.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Partial Module modSkjSjekk

    '---------------------------------------------------------------------------------------
	' Rutiner for håndtering av avhengigheter mellom verdier i forskjellige elementer blir lagt her
	'---------------------------------------------------------------------------------------
	
    Public Function SjekkTekstboksVerdi(ByVal LostFocusControl As AxMBActiveLink.AxActiveLink) As String

        Dim tmpSvar As String
        Dim Tekst As String

        SjekkTekstboksVerdi = ""
		' A check runs only when the shared editor Tekstnavn is the cell editor etxtEnter; every
		' other case returns an empty string.
		If Tekstnavn.Name = "etxtEnter" Then '  Finner ut om vi er inne på et av element-cellene
			' Cells named lblX or with no name get no check and fall through to the final empty
			' return.
			If (Not (CType(LostFocusControl, System.Windows.Forms.Control).Name = "lblX")) And (Not (CType(LostFocusControl, System.Windows.Forms.Control).Name = "")) Then
				tmpSvar = ""
				If CType(LostFocusControl, System.Windows.Forms.Control).Name = "lblEgenktr" Then
					tmpSvar = SjekkAntall(Tekstnavn.Text, LostFocusControl)
				ElseIf CType(LostFocusControl, System.Windows.Forms.Control).Name = "lblMosjon" Then 
					tmpSvar = SjekkAntall(Tekstnavn.Text, LostFocusControl)
				ElseIf CType(LostFocusControl, System.Windows.Forms.Control).Name = "lblHypoglyk" Then 
					tmpSvar = SjekkAntall(Tekstnavn.Text, LostFocusControl)
				ElseIf (CType(LostFocusControl, System.Windows.Forms.Control).Name = "lblKoronarDebut") Or (CType(LostFocusControl, System.Windows.Forms.Control).Name = "lblHjerneslagDebut") Or (CType(LostFocusControl, System.Windows.Forms.Control).Name = "lblLaser") Or (CType(LostFocusControl, System.Windows.Forms.Control).Name = "lblAmputasjonDebut") Then 
					' Debut years and laser are checked as years against the year of mFDato, after
					' the text is trimmed. lblFkort uses SjekkDatoFormat, and every remaining cell
					' uses SjekkDato.
					tmpSvar = SjekkAar(Tekstnavn.Text.Trim, mFDato.ToString("yyyy"))
				Else 
					If (CType(LostFocusControl, System.Windows.Forms.Control).Name = "lblFkort") Then 
						tmpSvar = SjekkDatoFormat((Tekstnavn.Text))
					Else 
						tmpSvar = SjekkDato((Tekstnavn.Text))
					End If
				End If
				Return tmpSvar
			End If
		Else
			Return ""
		End If
		Return ""
	End Function
	
	''' <summary>
	''' Tries each Separator in turn and returns the first plausible pair as "sys/dia", or an empty
	''' string. For "BT 145/85" with "/", the left part "BT 145" is read backwards to give 145 and
	''' the right part "85" is read forwards to give 85. Both are in range, so the result is
	''' "145/85".
	''' </summary>
	Function strWashBP(ByVal Text As String, ByVal Separator As String) As String
		Dim TmpString As String
        Dim tmpSep As Integer
        Dim PosNr As Integer
		Dim TekstPos As Integer
		Dim Dosetall As String
		Dim Dosetekst As String
		Dim Asc_TekstPos As String
		Dim Asc_DoseTekst As String
		Dim tmpString1 As String
		Dim tmpString2 As String
		
		strWashBP = ""
		tmpSep = 0
		Dosetall = ""
		Dosetekst = ""
		TmpString = Text
		tmpSep = InStr(TmpString, Separator)
		Do
			If tmpSep > 0 Then
				TekstPos = 1
				' Only the last six characters before the separator are scanned, and that length
				' also limits how many characters of the right part are read.
				tmpString1 = Trim(Left(Text, tmpSep - 1))
				Dim tmpLengde As Integer = tmpString1.Length
				If tmpLengde > 6 Then
					tmpString1 = Right(tmpString1, 6)
					tmpLengde = 6
				End If
				tmpString2 = Trim(Mid(Text, tmpSep + 1))
				PosNr = 0
				' Non-digit characters are skipped, not treated as the end of a number. The left
				' number stops growing at three digits or when it would reach 300, and the right
				' one when it would reach 200.
				Do While (tmpLengde - PosNr) >= 1
					Asc_DoseTekst = ""
					Asc_TekstPos = ""
					Asc_DoseTekst = tmpString1.Substring(tmpLengde - PosNr - 1, 1)
					If IsNumeric(Asc_DoseTekst) Then
						If CDbl(Asc_DoseTekst & Dosetall) < 300 And Dosetall.Length < 3 Then
							Dosetall = Asc_DoseTekst & Dosetall
						End If
					End If
					If PosNr < tmpString2.Length Then Asc_TekstPos = tmpString2.Substring(PosNr, 1)
					If IsNumeric(Asc_TekstPos) Then
						If CDbl(Dosetekst & Asc_TekstPos) < 200 Then
							Dosetekst = Dosetekst & Asc_TekstPos
						End If
					End If
					PosNr = PosNr + 1
				Loop 
				' Replacing the used separator with a single space keeps positions unchanged, so
				' the next InStr finds the following separator and Left/Mid on the original Text
				' still line up.
				TmpString = Left(TmpString, tmpSep - 1) & " " & Mid(TmpString, tmpSep + 1)
				tmpSep = InStr(TmpString, Separator)
			End If
			If IsNumeric(Dosetall) And IsNumeric(Dosetekst) Then
				' A pair is accepted only when systolic is 51 to 299 and diastolic is 21 to 199;
				' otherwise both buffers are cleared and the next separator is tried.
				If CInt(Dosetall) < 300 And CInt(Dosetall) > 50 And CInt(Dosetekst) < 200 And CInt(Dosetekst) > 20 Then
					strWashBP = Dosetall & "/" & Dosetekst
					Exit Do
				Else
					strWashBP = ""
				End If
			End If
			Dosetall = ""
			Dosetekst = ""
		Loop While tmpSep > 0
	End Function
	
	Private Function HentInfodocVerdiFraStreng_alternativ(ByVal LabString As String, ByVal StartPos As Integer, ByVal Provenavn As String) As String()
		
		LabString = "A1C 7,5*, vekt 87"
		
		Dim tmpStringArray() As String
		Dim tmpStringArray2(,) As String
		Dim tmpStrArray As String()
		Dim i As Integer
		Dim ii As Integer
		ReDim tmpStringArray2(0, 1)
		tmpStringArray2.Initialize()
		LabString = System.Text.RegularExpressions.Regex.Replace(LabString, "BT ", " BT:", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
		LabString = System.Text.RegularExpressions.Regex.Replace(LabString, "HbA1c ", " HbA1c:", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
		LabString = System.Text.RegularExpressions.Regex.Replace(LabString, "VEKT ", " VEKT:", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
		LabString = System.Text.RegularExpressions.Regex.Replace(LabString, "Høyde ", " Høyde:", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
		' Puts ## before every word that is followed by a colon. Split then breaks on each #
		' character and drops empty pieces, leaving one "key: value" chunk per item.
		LabString = System.Text.RegularExpressions.Regex.Replace(LabString, "[\._\-\(\)\w]+:", "##$&", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
		tmpStringArray = LabString.Split("##".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
		i = 0
		StartPos = 0
		For i = 0 To (tmpStringArray.Length() - 1)
			ii = tmpStringArray2.GetLength(0)
			StartPos = tmpStringArray(i).IndexOf(":")
			If StartPos = -1 Then StartPos = tmpStringArray(i).IndexOf(" ")
			If StartPos > 0 Then
				If tmpStringArray2(ii - 1, 0) = "" Then
					tmpStringArray2(ii - 1, 0) = tmpStringArray(i).Substring(0, StartPos).Trim
					tmpStringArray2(ii - 1, 1) = tmpStringArray(i).Substring(StartPos + 1).Trim
				Else
					ReDim Preserve tmpStringArray2(ii, 1)
					tmpStringArray2(ii - 1, 0) = tmpStringArray(i).Substring(0, StartPos).Trim
					tmpStringArray2(ii - 1, 1) = tmpStringArray(i).Substring(StartPos + 1).Trim
				End If
			End If
			' A pair with an empty value has its key cleared, so the empty-key test above treats
			' that row as free.
			If tmpStringArray2(ii - 1, 1) = "" Then tmpStringArray2(ii - 1, 0) = ""
		Next i
	End Function
	
	''' <summary>
	''' Returns the first number that follows Provenavn as a separate word, checking the caller's
	''' hit StartPos and then every later hit. For " HbA1c 7,5 vekt 87" with StartPos 1, the text
	''' after the name is "7,5 vekt 8", which is cut at the space to "7,5" and returned as "7.5".
	''' </summary>
	Private Function HentInfodocVerdiFraStreng(ByVal FullStreng As String, ByVal StartPos As Integer, ByVal Provenavn As String) As String
		
		Dim tmpArray(0) As Integer
		
		Dim i As Integer
        Dim tekst As String
        Dim LengdeTillegg As Integer
		
		Try
			tmpArray(0) = StartPos
			Do While StartPos <> -1
				StartPos = FullStreng.IndexOf(Provenavn, StartPos + 1)
				If StartPos > -1 Then ' Dersom det finnes flere treff i samme Infodoc-linje
					ReDim Preserve tmpArray(tmpArray.Length)
					tmpArray(tmpArray.Length - 1) = StartPos
				End If
			Loop 
			
			i = 0
			For i = 0 To (tmpArray.Length - 1)
				StartPos = tmpArray(i)
				tekst = ""
				'Legger til hele siste ord - det kan være et tall i et LabPar.
				LengdeTillegg = FullStreng.Length - (StartPos + 1 + Provenavn.Length)
				' At most ten characters are taken after the name and one separator character. A
				' name at the very end makes the length negative, so Substring throws and the
				' outer handler returns an empty string.
				If LengdeTillegg > 10 Then LengdeTillegg = 10
                tekst = FullStreng.Substring(StartPos + 1 + Provenavn.Length, LengdeTillegg).Trim
				Dim OK As Boolean
				OK = True
				Try
					' The character right after the name must be a space or a colon, and the one
					' before it a space. For a hit at index 0, Mid gets start 0 and throws, and
					' the handler then accepts the hit.
					If Not (Mid(FullStreng, StartPos + 1 + Provenavn.Length, 1) = " " Or Mid(FullStreng, StartPos + 1 + Provenavn.Length, 1) = ":") Then OK = False
					If Not (Mid(FullStreng, StartPos, 1) = " ") Then OK = False
				Catch Ex As Exception
					OK = True
				End Try
				
				If OK Then
					If InStr(tekst, " ") > 0 Then tekst = Left(tekst, InStr(tekst, " ")).Trim
					If tekst.EndsWith(".") Or tekst.EndsWith(",") Then tekst = Left(tekst, tekst.Length - 1)
					tekst = tekst.Replace(",", ".")
					'dermed godkjennes innholdet vha. IsNumeric
					Dim j As Integer
					j = 0
					For j = 0 To tekst.Length - 1
						' Keeps only the leading run of digits and dots, so "87kg" becomes "87".
						If Not (IsNumeric(tekst.Substring(j, 1)) Or tekst.Substring(j, 1) = ".") Then
							tekst = Left(tekst, j)
							Exit For
						End If
					Next 
					If tekst <> "" Then Return tekst
				End If
			Next 
		Catch Ex As Exception
			Return ""
		End Try
		Return ""
	End Function
	
	Public Sub LoggStatus(ByVal Message As String)
		
		Try
			' Writes to file number PrintNr, which must already be open. Any failure is ignored,
			' so logging never interrupts the caller.
			Print(PrintNr, Now.ToString("dd.MM.yyyy HH:mm:ss  ") & Message & vbCrLf)
		Catch ex As Exception
			Dim OK As Boolean = True
		End Try
	End Sub
	
	Public Function CleanString(ByVal InString As String) As String
		
		Dim i As Integer
		Dim tmpStr As String
		Dim j As Integer
		
		For i = 0 To (InString.Length() - 1)
			tmpStr = InString.Substring(i, 1)
			j = Asc(tmpStr)
			' Keeps ASCII letters and digits plus six letter codes above 127, dropping spaces and
			' punctuation; the result is built up in the function's own return value.
			If (j >= 65 And j <= 90) Or (j >= 97 And j <= 122) Then CleanString = CleanString & tmpStr
			If j = 198 Or j = 230 Or j = 216 Or j = 248 Or j = 197 Or j = 229 Then CleanString = CleanString & tmpStr
			If (j >= 48 And j <= 57) Then CleanString = CleanString & tmpStr
		Next 
	End Function
	
	Public Function ExtractDateFromString(ByVal InputString As String) As String
        Dim RetVal As String = ""
		Try
			' Sets the shared variable pos, then takes ten characters starting two before the
			' first dot, which fits a dd.mm.yyyy layout. If there is no dot, the dot is before
			' index 2, or too few characters remain, the call throws and an empty string is
			' returned.
			pos = InputString.IndexOf(".")
			RetVal = InputString.Substring(pos - 2, 10)
		Catch Ex As Exception
			Return ""
		End Try
		Return RetVal
	End Function
	
	Public Function GetPEDate(ByVal filename As String) As Date
		
		Dim BuildDate As UInteger
		
		Using fs As Stream = New System.IO.FileStream(filename, FileMode.Open, FileAccess.Read)
			Using bReader As BinaryReader = New BinaryReader(fs)
				
				'Get this from http://www.microsoft.com/whdc/system/platform/firmware/PECOFF.mspx
				fs.Position = &H3CL
				'PE offset is stored @ 0x3c - file offset
				
				Dim PEHeaderOffset As UInteger = bReader.ReadUInt32()
				
				fs.Position = PEHeaderOffset
				'We are now at the Win32 PE File Header, skip the PE\0\0 marker
				
				Dim tU32 As Object = bReader.ReadUInt32()
				
				'Machine (2 bytes) and number of sections (2 bytes)
				'Now we are at offset 4 bytes from PE offset
				
				Dim tU16 As Object = bReader.ReadUInt16()
				tU16 = bReader.ReadUInt16()
				
				' After the machine and section-count fields comes the header time stamp, in
				' seconds since the Unix epoch in UTC.
				BuildDate = bReader.ReadUInt32()
				
			End Using
		End Using
		
		Dim dtDate As New Date(1970, 1, 1, 0, 0, 0)
		
		dtDate = dtDate.AddSeconds(BuildDate)
		' Converts to local time by adding only the whole-hour part of the current zone's UTC
		' offset, so zones with a half-hour offset lose the minutes.
		dtDate = dtDate.AddHours(TimeZone.CurrentTimeZone.GetUtcOffset(dtDate).Hours)
		Return dtDate
	End Function
End Module
