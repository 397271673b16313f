' Fits the diabetes form to the screen DPI, saves on request, and hands the session over to a
' separate report program. AdjustControls changes sizes and fonts for 96 and 120 DPI only, and
' points the shared modSkjSjekk.Ark at this form's grid. The report launch writes a new GUID to
' two registry sections and starts the program with the doctor's signature, encrypted and
' hex-encoded. It then polls one of those values until it becomes empty, and closes the form when
' it does.
Option Strict Off
Option Explicit On

Imports System.Threading

Partial Friend Class PeldevioDiab
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Any DPI other than exactly 96 or 120, such as 144, falls through both branches and leaves
    ''' every control unchanged.
    ''' </summary>
    Private Sub AdjustControls()

        Dim MyDPIx As Integer = 0

        ' Only the horizontal DPI of the form's own graphics surface is read. Using disposes the
        ' Graphics object once the value is copied.
        Using g As Graphics = Me.CreateGraphics() 'this = target form
            MyDPIx = CInt(g.DpiX)
        End Using

        If MyDPIx = 96 Then
            ' Both DPI branches give every label in the array the same width of 69.
            Dim Wactrl = 69
            Dim MyArray() As AxMBActiveLink.AxActiveLink = {
                Me.lblSamtykke, Me.lblDiabType, Me.lblKurs, Me.lblFotpuls, Me.lblVibra, Me.lblEgenktr, Me.lblRoyk,
            Me.lblMosjon, Me.lblOye, Me.lblIndremed, Me.lblForeldreBarn, Me.lblHjerteslekt, Me.lblEtnisk, Me.lblKost,
            Me.lblMet, Me.lblSU, Me.lblGlit, Me.lblGLP1, Me.lblDPP4, Me.lblSGLT2, Me.lblAndreD, Me.lblIns, Me.lblInsulinAdm,
            Me.lblTromb, Me.lblWarfarin, Me.lblLipid, Me.lblACE, Me.lblAntallBT, Me.lblHjerte, Me.lblKoronarDebut,
            Me.lblAtrieflimmer, Me.lblHjerne, Me.lblHjerneslagDebut, Me.lblRetinopati, Me.lblLaser, Me.lblSyn,
            Me.lblNyrepat, Me.lblSirkulasjon, Me.lblAmputasjon, Me.lblAmputasjonDebut, Me.lblSaar, Me.lblFedme, Me.lblHypoglyk, Me.lblFkort}
            Dim a As Integer = 0

            For a = 0 To MyArray.Length - 1
                MyArray(a).Width = Wactrl
                Dim f As New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
            Next a

            Dim myFont As New Font("Arial", CSng(7), FontStyle.Regular)

            Me.lblEndret.Font = myFont
            Me.lblBekreft.Font = myFont

            ' The 96 DPI grid is 194 high, 20 more than the 174 used at 120 DPI. The width stays
            ' 360 in both branches.
            Me.AxvaSpread1.Height = 194
            Me.AxvaSpread1.Width = 360

            Dim holdName = Me.AxvaSpread1.ActiveRow

            ' After this assignment, code that reads modSkjSjekk.Ark works on this form's grid.
            modSkjSjekk.Ark = Me.AxvaSpread1
            With modSkjSjekk.Ark
                Dim col As Integer = 0

                For col = 0 To 15
                Next col

                ' Columns 1 to 16 and rows 0 to 10 form one block. With BlockMode on, the font
                ' name and size below apply to the whole block, and turning it off again returns
                ' the grid to single-cell addressing.
                .Col = 1
                .Col2 = 16
                .Row = 0
                .Row2 = 10
                .BlockMode = True
                .FontName = "Arial"
                Dim holdFontName = .FontName

                .FontSize = 7.8
                Dim holdFontSize = .FontSize

                .BlockMode = False
            End With

        ElseIf MyDPIx = 120 Then
            Dim Wactrl = 69
            Dim MyArray() As AxMBActiveLink.AxActiveLink = {
                Me.lblSamtykke, Me.lblDiabType, Me.lblKurs, Me.lblFotpuls, Me.lblVibra, Me.lblEgenktr, Me.lblRoyk,
                Me.lblMosjon, Me.lblOye, Me.lblIndremed, Me.lblForeldreBarn, Me.lblHjerteslekt, Me.lblEtnisk, Me.lblKost,
                Me.lblMet, Me.lblSU, Me.lblGlit, Me.lblGLP1, Me.lblDPP4, Me.lblSGLT2, Me.lblAndreD, Me.lblIns, Me.lblInsulinAdm,
                Me.lblTromb, Me.lblWarfarin, Me.lblLipid, Me.lblACE, Me.lblAntallBT, Me.lblHjerte, Me.lblKoronarDebut,
                Me.lblAtrieflimmer, Me.lblHjerne, Me.lblHjerneslagDebut, Me.lblRetinopati, Me.lblLaser, Me.lblSyn,
                Me.lblNyrepat, Me.lblSirkulasjon, Me.lblAmputasjon, Me.lblAmputasjonDebut, Me.lblSaar, Me.lblFedme, Me.lblHypoglyk, Me.lblFkort}
            Dim a As Integer = 0

            For a = 0 To MyArray.Length - 1
                MyArray(a).Width = Wactrl
            Next a

            Dim myFont As New System.Drawing.Font("Arial", CSng(7), FontStyle.Regular)

            Me.lblEndret.Font = myFont
            Me.lblBekreft.Font = myFont

            Me.AxvaSpread1.Height = 174
            Me.AxvaSpread1.Width = 360

            Dim holdName = Me.AxvaSpread1.ActiveRow

            modSkjSjekk.Ark = Me.AxvaSpread1
            With modSkjSjekk.Ark
                Dim col As Integer = 0

                For col = 0 To 15
                Next col

                .Col = 1
                .Col2 = 16
                .Row = 0
                .Row2 = 10
                .BlockMode = True
                ' At 120 DPI the grid gets a different font name and a smaller size, 6.5 instead
                ' of 7.8.
                .FontName = "Arial wide"
                Dim holdFontName = .FontName

                .FontSize = 6.5
                Dim holdFontSize = .FontSize

                .BlockMode = False
            End With
        End If

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SaveData()
    End Sub

    Private Sub cmdMineDiabetespasienter_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdMineDiabetespasienter.Click
        Dim strStart As String
        ' MsgBox returns a MsgBoxResult that is turned into a string, so the checks compare that
        ' string against the same conversion of each enum value. Cancel leaves before anything is
        ' logged or started.
        strStart = CStr(MsgBox("Om du trykker OK, så avsluttes diabetesskjema på denne pasienten" & vbCrLf & "og du får opp rapportprogrammet 'Mine diabetespasienter'." & vbCrLf & "Trykk Avbryt for å fortsette diabetesskjema på denne pasienten.", MsgBoxStyle.OkCancel, "Valnevik diabetesskjema"))
        If strStart = CStr(MsgBoxResult.Cancel) Then Exit Sub

        If strStart = CStr(MsgBoxResult.Ok) Then
        End If

        LoggStatus("Bruker klikket Mine diabetespasienter")

        Dim strCmd As String

        ' Each click makes a fresh GUID. The polling loop below watches only the RappID copy.
        Dim strTmp As String = System.Guid.NewGuid().ToString()

        'Skriv nøkkelen inn i seksjonen Diabskjema ...
        SaveSetting("Dormelix", "Diabskjema", "Id", strTmp)

        'og i seksjonen RappID ....
        SaveSetting("Dormelix", "RappID", "Guid", strTmp)

        LoggStatus("Henter lagret GUID: " & GetSetting("Dormelix", "Diabskjema", "Id", "").ToString())

        Dim Sign, encryptKey, SignHex As String
        ' The signature is encrypted and then hex-encoded, so it can be passed as a plain
        ' command-line argument after the slash.
        Sign = LegeSign
        encryptKey = "ENCRYPTION_KEY_PLACEHOLDER"
        Sign = IniFile.Crypt(Sign, encryptKey)
        SignHex = IniFile.HexString(Sign)

        strCmd = ProgramOmr + "\DiabRapp.exe /" + SignHex

        ' If ProgramOmr already ends in a backslash, the join gives "C:\Prog\\DiabRapp.exe". This
        ' Replace collapses that to "C:\Prog\DiabRapp.exe".
        strCmd = strCmd.Replace("\\DiabRapp.exe", "\DiabRapp.exe")

        LoggStatus("Starter Shell DiabRapp.exe")
        Try
            ' Because Wait is False, Shell returns at once and the 6000 ms timeout has no effect.
            Shell(strCmd, AppWinStyle.NormalFocus, False, 6000)
        Catch ex As Exception
            ' DiabRapp.exe could not be started: the key stays, and the message below says so.
            LoggStatus("Shell DiabRapp.exe feilet: " & ex.Message)
        End Try
        Dim intnr As Integer
        intnr = 0
        ' The loop makes at most 100 checks 100 ms apart, so it waits about 10 seconds.
        ' GetSetting's "" default means a deleted value also counts as empty and ends the wait.
        While intnr < 100
            Dim tmpstr As String = GetSetting("Dormelix", "RappID", "Guid", "").Trim()

            If Not tmpstr = "" Then
                Thread.Sleep(100)
                intnr = intnr + 1
            Else
                ' The flag is set before Close, so handlers that run during closing can see it.
                blnNormalAvslut = True
                Me.Close()
                Exit Sub
            End If
        End While
        ' This message appears only when all 100 checks still found a value, which is also what
        ' happens when Shell failed.
        MsgBox("Klarte ikke å starte programmet 'Mine diabetespasienter'." + Chr(13) + Chr(10) + "Vennligst kontakt VALNEVIK support", MsgBoxStyle.Exclamation, "VALNEVIK diabetesskjema")

    End Sub


End Class
