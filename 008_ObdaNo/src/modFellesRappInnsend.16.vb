' Exports diabetes check-up forms to a set of XML files in DataBaseOmr. It reads the practice ID
' and version first, then walks the forms in the chosen date range ordered by patient.
' Consultation elements are written straight to one file, while lab results and prescriptions are
' gathered in two StringBuilders that the per-patient helpers extend and return. After the loop it
' closes all three report roots and writes them out. It then writes a patient list built from the
' module's D-arrays and a list of analysis names drained from AnalyseNavnSamling. Much of the
' state passes through module-level variables, so the order of calls matters.
Imports System.IO
Imports System.Text
Partial Module modFellesRappInnsend

    ''' <summary>
    ''' Reads DAntPas entries of DPasid, DPasIDstr, DSkjema, DKjonn, DFDato and DFastLege, and never
    ''' fills them itself, so they must be loaded before this runs.
    ''' </summary>
    Public Sub MeHentDiabData_SkrivXML()

        Dim RSK, RsSenter, RsVersjon As DAO.Recordset
        Dim SkjemaPasientOK As Boolean
        Dim strOperatorID As String
        Dim StedInt As Integer
        Dim strSkjemaLaget, strSamtykke, strBT, strVekt As String
        Dim intTegn As Integer
        Dim XML_FNr, XFnr1, strLegeSign, XML_FinnesFra, XFnr0 As String
        Dim iPos As Integer
        Dim strHPR, Kommentar As String
        Dim ForskrLine As New StringBuilder
        Dim Rapport2Line As New StringBuilder
        Dim intPos As Integer

        ' Both are cleared so the closing-tag checks after the loop reflect only this run and not
        ' an earlier export.
        strSisteLabFnr = ""
        strSisteMedFnr = ""

        ' Fifty years before now, used below as the empty default date for each of the 14 lab
        ' slots.
        GmlDato = DateAdd(DateInterval.Year, -50, DateTime.Now)

        AApneDB()
        recRapp = dbDRapp.OpenRecordset("tblDiabSkjemaRpt", DAO.RecordsetTypeEnum.dbOpenTable)

        Dim blnStartJournal As Boolean = False
        Dim blnJournalOK As Boolean
        Dim blnJournalFeil As Boolean = False
        Dim blnJournalLest As Boolean
        Dim blnLesJournal As Boolean = True
        ' The journal system is prepared before any kartotek, diagnosis or lab lookups made
        ' further down.
        ForberedLesJournalsystem()
        Dim blnJournalFerdig As Boolean = False

        Dim blnDiagFeil As Boolean = False
        Dim blnDiagFerdig As Boolean = False
        Dim blnDiagTom As Boolean = False
        Dim blnHentDiag As Boolean = True
        IPHentDiabetesDiagnose1Aar()
        Dim blnDiagStart As Boolean = False

        ByggVelgLabData()
        ' The form database must be open before dbNOKL2skj is used for centre info, version and
        ' the form query.
        AApneSkjemaDB()

        RsSenter = dbNOKL2skj.OpenRecordset("tblSenterInfo", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        strSenterID = ""
        With RsSenter
            If .RecordCount > 0 Then
                .MoveFirst()
                If Not IsDBNull(.Fields("SenterID").Value) Then strSenterID = .Fields("SenterID").Value
            End If
        End With
        ' Mapping empty to a single space lets one check below catch both a missing and an empty
        ' SenterID.
        If strSenterID = "" Then strSenterID = " "
        RsSenter.Close()
        RsSenter = Nothing
        ' Without a usable practice ID nothing is exported: End stops the whole application before
        ' any XML file is opened.
        If strSenterID = " " Or strSenterID = "0" Then
            MsgBox(ManglerKontorID, MsgBoxStyle.Critical, "FEIL: VALNEVIK-ID mangler")
            End
        End If

        RsVersjon = dbNOKL2skj.OpenRecordset("tblVersjon", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        strVersjon = ""
        With RsVersjon
            If .RecordCount > 0 Then
                .MoveFirst()
                If Not IsDBNull(.Fields("Versjon").Value) Then strVersjon = .Fields("Versjon").Value
            End If
        End With
        ' An empty version becomes a single space, so the versjon attribute is never written
        ' empty.
        If strVersjon = "" Then strVersjon = " "
        RsVersjon.Close()
        RsVersjon = Nothing

        strPraksisNavn = " "
        Dim blnKontorFeil As Boolean = False
        Dim blnKontorFerdig As Boolean = False
        Dim blnHentKontor As Boolean = True
        strPraksisNavn = IPHentKontorInfo()
        ' Only the practice name is escaped for use inside attributes; appending "" turns a
        ' Nothing result into an empty string first.
        Dim strPraksisNavnXml As String = System.Security.SecurityElement.Escape(strPraksisNavn & "")
        Dim blnKontorStart As Boolean = False

        ' Åpner XML-filene og setter opp topp-objektene
        XMLFilNavn1 = DataBaseOmr & "\XMLDK_.xml"   ' Konsultasjon-elementene
        XMLFilNavn2 = DataBaseOmr & "\XMLDL_.xml"
        XMLFilNavn5 = DataBaseOmr & "\XMLDF_.xml"     ' Forskrivningsdata
        ' Old outputs are removed first; File.Delete does not throw when the file is absent.
        File.Delete(XMLFilNavn1)
        File.Delete(XMLFilNavn2)
        File.Delete(XMLFilNavn5)

        ' Consultations are streamed straight to disk, whereas lab and prescription data are
        ' gathered in memory and written after the loop.
        fn1 = FreeFile()
        FileOpen(fn1, XMLFilNavn1, OpenMode.Output)
        PrintLine(fn1, "<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        PrintLine(fn1, "<rapport " & "praksisid=""" & strSenterID & """ praksisnavn=""" & strPraksisNavnXml & """ versjon=""" & strVersjon & """ applikasjon=""DORMELIX"">")

        Rapport2Line.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        Rapport2Line.AppendLine("<rapport " & "praksisid=""" & strSenterID & """ praksisnavn=""" & strPraksisNavnXml & """ versjon=""" & strVersjon & """ applikasjon=""DORMELIX"">")
        ForskrLine.AppendLine("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        ForskrLine.AppendLine("<rapport " & "praksisid=""" & strSenterID & """ praksisnavn=""" & strPraksisNavnXml & """ versjon=""" & strVersjon & """ applikasjon=""DORMELIX"">")

        ' A form qualifies if it was created or changed on or after the start date and created no
        ' later than the end date. Sorting by PasID keeps each patient's forms together, newest
        ' creation date first, which the once-per-patient fetches below depend on.
        SQLsetn = "SELECT *" & " FROM tblPeldevioDiab" &
                 " WHERE (SkjemaLaget >= " & ByggFraDatoAcc & " OR SkjemaEndret >= " & ByggFraDatoAcc & ") AND SkjemaLaget <= " & ByggTilDatoAcc &
                 " ORDER BY PasID, SkjemaLaget DESC ;"

        RSK = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        ' Seeded with "&" so the first patient always differs and triggers a fetch; these hold the
        ' last patient whose lab and prescription data were fetched.
        XML_FNr = "&"
        XFnr1 = "&"

        Try
            With RSK
                ' On an empty result EOF is already true, so the loop body never runs.
                If .RecordCount > 0 Then .MoveFirst()
                Do While Not .EOF
                    strSkjemaLaget = ""
                    XFnr0 = ""

                    ' The creation date is read here only for the RoSa filter; strSkjemaLaget is
                    ' replaced by the change date further down.
                    XEndrDato = SjkDato(.Fields("skjemalaget").Value)
                    strSkjemaLaget = XEndrDato.ToString("yyyy-MM-dd")

                    If Not blnRoSaModus OrElse strSkjemaLaget = "2014-12-31" Then

                        XPasID = SjkNum(.Fields("PasID").Value)

                        XPasIDstr = " "

                        ' When the ID is not numeric (SjkNum gives 0), its text form is kept
                        ' instead.
                        If XPasID = 0 Then XPasIDstr = SjkTxt(.Fields("PasID").Value) Else XPasIDstr = CStr(XPasID)

                        ' Forms are marked as present before the consent and age checks, so
                        ' harskjema can be "true" for a patient who gets no konsultasjon element.
                        If XPasID > 0 Then
                            For iPos = 0 To DAntPas - 1
                                If DPasid(iPos) = XPasID Then
                                    DSkjema(iPos) = "true"
                                    Exit For
                                End If
                            Next
                        End If
                        ' Unlike the numeric search, this one does not stop early, so every entry
                        ' with the same text ID is marked.
                        If XPasID = 0 And XPasIDstr <> "0" Then
                            For iPos = 0 To DAntPas - 1
                                If DPasIDstr(iPos) = XPasIDstr Then DSkjema(iPos) = "true"
                            Next iPos
                        End If

                        ' tester om pas. vil være med (ja eller utmeldt)
                        strSamtykke = SjkTxt(.Fields("Samtykke").Value)
                        ' The consent filter applies only outside RoSa mode; in RoSa mode forms
                        ' with any consent value go on.
                        If Not blnRoSaModus Then
                            If strSamtykke <> "ja" And strSamtykke <> "utmeldt" Then GoTo neste
                        End If

                        XPasInit = ""

                        strOperatorID = ""
                        If Not IsDBNull(.Fields("OperatorID").Value) Then
                            If IsNumeric(.Fields("OperatorID").Value) Then strOperatorID = .Fields("OperatorID").Value
                        End If

                        strLegeSign = ""
                        If Not IsDBNull(.Fields("LegeSign").Value) Then
                            strLegeSign = Trim(.Fields("LegeSign").Value)
                        End If
                        ' Cuts the signature just before the first "_m". For "AB_m2" InStr gives 3
                        ' (one-based), so Substring(0, 2) leaves "AB".
                        If strLegeSign.Length > 2 Then
                            intPos = InStr(strLegeSign, "_m")
                            If intPos > 0 Then
                                strLegeSign = strLegeSign.Substring(0, intPos - 1)
                            End If
                        End If

                        strSkjemaLaget = ""
                        XEndrDato = SjkDato(.Fields("skjemaendret").Value)
                        ' When the change date equals the date in the comparison, strSkjemaLaget
                        ' stays empty and konsultasjonsdato is written as "".
                        If XEndrDato <> #1/1/2050# Then strSkjemaLaget = XEndrDato.ToString("yyyy-MM-dd")

                        ' Kept as the fastlege value when the ID is not numeric or XSign is blank;
                        ' otherwise replaced by the HPR number from the signature.
                        XFnr0 = "ID: "

                        Dim blnKartotekFeil As Boolean = False
                        Dim blnKartotekLest As Boolean
                        Dim blnKartotekFerdig As Boolean = False
                        Dim blnKartotekTom As Boolean
                        Dim blnHentKartotek As Boolean = True
                        ' A non-numeric ID skips the kartotek lookup and clears blnFantPas, so
                        ' that form is skipped at the next check.
                        If IsNumeric(XPasIDstr) Then
                            IPHentKartotekInfo(CInt(XPasIDstr))
                            If Trim(XSign) <> "" Then XFnr0 = GetHPRfromSign(XSign)
                        Else
                            blnFantPas = False
                        End If

                        Dim blnUnder18 As Boolean = False
                        Dim blnVoksen As Boolean = False
                        Dim blnBarn As Boolean

                        ' Kun pasienter over 18 år
                        If HeleMaaneder(XFDato, DateTime.Now) >= 216 Then
                            If Not blnFantPas Then GoTo neste
                            SkjemaPasientOK = True
                            If Not SkjemaPasientOK Then GoTo neste

                            ' A blank HPR number is written as "0", so helsepnr is never empty.
                            strHPR = SjkTxt(.Fields("HPRnr").Value)
                            If Trim(strHPR) = "" Then strHPR = "0"

                            ' The pasientid attribute takes strFnr, which this method never
                            ' assigns.
                            PrintLine(fn1, "  <konsultasjon " & "konsultasjonsdato=""" & strSkjemaLaget & """ " & "pasientid=""" & strFnr & """ " & "helsepnr=""" & strHPR & """>")

                            PrintXMLFelt("M_SAMTYKKESTATUS", strSamtykke, "T")
                            ' A withdrawn patient gets only the consent field, and no lab or
                            ' prescription data is fetched for that form.
                            If strSamtykke = "utmeldt" Then
                                PrintLine(fn1, "  </konsultasjon>")
                            Else
                                PrintXMLFelt("HELSEPNR_FASTLEGE", XFnr0, "T")
                                PrintXMLFelt("DIABETESTYPE", SjkTxt(.Fields("DiabType").Value), "T")
                                PrintXMLFelt("DIAGNOSE_AAR", SjkTxt(.Fields("DiagAar").Value), "T")
                                PrintXMLFelt("STARTKURS", SjkTxt(.Fields("Kurs").Value), "T")
                                PrintXMLFelt("HOEYDE", SjkTxt(.Fields("Hoyde").Value), "T")

                                ' The blood pressure is split at "/" after dropping anything from
                                ' "#". "140/85#x" becomes "140/85"; InStr gives 4, so SYSTOL_BT is
                                ' "140" and DIASTOL_BT is "85". A value without "/" writes neither
                                ' field.
                                strBT = SjkTxt(.Fields("ktrBT").Value)
                                If strBT.Length > 0 Then
                                    intTegn = InStr(1, strBT, "#")
                                    If intTegn > 0 Then strBT = Left(strBT, intTegn - 1)
                                    intTegn = InStr(1, strBT, "/")
                                    If intTegn > 0 Then
                                        PrintXMLFelt("SYSTOL_BT", Left(strBT, intTegn - 1), "T")
                                        PrintXMLFelt("DIASTOL_BT", Mid(strBT, intTegn + 1), "T")
                                    End If
                                End If

                                strVekt = SjkTxt(.Fields("ktrVekt").Value)
                                ' Weight is cut at "#" in the same way, so "82#kg" becomes "82".
                                ' Unlike blood pressure, VEKT is written even when the value is
                                ' empty.
                                intTegn = InStr(1, strVekt, "#")
                                If intTegn > 0 Then strVekt = Left(strVekt, intTegn - 1)
                                PrintXMLFelt("VEKT", strVekt, "T")

                                PrintXMLFelt("MIDJEMAAL", SjkTxt(.Fields("ktrMidje").Value), "T")
                                PrintXMLFelt("FOTPULS", SjkTxt(.Fields("ktrFotPuls").Value), "T")
                                PrintXMLFelt("MONOFIL_VIBRASJONSSANS", SjkTxt(.Fields("ktrVibra").Value), "T")
                                PrintXMLFelt("M_EGENMAALING", SjkTxt(.Fields("ktrEgenktr").Value), "T")
                                PrintXMLFelt("ROEYKESTATUS", SjkTxt(.Fields("ktrRoyk").Value), "T")
                                PrintXMLFelt("FYSISK_AKT", SjkTxt(.Fields("ktrMosjon").Value), "T")
                                PrintXMLFelt("M_OEYEUS", SjkTxt(.Fields("ktrOye").Value), "T")
                                PrintXMLFelt("M_INDREMEDUS", SjkTxt(.Fields("ktrIndreMed").Value), "T")
                                PrintXMLFelt("DIAB_FAM", SjkTxt(.Fields("arvForeldreBarn").Value), "T")
                                PrintXMLFelt("KOR_SYKD_FAM", SjkTxt(.Fields("arvHjerteslekt").Value), "T")
                                PrintXMLFelt("ETNISITET", SjkTxt(.Fields("arvEtnisk").Value), "T")
                                PrintXMLFelt("KOR_HJERTESYKD", SjkTxt(.Fields("kplHjerte").Value), "T")
                                PrintXMLFelt("KOR_HJERTESYKD_AAR", SjkTxt(.Fields("kplKoronarDebut").Value), "T")
                                PrintXMLFelt("ARTERIEFLIMMER_HH", SjkTxt(.Fields("kplAtrieflimmer").Value), "T")
                                PrintXMLFelt("HJERNESLAG_HH", SjkTxt(.Fields("kplHjerne").Value), "T")
                                PrintXMLFelt("HJERNESLAG_AAR", SjkTxt(.Fields("kplHjerneslagDebut").Value), "T")
                                PrintXMLFelt("RETINOPATI", SjkTxt(.Fields("kplRetinopati").Value), "T")
                                PrintXMLFelt("LASERBEH_RETINOP_AAR", SjkTxt(.Fields("kplLaser").Value), "T")
                                PrintXMLFelt("NEDSATTSYN", SjkTxt(.Fields("kplSyn").Value), "T")
                                PrintXMLFelt("NYRESTATUS", SjkTxt(.Fields("kplNyrepat").Value), "T")
                                PrintXMLFelt("ATERIELL_KARKIRURGI", SjkTxt(.Fields("kplSirkulasjon").Value), "T")
                                PrintXMLFelt("AMPUTASJON", SjkTxt(.Fields("kplAmputasjon").Value), "T")
                                PrintXMLFelt("AMPUTASJONDEBUT", SjkTxt(.Fields("AmputasjonDebut").Value), "T")
                                PrintXMLFelt("DIABSÅR_HH", SjkTxt(.Fields("kplSaar").Value), "T")
                                PrintXMLFelt("HYPOGLYKHJELP", SjkTxt(.Fields("kplHypoglyk").Value), "T")
                                PrintXMLFelt("KUN_KOST_OG_MOSJON", SjkTxt(.Fields("behKost").Value), "T")
                                PrintXMLFelt("METFORMIN", SjkTxt(.Fields("behMet").Value), "T")
                                PrintXMLFelt("SULFONYLUREA", SjkTxt(.Fields("behSU").Value), "T")
                                PrintXMLFelt("GLITAZON", SjkTxt(.Fields("behGlit").Value), "T")
                                PrintXMLFelt("GLP1", SjkTxt(.Fields("GLP1").Value), "T")
                                PrintXMLFelt("DPP4", SjkTxt(.Fields("DPP4").Value), "T")
                                PrintXMLFelt("SGLT2", SjkTxt(.Fields("SGLT2").Value), "T")
                                PrintXMLFelt("ANDREDIAB", SjkTxt(.Fields("behAndreD").Value), "T")
                                PrintXMLFelt("INSULIN", SjkTxt(.Fields("behIns").Value), "T")
                                PrintXMLFelt("INSULINADM", SjkTxt(.Fields("InsulinAdm").Value), "T")
                                PrintXMLFelt("BRUKES_PLATEHEMMER", SjkTxt(.Fields("behTromb").Value), "T")
                                PrintXMLFelt("ANTIKOAGBEH", SjkTxt(.Fields("behWarfarin").Value), "T")
                                PrintXMLFelt("BRUKES_LIPIDSENKENDE", SjkTxt(.Fields("behLipid").Value), "T")
                                PrintXMLFelt("ACE_AII", SjkTxt(.Fields("behACE").Value), "T")
                                PrintXMLFelt("ANT_BT_MEDIK", SjkTxt(.Fields("behAntallBT").Value), "T")
                                PrintXMLFelt("FASTE_MEDISINER", SjkTxt(.Fields("FasteMedisiner").Value), "T")
                                PrintXMLFelt("NDV_OBESITY_SURGERY", SjkTxt(.Fields("FedmeKirurgi").Value), "T")

                                ' These registry fields are added only in RoSa mode.
                                If blnRoSaModus Then
                                    PrintXMLFelt("NDV_HENV_ENDO", SjkTxt(.Fields("NDV_HENV_ENDO").Value), "T")
                                    PrintXMLFelt("NDV_HENV_OYE", SjkTxt(.Fields("NDV_HENV_OYE").Value), "T")
                                    PrintXMLFelt("NDV_MANGEL_AARSAK", SjkTxt(.Fields("NDV_MANGEL_AARSAK").Value), "T")
                                    PrintXMLFelt("NDV_KOMMENTAR", SjkTxt(.Fields("NDV_KOMMENTAR").Value), "T")
                                    PrintXMLFelt("EPI_ENDO", SjkTxt(.Fields("EPI_ENDO").Value), "T")
                                    PrintXMLFelt("EPI_OYE", SjkTxt(.Fields("EPI_OYE").Value), "T")
                                    PrintXMLFelt("SKJEMA_BRUKT", SjkTxt(.Fields("SKJEMA_BRUKT").Value), "T")
                                    PrintXMLFelt("NDV_HENV_INDR", SjkTxt(.Fields("NDV_HENV_INDR").Value), "T")
                                    PrintXMLFelt("EPI_INDR", SjkTxt(.Fields("EPI_INDR").Value), "T")
                                End If

                                PrintLine(fn1, "  </konsultasjon>")

                                XVekt = 0
                                ' Resets all 14 lab slots (0 to 13) to the old default date and an
                                ' empty answer before the next lab fetch.
                                For Lind = 0 To 13
                                    LabDato(Lind) = GmlDato
                                    LabSvar(Lind) = ""
                                Next

                                ' Because forms are sorted by patient, this fetches lab data only
                                ' for the first written form of each patient. IPHentLabInfo_SB
                                ' receives the builder and returns it, and the reassignment keeps
                                ' whatever builder it returns.
                                If XPasIDstr <> XML_FNr Then
                                    Dim blnLabFeil As Boolean = False
                                    Dim blnLabFerdig As Boolean = False
                                    Dim blnLabTom As Boolean = False
                                    Dim blnHentLab As Boolean = True
                                    Rapport2Line = IPHentLabInfo_SB(XPasID, "Uttrekk", Rapport2Line)
                                    Dim blnLabStart As Boolean = False
                                    XML_FNr = XPasIDstr
                                End If

                                ' The prescription data has its own tracker, so it is likewise
                                ' fetched once per patient.
                                If XPasIDstr <> XFnr1 Then
                                    ForskrLine = HentForskrInfo_SB(XPasIDstr, "Uttrekk", ForskrLine)
                                    XFnr1 = XPasIDstr
                                End If
                            End If
                        End If
                    End If

' Every skipped form jumps here, so the recordset always advances and the loop ends.
neste:

                    .MoveNext()

                Loop
                .Close()
            End With

        Catch exMsg As Exception
            MsgBox("Feil ved henting av Lab_Info: " & exMsg.ToString)
            blnByggAvbrutt = True
        End Try
        RSK = Nothing

        PrintLine(fn1, "</rapport>")

        FileClose(fn1)

        ' A length above one means a patient's lab block is still open, so the labtest element is
        ' closed before the root.
        If strSisteLabFnr.Length > 1 Then Rapport2Line.AppendLine("  </labtest>")

        Rapport2Line.AppendLine("</rapport>")

        ' The gathered lab XML is written in one call only now, after every patient has been
        ' processed.
        fn2 = FreeFile()
        FileOpen(fn2, XMLFilNavn2, OpenMode.Output)
        PrintLine(fn2, Rapport2Line.ToString)

        FileClose(fn2)

        Rapport2Line = Nothing

        ' The same open-element check as for lab data, here closing the last pasient element of
        ' the prescription file.
        If strSisteMedFnr.Length > 1 Then ForskrLine.AppendLine("  </pasient>")

        ForskrLine.AppendLine("</rapport>")

        fn5 = FreeFile()
        FileOpen(fn5, XMLFilNavn5, OpenMode.Output)
        PrintLine(fn5, ForskrLine.ToString)

        FileClose(fn5)

        ForskrLine = Nothing

        ' An incomplete read must not leave files that look finished. The run starts this export
        ' only when it has not been aborted, so the flag is set here by the read error alone.
        If blnByggAvbrutt Then
            File.Delete(XMLFilNavn1)
            File.Delete(XMLFilNavn2)
            File.Delete(XMLFilNavn5)
        End If

        Dim blnFjernLink As Boolean = True
        ' The journal link is released only after the loop, because the lookups inside it still
        ' need the journal system.
        FjernLinkJournal()

        ' The form database is closed after the loop and before the patient list, which uses only
        ' the in-memory arrays.
        LukkSkjemaDB()

        ' XML-fil for pasientliste
        XMLFilNavn3 = DataBaseOmr & "\XMLDD_.xml" ' pasientliste
        File.Delete(XMLFilNavn3)
        fn3 = FreeFile()
        FileOpen(fn3, XMLFilNavn3, OpenMode.Output)
        PrintLine(fn3, "<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        PrintLine(fn3, "<pasientliste " & "praksisid=""" & strSenterID & """ praksisnavn=""" & strPraksisNavnXml & """ xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")

        ' Lists every loaded patient, not only those with forms; harskjema carries the mark set
        ' during the loop.
        For iPos = 0 To DAntPas - 1
            ' An error while writing one patient is ignored and the loop carries on with the next
            ' patient.
            Try
                PrintLine(fn3, "   <pasient>")
                PrintLine(fn3, "      <harskjema>" & DSkjema(iPos) & "</harskjema>")
                PrintLine(fn3, "      <kjønn>" & DKjonn(iPos) & "</kjønn>")
                PrintLine(fn3, "      <fødtårmåned>" & DFDato(iPos) & "</fødtårmåned>")
                PrintLine(fn3, "      <helsepnr_fastlege>" & DFastLege(iPos) & "</helsepnr_fastlege>")
                PrintLine(fn3, "   </pasient>")
            Catch ex3 As Exception

            End Try
        Next
        PrintLine(fn3, "</pasientliste>")
        FileClose(fn3)

        XMLFilNavn4 = DataBaseOmr & "\XMLDA_.xml" ' analysenavn
        File.Delete(XMLFilNavn4)
        fn4 = FreeFile()
        FileOpen(fn4, XMLFilNavn4, OpenMode.Output)
        PrintLine(fn4, "<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        PrintLine(fn4, "<analysenavn " & "praksisid=""" & strSenterID & """ praksisnavn=""" & strPraksisNavnXml & """ xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")
        Dim analysen As String
        ' HentOgFjern removes each name as it returns it, and the loop stops when it returns the
        ' marker text "AnalysenavnCollErTom".
        analysen = AnalyseNavnSamling.HentOgFjern()
        Do Until analysen = "AnalysenavnCollErTom"
            ' "&" must be escaped first; otherwise the "&" in the later "&lt;", "&gt;" and
            ' "&quot;" would be escaped a second time.
            analysen = analysen.Replace("&", "&amp;")
            analysen = analysen.Replace("<", "&lt;")
            analysen = analysen.Replace(">", "&gt;")
            analysen = analysen.Replace("""", "&quot;")
            PrintLine(fn4, "   <navn>" & analysen & "</navn>")
            analysen = AnalyseNavnSamling.HentOgFjern()
        Loop
        PrintLine(fn4, "</analysenavn>")
        FileClose(fn4)

        ' The collection is dropped only once it has been drained by the loop above.
        AnalyseNavnSamling = Nothing

        ' The main database is closed last, after every output file has been written.
        LukkDB()

        ' In RoSa mode a further patient list file is written after everything else is closed.
        If blnRoSaModus Then
            LagListePasFil()

        End If

    End Sub

End Module
