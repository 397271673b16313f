' Saves the current diabetes form and loads a patient's 2014 control values before opening the
' Rosa form, and handles focus, click and mouse events for the label fields that open the shared
' alternative list. StartRosa saves pending edits, reads the patient's forms newest change first,
' copies eleven fields from the first record changed in 2014 into arRoSa2014, and then shows the
' Rosa form modally. Each label follows one pattern: GotFocus stores the label in Sjekknavn and
' calls its AltList method, which points ctrPicture and ctrControl at that label and its picture
' box before calling Prosess_AltList. LostFocus and MouseLeave hide the list only while ctrControl
' still names the same label and AltListActive is False. Historikk, and for focus events
' ValueError, turns the handlers off.
Partial Friend Class PeldevioDiab
    Inherits System.Windows.Forms.Form

#Region "Erklæringer"

#Region "Rosa"
    Private Sub StartRosa()
        ' The current mode is logged first, so the log shows which of the two paths below was
        ' taken.
        LoggStatus("Sub StartRosa. Rosamodus=" & blnRosaModus.ToString)
        ' When Rosa mode is already on, saving and database reading are skipped and only the form
        ' is shown, so arRoSa2014 keeps whatever it already holds.
        If blnRosaModus = False Then
            ' Changed fields are checked and the form is saved before the database is opened for
            ' the read below, in that fixed order.
            SjekkFeltEndret()
            LoggStatus("SjekkfeltEndret er ferdig")
            LagreDiabData()
            LoggStatus("LagreDiabdata er ferdig")
            AApneDB()

            ' Val turns mPasID into a number, so the query always gets a numeric literal: "123"
            ' gives 123 and text without leading digits gives 0. Sorting by SkjemaEndret
            ' descending puts the latest changed form first, so the first match found below is the
            ' most recently changed 2014 form.
            SQLsetn = "SELECT * FROM tblPeldevioDiab WHERE PasID=" & Val(mPasID) & " ORDER BY SkjemaEndret Desc ;"
            Try
                ' A DAO snapshot is a static, read-only recordset, which is enough because this
                ' method only reads.
                recPeldevioDiab = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
            Catch e As Exception
                ' The failing SQL and the full exception are logged together, so the query can be
                ' rerun by hand.
                LoggStatus("Feilet på følgende spørring mot VALNEVIK-databasen (Start RoSa): " & SQLsetn & vbNewLine & e.ToString)
                LukkDB()
                MsgBox(e.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                Try
                    ' Errors from disposing the form are ignored, so shutdown continues even if
                    ' the instance is already gone.
                    PeldevioDiab.DefInstance.Dispose()
                Catch
                End Try
                ' Pending window messages are processed before the application exits. The
                ' following End stops the process, so the loop below never runs without an open
                ' recordset.
                Application.DoEvents()
                Application.Exit()
                End
            End Try

            Dim i = 0
            ReDim HistorikkDatoer(recPeldevioDiab.RecordCount - 1)
            Dim AaretNaa As Integer
            Dim AaretForrige As Integer
            AaretNaa = Int32.Parse(Now.Date.ToString("yyyy"))
            AaretForrige = Int32.Parse(Now.Date.ToString("yyyy"))
            ' ReDim without Preserve clears HistorikkDatoer and leaves it with one element, index
            ' 0, whatever size the line above gave it.
            ReDim HistorikkDatoer(0)
            LoggStatus("Starter lesing av denne pasientens diabetesskjemaer (StartRosa)")
            ' The loop stops either when one 2014 record has been copied or when the recordset
            ' runs out. If no form was changed in 2014, arRoSa2014 is left as it was.
            Dim Lest2014 = False
            Do While Lest2014 = False And recPeldevioDiab.EOF = False
                Dim Datoen As Date = recPeldevioDiab.Fields("SkjemaLaget").Value
                Dim Datoen2 As String = Datoen.ToString("ddMMyyyy")
                ' A form created on 31.12.2014 is stepped over. The next record is then handled in
                ' the same pass without its own creation-date check. If there is no next record,
                ' the loop ends. Errors from MoveNext are swallowed here.
                If Datoen2 = "31122014" Then
                    Try
                        recPeldevioDiab.MoveNext()
                        If recPeldevioDiab.EOF = True Then
                            Exit Do
                        End If
                    Catch ex As Exception

                    End Try
                End If
                Dim Datoen1 As Date = recPeldevioDiab.Fields("SkjemaEndret").Value
                ' The year comes from the change date, not the creation date. For example, a
                ' SkjemaEndret of 15.03.2014 formats to "2014" and parses to 2014, so that record
                ' is copied.
                Dim Aaret As Integer = Int32.Parse(Datoen1.ToString("yyyy"))
                If Aaret = 2014 Then
                    Datoen2 = CType(recPeldevioDiab.Fields("SkjemaLaget").Value, Date).ToString("ddMMyyyy")

                    With recPeldevioDiab
                        Dim FeltNavn As Object = ""
                        ' i starts at 6, so i - 6 maps the eleven fields to arRoSa2014 indices 0
                        ' to 10: ktrBT at 0, ktrVekt at 1 and so on, up to ktrIndremed at 10.
                        ' Reordering these blocks moves values to other indices.
                        i = 6
                        FeltNavn = "ktrBT"
                        ' A database Null becomes an empty string, so every one of the eleven
                        ' slots holds a value after a match.
                        If IsDBNull(.Fields(FeltNavn).Value) = False Then
                            arRoSa2014(i - 6) = .Fields(FeltNavn).Value
                        Else
                            arRoSa2014(i - 6) = ""
                        End If
                        i = i + 1
                        FeltNavn = "ktrVekt"
                        If IsDBNull(.Fields(FeltNavn).Value) = False Then
                            arRoSa2014(i - 6) = .Fields(FeltNavn).Value
                        Else
                            arRoSa2014(i - 6) = ""
                        End If
                        i = i + 1
                        FeltNavn = "ktrBMI"
                        If IsDBNull(.Fields(FeltNavn).Value) = False Then
                            arRoSa2014(i - 6) = .Fields(FeltNavn).Value
                        Else
                            arRoSa2014(i - 6) = ""
                        End If
                        i = i + 1
                        FeltNavn = "ktrMidje"
                        If IsDBNull(.Fields(FeltNavn).Value) = False Then
                            arRoSa2014(i - 6) = .Fields(FeltNavn).Value
                        Else
                            arRoSa2014(i - 6) = ""
                        End If
                        i = i + 1
                        FeltNavn = "ktrFotpuls"
                        If IsDBNull(.Fields(FeltNavn).Value) = False Then
                            arRoSa2014(i - 6) = .Fields(FeltNavn).Value
                        Else
                            arRoSa2014(i - 6) = ""
                        End If
                        i = i + 1
                        FeltNavn = "ktrVibra"
                        If IsDBNull(.Fields(FeltNavn).Value) = False Then
                            arRoSa2014(i - 6) = .Fields(FeltNavn).Value
                        Else
                            arRoSa2014(i - 6) = ""
                        End If
                        i = i + 1
                        FeltNavn = "ktrEgenktr"
                        If IsDBNull(.Fields(FeltNavn).Value) = False Then
                            arRoSa2014(i - 6) = .Fields(FeltNavn).Value
                        Else
                            arRoSa2014(i - 6) = ""
                        End If
                        i = i + 1
                        FeltNavn = "ktrRoyk"
                        If IsDBNull(.Fields(FeltNavn).Value) = False Then
                            arRoSa2014(i - 6) = .Fields(FeltNavn).Value
                        Else
                            arRoSa2014(i - 6) = ""
                        End If
                        i = i + 1
                        FeltNavn = "ktrMosjon"
                        If IsDBNull(.Fields(FeltNavn).Value) = False Then
                            arRoSa2014(i - 6) = .Fields(FeltNavn).Value
                        Else
                            arRoSa2014(i - 6) = ""
                        End If
                        i = i + 1
                        FeltNavn = "ktrOye"
                        If IsDBNull(.Fields(FeltNavn).Value) = False Then
                            arRoSa2014(i - 6) = .Fields(FeltNavn).Value
                        Else
                            arRoSa2014(i - 6) = ""
                        End If
                        i = i + 1
                        FeltNavn = "ktrIndremed"
                        If IsDBNull(.Fields(FeltNavn).Value) = False Then
                            arRoSa2014(i - 6) = .Fields(FeltNavn).Value
                        Else
                            arRoSa2014(i - 6) = ""
                        End If
                        ' The flag is set only after the last field, so the loop ends after the
                        ' MoveNext below instead of reading a second 2014 record.
                        Lest2014 = True
                    End With
                End If
                ' The cursor moves even after a match. The loop condition then ends the loop,
                ' because Lest2014 is True.
                recPeldevioDiab.MoveNext()
            Loop
            ' This closes the database on the normal path. The error path above closes it itself
            ' before exiting.
            LukkDB()
        End If
        LoggStatus("Åpner Rosaskjema")
        ' This runs in both modes. ShowDialog blocks here until the Rosa form is closed, and
        ' TopMost keeps it above this form meanwhile.
        frmRosaInstance.Activate()
        frmRosaInstance.TopMost = True
        frmRosaInstance.ShowDialog()
    End Sub
#End Region

    Private Sub PeldevioDiab_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim KeyCode As Short = e.KeyCode
        ' Releasing Shift clears the shared ShiftKey flag and moves altList one step later in the
        ' tab order.
        If KeyCode = System.Windows.Forms.Keys.ShiftKey Then
            ShiftKey = False
            ' The check against Int32.MaxValue stops the increment from overflowing TabIndex.
            If altList.TabIndex < 2147483647 Then altList.TabIndex = (altList.TabIndex + 1)
        End If
    End Sub

    Private Sub Form_Terminate_Renamed()
        ' Only a local variable is set, so calling this changes no form state.
        Dim FinnesAllereWlerInfomrmasjon As Boolean
        FinnesAllereWlerInfomrmasjon = False
    End Sub

#Region "Event-prosderyre for lblSamtykke"

    Private Sub lblSamtykke_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSamtykke.GotFocus
        ' No alternative list opens while history is shown or a value error is pending. Otherwise
        ' the label becomes Sjekknavn and its list is opened.
        If Historikk Or ValueError Then
            Exit Sub
        Else
            Sjekknavn = lblSamtykke
            Call lblSamtykke_AltList()
        End If
    End Sub

    Private Sub lblSamtykke_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSamtykke.LostFocus
        If Historikk Or ValueError Then
            Exit Sub
        End If
        ' Another label may have taken over ctrControl, so the list is hidden only if it still
        ' belongs to this label and the AltListActive flag is off.
        If ctrControl.Name = "lblSamtykke" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblSamtykke_ClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblSamtykke.ClickEvent
        ' A click gives the label focus only when it is not already active and no list is open.
        ' That focus raises GotFocus, which opens the list. sender is late-bound here.
        If Me.ActiveControl.Name <> "lblSamtykke" And altList.Visible = False Then
            sender.focus()
        End If
    End Sub

    Private Sub lblSamtykke_MouseLeaveEvent(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles lblSamtykke.MouseLeaveEvent
        ' Unlike the focus events, this handler ignores ValueError.
        If Historikk Then Exit Sub
        ' Queued messages run before the check, so any change they make to ctrControl or
        ' AltListActive is seen below. The other labels' MouseLeave handlers do not do this.
        Application.DoEvents()
        If ctrControl.Name = "lblSamtykke" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblSamtykke_AltList()
        'En spesialtilpasset versjon av generell alt-listeprosedyre for dropdowns
        If Historikk Then Exit Sub
        ' Prosess_AltList takes no arguments. The shared picture and control fields are set just
        ' before the call, so they name this label and picSamtykke when it runs.
        ctrPicture = picSamtykke
        ctrControl = lblSamtykke
        Prosess_AltList()
    End Sub
#End Region

#Region "Event-Prosedyre for lblDiabType"

    Private Sub lblDiabType_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblDiabType.GotFocus
        ' This follows the same guard as lblSamtykke: nothing happens during history or a value
        ' error.
        If Historikk Or ValueError Then
            Exit Sub
        Else
            Sjekknavn = lblDiabType
            Call lblDiabType_AltList()
        End If
    End Sub

    Private Sub lblDiabType_LostFocus(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles lblDiabType.LostFocus
        If Historikk Or ValueError Then
            Exit Sub
        End If
        ' Comparing by Name rather than by reference ties the hide to this label's own name
        ' string.
        If ctrControl.Name = "lblDiabType" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblDiabType_ClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblDiabType.ClickEvent
        ' The name literal must match the control's Name, or a click would refocus the label every
        ' time.
        If Me.ActiveControl.Name <> "lblDiabType" And altList.Visible = False Then
            sender.focus()
        End If
    End Sub

    Private Sub lblDiabType_MouseLeaveEvent(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles lblDiabType.MouseLeaveEvent
        ' This handler has no DoEvents call, so the check uses the state as it is when the mouse
        ' leaves.
        If Historikk Then Exit Sub
        If ctrControl.Name = "lblDiabType" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblDiabType_AltList()
        If Historikk Then Exit Sub
        ' This pairs lblDiabType with picDiabType in the shared fields before the list is
        ' processed.
        ctrPicture = picDiabType
        ctrControl = lblDiabType
        Prosess_AltList()
    End Sub
#End Region

#Region "Event-Prosedyre for lblKurs"

    Private Sub lblKurs_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblKurs.GotFocus
        ' Focus skips during history or a value error. Otherwise lblKurs becomes the field under
        ' check.
        If Historikk Or ValueError Then
            Exit Sub
        Else
            Sjekknavn = lblKurs
            Call lblKurs_AltList()
        End If
    End Sub

    Private Sub lblKurs_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblKurs.LostFocus
        If Historikk Or ValueError Then
            Exit Sub
        End If
        ' The list stays open when focus moves while AltListActive is set.
        If ctrControl.Name = "lblKurs" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblKurs_ClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblKurs.ClickEvent
        ' Focus is forced only when lblKurs is not already the active control and altList is
        ' hidden.
        If Me.ActiveControl.Name <> "lblKurs" And altList.Visible = False Then
            sender.focus()
        End If
    End Sub


    Private Sub lblKurs_MouseLeaveEvent(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles lblKurs.MouseLeaveEvent
        If Historikk Then Exit Sub
        ' A mouse leave from lblKurs hides the list only if the list is currently bound to
        ' lblKurs.
        If ctrControl.Name = "lblKurs" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblKurs_AltList()
        'En spesialtilpasset versjon av generell alt-listeprosedyre for dropdowns
        If Historikk Then Exit Sub
        ' picKurs becomes the shared picture for the list while lblKurs owns it.
        ctrPicture = picKurs
        ctrControl = lblKurs
        Prosess_AltList()
    End Sub
#End Region

#Region "Event-Prosedyre for lblIndremed"

    Private Sub lblIndremed_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblIndremed.GotFocus
        ' The same guard as the other labels applies before lblIndremed opens its list.
        If Historikk Or ValueError Then
            Exit Sub
        Else
            Sjekknavn = lblIndremed
            Call lblIndremed_AltList()
        End If
    End Sub

    Private Sub lblIndremed_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblIndremed.LostFocus
        If Historikk Or ValueError Then
            Exit Sub
        End If
        ' The hide is skipped if ctrControl was moved to another label in the meantime.
        If ctrControl.Name = "lblIndremed" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblIndremed_ClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblIndremed.ClickEvent
        ' Clicking an inactive lblIndremed with no open list routes through GotFocus to open its
        ' list.
        If Me.ActiveControl.Name <> "lblIndremed" And altList.Visible = False Then
            sender.focus()
        End If
    End Sub


    Private Sub lblIndremed_MouseLeaveEvent(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles lblIndremed.MouseLeaveEvent
        If Historikk Then Exit Sub
        ' The ownership test keeps a mouse leave here from closing a list another label opened.
        If ctrControl.Name = "lblIndremed" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblIndremed_AltList()
        'En spesialtilpasset versjon av generell alt-listeprosedyre for dropdowns
        If Historikk Then Exit Sub
        ' picIndremed and lblIndremed are written to the shared fields as a pair, so
        ' Prosess_AltList never sees a mismatched label and picture.
        ctrPicture = picIndremed
        ctrControl = lblIndremed
        Prosess_AltList()
    End Sub
#End Region

#Region "Event-Prosedyre for lblEgenktr"

    Private Sub lblEgenktr_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEgenktr.GotFocus
        ' lblEgenktr opens its list on focus unless Historikk or ValueError is set.
        If Historikk Or ValueError Then
            Exit Sub
        Else
            Sjekknavn = lblEgenktr
            Call lblEgenktr_AltList()
        End If
    End Sub

    Private Sub lblEgenktr_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEgenktr.LostFocus
        If Historikk Or ValueError Then
            Exit Sub
        End If
        ' This hides the list only while lblEgenktr still owns it and AltListActive is off.
        If ctrControl.Name = "lblEgenktr" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblEgenktr_ClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEgenktr.ClickEvent
        ' When a list is already visible, a click here does not steal focus.
        If Me.ActiveControl.Name <> "lblEgenktr" And altList.Visible = False Then
            sender.focus()
        End If
    End Sub


    Private Sub lblEgenktr_MouseLeaveEvent(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles lblEgenktr.MouseLeaveEvent
        If Historikk Then Exit Sub
        ' This ownership check matches the one in lblEgenktr_LostFocus.
        If ctrControl.Name = "lblEgenktr" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblEgenktr_AltList()
        'En spesialtilpasset versjon av generell alt-listeprosedyre for dropdowns
        If Historikk Then Exit Sub
        ' This binds picEgenktr to the shared picture field for this label's list.
        ctrPicture = picEgenktr
        ctrControl = lblEgenktr
        Prosess_AltList()
    End Sub
#End Region

#Region "Event-Prosedyre for lblFkort"

    Private Sub lblFkort_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFkort.GotFocus
        ' lblFkort sets Sjekknavn and opens its list on focus, outside history or a value error.
        If Historikk Or ValueError Then
            Exit Sub
        Else
            Sjekknavn = lblFkort
            Call lblFkort_AltList()
        End If
    End Sub

    Private Sub lblFkort_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFkort.LostFocus
        If Historikk Or ValueError Then
            Exit Sub
        End If
        ' Focus leaving lblFkort hides the list only if lblFkort owns it.
        If ctrControl.Name = "lblFkort" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblFkort_ClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFkort.ClickEvent
        ' The click handler only moves focus. Opening the list is left to GotFocus.
        If Me.ActiveControl.Name <> "lblFkort" And altList.Visible = False Then
            sender.focus()
        End If
    End Sub


    Private Sub lblFkort_MouseLeaveEvent(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles lblFkort.MouseLeaveEvent
        If Historikk Then Exit Sub
        ' A mouse leave from lblFkort follows the same ownership rule.
        If ctrControl.Name = "lblFkort" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblFkort_AltList()
        'En spesialtilpasset versjon av generell alt-listeprosedyre for dropdowns
        If Historikk Then Exit Sub
        ' picFkort is paired with lblFkort before the shared list processing runs.
        ctrPicture = picFkort
        ctrControl = lblFkort
        Prosess_AltList()
    End Sub
#End Region

#Region "Event-Prosedyre for lblFotpuls"

    Private Sub lblFotpuls_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFotpuls.GotFocus
        ' lblFotpuls uses the same focus guard before opening its list.
        If Historikk Or ValueError Then
            Exit Sub
        Else
            Sjekknavn = lblFotpuls
            Call lblFotpuls_AltList()
        End If
    End Sub

    Private Sub lblFotpuls_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFotpuls.LostFocus
        If Historikk Or ValueError Then
            Exit Sub
        End If
        ' The list survives focus loss while AltListActive is set, and when another label owns it.
        If ctrControl.Name = "lblFotpuls" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblFotpuls_ClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblFotpuls.ClickEvent
        ' Focus is moved only if lblFotpuls is not active and altList is hidden.
        If Me.ActiveControl.Name <> "lblFotpuls" And altList.Visible = False Then
            sender.focus()
        End If
    End Sub


    Private Sub lblFotpuls_MouseLeaveEvent(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles lblFotpuls.MouseLeaveEvent
        If Historikk Then Exit Sub
        ' A mouse leave closes the list only when ctrControl still names lblFotpuls.
        If ctrControl.Name = "lblFotpuls" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblFotpuls_AltList()
        'En spesialtilpasset versjon av generell alt-listeprosedyre for dropdowns
        If Historikk Then Exit Sub
        ' This sets picFotpuls and lblFotpuls as the shared pair for Prosess_AltList.
        ctrPicture = picFotpuls
        ctrControl = lblFotpuls
        Prosess_AltList()
    End Sub
#End Region

#Region "Event-Prosedyre for lblVibra"

    Private Sub lblVibra_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblVibra.GotFocus
        ' lblVibra opens its list on focus unless history or a value error blocks it.
        If Historikk Or ValueError Then
            Exit Sub
        Else
            Sjekknavn = lblVibra
            Call lblVibra_AltList()
        End If
    End Sub

    Private Sub lblVibra_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblVibra.LostFocus
        If Historikk Or ValueError Then
            Exit Sub
        End If
        ' The hide is tied to ownership by name and to AltListActive being off.
        If ctrControl.Name = "lblVibra" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblVibra_ClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblVibra.ClickEvent
        ' A click on an inactive lblVibra with no list showing gives it focus.
        If Me.ActiveControl.Name <> "lblVibra" And altList.Visible = False Then
            sender.focus()
        End If
    End Sub

    Private Sub lblVibra_MouseLeaveEvent(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles lblVibra.MouseLeaveEvent
        If Historikk Then Exit Sub
        ' This is the same ownership check as on focus loss.
        If ctrControl.Name = "lblVibra" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblVibra_AltList()
        'En spesialtilpasset versjon av generell alt-listeprosedyre for dropdowns
        If Historikk Then Exit Sub
        ' picVibra is set as the shared picture before lblVibra's list is processed.
        ctrPicture = picVibra
        ctrControl = lblVibra
        Prosess_AltList()
    End Sub
#End Region

#Region "Event-Prosedyre for lblRoyk"

    Private Sub lblRoyk_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblRoyk.GotFocus
        ' lblRoyk sets Sjekknavn and opens its list when focus arrives, outside history or a value
        ' error.
        If Historikk Or ValueError Then
            Exit Sub
        Else
            Sjekknavn = lblRoyk
            Call lblRoyk_AltList()
        End If
    End Sub

    Private Sub lblRoyk_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblRoyk.LostFocus
        If Historikk Or ValueError Then
            Exit Sub
        End If
        ' This hides the list only while lblRoyk owns it and AltListActive is off.
        If ctrControl.Name = "lblRoyk" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblRoyk_ClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblRoyk.ClickEvent
        ' No focus change happens while altList is visible.
        If Me.ActiveControl.Name <> "lblRoyk" And altList.Visible = False Then
            sender.focus()
        End If
    End Sub


    Private Sub lblRoyk_MouseLeaveEvent(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles lblRoyk.MouseLeaveEvent
        If Historikk Then Exit Sub
        ' A mouse leave here leaves other labels' lists untouched.
        If ctrControl.Name = "lblRoyk" Then
            If AltListActive = False Then Call HideAltList(ctrControl.Name)
        End If
    End Sub

    Private Sub lblRoyk_AltList()
        'En spesialtilpasset versjon av generell alt-listeprosedyre for dropdowns
        If Historikk Then Exit Sub
        ' lblRoyk is paired with picRoyk in the shared fields before processing.
        ctrPicture = picRoyk
        ctrControl = lblRoyk
        Prosess_AltList()
    End Sub
#End Region

#Region "Event-Prosedyre for lblMosjon"

    Private Sub lblMosjon_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMosjon.GotFocus
        ' lblMosjon is guarded like the other labels and hands off to its own AltList method,
        ' which is not in this part of the class.
        If Historikk Or ValueError Then
            Exit Sub
        Else
            Sjekknavn = lblMosjon
            Call lblMosjon_AltList()
        End If
    End Sub

#End Region

#End Region
End Class
