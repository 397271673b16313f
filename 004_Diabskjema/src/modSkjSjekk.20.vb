Partial Public Module modSkjSjekk

    Private Sub OppdaterInstallasjon()
        'Dette blir lagt inn her på slutten av koden i modSkjSjekk (19), og gjelder også VALNEVIK-diabetesskjema.
        'Dermed kan alle alter-sjekker legges inn her og blir oppdatert hos alle samtidig.
        'Programvare oppdateres via kode i modSkjSjekk, og vil ikke lengre bli tilbudt via frmStartSkjema
        Application.DoEvents()
        Dim Oppdatere As New frmOK
        Oppdatere.Activate()
        Oppdatere.TopMost = True
        Oppdatere.StartPosition = FormStartPosition.CenterScreen
        Oppdatere.Label1.Text = "Ny versjon av VALNEVIK-programmene er lagt inn på serveren. VALNEVIK-programmene oppgraderes nå automatisk til nye versjoner på denne maskinen. Det tar vanligvis 30 - 60 sekunder, og du kan arbeide som normalt i mellomtiden."
        ' This blocks until the notice is closed, so nothing is killed before that.
        Oppdatere.ShowDialog()

        Dim Lukk As Boolean = True
        Dim Svar As Boolean = True
        Application.DoEvents()
        If Lukk And Not Svar Then Lukk = False
        Svar = KillProcess("ProLab")
        Application.DoEvents()
        ' Lukk stays True only if every KillProcess call returned True. One False skips the
        ' install and shows the warning below.
        If Lukk And Not Svar Then Lukk = False
        Svar = KillProcess("VelgLab")
        Application.DoEvents()
        If Lukk And Not Svar Then Lukk = False
        Svar = KillProcess("NOKLUSnr")
        Application.DoEvents()
        If Lukk And Not Svar Then Lukk = False

        Application.DoEvents()
        If Lukk Then
            Try
                Dim ShellReturn As Integer = 0

                Dim setupOmr As String = DormelixOmr & "\Setup\"
                ' Dir returns an empty string when the Setup folder is missing. No exception is
                ' raised then, so the second warning is shown.
                If Dir(setupOmr, FileAttribute.Directory) <> vbNullString Then
                    'Setter i gang oppdatering
                    ShellReturn = Shell("""" & setupOmr & "\Setup.exe"" " & setupOmr, AppWinStyle.NormalFocus)
                    PeldevioDiab.DefInstance.Dispose()
                    Application.DoEvents()
                    ' Setup.exe runs on its own, so this program quits without waiting for it.
                    Application.Exit()
                    End
                End If
            Catch exc As Exception
                MessageBox.Show("Oppdatering av Diabetesskjema lyktes ikke. Sist installerte versjon benyttes derfor fortsatt." & vbCrLf & vbCrLf & exc.ToString, "VALNEVIK diabetesskjema", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End Try
            MessageBox.Show("Oppdatering av Diabetesskjema lyktes ikke. Sist installerte versjon benyttes derfor fortsatt.", "VALNEVIK diabetesskjema", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub
    Private Sub ThreadTask()
        proc = New Diagnostics.Process()
        proc.StartInfo.FileName = DormelixOmr & "\Setup\Setup.exe"
        proc.StartInfo.Arguments = ThreadArguments
        proc.EnableRaisingEvents = True
        proc.Start()
    End Sub

    Private Function KillProcess(ByVal ApplicationName As String) As Boolean

        RunningProc = New System.Diagnostics.Process
        Dim Taskliste As System.Diagnostics.Process()
        Taskliste = System.Diagnostics.Process.GetProcesses()
        For Each RunningProc In Taskliste
            ' ProcessName has no ".exe" and the comparison ignores case, so every running instance
            ' with this name is killed.
            If LCase(RunningProc.ProcessName) = LCase(ApplicationName) Then
                RunningProc.Kill()
                'Wait until application is really terminated
                Dim i As Integer = 0
                ' The wait is up to 1000 passes of 10 ms each, with the message pump run in each. A process still running
                ' after that returns False at once, and later matches are left running.
                While RunningProc.HasExited = False And i < 1000
                    i = i + 1
                    RunningProc.WaitForExit(10)
                    Application.DoEvents()
                End While
                If i >= 1000 Then
                    Return False
                End If
            End If
        Next RunningProc
        Return True
    End Function


End Module
