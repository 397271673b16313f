Imports System.IO
Imports System.Reflection
Imports Mono.Data.Sqlite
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
        RunScript(Nokl2skj, Schema("Data/Nokl2skj.sql"))
        RunScript(Path.Combine(Root, "Dormelix", "MDiabRpt.mdb"), Schema("008_ObdaNo/src/MDiabRpt.sql"))
        File.WriteAllBytes(Path.Combine(Root, "servers", "SRV1", "ID00123.db"), New Byte() {})
        RunScript(Infodoc, Schema("stubs/InfodocServer/IDSYS.sql"))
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

    ''' <summary>A schema script the suite ships (a path in the repository).</summary>
    Private Shared Function Schema(ByVal name As String) As String
        Dim dir As String = ProgramDir()
        Do Until File.Exists(Path.Combine(dir, "Suite.sln"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Return File.ReadAllText(Path.Combine(dir, name))
    End Function

    Public Shared Sub RunScript(ByVal db As String, ByVal sql As String, ParamArray values() As Object)
        Using c As New SqliteConnection("Data Source=" & db)
            c.Open()
            Using cmd As SqliteCommand = c.CreateCommand()
                cmd.CommandText = sql
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(TypeOf values(i) Is Date, CDate(values(i)).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture), values(i)))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Shared Function Query(ByVal db As String, ByVal sql As String) As Object
        Using c As New SqliteConnection("Data Source=" & db)
            c.Open()
            Using cmd As SqliteCommand = c.CreateCommand()
                cmd.CommandText = sql
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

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
