' Validates month/year and count entries typed into form fields, converts six character codes in
' text to Norwegian letters, attaches help tooltips to the PeldevioDiab form, and compares a
' stored program version with the running one. The validators share the public ValueError flag.
' Every rejecting path sets it True, shows a message box and returns the string "Error", and every
' accepting path sets it False. A blank entry returns "" before the flag is touched. The database
' steps in NyVersjon each pair AApneDB with LukkDB in a Finally block and share the SQLsetn text
' and the dbNOKL2skj connection.
Option Strict Off
Option Explicit On

Imports System.Management
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Threading


Partial Public Module modSkjSjekk

    ''' <summary>
    ''' Holds the outcome of the last validator call: True after a rejected entry, False after an
    ''' accepted one. A blank entry returns early without writing it, so the flag then still holds
    ''' the result of the check before.
    ''' </summary>
    Public ValueError As Boolean

    ''' <summary>
    ''' Replaces each of six character codes with the letter shown beside it in its loop, searching
    ''' from the start again after every replacement until no occurrence is left. A DBNull or empty
    ''' input yields a single space, because stText starts as " " and is overwritten only when the
    ''' input has length.
    ''' </summary>
    Function TxtDOStilWin(ByVal InnVarT) As String
        Dim stText As String = " "
        Dim intWin As Short = 0
        If Not IsDBNull(InnVarT) Then
            If Len(InnVarT) > 0 Then stText = CType(InnVarT, String)

            intWin = CShort(InStr(1, stText, Chr(146)))
            While intWin > 0
                ' Splices around the found position. For a four-character text with a code at
                ' position 3, Left keeps the first 2 characters and Right keeps Len − 3 = 1
                ' character after it.
                stText = Left(stText, intWin - 1) & "Æ" & Right(stText, Len(stText) - intWin)
                intWin = CShort(InStr(1, stText, Chr(146)))
            End While
            intWin = CShort(InStr(1, stText, Chr(157)))
            While intWin > 0
                stText = Left(stText, intWin - 1) & "Ø" & Right(stText, Len(stText) - intWin)
                intWin = CShort(InStr(1, stText, Chr(157)))
            End While
            intWin = CShort(InStr(1, stText, Chr(143)))
            While intWin > 0
                stText = Left(stText, intWin - 1) & "Å" & Right(stText, Len(stText) - intWin)
                intWin = CShort(InStr(1, stText, Chr(143)))
            End While
            intWin = CShort(InStr(1, stText, Chr(145)))
            While intWin > 0
                stText = Left(stText, intWin - 1) & "æ" & Right(stText, Len(stText) - intWin)
                intWin = CShort(InStr(1, stText, Chr(145)))
            End While
            intWin = CShort(InStr(1, stText, Chr(155)))
            While intWin > 0
                stText = Left(stText, intWin - 1) & "ø" & Right(stText, Len(stText) - intWin)
                intWin = CShort(InStr(1, stText, Chr(155)))
            End While
            intWin = CShort(InStr(1, stText, Chr(134)))
            While intWin > 0
                stText = Left(stText, intWin - 1) & "å" & Right(stText, Len(stText) - intWin)
                intWin = CShort(InStr(1, stText, Chr(134)))
            End While
        End If
        Return stText

    End Function

    ''' <summary>
    ''' Checks an mm/åå entry and on success returns it with a two-digit month and year. Because the
    ''' parameter is ByRef, the caller's variable is also left trimmed. Unlike SjekkDatoFormat, this
    ''' version also refuses years in the future.
    ''' </summary>
    Public Function SjekkDato(ByRef DatoStreng As String) As String
        Dim intDirICode As Short
        Dim strMnd As Object
        Dim strAA As String

        Dim strMndAar As Object
        Dim intAA As Short

        DatoStreng = DatoStreng.Trim

        If DatoStreng = "" Then
            Return ""
        End If

        ' The length must be exactly 5 after trimming, so "3/24" is refused here before any other
        ' test.
        If DatoStreng.Length <> 5 Then
            ValueError = True
            MsgBox("Formatet må være mm/åå!", MsgBoxStyle.Exclamation)
            Return "Error"
        End If

        SjekkDato = ""
        strMndAar = Now.Month
        ' intAA is the current year's last two digits and is the reference for the future-year
        ' test below.
        intAA = CInt(Now.ToString("yy"))
        ' The slash splits month from year. For "03/24" the slash is at position 3, giving month
        ' "03" and year "24".
        intDirICode = InStr(DatoStreng, "/")
        If intDirICode > 0 Then
            strMnd = Left(DatoStreng, intDirICode - 1)
            strAA = Mid(DatoStreng, intDirICode + 1)

            If IsNumeric(strAA) Then
                ' Two-digit years below 70 count as this century and 70 or above as the previous
                ' one. If the current two digits were 30, "05/31" would be refused as future while
                ' "05/75" and "05/29" would pass.
                If CInt(strAA) > intAA And CInt(strAA) < 70 Then
                    ValueError = True
                    MsgBox("Angitt år ligger fram i tid!", MsgBoxStyle.Exclamation)
                    Return "Error"
                Else
                    If IsNumeric(strMnd) Then
                        ' The month is range-checked by value, so "00/20" and "13/20" are both
                        ' refused while "07/20" passes.
                        If CInt(strMnd) < 1 Or CInt(strMnd) > 12 Then
                            ValueError = True
                            MsgBox("Måned må være mellom 1 og 12!", MsgBoxStyle.Exclamation)
                            Return "Error"
                        End If
                    Else
                        ValueError = True
                        MsgBox("Måned angis med to siffer!", MsgBoxStyle.Exclamation)
                        Return "Error"
                    End If
                End If

            Else
                ValueError = True
                MsgBox("Årstall angis med to siffer!", MsgBoxStyle.Exclamation)
                Return "Error"
            End If

            ValueError = False
            ' Rebuilds the text from the numeric values padded to two digits, so an entry such as
            ' "3 /24" comes back as "03/24".
            Return CInt(strMnd).ToString("00") & "/" & CInt(strAA).ToString("00")
        Else
            ValueError = True
            MsgBox("Bruk skråstrek som skilletegn mellom måned og år!", MsgBoxStyle.Exclamation)
            Return "Error"

        End If

    End Function

    ''' <summary>
    ''' Runs the same trimming, length, slash, numeric and month checks as SjekkDato, but without
    ''' the future-year test. Any numeric year part is therefore accepted, for example both "05/99"
    ''' and "05/01".
    ''' </summary>
    Public Function SjekkDatoFormat(ByRef DatoStreng As String) As String
        Dim intDirICode As Short
        Dim strMnd As Object
        Dim strAA As String

        Dim strMndAar As Object
        Dim intAA As Short
        DatoStreng = DatoStreng.Trim

        If DatoStreng = "" Then
            Return ""
        End If

        If DatoStreng.Length <> 5 Then
            ValueError = True
            MsgBox("Formatet må være mm/åå!", MsgBoxStyle.Exclamation)
            Return "Error"
        End If

        SjekkDatoFormat = ""
        strMndAar = Now.Month
        intAA = CInt(Now.ToString("yy"))
        intDirICode = InStr(DatoStreng, "/")
        If intDirICode > 0 Then
            strMnd = Left(DatoStreng, intDirICode - 1)
            strAA = Mid(DatoStreng, intDirICode + 1)

            ' Only the year's numeric form is tested here. Its value is never compared with the
            ' current year.
            If IsNumeric(strAA) Then
                If IsNumeric(strMnd) Then
                    If CInt(strMnd) < 1 Or CInt(strMnd) > 12 Then
                        ValueError = True
                        MsgBox("Måned må være mellom 1 og 12!", MsgBoxStyle.Exclamation)
                        Return "Error"
                    End If
                Else
                    ValueError = True
                    MsgBox("Måned angis med to siffer!", MsgBoxStyle.Exclamation)
                    Return "Error"
                End If

            Else
                ValueError = True
                MsgBox("Årstall angis med to siffer!", MsgBoxStyle.Exclamation)
                Return "Error"
            End If

            ValueError = False
            Return CInt(strMnd).ToString("00") & "/" & CInt(strAA).ToString("00")
        Else
            ValueError = True
            MsgBox("Bruk skråstrek som skilletegn mellom måned og år!", MsgBoxStyle.Exclamation)
            Return "Error"

        End If
    End Function

    ''' <summary>
    ''' Validates a count for the control whose Name is passed in and returns the trimmed text, or
    ''' "Error". Three names get a range: lblEgenktr 0–140, lblHypoglyk 0–365 and lblMosjon 1–7. Any
    ''' other name only has to be numeric.
    ''' </summary>
    Public Function SjekkAntall(ByRef Antall As String, ByVal LostFocusControl As AxMBActiveLink.AxActiveLink) As String

        ' ByRef makes the trim visible to the caller as well.
        Antall = Antall.Trim

        If Antall.Trim = "" Then
            Return ""
        End If

        ' Cleared here so that only the checks below decide the flag for a non-blank entry.
        ValueError = False

        If IsNumeric(Antall) Then
            SjekkAntall = Trim(Antall)
            If LostFocusControl.Name = "lblEgenktr" Then
                ' With Option Strict Off, the string is converted to a number for these
                ' comparisons, so "150" is refused for lblEgenktr while "140" passes.
                If Antall > 140 Or Antall < 0 Then
                    ValueError = True
                    MsgBox("Urimelig verdi for antall egenkontroller pr.uke!", MsgBoxStyle.Exclamation, "MELDING")
                    Return "Error"
                End If
            End If
            If LostFocusControl.Name = "lblHypoglyk" Then
                If Antall > 365 Or Antall < 0 Then
                    ValueError = True
                    MsgBox("Urimelig verdi for antall hypoglykemier pr. år!", MsgBoxStyle.Exclamation, "MELDING")
                    Return "Error"
                End If
            End If
            If LostFocusControl.Name = "lblMosjon" Then
                ' Zero is refused for exercise days: the accepted range starts at 1, unlike the
                ' other two counts.
                If Antall > 7 Or Antall < 1 Then
                    ValueError = True
                    MsgBox("Urimelig verdi for antall mosjonsdager pr.uke!", MsgBoxStyle.Exclamation, "MELDING")
                    Return "Error"
                End If
            End If
        Else
            ValueError = True
            MsgBox("Bare tallverdier tillatt!", MsgBoxStyle.Exclamation)
            Return "Error"
        End If

        ValueError = False
        ' Returns the trimmed input without reformatting, so "07" stays "07".
        Return Antall

    End Function

    ''' <summary>
    ''' Attaches help tooltips to the fields of the PeldevioDiab form instance. Only ToolTip2 is
    ''' assigned texts.
    ''' </summary>
    Private Sub SettHjelpetekst()
        Dim MinFont As System.Drawing.Font
        Dim strTekst, strError As String
        Dim intResult As Integer
        MinFont = System.Windows.Forms.Control.DefaultFont.Clone
        Dim maxint As Double = &HFFFFFF

        Dim ToolTip1 = New System.Windows.Forms.ToolTip()
        Dim ToolTip2 = New System.Windows.Forms.ToolTip()

        ' AutoPopDelay is in milliseconds, so a tip stays visible for 30 seconds, long enough for
        ' the multi-line drug lists. The 100 ms delays make a tip appear almost at once and
        ' reappear quickly when moving between fields.
        ToolTip1.AutoPopDelay = 30000
        ToolTip1.InitialDelay = 100
        ToolTip1.ReshowDelay = 100

        ToolTip2.AutoPopDelay = 30000
        ToolTip2.InitialDelay = 100
        ToolTip2.ReshowDelay = 100

        strTekst = ""
        ' With an empty text, chkSamtykke shows no visible tip.
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkSamtykke, strTekst)
        strTekst = "Svangeskapsdiabetes registreres ikke"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkDiabType, strTekst)
        strTekst = "Svangerskapsdiabetes unntas"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.tlblDiagAar, strTekst)
        strTekst = "Gjennomgått strukturert diabeteskurs med en varighet på fem timer eller mer"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkKurs, strTekst)
        strTekst = "Høyde angis i centimeter, uten sko"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.tlblHoyde, strTekst)

        ' The Chr(13) & Chr(10) pairs break long texts into separate tooltip lines. Doubled quotes
        ' inside the literal produce the quotation marks around "nei" and "europeisk".
        strTekst = "Baseres på alder, debutår for diabetes, kjønn, røykestatus, blodtrykk, HbA1c og kolesterol/HDL ratio." & Chr(13) & Chr(10) & "Ved (tidlig) koronarsykdom i familien multipliseres risikoen automatisk med 1,5. " & Chr(13) & Chr(10) & "Risikoen påvirkes også av atrieflimmer og etnisitet (er satt til ""nei"" og ""europeisk"" " & Chr(13) & Chr(10) & "dersom du ikke har gitt andre opplysninger)." & Chr(13) & Chr(10) & "Beregnes for pasienter under 80 år (som ikke har har hatt koronarsykdom)."
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.tlblRisiko, strTekst)
        strTekst = "Er bare aktuelt dersom pasienten får glukosesenkende medikamentell behandling."
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkFkort, strTekst)
        strTekst = "Standard BT-måling, dvs. gjennomsnittet av" & Chr(13) & Chr(10) & "de to siste av tre målinger med 1 min. mellom"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.tlblBT, strTekst)
        ' The same text is attached to both the value label and its date label. tlblVekt and
        ' tlblVektDato below follow the same pattern.
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.tlblBTdato, strTekst)
        strTekst = "Vekt angis i kilo, uten sko"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.tlblVekt, strTekst)
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.tlblVektDato, strTekst)
        strTekst = "Kroppsmasseindeks (KMI) beregnes fra høyde og vekt"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.tlblKMI, strTekst)
        strTekst = "Måles midt mellom ribbensbue og hoftekam" & Chr(13) & Chr(10) & "etter vanlig ekspirasjon"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.tlblMidje, strTekst)
        strTekst = "Antall punkter pasienten kjenner." & Chr(13) & Chr(10) & "0-3 av 8 tyder sterkt på nevropati," & Chr(13) & Chr(10) & "4-6 av 8 mulig nevropati," & Chr(13) & Chr(10) & "7-8 av 8 nevropati usannsynlig"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkVibra, strTekst)
        strTekst = "Antall dager per uke med minst 30 min." & Chr(13) & Chr(10) & "rask gange eller tilsvarende"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkMosjon, strTekst)
        strTekst = "Kontroll av diabetes hos indremedisiner."
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkIndremed, strTekst)
        strTekst = "Før 55 år hos menn, 65 år hos kvinner."
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkHjerteslekt, strTekst)
        strTekst = "Angi f.eks. asiatisk dersom begge foreldre er asiatiske;" & Chr(13) & Chr(10) & "ved f.eks. europeisk mor og asiatisk far anføres 'annen')"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkEtnisk, strTekst)

        strTekst = "Husk å krysse av for begge medikamenter" & Chr(13) & Chr(10) & "ved kombinasjonspreparater"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.xlblBehandling, strTekst)
        strTekst = "Competact, Eucreas, Glucophage, Janumet, Jentadueto, Komboglyze, Metformin, Synjardi, Xigduo"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkMet, strTekst)
        strTekst = "Amaryl, Glibenklamid, Glimeperid, Mindiab"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkSU, strTekst)
        strTekst = "Actos, Competact, Pioglitazon"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkGlit, strTekst)
        strTekst = "Budureon, Byetta, Lyxumia, Suliqua, Trulicity, Victoza, Xultophy"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkGLP1, strTekst)
        strTekst = "Eucreas, Galvus, Janumet, Januvia, Jentadueto, Komboglyze, Onglyza, Trajenta"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkDPP4, strTekst)
        strTekst = "Forxiga, Jardiance, Synjardi, Xigduo"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkSGLT2, strTekst)
        strTekst = "Glucobay, Novonorm, Repaglinide Accord"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkAndreD, strTekst)
        strTekst = "Acetylsalisylsyre, Albyl-E, Asasantin Retard, Brilique, Clopidogrel, " & Chr(13) & Chr(10) & "Efient, Persantin, Plavix, Ticlid"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkTromb, strTekst)
        strTekst = "Marevan, Warfarin, Pradaxa, Eliquis, Xarelto"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkWarfarin, strTekst)
        strTekst = "Atorvastatin, Cholestagel, Crestor, Ezetrol, Inegy, Lescol," & Chr(13) & Chr(10) & "Lestid, Lipitor, Lovastatin, Omacor, Pravachol," & Chr(13) & Chr(10) & "Pravastatin, Questran, Simvastatin, Zocor"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkLipid, strTekst)
        strTekst = "Actelsar, Alea, Amias, Aprovel, Atacand, Benetor, Candemox, Candesartan, Captopril, Corixil, Cozaar, Diovan, Enalapril," & Chr(13) & Chr(10) & "Exforge, Gopten, Irbesartan, Lisinopril, Losartan,  Micardis, Olmetec, Perindoprilarginin, Ramipril," & Chr(13) & Chr(10) & "Razilez, Renitec, Sevikar, Teveten, Telmisartan, Triatec, Valsartan, Zanipress, Zestoretic, Zestril, Zofenil"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkACE, strTekst)

        strTekst = "Velg '0' dersom ingen BT-behandling." & Chr(13) & Chr(10) & "Sammensatte preparater ('comp') regnes som to"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkAntallBT, strTekst)
        strTekst = "Angina/hjerteinfarkt/bypass/PCI"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkHjerte, strTekst)
        strTekst = "Årstall for første tilfelle av enten" & Chr(13) & Chr(10) & "angina/hjerteinfarkt/bypass/PCI"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkKoronarDebut, strTekst)
        strTekst = "Bare TIA skal ikke registreres"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkHjerne, strTekst)
        strTekst = "Dersom amputasjon på begge føtter," & Chr(13) & Chr(10) & "velg høyeste nivå"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkAmputasjon, strTekst)
        strTekst = "Årstall for første ikke-traumatiske amputasjon"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.chkAmputasjonDebut, strTekst)
        strTekst = "Fastende eller ikke fastende"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.tlblM_Trigl, strTekst)


        intResult = 0
        ' Measures the horizontal DPI through a Graphics object created on the form. The Using
        ' block disposes it straight away, and CType rounds the Single DpiX to an Integer.
        Using UserMonitorDpiGraphics As Graphics = PeldevioDiab.DefInstance.CreateGraphics()
            intResult = CType(UserMonitorDpiGraphics.DpiX, Integer)
        End Using

        ' Shows the measured setting in the tooltip on imaValnevik, for example "… 96 dpi".
        strTekst = "Brukers innstilling for font- og " & Chr(13) & Chr(10) & "bildestørrelse i Windows: " & intResult & " dpi"
        ToolTip2.SetToolTip(PeldevioDiab.DefInstance.imaValnevik, strTekst)

    End Sub

    Sub OnThreadException(sender As Object, e As ThreadExceptionEventArgs)

    End Sub

    ''' <summary>
    ''' Ensures a centre ID exists, then compares the version stored in tblVersjon with
    ''' Application.ProductVersion. The stored value is rewritten when it is missing, malformed or
    ''' older. Returns True only when the stored version is newer than the running program.
    ''' </summary>
    Private Function NyVersjon() As Boolean
        Dim rs As DAO.Recordset
        Dim strSenterID As String = ""
        Dim strVersjonDB As String
        Dim intResult As Integer

        Try
            ' Any error while reading is swallowed and LukkDB still runs. strSenterID then stays
            ' "", which leads to the dialog below.
            AApneDB()
            SQLsetn = "SELECT SenterID FROM tblSenterInfo;"
            rs = dbNOKL2skj.OpenRecordset(SQLsetn, 4)
            If Not rs.EOF Then
                strSenterID = rs.Fields("SenterID").Value.ToString.Trim()
            End If
        Catch ex As Exception

        Finally
            LukkDB()
        End Try

        ' A missing centre ID, or one equal to "0", opens frmNOKLUSnr modally, so this method
        ' waits until the user closes that form.
        If strSenterID = "" Or strSenterID = "0" Then
            Dim frmNr As New frmNOKLUSnr
            frmNr.ShowDialog()
        End If


        strVersjonDB = ""
        Try
            AApneDB()
            SQLsetn = "SELECT Versjon FROM tblVersjon;"
            rs = dbNOKL2skj.OpenRecordset(SQLsetn, 4)
            If Not rs.EOF Then
                strVersjonDB = rs.Fields("Versjon").Value
            End If
        Catch ex As Exception

        Finally
            LukkDB()
        End Try

        intResult = 0
        ' An empty stored version leaves intResult at 0, so the running version gets written
        ' below.
        If strVersjonDB <> "" Then
            Dim arrVerEXE() As String = Application.ProductVersion.ToString().Split("."c)
            ' The stored value carries the same "ID_" prefix that the UPDATE below writes, so the
            ' prefix is removed before splitting into four parts.
            Dim arrVerInf() As String = strVersjonDB.Replace("ID_", "").Split("."c)
            Dim i As Integer = 0

            If arrVerEXE.Length = 4 And arrVerInf.Length = 4 Then
                intResult = 0
                For i = 0 To 3
                    If IsNumeric(arrVerEXE(i)) And IsNumeric(arrVerInf(i)) Then
                        If CInt(arrVerInf(i)) < CInt(arrVerEXE(i)) Then
                            intResult = -1
                        End If
                        If CInt(arrVerInf(i)) > CInt(arrVerEXE(i)) Then
                            intResult = 1
                        End If
                        If intResult <> 0 Then
                            Exit For
                        End If
                    End If
                Next
                ' Remaps the comparison: stored older (−1) becomes 1, equal (0) becomes 2 and
                ' stored newer (1) becomes 3. A part count other than 4 gives 0.
                If intResult = -1 Then
                    intResult = 1
                ElseIf intResult = 0 Then
                    intResult = 2
                ElseIf intResult = 1 Then
                    intResult = 3
                End If
            Else
                intResult = 0
            End If
        End If

        ' Results 0 and 1 (missing, malformed or older) overwrite the stored value with "ID_" plus
        ' the running version. Equal (2) and newer (3) leave it as it is.
        If intResult < 2 Then
            Try
                AApneDB()
                SQLsetn = "UPDATE tblVersjon SET Versjon='ID_" & Application.ProductVersion & "';"
                dbNOKL2skj.Execute(SQLsetn)
            Catch ex As Exception

            Finally
                LukkDB()
            End Try
        End If

        If intResult < 3 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Compares the version recorded in the INI file with the file version of NOKklnt.exe in the
    ''' Setup folder under DormelixOmr. Returns True when the first differing numeric part is lower
    ''' in the INI.
    ''' </summary>
    Private Function NyVersjon_old() As Boolean
        Dim myFileVersionInfo As System.Diagnostics.FileVersionInfo
        Dim strExePath As String
        Dim intV As Integer
        Dim strInfVersjon, strExeVersjon As String
        Dim arrInfVer() As String
        Dim arrExeVer() As String

        Dim blnNyVersjon As Boolean

        Try

            strExePath = DormelixOmr & "\Setup\NOKklnt.exe"
            myFileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(strExePath)

        Catch ex As Exception
            ' If reading the file information throws, Exit Function returns the Boolean default,
            ' False.
            Exit Function
        End Try

        intV = 0
        ' The installed version is read from the INI file, section VALNEVIK, key
        ' InstallFileVersion.
        strInfVersjon = LesIniFile(DormelixIniPath, "VALNEVIK", "InstallFileVersion")
        arrInfVer = strInfVersjon.Split("."c)

        strExeVersjon = myFileVersionInfo.FileVersion.ToString()
        arrExeVer = strExeVersjon.Split("."c)

        blnNyVersjon = False
        If arrInfVer.Length = 4 And arrExeVer.Length = 4 Then
            For intV = 0 To 3
                If IsNumeric(arrInfVer(intV)) And IsNumeric(arrExeVer(intV)) Then
                    If CInt(arrInfVer(intV)) < CInt(arrExeVer(intV)) Then
                        blnNyVersjon = True
                    End If
                    If CInt(arrInfVer(intV)) <> CInt(arrExeVer(intV)) Then
                        Exit For
                    End If
                End If
            Next
            Return blnNyVersjon
        Else
            ' A version string that does not split into exactly four parts gives False without
            ' comparing anything.
            Return False
        End If

    End Function

End Module
