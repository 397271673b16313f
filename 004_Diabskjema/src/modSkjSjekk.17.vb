' Holds the shared checking and conversion routines for a diabetes form: filling the default
' answer array xML0, readers that replace DBNull with default values, a two-way converter between
' a seven-character patient code and a nine-digit number, number extraction from free text,
' locking of form controls, and validators for year, height, weight, waist and blood pressure. The
' validators share a contract: empty input returns "" with ValueError False, rejected input shows
' a message box, sets ValueError True and returns "Error", and accepted input returns the
' normalized value. TekstTab and TekstTabStop work on the shared Tekstnavn text box and Sjekknavn
' check control, clearing the text and setting its tab stop from the check control's caption.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Module modSkjSjekk

	'=========================================================
	'RUTINE FOR SKJEMASJEKK
	'=========================================================

    'Variabler til kontroll av systolisk og diastolisk blodtrykk
    '====================================================================================


    Private Sub FyllTomArray()
        Dim i As Integer
        ' Marks the form as new before filling defaults; each slot gets "?" or "" as its starting
        ' value, and the trailing comments name the control each slot belongs to.
        NyttSkjema = True
        i = 0
        xML0(i) = "?"
        i = i + 1
        xML0(i) = "?" 'chkDiabType
        i = i + 1
        xML0(i) = "" 'chkKurs
        i = i + 1
        xML0(i) = "?" 'chkFotpuls
        i = i + 1
        xML0(i) = "" 'chkVibra
        i = i + 1
        xML0(i) = "" 'chkEgenktr
        ' The absolute assignments of i at 6, 17, 20 and 33 equal where the running count already
        ' stands, so they act as checkpoints; a slot added before one of them would be overwritten
        ' unless the checkpoint is moved too.
        i = 6
        xML0(i) = "" 'chkRoyk
        i = i + 1
        xML0(i) = "" 'chkMosjon
        i = i + 1
        xML0(i) = "" 'chkOye
        i = i + 1
        xML0(i) = "" 'chkIndremed
        i = i + 1
        xML0(i) = "?" 'chkForeldreBarn
        i = i + 1
        xML0(i) = "?" 'chkHjerteslekt
        i = i + 1
        xML0(i) = "?" 'chkEtnisk
        i = i + 1
        xML0(i) = "?" 'chkKost
        i = i + 1
        xML0(i) = "?" 'chkMet
        i = i + 1
        xML0(i) = "?" 'chkSU
        i = i + 1
        xML0(i) = "?" 'chkGLP1
        i = 17
        xML0(i) = "?" 'chkGlit
        i = i + 1
        xML0(i) = "?" 'chkAndreD
        i = i + 1
        xML0(i) = "?" 'chkIns
        i = 20
        xML0(i) = "?" 'chkTromb
        i = i + 1
        xML0(i) = "?" 'chkWarfarin
        i = i + 1
        xML0(i) = "?" 'chkLipid
        i = i + 1
        xML0(i) = "?" 'chkACE
        i = i + 1
        xML0(i) = "?" 'chkAntallBT
        i = i + 1
        xML0(i) = "?" 'chkHjerte
        i = i + 1
        xML0(i) = "?" 'chkKoronarDebut
        i = i + 1
        xML0(i) = "?" 'chkAtrieflimmer
        i = i + 1
        xML0(i) = "?" 'chkHjerne
        i = i + 1
        xML0(i) = "?" 'chkHjerneslagDebut
        i = i + 1
        xML0(i) = "?" 'chkRetinopati
        i = i + 1
        xML0(i) = "?" 'chkSyn
        i = i + 1
        xML0(i) = "?" 'chkNyrepat
        i = 33
        xML0(i) = "?" 'chkHypoglyk
        i = i + 1
        xML0(i) = "" 'chkLaser
        i = i + 1
        xML0(i) = "?" 'chkFkort
        i = i + 1
        xML0(i) = "?" 'txtDiagAar
        i = i + 1
        xML0(i) = "" 'txtMidje
        i = i + 1
        xML0(i) = "?" 'chkAntallBT
        i = i + 1
        xML0(i) = "" 'txtBT
        i = i + 1
        xML0(i) = "?" 'txtM_HbA1c
        i = i + 1
        xML0(i) = "?" 'txtM_KolRatio
        i = i + 1
        xML0(i) = "?" 'txtM_LDL
        i = i + 1
        xML0(i) = "?" 'txtM_Trigl
        i = i + 1
        xML0(i) = "?" 'txtM_BT
        i = i + 1
        xML0(i) = "?" 'txtM_Vekt
        i = i + 1
        xML0(i) = "?" 'txtKMI
        ' The running count ends at slot 46 (txtKMI), so slots 47 to 52 are not written here;
        ' slots 53 and 54 start as "1" together with the shared BekreftetS and BekreftetO flags,
        ' and ControlLockStatus reads BekreftetO to decide whether the confirm button is shown.
        xML0(53) = "1" 'chkFerdig
        BekreftetS = 1
        xML0(54) = "1" 'lblVis
        BekreftetO = 1
        ' From slot 55 on, each index is set explicitly, up to slot 70.
        i = 55
        xML0(i) = "?" 'lblEndret
        i = 56
        xML0(i) = "?" 'lblBekreft
        i = 57
        xML0(i) = "?" 'chkBekreft
        i = 58
        xML0(i) = "?" 'txtRisk
        i = 59
        xML0(i) = "?" 'lblRisk
        i = 60
        xML0(i) = "" 'altList
        i = 61
        xML0(i) = "?" 'chkAntallBT
        i = 62
        xML0(i) = "?" 'chkAntallBT
        i = 63
        xML0(i) = "?" 'chkAntallBT
        i = 64
        xML0(i) = "?" 'chkAntallBT
        i = 65
        xML0(i) = "?" 'chkAntallBT
        i = 66
        xML0(i) = "?" 'chkAntallBT
        i = 67
        xML0(i) = "" 'lblFeltListe
        i = 68
        xML0(i) = "?" 'chkAntallBT
        i = 69
        xML0(i) = "?" 'chkAntallBT
        i = 70
        xML0(i) = "?" 'chkAntallBT

    End Sub

    Public Sub LagreAvbrytDiabData()
        Dim Tekst As String
        Dim Forige As String
        Dim FystTall As Boolean
        Dim ItemOK As Boolean
        Dim DatoOK As Boolean
        Dim FantSkjema As Boolean

        Tekst = ""
        FystTall = False
    End Sub

    ''' <summary>
    ''' Returns the value as Double when it is numeric and 0 when it is DBNull or not numeric, so
    ''' callers cannot tell a stored zero from a missing value.
    ''' </summary>
    Public Function SjkNum(ByVal InnVarN As Object) As Double
        Dim UtVar As Double
        UtVar = 0
        If Not IsDBNull(InnVarN) Then
            If IsNumeric(InnVarN) Then UtVar = InnVarN
        End If

        SjkNum = UtVar
    End Function
    ''' <summary>
    ''' Returns the text, or a single space when the value is DBNull or has zero length; a space
    ''' rather than "" is the empty marker here.
    ''' </summary>
    Public Function SjkTxt(ByVal InnVarT As Object) As String
        Dim UtVar As String
        UtVar = " "
        If Not IsDBNull(InnVarT) Then
            If Len(InnVarT) > 0 Then UtVar = InnVarT
        End If
        SjkTxt = UtVar
    End Function
    ''' <summary>
    ''' Converts a numeric value to text cut to at most InnAnt characters, for example 12345 with
    ''' InnAnt 3 gives "123"; DBNull, non-numeric input or an InnAnt of 0 yields a single space.
    ''' </summary>
    Public Function SjkTxt2(ByVal InnVarN As Object, ByRef InnAnt As Short) As String
        Dim UtVar As String
        UtVar = " "
        If Not IsDBNull(InnVarN) Then
            If IsNumeric(InnVarN) Then UtVar = InnVarN
        End If
        If Len(UtVar) > InnAnt Then UtVar = VB.Left(UtVar, InnAnt)
        If UtVar = "" Then UtVar = " "
        SjkTxt2 = UtVar
    End Function
    ''' <summary>
    ''' Returns the value as a date, or the OLE Automation zero date from FromOADate(0) when it is
    ''' DBNull or not accepted by IsDate, so that value serves as the no-date marker.
    ''' </summary>
    Public Function SjkDato(ByVal InnVarD As Object) As Date
        Dim UtVar As Date
        UtVar = System.DateTime.FromOADate(0)
        If Not IsDBNull(InnVarD) Then
            If IsDate(InnVarD) Then UtVar = InnVarD
        End If

        SjkDato = UtVar

    End Function

    ''' <summary>
    ''' Converts between the seven-character patient code and its numeric form; TilNum True goes
    ''' from code to number, False goes back, and any broken rule on either path returns "0" instead
    ''' of a partial result. The code holds a two-digit value 01–31, one letter A–Z and four hex
    ''' digits, and the number is value*10000000 + letterPosition*100000 + hexValue. Example:
    ''' "12B00FF" has hex 00FF = 255 and B = 2, giving 12*10000000 + 2*100000 + 255 = "120200255";
    ''' the reverse path turns "120200255" back into "12B00FF".
    ''' </summary>
    Public Function KonvPasID(ByRef InnPasID As String, ByRef TilNum As Boolean) As String
        Dim Feil As Boolean
        Dim pasNum, Pos, Pos2 As Integer
        Dim DelT As String

        Dim Aar As String
        Dim AarNum As Integer

        Dim ResPasID As String

        Dim IntX As Short
        Dim Hjelp As String

        Dim VDelt As String
        Dim EnsAuto As Boolean

        Feil = False
        pasNum = 0
        ResPasID = ""

        'Håndterer det som evt. kommer inn med Null ==> EnsAuto settes til False
        EnsAuto = False
        If Not IsDBNull(TilNum) Then EnsAuto = TilNum

        If TilNum Then
            'Teste at ID har 7 tegn
            If Len(InnPasID) <> 7 Then
                Feil = True
            Else
                ' Characters 4 to 7 are read as hexadecimal digits: digits keep their value and
                ' letters A to F map to 10 to 15 through their alphabet position plus 9; a letter
                ' past F flags an error, though the loop still runs to the end.
                For IntX = 4 To 7
                    VDelt = Mid(InnPasID, IntX, 1)
                    If IsNumeric(VDelt) Then
                        Pos = CInt(VDelt)
                    Else
                        Pos = InStr(1, "ABCDEFGHIJKLMNOPQRSTUVWXYZ", VDelt)
                        'Teste at bokstavsifre er innen alfabetets 6 første bokstaver
                        If Pos < 1 Or Pos > 6 Then Feil = True
                        Pos = Pos + 9
                    End If
                    ' Shifts the running value one hex digit left, so "00FF" accumulates 0, 0, 15
                    ' and then 255.
                    pasNum = (pasNum * 16) + Pos
                Next
                Pos2 = InStr(1, "ABCDEFGHIJKLMNOPQRSTUVWXYZ", Mid(InnPasID, 3, 1))
                If Pos2 = 0 Then Feil = True
                ' The letter position 1–26 takes the hundred-thousands place; the hex part tops
                ' out at FFFF = 65535, so it never reaches into that place.
                pasNum = (Pos2 * 100000) + pasNum
                Aar = Left(InnPasID, 2)
                'Teste at verdi er innen datointervallet 1-31
                If IsNumeric(Aar) Then
                    Pos2 = CInt(Aar)
                Else
                    Feil = True
                End If
                If Pos2 < 1 Or Pos2 > 31 Then Feil = True
                ' The leading value takes the ten-millions place, so the largest valid code gives
                ' 31*10000000 + 26*100000 + 65535 = 312665535, which still fits in Integer.
                pasNum = (Pos2 * 10000000) + pasNum
            End If
            If Not Feil Then ResPasID = CStr(pasNum)
        Else

            ' Reverse path: the number must have 8 or 9 digits; an 8-digit number gets a leading
            ' zero so the fixed positions below line up, e.g. "20200255" becomes "020200255" and
            ' yields "02B00FF".
            Aar = " "

            If Not IsDBNull(InnPasID) Then Aar = InnPasID
            If Len(Aar) < 8 Then
                Feil = True
            End If
            If Len(Aar) > 9 Then
                Feil = True
            End If
            If Len(Aar) = 8 Then Aar = "0" & Aar 'Utvider til 9 tegn med ledende null
            If Not IsNumeric(Aar) Then Feil = True
            DelT = Left(Aar, 2)

            'Siffer for fødsel 1 tom. 31
            If DelT < "01" Or DelT > "31" Then
                Feil = True
            End If

            Hjelp = Mid(Aar, 3, 2)
            'Siffer for 2 neste siffer 1 tom. 26 som skal være bokstaver i alfabetet
            If Hjelp < "01" Or Hjelp > "26" Then
                Feil = True
            Else
                VDelt = Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", CInt(Hjelp), 1)
            End If
            If Not Feil Then ResPasID = DelT & VDelt

            ' The last five digits hold the hex part as a decimal number; values above 65535
            ' cannot be written as four hex digits and are rejected.
            Aar = Right(Aar, 5)
            AarNum = -1
            If IsNumeric(Aar) Then AarNum = CInt(Aar)
            If AarNum < 0 Or AarNum > 65535 Then
                Feil = True
            End If

            If Not Feil Then
                ' Hex gives uppercase digits without padding, so zeros are prepended up to four
                ' characters: 255 gives "FF" and then "00FF".
                Hjelp = Hex(AarNum)
                Do While Len(Hjelp) < 4
                    Hjelp = "0" & Hjelp
                Loop

                ResPasID = ResPasID & Hjelp
            End If

        End If
        If Feil Then
            KonvPasID = "0"
        Else
            KonvPasID = ResPasID
        End If

    End Function

    'Trekke ut tall-verdier fra tekst:
    Public Function TrekkTall(ByRef InnTxt As Object) As Double
        'Omgjør fortrinnsvis tekst til en tallverdi

        'Den vil trekke ut tall fra en tekst fra begynnelsen

        'Det tildeles et negativt tall som Val() ikke gir ((-5 * 10^6, dvs -5.0E+6 ))

        Dim Ut As String
        Dim XTall As Double

        ' Reads the leading number from free text: commas become dots for Val, percent signs
        ' become spaces, and characters before the first digit are dropped; a minus sign survives
        ' only when the next non-space character is a digit, otherwise the text is emptied. Empty
        ' remaining text or any exception gives the sentinel -5000000, which differs from any zero
        ' result. Example: "ca-7,5%" becomes "ca-7.5 ", loses "c" and "a", keeps "-" because "7"
        ' follows, and Val returns -7.5.
        Ut = ""
        Try
            ' Assigning to String converts the argument, and a value that cannot be converted,
            ' such as DBNull, raises an exception that the Catch turns into the sentinel.
            Ut = InnTxt
            If Len(Ut) > 0 Then
                Dim Pos As Short
                Pos = InStr(1, Ut, ",")
                Do While Pos > 0
                    ' Forsøker å konvertere komma til punktum
                    Ut = VB.Left(Ut, Pos - 1) & "." & VB.Right(Ut, Len(Ut) - Pos)
                    Pos = InStr(1, Ut, ",")
                Loop
                Pos = InStr(1, Ut, "%")
                Do While Pos > 0
                    Ut = VB.Left(Ut, Pos - 1) & " " & VB.Right(Ut, Len(Ut) - Pos)
                    Pos = InStr(1, Ut, "%")
                Loop
            End If

            Dim Test As String
            Dim IntX As Short

            ' Each pass either stops at a digit or removes one leading character, so "HbA1c 7" is
            ' cut to "1c 7" and Val returns 1, as Val stops at the first character that cannot
            ' continue a number.
            Do While Len(Ut) > 0
                Test = Left(Ut, 1)
                If IsNumeric(Test) Then
                    Exit Do
                Else
                    If Test = "-" Then
                        If Len(Ut) = 1 Then
                            Ut = ""
                            Exit Do
                        End If
                        ' Spaces between the minus and the digit are skipped by this scan and are
                        ' also ignored by Val, so "- 4" gives -4.
                        For IntX = 2 To Len(Ut)
                            Test = Mid(Ut, IntX, 1)
                            If IsNumeric(Test) Then
                                GoTo tallfunnet
                            ElseIf Test <> " " Then
                                Ut = Right(Ut, Len(Ut) - 1)
                                Exit For
                            End If
                        Next
                        ' Reached when the scan ends without finding a digit, including after a
                        ' non-space character was met, so the remaining text is discarded and the
                        ' sentinel follows.
                        Ut = ""
                    Else
                        Ut = Right(Ut, Len(Ut) - 1)
                    End If
                End If
            Loop
tallfunnet:

            XTall = -5000000
            If Len(Ut) > 0 Then XTall = Val(Ut)

            TrekkTall = XTall


        Catch exc As Exception
            TrekkTall = (-5000000)

        End Try


    End Function
    'Trekke ut tall-verdier fra tekst:
    Public Function TrekkTall_OLD(ByRef InnTxt As Object) As Single
        'Omgjør fortrinnsvis tekst til en tallverdi

        'Den vil trekke ut tall fra en tekst fra begynnelsen

        'Det tildeles et negativt tall som Val() ikke gir ((-5 * 10^6, dvs -5.0E+6 ))

        Dim Ut As String
        Dim XTall As Double

        ' Variant of TrekkTall that trims the input, treats DBNull as empty instead of catching
        ' exceptions, and narrows the result to Single; the same -5000000 sentinel marks text
        ' without a number.
        Ut = ""
        If Not IsDBNull(InnTxt) Then Ut = Trim(InnTxt)

        If Len(Ut) > 0 Then
            Dim Pos As Short
            Pos = InStr(1, Ut, ",")
            Do While Pos > 0
                ' Forsøker å konvertere komma til punktum
                Ut = VB.Left(Ut, Pos - 1) & "." & VB.Right(Ut, Len(Ut) - Pos)
                Pos = InStr(1, Ut, ",")
            Loop
            Pos = InStr(1, Ut, "%")
            Do While Pos > 0
                Ut = VB.Left(Ut, Pos - 1) & " " & VB.Right(Ut, Len(Ut) - Pos)
                Pos = InStr(1, Ut, "%")
            Loop
        End If

        Dim Test As String
        Dim IntX As Short

        Do While Len(Ut) > 0
            Test = Left(Ut, 1)
            If IsNumeric(Test) Then
                Exit Do
            Else
                If Test = "-" Then
                    If Len(Ut) = 1 Then
                        Ut = ""
                        Exit Do
                    End If
                    For IntX = 2 To Len(Test)
                        Test = Mid(Ut, IntX, 1)
                        If IsNumeric(Test) Then
                            GoTo tallfunnet
                        ElseIf Test <> " " Then
                            Ut = Right(Ut, Len(Ut) - 1)
                            Exit For
                        End If
                    Next
                    Ut = ""
                Else
                    Ut = Right(Ut, Len(Ut) - 1)
                End If
            End If
        Loop
tallfunnet:

        XTall = -5000000
        If Len(Ut) > 0 Then XTall = Val(Ut)

        TrekkTall_OLD = XTall
    End Function

    Private Sub ControlLockStatus(ByVal EnableControlStatus As Boolean)

        ' Locks or unlocks the shared form instance: False makes the listed text boxes read-only
        ' and disables saving, the completion check and both links, and True reverses that.
        With PeldevioDiab.DefInstance

            Dim aControl() As TextBox = {.txtBT, .txtDiagAar, .txtHoyde, .txtKMI, .txtM_BT, .txtM_HbA1c,
                .txtM_KolRatio, .txtM_LDL, .txtM_Trigl, .txtM_Vekt, .txtMidje, .txtRisiko, .txtVekt}

            Dim i As Integer = 0
            Dim myReadOnly As Boolean = False
            If EnableControlStatus = False Then
                myReadOnly = True
            End If
            For i = 0 To aControl.Length - 1
                aControl(i).ReadOnly = myReadOnly
            Next
            aControl = Nothing

            Dim bControl() As Control = {.chkSamtykke, .chkDiabType, .chkKurs,
                .chkFotpuls, .chkVibra, .chkEgenktr, .chkRoyk, .chkMosjon, .chkOye, .chkIndremed,
                .chkForeldreBarn, .chkHjerteslekt, .chkEtnisk, .chkKost, .chkMet, .chkSU, .chkGlit, .chkGLP1, .chkAndreD,
                .chkIns, .chkTromb, .chkWarfarin, .chkLipid, .chkACE, .chkAntallBT, .chkHjerte, .chkKoronarDebut,
                .chkAtrieflimmer, .chkHjerne, .chkHjerneslagDebut, .chkRetinopati, .chkSyn, .chkNyrepat, .chkSirkulasjon,
                .chkAmputasjon, .chkSaar, .chkHypoglyk, .chkLaser, .chkFkort}

            i = 0

            For i = 0 To bControl.Length - 1
            Next
            bControl = Nothing

            Dim btnControl() As Control = {.btnSave}
            i = 0
            For i = 0 To btnControl.Length - 1
                btnControl(i).Enabled = EnableControlStatus
            Next
            btnControl = Nothing

            .chkFerdig.Enabled = EnableControlStatus
            .btnSave.Enabled = EnableControlStatus
            .LinkLblSamtykke.Enabled = EnableControlStatus
            .LinkKopier.Enabled = EnableControlStatus

            ' On enabling, the confirm label and button are shown only when NyAarsKontroll is set
            ' and BekreftetO is 0, and are otherwise left as they were; on disabling they are
            ' hidden together with altList.
            If EnableControlStatus = True Then
                If NyAarsKontroll And BekreftetO = 0 Then
                    .lblBekreft.Visible = EnableControlStatus
                    .btnBekreft.Visible = EnableControlStatus
                End If
            Else
                .lblBekreft.Visible = EnableControlStatus
                .btnBekreft.Visible = EnableControlStatus
                .altList.Visible = False

            End If
            ' lblEndret visibility follows the flag in both cases.
            .lblEndret.Visible = EnableControlStatus

        End With

    End Sub

    Public Sub JusterTekst()

        ' Does nothing when no text box is held in Tekstnavn; otherwise the text is trimmed and
        ' padded with two trailing spaces.
        If (Tekstnavn Is Nothing = False) Then
            Dim aLen As Short
            aLen = Len(Tekstnavn.Text)

            With Tekstnavn
                .Text = Trim(.Text)
                .Text = .Text & "  "
            End With
        End If
    End Sub

    Public Sub SettKomma()
        Dim Ut As String

        With Tekstnavn
            ' The Mid statement replaces only the character at the first dot, so "7.5" becomes
            ' "7,5" and any later dots stay.
            If InStr(.Text, ".") > 0 Then
                Ut = .Text
                Mid(Ut, InStr(.Text, ".")) = ","
                .Text = Ut
            End If
        End With
    End Sub

    Public Sub SettPunkt()

        'Erstatte komma med punktum

        Dim Ut As String

        With Tekstnavn
            ' Mirror of SettKomma: only the first comma becomes a dot, so "7,5" becomes "7.5".
            If InStr(.Text, ",") > 0 Then
                Ut = .Text
                Mid(Ut, InStr(.Text, ",")) = "."
                .Text = Ut
            End If
        End With
    End Sub

    Public Sub Msg4siffer()
        MsgBox("FEIL I ÅRSTALL! Feltet må bestå av 4 siffer", MsgBoxStyle.Exclamation)
    End Sub
    Public Sub TekstTabStop()

        ' Unless the last key recorded in TastNede was Space, TekstTab clears the text and sets
        ' the tab stop from the caption; a Space keeps the text and enables the tab stop. TastNede
        ' is then reset, and a caption of "?" or "nei" turns the tab stop off in either case.
        If TastNede <> Keys.Space Then
            TekstTab()
        Else
            Tekstnavn.TabStop = True
        End If

        TastNede = 0
        With Sjekknavn
            If .Caption = "?" Then
                Tekstnavn.TabStop = False
            ElseIf .Caption = "nei" Then
                Tekstnavn.TabStop = False
            End If
        End With
    End Sub

    Public Function SjekkAar(ByVal Aarstall As String, ByVal FodtAarstall As String) As String

        Dim SysAar As Short

        ' Plus signs are removed before checking, so a leading plus is accepted and the returned
        ' year carries none.
        Aarstall = Aarstall.Trim
        Aarstall = Aarstall.Replace("+", "")

        If Aarstall = "" Then
            ValueError = False
            SjekkAar = ""
            Exit Function
        End If

        ' Current calendar year; the week arguments have no effect on the year part.
        SysAar = CInt(DatePart(DateInterval.Year, VB.DateAndTime.Today, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))

        ValueError = False

        If Not IsNumeric(Trim(Aarstall)) Then
            ValueError = True
            MsgBox("FEIL I ÅRSTALL! Inntastingen må være numerisk i formatet åååå", VB.MsgBoxStyle.Exclamation)
            SjekkAar = "Error"
            Exit Function
        End If
        ' Accepts years from 150 years before the current year up to the current year; a future
        ' year gives a negative difference and is rejected.
        If (SysAar - CInt(Trim(Aarstall)) > 150) Or (SysAar - CInt(Trim(Aarstall)) < 0) Then
            ValueError = True
            MsgBox("FEIL I ÅRSTALL! Må angis i formatet åååå og verdien må være rimelig!", VB.MsgBoxStyle.Exclamation)
            SjekkAar = "Error"
            Exit Function
        End If

        ' FodtAarstall must convert with CInt; a year equal to the birth year is accepted.
        If CInt(Aarstall) < CInt(FodtAarstall) Then
            ValueError = True
            MsgBox("FEIL I ÅRSTALL! Det er angitt før pasientens fødselsår!", VB.MsgBoxStyle.Exclamation)
            SjekkAar = "Error"
            Exit Function
        Else
            ValueError = False
        End If

        SjekkAar = Aarstall
    End Function

    Public Function SjekkHoyde(ByVal strHoyde As String) As String

        Dim dHoyde As Double


        ' Dots become commas before IsNumeric and CDbl, which parse by the current culture, so the
        ' check expects comma as the decimal separator and reads "180.5" as 180,5; heights from 50
        ' to 220 inclusive pass, and the returned text is formatted by the culture too.
        strHoyde = strHoyde.Trim
        strHoyde = strHoyde.Replace(".", ",")


        If strHoyde = "" Then
            ValueError = False
            SjekkHoyde = ""
            Exit Function
        End If

        ValueError = False


        If Not IsNumeric(strHoyde) Then
            ValueError = True
            MsgBox("Feltet kan bare inneholde tall og komma!", VB.MsgBoxStyle.Exclamation, "MELDING")
            SjekkHoyde = "Error"
            Exit Function
        End If

        dHoyde = CDbl(strHoyde)

        If dHoyde > 220 Or dHoyde < 50 Then
            ValueError = True
            MsgBox("Urimelig verdi for høyde!", VB.MsgBoxStyle.Exclamation, "MELDING")
            SjekkHoyde = "Error"
            Exit Function
        End If

        Return dHoyde.ToString

    End Function
    Public Function SjekkVekt(ByVal strVekt As String) As String

        Dim dVekt As Double

        strVekt = strVekt.Trim
        ' Same dot-to-comma handling as SjekkHoyde; weights from 25 to 250 inclusive pass.
        strVekt = strVekt.Replace(".", ",")

        If strVekt = "" Then
            ValueError = False
            SjekkVekt = ""
            Exit Function
        End If

        ValueError = False

        If Not IsNumeric(strVekt) Then
            ValueError = True
            MsgBox("Feltet kan bare inneholde tall og komma!", VB.MsgBoxStyle.Exclamation, "MELDING")
            SjekkVekt = "Error"
            Exit Function
        End If

        dVekt = CDbl(strVekt)
        If dVekt > 250 Or dVekt < 25 Then
            ValueError = True
            MsgBox("Urimelig verdi for vekt!", VB.MsgBoxStyle.Exclamation, "MELDING")
            SjekkVekt = "Error"
            Exit Function
        End If

        Return dVekt.ToString

    End Function

    Public Function SjekkMidje(ByVal strMidje As String) As String

        Dim dMidje As Double = 0.0

        strMidje = strMidje.Trim
        ' Same dot-to-comma handling; waist values from 40 to 250 inclusive pass, and ValueError
        ' is cleared only once every check has passed.
        strMidje = strMidje.Replace(".", ",")


        If strMidje = "" Then
            ValueError = False
            SjekkMidje = ""
            Exit Function
        End If

        If Not IsNumeric(strMidje) Then
            ValueError = True
            MsgBox("Kun tall er tillatt i feltet!", VB.MsgBoxStyle.Exclamation, "MELDING")
            SjekkMidje = "Error"
            Exit Function
        End If

        dMidje = CDbl(strMidje)
        If dMidje > 250 Or dMidje < 40 Then
            ValueError = True
            MsgBox("Urimelig verdi for midjemål!", VB.MsgBoxStyle.Exclamation, "MELDING")
            SjekkMidje = "Error"
            Exit Function
        End If

        ValueError = False

        Return dMidje.ToString
    End Function


    Public Function sjekkBlodtrykk(ByVal strBT As String) As String
        Dim StrBTS As String
        Dim StrBTD As String

        ' Splits at the first "/" into systolic and diastolic parts; the parsed numbers go to the
        ' shared SystNum and DiasNum before their range checks, so those hold the last parsed
        ' values even when "Error" is returned. Example: "130/80" passes 50–250, 30–150 and 130 >
        ' 80 and is returned as the trimmed input; "90/95" fails only the last rule; "130/80/1"
        ' fails because "80/1" is not numeric.
        strBT = strBT.Trim
        If (strBT = "") Then
            ValueError = False
            sjekkBlodtrykk = ""
            Exit Function
        End If

        If InStr(strBT, "/") = 0 Then
            ValueError = True
            MsgBox("Blodtrykk må oppgis med skråstrek som skilletegn. Eksempel: 130/80", MsgBoxStyle.Exclamation)
            sjekkBlodtrykk = "Error"
            Exit Function
        End If

        ValueError = False

        StrBTS = Left(strBT, InStr(strBT, "/") - 1)
        StrBTD = Mid(strBT, InStr(strBT, "/") + 1)

        If IsNumeric(StrBTS) Then
            SystNum = CInt(StrBTS)
            If SystNum > 250 Or SystNum < 50 Then
                ValueError = True
                MsgBox("Systolisk blodtrykk kan ikke være under 50 eller over 250", MsgBoxStyle.Exclamation, "MELDING")
                sjekkBlodtrykk = "Error"
                Exit Function
            End If
        Else
            ValueError = True
            MsgBox("Blodtrykksverdiene må være tall!", MsgBoxStyle.Exclamation, "MELDING")
            sjekkBlodtrykk = "Error"
            Exit Function
        End If

        If IsNumeric(StrBTD) Then
            DiasNum = CInt(StrBTD)
            If DiasNum > 150 Or DiasNum < 30 Then
                ValueError = True
                MsgBox("Diastolisk blodtrykk kan ikke være under 30 eller over 150!", MsgBoxStyle.Exclamation, "MELDING")
                sjekkBlodtrykk = "Error"
                Exit Function
            End If
        Else
            ValueError = True
            MsgBox("Blodtrykksverdiene må være tall!", MsgBoxStyle.Exclamation, "MELDING")
            sjekkBlodtrykk = "Error"
            Exit Function
        End If

        If (SystNum - DiasNum) <= 0 Then
            ValueError = True
            MsgBox("Systolisk blodtrykk må være større enn diastolisk!", MsgBoxStyle.Exclamation, "MELDING")
            sjekkBlodtrykk = "Error"
            Exit Function
        End If

        ValueError = False

        Return strBT

    End Function

    Public Sub TekstTab()
        'Slår av og slår på Tekstfelter. Inneholder ikke koden for form_keypress() event

        With Tekstnavn
            ' Both branches clear the text; only "ja" gives the box focus and a tab stop, and only
            ' when it is visible.
            If Sjekknavn.Caption = "ja" Then

                .Text = ""

                If Tekstnavn.Visible = True Then
                    .Focus()
                    .TabStop = True
                End If

            Else
                .Text = ""
                .TabStop = False

            End If

        End With
    End Sub


End Module
