Imports System.Globalization
Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' The files the tests' made-up offices are built from: the repository's own files (the schemas the suite
''' ships) and the SQLite files that stand for the offices' databases, run and read. Linked into the Visual
''' Basic test projects beside MessageBoxes.vb.
''' </summary>
Public Module SqliteFiles

    ''' <summary>The OLE DB stand-in registers its SQL functions with Mono.Data.Sqlite in the static constructor of its
    ''' SqlDialect; a file opened here meanwhile, by a test running beside, fails ("Collection was modified"), so that
    ''' registration comes first.</summary>
    Sub New()
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(System.Data.OleDb.OleDbConnection).Assembly.GetType("System.Data.OleDb.SqlDialect").TypeHandle)
    End Sub

    ''' <summary>A file of the repository, found above the folder of the test assembly.</summary>
    Public Function RepoFile(ByVal ParamArray parts() As String) As String
        Dim dir As String = Path.GetDirectoryName(GetType(SqliteFiles).Assembly.Location)
        Do Until File.Exists(Path.Combine(dir, "Suite.sln"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Return Path.Combine({dir}.Concat(parts).ToArray())
    End Function

    ''' <summary>Runs SQL on a SQLite file (made with its folder when missing); the values are @p0, @p1, ...
    ''' (a date as text in the invariant culture, Nothing as NULL).</summary>
    Public Sub RunScript(ByVal db As String, ByVal sql As String, ByVal ParamArray values() As Object)
        Use(db, sql, values, Sub(cmd) cmd.ExecuteNonQuery())
    End Sub

    ''' <summary>The rows a query gives, each column's value by its name.</summary>
    Public Function Table(ByVal db As String, ByVal sql As String) As List(Of Dictionary(Of String, Object))
        Dim list As New List(Of Dictionary(Of String, Object))
        Use(db, sql, {}, Sub(cmd)
                             Using r As SqliteDataReader = cmd.ExecuteReader()
                                 While r.Read()
                                     Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                                     For i As Integer = 0 To r.FieldCount - 1
                                         row(r.GetName(i)) = r.GetValue(i)
                                     Next
                                     list.Add(row)
                                 End While
                             End Using
                         End Sub)
        Return list
    End Function

    ''' <summary>The rows a query gives, each as its values joined by "|" (a date as yyyy-MM-dd HH:mm:ss, numbers
    ''' in the invariant culture).</summary>
    Public Function Rows(ByVal db As String, ByVal sql As String) As List(Of String)
        Return Table(db, sql).Select(Function(row) String.Join("|", row.Values.Select(Function(v) If(TypeOf v Is Date,
            CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), Convert.ToString(v, CultureInfo.InvariantCulture))))).ToList()
    End Function

    ''' <summary>The first value of the first row a query gives.</summary>
    Public Function Query(ByVal db As String, ByVal sql As String) As Object
        Return Table(db, sql).First().Values.First()
    End Function

    Private Sub Use(ByVal db As String, ByVal sql As String, ByVal values() As Object, ByVal work As Action(Of SqliteCommand))
        Directory.CreateDirectory(Path.GetDirectoryName(db))
        Using c As New SqliteConnection("Data Source=" & db)
            c.Open()
            Using cmd As SqliteCommand = c.CreateCommand()
                cmd.CommandText = sql
                For i As Integer = 0 To values.Length - 1
                    Dim v As Object = values(i)
                    If TypeOf v Is Date Then v = CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                    cmd.Parameters.AddWithValue("@p" & i, If(v, DBNull.Value))
                Next
                work(cmd)
            End Using
        End Using
    End Sub
End Module
