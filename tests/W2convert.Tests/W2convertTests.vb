Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Form1 as the program starts it, in a made-up practice on a Norwegian machine: Dormelix.ini one folder
''' above the current folder (where Form1_Load looks), the databases as SQLite files of the OLE DB
''' stand-in, message boxes answered with OK and their texts kept.
''' </summary>
Public Class W2convertTests
    Implements IDisposable

    ''' <summary>
    ''' The patientId of the Patients row matching patient 101's birth date and personal number;
    ''' copied forms of 101 must carry it as PasID.
    ''' </summary>
    Private Const W3Id As String = "6f1c2a9e-0b7d-4c1e-9a55-3e2f0d8b7c41"
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "w2c-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' The current folder and culture are changed by the constructor and put back in Dispose; xUnit
    ''' makes a new instance for every test.
    ''' </summary>
    Private ReadOnly OldDir As String = Environment.CurrentDirectory
    Private ReadOnly OldCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
    ''' <summary>
    ''' Set by StartAndClick or directly by a test; Dispose disposes it only when set.
    ''' </summary>
    Private Form As W2convert.Form1

    Public Sub New()
        Directory.CreateDirectory(Place("app"))
        Directory.CreateDirectory(Place("win"))
        Environment.SetEnvironmentVariable("WINDIR", Place("win"))
        ' MakePractice puts server databases under servers\<server>\<database>.db: w3srv and
        ' WinMedValnevik from the ini, sxhost from DBFIL.
        Environment.SetEnvironmentVariable("OLEDB_SERVER_DIR", Place("servers"))
        ' With the app folder current, Dormelix.ini written to Root sits one folder above it.
        Environment.CurrentDirectory = Place("app")
        ' Reset to the bare name before each test; the first test expects Form1_Load to have
        ' changed it to ..\Dormelix.ini.
        ModuleField("DormelixIniPath").SetValue(Nothing, "Dormelix.ini")
        ' nb-NO writes 5,3 for 5.3, so the insert test shows numbers and dates are written without
        ' the machine's culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("nb-NO")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then Form.Dispose()
        Environment.CurrentDirectory = OldDir
        Thread.CurrentThread.CurrentCulture = OldCulture
        ' A failure to delete the temporary folder is swallowed so that it cannot fail or mask a
        ' test's own result.
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub

    Private Function Place(ParamArray parts As String()) As String
        Return Path.Combine({Root}.Concat(parts).ToArray())
    End Function

    ''' <summary>
    ''' modAFAdm's static fields are reached by name, public or not.
    ''' </summary>
    Private Shared Function ModuleField(name As String) As FieldInfo
        Return GetType(W2convert.Form1).Assembly.GetType("W2convert.modAFAdm").GetField(name, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
    End Function

    Private Function Control(Of T)(name As String) As T
        ' A control name Form1 lacks makes GetProperty return Nothing, and GetValue then throws
        ' NullReferenceException.
        Return CType(GetType(W2convert.Form1).GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Form), T)
    End Function

    Private Function Invoke(name As String, ParamArray args As Object()) As Object
        ' An exception inside the called method comes out wrapped in TargetInvocationException.
        Return GetType(W2convert.Form1).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form, args)
    End Function

    ''' <summary>Shows Form1 (Form1_Load runs) and clicks a button, answering every message box.</summary>
    Private Sub StartAndClick(Optional button As String = Nothing)
        Using boxes As New MessageBoxes(allDialogs:=True) With {.WithTitles = True}
            Try
                Form = New W2convert.Form1()
                Form.Show()
                Application.DoEvents()
                If button IsNot Nothing Then Control(Of Button)(button).PerformClick()
            Finally
                ' Copied in Finally, so the texts survive a throw from Show, Load or the click.
                Messages.AddRange(boxes.Messages)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A practice moving from System X to WinMed3: Dormelix.ini, the old and the new NOKL2skj.mdb (the new
    ''' one still without the columns Fkort and GLP1), System X's KARTOTEK and WinMed3's Patients.
    ''' Form 1 is for patient 101, who is in WinMed3; form 2 for 102, whose birth date differs there;
    ''' form 3 for 103, who is not in System X; form 4 has no patient.
    ''' </summary>
    Private Sub MakePractice(Optional withSystemX As Boolean = True)
        ' Each side's NOKL2skj.mdb lies at its ServerDir\Dormelix\Data, as the paths of the two
        ' scripts below show.
        File.WriteAllText(Place("Dormelix.ini"), "[SXserver]" & vbLf & "LocalNOKLUSdir=C:\Dormelix" & vbLf & "ServerDir=" & Place("sx") & vbLf &
                          "DBFIL=sxhost:D:\SystemX\Data\SX.gdb" & vbLf & "[W3server]" & vbLf & "ServerDir=" & Place("w3") & vbLf &
                          "SQLserverName=w3srv" & vbLf & "DatabaseName=WinMedValnevik" & vbLf)
        ' Four forms: 101, 102, 103 and one with PasID NULL. 101's comment holds a quote doubled
        ' for SQL, and it alone has Fkort set.
        RunScript(Place("sx", "Dormelix", "Data", "NOKL2skj.mdb"),
            "CREATE TABLE tblPeldevioDiab (ID INTEGER PRIMARY KEY AUTOINCREMENT, PasID INTEGER, SenterID INTEGER, SkjemaLaget DATETIME, HbA1c DOUBLE, Insulin BIT, Kommentar VARCHAR(250), Fkort VARCHAR(10), GLP1 VARCHAR(10)); " &
            "INSERT INTO tblPeldevioDiab (PasID, SenterID, SkjemaLaget, HbA1c, Insulin, Kommentar, Fkort, GLP1) VALUES " &
            "(101, 7, '2020-12-31 00:00:00', 5.3, 1, 'Pasientens ''egen'' måling', 'A', NULL), (102, 7, '2021-01-02 00:00:00', 6.1, 0, NULL, NULL, NULL), " &
            "(103, 7, '2021-01-03 00:00:00', 7.0, 0, NULL, NULL, NULL), (NULL, 7, '2021-01-04 00:00:00', 8.0, 0, NULL, NULL, NULL)")
        ' PasID is text here, to hold the new system's patientId.
        RunScript(Place("w3", "Dormelix", "Data", "NOKL2skj.mdb"),
            "CREATE TABLE tblPeldevioDiab (ID INTEGER PRIMARY KEY AUTOINCREMENT, PasID VARCHAR(50), SenterID INTEGER, SkjemaLaget DATETIME, HbA1c DOUBLE, Insulin BIT, Kommentar VARCHAR(250)); " &
            "CREATE TABLE tblInnstillinger (Navn VARCHAR(50))")
        If withSystemX Then
            ' Only 101 and 102 are in KARTOTEK, so form 3's patient has no birth date or personal
            ' number to match.
            RunScript(Place("servers", "sxhost", "SX.db"),
                "CREATE TABLE KARTOTEK (ID INTEGER, FDATO DATE, PERSNR VARCHAR(5)); " &
                "INSERT INTO KARTOTEK VALUES (101, '1972-12-12', '12345'), (102, '1980-01-02', '54321')")
        End If
        ' The first row matches 101 exactly; the second has 102's personal number but 1980-01-03
        ' against 1980-01-02, so 102 finds no match.
        RunScript(Place("servers", "w3srv", "WinMedValnevik.db"),
            "CREATE TABLE Patients (patientId UNIQUEIDENTIFIER, birthDate DATETIME, personalID VARCHAR(5)); " &
            "INSERT INTO Patients VALUES ('" & W3Id & "', '1972-12-12', '12345'), ('0d4e8f3a-5b6c-4d7e-8f90-a1b2c3d4e5f6', '1980-01-03 00:00:00', '54321')")
    End Sub

    <Fact>
    Public Sub Start_ReadsDormelixIniAboveAndShowsButtons()
        ' Only the SXserver section; Form1_Load should choose SX, point DormelixIniPath at the
        ' file above, and enable both buttons.
        File.WriteAllText(Place("Dormelix.ini"), "[SXserver]" & vbLf & "LocalNOKLUSdir=C:\Dormelix" & vbLf)
        StartAndClick()
        Assert.Equal("SX", ModuleField("Jsys").GetValue(Nothing))
        Assert.Equal("..\Dormelix.ini", ModuleField("DormelixIniPath").GetValue(Nothing))
        Assert.Contains("SystemX", Control(Of Label)("Label1").Text)
        Assert.True(Control(Of Button)("Button1").Enabled AndAlso Control(Of Button)("Button2").Enabled)
    End Sub

    <Fact>
    Public Sub StartOverforing_CopiesTheFormsOfMatchedPatientsUnderTheirWinMed3Id()
        MakePractice()
        StartAndClick("Button2")
        ' One row: 102 differs by a day, 103 is not in KARTOTEK, form 4 has no patient.
        Assert.Equal("Ferdig! 1 rader er overført til den nye VALNEVIK databasen.", Control(Of Label)("Label1").Text)
        Assert.True(Control(Of Button)("Button1").Enabled)
        ' The select names Fkort and GLP1, which the new table lacked, so the copy must have added
        ' them. ifnull is needed because || with NULL makes the whole line NULL. The quote comes
        ' back single.
        Assert.Equal({W3Id & "|2020-12-31 00:00:00|5.3|1|Pasientens 'egen' måling|A|"},
                     Rows(Place("w3", "Dormelix", "Data", "NOKL2skj.mdb"),
                         "SELECT PasID || '|' || SkjemaLaget || '|' || HbA1c || '|' || Insulin || '|' || Kommentar || '|' || Fkort || '|' || ifnull(GLP1, '') FROM tblPeldevioDiab"))
    End Sub

    ''' <summary>Forms of the shipped schema (every column of tblPeldevioDiab) copy in seconds, not seconds a form.</summary>
    <Fact>
    Public Sub StartOverforing_CopiesTwentyFormsOfTheShippedSchemaInSeconds()
        MakePractice()
        For Each side In {"sx", "w3"}
            File.Delete(Place(side, "Dormelix", "Data", "NOKL2skj.mdb"))
            ' Both sides are rebuilt from the shipped schema, so the new table already has every
            ' column.
            RunScript(Place(side, "Dormelix", "Data", "NOKL2skj.mdb"), File.ReadAllText(RepoFile("Data", "Nokl2skj.sql")))
        Next
        ' The recursive count 1..20 inserts twenty forms, all for 101, who matches the w3 patient,
        ' so all twenty are copied.
        RunScript(Place("sx", "Dormelix", "Data", "NOKL2skj.mdb"), "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 20) " &
            "INSERT INTO tblPeldevioDiab (PasID, SkjemaLaget, LegeSign) SELECT '101', '2021-01-01 00:00:00', 'AH' FROM n")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        StartAndClick("Button2")
        Assert.Equal("Ferdig! 20 rader er overført til den nye VALNEVIK databasen.", Control(Of Label)("Label1").Text)
        Assert.InRange(watch.Elapsed.TotalSeconds, 0, 10)
    End Sub

    <Fact>
    Public Sub StartOverforing_WithoutSystemX_SaysSoAndLeavesFerdig()
        MakePractice(withSystemX:=False)
        StartAndClick("Button2")
        ' Without SX.db exactly one message starts with "VALNEVIK: "; Button2 is turned off,
        ' Button1 stays on, nothing is copied.
        Assert.Single(Messages, Function(m) m.StartsWith("VALNEVIK: "))
        Assert.True(Control(Of Button)("Button1").Enabled)
        Assert.False(Control(Of Button)("Button2").Enabled)
        Assert.Empty(Rows(Place("w3", "Dormelix", "Data", "NOKL2skj.mdb"), "SELECT PasID FROM tblPeldevioDiab"))
    End Sub

    <Fact>
    Public Sub W3Id_MatchesBirthDateAndPersonalId_AndIsEmptyWithoutAMatch()
        MakePractice()
        Form = New W2convert.Form1()
        Dim w3 As New OleDb.OleDbConnection("Provider=SQLOLEDB;Data Source=w3srv;Initial Catalog=WinMedValnevik")
        ' The personal number with spaces around it still matches, so it is trimmed before the
        ' lookup. 1980-01-02 finds no row, as the stored date is a day later.
        Assert.Equal(W3Id, Invoke("W3GetNewPatientID", #12/12/1972#, " 12345 ", w3))
        Assert.Equal("", Invoke("W3GetNewPatientID", #1/2/1980#, "54321", w3))
        Assert.Equal("", Invoke("W3GetNewPatientID", #12/12/1972#, "", w3))
    End Sub

    <Fact>
    Public Sub InsertSql_WritesDatesNumbersAndTrueFalseAlikeOnANorwegianMachine()
        MakePractice()
        Form = New W2convert.Form1()
        Using old As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Place("sx", "Dormelix", "Data", "NOKL2skj.mdb"))
            old.Open()
            Dim reader = New OleDb.OleDbCommand("SELECT * FROM tblPeldevioDiab WHERE PasID=101", old).ExecuteReader()
            reader.Read()
            ' On nb-NO the date is 2020/12/31, HbA1c keeps its point, the BIT is 1, the quote is
            ' doubled and GLP1 is NULL; ID and SenterID are left out.
            Assert.Equal("INSERT INTO tblPeldevioDiab (PasID, SkjemaLaget, HbA1c, Insulin, Kommentar, Fkort, GLP1) VALUES" &
                         "('" & W3Id & "', '2020/12/31', 5.3, 1, 'Pasientens ''egen'' måling', 'A', NULL)",
                         Invoke("SQLqueryForInsert", reader, W3Id))
            reader.Close()
        End Using
    End Sub

End Class
