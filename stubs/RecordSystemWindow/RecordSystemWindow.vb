' Stand-in for the record system (a host program that is not part of this code): it opens one
' empty window for each title given on the command line, for example
'   mono RecordSystemWindow.exe "12345678 Infodoc Plenario Journal" "Infodoc Plenario [Kontor] - ABC"
' so that the programs that read the record system's window titles find them. Closing the first
' window ends it.
Module RecordSystemWindow
    Sub Main(ByVal args() As String)
        Dim first As Form = Nothing
        For Each title As String In args
            Dim f As New Form With {.Text = title, .Width = 400, .Height = 120}
            f.Show()
            If first Is Nothing Then first = f
        Next
        If first IsNot Nothing Then Application.Run(first)
    End Sub
End Module
