' Stand-in for DiabRapp.exe, the report program "Mine diabetespasienter" (not part of this code) that
' Diabskjema's button of that name starts as `DiabRapp.exe /<the signature, encrypted and hex-coded>`:
' it takes the key the form left in the settings (empties Dormelix\RappID\Guid, which the form waits for
' before it closes) and shows one window titled "Mine diabetespasienter" with the argument it got. It
' does not decode the signature. Closing the window ends it.
Module DiabRapp
    Sub Main(ByVal args() As String)
        SaveSetting("Dormelix", "RappID", "Guid", "")
        Dim f As New Form With {.Text = "Mine diabetespasienter", .Width = 400, .Height = 120}
        f.Controls.Add(New Label With {.Text = String.Join(" ", args), .Dock = DockStyle.Fill})
        Application.Run(f)
    End Sub
End Module
