' Patient record stored in clsLabPerson's patient collection, keyed by PPasID.
Option Strict Off
Option Explicit On
Public Class clsPasient
	Public PPasID As String
End Class
