Option Strict Off
Option Explicit On
Partial Friend Class frmVelgLab
	Inherits System.Windows.Forms.Form

	Dim recOperator As DAO.Recordset
	Dim recLabGrupper As DAO.Recordset
	Dim linje As String

#Region "Upgrade Support "
	Private Shared m_vb6FormDefInstance As frmVelgLab
	Private Shared m_InitializingDefInstance As Boolean
	Public Shared Property DefInstance() As frmVelgLab
		Get
			' Lazily builds the default instance and rebuilds it after the form is disposed. The
			' flag is raised around the constructor call so that New registers this instance as
			' the default.
			If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
				m_InitializingDefInstance = True
				m_vb6FormDefInstance = New frmVelgLab()
				m_InitializingDefInstance = False
			End If
			DefInstance = m_vb6FormDefInstance
		End Get
		Set(ByVal Value As frmVelgLab)
			m_vb6FormDefInstance = Value
		End Set
	End Property
#End Region
	
	
	Private Sub frmVelgLab_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim strLocalNOKLUSdirPfad As String
		
        Me.CenterToScreen()

        'leser inn filbane for VALNEVIK-katalogen på den lokale maskinen
        strLocalNOKLUSdirPfad = ".." & "\Dormelix.ini"
        strLocalNOKLUSdirPfad = LesIniFile(strLocalNOKLUSdirPfad, "W3server", "LocalNOKLUSdir")
        ' A missing ini key is treated as empty. The ini path is set only when the key has a
        ' value.
        If strLocalNOKLUSdirPfad Is Nothing Then
            strLocalNOKLUSdirPfad = ""
        End If
        If Not strLocalNOKLUSdirPfad = "" Then
            DormelixIniPath = ".." & "\Dormelix.ini"
        End If

        ' As for Dormelix.ini: ..\Mediata.ini when it names the local folder, else Mediata.ini in the Windows folder.
        If LesIniFile("..\Mediata.ini", "IDserver", "LocalNOKLUSdir") <> "" Then MediataIniPath = "..\Mediata.ini"

        'Få nødvendig informasjon om det lokale og sentrale miljøet
        FinnOmr()

        'Skriver status til skjemaet
        SkrivStatus("Leter etter kontorets prøver...")
        ' Show, Refresh and DoEvents let the form, status text and wait cursor appear before the
        ' long work that follows, which runs inside Load.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Show()
        Refresh()
        System.Windows.Forms.Application.DoEvents()

        'Fyll prøveregisteret for valgt lab
        LagFyllDatabase(0)

        'Fyll fanene
        SkrivStatus("Skriver til VALNEVIK-databasen 2 ...")
        Me.Refresh()
        System.Windows.Forms.Application.DoEvents()

        FyllLabTxt()

        'Prøv å koble prøvene automatisk
        SkrivStatus("Kobler prøver automatisk...")
        Me.Refresh()
        System.Windows.Forms.Application.DoEvents()
        KobleAutoMR()

        cmdSign.Visible = False
        lstOperator.Visible = False
        SkrivStatus("Prøvene funnet, gjør dine valg!")
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub
	
	
	Private Sub cmdAvslutt_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAvslutt.Click
		Me.Close()
	End Sub
	
	
	Private Sub cmdFjern_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFjern.Click
        ' Because this is constant True, only the string comparison on column 1 of the list item
        ' is used.
        Const blKol0IsProveId As Boolean = True
        Dim inxSelectedIndex As Short
		Dim strProvePartNo As String
		Dim strProveText As String
		Dim intProveId As Integer
		
		strProvePartNo = ""
		strProveText = ""
		intProveId = 0
		
		AApneDB()

        'Velg hva som skal fjernes.

        inxSelectedIndex = lstBrukerTxt.SelectedIndex
        If inxSelectedIndex > -1 Then
            'Ta bort den uthevede linjen.
            If blKol0IsProveId = True Then
                strProvePartNo = lstBrukerTxt.Items.Item(lstBrukerTxt.SelectedIndex)(1)
            Else
                strProveText = lstBrukerTxt.Items(lstBrukerTxt.SelectedIndex)(1)
                intProveId = lstBrukerTxt.Items(lstBrukerTxt.SelectedIndex)(1)
            End If

            'Åpner tabell med brukervalg.
            recValgLab = dbDiab.OpenRecordset("tblValgGruppeLab", DAO.RecordsetTypeEnum.dbOpenTable)

            With recValgLab
                If .RecordCount > 0 Then
                    .MoveFirst()
                    Do Until .EOF
                        If blKol0IsProveId = True Then
                            'Ta bort den uthevede linjen.
                            If .Fields("ProveID").Value.ToString = strProvePartNo Then
                                .Edit()
                                ' Removing a test marks its row with Labgruppe -1 rather than
                                ' deleting it. cmdLeggTil reuses such rows. Only the first
                                ' matching row is changed.
                                .Fields("Labgruppe").Value = -1
                                .Update()
                                Exit Do
                            End If
                        Else
                            If .Fields("ProveID").Value = intProveId Then
                                .Edit()
                                .Fields("Labgruppe").Value = -1
                                .Update()
                                Exit Do
                            End If
                        End If
                        .MoveNext()
                    Loop
                End If
                .Close()
            End With
        End If

        'Fyll brukertxt. Uten å oppdatere databasen.
        FyllBrukerTxt()

        recValgLab = Nothing
        LukkDB()
	End Sub
	
	
	Private Sub cmdLeggTil_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdLeggTil.Click
		Const blKol0IsProveId As Boolean = True
		Dim inxSelectedIndex As Short
        Dim strFjerdePartNr As String
        Dim lngProveId As Integer
        Dim blProveFinnes As Boolean
		
		strFjerdePartNr = ""
		lngProveId = 0
		
		'Må ha valgt gruppe for å bruke denne knappen.
		If LabGr = 0 Then
			MsgBox("Du må først velge lab-gruppe!", MsgBoxStyle.OkOnly, "Prøveregistrering feilet")
			Exit Sub
		End If

		'Må ha valgt en prøve i prøveregisteret.
		If lstLabTxt.SelectedIndex < 0 Then
			Exit Sub
		End If
		
		AApneDB()
		
		'Velg id for denne prøven.
        If blKol0IsProveId = True Then
		    strFjerdePartNr = lstLabTxt.Items.Item(lstLabTxt.SelectedIndex)(1).ToString
		Else
		    lngProveId = lstLabTxt.Items(lstLabTxt.SelectedIndex)(1)
		End If
		
		'Velg prøvenavn
        Dim strProveBeskrivelse As String = lstLabTxt.Items.Item(lstLabTxt.SelectedIndex)(0)
        ' Keeps the text before the first tab. For example, "ABC" & vbTab & "rest" gives "ABC".
        ' Each item text must contain a tab.
        strProveBeskrivelse = Microsoft.VisualBasic.Left(strProveBeskrivelse, InStr(strProveBeskrivelse, vbTab) - 1)
		
		'Oppretter nødvendige recordaksessobjekter. For å legge til data.
        recValgLab = dbDiab.OpenRecordset("tblValgGruppeLab", DAO.RecordsetTypeEnum.dbOpenTable)

        With recValgLab
            'Velger første linjen.
            If .RecordCount > 0 Then
                .MoveFirst()
            End If

            'Sjekker at det ikke finnes noen prøve registrert fra før.
            'Finn ut om prøven er registrert fra før.
            blProveFinnes = False
            ' When the table is empty, EOF is already true, so the loop is skipped and a new row
            ' is added.
            Do Until .EOF
                If blKol0IsProveId = True Then
                    If .Fields("ProveID").Value = strFjerdePartNr Then
                        If .Fields("Labgruppe").Value = -1 Then 'om prøven er "fjern", bruk linjen på nytt
                            blProveFinnes = True
                            Exit Do
                        Else
                            ' The recordset and database are closed before this early exit,
                            ' because the normal path closes them only at the end.
                            .Close()
                            LukkDB()
                            linje = "Prøven finnes allerede i en gruppe. Dersom du prøver å skifte gruppe, må du fjerne prøven først."
                            MsgBox(linje, MsgBoxStyle.OkOnly, "Prøveregistrering feilet")
                            Exit Sub
                        End If
                    End If
                Else
                    If .Fields("ProveID").Value = lngProveId Then
                        If .Fields("Labgruppe").Value = -1 Then 'om prøven er "fjern", bruk linjen på nytt
                            blProveFinnes = True
                            Exit Do
                        Else
                            .Close()
                            LukkDB()
                            linje = "Prøven finnes allerede i en gruppe. Dersom du prøver å skifte gruppe, må du fjerne prøven først."
                            MsgBox(linje, MsgBoxStyle.OkOnly, "Prøveregistrering feilet")
                            Exit Sub
                        End If
                    End If
                End If
                .MoveNext()
            Loop

            ' A row marked -1 for the same test is reused in place. Otherwise a new row is added,
            ' so each test has at most one row.
            If blProveFinnes = True Then
                .Edit()
            Else
                .AddNew()
            End If
            .Fields("Labgruppe").Value = LabGr
            .Fields("Signatur").Value = " " 'midlertidig
            .Fields("Navn").Value = strProveBeskrivelse
            If blKol0IsProveId = True Then
                .Fields("ProveID").Value = strFjerdePartNr
            Else
                .Fields("ProveID").Value = lngProveId
            End If
            .Update()

            .Close()
        End With

        'Fyll brukertxt. Uten å oppdatere databasen.
        FyllBrukerTxt()

        recValgLab = Nothing
        LukkDB()
	End Sub

	Private Sub lstLabGr_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstLabGr.SelectedIndexChanged
		Dim grNr2 As String
		
		'Trim the "item" (from listbox lstLabgr).
		linje = Trim(lstLabGr.Text)

		'Grab the last 6 characters in the "item". The labnumber.
        grNr2 = Microsoft.VisualBasic.Right(linje, 6)
		grNr2 = Trim(grNr2)
        ' Reset first, so a line without a numeric group number leaves LabGr at 0, and cmdLeggTil
        ' then refuses to add.
        LabGr = 0
		
		If IsNumeric(grNr2) Then
			LabGr = grNr2
		End If

		'the first part of the item is the name of the group
		grNr2 = Microsoft.VisualBasic.Left(linje, 50)
		grNr2 = Trim(grNr2)
		'put the text into the forms prover label
		lblProveOverskr.Text = grNr2
		' FyllBrukerTxt reads the database, so it is opened just around the call.
		AApneDB()
		FyllBrukerTxt()
		LukkDB()
	End Sub
	
	
	Private Sub txtKontorKode_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtKontorKode.Leave
		If IsDBNull(Me.txtKontorKode.Text) Then
            
		Else
			If txtKontorKode.Text = "" Then
				Exit Sub
			End If
			' Accepts at most 4 characters that IsNumeric allows. Otherwise the box is cleared and
			' focus returns.
			If Not IsNumeric(txtKontorKode.Text) Or Len(txtKontorKode.Text) > 4 Then
				MsgBox("Kontorkode skal være numerisk, og max 4 sifre! Prøv igjen!", MsgBoxStyle.OkOnly, "Feil i Gruppenummer")
				txtKontorKode.Text = ""
				txtKontorKode.Focus()
				Exit Sub
			End If
			KontorKode = CInt(txtKontorKode.Text)
		End If
	End Sub
	
End Class
