Imports System.IO
Imports System.Threading

''' <summary>
''' The pages a print gives: the default printer is the CUPS PDF printer that .ci/run sets up (cups-pdf), which
''' writes each job in the background as a PDF into ~/PDF of the printing user. Mono gives every job the title
''' "Untitled", so a test knows its own PDF by time and content: Printed waits for a PDF written since the test
''' started printing that the test's check accepts, and takes it, so that another run printing the same at the same
''' time finds its own. Linked into the Visual Basic test projects.
''' </summary>
Public Module PrintedPdfs

    ''' <summary>Answers the printer dialog with its OK button.</summary>
    Public Sub ClickOK(ByVal dialog As Form)
        AllControls(dialog).OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
    End Sub

    ''' <summary>A control's controls, and theirs, all the way down.</summary>
    Public Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ''' <summary>The first PDF in ~/PDF written since the given time (UTC) that accept takes, waited for up to a minute.</summary>
    Public Function Printed(ByVal since As DateTime, ByVal accept As Func(Of String, Boolean)) As String
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim deadline As DateTime = DateTime.UtcNow.AddMinutes(1)
        Do
            If Directory.Exists(folder) Then
                For Each pdf In Directory.GetFiles(folder, "*.pdf")
                    If File.GetLastWriteTimeUtc(pdf) >= since AndAlso accept(pdf) Then
                        ' Taken by renaming it out of "*.pdf": a run that prints the same at the same time takes the other.
                        Dim taken As String = pdf & "." & Guid.NewGuid().ToString("N") & ".taken"
                        Try
                            File.Move(pdf, taken)
                            Return taken
                        Catch ex As IOException
                        End Try
                    End If
                Next
            End If
            Thread.Sleep(500)
        Loop While DateTime.UtcNow < deadline
        Throw New TimeoutException("No PDF of this print in " & folder & " within a minute (the printer: cupsd with a cups-pdf queue as the default printer)")
    End Function

    ''' <summary>What a poppler tool (pdftotext, pdfimages) writes out; "" when it fails, as it does while the PDF is still being written.</summary>
    Public Function Poppler(ByVal tool As String, ByVal ParamArray args() As String) As String
        Using p As Process = Process.Start(New ProcessStartInfo(tool, String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .StandardOutputEncoding = System.Text.Encoding.UTF8})
            p.StandardError.ReadToEndAsync()
            Dim out As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return If(p.ExitCode = 0, out, "")
        End Using
    End Function

    ''' <summary>The text of a PDF line by line as on its pages, each run of white space made one space.</summary>
    Public Function PdfText(ByVal pdf As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(Poppler("pdftotext", "-layout", pdf, "-"), "\s+", " ").Trim()
    End Function

End Module
