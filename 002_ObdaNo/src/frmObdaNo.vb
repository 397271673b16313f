Imports RaltaZa.Functions.Utilities

''' <summary>
''' Main form of the report program. At load it checks the smartcard signature and fills in a
''' default date range. It lets the user pick one of three reports with radio buttons. When a report
''' is requested it validates the user signature and the dates, builds a local report database named
''' after the signature, runs the chosen report and deletes that file. Most state is shared with the
''' rest of the program through module-level variables such as BrSign, Stjerne, intRappNr,
''' blnByggAvbrutt and the Bygg date fields.
''' </summary>
Friend Class frmObdaNo
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Default instance kept in the VB6 style. It is set by the constructor or made on demand by
	''' DefInstance.
	''' </summary>
	Private Shared m_vb6FormDefInstance As frmObdaNo
	''' <summary>
	''' True only while DefInstance itself constructs a new form, so that the constructor adopts
	''' exactly that form as the default instance.
	''' </summary>
	Private Shared m_InitializingDefInstance As Boolean
	Private SignMeld As String
	''' <summary>
	''' Position of the first asterisk in the signature text, set by txtSign_TextChanged.
	''' </summary>
	Private kpos As Short
    Private intAar As Short
    Private strAar As String
    ''' <summary>
    ''' Set by FraTilDato when either date cannot be parsed. cmdVisRapport_Click reads it right
    ''' after that call and stops before any database is built.
    ''' </summary>
    Private blnDatoFeil As Boolean
	''' <summary>
	''' Help texts shown in lblHjelpetext by the radio buttons, one each for report numbers 1, 2 and
	''' 3.
	''' </summary>
	Private strHjelpetext1 As String = "Enkel pasientliste: Lister opp pasienter der diabetesdiagnosen har vært brukt i angitt tidsintervall. Listen viser kjønn, alder, diabetestype, om pasienten har samtykket til diabetesregisteret og når diabetesskjemaet sist var utfylt."
	Private strHjelpetext2 As String = "Detaljert pasienttabell: Viser alle pasienter og variabler som er registrert i diabetesskjema i angitt tidsintervall."
	Private strHjelpetext3 As String = "Utførte prosedyrer og behandlingsmål: Viser andelen som har fått utført viktige prosedyrer, gjennomsnittsverdier og behandlingsmål."

	''' <summary>
	''' Runs the My.Forms instance of this form. Because the entry point is declared in this class,
	''' the constructor registers that instance as the default instance.
	''' </summary>
	<System.STAThread()> Public Shared Sub Main()
		System.Windows.Forms.Application.Run(My.Forms.frmObdaNo)
	End Sub

	Public Sub New()
		MyBase.New()
		' Only the first form created becomes the default instance; later instances leave it
		' unchanged.
		If m_vb6FormDefInstance Is Nothing Then
			If m_InitializingDefInstance Then
				m_vb6FormDefInstance = Me
			Else
				' Any failure while reading the entry point is swallowed, and the default instance
				' then stays unset.
				Try
					'Første instans av oppstartsformen blir standardinstansen
					If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
						m_vb6FormDefInstance = Me
					End If
				Catch
				End Try
			End If
		End If
		InitializeComponent()
		System.Windows.Forms.Application.EnableVisualStyles()
		System.Windows.Forms.Application.DoEvents()
	End Sub

	''' <summary>
	''' Returns the default form, making a new one when none exists or the stored one is disposed,
	''' for example after it was closed.
	''' </summary>
	Public Shared Property DefInstance() As frmObdaNo
		Get
			If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
				m_InitializingDefInstance = True
				m_vb6FormDefInstance = New frmObdaNo()
				m_InitializingDefInstance = False
			End If
			DefInstance = m_vb6FormDefInstance
		End Get
		Set(ByVal Value As frmObdaNo)
			m_vb6FormDefInstance = Value
		End Set
	End Property
	
	Private Sub frmObdaNo_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		txtSign.Text = "" 'Tom smartkortsignatur

        'Sjekker smartkortsignatur
        Dim FullSignatur As String
        ' A result with no comma splits into one element and is treated as no smartcard login, so
        ' the program ends at once.
        Dim AllSign As String() = Split(SmartcardSign.GetSmartcardSignature(), ",")
        If AllSign.Length = 1 Then
            MsgBox("Av hensyn til personvernet kan diabetesrapportene bare åpnes med innlogging med smartkort fra Buypass.", MsgBoxStyle.Exclamation, "Mine diabetespasienter")
            End
        End If
        ' Element 1 holds the holder after "CN=" and element 2 the serial number. For "x, CN=NAME,
        ' SERIALNUMBER=123" this gives "NAME" and "SN=123".
        Dim SignatureHolder As Object = AllSign(1).Trim().Replace("CN=", "")
        Dim SerialNumber As Object = AllSign(2).Trim().Replace("SERIALNUMBER", "SN")
        FullSignatur = "Digital signatur: " & SignatureHolder & " (" & SerialNumber & ")"

        'Standard utseende formen:
        Me.CenterToScreen()

        AktueltVindu = Me
        Dim pasdir As String
        Dim dormelixini As String = "..\Dormelix.ini"
        ' Reads LocalNOKLUSdir from the SXserver section of the ini file one folder up. A Nothing
        ' result is turned into an empty string so the comparison below works.
        pasdir = LesIniFile(dormelixini, "SXserver", "LocalNOKLUSdir")
        If pasdir Is Nothing Then pasdir = ""
        If pasdir <> "" Then DormelixIniPath = "..\Dormelix.ini" 'Tilbake til standard

        Dim Nadd As Date
        ' The default range runs from two years back plus one day up to today. Both fields are
        ' written as day.month.year without zero padding.
        Nadd = DateAdd(DateInterval.Year, -2, Now())
        Nadd = DateAdd(DateInterval.Day, 1, Nadd)
        txtFraDatoR.Text = Nadd.Day & "." & Nadd.Month & "." & Nadd.Year
        txtTilDatoR.Text = Now.Day & "." & Now.Month & "." & Now.Year

        FinnOmr()
		If Logging = True Then StartLoggFil()
		
		' Backslashes are turned into forward slashes before loading. Image.FromFile throws if the
		' logo file is missing.
		imaLogo.Image = System.Drawing.Image.FromFile((ProgramOmr & "\Bilder\Valnevik.gif").Replace("\", "/"))
		
		cmdAdm.Visible = False
		
		
		Dim SamleOverskrift As Boolean = False
		Dim blnListeTab As Boolean = True
        txtStatus.Text = "SYSTEM X"

        Dim AvdTabell As Boolean = False
        Dim BrukSynligeKol As Boolean = False
        Dim BedriftsNummer As Boolean = False

        ' The status line wraps the system name written just above into a sentence.
        txtStatus.Text = "Versjon basert på " & txtStatus.Text & " journalsystem"

		' Checking this button fires RButListe_CheckedChanged, which selects report 1, enables the
		' report button and shows the first help text.
		RButListe.Checked = True
        ' Stays True until cmdVisRapport_Click sets it to False at the start of a run.
        blnByggAvbrutt = True 'OBS viktig for dImport.vb
		Me.Refresh() 'Skjermoppdatering
		Me.BringToFront()
	End Sub
	
	Private Sub cmdAdm_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdm.Click
		Dim pcmd As String
		' The admin program is looked for in DormelixOmr and started with one argument. If it is
		' absent, a message is shown instead.
		pcmd = DormelixOmr & "\VelgLab.exe"
		If System.IO.File.Exists(pcmd) Then
			Shell(DormelixOmr & "\VelgLab.exe /ValnevikDiabetes", AppWinStyle.NormalFocus)
		Else 
			MsgBox("Finner ikke adm.program!", , " ")
		End If
	End Sub
	
	Private Sub cmdAvslutt_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAvslutt.Click
		System.Windows.Forms.Application.Exit()
	End Sub
	
    ''' <summary>
    ''' Checks each date on its own through SjekkDatofelt, where an empty result means it could not
    ''' be parsed, so both errors can be reported. On success it stores the parsed text and its SQL
    ''' forms for the "SX" and "ACC" targets. When InnRapport is True the form fields are rewritten
    ''' with the parsed value and used as heading dates. A failed field is cleared and focused.
    ''' </summary>
    Sub FraTilDato(ByVal InnRapport As Boolean, ByVal InnFraDato As String, ByVal InnTilDato As String)
		blnDatoFeil = False
		Dim tmpDato As String
        If IsDBNull(InnFraDato) = True Then tmpDato = ""
        If InnFraDato = "" Then tmpDato = ""
        ' Only the result of SjekkDatofelt decides the branch below.
        tmpDato = SjekkDatofelt(InnFraDato)
        If tmpDato = "" Then
            MsgBox("Klarer ikke å gjenkjenne " & InnFraDato & " som en dato. Formen 010112 eller 01.01.2012 vil virke.", , "Feil i Fra-Dato")
            blnDatoFeil = True
            If InnRapport = True Then
                txtFraDatoR.Text = ""
                txtFraDatoR.Focus()
            End If
            If InnRapport = False Then
            End If
        Else
            If InnRapport = True Then
                txtFraDatoR.Text = tmpDato
                strOverskriftFraDato = tmpDato
            Else
            End If
            ' These values change only on success. After a failure they keep earlier values, but
            ' blnDatoFeil stops the caller first.
            DatoFraBygg = tmpDato
            ByggFraDato = ByggSQLDato(DatoFraBygg, "SX")
            ByggFraDatoAcc = ByggSQLDato(DatoFraBygg, "ACC")
        End If

        If IsDBNull(InnTilDato) = True Then tmpDato = ""
        If InnTilDato = "" Then tmpDato = ""
        tmpDato = SjekkDatofelt(InnTilDato)
        If tmpDato = "" Then
            MsgBox("Klarer ikke å gjenkjenne " & InnTilDato & " som en dato. Formen 311212 eller 31.12.2012 vil virke.", , "Feil i Til-Dato")
            blnDatoFeil = True
            If InnRapport = True Then
                txtTilDatoR.Text = ""
                txtTilDatoR.Focus()
            End If
            If InnRapport = False Then
            End If
        Else
            If InnRapport = True Then
                txtTilDatoR.Text = tmpDato
                strOverskriftTilDato = tmpDato
            Else
            End If
            DatoTilBygg = tmpDato
            Dim tmpAcc As Boolean = False
            ByggTilDato = ByggSQLDato(DatoTilBygg, "SX")
            ByggTilDatoAcc = ByggSQLDato(DatoTilBygg, "ACC")
        End If
    End Sub
	
	
	Private Sub vaSpread2_Advance( ByVal AdvanceNext As Boolean)
	End Sub
	
	Private Sub Label9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label9.Click
	End Sub
	
	
	Private Sub fpSpread1_Advance(ByVal sender As Object, ByVal e As AxFPSpread._DSpreadEvents_AdvanceEvent)
	End Sub
	
	''' <summary>
	''' Order matters: signature present, signature normalized, dates valid, database path, database
	''' build, signature found, report run, file removed. Any failed check exits before the report
	''' runs.
	''' </summary>
	Private Sub cmdVisRapport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVisRapport.Click
        blnByggAvbrutt = False
        Dim BygeNy As Boolean
        If IsDBNull(txtSign.Text) Then
            MsgBox("Signatur må fylles ut!", , "Feil i Signatur")
            txtSign.Focus()
        Else
            If txtSign.Text = "" Then
                MsgBox("Signatur må fylles ut!", , "Feil i Signatur")
                txtSign.Focus()
            Else

                ' The Leave handler has no Handles clause, so it is called here. It uppercases the
                ' text and may clear it.
                txtSign_Leave(txtSign, New System.EventArgs())
                ' A refused signature has been cleared: the report is not made.
                If txtSign.Text = "" Then Exit Sub

                FraTilDato(True, txtFraDatoR.Text, txtTilDatoR.Text)
                If blnDatoFeil = True Then
                    Exit Sub
                End If


                ' The database lives in a folder under the common application data path, created
                ' if absent.
                strRappDBNavn = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Dormelix"
                If Not (System.IO.Directory.Exists(strRappDBNavn)) Then
                    System.IO.Directory.CreateDirectory(strRappDBNavn)
                End If
                ' Spaces, hyphens and exclamation marks in BrSign become underscores, so "AB-C"
                ' gives MDR_AB_C.mdb.
                strRappDBNavn = strRappDBNavn & "\MDR_" & BrSign.Replace(" ", "_").Replace("-", "_").Replace("!", "_") & ".mdb"


                BygeNy = False
                ' blnByggAvbrutt was set False at the top of this method, so ByggBase runs here.
                If blnByggAvbrutt = False Then ByggBase(BygeNy)
                If BygeNy = True Then
                    MsgBox("Har bygget tom database")
                End If


                ' On an unknown signature the database file is deleted, so the next try starts
                ' from a fresh build.
                If Not (FinnesSign()) Then
                    SignMeld = "Finner ikke signaturen " & BrSign & vbCrLf & "i databasen. Tast OK og prøv igjen!"
                    MsgBox(SignMeld, , "Ukjent signatur")
                    cmdVisRapport.Enabled = True
                    txtSign.Focus()
                    System.IO.File.Delete(strRappDBNavn)
                    Exit Sub
                End If
                Me.Cursor = System.Windows.Forms.Cursors.AppStarting
                ' intRappNr comes from the radio buttons. Report 2 also sets the
                ' newest-per-patient flag and the "Vis Alle" button text before building its
                ' table.
                If intRappNr = 1 Then ByggListeDatabase()
                If intRappNr = 2 Then
                    blnKunNyestePrPas = True
                    strKnappeText = "Vis Alle"
                    LagTabell()
                End If

                If intRappNr = 3 Then LagSamleTabell()

                'Resetter den lokale rapport-DB-fila:
                Try
                    ' Runs after every report; a failed delete is ignored.
                    System.IO.File.Delete(strRappDBNavn)
                Catch ex As Exception

                End Try

                Me.Cursor = System.Windows.Forms.Cursors.Default

                txtStatus.Text = "Kjøringen er ferdig"
            End If
        End If
	End Sub
	
	
	''' <summary>
	''' Splits the text at the first asterisk. "AB*" gives BrSign "AB" with Stjerne "*", a lone "*"
	''' leaves BrSign empty, and "ABC" gives BrSign "ABC" with no star. Text after the asterisk is
	''' dropped.
	''' </summary>
	Private Sub txtSign_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSign.TextChanged
		Stjerne = ""
		BrSign = ""
		If txtSign.Text = "*" Then
			Stjerne = "*"
		Else
            kpos = InStr(1, txtSign.Text, "*")
            If kpos > 0 Then
                Stjerne = "*"
                BrSign = Microsoft.VisualBasic.Left(txtSign.Text, kpos - 1)
            Else
                BrSign = txtSign.Text
            End If
        End If
	End Sub
	
	''' <summary>
	''' Trims and uppercases the text, which fires TextChanged and recomputes BrSign. Text over 10
	''' characters is first cut to 10, then anything over 5 is rejected. For example, "ABCDEF" shows
	''' the message and ends empty.
	''' </summary>
	Private Sub txtSign_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        If IsDBNull(txtSign.Text) Then
            Exit Sub
        End If
        txtSign.Text = Trim(txtSign.Text)
        txtSign.Text = UCase(txtSign.Text)
        BrSign = UCase(BrSign)
        If txtSign.Text = "" Then
            Exit Sub
        End If
        If Len(txtSign.Text) > 10 Then
            txtSign.Text = Microsoft.VisualBasic.Left(txtSign.Text, 10)
        End If
        If Len(txtSign.Text) > 5 Then
            MsgBox("Signaturen " & txtSign.Text & " er for lang! (Max 5 inkl. stjerne)", , "Feil i Signatur")
            txtSign.Text = ""
            txtSign.Focus()
        End If
	End Sub
	
	''' <summary>
	''' When checked, each radio handler sets the report number, enables the button and shows the
	''' matching help text.
	''' </summary>
	Private Sub RButListe_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RButListe.CheckedChanged
		If RButListe.Checked = True Then
			intRappNr = 1
			cmdVisRapport.Enabled = True
			cmdVisRapport.Text = "Vis &Rapport"
			lblHjelpetext.Text = strHjelpetext1
		End If
		' This also runs when a button is unchecked. With nothing selected, the report button is
		' blanked and disabled.
		If RButListe.Checked = False And RButTabell.Checked = False And RButSammendrag.Checked = False Then
			cmdVisRapport.Text = ""
			cmdVisRapport.Enabled = False
			lblHjelpetext.Text = ""
		End If
	End Sub
		
	Private Sub RButTabell_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RButTabell.CheckedChanged
		If RButTabell.Checked = True Then
			intRappNr = 2
			cmdVisRapport.Enabled = True
			cmdVisRapport.Text = "Vis &Rapport"
			lblHjelpetext.Text = strHjelpetext2
		End If
		If RButListe.Checked = False And RButTabell.Checked = False And RButSammendrag.Checked = False Then
			cmdVisRapport.Text = ""
			cmdVisRapport.Enabled = False
			lblHjelpetext.Text = ""
		End If
	End Sub
	
	Private Sub RButSammendrag_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RButSammendrag.CheckedChanged
		If RButSammendrag.Checked = True Then
			intRappNr = 3
			cmdVisRapport.Enabled = True
			cmdVisRapport.Text = "Vis &Rapport"
			lblHjelpetext.Text = strHjelpetext3
		End If
		If RButListe.Checked = False And RButTabell.Checked = False And RButSammendrag.Checked = False Then
			cmdVisRapport.Text = ""
			cmdVisRapport.Enabled = False
			lblHjelpetext.Text = ""
		End If
	End Sub

End Class
