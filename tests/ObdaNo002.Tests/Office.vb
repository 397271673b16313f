Imports System.IO
Imports System.Reflection
Imports ObdaNo
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One System X practice for one test: Dormelix.ini with [SXserver] beside the working folder, the Dormelix folder
''' with Data\NOKL2skj.mdb and MDiabRpt.mdb, the System X database (read through the OLE DB stand-in), all made from
''' the schemas the suite ships; the test smart-card certificate; and the message boxes the program shows, answered
''' with Answer and recorded.
''' </summary>
Friend Class Office
    Inherits MessageBoxes

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "obdano002_" & Guid.NewGuid().ToString("N"))
    Private Shared s_CertDone As Boolean

    Public Sub New()
        ' Answers the message boxes and the printer dialog.
        MyBase.New(allDialogs:=True)
        Answer = DialogResult.OK
        Directory.CreateDirectory(Path.Combine(Root, "bin"))
        Directory.CreateDirectory(Path.Combine(Root, "win"))
        Directory.CreateDirectory(Path.Combine(Root, "Dormelix", "Data"))
        Directory.CreateDirectory(Path.Combine(Root, "servers", "local"))
        Environment.CurrentDirectory = Path.Combine(Root, "bin")
        Environment.SetEnvironmentVariable("WINDIR", Path.Combine(Root, "win"))
        Environment.SetEnvironmentVariable("OLEDB_SERVER_DIR", Path.Combine(Root, "servers"))
        File.WriteAllText(Path.Combine(Root, "Dormelix.ini"),
            "[SXserver]" & vbLf & "ServerDir=" & Root & vbLf & "LocalNOKLUSdir=" & ProgramDir() & vbLf &
            "DBFil=" & Root & "/sx/SX.gdb" & vbLf)
        RunScript(Nokl2skj, File.ReadAllText(RepoFile("Data", "Nokl2skj.sql")))
        RunScript(Path.Combine(Root, "Dormelix", "MDiabRpt.mdb"), File.ReadAllText(RepoFile("008_ObdaNo", "src", "MDiabRpt.sql")))
        RunScript(SX, File.ReadAllText(RepoFile("stubs", "SystemXServer", "SX.sql")))
        modFellesRappInnsend.DormelixIniPath = "Dormelix.ini"
        modValnevikRpt.frmSpreadPeker = Nothing
        modValnevikRpt.blnKunNyestePrPas = True
        modValnevikRpt.strKnappeText = "Vis Alle"
        InstallCertificate()
    End Sub

    ''' <summary>The program's folder (LocalNOKLUSdir), which holds Bilder\Valnevik.gif.</summary>
    Public Shared Function ProgramDir() As String
        Return Path.GetDirectoryName(GetType(frmObdaNo).Assembly.Location)
    End Function

    Public ReadOnly Property Nokl2skj As String
        Get
            Return Path.Combine(Root, "Dormelix", "Data", "NOKL2skj.mdb")
        End Get
    End Property

    Public ReadOnly Property SX As String
        Get
            Return Path.Combine(Root, "servers", "local", "SX.db")
        End Get
    End Property

    ''' <summary>The stand-in for the smart card (stubs/SmartCard/testcert.sh), put in once and taken away at the end.</summary>
    Private Shared Sub InstallCertificate()
        If s_CertDone Then Return
        Dim script As String = RepoFile("stubs", "SmartCard", "testcert.sh")
        RunBash(script, "install")
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() RunBash(script, "remove")
        s_CertDone = True
    End Sub

    Private Shared Sub RunBash(ByVal script As String, ByVal action As String)
        Using p As Process = Process.Start(New ProcessStartInfo("bash", """" & script & """ " & action) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    Public Sub User(ByVal id As Integer, ByVal init As String)
        RunScript(SX, "INSERT INTO BRUKERE (USERID, INIT) VALUES (@p0, @p1)", id, init)
    End Sub

    Public Sub Patient(ByVal id As Integer, ByVal docId As Integer, ByVal surname As String, ByVal first As String,
                       ByVal born As Date, ByVal sex As String, Optional ByVal flege As String = "")
        RunScript(SX, "INSERT INTO KARTOTEK (ID, DOC_ID, FLEGE, ENAVN, FNAVN, FDATO, KJOENN, PERSNR) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, '12345')", id, docId, flege, surname, first, born, sex)
    End Sub

    Public Sub Diagnosis(ByVal id As Integer, ByVal day As Date, ByVal icpc As String, ByVal docId As Integer)
        RunScript(SX, "INSERT INTO DIAGNOSE (ID, DATO, ICPCNR, DOC_ID) VALUES (@p0, @p1, @p2, @p3)", id, day, icpc, docId)
    End Sub

    Public Sub Lab(ByVal id As Integer, ByVal test As Integer, ByVal result As String, ByVal day As Date)
        Static reknr As Integer = 1000
        reknr += 1
        RunScript(SX, "INSERT INTO LABREQ (REKNR, INIT, DOC_ID) VALUES (@p0, 'ABC', 1); INSERT INTO LABANA (ID, REKNR, ANANR, ANARESULT, DATO) VALUES (@p1, @p0, @p2, @p3, @p4)", reknr, id, test, result, day)
    End Sub

    ''' <summary>A lab test of one of the register's groups (1 HbA1c, 3 HDL, 4 cholesterol, 6 creatinine ...).</summary>
    Public Sub LabGroup(ByVal group As Integer, ByVal test As Integer, ByVal name As String)
        RunScript(Nokl2skj, "INSERT INTO tblLabTxt VALUES (@p0, @p1); INSERT INTO tblValgGruppeLab (Labgruppe, Navn, ProveID) VALUES (@p2, @p1, @p0)", test, name, group)
    End Sub

    ''' <summary>A diabetes form; fields gives further columns as "Column=value".</summary>
    Public Sub Form(ByVal pasId As Integer, ByVal made As Date, ByVal sign As String, Optional ByVal locked As Boolean = False,
                    Optional ByVal fields As String() = Nothing)
        Dim cols As String = "PasID, SkjemaLaget, SkjemaEndret, SkjemaAvsluttet, LegeSign, Ekstern"
        Dim vals As String = "@p0, @p1, @p1, @p2, @p3, 0"
        Dim values As New List(Of Object) From {pasId.ToString(), made, If(locked, CObj(made.AddDays(1)), Nothing), sign}
        For Each f As String In If(fields, New String() {})
            Dim kv As String() = f.Split("="c)
            cols &= ", " & kv(0)
            vals &= ", @p" & values.Count
            values.Add(kv(1))
        Next
        RunScript(Nokl2skj, "INSERT INTO tblPeldevioDiab (" & cols & ") VALUES (" & vals & ")", values.ToArray())
    End Sub

    ''' <summary>The program as it starts: the default instance of the main form, loaded and shown.</summary>
    Public Function Start() As frmObdaNo
        Dim f As frmObdaNo = frmObdaNo.DefInstance
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>Types the signature and clicks "Vis Rapport" for report 1, 2 or 3.</summary>
    Public Function Report(ByVal f As frmObdaNo, ByVal sign As String, ByVal nr As Integer) As frmSpread
        f.txtSign.Text = sign
        If nr = 1 Then f.RButListe.Checked = True
        If nr = 2 Then f.RButTabell.Checked = True
        If nr = 3 Then f.RButSammendrag.Checked = True
        f.cmdVisRapport.PerformClick()
        Application.DoEvents()
        Return modValnevikRpt.frmSpreadPeker
    End Function

    Public Shared Function Cell(ByVal g As frmSpread, ByVal col As Integer, ByVal row As Integer) As String
        g.SpreadArk.Col = col
        g.SpreadArk.Row = row
        Return g.SpreadArk.Text
    End Function

    ''' <summary>The grid's rows from row 2 down, each as its first n cells joined by "|".</summary>
    Public Shared Function Rows(ByVal g As frmSpread, ByVal n As Integer) As List(Of String)
        Dim list As New List(Of String)
        For r As Integer = 2 To g.SpreadArk.DataRowCnt
            list.Add(String.Join("|", Enumerable.Range(1, n).Select(Function(c) Cell(g, c, r))))
        Next
        Return list
    End Function

    Public Shared Sub Invoke(ByVal target As Object, ByVal method As String, ParamArray args() As Object)
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, args)
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            f.Dispose()
        Next
        Environment.CurrentDirectory = Path.GetTempPath()
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
