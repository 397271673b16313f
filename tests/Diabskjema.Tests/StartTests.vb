Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit

''' <summary>
''' Diabskjema started as the record system or the doctor starts it: the exe under Mono on an X display of the
''' test's own, beside the stand-in record-system windows (stubs/RecordSystemWindow with Infodoc's titles), in a
''' practice the test makes:
''' Dormelix.ini in WINDIR, Nokl2skj.mdb from Data/Nokl2skj.sql, the record system's server database from
''' stubs/InfodocServer/IDSYS.sql. What the program shows is read from the X server's window names
''' (xdotool; Mono names each label's window by its text), what it stores from the databases.
''' </summary>
Public Class StartTests
    Implements IDisposable

    ''' <summary>A practice with one doctor (AH, Anne Hansen) and one patient (1001, born 24.01.1945, T90),
    ''' whose note of today holds HbA1c 53 and the findings "BT 142/86. Vekt 84 kg. Høyde 178 cm."</summary>
    Private ReadOnly Root As String = MakePractice(#1/24/1945#, "53", "BT 142/86. Vekt 84 kg. Høyde 178 cm.")
    Private ReadOnly Started As New List(Of Process)
    Private Program As Process
    Private Display As String
    Private Const FormTitle As String = "^VALNEVIK diabetesskjema versjon"
    Private Const PatientWindow As String = "Per Pasient (24.01.1945 12345) Infodoc Plenario Journal"

    Private ReadOnly Property Mdb As String
        Get
            Return Place("praksis", "Dormelix", "Data", "NOKL2skj.mdb")
        End Get
    End Property

    Private ReadOnly Property Idsys As String
        Get
            Return Place("servers", "SRV", "INFODOC.IDSYS.db")
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In Enumerable.Reverse(Started)
            If Not p.HasExited Then p.Kill()
            p.WaitForExit()
        Next
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub

    Private Function Place(ParamArray parts As String()) As String
        Return Path.Combine({Root}.Concat(parts).ToArray())
    End Function

    Private Shared ReadOnly Here As String = Path.GetDirectoryName(GetType(StartTests).Assembly.Location)

    ''' <summary>A display of this test's own (Xvfb), so only this test's windows are on it.</summary>
    Private Sub OpenDisplay()
        Dim psi As New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1280x1024x24 -nolisten tcp") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim x As Process = Process.Start(psi)
        Started.Add(x)
        Display = ":" & x.StandardOutput.ReadLine().Trim()
    End Sub

    ''' <summary>Runs a program on this test's display.</summary>
    Private Function Run(file As String, args As String, Optional env As Dictionary(Of String, String) = Nothing,
                         Optional output As Boolean = False) As Process
        If Display Is Nothing Then OpenDisplay()
        Dim psi As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .WorkingDirectory = Here, .RedirectStandardOutput = output}
        If output Then psi.StandardOutputEncoding = Text.Encoding.UTF8 ' xdotool writes window names in UTF-8
        psi.EnvironmentVariables("DISPLAY") = Display
        psi.EnvironmentVariables.Remove("XAUTHORITY")
        If env IsNot Nothing Then
            For Each kv In env
                psi.EnvironmentVariables(kv.Key) = kv.Value
            Next
        End If
        Dim p As Process = Process.Start(psi)
        If Not output Then Started.Add(p)
        Return p
    End Function

    ''' <summary>The record system's windows: the open patient's journal and the main window with the user. Now and then
    ''' the stand-in ends at once with "Could not open display" on the test's own display: then on another one.</summary>
    Private Sub OpenRecordSystem(Optional patientTitle As String = PatientWindow)
        For attempt As Integer = 1 To 3
            Dim windows As Process = Run("mono", Quote(Path.Combine(Here, "RecordSystemWindow.exe")) & " " & Quote(patientTitle) & " " &
                Quote("Infodoc Plenario [Legekontoret] - Anne Hansen"))
            Dim deadline As Date = Now.AddSeconds(60)
            Do Until WindowNames().Contains(patientTitle) OrElse windows.HasExited OrElse Now > deadline
                Thread.Sleep(300)
            Loop
            If Not windows.HasExited Then Return
            Display = Nothing
        Next
    End Sub

    Private Shared Function Quote(s As String) As String
        Return """" & s & """"
    End Function

    ''' <summary>Starts Diabskjema.exe as the README does; a fake date (libfaketime) sets the program's clock.</summary>
    Private Sub Start(Optional commandLine As String = "", Optional fakeDate As String = Nothing)
        Dim env As New Dictionary(Of String, String) From {{"LANG", "nb_NO.UTF-8"}, {"MONO_IOMAP", "all"},
            {"WINDIR", Place("win")}, {"OLEDB_SERVER_DIR", Place("servers")}}
        If fakeDate IsNot Nothing Then
            ' The library lies in the machine's own multiarch folder (x86_64-linux-gnu, aarch64-linux-gnu, ...).
            env("LD_PRELOAD") = Directory.GetDirectories("/usr/lib").Select(Function(d) Path.Combine(d, "faketime", "libfaketime.so.1")).First(AddressOf File.Exists)
            env("FAKETIME") = "@" & fakeDate
            env("FAKETIME_DONT_FAKE_MONOTONIC") = "1"
        End If
        Program = Run("mono", Quote(Path.Combine(Here, "Diabskjema.exe")) & " " & commandLine, env)
    End Sub

    Private Function Xdotool(args As String) As String
        Using p = Run("xdotool", args, output:=True)
            Dim text As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>The names of all windows on the display, one line each.</summary>
    Private Function WindowNames() As List(Of String)
        Return Xdotool("search --name . getwindowname %@").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(n) n.TrimEnd(ChrW(13))).ToList()
    End Function

    ''' <summary>Waits until a window name matches; False when the program ends first or the time runs out.</summary>
    Private Function WaitForWindow(pattern As String, Optional seconds As Integer = 90) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do
            If WindowNames().Any(Function(n) Regex.IsMatch(n, pattern)) Then Return True
            If Program.HasExited OrElse Now > deadline Then Return False
            Thread.Sleep(500)
        Loop
    End Function

    Private Function WaitForEnd(Optional seconds As Integer = 90) As Boolean
        Return Program.WaitForExit(seconds * 1000)
    End Function

    ''' <summary>Types keys into the first window whose name matches, as the user does.</summary>
    Private Sub Keys(pattern As String, ParamArray keys As String())
        Dim id As String = Xdotool("search --name " & Quote(pattern)).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).First()
        Xdotool("windowfocus " & id)
        For Each k In keys
            Xdotool("key --window " & id & " " & k)
        Next
    End Sub

    Private Function Log() As String
        Return String.Join(vbLf, Directory.GetFiles(Place("prog", "Logg")).Select(Function(f) File.ReadAllText(f, Text.Encoding.Default)))
    End Function

    <Fact>
    Public Sub ManualStart_ShowsTheFormOnThePatientOpenInTheRecordSystem()
        Dim oldLog As String = Place("prog", "Logg", "DL20200101120000_PC.txt")
        Directory.CreateDirectory(Place("prog", "Logg"))
        File.WriteAllText(oldLog, "")
        OpenRecordSystem()
        Start()
        Assert.True(WaitForWindow(FormTitle), Log())
        Dim names = WindowNames()
        Assert.Contains("Per Pasient", names)
        Assert.Contains("24.01.1945  (" & DateDiff(DateInterval.Year, #1/24/1945#, Now) & " år)", names)
        ' Today's form row for the doctor and the patient, and the lab history the grid and the boxes show.
        Assert.Equal({"AH|1001|" & Today.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)}, Rows(Mdb, "SELECT LegeID, PasID, SistAapnet FROM tblDagensDiabSkjema"))
        Assert.Equal({"1|53", "8|84,0", "9|178", "101|142/86"},
                     Rows(Mdb, "SELECT LabType, LabResTxt FROM tmpLab_AH ORDER BY LabType"))
        ' Log files more than two days old are deleted.
        Assert.False(File.Exists(oldLog))
    End Sub

    <Theory>
    <InlineData("age", "Pasienten er yngre enn 18 år.")>
    <InlineData("diagnosis", "Pasienten har ingen diabetesdiagnose.")>
    Public Sub ManualStart_RefusesWithTheProgramsMessage(refusal As String, message As String)
        Dim title As String = PatientWindow
        Dim fakeDate As String = Nothing
        If refusal = "age" Then
            ' Started on 1 June, the patient turns 18 in November: still 17.
            Dim born As New Date(Today.Year - 18, 11, 24)
            RunScript(Idsys, "UPDATE REGKONTAKT SET FodtDato = @p0 WHERE RegKontaktID = 1001", born.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
            title = title.Replace("24.01.1945", born.ToString("dd.MM.yyyy"))
            fakeDate = Today.Year & "-06-01 10:00:00"
        Else
            RunScript(Idsys, "UPDATE JOUDIAGNOSE SET VALUE = 'K86'")
        End If
        OpenRecordSystem(title)
        Start("", fakeDate)
        Assert.True(WaitForWindow("^" & Regex.Escape(message) & "$"), Log())
        Keys("^VALNEVIK diabetesskjema - melding$", "Return")
        Assert.True(WaitForEnd())
        Assert.Empty(Rows(Mdb, "SELECT * FROM tblDagensDiabSkjema"))
    End Sub

    <Fact>
    Public Sub ManualStart_WithoutAPatientWindow_Ends()
        Start()
        Assert.True(WaitForEnd())
        Assert.Contains("Tom tekststreng fra skjermbilde", Log())
        Assert.Empty(Rows(Mdb, "SELECT * FROM tblDagensDiabSkjema"))
    End Sub

    <Fact>
    Public Sub AutomaticStart_AsksFirst_AndNeiEndsTheProgram()
        OpenRecordSystem()
        Start("/auto")
        Assert.True(WaitForWindow("^Ønsker du å starte diabeteskjema nå\?$"), Log())
        Assert.Contains("Per Pasient har en diabetesdiagnose.", WindowNames())
        Keys("^VALNEVIK diabetesskjema - melding$", "Return")
        Assert.True(WaitForEnd())
        Assert.DoesNotContain("Starter Load Diabskjema", Log())
    End Sub

    <Theory>
    <InlineData("machine")>
    <InlineData("user")>
    <InlineData("patient")>
    <InlineData("finished")>
    Public Sub AutomaticStart_EndsWithoutAsking_WhenTheSettingsSaySo(rule As String)
        Select Case rule
            Case "machine"
                File.AppendAllText(Place("win", "Dormelix.ini"), "[VALNEVIK]" & vbLf & "AutotriggerThisMachine=0" & vbLf)
            Case "user"
                RunScript(Mdb, "INSERT INTO tblInnstillinger (BrukerID, PasientID, Funksjon, Aar, Status) VALUES ('AH', '0', 'AutoTrigger', 0, 0)")
            Case "patient"
                RunScript(Mdb, "INSERT INTO tblInnstillinger (BrukerID, PasientID, Funksjon, Aar, Status) VALUES (NULL, '1001', 'AutoTriggerPas', 0, 0)")
            Case "finished"
                RunScript(Mdb, "INSERT INTO tblInnstillinger (BrukerID, PasientID, Funksjon, Aar, Status, Dato) VALUES ('*', '1001', 'Ferdig', 0, 1, @p0)",
                    Today.AddMonths(-7).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
        End Select
        OpenRecordSystem()
        Start("/auto")
        Assert.True(WaitForEnd())
        Assert.Contains("Sjekket om denne pasienten er markert ferdig i 8 mndr", Log())
        Assert.DoesNotContain("Autotrigget: Starter dialogen", Log())
    End Sub

    <Fact>
    Public Sub AutomaticStart_AFinishedMarkOlderThan8Months_Asks()
        RunScript(Mdb, "INSERT INTO tblInnstillinger (BrukerID, PasientID, Funksjon, Aar, Status, Dato) VALUES ('*', '1001', 'Ferdig', 0, 1, @p0)",
            Today.AddMonths(-9).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
        OpenRecordSystem()
        Start("/auto")
        Assert.True(WaitForWindow("^Ønsker du å starte diabeteskjema nå\?$"), Log())
    End Sub

    <Fact>
    Public Sub WithoutACentreNumber_AsksForItBeforeTheForm()
        RunScript(Mdb, "DELETE FROM tblSenterInfo")
        OpenRecordSystem()
        Start()
        Assert.True(WaitForWindow("^VALNEVIK diabetesskjema - VALNEVIK-ID$"), Log())
        Keys("^VALNEVIK diabetesskjema - VALNEVIK-ID$", "4", "7", "1", "1", "Return")
        Assert.True(WaitForWindow(FormTitle), Log())
        Assert.Equal({"4711"}, Rows(Mdb, "SELECT SenterID FROM tblSenterInfo"))
    End Sub

    ''' <summary>Started on 1 February of next year: AarsSjekk closes last year (the open rows of
    ''' tblsatsdiab get 31 December, tblAarsRapp gets a row for each doctor) and the reminder to send
    ''' the year's data comes before the form.</summary>
    <Fact>
    Public Sub AtTheTurnOfTheYear_ClosesTheYearAndRemindsOfTheReport()
        Dim year As Integer = Today.Year
        RunScript(Mdb, "INSERT INTO tblGjeldendeAar (GjeldendeAar) VALUES (@p0); " &
                 "INSERT INTO tblsatsdiab (SkjemaAvsluttet, LegeSign) VALUES (NULL, 'ah'), ('2020-05-05 00:00:00', 'XY');", year.ToString())
        OpenRecordSystem()
        Start("", (year + 1) & "-02-01 10:00:00")
        Assert.True(WaitForWindow("^For at dere skal få en tilbakemeldingsrapport"), Log())
        Assert.Equal({(year + 1) & "|AH"}, Rows(Mdb, "SELECT GjeldendeAar, LegeSign FROM tblAarsRapp"))
        Assert.Equal({year & "-12-31 00:00:00|ah", "2020-05-05 00:00:00|XY"},
                     Rows(Mdb, "SELECT SkjemaAvsluttet, LegeSign FROM tblsatsdiab ORDER BY rowid"))
        Assert.Equal({(year + 1).ToString()}, Rows(Mdb, "SELECT GjeldendeAar FROM tblGjeldendeAar"))
        Keys("^VALNEVIK diabetesskjema - melding$", "Return")
        Assert.True(WaitForWindow(FormTitle), Log())
    End Sub

End Class
