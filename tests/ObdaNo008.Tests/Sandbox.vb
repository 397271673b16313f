Imports System.IO
Imports System.Reflection
Imports ObdaNo
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One office for one test: a Windows folder with Dormelix.ini, the Dormelix folder with Data\NOKL2skj.mdb and
''' MDiabRpt.mdb (SQLite files made from the schemas the suite ships), the record system's server (Infodoc's IDSYS
''' tables, read through the OLE DB stand-in), the working folder Dormelix\Bin, and the message boxes the program
''' shows, answered with Answer and recorded.
''' </summary>
Friend Class Sandbox
    Inherits MessageBoxes

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "obdano008_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly WinDir As String = Path.Combine(Root, "win")
    Public ReadOnly DataDir As String = Path.Combine(Root, "Dormelix", "Data")
    ''' <summary>The year the program reports: the previous calendar year.</summary>
    Public ReadOnly Y As Integer = Now.Year - 1

    Public Sub New()
        ' OK: not Yes to a Yes/No question.
        Answer = DialogResult.OK
        Directory.CreateDirectory(WinDir)
        Directory.CreateDirectory(DataDir)
        Directory.CreateDirectory(Path.Combine(Root, "Dormelix", "Bin"))
        Directory.CreateDirectory(Path.Combine(Root, "servers", "SRV1"))
        Environment.CurrentDirectory = Path.Combine(Root, "Dormelix", "Bin")
        Environment.SetEnvironmentVariable("WINDIR", WinDir)
        Environment.SetEnvironmentVariable("OLEDB_SERVER_DIR", Path.Combine(Root, "servers"))
        modFellesRappInnsend.blnRoSaModus = False
        modFellesRappInnsend.TestMode = False
        modFellesRappInnsend.DormelixIniPath = "Dormelix.ini"
        File.WriteAllText(Path.Combine(WinDir, "Dormelix.ini"),
            "[IDserver]" & vbLf & "ServerDir=" & Root & vbLf & "LocalNOKLUSdir=" & ProgramDir() & vbLf &
            "SQLserverName=SRV1" & vbLf & "DatabaseName=ID00123" & vbLf)
        RunScript(Nokl2skj, File.ReadAllText(RepoFile("Data", "Nokl2skj.sql")))
        RunScript(Path.Combine(Root, "Dormelix", "MDiabRpt.mdb"), File.ReadAllText(RepoFile("008_ObdaNo", "src", "MDiabRpt.sql")))
        File.WriteAllBytes(Path.Combine(Root, "servers", "SRV1", "ID00123.db"), New Byte() {})
        RunScript(Infodoc, File.ReadAllText(RepoFile("stubs", "InfodocServer", "IDSYS.sql")))
    End Sub

    ''' <summary>The program's folder (LocalNOKLUSdir), which holds Bilder\Valnevik.gif.</summary>
    Public Shared Function ProgramDir() As String
        Return Path.GetDirectoryName(GetType(frmFenlaLor).Assembly.Location)
    End Function

    Public ReadOnly Property Nokl2skj As String
        Get
            Return Path.Combine(DataDir, "NOKL2skj.mdb")
        End Get
    End Property

    Public ReadOnly Property Infodoc As String
        Get
            Return Path.Combine(Root, "servers", "SRV1", "ID00123.IDSYS.db")
        End Get
    End Property

    ''' <summary>The form as the program starts it (the default instance, which SkrivStatus writes to), loaded and shown.</summary>
    Public Function StartForm() As frmFenlaLor
        Dim f As frmFenlaLor = frmFenlaLor.DefInstance
        f.Show()
        Application.DoEvents()
        Return f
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
        Directory.Delete(Root, True)
    End Sub
End Class
