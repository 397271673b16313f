Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh working folder and Windows folder (WINDIR, where Dormelix.ini lives) for one test, and
''' the message boxes the program shows while it runs, caught and closed.
''' </summary>
Public Class Sandbox
    Inherits MessageBoxes

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "setuptest_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly WinDir As String = Path.Combine(Root, "win")
    Private ReadOnly m_Shortcuts As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(WinDir)
        Environment.CurrentDirectory = Root
        Environment.SetEnvironmentVariable("WINDIR", WinDir)
        Setup.StartUp.EPRsystem = "" : Setup.StartUp.Project = "" : Setup.StartUp.Caption = "" : Setup.StartUp.Header = ""
        Setup.StartUp.DormelixIni = New IniFile("Dormelix.ini")
    End Sub

    Public ReadOnly Property DormelixIni As String
        Get
            Return Path.Combine(WinDir, "Dormelix.ini")
        End Get
    End Property

    ''' <summary>A shortcut (.lnk) on the user's desktop whose target is the given file.</summary>
    Public Sub AddShortcut(ByVal target As String)
        Dim desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        Directory.CreateDirectory(desktop)
        Dim lnk As String = Path.Combine(desktop, "setuptest_" & Guid.NewGuid().ToString("N") & ".lnk")
        File.WriteAllBytes(lnk, LinkFile(target))
        m_Shortcuts.Add(lnk)
    End Sub

    ''' <summary>The Shell Link format: header (flags: HasLinkInfo), then a link info with a local base path.</summary>
    Public Shared Function LinkFile(ByVal target As String) As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        w.Write(&H4C) : w.Write(New Byte() {1, &H14, 2, 0, 0, 0, 0, 0, &HC0, 0, 0, 0, 0, 0, 0, &H46})
        w.Write(2) : w.Write(New Byte(&H4C - 24 - 1) {})
        Dim pathBytes As Byte() = Text.Encoding.GetEncoding(1252).GetBytes(target & Chr(0))
        w.Write(&H1C + pathBytes.Length + 1) : w.Write(&H1C) : w.Write(1) : w.Write(0)
        w.Write(&H1C) : w.Write(0) : w.Write(&H1C + pathBytes.Length)
        w.Write(pathBytes) : w.Write(CByte(0))
        Return ms.ToArray()
    End Function

    ''' <summary>An executable in the program's folder that leaves a mark when it is started.</summary>
    Public Function AddProgram(ByVal relativePath As String) As String
        Dim exe As String = Path.Combine(Application.StartupPath, relativePath.Replace("\", "/"))
        Dim mark As String = Path.Combine(Root, "started_" & Path.GetFileNameWithoutExtension(exe))
        Directory.CreateDirectory(Path.GetDirectoryName(exe))
        File.WriteAllText(exe, "#!/bin/sh" & vbLf & "touch '" & mark & "'" & vbLf)
        Process.Start("chmod", "+x '" & exe & "'").WaitForExit()
        m_Shortcuts.Add(exe)
        Return mark
    End Function

    Public Shared Function WaitFor(ByVal file As String) As Boolean
        For i As Integer = 1 To 50
            If IO.File.Exists(file) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        For Each f As String In m_Shortcuts
            File.Delete(f)
            If f.StartsWith(Application.StartupPath) AndAlso Not Directory.EnumerateFileSystemEntries(Path.GetDirectoryName(f)).Any() Then Directory.Delete(Path.GetDirectoryName(f))
        Next
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Root, True)
    End Sub
End Class
