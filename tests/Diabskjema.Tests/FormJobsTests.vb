Imports System.IO
Imports Diabskjema
Imports Xunit

''' <summary>
''' The jobs on Diabskjema's main form, one test a job, through the form and the module as the program
''' joins them (see FormJobHost): the rows in tblPeldevioDiab and tblInnstillinger, the clipboard text
''' and the risk figures read back.
''' </summary>
Public Class FormJobsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own practice folder from
    ''' MakeData: patient 1001, last year's form and a note of today with HbA1c 58, cholesterol 5,5,
    ''' HDL 1,1 and a fixed metformin prescription.
    ''' </summary>
    Private ReadOnly Dir As String = MakeData()
    ''' <summary>
    ''' Set only by Open; the child-process tests never call it, so it stays Nothing and Dispose's
    ''' F?.Dispose skips it.
    ''' </summary>
    Private F As PeldevioDiab

    ''' <summary>
    ''' Keeps the form in F so Dispose can dispose it after every other window.
    ''' </summary>
    Private Function Open() As PeldevioDiab
        F = OpenForm(Dir)
        Return F
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToList takes a copy first, because disposing a form removes it from
        ' Application.OpenForms while the loop runs; this also disposes the titled windows
        ' OpenForm shows and any dialog left open.
        For Each other As Form In Application.OpenForms.Cast(Of Form).ToList()
            If other IsNot F Then other.Dispose()
        Next
        F?.Dispose()
        ' Lets the messages queued by the disposals run before the folder and its databases are
        ' deleted.
        Application.DoEvents()
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub ChoiceField_OpensItsListAndAPickSetsTheCaptionAndTheFieldsThatDependOnIt()
        ' OpenForm throws if the start showed any message box, so each test begins from a start
        ' that showed none.
        Dim f = Open()
        ' The form opens on the first field, its list open; Enter picks and moves on to the next field's list.
        Assert.Equal({"ja", "nei", "ubesvart", "utmeldt"}, f.altList.Items.Cast(Of String))
        ' Enter on the consent list sets its caption and moves ctrControl to the next field, whose
        ' list replaces the items.
        Pick(f, "ja")
        Assert.Equal("ja", f.lblSamtykke.Caption)
        Assert.Equal("lblDiabType", ctrControl.Name)
        ' Index 1 of the diabetes-type list; the captions come from the list items.
        Assert.Equal("type 2", f.altList.Items(1))
        Key(f, Keys.Escape)
        Assert.False(f.altList.Visible)
        ' A click opens the list beside its link; a pick by mouse enables the field that depends on it.
        Click(f.lblHjerte)
        Assert.True(f.altList.Visible)
        Assert.Equal({"nei", "ja", "vet ikke"}, f.altList.Items.Cast(Of String))
        ' The list opens just below its link, in form coordinates: for example picHjerte.Top 300
        ' and lblHjerte.Top 20 give a list top of 334.
        Assert.Equal(f.picHjerte.Top + f.lblHjerte.Top + 14, f.altList.Top)
        ' Beside the link; near the right edge (past 700) on its left side.
        Assert.InRange(f.altList.Left, 0, f.picHjerte.Left + f.lblHjerte.Left - 1)
        ' The onset year stays disabled until the heart field is answered "ja".
        Assert.False(f.lblKoronarDebut.CtlEnabled)
        Pick(f, "ja", byMouse:=True)
        Assert.Equal("ja", f.lblHjerte.Caption)
        Assert.False(f.altList.Visible)
        Assert.True(f.lblKoronarDebut.CtlEnabled)
        ' A year asked for: the entry box opens; a year before birth is refused with the program's message.
        Using answers As New MessageBoxes()
            Click(f.lblKoronarDebut)
            Pick(f, "årstall (åååå)")
            Assert.True(f.etxtEnter.Visible)
            ' 1950 is before the birth year 1970, so it is refused and the entry box stays open
            ' for the next try.
            TypeIn(f.etxtEnter, "1950")
            Assert.Equal({"FEIL I ÅRSTALL! Det er angitt før pasientens fødselsår!"}, answers.Messages)
            ' 2015 is accepted; the caption is checked after the block ends.
            TypeIn(f.etxtEnter, "2015")
        End Using
        Assert.Equal("2015", f.lblKoronarDebut.Caption)
    End Sub

    <Fact>
    Public Sub LastPickOfSectionC_OpensTheNextFieldsList_WithFixedMedicinesOffAndOn()
        Dim f = Open()
        ' The pointer rests off the form, so no list opens or moves under it.
        Cursor.Position = Point.Empty
        ' With fixed medicines off, the last pick of the section opens lblKost next; with them on,
        ' it goes on to lblHjerte.
        f.chkFastMed.Checked = False
        Answer(f, f.lblEtnisk, "vet ikke")
        Assert.Equal("lblKost", ctrControl.Name)
        Assert.True(f.altList.Visible)
        f.chkFastMed.Checked = True
        Answer(f, f.lblEtnisk, "annen")
        Assert.Equal("lblHjerte", ctrControl.Name)
        Assert.True(f.altList.Visible)
    End Sub

    <Fact>
    Public Sub TypedValues_AreCheckedAsTyped_BmiComputedAndTheDateStamped()
        Dim f = Open()
        ' Escape closes the list the start opened, so the typing goes only to the boxes.
        Key(f, Keys.Escape)
        Using answers As New MessageBoxes()
            ' Weight 400 is refused with one box.
            TypeIn(f.txtVekt, "400")
            Assert.Equal({"Urimelig verdi for vekt!"}, answers.Messages)
            ' 81.0 is accepted and shown as 81.
            TypeIn(f.txtVekt, "81.0")
            ' With weight 81 and height 180 the BMI is 81 / 1,8² = 25,0, written with the nb-NO
            ' comma that OpenForm sets.
            TypeIn(f.txtHoyde, "180")
            ' A dash is refused; only a slash separates systolic from diastolic.
            TypeIn(f.txtBT, "135-85")
            Assert.Equal("Blodtrykk må oppgis med skråstrek som skilletegn. Eksempel: 130/80", answers.Messages.Last())
            ' A systolic value of 40000 is outside the allowed 50 to 250.
            TypeIn(f.txtBT, "40000/80")
            Assert.Equal("Systolisk blodtrykk kan ikke være under 50 eller over 250", answers.Messages.Last())
            TypeIn(f.txtBT, "135/85")
            TypeIn(f.txtDiagAar, "1950")
            Assert.Equal("FEIL I ÅRSTALL! Det er angitt før pasientens fødselsår!", answers.Messages.Last())
            TypeIn(f.txtDiagAar, "2012")
            Assert.Equal(6, answers.Messages.Count)
        End Using
        Assert.Equal("81", f.txtVekt.Text)
        Assert.Equal("25,0", f.txtKMI.Text)
        ' Weight and blood pressure each get today's date as dd.MM.yyyy when they are typed.
        Assert.Equal(Today.ToString("dd.MM.yyyy"), f.tlblVektDato.Text)
        Assert.Equal(Today.ToString("dd.MM.yyyy"), f.tlblBTdato.Text)
        Assert.Equal("2012", f.txtDiagAar.Text)
    End Sub

    <Fact>
    Public Sub TreatmentTargets_AreCheckedAgainstTheirRanges()
        Dim f = Open()
        Key(f, Keys.Escape)
        Using answers As New MessageBoxes()
            ' Each target is typed out of range first, then in range; Distinct lets a refusal
            ' repeat and keeps the order in which each text first appeared.
            TypeIn(f.txtM_HbA1c, "250")
            TypeIn(f.txtM_HbA1c, "53")
            TypeIn(f.txtM_KolRatio, "12")
            ' 4.27 is kept to one decimal, shown as 4,3.
            TypeIn(f.txtM_KolRatio, "4.27")
            TypeIn(f.txtM_LDL, "25")
            TypeIn(f.txtM_LDL, "2,5")
            TypeIn(f.txtM_Trigl, "11")
            TypeIn(f.txtM_Trigl, "1,7")
            TypeIn(f.txtM_BT, "40000/80")
            ' 80/90 is refused because the systolic value is below the diastolic one.
            TypeIn(f.txtM_BT, "80/90")
            TypeIn(f.txtM_BT, "135/85")
            TypeIn(f.txtM_Vekt, "2")
            TypeIn(f.txtM_Vekt, "80")
            Assert.Equal({"Urimelig mål for HbA1c i mmol/mol!", "Urimelig mål for Kolesterol/HDL ratio!", "Urimelig mål for LDL!",
                          "Urimelig mål for triglyserider!", "Urimelig mål for Systolisk blodtrykk!", "Systolisk blodtrykk må være høyere enn diastolisk!", "Urimelig verdi for vekt!"},
                         answers.Messages.Distinct())
        End Using
        ' Trim because a target box may hold padding; HbA1c 53 is shown with one decimal as 53,0.
        Assert.Equal({"53,0", "4,3", "2,5", "1,7", "135/85", "80"},
                     {f.txtM_HbA1c, f.txtM_KolRatio, f.txtM_LDL, f.txtM_Trigl, f.txtM_BT, f.txtM_Vekt}.Select(Function(t) t.Text.Trim()))
    End Sub

    <Fact>
    Public Sub LiveCheck_FillsInThePercentageAndTheRiskFollowsTheAnswers()
        Dim f = Open()
        Key(f, Keys.Escape)
        ' The percentage before the answer, so the change can be seen.
        Dim filledBefore As String = f.xlblUtfylt.Text
        Answer(f, f.lblKurs, "ja")
        Assert.Matches("^\d+% utfylt$", f.xlblUtfylt.Text)
        Assert.NotEqual(filledBefore, f.xlblUtfylt.Text)
        Key(f, Keys.Escape)
        ' Diet alone: the rules answer the medicines "nei".
        f.chkFastMed.Checked = False
        Answer(f, f.lblKost, "ja")
        Assert.Equal("nei", f.lblMet.Caption)
        Key(f, Keys.Escape)
        ' Reads the number in brackets from texts such as "Middels (12%)", which gives 12.
        Dim Risk As Func(Of Integer) = Function() CInt(Text.RegularExpressions.Regex.Match(f.txtRisiko.Text, "^(Lav|Middels|Høy) \((\d+)%\)$").Groups(2).Value)
        Answer(f, f.lblRoyk, "dagligrøyker")
        Dim smoker As Integer = Risk()
        Answer(f, f.lblRoyk, "aldri røykt daglig")
        ' Never having smoked daily must give a risk of at least 1 and below the daily smoker's.
        Assert.InRange(Risk(), 1, smoker - 1)
        ' The caption is a short form of the picked item.
        Assert.Equal("aldri daglig", f.lblRoyk.Caption)
    End Sub

    ''' <summary>The start reads last year's form whatever it holds: a blank HbA1c target stays blank, a
    ''' blood pressure without a slash is not read as a value, and a weight whose date is no date keeps no date.</summary>
    <Fact>
    Public Sub Start_ReadsAFormWithABlankTargetAndABloodPressureWithoutSlash()
        ' Changed before Open so the start reads a blank HbA1c target, a blood pressure of 140
        ' without a slash and a weight whose date part is text.
        RunScript(Mdb(Dir), "UPDATE tblPeldevioDiab SET MalHbA1c = '  ', KtrBT = '140', KtrVekt = '91#ukjent'")
        Dim f = Open()
        Assert.Equal("53", f.txtM_HbA1c.Text.Trim())
        ' Only one row of type 101 remains, holding 150/90 from today's note findings; the
        ' slashless 140 from the form gives none.
        Assert.Equal({"101|150/90"}, Rows(Mdb(Dir), "SELECT LabType, LabResTxt FROM tmpLab_AH WHERE LabType = 101"))
        ' Weight 91 is kept with an empty date, because the part after # is no date.
        Assert.Equal({"91|"}, Rows(Mdb(Dir), "SELECT LabResTxt, LabDato FROM tmpLab_AH WHERE LabType = 8 AND LabResTxt = '91'"))
    End Sub

    ''' <summary>A patient whose only form is one made for RoSa reporting (31.12.2014) gets a new form.</summary>
    <Fact>
    Public Sub Start_WithOnlyARoSaForm_OpensANewForm()
        ' Dating the only form 2014-12-31 makes it the RoSa one, so the start finds no open form.
        RunScript(Mdb(Dir), "UPDATE tblPeldevioDiab SET SkjemaLaget = '2014-12-31 00:00:00'")
        Dim f = Open()
        ' 0 means no form is open; "?" is the unanswered consent caption of a new form.
        Assert.Equal(0, AapentSkjemaID)
        Assert.Equal("?", f.lblSamtykke.Caption)
    End Sub

    <Fact>
    Public Sub CopyNote_PutsTheJournalNoteOnTheClipboard()
        Dim f = Open()
        ' Consent "ja" adds the consent sentence to the note.
        Pick(f, "ja")
        ' Cleared so the text read back can only come from the copy link.
        Clipboard.Clear()
        ClickLink(f.LinkKopier)
        Assert.Contains("Pasienten har samtykket til registrering i diabetesregisteret.", Clipboard.GetText())
        Assert.Equal(LagNotat("PeldevioDiab"), Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub Bekreft_MarksTheFormConfirmed()
        Dim f = Open()
        ' Bekreft is visible at the start and hides itself and its label once clicked.
        Assert.True(f.btnBekreft.Visible)
        f.btnBekreft.PerformClick()
        Assert.Equal(1, BekreftetO)
        Assert.False(f.btnBekreft.Visible)
        Assert.False(f.lblBekreft.Visible)
    End Sub

    <Fact>
    Public Sub History_ShowsLastYearsFormReadOnly_AndTheFirstItemOrAvbrytRestoresToday()
        Dim f = Open()
        ' Today's consent is changed to "nei" so its return after leaving history can be seen.
        Pick(f, "nei")
        Key(f, Keys.Escape)
        ' Today's form plus the one entry OpenForm puts in HistorikkDatoer.
        Assert.Equal(2, f.cmbHistorikk.Items.Count)
        f.cmbHistorikk.SelectedIndex = 1
        Application.DoEvents()
        Assert.True(Historikk)
        Assert.True(f.lblHistorikk.Visible)
        ' Last year's stored consent "ja" is shown, and the boxes are read-only.
        Assert.Equal("ja", f.lblSamtykke.Caption)
        Assert.True(f.txtVekt.ReadOnly)
        ' In history mode Avbryt restores today's values and leaves the form open.
        f.cmdAvbryt.PerformClick()
        Assert.False(Historikk)
        Assert.Equal("nei", f.lblSamtykke.Caption)
        Assert.False(f.txtVekt.ReadOnly)
        Assert.True(f.Visible)
    End Sub

    <Fact>
    Public Sub FixedMedicinesAndFerdig_AreSwitchedInTblInnstillinger()
        Dim f = Open()
        ' The fixed metformin prescription answers lblMet "ja" and locks it while fixed medicines
        ' are on.
        Assert.Equal("ja", f.lblMet.Caption)
        Assert.False(f.lblMet.CtlEnabled)
        f.chkFastMed.Checked = False
        Assert.True(f.lblMet.CtlEnabled)
        ' Each switch of chkFastMed writes AutoFastMed for operator AH and patient 1001: 0 when
        ' off, 1 when on.
        Assert.Equal("0", HentDbInnstilling("AH", "1001", "AutoFastMed", 0))
        f.chkFastMed.Checked = True
        Assert.False(f.lblMet.CtlEnabled)
        Assert.Equal("1", HentDbInnstilling("AH", "1001", "AutoFastMed", 0))
        f.chkFerdig.Checked = True
        ' Ferdig writes one row for all users ("*") with the current year as Status; unticking
        ' deletes it.
        Dim ferdig = Table(Mdb(Dir), "SELECT BrukerID, Aar, Status FROM tblInnstillinger WHERE Funksjon='Ferdig' AND PasientID='1001'")
        Assert.Equal({"*", CStr(Today.Year)}, {CStr(ferdig.Single()("BrukerID")), CStr(ferdig.Single()("Status"))})
        f.chkFerdig.Checked = False
        Assert.Empty(Table(Mdb(Dir), "SELECT * FROM tblInnstillinger WHERE Funksjon='Ferdig'"))
    End Sub

    <Fact>
    Public Sub Innstillinger_WritesTheMachineUserAndPatientSwitches()
        Dim f = Open()
        Using answers As New MessageBoxes()
            ' Ticks every box of the settings dialog, then clicks its only button.
            answers.OnDialog = Sub(d)
                                   For Each box In AllControls(d).OfType(Of CheckBox)
                                       box.Checked = True
                                   Next
                                   AllControls(d).OfType(Of Button).Single().PerformClick()
                               End Sub
            ClickLink(f.linkInnstillinger)
            Assert.Empty(answers.Messages)
            Assert.True(f.Enabled)
        End Using
        ' Ticking the boxes turns off the machine switch in the ini file, the operator's switch
        ' and the patient's switch.
        Assert.Equal("0", LesIniFile(DormelixIniPath, "VALNEVIK", "AutotriggerThisMachine"))
        Assert.Equal("0", HentDbInnstilling("AH", 0, "AutoTrigger", 0))
        Assert.Equal("0", HentDbInnstilling("*", "1001", "AutoTriggerPas", 0))
        ' Only the operator's own switch carries BrukerID AH; the patient's is stored under "*".
        Assert.Equal(1, Table(Mdb(Dir), "SELECT * FROM tblInnstillinger WHERE Funksjon LIKE 'AutoTrigger%' AND BrukerID='AH'").Count)
    End Sub

    <Fact>
    Public Sub Shortcuts_EscHidesTheList_AltDigitsAndLettersMoveTheFocus()
        Dim f = Open()
        ' The start opens the first field's list.
        Assert.True(f.altList.Visible)
        Key(f, Keys.Escape)
        Assert.False(f.altList.Visible)
        ' Alt with a digit or letter moves the focus to a box or button; Alt+4 opens the lblKost
        ' list instead.
        Key(f, Keys.Alt Or Keys.D2)
        Assert.Same(f.txtBT, f.ActiveControl)
        Key(f, Keys.Alt Or Keys.F)
        Assert.Same(f.txtM_HbA1c, f.ActiveControl)
        Key(f, Keys.Alt Or Keys.B)
        Assert.Same(f.txtBT, f.ActiveControl)
        Key(f, Keys.Alt Or Keys.D6)
        Assert.Same(f.txtM_HbA1c, f.ActiveControl)
        Key(f, Keys.Alt Or Keys.I)
        Assert.Same(f.cmdHjelp, f.ActiveControl)
        Key(f, Keys.Alt Or Keys.P)
        Assert.Same(f.cmdPrint, f.ActiveControl)
        Key(f, Keys.Alt Or Keys.D4)
        Assert.Equal("lblKost", ctrControl.Name)
        Assert.True(f.altList.Visible)
    End Sub

    <Fact>
    Public Sub PrintScreen_PrintsThePictureOfTheForm()
        Dim f = Open()
        ' The time before printing is passed to Printed together with the check on the PDF.
        Dim since As DateTime = DateTime.UtcNow
        Using answers As New MessageBoxes()
            answers.OnDialog = AddressOf ClickOK
            f.cmdPrint.PerformClick()
            Assert.Empty(answers.Messages)
        End Using
        ' The captured picture is the size of the form.
        Assert.Equal(f.Size, memoryImage.Size)
        ' The page holds the picture (pdfimages -list: "page num type width height ...").
        Dim picture As String = "^\s*1\s+\d+\s+image\s+" & f.Width & "\s+" & f.Height & "\s"
        Printed(since, Function(pdf) Text.RegularExpressions.Regex.IsMatch(Poppler("pdfimages", "-list", pdf), picture, Text.RegularExpressions.RegexOptions.Multiline))
    End Sub

    ' ---- the jobs that end the program (or need the program's own folder), each in a child process ----

    Private Function Job(name As String) As String()
        ' The child must exit with code 0; a job that ends before writing result.txt gives an
        ' empty array.
        Assert.Equal(0, RunClosingJob(name, Dir))
        Return If(File.Exists(Path.Combine(Dir, "result.txt")), File.ReadAllLines(Path.Combine(Dir, "result.txt")), {})
    End Function

    ''' <summary>The texts of the message boxes the child process showed.</summary>
    Private Function Shown() As String()
        ' Written by the child's MessageBoxes through its LogFile.
        Return If(File.Exists(Path.Combine(Dir, "messages.txt")), File.ReadAllLines(Path.Combine(Dir, "messages.txt")), {})
    End Function

    <Fact>
    Public Sub Save_PutsTheNoteOnTheClipboardAndAddsTodaysRow()
        ' The child picks consent "nei", answers smoking, types weight 88, confirms and saves; its
        ' Closing handler writes the clipboard.
        Job("save")
        Dim note As String = File.ReadAllText(Path.Combine(Dir, "clipboard.txt"))
        Assert.StartsWith("Oppsummering fra VALNEVIK diabetesskjema", note)
        Assert.Contains("vekt 88 kg", note)
        ' The highest SkjemaID is the row the save added.
        Dim row = Table(Mdb(Dir), "SELECT * FROM tblPeldevioDiab WHERE PasID='1001' ORDER BY SkjemaID").Last()
        Assert.Equal(Today, CDate(row("SkjemaLaget")))
        ' The weight is stored as value#date, here 88# and today's date.
        Assert.Equal({"nei", "aldri daglig", "88#" & Today.ToString("dd.MM.yyyy"), "1", "AH"},
                     {row("Samtykke"), row("KtrRoyk"), row("KtrVekt"), row("S1"), row("LegeSign")}.Select(Function(v) CStr(v)))
        ' "Ikke vis meg denne meldingen" was ticked: the operator is kept in tblSkjulDialog.
        Assert.Equal("AH", CStr(Table(Mdb(Dir), "SELECT BrukerID FROM tblSkjulDialog").Single()("BrukerID")))
    End Sub

    <Fact>
    Public Sub Avbryt_AsksBeforeLeavingUnsaved_AndSavesNothing()
        Dim result = Job("avbryt")
        ' After No the form is still visible; the second Avbryt is answered Yes and closes it.
        Assert.Equal("still open after No: True", result(0))
        ' One unsaved-changes question for each Avbryt click.
        Assert.Equal(2, Shown().Count(Function(m) m.StartsWith("Det er gjort endringer i diabetesbildet.")))
        ' Only last year's row is left, so neither click saved anything.
        Assert.Single(Table(Mdb(Dir), "SELECT * FROM tblPeldevioDiab"))
    End Sub

    <Fact>
    Public Sub RoSa_SavesTheCurrentFormAndTheRoSaAnswersInTheirColumns()
        Dim result = Job("rosa")
        ' Shift, then Shift+F11, switches to RoSa mode without changing the working date.
        Assert.Equal({"RoSa mode: True", "DagensDato: " & Today.ToString("yyyy-MM-dd")}, result.Take(2))
        Assert.Contains("RoSa skjema ble lagret!", Shown())
        ' SkjemaLaget is compared as text with today's yyyy-MM-dd, so only rows from today on are
        ' counted.
        Dim todays = Table(Mdb(Dir), "SELECT * FROM tblPeldevioDiab WHERE SkjemaLaget >= '" & Today.ToString("yyyy-MM-dd") & "'")
        Assert.Single(todays)
        ' The RoSa form is stored as a separate row dated 2014-12-31, with the referral answer in
        ' its own column.
        Dim rosa = Table(Mdb(Dir), "SELECT * FROM tblPeldevioDiab WHERE SkjemaLaget LIKE '2014-12-31%'").Single()
        Assert.Equal("ja", CStr(rosa("NDV_HENV_ENDO")))
    End Sub

    <Fact>
    Public Sub MineDiabetespasienter_StartsTheReportProgramWhichTakesTheKey_AndTheFormCloses()
        ' Installed in the form's LocalNOKLUSdir (ProgramOmr), as the build puts it beside Diabskjema.exe.
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(FormJobsTests).Assembly.Location), "DiabRapp.exe"), Path.Combine(Dir, "prog", "DiabRapp.exe"))
        Dim result As String() = Nothing
        Dim started As New List(Of String())
        Try
            ' Inside Try so the report program is ended in Finally even when the job fails.
            result = Job("mine")
        Finally
            ' The stand-in, found by this test's folder in its command line, is ended here.
            For Each proc In Directory.GetDirectories("/proc")
                Try
                    Dim args As String() = File.ReadAllText(Path.Combine(proc, "cmdline")).TrimEnd(ChrW(0)).Split(ChrW(0))
                    ' Only a process whose arguments include this test's folder and DiabRapp.exe
                    ' is counted and ended.
                    If Not args.Any(Function(a) a.StartsWith(Dir) AndAlso a.EndsWith("DiabRapp.exe")) Then Continue For
                    started.Add(args)
                    ' The folder name is the process id.
                    Process.GetProcessById(CInt(Path.GetFileName(proc))).Kill()
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ArgumentException ' ended meanwhile
                End Try
            Next
        End Try
        ' The form ended the program (no "still open"): after the button's box only its closing question about
        ' unsaved changes, answered Yes, and no "Klarte ikke å starte programmet".
        Assert.Empty(result)
        ' Exactly two boxes, in this order.
        Assert.Collection(Shown(), Sub(m) Assert.StartsWith("Om du trykker OK", m),
                          Sub(m) Assert.StartsWith("Det er gjort endringer i diabetesbildet.", m))
        ' The stand-in was started from the path the form builds, with the hex-coded signature, and took the key.
        Assert.Equal({Path.Combine(Dir, "prog") & "\DiabRapp.exe"}, started.Select(Function(a) a(1)))
        ' Only the form of the key is checked: a slash, then groups of four upper-case hex digits.
        Assert.Matches("^/([0-9A-F]{4})+$", started.Single()(2))
    End Sub

    <Fact>
    Public Sub Help_ShowsTheHelpText()
        ' The child writes the text of the visible help window.
        Assert.Contains("Informasjon om oppfølgingsskjemaet", Job("help"))
    End Sub

    <Fact>
    Public Sub PrintInfo_PrintsTheWholeInformationAndConsentText()
        Dim since As DateTime = DateTime.UtcNow
        ' The result lines are joined with spaces, then every run of white space is cut to one
        ' space so the text can be compared with the PDF's.
        Dim consent As String = String.Join(" ", Job("printinfo"))
        Assert.Contains("Informasjon og samtykke", consent)
        ' No box was shown; the dialog was answered by ClickOK.
        Assert.Empty(Shown())
        consent = Text.RegularExpressions.Regex.Replace(consent, "\s+", " ").Trim()
        ' The whole printed text must equal the consent text.
        Printed(since, Function(pdf) PdfText(pdf) = consent)
    End Sub

End Class
