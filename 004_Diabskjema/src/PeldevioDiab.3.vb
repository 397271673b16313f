' Runs the diabetes form: it loads and pre-fills the data, saves it, and shuts the whole program
' down when the form closes. DefInstance lazily gives one shared form. Load fills the fields and
' then snapshots some of their values. SaveData sets blnSkalLagre and calls Close. FormClosing
' reads that flag to choose between saving, asking the user and cancelling, and then releases the
' database and ends the process. KeyDown maps keys to focus changes, the Escape handling and a
' RoSa start.
Option Strict Off
Option Explicit On

Imports Diabskjema.modSkjSjekk
Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form
	
	Public Shared Property DefInstance() As PeldevioDiab
		Get
			' A disposed form is replaced as well, so reopening after a close yields a fresh
			' instance. m_InitializingDefInstance is True only while the constructor runs.
			If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
				m_InitializingDefInstance = True
				m_vb6FormDefInstance = New PeldevioDiab()
				m_InitializingDefInstance = False
			End If
			DefInstance = m_vb6FormDefInstance
		End Get
		Set(ByVal Value As PeldevioDiab)
			m_vb6FormDefInstance = Value
		End Set
	End Property
	
	Private Sub PeldevioDiab_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
		Dim varSvar As Object, blnTmp As Boolean
		' Clears the stored Id setting before any saving, on every close that is not cancelled.
		SaveSetting("Dormelix", "Diabskjema", "Id", "")
		
		' In RoSa mode the close never prompts. Data is saved and confirmed only when SaveData set
		' blnSkalLagre first.
		If blnRosaModus Then
			If blnSkalLagre Then
				SjekkFeltEndret()
				LagreDiabData_RoSa()
                MsgBox("RoSa skjema ble lagret!", MsgBoxStyle.Information, "VALNEVIK diabetesskjema")
            
            End If
        Else
            ' SjekkFeltEndret's result tells whether fields changed. It decides below whether an
            ' unsaved close needs confirmation.
            blnTmp = SjekkFeltEndret()
            
            If Not blnSkalLagre Then
                If blnTmp Then
                    varSvar = MsgBox("Det er gjort endringer i diabetesbildet. Vil du virkelig avbryte uten å lagre endringene?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, "VALNEVIK diabetesskjema")
                    
                    If varSvar = MsgBoxResult.Yes Then
                    Else
                        ' Answering No cancels the close and returns before the cleanup below, so
                        ' the form stays open with its data intact.
                        e.Cancel = True
                        Exit Sub
                    End If
                End If
            Else
                LagreDiabData()
            End If
        End If
        
        LoggStatus("Avslutter skjema")
		Try
			' Closing the print file number is wrapped because it may not be open. Any error here
			' is ignored.
			FileClose(PrintNr)
		Catch ex As Exception
		End Try
		AApneDB()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
		' Opening and then closing the database, with DoEvents around each step, runs on every
		' completed close, whether or not anything was saved.
		LukkDB()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        frmHjelp.Dispose()
		Me.Dispose()
		' Application.Exit and End terminate the whole process, so this form's close always ends
		' the program.
		System.Windows.Forms.Application.Exit()
		End
	End Sub
	
	Private Sub PeldevioDiab_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Loading stays True until near the end of the handler.
        Loading = True
        LoggStatus("Starter Load Diabskjema")

        lblFasteMedisiner.Text = ""
        lblRoSa.Visible = False
        KeyPreview = True
        dblBackColor = 15658734
        ChangeColor()
        Tekstnavn = Nothing
        System.Windows.Forms.Application.DoEvents()
        blnStoppSkjema = False
        blnNormalAvslut = False
        blnKaltFraUnload = False
        ' Today's date is formatted and parsed back, which drops the time part, before FinnOmr
        ' runs. This happens only when JournalOmr is still empty.
        If JournalOmr = "" Then
            DagensDato = System.DateTime.Parse(Today.ToString("yyyy/MM/dd"))
            FinnOmr()
        End If
        LoggStatus("Ferdig med dagens dato")
        Try
            ' A missing or unreadable logo file is ignored, and the form loads without it.
            imaValnevik.Image = Image.FromFile(ProgramOmr & "\Bilder\Valnevik.gif")
        Catch ex As Exception
        End Try
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.AppStarting
        LoggStatus("Starter SetSpread")
        SetSpread()
        LoggStatus("Starter ByggGrid")
        ByggGrid()
        LoggStatus("Ferdig med Spread")
        CenterToScreen()
        System.Windows.Forms.Application.DoEvents()
        SettBehandlingsMaal()
        ' An empty or "0" height takes SistHoyde if it is positive. A filled height is replaced
        ' only when the last height is dated later. For example, SkjemaDato 1 March and
        ' SisteHoydeDato 5 March give DateDiff 4, which is above 0, so the field is overwritten.
        If Trim(txtHoyde.Text) = "" Or Trim(txtHoyde.Text) = "0" Then
            If SistHoyde > 0 Then
                txtHoyde.Text = SistHoyde.ToString()
            End If
        Else
            If DateDiff(DateInterval.Day, SkjemaDato, SisteHoydeDato) > 0 Then
                If SistHoyde > 0 Then
                    txtHoyde.Text = SistHoyde.ToString()
                End If
            End If
        End If
        SetGridBMI()
        ' Weight and blood pressure are pre-filled only when their latest date falls in the
        ' current year. Unlike height, an empty weight takes SistVekt without a positive check.
        If SisteVektDato.ToString("yyyy") = Now.ToString("yyyy") Then
            If Trim(txtVekt.Text) = "" Or Trim(txtVekt.Text) = "0" Then
                txtVekt.Text = SistVekt.ToString()
            Else
                If DateDiff(DateInterval.Day, SkjemaDato, SisteVektDato) > 0 Then
                    txtVekt.Text = SistVekt.ToString()
                End If
            End If
        End If
        If SistBTdato.ToString("yyyy") = Now.ToString("yyyy") Then
            If Trim(txtBT.Text) = "" Then
                txtBT.Text = SistBT
            Else
                If DateDiff(DateInterval.Day, SkjemaDato, SistBTdato) > 0 Then
                    txtBT.Text = SistBT
                End If
            End If
        End If
        BeregnBMI()

        ' A stop requested during the loading steps closes the form and ends the process
        ' immediately.
        If blnStoppSkjema Then
            Me.Close()
            End
        End If

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        ' The change flags are cleared after the pre-filling, so values copied in above do not
        ' count as user edits.
        xblnEndret = False
        blnSkalLagre = False
        altList.Visible = False
        etxtEnter.Visible = False
        If Historikk Then
            chkFastMed.Visible = False
        Else
            chkFastMed.Visible = True
            ' LoadedForms is incremented at the end of this handler, so automatic fixed medicines
            ' run only while it is below 2.
            If LoadedForms < 2 Then
                If chkFastMed.CheckState = System.Windows.Forms.CheckState.Checked Then
                    AutoFasteMedisiner()
                End If
            End If
        End If

        FormLoad = True
        SjekkInnhold(10)
        FormLoad = False

        ctrControl = lblX
        ctrPicture = picX
        ' Keeps the loaded height, blood pressure, weight and BMI text in xML0 slots 4, 6, 7 and
        ' 8.
        xML0(4) = txtHoyde.Text
        xML0(6) = txtBT.Text
        xML0(7) = txtVekt.Text
        xML0(8) = txtKMI.Text


        If chkFastMed.CheckState = System.Windows.Forms.CheckState.Checked Then
        End If

        If BekreftetO = 1 Then
            lblBekreft.Visible = False
            btnBekreft.Visible = False
        End If

        If lblFasteMedisiner.Text.Trim = "" Then
            HentInfodocFastMed(False)
        End If
        AdjustControls()
        If lblBekreft.Visible Then
            btnBekreft.BringToFront()
        Else
            cmbHistorikk.BringToFront()
        End If
        ' Both xML0 and xML1 get the same date labels, so these two slots start out equal.
        xML0(62) = tlblBTdato.Text
        xML0(63) = tlblVektDato.Text
        xML1(62) = tlblBTdato.Text
        xML1(63) = tlblVektDato.Text

        LoadedForms += 1

        tlblM_KolRatio.Text = "Kol/HDL-ratio " & "    <"

        tlblM_LDL.Text = "LDL                 " & " <"
        tlblM_Trigl.Text = "Triglyserdier " & "      <"
        tlblM_BT.Text = "Blodtrykk " & "   <"
        tlblM_Vekt.Text = "Vekt " & "          <"

        Loading = False

        '------------------------------------------------------------------------
        'Viser versjonsnummer 
        Dim Filnavn As String = Application.ExecutablePath
        Dim FilDato As String = GetPEDate(Filnavn)
        ' The date from GetPEDate is appended only when it has at least 10 characters, and only
        ' those first 10 are used.
        If FilDato.Length >= 10 Then
            Me.Text += " versjon " & FilDato.Substring(0, 10)
        End If

    End Sub


    Private Sub cmdAvbryt_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAvbryt.Click
        ' In history mode this button returns the combo to its first entry instead of closing.
        If Historikk Then
            cmbHistorikk.SelectedIndex = 0
        Else

            ' Close fires FormClosing, which saves only if blnSkalLagre was set.
            blnNormalAvslut = True
            Me.Close()
        End If

    End Sub
    
    Private Sub cmdHjelp_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim Tekstfil As String
        Try
            ' Each click builds a new help window, and any failure to load the text file is shown
            ' to the user.
            frmHjelp = New frmHjelp
            Tekstfil = Application.StartupPath & "\Tekster\Info_oppf.rtf"
            frmHjelp.rtfBoks.LoadFile(Tekstfil, RichTextBoxStreamType.RichText)
            frmHjelp.Show()
            frmHjelp.TopMost = True
            frmHjelp.Focus()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation, "VALNEVIK diabetesskjema")
        End Try

    End Sub
    Private Sub SaveData()
        Dim resultat As Boolean
        ' Setting blnSkalLagre makes the Close at the end of this method take FormClosing's saving
        ' branch.
        blnSkalLagre = True
        LagreAvslutt = False
        resultat = SjekkFeltEndret()
        If blnRosaModus Then
        Else
        End If
        Dim Notat As String
        Notat = LagNotat("PeldevioDiab")
        blnNormalAvslut = True

        Me.TopMost = False
        AApneDB()
        Try
            ' Creating the table fails once it exists, and that exception is ignored, so the query
            ' below always has a table.
            SQLsetn = "create table tblSkjulDialog (BrukerID Text(6)) ;"
            dbNOKL2skj.Execute(SQLsetn)

        Catch ex As Exception
            'tabell eksisterer allerede
        End Try

        If Not blnRosaModus Then
            Dim funnet As Boolean
            funnet = False

            ' The operator sign is passed as a query parameter, and the loop confirms an exact
            ' match. If no row matches, the frmLimInn dialog is shown modally before closing
            ' continues.
            SQLsetn = "PARAMETERS pBrukerID Text ( 255 ); select BrukerID from tblSkjulDialog Where BrukerID=[pBrukerID] ;"
            Dim qdfSkjul As DAO.QueryDef = dbNOKL2skj.CreateQueryDef("", SQLsetn)
            qdfSkjul.Parameters("pBrukerID").Value = OperatorSign
            recTmp = qdfSkjul.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)
            With recTmp
                If .RecordCount > 0 Then .MoveFirst()

                Do While Not .EOF()
                    If .Fields("BrukerID").Value = OperatorSign Then
                        funnet = True
                        Exit Do
                    End If
                    .MoveNext()
                Loop
            End With

            If Not funnet Then
                Dim frmDialog As New frmLimInn
                frmDialog.StartPosition = FormStartPosition.CenterScreen
                frmDialog.TopMost = True
                frmDialog.Button1.Focus()
                frmDialog.ShowDialog()

            End If


        End If

        If Avtale <> "" Then
            Notat = Notat & vbCrLf & "Avtale med pasienten:" & vbCrLf & Avtale

        End If

        ' RoSa mode clears the note, so the clipboard is left untouched.
        If blnRosaModus Then
            Notat = ""
        End If

        If Trim(Notat) <> "" Then
            Try
                ' The True argument keeps the note on the clipboard after the program exits, which
                ' happens when the close below completes.
                System.Windows.Forms.Clipboard.SetDataObject(Notat, True)
            Catch
            End Try
        End If


        Me.Close()

    End Sub

    Private Sub cmdPrint_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdPrint.Click
        PrintDialog1.Document = PrintDocument1
        ' The screen is captured before the print dialog opens. Printing happens only when the
        ' dialog returns OK.
        CaptureScreen()
        Dim DialogResult As DialogResult = PrintDialog1.ShowDialog()

        If DialogResult = DialogResult.OK Then PrintDocument1.Print()

    End Sub
    
    Private Sub PeldevioDiab_KeyDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        ' Integer division by &H10000 moves the modifier bits of KeyData down. Shift alone gives
        ' 1, Ctrl gives 2 and Alt gives 4.
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        LoggStatus("PeldevioDiab_KeyDown event")

        Select Case KeyCode
            Case System.Windows.Forms.Keys.Escape
                ' Escape hides both the choice list and the entry box.
                HideAltList("EscKey")
                HideEnterBox("EscKey")
            Case System.Windows.Forms.Keys.ShiftKey
                ' ShiftKey is set here and read by the F11 case. The list's TabIndex is lowered by
                ' one but is never taken below 0.
                ShiftKey = True
                If altList.TabIndex > 0 Then altList.TabIndex = altList.TabIndex - 1
            Case Asc("1") And Shift = 4
                lblSamtykke.Focus()
            Case Asc("A") And Shift = 4
                lblSamtykke.Focus()
            Case Asc("2") And Shift = 4
                txtBT.Focus()
            Case Asc("B") And Shift = 4
                txtBT.Focus()
            Case Asc("3") And Shift = 4
                lblForeldreBarn.Focus()
            Case Asc("C") And Shift = 4
                lblForeldreBarn.Focus()
            Case Asc("4") And Shift = 4
                lblKost.Focus()
            Case Asc("D") And Shift = 4
                lblKost.Focus()
            Case Asc("5") And Shift = 4
                lblHjerte.Focus()
            Case Asc("E") And Shift = 4
                lblHjerte.Focus()
            Case Asc("6") And Shift = 4
                txtM_HbA1c.Focus()
            Case Asc("F") And Shift = 4
                txtM_HbA1c.Focus()
            Case Asc("7") And Shift = 4
                AxvaSpread1.Focus()
            Case Asc("G") And Shift = 4
                AxvaSpread1.Focus()
            Case Asc("I") And Shift = 4
                cmdHjelp.Focus()
            Case Asc("P") And Shift = 4
                cmdPrint.Focus()
            Case System.Windows.Forms.Keys.LButton
                LoggStatus("PeldevioDiab_KeyDown: ShiftKey=" & ShiftKey.ToString & ". Keys=" & System.Windows.Forms.Keys.KeyCode.ToString)
            Case System.Windows.Forms.Keys.F11 And ShiftKey
                StartRosa()
        End Select
    End Sub
    

End Class
