Imports System.IO
Imports System.Reflection
Imports VelgLab
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One office for one test: the Windows folder with Dormelix.ini, ServerDir\Dormelix\Data\Nokl2skj.mdb made from
''' the schema the suite ships, the record system's SQL Server database (the instance SRV1\SQLEXPRESS:
''' servers\SRV1\SQLEXPRESS\W3DB.db, read through the OLE DB stand-in) holding the office's lab tests, and the
''' message boxes the program shows, closed and recorded.
''' </summary>
Friend Class Sandbox
    Inherits MessageBoxes

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "velglab_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim winDir As String = Path.Combine(Root, "win")
        Directory.CreateDirectory(winDir)
        Directory.CreateDirectory(Path.Combine(Root, "Dormelix", "Data"))
        Directory.CreateDirectory(Path.Combine(Root, "servers", "SRV1", "SQLEXPRESS"))
        Directory.CreateDirectory(Path.Combine(Root, "Dormelix", "Bin"))
        Environment.CurrentDirectory = Path.Combine(Root, "Dormelix", "Bin")
        Environment.SetEnvironmentVariable("WINDIR", winDir)
        Environment.SetEnvironmentVariable("OLEDB_SERVER_DIR", Path.Combine(Root, "servers"))
        File.WriteAllText(Path.Combine(winDir, "Dormelix.ini"),
            "[W3server]" & vbLf & "ServerDir=" & Root & vbLf & "SQLserverName=SRV1\SQLEXPRESS" & vbLf & "DatabaseName=W3DB" & vbLf)
        modAFAdm.DormelixIniPath = "Dormelix.ini"
        modVelgLab.LabGr = 0
        RunScript(Nokl2skj, File.ReadAllText(RepoFile("Data", "Nokl2skj.sql")))
        RunScript(Server, File.ReadAllText(RepoFile("stubs", "W3Server", "W3.sql")))
    End Sub

    Public ReadOnly Property Nokl2skj As String
        Get
            Return Path.Combine(Root, "Dormelix", "Data", "Nokl2skj.mdb")
        End Get
    End Property

    Public ReadOnly Property Server As String
        Get
            Return Path.Combine(Root, "servers", "SRV1", "SQLEXPRESS", "W3DB.db")
        End Get
    End Property

    ''' <summary>A lab test of the record system: its name and the dates it was taken.</summary>
    Public Sub AddTest(ByVal id As String, ByVal name As String, ParamArray taken() As Date)
        RunScript(Server, "INSERT INTO AnalyseName (AnalysisId, AnalysisName) VALUES (@p0, @p1)", id, name)
        For Each d As Date In taken
            RunScript(Server, "INSERT INTO Analyses (analysisId, Date) VALUES (@p0, @p1)", id, d.ToString("yyyyMMdd"))
        Next
    End Sub

    ''' <summary>VelgLab as it starts: the default instance shown, so its Load has run.</summary>
    Public Function Start() As frmVelgLab
        Dim f As frmVelgLab = frmVelgLab.DefInstance
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>The links in tblValgGruppeLab, as "ProveID=Labgruppe" by ProveID.</summary>
    Public Function Links() As List(Of String)
        Return Rows(Nokl2skj, "SELECT ProveID || '=' || Labgruppe FROM tblValgGruppeLab ORDER BY ProveID")
    End Function

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            f.Dispose()
        Next
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Root, True)
    End Sub
End Class
