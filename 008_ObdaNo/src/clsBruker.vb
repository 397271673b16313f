''' <summary>
''' User record that clsBrukere keys by either BrukerID or BrukerSign.
''' </summary>
Friend Class clsBruker
    Public BrukerID As String
    Public BrukerSign As String
    Public Lege As Boolean
    Public HPRnr As String

End Class
