''' <summary>
''' Analysis entry that clsAnalyseNavn stores in its collection keyed by AnalyseID.
''' </summary>
Public Class clsAnavn
    Public AnalyseID As String
    Public AnalyseNavn As String
End Class
