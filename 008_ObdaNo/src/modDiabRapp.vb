' Builds a diabetes report from the table tblDiabSkjemaRpt and exports it as XML, with a rolling
' status log shown in the main window while it runs. SlettDubletter runs first to keep one form
' per patient. SkrivXMLfil then writes each remaining row through the converters KonvYN,
' KonvBoolYN, KonvNumTilTxt and SjekkAlbuminuri, which turn raw field values into short fixed
' codes. SkrivSendeDato stamps the current year and date in the form database, and AarsRappSkrevet
' reads that stamp back. Each routine opens its database with AApneDB or AApneSkjemaDB, uses the
' shared module-level recordsets, and closes the database before returning.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Module modDiabRapp

    ''' <summary>
    ''' Module-level recordsets are shared by the routines below; each routine opens the one it
    ''' needs, closes it and sets it to Nothing before leaving.
    ''' </summary>
    Dim recRapp As DAO.Recordset
    Dim recAarsRapp As DAO.Recordset
    Dim recGjeldendeAAr As DAO.Recordset
    Dim recLabTxt As DAO.Recordset
    Public blnDatoFeil As Boolean

    ''' <summary>
    ''' MM1 to MM4 are consecutive pieces of a single multi-line message, meant to be joined in
    ''' order.
    ''' </summary>
    Const MM1 = "En feil har oppstått ved skriving til minnepinnen." &
    vbCrLf & "Mulige årsaker:" & vbCrLf & vbCrLf &
    " * Minnepinnen er ikke satt på plass" & vbCrLf
    Const MM2 = " * Minnepinnen er skrivebeskyttet" & vbCrLf &
    " * Minnepinnen er ikke en VALNEVIK-pinne for dette formålet" & vbCrLf &
    " * Minnepinnen er ødelagt (fysisk feil)" & vbCrLf & vbCrLf
    Const MM3 = "Sjekk om noe av dette kan være tilfelle, og prøv" & vbCrLf &
    "eventuelt en annen minnepinne. Trykk så OK for nytt forsøk." & vbCrLf & vbCrLf
    Const MM4 = "Trykker du Avbryt/CANCEL avbrytes kjøringen," & vbCrLf &
    "og data skrives ikke til minnepinnen."

    Sub WMHentDiabData()

    End Sub

    Sub MeHentDiabData_OpprVB5()

    End Sub

    ''' <summary>
    ''' Nine log entries, index 0 newest; only entries 0 to 5 are shown, the older ones just roll
    ''' off.
    ''' </summary>
    Dim StatusTxt(8) As String 'Detaljert info til statuslinjen nederst i hovedvinduet

    ''' <summary>
    ''' Each call shifts the log one step older, stamps the new text with the time of day and
    ''' redraws the status box oldest first, so the newest line is at the bottom.
    ''' </summary>
    Sub SkrivStatus(ByVal Tekst As String)
        Dim InnTid As Date
        Dim TidTxt As String
        Dim i As Short
        InnTid = Now
        TidTxt = VB.Format(Now, "HH:mm:ss: ")
        ' Runs downward so each entry is copied before it is overwritten; going upward would copy
        ' entry 0 into every slot.
        For i = 8 To 1 Step -1
            StatusTxt(i) = StatusTxt(i - 1)
        Next i
        StatusTxt(0) = TidTxt & Tekst
        Dim sTxt As String
        sTxt = StatusTxt(5) & vbCrLf & StatusTxt(4) & vbCrLf &
                StatusTxt(3) & vbCrLf & StatusTxt(2) & vbCrLf &
                StatusTxt(1) & vbCrLf & StatusTxt(0) & vbCrLf
        ' Refresh forces a repaint at once, so the message appears even while a long export keeps
        ' the UI thread busy.
        frmFenlaLor.DefInstance.txtStatus.Text = sTxt
        frmFenlaLor.DefInstance.txtStatus.Refresh()
    End Sub

    Sub IDHentDiagnose()

    End Sub

    Sub IDHentKartotekInfo(ByRef IPasID As Integer)

    End Sub

    Sub IDHentLabInfo(ByRef IPasID As Integer)

    End Sub

    Sub IDHentMedInfo()
    End Sub

    ''' <summary>
    ''' Removes blank forms and reduces each patient to one form, working in place on
    ''' tblDiabSkjemaRpt through a dynaset.
    ''' </summary>
    Sub SlettDubletter()
        Dim ForrPasID As Integer
        ' Sentinel so the first kept row always starts a new patient, provided no PasID is -1.
        ForrPasID = -1
        ' The ordering puts each patient's most recently changed form first, which the duplicate
        ' logic below relies on.
        SQLsetn = "Select PasID, SkjemaEndret, SkjemaAvsluttet, KtrOye, KtrFotPuls, " &
            " KtrFotSaar, KtrFotSens, KtrSelvMonit, KtrRoykAntall, KtrSystBT" & " " &
            "from tblDiabSkjemaRpt " &
            "order by PasID, SkjemaEndret desc ;"
        AApneDB()

        recRapp = dbDRapp.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenDynaset)

        With recRapp
            ' On an empty recordset EOF is already true, so the loop is skipped.
            If recRapp.RecordCount > 0 Then

                .MoveFirst()

            End If
            Do While Not .EOF
                ' A form counts as blank when every check is "?", smoking count is -1 and systolic
                ' pressure is 0; such rows go regardless of patient.
                If (!KtrOye = "?" And !KtrFotPuls = "?" And !ktrfotsaar = "?" And
                !KtrFotSens = "?" And !KtrSelvMonit = "?" And
                !KtrRoykAntall = -1 And !KtrSystBT = 0) Then
                    .Delete()
                Else

                    If !PasID = ForrPasID Then

                        ' A finished duplicate is compared with the row before it: if that one is
                        ' also finished, the current row goes; otherwise the earlier unfinished
                        ' row goes and the finished one is kept. Example: newest A unfinished,
                        ' older B finished, so A is deleted and B remains.
                        If IsDate(!SkjemaAvsluttet) Then
                            .MovePrevious()
                            If IsDate(!SkjemaAvsluttet) Then
                                .MoveNext()
                                .Delete()
                            Else
                                .Delete()
                                .MoveNext()
                            End If
                        Else
                            ' An unfinished duplicate is always dropped, keeping the row already
                            ' seen for this patient.
                            .Delete()
                        End If
                    Else
                        ForrPasID = !PasID
                    End If

                End If

                ' After Delete the cursor still sits on the removed row, so this move is what
                ' advances the loop.
                .MoveNext()
            Loop
            .Close()

        End With
        recRapp = Nothing
        LukkDB()
    End Sub

    Sub NullStillMed()
    End Sub

    Sub IPFinnAlbumin_gml()
    End Sub

    Sub LagVALNEVIKDiskett()
    End Sub

    Sub LagDiabCareDiskett()
    End Sub

    ''' <summary>
    ''' Writes one &lt;R&gt; record per row of tblDiabSkjemaRpt into a Tabell element, naming the
    ''' file after BrSign in DataBaseOmr; run SlettDubletter first so each patient appears once.
    ''' </summary>
    Sub SkrivXMLfil()
        Dim Innstr As String
        Dim InnInt As Integer
        SkrivStatus("Bygger resultat-fil.....")
        AApneDB()
        recRapp = dbDRapp.OpenRecordset("tblDiabSkjemaRpt", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        XMLFilNavn = DataBaseOmr & "\XMLD" & BrSign & ".xml"
        ' Any earlier file of the same name is removed so the output starts empty.
        System.IO.File.Delete(XMLFilNavn)
        fn = FreeFile()
        'Åpne resultatfilen for utskrift ----------------------
        FileOpen(fn, XMLFilNavn, OpenMode.Output)
        ' On any failure the file and database are closed and the exception is rethrown, so the
        ' caller still sees it.
        Try
        PrintLine(fn, "<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        PrintLine(fn, "<Diabetes>")
        PrintLine(fn, "")
        PrintLine(fn, "  <Tabell>")
        PrintLine(fn, "    <TabNavn>DiabC</TabNavn>")
        With recRapp
            If recRapp.RecordCount > 0 Then

                .MoveFirst()

            End If
            Do While Not .EOF 'For hver pasient som finnes i resultatfilen ------------------
                PrintLine(fn, "    <R>") ' Start av ny record
                PrintXMLFelt("DIABCARENR", !PasID, "N")
                PrintXMLFelt("COUNTRY", "000047", "T")
                PrintXMLFelt("CENTRE", GruppeID, "T")
                PrintXMLFelt("PHYSICIAN", BrSign, "T")
                PrintXMLFelt("REC-DATE", (Today), "D")
                If Not IsDBNull(!PasInit) Then
                    If Len(!PasInit) > 0 Then
                        ' The last character of PasInit becomes the family name and the rest the
                        ' given name, e.g. "ABC" gives "C" and "AB".
                        PrintXMLFelt("FAMILYNAME", Right(!PasInit, 1), "T")
                        PrintXMLFelt("GIVEN_NAME", Left(!PasInit, Len(!PasInit) - 1), "T")
                    End If
                End If
                ' "FEIL" survives only when the field holds text that is not a date. The day is
                ' always written as 01 and the month without a leading zero, so a May birth in
                ' 1960 gives "01.5.1960".
                Innstr = "FEIL"
                If IsDBNull(!PasFdato) Then
                    Innstr = ""
                Else
                    If Len(!PasFdato) = 0 Then
                        Innstr = ""
                    Else
                        If IsDate(!PasFdato) Then
                            Innstr = "01." & Month(!PasFdato) & "." & Year(!PasFdato)
                        End If
                    End If
                End If
                PrintXMLFelt("DATE_BIRTH", Innstr, "T")
                ' K becomes F and M stays M; any other non-empty value is written as "FEIL".
                Innstr = "FEIL"
                If IsDBNull(!PasKjonn) Then
                    Innstr = ""
                Else
                    If Len(!PasKjonn) = 0 Then
                        Innstr = ""
                    End If
                    If !PasKjonn = "K" Then
                        Innstr = "F"
                    End If
                    If !PasKjonn = "M" Then
                        Innstr = "M"
                    End If
                End If
                PrintXMLFelt("SEX", Innstr, "T")
                ' When both digits occur the later test wins, so "1 og 2" gives "2".
                Innstr = "FEIL"
                If IsDBNull(!DiabType) Then
                    Innstr = ""
                Else
                    If InStr(1, !DiabType, "1") > 0 Then
                        Innstr = "1"
                    End If
                    If InStr(1, !DiabType, "2") > 0 Then
                        Innstr = "2"
                    End If
                End If
                If Len(!DiabType) = 0 Then
                    Innstr = ""
                End If
                PrintXMLFelt("DM_TYPE", Innstr, "T")
                PrintXMLFelt("DM_YEAR", !DiagAar, "N")
                ' Smoking codes: a positive count gives Y plus NICOT_QNT, 0 gives N, -1 blank, -2
                ' Y without a count, and anything lower or non-numeric gives FEIL. InnInt stays 0
                ' in those last cases, so no quantity is written.
                Innstr = ""
                InnInt = 0
                If Not IsDBNull(!KtrRoykAntall) Then
                    If Len(!KtrRoykAntall) > 0 Then
                        If ((IsNumeric(!KtrRoykAntall))) Then
                            InnInt = !KtrRoykAntall
                            If InnInt > 0 Then Innstr = "Y"
                            If InnInt = 0 Then Innstr = "N"
                            If InnInt = -1 Then Innstr = ""
                            If InnInt = -2 Then Innstr = "Y"
                            If InnInt < -2 Then Innstr = "FEIL"
                        Else 'Ikke numerisk-verdi:
                            Innstr = "FEIL"
                        End If
                    End If
                End If
                PrintXMLFelt("NICOT_YN", Innstr, "T")
                If InnInt > 0 Then
                    PrintXMLFelt("NICOT_QNT", InnInt, "N")
                End If
                PrintXMLFelt("SM", KonvYN(!KtrSelvMonit), "T")
                PrintXMLFelt("SM_BG_W", KonvNumTilTxt(!KtrMonit_uke, 2), "T")
                PrintXMLFelt("ED_EAT", KonvYN(!OpplKost), "T")
                PrintXMLFelt("ED_FOOT", KonvYN(!OpplFotstell), "T")
                PrintXMLFelt("ED_KOMPL", KonvYN(!OpplKompl), "T")
                PrintXMLFelt("ED_HYPO", KonvYN(!OpplHypoglyk), "T")
                PrintXMLFelt("ED_ADJUST", KonvYN(!OpplEgenJust), "T")
                PrintXMLFelt("ED_MEMBER", KonvYN(!OpplPasOrg), "T")
                PrintXMLFelt("WEIGHT", KonvNumTilTxt(!LabVekt, 3), "T")
                ' A null height passes through unchanged and comes out blank; otherwise it is
                ' scaled by 100, e.g. 1.75 gives "175".
                PrintXMLFelt("HEIGHT", KonvNumTilTxt(If(IsDBNull(!LabHoyde), !LabHoyde, !LabHoyde * 100), 3), "T")
                PrintXMLFelt("BP_SYS", KonvNumTilTxt(!KtrSystBT, 3), "T")
                PrintXMLFelt("BP_DIA", KonvNumTilTxt(!KtrDiasBT, 3), "T")
                PrintXMLFelt("BG_F_LAB", KonvNumTilTxt(!LabFastGluc, 4), "T")
                PrintXMLFelt("HBA1C", KonvNumTilTxt(!LabHbA1c, 4), "T")
                PrintXMLFelt("CREA", KonvNumTilTxt(!LabKreatinin, 4), "T")
                PrintXMLFelt("ALBUMINURI", SjekkAlbuminuri(!LabMiAlb), "T")
                PrintXMLFelt("CHOL", KonvNumTilTxt(!LabKol, 4), "T")
                PrintXMLFelt("CHOL_HDL", KonvNumTilTxt(!LabHdl, 3), "T")
                PrintXMLFelt("TG", KonvNumTilTxt(!LabTgl, 4), "T")
                PrintXMLFelt("SV_M_INF", KonvYN(!KompKoronar), "T")
                PrintXMLFelt("SV_STROK", KonvYN(!KompHjerne), "T")
                PrintXMLFelt("SV_A_ANK", KonvYN(!KompAmput), "T")
                PrintXMLFelt("R_12", KonvYN(!KtrOye), "T")
                PrintXMLFelt("R_PHOTO_L", KonvYN(!KompLaserbeh), "T")
                PrintXMLFelt("R_PATH_L", KonvYN(!KompRetinopat), "T")
                ' F_12 is Y as soon as any one of the three foot checks is Y, and N otherwise.
                Dim Test12 As String
                Test12 = "N"
                Dim TestVI As String
                TestVI = KonvYN(!KtrFotSens)
                If TestVI = "Y" Then Test12 = "Y"
                PrintXMLFelt("F_NOR_VI_L", TestVI, "T")
                TestVI = KonvYN(!KtrFotPuls)
                If TestVI = "Y" Then Test12 = "Y"
                PrintXMLFelt("F_P_PRS_L", TestVI, "T")
                TestVI = KonvYN(!ktrfotsaar)
                If TestVI = "Y" Then Test12 = "Y"
                PrintXMLFelt("F_A_ULC_L", TestVI, "T")
                PrintXMLFelt("F_12", Test12, "T")

                PrintXMLFelt("F_H_ULC_L", KonvYN(!KompTidlFotsaar), "T")
                PrintXMLFelt("HYPO", KonvNumTilTxt(!KtrAlvorligHypoglyk, 2), "T")
                PrintXMLFelt("SICKDAYS", KonvNumTilTxt(!KtrSMDager, 3), "T")
                ' Diet-only is " Y" when none of the four drug flags is set and a single space
                ' when any of them is.
                Innstr = " Y"
                If ((!MedInsulin) Or (!MedSU) Or (!MedBiguan) Or (!MedGlucosidase)) Then
                    Innstr = " "
                End If
                PrintXMLFelt("DIET_ONL_A", Innstr, "T")
                PrintXMLFelt("BIG_A", KonvBoolYN(!MedBiguan), "T")
                PrintXMLFelt("SU_A", KonvBoolYN(!MedSU), "T")
                PrintXMLFelt("GI_A", KonvBoolYN(!MedGlucosidase), "T")
                PrintXMLFelt("INS_INJ_A", KonvNumTilTxt(!KtrInsInj, 1), "T")
                PrintXMLFelt("T_HYPER_A", KonvBoolYN(!MedP12), "T")
                PrintXMLFelt("T_DYSLIP_A", KonvBoolYN(!MedDyslipidaemia), "T")
                PrintLine(fn, "    </R>") 'Sluttmerke for en record
                .MoveNext()
            Loop
            .Close()

        End With
        Catch
            FileClose(fn)
            dbDRapp.Close()
            dbDRapp = Nothing
            Throw
        End Try

        ' The closing tags are written after the table loop, and the file is closed last so they
        ' are flushed.
        recRapp = Nothing
        PrintLine(fn, "  </Tabell>")
        PrintLine(fn, "")
        dbDRapp.Close()
        dbDRapp = Nothing
        PrintLine(fn, "</Diabetes>")
        FileClose(fn)
        SkrivStatus("Resultat-fil er ferdig.")
    End Sub

    Sub DiskettZip()
    End Sub

    ''' <summary>
    ''' Returns four spaces for null, one space for blank text, and "   0" when the text contains
    ''' "neg", "-" or "&lt;". Otherwise it returns the first four characters of the number TrekkTall
    ''' extracts, or four spaces if that number is below -1.
    ''' </summary>
    Function SjekkAlbuminuri(ByVal Innstr As Object) As String
        SjekkAlbuminuri = "    "
        Dim AlbuRes As String
        AlbuRes = " "
        If IsDBNull(Innstr) = True Then Return SjekkAlbuminuri
        If Trim(Innstr) = "" Then Return " "
        If Len(Innstr) > 0 Then AlbuRes = LCase(Innstr)
        If (InStr(1, AlbuRes, "neg") Or InStr(1, AlbuRes, "-") Or InStr(1, AlbuRes, "<")) Then
            SjekkAlbuminuri = "   0"
        Else
            Dim InnSingle As Single
            InnSingle = TrekkTall(AlbuRes)
            If InnSingle > -1 Then
                SjekkAlbuminuri = VB.Left(InnSingle, 4)
            End If
        End If
    End Function

    ''' <summary>
    ''' Case-insensitive: JA gives Y and NEI gives N; null or any other text gives a single space.
    ''' </summary>
    Function KonvYN(ByVal InnTekst As Object) As String
        KonvYN = " "
        If IsDBNull(InnTekst) = True Then Return KonvYN
        If UCase(InnTekst) = "JA" Then Return "Y"
        If UCase(InnTekst) = "NEI" Then Return "N"
    End Function

    ''' <summary>
    ''' True gives Y; False gives a single space, never N.
    ''' </summary>
    Function KonvBoolYN(ByVal InnBool As Boolean) As String
        KonvBoolYN = " "
        If InnBool = True Then KonvBoolYN = "Y"
    End Function

    ''' <summary>
    ''' Turns a value into text no longer than InnAnt characters, or a single space when it is
    ''' empty, unreadable or too wide.
    ''' </summary>
    Function KonvNumTilTxt(ByVal InnTall As Object, ByVal InnAnt As Short) As String
        On Error GoTo Feil
        If IsDBNull(InnTall) = True Then GoTo BlankRetur
        If Len(InnTall) < 1 Then GoTo BlankRetur
        Dim InnTxt As String
        Dim InnTallInt As Integer
        Dim Komma As Short
        InnTxt = InnTall
        ' Swapping the first comma for a period, or the reverse, lets a value typed with either
        ' decimal separator pass IsNumeric under the current culture.
        If Not IsNumeric(InnTxt) Then
            Komma = InStr(1, InnTxt, ",")
            If Komma > 0 Then
                InnTxt = Left(InnTxt, Komma - 1) & "." & Right(InnTxt, Len(InnTxt) - Komma)
                If Not IsNumeric(InnTxt) Then GoTo BlankRetur
            Else
                Komma = InStr(1, InnTxt, ".")
                If Komma > 0 Then
                    InnTxt = Left(InnTxt, Komma - 1) & "," & Right(InnTxt, Len(InnTxt) - Komma)
                    If Not IsNumeric(InnTxt) Then GoTo BlankRetur
                Else
                    GoTo BlankRetur
                End If
            End If
        End If
        If IsDBNull(InnAnt) Then GoTo BlankRetur
        If Not IsNumeric(InnAnt) Then GoTo BlankRetur
        ' A width below 1 always gives a blank result.
        If InnAnt < 1 Then GoTo BlankRetur
        Komma = InStr(1, InnTxt, "%")
        Do While Komma > 0
            InnTxt = Left(InnTxt, Komma - 1) & Right(InnTxt, Len(InnTxt) - Komma)
            Komma = InStr(1, InnTxt, "%")
        Loop
        InnTxt = Trim(InnTxt)
        ' Decimals are first shown with one decimal. If that is too wide, the value is rounded to
        ' an integer as long as the integer part fits. Example with width 3: "98.6" gives "99",
        ' while "123.4" with width 2 gives a blank.
        If InStr(1, InnTxt, ".") > 0 Or InStr(1, InnTxt, ",") Then
            Dim InnSingle As Single
            InnSingle = CSng(InnTxt)
            InnTxt = VB.Format(InnSingle, "###################0.0")
            If Len(InnTxt) > InnAnt Then
                Komma = InStr(InnTxt, ".")
                If Komma = 0 Then Komma = InStr(InnTxt, ",")
                If Komma > InnAnt + 1 Then
                    InnTxt = " "
                Else
                    InnTallInt = CInt(InnTxt)
                    InnTxt = VB.Format(InnTallInt, "###############0")
                End If
            End If
        Else
            ' Whole numbers are never shortened; "1234" with width 3 becomes a blank.
            If Len(InnTxt) > InnAnt Then InnTxt = " "
        End If
        Return InnTxt
' Any runtime error lands here and also returns a single space.
Feil:
        Err.Clear()
BlankRetur:
        Return " "
    End Function

    ''' <summary>
    ''' True when tblAarsRapp has a row for the current year whose DatoRapp also falls in that year.
    ''' A DatoRapp in year N sets strAarSistSkrevet to N-1 and strDatoSistSkrevet to that date as
    ''' dd.MM.yyyy. If several rows match, the last one read wins.
    ''' </summary>
    Function AarsRappSkrevet() As Boolean
        Dim NAar As String
        NAar = Now.Year
        AApneSkjemaDB()
        ' Set after AApneSkjemaDB, so an error while opening the database reaches the caller
        ' instead of returning False.
        On Error GoTo Feil
        recAarsRapp = dbNOKL2skj.OpenRecordset("tblAarsRapp", DAO.RecordsetTypeEnum.dbOpenTable)
        AarsRappSkrevet = False
        Dim TestDatoRapp As Date
        With recAarsRapp
            If Not .EOF Then .MoveFirst()
            Do While Not .EOF
                If Not IsDBNull(!GjeldendeAar) Then
                    If NAar = !GjeldendeAar Then
                        If Not IsDBNull(!DatoRapp) Then
                            If IsDate(!DatoRapp) Then
                                If Format(!DatoRapp, "yyyy") = NAar Then
                                    AarsRappSkrevet = True
                                    TestDatoRapp = DateAdd(VB.DateInterval.Year, -1, !DatoRapp)
                                    strAarSistSkrevet = Format(TestDatoRapp, "yyyy")
                                    strDatoSistSkrevet = Format(!DatoRapp, "dd.MM.yyyy")
                                End If
                            End If
                        End If
                    End If
                End If
                .MoveNext()
            Loop
            .Close()
        End With
        recGjeldendeAAr = Nothing
        LukkSkjemaDB()
        Exit Function
Feil:
        Err.Clear()
        recGjeldendeAAr = Nothing
        LukkSkjemaDB()
        Return False
    End Function

    Sub AapneVisionODBC_gml()
    End Sub

    ''' <summary>
    ''' Drops the named table from dbDRapp. The three listed error numbers resume at Exit Sub and
    ''' are ignored; any other error is shown and halts in the debugger.
    ''' </summary>
    Sub DroppTabell(ByVal tblNavn As String)
        Dim SQLtxt As String
        On Error GoTo Err_DroppTabell
        SQLtxt = "DROP TABLE " & tblNavn & " ;"
        dbDRapp.Execute(SQLtxt)
        Exit Sub
Err_DroppTabell:
        If Err.Number = 3376 Or Err.Number = 91 Or Err.Number = 3420 Then Resume Next
        Dim Msg As String
        Msg = "Feil nr. " & Str(Err.Number) & " oppsto: "
        Msg = Msg & Err.Description
        MsgBox(Msg, MsgBoxStyle.Critical)
        Stop
    End Sub

    ''' <summary>
    ''' Writes the current year and today's date into the first row of tblGjeldendeAar and then of
    ''' tblAarsRapp, adding a row when a table is empty. A later AarsRappSkrevet in the same year
    ''' then returns True.
    ''' </summary>
    Sub SkrivSendeDato()
        Dim NAar As String
        NAar = Now.Year
        Dim BrukerTekst As String
        BrukerTekst = "," & BrSign & ","
        AApneSkjemaDB()
        recGjeldendeAAr = dbNOKL2skj.OpenRecordset("tblGjeldendeAar", DAO.RecordsetTypeEnum.dbOpenTable)
        With recGjeldendeAAr
            If Not .EOF Then
                .MoveFirst()
                .Edit()
            Else
                .AddNew()
            End If
            !GjeldendeAar = NAar
            !DatoRapp = Today
            .Update()
            .Close()
        End With
        recGjeldendeAAr = Nothing
        ' Only the tblAarsRapp step is guarded; an error in the first table reaches the caller.
        On Error GoTo Feil
        recAarsRapp = dbNOKL2skj.OpenRecordset("tblAarsRapp", DAO.RecordsetTypeEnum.dbOpenTable)
        With recAarsRapp
            If Not .EOF Then
                .MoveFirst()
                .Edit()
            Else
                .AddNew()
            End If
            !GjeldendeAar = NAar
            !DatoRapp = Today
            .Update()
            .Close()
        End With
        recAarsRapp = Nothing
        LukkSkjemaDB()
        Exit Sub
Feil:
        Err.Clear()
        recAarsRapp = Nothing
        LukkSkjemaDB()
    End Sub

    ''' <summary>
    ''' Returns the root of the first drive, other than A:\ and B:\, that holds the marker file,
    ''' e.g. "E:\"; returns a single space if there is none.
    ''' </summary>
    Function FinnPinne() As String
        Dim Enhetsnavn As String, TestFil As String
        Dim FilTilstede As Boolean
        Dim LogiskDrive() As String
        LogiskDrive = IO.Directory.GetLogicalDrives()
        FilTilstede = False
        For Each Enhetsnavn In LogiskDrive
            If Enhetsnavn <> "A:\" And Enhetsnavn <> "B:\" Then
                TestFil = Enhetsnavn & "PinneGjenKj321.abc"
                ' Drives that are not ready throw on access; the empty Catch skips them and the
                ' search goes on.
                Try
                    If System.IO.File.Exists(TestFil) = True Then
                        FilTilstede = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            End If
        Next
        FinnPinne = " "
        If FilTilstede Then FinnPinne = Enhetsnavn
    End Function

    ''' <summary>
    ''' Replaces each of six character codes with the letter written in its loop; null or empty
    ''' input gives a single space.
    ''' </summary>
    Function TxtDOStilWin(ByVal InnVarT As Object) As String
        Dim AVar As String
        Dim I As Short
        TxtDOStilWin = " "
        AVar = " "
        I = 0
        If Not IsDBNull(InnVarT) Then
            If Len(InnVarT) > 0 Then AVar = InnVarT
            I = InStr(1, AVar, Chr(146))
            Do While I > 0
                AVar = Left(AVar, I - 1) & "Æ" & Right(AVar, Len(AVar) - I)
                I = InStr(1, AVar, Chr(146))
            Loop
            I = InStr(1, AVar, Chr(157))
            Do While I > 0
                AVar = Left(AVar, I - 1) & "Ø" & Right(AVar, Len(AVar) - I)
                I = InStr(1, AVar, Chr(157))
            Loop
            I = InStr(1, AVar, Chr(143))
            Do While I > 0
                AVar = Left(AVar, I - 1) & "Å" & Right(AVar, Len(AVar) - I)
                I = InStr(1, AVar, Chr(143))
            Loop
            I = InStr(1, AVar, Chr(145))
            Do While I > 0
                AVar = Left(AVar, I - 1) & "æ" & Right(AVar, Len(AVar) - I)
                I = InStr(1, AVar, Chr(145))
            Loop
            I = InStr(1, AVar, Chr(155))
            Do While I > 0
                AVar = Left(AVar, I - 1) & "ø" & Right(AVar, Len(AVar) - I)
                I = InStr(1, AVar, Chr(155))
            Loop
            I = InStr(1, AVar, Chr(134))
            Do While I > 0
                AVar = Left(AVar, I - 1) & "å" & Right(AVar, Len(AVar) - I)
                I = InStr(1, AVar, Chr(134))
            Loop
            TxtDOStilWin = AVar
        End If
    End Function

    ''' <summary>
    ''' Renames the shortcut InnFra.lnk to InnTil.lnk in a folder read with GetSetting. It does
    ''' nothing when the setting or either name is blank, the old file is missing or the new one
    ''' already exists, and errors are silently cleared.
    ''' </summary>
    Sub EndreSnar(ByRef InnFra As String, ByRef InnTil As String)
        On Error GoTo Feil
        Dim ProgDirStr As String
        ProgDirStr = GetSetting("Dormelix", "BasisInfo", "ProgramFilerDir", "")
        ProgDirStr = Trim(ProgDirStr)
        ' Dropping a trailing backslash keeps the path joins below from doubling it.
        If Len(ProgDirStr) > 0 AndAlso Right(ProgDirStr, 1) = "\" Then
            ProgDirStr = Left(ProgDirStr, Len(ProgDirStr) - 1)
        End If
        If ProgDirStr = "" Then Exit Sub
        Dim GamleSnar As String
        GamleSnar = ""
        If Not IsDBNull(InnFra) Then
            GamleSnar = Trim(InnFra)
        End If
        If GamleSnar = "" Then Exit Sub
        Dim GammelFil As String
        GammelFil = ProgDirStr & "\" & GamleSnar & ".lnk"
        If Not System.IO.File.Exists(GammelFil) Then Exit Sub
        Dim NySnar As String
        NySnar = ""
        If Not IsDBNull(InnTil) Then
            NySnar = Trim(InnTil)
        End If
        If NySnar = "" Then Exit Sub
        Dim NyFil As String
        NyFil = ProgDirStr & "\" & NySnar & ".lnk"
        If System.IO.File.Exists(NyFil) Then Exit Sub
        Rename(GammelFil, NyFil)
        Exit Sub
Feil:
        Err.Clear()
    End Sub

End Module
