''' <summary>
''' The patient pick when several patients fit: the caller binds ListBox1 to its rows and reads
''' ListBox1.SelectedItem after ShowDialog. Velg, Enter or a double click closes it.
''' </summary>
Public Class frmPasientvalg

    Private Sub ListBox1_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles ListBox1.DoubleClick
        If ListBox1.SelectedIndex >= 0 Then
            DialogResult = DialogResult.OK
        End If
    End Sub

End Class
