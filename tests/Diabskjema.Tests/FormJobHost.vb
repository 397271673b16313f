Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Diabskjema
Imports Mono.Data.Sqlite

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

    ''' <summary>Makes the data folder: Data\NOKL2skj.mdb and Dormelix.ini.</summary>
    Public Function MakeData() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "diabjob" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "Data"))
        Dim schema As String = File.ReadAllText(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Nokl2skj.sql"))
        Using cn As New SqliteConnection("Data Source=" & Path.Combine(dir, "Data", "NOKL2skj.mdb"))
            cn.Open()
            Dim sql As String = schema & ";
INSERT INTO tblPeldevioDiab (PasID, SkjemaLaget, SkjemaEndret, SkjemaAvsluttet, LegeSign, Samtykke, DiabType, DiagAar, Hoyde, KtrRoyk)
  VALUES ('100004', '" & LastYear & "-06-15 00:00:00', '" & LastYear & "-06-15 00:00:00', '" & LastYear & "-12-31 00:00:00', 'ABC', 'ja', 'type 2', '2010', '180', 'dagligrøyker');
CREATE TABLE tmpLab_ABC (LabType INTEGER, LabDato DATETIME, LabResTxt TEXT(50), LabRes SINGLE);
INSERT INTO tmpLab_ABC VALUES (1, '" & Today.AddDays(-20).ToString("yyyy-MM-dd") & " 00:00:00', '58', 58);
INSERT INTO tmpLab_ABC VALUES (3, '" & Today.AddDays(-20).ToString("yyyy-MM-dd") & " 00:00:00', '1,1', 1.1);
INSERT INTO tmpLab_ABC VALUES (4, '" & Today.AddDays(-20).ToString("yyyy-MM-dd") & " 00:00:00', '5,5', 5.5);
INSERT INTO tmpLab_ABC VALUES (101, '" & Today.AddDays(-20).ToString("yyyy-MM-dd") & " 00:00:00', '150/90', 0);"
            Using cmd As New SqliteCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        File.WriteAllText(Path.Combine(dir, "Dormelix.ini"), "[VALNEVIK]" & vbLf)
        Return dir
    End Function

    ''' <summary>Sets what the start sets for patient 100004 of doctor ABC, loads the latest form and shows the main form.</summary>
    Friend Function OpenForm(dir As String) As PeldevioDiab
        Thread.CurrentThread.CurrentCulture = New CultureInfo("nb-NO")
        JournalOmr = dir : DormelixOmr = dir : ProgramOmr = dir
        DataBaseFil = Path.Combine(dir, "Data", "NOKL2skj.mdb")
        DormelixIniPath = Path.Combine(dir, "Dormelix.ini")
        LegeSign = "ABC" : OperatorSign = "ABC" : mHPR = "1234567"
        mPasID = "100004" : mPasNavn = "Per Pasient" : mPasKjonn = "M" : mFDato = #1/24/1955#
        DagensDato = Today
        HistorikkDatoer = {"Skjema " & LastYear & " (15/06)"}
        AutoTrigget = False : Historikk = False : blnRosaModus = False : ValueError = False
        LoadedForms = 0 : FeilTeller = 0 : BekreftetO = 0 : Avtale = ""
        CurrentControl = Nothing : ctrControl = Nothing
        OppstartDiab()
        Dim f As PeldevioDiab = PeldevioDiab.DefInstance
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Public Function Rows(dir As String, sql As String) As List(Of Dictionary(Of String, Object))
        Dim list As New List(Of Dictionary(Of String, Object))
        Using cn As New SqliteConnection("Data Source=" & Path.Combine(dir, "Data", "NOKL2skj.mdb"))
            cn.Open()
            Using cmd As New SqliteCommand(sql, cn), rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To rd.FieldCount - 1
                        row(rd.GetName(i)) = rd.GetValue(i)
                    Next
                    list.Add(row)
                End While
            End Using
        End Using
        Return list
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

    ''' <summary>
    ''' Answers the message boxes and dialogs that open while it runs: a message box gets its text
    ''' kept and the next of the given button texts clicked (else it is closed); any other dialog is
    ''' handed to OnDialog.
    ''' </summary>
    Public Class Answerer
        Implements IDisposable
        Public ReadOnly Messages As New List(Of String)
        Public ReadOnly Buttons As New Queue(Of String)
        Public OnDialog As Action(Of Form)
        Private ReadOnly Tick As New System.Windows.Forms.Timer With {.Interval = 100}

        Public Sub New(ParamArray buttonTexts As String())
            For Each b In buttonTexts : Buttons.Enqueue(b) : Next
            AddHandler Tick.Tick, AddressOf OnTick
            Tick.Start()
        End Sub

        Private Sub OnTick(sender As Object, e As EventArgs)
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If Not f.Visible Then Continue For
                Dim text = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                If text IsNot Nothing Then
                    Messages.Add(CStr(text.GetValue(f)))
                    Dim want As String = If(Buttons.Count > 0, Buttons.Dequeue(), "")
                    Dim button = AllControls(f).OfType(Of Button).FirstOrDefault(Function(b) String.Equals(b.Text.Replace("&", ""), want, StringComparison.OrdinalIgnoreCase))
                    If button IsNot Nothing Then button.PerformClick() Else f.Close()
                ElseIf f.Modal AndAlso OnDialog IsNot Nothing Then
                    OnDialog(f)
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Tick.Stop()
            Tick.Dispose()
        End Sub
    End Class

    Public Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ' ---- the child process, for the jobs that end the program ----

    ''' <summary>Runs a closing job in a child process and waits for it to end.</summary>
    Public Function RunClosingJob(job As String, dir As String) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & Assembly.GetExecutingAssembly().Location & """ " & job & " """ & dir & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("LANG") = "nb_NO.UTF-8"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("WINDIR") = dir
        Using p = Process.Start(psi)
            Dim err = p.StandardError.ReadToEndAsync()
            Dim out = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(90000) Then p.Kill() : Throw New TimeoutException(job)
            File.WriteAllText(Path.Combine(dir, "child.log"), out.Result & err.Result)
            Return p.ExitCode
        End Using
    End Function

    Public Sub Main(args As String())
        Dim job As String = args(0), dir As String = args(1)
        Dim f As PeldevioDiab = OpenForm(dir)
        ' Closing runs before FormClosing, which saves and ends the program: the note is on the clipboard by then.
        AddHandler f.Closing, Sub() File.WriteAllText(Path.Combine(dir, "clipboard.txt"), If(Clipboard.GetText(), ""))
        Dim answers As New Answerer()
        Select Case job
            Case "save"
                ' frmLimInn: tick "Ikke vis meg denne meldingen" and close with OK.
                answers.OnDialog = Sub(d)
                                       Dim box = AllControls(d).OfType(Of CheckBox).FirstOrDefault()
                                       If box IsNot Nothing Then box.Checked = True
                                       AllControls(d).OfType(Of Button).First().PerformClick()
                                   End Sub
                Answer(f, f.lblSamtykke, "ja")
                Answer(f, f.lblRoyk, "aldri røykt daglig")
                TypeIn(f.txtVekt, "88")
                f.btnSave.PerformClick()
            Case "avbryt"
                answers.Buttons.Enqueue("Yes")
                Answer(f, f.lblSamtykke, "nei")
                f.cmdAvbryt.PerformClick()
            Case "mine"
                answers.Buttons.Enqueue("OK")
                f.cmdMineDiabetespasienter.PerformClick()
                File.WriteAllText(Path.Combine(dir, "messages.txt"), String.Join(vbLf, answers.Messages))
                Return
        End Select
        Application.Run()
    End Sub

End Module
