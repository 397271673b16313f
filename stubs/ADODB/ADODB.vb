' Stand-in for the ADO interop (ADODB), compile only: the members that Diabskjema's
' modSkjSjekk names. Its only callers (AapneVisionADODB, AapneSystemX_ADO) are reached by no job;
' there is no ADO provider here, so opening fails.

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Enum CursorLocationEnum
    adUseNone = 1
    adUseServer = 2
    adUseClient = 3
End Enum

Public Class Connection
    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
    Public ReadOnly Property State As ObjectStateEnum = ObjectStateEnum.adStateClosed

    Public Sub Open(ByVal ConnectionString As String)
        Throw New NotSupportedException("ADO er ikke tilgjengelig: " & ConnectionString)
    End Sub

    Public Sub Close()
    End Sub
End Class

Public Class Recordset
    Public ReadOnly Property RecordCount As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property State As ObjectStateEnum = ObjectStateEnum.adStateClosed

    Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection)
        Throw New NotSupportedException("ADO er ikke tilgjengelig")
    End Sub

    Public Sub Close()
    End Sub
End Class
