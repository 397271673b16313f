Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Diabskjema

''' <summary>
''' Makes Diabskjema's main form as Main makes it, on data the tests make: a Nokl2skj.mdb from the shipped
''' schema (Data/Nokl2skj.sql) holding last year's form and the lab table that the start imports
''' (tmpLab_ABC), a Dormelix.ini, the module values the start sets for the patient, then OppstartDiab
''' and PeldevioDiab.DefInstance.Show(). It does the user's actions (click, key, pick, typing) and
''' answers the message boxes and dialogs the jobs show.
''' Closing the form ends the program (FormClosing ends with End), so those jobs run in a child
''' process: this test assembly started as a program (Main below) does the job and writes the
''' clipboard text, read while the form closes, to clipboard.txt.
''' </summary>
Public Module FormJobHost

    Public ReadOnly LastYear As Integer = Today.Year - 1
    Public Const Patient As String = "Per Pasient (24.01.1970 12345) Infodoc Plenario Journal"

    ''' <summary>
    ''' A practice: Dormelix.ini in its Windows folder (win), Nokl2skj.mdb with centre 4711 and the lab group
    ''' HbA1c, and the record system's server database with doctor AH (Anne Hansen) and patient 1001 (Per
    ''' Pasient, born on the given day, T90), whose note of today holds the given HbA1c and findings.
    ''' </summary>
    Public Function MakePractice(born As Date, hba1c As String, findings As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "diabjob" & Guid.NewGuid().ToString("N"))
        For Each d In {"win", "praksis/Dormelix/Data", "prog", "servers/SRV"}
            Directory.CreateDirectory(Path.Combine(dir, d))
        Next
        File.WriteAllText(Path.Combine(dir, "win", "Dormelix.ini"), "[IDserver]" & vbLf & "ServerDir=" & Path.Combine(dir, "praksis") & vbLf &
                          "LocalNOKLUSdir=" & Path.Combine(dir, "prog") & vbLf & "SQLserverName=SRV" & vbLf & "DatabaseName=INFODOC" & vbLf)
        RunScript(Mdb(dir), File.ReadAllText(RepoFile("Data", "Nokl2skj.sql")))
        RunScript(Mdb(dir), "INSERT INTO tblSenterInfo (SenterID) VALUES (4711);
            INSERT INTO tblValgGruppeLab (Labgruppe, Navn, ProveID) VALUES (1, 'HbA1c', 'HbA1c');")
        RunScript(Path.Combine(dir, "servers", "SRV", "INFODOC.db"), "CREATE TABLE Versjon (Nr INTEGER);")
        RunScript(Idsys(dir), File.ReadAllText(RepoFile("stubs", "InfodocServer", "IDSYS.sql")))
        RunScript(Idsys(dir), "INSERT INTO INFTYPE (InfTypeID, Beskrivelse) VALUES (401, 'Pasient');
            INSERT INTO REGKONTAKT (RegKontaktID, InfTypeID, EtterNavn, ForNavn, MellomNavn, Navn, FodtDato, PersonNummer, Kjonn)
              VALUES (1001, 401, 'Pasient', 'Per', '', 'Per Pasient', @p1, '12345', 'M');
            INSERT INTO REGKONTAKT (RegKontaktID, InfTypeID, Navn, Identifikasjon) VALUES (2001, 402, 'Anne Hansen', '1234567');
            INSERT INTO SYSUSER (SysUserID, Signature, RegContact_ID) VALUES (7, 'AH', 2001);
            INSERT INTO JOUKART (JouKartID, RegKontaktID, JourID, Lege) VALUES (1, 1001, 501, 'AH');
            INSERT INTO JOUKARTA (JouKartID, PAL) VALUES (1, 'AH');
            INSERT INTO INFCONTACT (InfContactID, Name) VALUES (1, 'Konsultasjon');
            INSERT INTO JOUHEND (JouHendID, Jou_Id, HendDateTm, ConsType_InfContact_Id) VALUES (601, 501, @p0, 1);
            INSERT INTO JOUNOTAT (JouNotatId, JouHend_Id, Jou_Id, Local_Id, System_Id, NotatDateTm) VALUES (701, 601, 501, 801, 1, @p0);
            INSERT INTO JOUDIAGNOSE (JouNotat_Id, VALUE, ValueText, Classification_JouInfType_Id) VALUES (701, 'T90', 'Diabetes type 2', 1);
            INSERT INTO SYSEVENTLINK (EventLocal_Id, EventSystem_Id, SysEvent_Id) VALUES (801, 1, 901);
            INSERT INTO SYSEVENT (SysEventID, SysEventType, SysSession_Id) VALUES (901, 64, 951);
            INSERT INTO SYSSESSION (SysSessionId, User_Id) VALUES (951, 7);
            INSERT INTO JOULABSAMPLE (JouNotat_Id, SampleName, DisplayName, Result) VALUES (701, 'HbA1c', 'HbA1c', @p2);
            INSERT INTO JOUCHAPTERDEFINITION (JouChapterDefinitionID, Name) VALUES (1, 'Funn');
            INSERT INTO JOUCHAPTERSINDEFINITION (JouChaptersInDefinitionId, JouChapterDefinition_Id) VALUES (11, 1);
            INSERT INTO JOUTEXT (JouNotat_Id, JouChaptersInDefinition_Id, tekst) VALUES (701, 11, @p3);",
            Today, born, hba1c, findings)
        Return dir
    End Function

    ''' <summary>
    ''' The practice of the form jobs: patient 1001 born 24.01.1970, last year's form in Nokl2skj.mdb, and a note
    ''' of today with HbA1c 58, cholesterol 5,5, HDL 1,1, "BT 150/90. Vekt 92 kg. Høyde 180 cm." and a fixed
    ''' prescription of metformin (A10BA02).
    ''' </summary>
    Public Function MakeData() As String
        Dim dir As String = MakePractice(#1/24/1970#, "58", "BT 150/90. Vekt 92 kg. Høyde 180 cm.")
        RunScript(Mdb(dir), "INSERT INTO tblValgGruppeLab (Labgruppe, Navn, ProveID) VALUES (3, 'HDL', 'HDL');
            INSERT INTO tblValgGruppeLab (Labgruppe, Navn, ProveID) VALUES (4, 'Kolesterol', 'Kolesterol');
            INSERT INTO tblPeldevioDiab (PasID, SkjemaLaget, SkjemaEndret, SkjemaAvsluttet, LegeSign, Samtykke, DiabType, DiagAar, Hoyde, KtrRoyk)
              VALUES ('1001', @p0, @p0, @p1, 'AH', 'ja', 'type 2', '2010', '180', 'dagligrøyker');",
            LastYear & "-06-15 00:00:00", LastYear & "-12-31 00:00:00")
        RunScript(Idsys(dir), "INSERT INTO JOULABSAMPLE (JouNotat_Id, SampleName, DisplayName, Result) VALUES (701, 'Kolesterol', 'Kolesterol', '5,5');
            INSERT INTO JOULABSAMPLE (JouNotat_Id, SampleName, DisplayName, Result) VALUES (701, 'HDL', 'HDL', '1,1');
            INSERT INTO JOURPPRESCRIPTION (JouNotat_Id, ATC, RpType, RpFlags) VALUES (701, 'A10BA02', 1, '32');")
        Return dir
    End Function

    Public Function Idsys(dir As String) As String
        Return Path.Combine(dir, "servers", "SRV", "INFODOC.IDSYS.db")
    End Function

    Public Function Mdb(dir As String) As String
        Return Path.Combine(dir, "praksis", "Dormelix", "Data", "NOKL2skj.mdb")
    End Function

    Private Sub CallStep(name As String)
        GetType(modSkjSjekk).GetMethod(name, BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Main's steps for the patient open in the record system (a window of this process carries its
    ''' title): FinnOmr, HentInfodocPas, the history list, OppstartDiab, HentInfodocLabBT, the fixed
    ''' medicines, then DefInstance.Show().
    ''' </summary>
    Friend Function OpenForm(dir As String) As PeldevioDiab
        Thread.CurrentThread.CurrentCulture = New CultureInfo("nb-NO")
        Dim boxes As New MessageBoxes()
        Environment.SetEnvironmentVariable("OLEDB_SERVER_DIR", Path.Combine(dir, "servers"))
        For Each title In {Patient, "Infodoc Plenario [Legekontoret] - Anne Hansen"}
            Dim w As New Form With {.Text = title, .Width = 300, .Height = 80}
            w.Show()
        Next
        Application.DoEvents()
        DormelixIniPath = Path.Combine(dir, "win", "Dormelix.ini")
        AutoTrigget = False : Historikk = False : blnRosaModus = False : ValueError = False
        LoadedForms = 0 : FeilTeller = 0 : BekreftetO = 0 : Avtale = "" : OperatorSign = ""
        CurrentControl = Nothing : ctrControl = Nothing
        DagensDato = Today
        FinnOmr()
        CallStep("HentInfodocPas")
        OperatorSign = LegeSign
        HistorikkDatoer = {"Skjema " & LastYear & " (15/06)"}
        OppstartDiab()
        CallStep("HentInfodocLabBT")
        PeldevioDiab.DefInstance.chkFastMed.CheckState = CheckState.Checked
        AutoFasteMedisiner()
        Dim f As PeldevioDiab = PeldevioDiab.DefInstance
        f.Show()
        Application.DoEvents()
        boxes.Dispose()
        If boxes.Messages.Count > 0 Then Throw New InvalidOperationException("The start showed: " & String.Join(" | ", boxes.Messages))
        Return f
    End Function

    ' ---- the user's actions ----

    ''' <summary>A mouse click on a control (a choice link raises its ClickEvent).</summary>
    Public Sub Click(c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    Public Sub ClickLink(link As LinkLabel)
        GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
        Application.DoEvents()
    End Sub

    ''' <summary>A key pressed on the form (KeyPreview is on, so the form's KeyDown sees it first).</summary>
    Public Sub Key(f As Form, keyData As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, {New KeyEventArgs(keyData)})
        Application.DoEvents()
    End Sub

    ''' <summary>Picks an item of the open choice list, with Enter or with the mouse.</summary>
    Friend Sub Pick(f As PeldevioDiab, item As String, Optional byMouse As Boolean = False)
        Dim list As ListBox = f.altList
        list.SelectedIndex = list.Items.IndexOf(item)
        If byMouse Then
            Dim r = list.GetItemRectangle(list.SelectedIndex)
            GetType(Control).GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(list, {New MouseEventArgs(MouseButtons.Left, 1, r.X + 2, r.Y + 2, 0)})
        Else
            GetType(Control).GetMethod("OnKeyPress", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(list, {New KeyPressEventArgs(ChrW(13))})
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>Opens a choice field by clicking it and picks an item with Enter.</summary>
    Friend Sub Answer(f As PeldevioDiab, link As AxMBActiveLink.AxActiveLink, item As String)
        ' The pointer leaves the list that is open (the next field's) on its way to the link.
        If f.altList.Visible Then
            GetType(Control).GetMethod("OnMouseLeave", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f.altList, {EventArgs.Empty})
            Application.DoEvents()
        End If
        Click(link)
        Pick(f, item)
    End Sub

    ''' <summary>Types a value into a box and leaves it with Enter (the box's KeyPress moves on).</summary>
    Public Sub TypeIn(box As TextBox, text As String)
        box.Focus()
        Application.DoEvents()
        box.Text = text
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(box, {New KeyPressEventArgs(ChrW(13))})
        Application.DoEvents()
    End Sub

    ' ---- the child process, for the jobs that end the program ----

    ''' <summary>Runs a closing job in a child process and waits for it to end.</summary>
    Public Function RunClosingJob(job As String, dir As String) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & Assembly.GetExecutingAssembly().Location & """ " & job & " """ & dir & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("LANG") = "nb_NO.UTF-8"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("WINDIR") = Path.Combine(dir, "win")
        ' Mono keeps the settings (SaveSetting) under HOME/.mono/registry: the job's own, not the user's.
        psi.EnvironmentVariables("HOME") = dir
        Using p = Process.Start(psi)
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out = p.StandardOutput.ReadToEndAsync()
            Dim ended As Boolean = p.WaitForExit(60000)
            If Not ended Then p.Kill()
            p.WaitForExit()
            ' A program that the job started (the report program) may still hold the output open: what came so far.
            Tasks.Task.WaitAll({err, out}, 5000)
            Dim log As String = If(out.IsCompleted, out.Result, "") & If(err.IsCompleted, err.Result, "")
            File.WriteAllText(Path.Combine(dir, "child.log"), log)
            If Not ended Then Throw New TimeoutException(job & ": " & log)
            Return p.ExitCode
        End Using
    End Function

    Public Sub Main(args As String())
        Dim job As String = args(0), dir As String = args(1)
        Dim f As PeldevioDiab = OpenForm(dir)
        Dim result As String = Path.Combine(dir, "result.txt")
        ' Closing runs before FormClosing, which saves and ends the program: the note is on the clipboard by then.
        AddHandler f.Closing, Sub() File.WriteAllText(Path.Combine(dir, "clipboard.txt"), If(Clipboard.GetText(), ""))
        Dim answers As New MessageBoxes() With {.LogFile = Path.Combine(dir, "messages.txt")}
        ' The program's own handler (OnThreadException) swallows errors; they are kept for the test too.
        AddHandler Application.ThreadException, Sub(o, e) File.AppendAllText(Path.Combine(dir, "errors.txt"), e.Exception.ToString() & vbLf)
        ' The job runs from the message loop, as the user's actions do.
        Dim start As New System.Windows.Forms.Timer With {.Interval = 300}
        AddHandler start.Tick, Sub()
                                   start.Stop()
                                   RunJob(job, dir, f, answers, result)
                               End Sub
        start.Start()
        Application.Run()
    End Sub

    Private Sub RunJob(job As String, dir As String, f As PeldevioDiab, answers As MessageBoxes, result As String)
        Select Case job
            Case "save"
                ' frmLimInn: tick "Ikke vis meg denne meldingen" and close with OK.
                answers.OnDialog = Sub(d)
                                       AllControls(d).OfType(Of CheckBox).Single().Checked = True
                                       AllControls(d).OfType(Of Button).Single().PerformClick()
                                   End Sub
                Pick(f, "nei")
                Answer(f, f.lblRoyk, "aldri røykt daglig")
                TypeIn(f.txtVekt, "88")
                f.btnBekreft.PerformClick()
                f.btnSave.PerformClick()
            Case "avbryt"
                answers.Buttons.Enqueue("No")
                answers.Buttons.Enqueue("Yes")
                Pick(f, "nei")
                f.cmdAvbryt.PerformClick()
                File.WriteAllLines(result, {"still open after No: " & f.Visible})
                f.cmdAvbryt.PerformClick()
            Case "rosa"
                ' frmRoSa: the referral to the endocrinologist "ja", then Ferdig.
                answers.OnDialog = Sub(d)
                                       If TypeOf d IsNot frmRoSa Then Return
                                       frmRosaInstance.ComboBox1.SelectedIndex = 0
                                       frmRosaInstance.Button1.PerformClick()
                                   End Sub
                Key(f, Keys.ShiftKey Or Keys.Shift)
                Key(f, Keys.F11 Or Keys.Shift)
                File.WriteAllLines(result, {"RoSa mode: " & blnRosaModus, "DagensDato: " & DagensDato.ToString("yyyy-MM-dd")})
                f.btnSave.PerformClick()
            Case "mine"
                answers.Buttons.Enqueue("OK")
                answers.Buttons.Enqueue("Yes")
                f.cmdMineDiabetespasienter.PerformClick()
                File.WriteAllLines(result, {"still open: " & f.Visible})
                Environment.Exit(0)
            Case "help"
                f.cmdHjelp.PerformClick()
                Dim help = Application.OpenForms.OfType(Of frmHjelp).Single(Function(h) h.Visible)
                File.WriteAllLines(result, {help.rtfBoks.Text})
                Environment.Exit(0)
            Case "printinfo"
                answers.OnDialog = AddressOf ClickOK
                ClickLink(f.LinkLblSamtykke)
                File.WriteAllLines(result, {f.RichTextBoxEx1.Text})
                Environment.Exit(0)
        End Select
    End Sub

End Module
