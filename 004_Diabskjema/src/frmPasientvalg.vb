''' <summary>
''' The patient pick when several patients fit: the caller binds ListBox1 to its rows and reads
''' ListBox1.SelectedItem after ShowDialog. Velg or Enter closes it.
''' </summary>
Public Class frmPasientvalg
End Class
