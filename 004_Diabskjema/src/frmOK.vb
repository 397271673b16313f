''' <summary>
''' A message with one OK button. The callers set Label1's text (and sometimes grow the form, the
''' label and move btnOK) before ShowDialog; OK closes it.
''' </summary>
Public Class frmOK
End Class
