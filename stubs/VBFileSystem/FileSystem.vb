' Stand-in for the file members of Microsoft.VisualBasic's FileSystem that the sender's modules call (FreeFile,
' FileOpen, FileClose, Print, PrintLine, EOF, LineInput): under Mono they write UTF-8, on Windows the ANSI code page.
' These write and read Windows-1252, as a Norwegian Windows does. Compiled into 008 and 002 in their root namespace,
' so that those calls bind to it before the imported Microsoft.VisualBasic. Files are opened for Output or Input.
Imports System.IO
Imports System.Text

Friend Module FileSystem

    Private ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    Private ReadOnly OpenFiles As New Dictionary(Of Integer, Object)

    ''' <summary>The lowest file number not in use.</summary>
    Public Function FreeFile() As Integer
        FreeFile = 1
        Do While OpenFiles.ContainsKey(FreeFile)
            FreeFile += 1
        Loop
    End Function

    Public Sub FileOpen(ByVal FileNumber As Integer, ByVal FileName As String, ByVal Mode As OpenMode, Optional ByVal Access As OpenAccess = OpenAccess.Default, Optional ByVal Share As OpenShare = OpenShare.Default)
        If Mode = OpenMode.Input Then
            OpenFiles.Add(FileNumber, New StreamReader(New FileStream(FileName, FileMode.Open, FileAccess.Read, If(Share = OpenShare.Shared, FileShare.ReadWrite, FileShare.Read)), Ansi))
        Else
            OpenFiles.Add(FileNumber, New StreamWriter(New FileStream(FileName, FileMode.Create, FileAccess.Write, FileShare.Read), Ansi))
        End If
    End Sub

    ''' <summary>Closes the file; a number that is not open is no error.</summary>
    Public Sub FileClose(ByVal FileNumber As Integer)
        If OpenFiles.ContainsKey(FileNumber) Then
            CType(OpenFiles(FileNumber), IDisposable).Dispose()
            OpenFiles.Remove(FileNumber)
        End If
    End Sub

    Public Sub Print(ByVal FileNumber As Integer, ByVal Output As String)
        CType(OpenFiles(FileNumber), StreamWriter).Write(Output)
    End Sub

    Public Sub PrintLine(ByVal FileNumber As Integer, ByVal Output As String)
        CType(OpenFiles(FileNumber), StreamWriter).Write(Output & vbCrLf)
    End Sub

    Public Function EOF(ByVal FileNumber As Integer) As Boolean
        Return CType(OpenFiles(FileNumber), StreamReader).EndOfStream
    End Function

    Public Function LineInput(ByVal FileNumber As Integer) As String
        Return CType(OpenFiles(FileNumber), StreamReader).ReadLine()
    End Function
End Module
