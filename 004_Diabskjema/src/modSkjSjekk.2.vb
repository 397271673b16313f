' Startup routine for the diabetes form program. It finds the ini file, opens a time-stamped log,
' loads patient and user identity, adds any missing settings tables or columns, and decides
' whether an auto-triggered start should quit early. It then lists the patient's earlier forms by
' year, finds or creates today's form row, and finally shows the main form and runs the message
' loop. The steps share module-level state (mPasID, LegeSign, AutoTrigget, blnStoppSkjema,
' recPeldevioDiab, dbNOKL2skj), so their order matters, and each database step is bracketed by
' AApneDB and LukkDB. Most early exits dispose the main form instance, pump pending messages, call
' Application.Exit and then End the process.
Option Strict Off
Option Explicit On

Imports DAO
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports System.Drawing.Printing

Partial Public Module modSkjSjekk
    Public Sub Main()
        Dim lokDormelixdir As String
        lokDormelixdir = Application.ExecutablePath
        ' Drops the exe name and then its folder, so the ini file is looked for one level above
        ' the program folder: C:\A\B\Diabskjema.exe gives C:\A\Dormelix.ini.
        lokDormelixdir = lokDormelixdir.Substring(0, lokDormelixdir.LastIndexOf(IO.Path.DirectorySeparatorChar))
        lokDormelixdir = lokDormelixdir.Substring(0, lokDormelixdir.LastIndexOf(IO.Path.DirectorySeparatorChar)) & "\Dormelix.ini"
        Dim Kommando As String = LesIniFile(lokDormelixdir, "IDserver", "LocalNOKLUSdir")
        ' LesIniFile can return Nothing, so it is turned into an empty string before the
        ' comparison below.
        If Kommando Is Nothing Then Kommando = ""
        ' DormelixIniPath is only replaced when LocalNOKLUSdir has a value; otherwise it keeps its
        ' earlier value.
        If Kommando <> "" Then DormelixIniPath = lokDormelixdir
        ' Both test flags are cleared here, so the Testmode2 message boxes further down only
        ' appear if a later call sets the flag again.
        TestMode = False
        Testmode2 = False
        If Testmode2 Then MsgBox("Diabskjema startet")
        Try
            Cursor.Current = Cursors.Default
            Historikk = False
            Dim Job, JournalSystem As String
            Dim IP As Boolean
            Dim PasientenHarForMangeSkjemaer, KolonneExistere, FinnesAapneSkjema, Versjonerlike As Boolean
            Dim EksternBoksOK As Boolean

            JournalSystem = "(journalsystem)"
            IP = False
            PasientenHarForMangeSkjemaer = False
            EksternBoksOK = True
            JournalSystem = "Infodoc"
            KolonneExistere = False
            FinnesAapneSkjema = False
            ' Job holds the reminder text that is logged and shown near the end, and only when
            ' SjekkRappMelding returns True. JournalSystem is set before this point so the
            ' reminder shows its final value.
            Job = "For at dere skal få en tilbakemeldingsrapport og for å sende data til Norsk diabetesregister for voksne, ber vi en av legene sende inn data for det foregående år via Helsenettet (evt. minnepinne). Dette er fort gjort. " & vbCrLf & vbCrLf & "Uttaket gjøres ved å starte 'Send diabetesdata' fra programlisten i Windows (Trykk Start -> Alle programmer -> VALNEVIK klinikk for " & JournalSystem & " -> Send diabetesdata)." & vbCrLf & vbCrLf & "Når du har sendt inn data vil ikke denne meldingen vises mer i år."
            blnStoppSkjema = False
            Versjonerlike = False
            Dim Svar As String
            Dim MedisinKort As Boolean
            MedisinKort = False
            DagensDato = Today
            ' Any non-blank command line marks the start as auto-triggered. An empty or
            ' whitespace-only command line means the form was opened by hand.
            If Command.Trim <> "" Then AutoTrigget = True Else AutoTrigget = False
            ' Clipboard text that contains the form's title phrase is replaced by an empty string,
            ' and other clipboard text is left alone. The True argument keeps the replacement on
            ' the clipboard after the program exits.
            If Clipboard.ContainsText(System.Windows.Forms.TextDataFormat.Text) Then
                If Clipboard.GetText.Contains("VALNEVIK diabetesskjema") Then
                    Clipboard.SetDataObject("", True)
                End If
            End If

            If Testmode2 Then MsgBox("Leser programkonfigurasjoner")
            ' Runs before the log block, which reads LoggOmr right after this call.
            FinnOmr()
            If Testmode2 Then MsgBox("Åpner loggfil")
            Dim OpprettetSkjema As Boolean = True
            Try
                ' The log file number is kept in PrintNr, and the file stays open for the rest of
                ' the run.
                PrintNr = FreeFile() + 50
                ' The Logg subfolder is only added when LoggOmr has a value. With an empty
                ' LoggOmr, CreateDirectory throws, the catch below swallows it, and the run goes
                ' on without a log file.
                If LoggOmr <> "" Then LoggOmr = LoggOmr & "\Logg\"
                System.IO.Directory.CreateDirectory(LoggOmr)
                SlettLoggFiler()
                ' The timestamp is 14 digits with the year first, so log names such as
                ' DL<timestamp>_<machine>.txt sort by time and differ between machines.
                Klokketxt = Now.ToString("yyyyMMddHHmmss")
                FileOpen(PrintNr, LoggOmr & "DL" & Klokketxt & "_" & System.Environment.MachineName & ".txt", OpenMode.Output)
                blnPrintLogg = True
                LoggStatus("Loggfil åpnet")
                Dim strFileName As String = System.Windows.Forms.Application.ExecutablePath
                Dim dtPEDate As Object = GetPEDate(strFileName)
                LoggStatus("Diabskjema.exe ble kompilert: " & dtPEDate.ToString)
                LoggStatus("Autotrigget: " & AutoTrigget.ToString & ".")
            Catch LoggErr As Exception
                If Testmode2 Then MsgBox("Åpning av loggfil feilet: " & LoggErr.ToString)
            End Try

            If Testmode2 Then MsgBox("Loggfil opprettet")
            LoggStatus("Full path til Valnevik databasefil: " & DataBaseFil)
            Dim DefekteFiler, DefekteDB, SkjemaAapnet2999, GyldigSkjema As Boolean
            DefekteFiler = False
            DefekteDB = False
            SkjemaAapnet2999 = False
            GyldigSkjema = True
            ' Loads the patient and user identity. blnStoppSkjema was cleared above, so the check
            ' just below can only be True if one of the calls in between set it.
            HentInfodocPas()
            Dim HarKontrollOpph As Boolean
            HarKontrollOpph = False
            If OperatorSign Is Nothing Then OperatorSign = ""
            ' An empty or missing operator signature falls back to the doctor's signature.
            If OperatorSign = "" Then OperatorSign = LegeSign

            If blnStoppSkjema Then
                Try
                    PeldevioDiab.DefInstance.Dispose()
                Catch ex As Exception
                End Try
                Application.DoEvents()
                Application.Exit()
                End
            End If
            Dim SisteListepunkt As String
            Dim recSjekk As Recordset
            ' Probes tblInnstillinger with a SELECT, and any failure is taken to mean the table is
            ' missing, so it is created. A failure to create is ignored, and the Finally block
            ' closes the database either way.
            Try ' Legger til nye tabeller / kolonner i Innstillingsdatabasen hvis de ikke fins
                AApneDB()
                SisteListepunkt = "SELECT BrukerID FROM tblInnstillinger;"
                recSjekk = dbNOKL2skj.OpenRecordset(SisteListepunkt, RecordsetTypeEnum.dbOpenDynaset)
            Catch
                Try
                    SisteListepunkt = "CREATE TABLE tblInnstillinger (BrukerID Text(6), PasientID Text(50), Funksjon Text(20), Aar Integer, Status Integer);"
                    dbNOKL2skj.Execute(SisteListepunkt)
                Catch

                End Try
            Finally
                LukkDB()
            End Try
            ' Each schema change sits in its own Try so that a column that already exists, which
            ' makes Execute throw, only skips that one statement. The remaining changes still run.
            Try ' Legger til nye tabeller / kolonner i Innstillingsdatabasen hvis de ikke fins
                AApneDB()
                SisteListepunkt = "ALTER TABLE tblPeldevioDiab ADD Fkort Text(10);"
                dbNOKL2skj.Execute(SisteListepunkt)
            Catch

            Finally
                LukkDB()
            End Try

            Try ' Legger til nye tabeller / kolonner i Innstillingsdatabasen hvis de ikke fins
                AApneDB()
                ' The five columns are added in a single statement. If that statement fails for
                ' any reason, none of them is added and the error is silently skipped.
                SisteListepunkt = "ALTER TABLE tblPeldevioDiab ADD GLP1 Text(10), DPP4 Text(10), SGLT2 Text(10), InsulinAdm Text(30), AmputasjonDebut Text(10);"
                dbNOKL2skj.Execute(SisteListepunkt)
            Catch

            Finally
                LukkDB()
            End Try
            Try ' Legger til nye tabeller / kolonner i Innstillingsdatabasen hvis de ikke fins
                AApneDB()
                SisteListepunkt = "ALTER TABLE tblPeldevioDiab ADD FedmeKirurgi Text(10);"
                dbNOKL2skj.Execute(SisteListepunkt)
            Catch

            Finally
                LukkDB()
            End Try
            Try ' Legger til nye tabeller / kolonner i Innstillingsdatabasen hvis de ikke fins
                AApneDB()
                SisteListepunkt = "ALTER TABLE tblPeldevioDiab ADD FasteMedisiner Text(200);"
                dbNOKL2skj.Execute(SisteListepunkt)
            Catch

            Finally
                LukkDB()
            End Try
            Try ' Legger til nye tabeller / kolonner i Innstillingsdatabasen hvis de ikke fins
                AApneDB()
                SisteListepunkt = "ALTER TABLE tblInnstillinger ADD Dato DateTime;"
                dbNOKL2skj.Execute(SisteListepunkt)
            Catch

            Finally
                LukkDB()
            End Try
            Dim DagensAA As String = CStr(Now.ToString("yyyy"))
            Dim HuskAutoTrigg As Boolean = False
            Dim Sjema As String
            LoggStatus("Sjekket og eventuelt oppdatert databasestruktur for innstillinger")
            ' Innstillingsfiler er nå sjekket og oppdatert, og vi er klar til å lese noen innstillinger

            If AutoTrigget Then
                ' blnTrigger = True means "suppress this auto-start". Four checks run in order,
                ' and each runs only while no earlier one has decided: the machine ini value "0",
                ' the user setting "0", the patient setting "0", and a Ferdig mark made less than
                ' 8 months ago.
                Dim TriggerProcent As String
                Dim blnTrigger As Boolean = False
                If Not blnTrigger Then ' Sjekker først om autoTrigging er generelt avslått for maskinen
                    TriggerProcent = LesIniFile(DormelixIniPath, "VALNEVIK", "AutotriggerThisMachine")
                    If TriggerProcent = "0" Then blnTrigger = True
                End If
                LoggStatus("Sjekket autotrigging på denne maskinen")
                If Not blnTrigger Then
                    Sjema = HentDbInnstilling(LegeSign, "*", "AutoTrigger", 0)
                    If Sjema = "0" Then blnTrigger = True
                End If
                LoggStatus("Sjekket autotrigging på denne brukeren")
                If Not blnTrigger Then
                    Sjema = HentDbInnstilling("*", mPasID, "AutoTriggerPas", 0)
                    If Sjema = "0" Then blnTrigger = True
                End If
                LoggStatus("Sjekket om denne pasienten skal ha autotrigging")
                If Not blnTrigger Then
                    Dim DBDato As Date = HentDbInnstillingDato("*", mPasID, "Ferdig")
                    ' DateDiff by month counts calendar-month boundaries, not whole elapsed
                    ' months. A Ferdig date on the last day of one month, checked on the first day
                    ' of the next, gives 1.
                    Dim Minnesmnd As Integer = DateDiff(DateInterval.Month, DBDato, Now)
                    ' More than 10000 months (over 833 years) only results from an implausibly
                    ' early stored date. Such a Ferdig entry is deleted instead of counted, and
                    ' the patient is not suppressed. A value of 3, for example, is below 8 and
                    ' suppresses the start.
                    If Minnesmnd > 10000 Then
                        SlettDbInnstilling("NULL", mPasID, "Ferdig")
                    ElseIf Minnesmnd < 8 Then
                        blnTrigger = True
                    End If
                End If
                LoggStatus("Sjekket om denne pasienten er markert ferdig i 8 mndr")
                ' A suppressed auto-start ends the process here, before any form row is touched or
                ' any dialog is shown.
                If blnTrigger Then
                    Try
                        PeldevioDiab.DefInstance.Dispose()
                    Catch
                    End Try
                    Application.DoEvents()
                    Application.Exit()
                    End
                End If
            Else
                ' On a manual start the same Ferdig check never quits. A recent mark only sets
                ' HuskAutoTrigg, which later pre-ticks chkFerdig on the form.
                Dim DBDato As Date = HentDbInnstillingDato("*", mPasID, "Ferdig")
                Dim Minnesmnd As Integer = DateDiff(DateInterval.Month, DBDato, Now)
                If Minnesmnd > 10000 Then
                    SlettDbInnstilling("NULL", mPasID, "Ferdig")
                ElseIf DateDiff(DateInterval.Month, DBDato, Now) < 8 Then
                    HuskAutoTrigg = True
                End If
                LoggStatus("Sjekket om denne pasienten er markert ferdig i 8 mndr (manuelt hentet skjema)")
            End If


            LoggStatus("Lest innstillinger fra VALNEVIK databasen")


            ' Sjekker versjon i database
            Try
                ' Reads the version table and inserts the current ProductVersion, prefixed with
                ' ID_, when the table is empty. On any read error the table is dropped (ignoring a
                ' failed drop), recreated with Versjon and VerOK, and seeded. Errors in that
                ' recovery are not caught here and fall through to the outer error exit after
                ' LukkDB.
                AApneDB()
                SisteListepunkt = "SELECT VerOK, Versjon FROM tblVersjon;"
                recSjekk = dbNOKL2skj.OpenRecordset(SisteListepunkt, RecordsetTypeEnum.dbOpenDynaset)
                If recSjekk.EOF Then
                    SisteListepunkt = "INSERT INTO tblVersjon (Versjon) VALUES('ID_" & Application.ProductVersion & "');"
                    dbNOKL2skj.Execute(SisteListepunkt)
                End If

            Catch LeseVersjonFeil As Exception
                Try
                    SisteListepunkt = "DROP TABLE tblVersjon;"
                    dbNOKL2skj.Execute(SisteListepunkt)
                Catch
                End Try
                SisteListepunkt = "CREATE TABLE tblVersjon (Versjon Text(20), VerOK Text(1));"
                dbNOKL2skj.Execute(SisteListepunkt)
                SisteListepunkt = "INSERT INTO tblVersjon (Versjon) VALUES('ID_" & Application.ProductVersion & "');"
                dbNOKL2skj.Execute(SisteListepunkt)
            Finally
                LukkDB()
            End Try
            LoggStatus("Sjekket og eventuelt oppdatert tblVersjon")
            Dim NyVers As Boolean
            NyVers = NyVersjon()
            LoggStatus("Lest versjonsopplysninger")

            AApneDB()
            ' Val turns the patient ID into a number, so "123abc" becomes 123 and text that is not
            ' numeric becomes 0; no quote can reach the SQL. Rows come newest SkjemaEndret first,
            ' which the loop below relies on.
            SisteListepunkt = "SELECT SkjemaEndret, SkjemaLaget FROM tblPeldevioDiab WHERE PasID=" & CStr(Val(mPasID)) & " ORDER BY SkjemaEndret Desc ;"
            Try
                recPeldevioDiab = dbNOKL2skj.OpenRecordset(SisteListepunkt, RecordsetTypeEnum.dbOpenSnapshot)
            Catch SpesERR As Exception
                LoggStatus("Feilet på følgende spørring mot VALNEVIK-databasen: " & SisteListepunkt & vbCrLf & SpesERR.ToString)
                LukkDB()
                MsgBox(SpesERR.ToString, vbCritical + vbOKOnly, "VALNEVIK diabetesskjema")
                Try
                    PeldevioDiab.DefInstance.Dispose()
                Catch
                End Try
                Application.DoEvents()
                Application.Exit()
                End
            End Try
            Dim Tellerdato As Integer = 0
            ReDim HistorikkDatoer(recPeldevioDiab.RecordCount - 1)
            Dim MaxAaret As Integer
            Dim MinstLageAar As Integer = Integer.Parse(Now.Date.ToString("yyyy"))
            MaxAaret = Integer.Parse(Now.Date.ToString("yyyy"))
            ' Replaces the array sized from RecordCount with a single empty slot. An unset slot is
            ' Nothing, and VB compares Nothing equal to "", so the first listed form fills slot 0
            ' and each later one grows the array by one.
            ReDim HistorikkDatoer(0)
            LoggStatus("Starter lesing av denne pasientens diabetesskjemaer")

            ' Forms arrive newest first, and MaxAaret holds the year of the previous row, starting
            ' at the current year. A row is listed only when its year is below the previous row's
            ' year, so each earlier year contributes just its newest form. With current year Y and
            ' forms in Y-1, Y-1 and Y-3, the first Y-1 form and the Y-3 form are listed and the
            ' second Y-1 form is skipped.
            Do While Not recPeldevioDiab.EOF ' Lesingen av skjemadatoer
                Dim EndretDatoEtablert As Date = CDate(recPeldevioDiab.Fields("SkjemaEndret").Value)
                Dim LastYear As Integer = EndretDatoEtablert.Year

                If LastYear < MaxAaret Then
                    Dim lastEndret As Date = recPeldevioDiab.Fields("SkjemaEndret").Value
                    ' In a format string, "/" stands for the culture's date separator, which can
                    ' be "."; the Replace below restores "/" so entries read like "Skjema <year>
                    ' (dd/MM)".
                    Dim LastDato As String = lastEndret.ToString("dd/MM")
                    ' MinstLageAar is the current year, so forms changed this year are never
                    ' listed as history.
                    If LastYear < MinstLageAar Then
                        If HistorikkDatoer(0) = "" Then
                            HistorikkDatoer(0) = "Skjema " & LastYear.ToString & " (" & LastDato.Replace(".", "/") & ")"
                        Else ' Legger til ny posisjon i HistorikkDatoer
                            ReDim Preserve HistorikkDatoer(HistorikkDatoer.Length)
                            HistorikkDatoer(HistorikkDatoer.Length - 1) = "Skjema " & LastYear.ToString & " (" & LastDato.Replace(".", "/") & ")"
                        End If
                    End If

                End If
                MaxAaret = LastYear
                recPeldevioDiab.MoveNext()
                Tellerdato = Tellerdato + 1
            Loop
            LukkDB()
            If OperatorSign Is Nothing Then OperatorSign = ""

            LoggStatus("Starter innlegging av identiteter")
            Dim XLege As String = " "
            Dim InnsattOK2999 As Boolean = False
            Dim BrukerAapnet As Boolean = False

            XLege = LegeSign

            LoggStatus("Henter dagens diabskjema")
            ' HENTER DAGENS SKJEMA
            SisteListepunkt = "SELECT * FROM tblDagensDiabSkjema WHERE LegeID='" & XLege.Replace("'", "") & "' AND PasID=" & CStr(Val(mPasID)) & " ;"
            Try
                AApneDB()
                recPeldevioDiab = dbNOKL2skj.OpenRecordset(SisteListepunkt, RecordsetTypeEnum.dbOpenDynaset)
            Catch SpesErr As Exception
                LoggStatus("Feilet på følgende spørring mot VALNEVIK-databasen: " & SisteListepunkt & vbCrLf & SpesErr.ToString)
                LukkDB()
                MsgBox(SpesErr.ToString, vbCritical + vbOKOnly, "VALNEVIK diabetesskjema")
                Try
                    PeldevioDiab.DefInstance.Dispose()
                Catch
                End Try
                Application.DoEvents()
                Application.Exit()
                End
            End Try
            LoggStatus("Starter gjennomgang av skjemaer")
            ' An existing row already opened today is left as it is. An older row has SistAapnet
            ' moved to today, and with no row a new one is added. DagensDato was set to Today at
            ' start, so it matches the comparison here.
            With recPeldevioDiab
                If Not .EOF Then
                    If .Fields("SistAapnet").Value = Today Then
                        LoggStatus("Dagens skjema er laget i dag")
                        If AutoTrigget Then
                            blnStoppSkjema = False
                            LukkDB()
                        End If

                    Else
                        LoggStatus("Oppdaterer et tidligere skjema")

                        ' TABELLEN ER ÅPEN FRA FØR
                        .Edit()
                        .Fields("SistAapnet").Value = DagensDato
                        Try
                            ' A failed write of the open date ends the program after showing the
                            ' error and the date that was used.
                            .Update()
                        Catch SkrivError As Exception
                            MsgBox("DagensDato: " & DagensDato & vbCrLf & SkrivError.ToString, vbCritical + vbOKOnly, "VALNEVIK diabetesskjema")
                            Try
                                PeldevioDiab.DefInstance.Dispose()
                            Catch
                            End Try
                            Application.DoEvents()
                            Application.Exit()
                            End
                        End Try
                    End If
                Else
                    LoggStatus("Ikke funnet aktuelt skjema på denne pasienten, lager nytt")
                    'TABELLEN ER TOM, SETT INN DE FØRSTE VERDIENE
                    Try
                        ' PasID, LegeID and SistAapnet are each written in their own Try, so the
                        ' message shown names the value that failed. Any failure not handled by
                        ' those inner blocks, including in Update, is reported with all three
                        ' values and ends the program.
                        .AddNew()
                        Try
                            .Fields("PasID").Value = mPasID.ToString.Replace("'", "")
                        Catch Aerror As Exception
                            MsgBox("mPasID: " & mPasID.ToString.Replace("'", "") & vbCrLf & Aerror.ToString, vbCritical + vbOKOnly, "VALNEVIK diabetesskjema")
                            Try
                                PeldevioDiab.DefInstance.Dispose()
                            Catch
                            End Try
                            Application.DoEvents()
                            Application.Exit()
                            End
                        End Try
                        LoggStatus("Oppretter nytt skjema pos1")
                        Try
                            .Fields("LegeID").Value = XLege.ToString
                        Catch Berror As Exception
                            MsgBox("XLege: " & XLege & vbCrLf & Berror.ToString, vbCritical + vbOKOnly, "VALNEVIK diabetesskjema")
                            Try
                                PeldevioDiab.DefInstance.Dispose()
                            Catch
                            End Try
                        End Try

                        LoggStatus("Oppretter nytt skjema pos2")
                        Try
                            .Fields("SistAapnet").Value = DagensDato
                        Catch CError As Exception
                            MsgBox("DagensDato: " & DagensDato & vbCrLf & CError.ToString, vbCritical + vbOKOnly, "VALNEVIK diabetesskjema")
                            Try
                                PeldevioDiab.DefInstance.Dispose()
                            Catch
                            End Try
                            Application.DoEvents()
                            Application.Exit()
                            End
                        End Try

                        .Update()
                        LoggStatus("Opprettet nytt skjema")
                    Catch DError As Exception
                        Dim Melding2 As String
                        Melding2 = "mPasID: " & mPasID.ToString.Replace("'", "") & vbCrLf & "XLege: " & XLege & vbCrLf & "DagensDato: " & DagensDato & vbCrLf & DError.ToString
                        MsgBox(Melding2, vbCritical + vbOKOnly, "VALNEVIK diabetesskjema")
                        LoggStatus("Feiler på opprettelse av nytt skjema: " & Melding2)
                        Try
                            PeldevioDiab.DefInstance.Dispose()
                        Catch
                        End Try
                        Application.DoEvents()
                        Application.Exit()
                        End
                    End Try
                End If
            End With
            Svar = VB.Command
            LoggStatus("Hentet dagens diabskjema")

            LukkDB()
            ' Only auto-triggered starts ask whether to open the form. JaSvar is read after the
            ' dialog closes. On No, AarsSjekk still runs before the program ends.
            If AutoTrigget Then
                LoggStatus("Autotrigget: Starter dialogen om skjema skal åpnes")
                blnStoppSkjema = False
                Dim MsgBox2 As New frmAltBoks
                MsgBox2.Label1.Text = "VALNEVIK diabetesskjema har funnet at " & vbCrLf & mPasNavn & " har en diabetesdiagnose." & vbCrLf & vbCrLf & "Ønsker du å starte diabeteskjema nå?"
                MsgBox2.BackColor = Color.White
                MsgBox2.Label1.BackColor = MsgBox2.BackColor
                MsgBox2.btnJa.BackColor = MsgBox2.BackColor
                MsgBox2.btnNei.BackColor = MsgBox2.BackColor
                MsgBox2.Focus()
                MsgBox2.Refresh()
                MsgBox2.ShowDialog()
                If Not JaSvar Then
                    AarsSjekk()
                    blnStoppSkjema = True
                    Try
                        PeldevioDiab.DefInstance.Dispose()
                    Catch

                    End Try
                    Application.DoEvents()
                    Application.Exit()
                    End
                End If

            End If
            LoggStatus("Kaller årssjekk")
            ' Runs on every path that reaches this point, before OppstartDiab.
            AarsSjekk()
            LoggStatus("Årssjekk ferdig")
            LukkDB()
            LoggStatus("Kaller OppstartDiab")
            OppstartDiab()
            LoggStatus("OppstartDiab ferdig")
            LoggStatus("Starter SjekkRappMelding")
            ' The reminder dialog is enlarged to fit the long text: the form grows 100 wide and
            ' 100 high, the label 80 wide and 100 high in total, and the OK button moves 40 right
            ' and 90 down.
            If SjekkRappMelding() Then
                LoggStatus(Job)
                Dim OK As New frmOK
                OK.Width += 100
                OK.Label1.Width += 80
                OK.Height += 100
                OK.Label1.Height += 20
                OK.btnOK.Location = New Point(OK.btnOK.Location.X + 40, OK.btnOK.Location.Y + 90)
                OK.Label1.Height += 80
                OK.Activate()
                OK.Label1.Text = Job
                OK.StartPosition = FormStartPosition.CenterScreen
                OK.TopMost = True
                OK.ShowDialog()

            End If
            LoggStatus("SjekkRappMelding ferdig")
            Cursor.Current = Cursors.AppStarting
            Historikk = False
            Dim Premie1 As Boolean = False

            Application.DoEvents()
            LoggStatus("Starter LabBT")
            ' Lab results are only fetched while the form has not been stopped. The locals
            ' declared in this block are not used.
            If Not blnStoppSkjema Then
                Dim BlitzHentmarkLabPosTilSkjema As Boolean = False
                Dim SkrevLaboratorieprovesvar As Boolean = False
                Dim SkrevBakteriologiprovesvar As Boolean = False
                Dim Personopplysninger2 As Boolean = True
                HentInfodocLabBT()
            End If
            LoggStatus("Ferdig med LabBT")
            frmMelding.DefInstance.Close()
            ' Only a stored "0" for AutoFastMed skips the automatic regular-medicine import. Any
            ' other value ticks chkFastMed and runs AutoFasteMedisiner.
            Svar = HentDbInnstilling("*", mPasID, "AutoFastMed", 0)
            If Svar = "0" Then
            Else
                LoggStatus("Starter AutoFasteMedisiner")
                PeldevioDiab.DefInstance.chkFastMed.CheckState = CheckState.Checked
                AutoFasteMedisiner()
            End If
            LoggStatus("Ferdig med AutoFasteMedisiner")
            If HuskAutoTrigg Then
                PeldevioDiab.DefInstance.chkFerdig.CheckState = CheckState.Checked
            End If
            LoggStatus("Ferdig med MarkertFerdig")
            SettHjelpetekst()
            LoggStatus("Ferdig med hjelpetekst")
            ' Margins take left, right, top, bottom in hundredths of an inch. PrintDocument2 gets
            ' 0.8, 1.0, 0.5 and 0.2 inches. PrintDocument1 gets 2-inch sides and 1-inch top and
            ' bottom, in landscape.
            Dim Printermarger As New Printing.Margins(80, 100, 50, 20)
            PeldevioDiab.DefInstance.PrintDocument2.DefaultPageSettings.Margins = Printermarger
            LoggStatus("Ferdig med printermarger")
            Printermarger = New Printing.Margins(200, 200, 100, 100)
            PeldevioDiab.DefInstance.PrintDocument1.DefaultPageSettings.Margins = Printermarger
            PeldevioDiab.DefInstance.PrintDocument1.DefaultPageSettings.Landscape = True
            LoggStatus("Ferdig med printerinnstillinger")
            ' SkjemaValg is forced to "O", so the main form is always shown and kept on top.
            SkjemaValg = "O"
            If SkjemaValg = "O" Then
                PeldevioDiab.DefInstance.Show()
                PeldevioDiab.DefInstance.TopMost = True
                PeldevioDiab.DefInstance.Focus()
            End If
            LoggStatus("Ferdig med SkjemaValg")
            Application.DoEvents()
            ' If a call since the last check set the stop flag, the process ends here without
            ' entering the message loop.
            If blnStoppSkjema Then End
            Cursor.Current = Cursors.Default
            LoggStatus("Forberedelser klare, Application.Run")
            ' Application.Run without a form keeps the loop alive until Application.Exit or
            ' ExitThread is called; closing the form alone does not return from Run.
            Application.Run()
        Catch gjerror As Exception
            ' TestMode is False from the start unless changed later, so in practice the error box
            ' appears for manual starts only. Auto-triggered starts just log the error.
            If TestMode Or Not AutoTrigget Then MsgBox("VALNEVIK diabetesskjema ble avsluttet på grunn av en uventet feil. Feilmelding:" & vbNewLine & vbNewLine & gjerror.ToString)
            LoggStatus("VALNEVIK diabetesskjema ble avsluttet på grunn av en uventet feil. Feilmelding:" & vbNewLine & vbNewLine & gjerror.ToString)
        End Try
        ' Shared cleanup, reached when the message loop returns or after an unexpected error:
        ' disposes the main form, exits the application and ends the process.
        Application.DoEvents()
        Try
            PeldevioDiab.DefInstance.Dispose()
        Catch
        End Try
        Application.DoEvents()
        Application.Exit()
        End

    End Sub
End Module
