' Runs a yearly diabetes data export from one window. On load it reads the program folder from
' ..\Mediata.ini and sets the period to the previous calendar year. The user then picks Helsenett
' or memory stick, and cmdSendDiabData_Click runs the job: FraTilDato validates the period,
' ByggBase builds the report database, missing columns are added to the schema database,
' MeHentDiabData_SkrivXML writes the XML files, and ZipVALNEVIK zips them and uploads the archive
' or copies it to a stick. The shared flag blnByggAvbrutt means both idle and cancelled; it is set
' False only when a run starts. Shift-key combinations switch on RoSa mode, which has its own
' period and an extra XML file, and after that a test mode.
Imports System.Runtime.InteropServices 'For å åpne minnepinne
Imports System.Math
Imports System.IO
Imports ObdaNo.modZipSend
Imports ObdaNo.modDiabRapp
Imports System.Security.Cryptography
Imports ICSharpCode.SharpZipLib.Zip

Friend Class frmFenlaLor
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' Shared default instance of the form, filled either by the constructor for the startup
	''' instance or lazily by the DefInstance getter.
	''' </summary>
	Private Shared m_vb6FormDefInstance As frmFenlaLor
	''' <summary>
	''' True only while the DefInstance getter is constructing a new form, so the constructor knows
	''' to register that instance as the default.
	''' </summary>
	Private Shared m_InitializingDefInstance As Boolean
	Dim SignMeld As String
	Dim kpos As Short
	''' <summary>
	''' Previous calendar year, computed on load for the default period; strAar is the same year as
	''' text.
	''' </summary>
	Dim intAar As Short
	Dim strAar As String
    ''' <summary>
    ''' Set when a Shift key-down arrives and cleared only by StartRoSa or StartTestMode, not when
    ''' the key is released, so it stays True until one of those runs.
    ''' </summary>
    Dim ShiftKey As Boolean = False
    ''' <summary>
    ''' The program folder that ..\Mediata.ini names ([IDserver] LocalNOKLUSdir), where VelgLab.exe is.
    ''' </summary>
    Dim MediataOmr As String = ""

    ''' <summary>
    ''' Entry point: runs the message loop with the My.Forms instance, and because this type
    ''' declares the entry point, the constructor also stores that first instance as DefInstance.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        System.Windows.Forms.Application.Run(My.Forms.frmFenlaLor)
    End Sub

    ''' <summary>
    ''' Registers the first instance as the shared default: either because DefInstance is creating
    ''' it, or because this type holds the assembly entry point. Any failure in the reflection check
    ''' is swallowed, so the instance is then simply not registered.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                Try
                    'For the start-up form, the first instance created is the default instance.
                    If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
                        m_vb6FormDefInstance = Me
                    End If
                Catch
                End Try
            End If
        End If
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        System.Windows.Forms.Application.EnableVisualStyles()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Returns the shared instance, creating a new one if none exists or the previous one has been
    ''' disposed. The flag is raised around the New call so the constructor stores the instance
    ''' itself.
    ''' </summary>
    Public Shared Property DefInstance() As frmFenlaLor
        Get
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New frmFenlaLor()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As frmFenlaLor)
            m_vb6FormDefInstance = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets up the form before first use. It takes the program folder from ..\Mediata.ini, defaults
    ''' the period to last year, sets status texts and logo, and puts the form in the idle state
    ''' (blnByggAvbrutt = True).
    ''' </summary>
    Private Sub frmFenlaLor_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        'KeyPreview = True ==> knapper vil virke selv om not spesifikt vilke kontroll som har fokus
        Me.KeyPreview = True
        '
        Me.CenterToScreen()
        Dim strTmp As String
        strTmp = "..\Mediata.ini"
        ' The ini path is relative, so it resolves against the current working directory; a
        ' missing section or key is treated like an empty value.
        strTmp = LesIniFile(strTmp, "IDserver", "LocalNOKLUSdir")
        If strTmp Is Nothing Then
            strTmp = ""
        End If
        ' MediataIniPath and MediataOmr are only changed when the key has a value, so an empty or
        ' missing entry leaves any earlier values unchanged.
        If strTmp <> "" Then
            MediataIniPath = "..\Mediata.ini"
            MediataOmr = strTmp
        End If
        ' The default period is the whole previous year: if the clock says year Y, the labels show
        ' 01.01.(Y-1) and 31.12.(Y-1).
        intAar = CShort(Format(Now, "yyyy")) - 1
        strAar = CStr(intAar)
        lblFraDato.Text = "01.01." & strAar
        lblTilDato.Text = "31.12." & strAar
        '
        'Setter Omr, etc.
        FinnOmr()
        '
        BrSign = ""
        '
        'Avviksliste må følge med på papir!
        Stjerne = "*"
        'InfoDoc eller Plenario?
        Dim DiabInfoDoc As Boolean = True
        ' Checking this button fires RButHelsenett_CheckedChanged, which enables the send button
        ' with the Helsenett label.
        RButHelsenett.Checked = True
        '
        'Følgende plasserer logo
        imaLogo.Image = System.Drawing.Bitmap.FromFile((ProgramOmr & "\Bilder\Valnevik.gif").Replace("\", "/"))
        '
        cmdAdm.Visible = False
        Dim blnAdmMode As Boolean = False
        Dim blnOversendMetode, blnVedleggFulgtMed As Boolean
        blnOversendMetode = False
        blnVedleggFulgtMed = False
        Dim blnXML As Boolean = True
        '
        txtStatus.Text = "INFODOC PLENARIO"
        Dim blnKoblingsMode As Boolean = False
        txtStatus.Text = "Versjon basert på " & txtStatus.Text & " journalsystem"
        '
        blnByggAvbrutt = True
        Me.Refresh()
    End Sub
    '
    'Dette rutinen gir mulighet for å prøve at kobling fungerer
    Private Sub cmdAdm_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdm.Click
        Dim PrAdmNOKL As String
        PrAdmNOKL = MediataOmr & "\VelgLab.exe"
        If PrAdmNOKL <> "" Then
            Shell(MediataOmr & "\VelgLab.exe /ValnevikDiabetes", AppWinStyle.NormalFocus)
        Else
            MsgBox("Finner ikke adm.program!", MsgBoxStyle.OkOnly, " ")
            Exit Sub
        End If
    End Sub
    'Rutine for å avslutte(Lukke programmet)
    Private Sub cmdAvslutt_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAvslutt.Click
        If blnByggAvbrutt = True Then
            Me.Close()
        Else
            cmdSendDiabData.Enabled = True
            blnByggAvbrutt = True
        End If
    End Sub
    '
    '
    Private Sub frmFenlaLor_KeyDown(ByVal sender As System.Object, _
                ByVal e As System.Windows.Forms.KeyEventArgs) _
                Handles MyBase.KeyDown
        ' Shift+F11 slipper inn RoSa-nettside!
        ' Så lenge skiftknappen holdes nede, ok F11
        Select Case e.KeyCode
            Case Keys.ShiftKey
                ShiftKey = True
            Case Keys.F11 And ShiftKey = True
                StartRoSa()
        End Select
        ' Shift+Q slipper inn tetmodus!
        Select Case e.KeyCode
            Case Keys.ShiftKey
                ShiftKey = True
            Case Keys.Q And ShiftKey = True
                StartTestMode()
        End Select
    End Sub
    '
    'Start RoSamodus
    Private Sub StartRoSa()
        ShiftKey = False
        blnRoSaModus = True
        lblRoSa.Visible = True
        DatoFraBygg = "01.01.2012"
        DatoTilBygg = "31.12.2014"
        lblFraDato.Text = DatoFraBygg
        lblTilDato.Text = DatoTilBygg
    End Sub
    'Start prøvemodus
    Private Sub StartTestMode()
        ShiftKey = False
        If blnRoSaModus Then
            TestMode = True
            lblTestMode.Visible = True
        End If
    End Sub
    '
    '
    '
    'Rutine for å avgjøre tilDato
    Private Sub lblTilDato_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim strDatoFelt As String
        If IsDBNull(lblTilDato.Text) Then Exit Sub
        If lblTilDato.Text = "" Then
            Exit Sub
        End If
        strDatoFelt = SjekkDatofelt(lblTilDato.Text)
        If strDatoFelt = "" Then
            MsgBox("Klarer ikke å gjenkjenne " & lblTilDato.Text & " som en dato. Formen 010196 eller 01.01.1996 vil virke.", MsgBoxStyle.OkOnly, "Feil i Til-Dato")
            lblTilDato.Text = ""
            lblTilDato.Focus()
            Exit Sub
        Else
            lblTilDato.Text = strDatoFelt
            DatoTilBygg = lblTilDato.Text
            Dim NesteDato As String
            NesteDato = lblTilDato.Text
            Dim blnOK = True
            ' The next-day bound comes from the shared FantDato advanced by one day, not from the
            ' label text. This also changes FantDato itself, so each call moves it one more day.
            FantDato = DateAdd(Microsoft.VisualBasic.DateInterval.Day, +1, FantDato)
            'Kaster dato inn i riktig format via en streng
            NesteDato = Format(FantDato, "dd.MM.yyyy")
            ByggTilDato = ByggSQLDato(CDate(NesteDato), "ID")
            ByggTilDatoAcc = ByggSQLDato(CDate(NesteDato), "ACC")
        End If
    End Sub
    '
    'Rutine for å avgjøre TilDato og FraDato for rapporten
    Public Sub FraTilDato(ByVal InnRapport As Boolean, ByVal InnFraDato As String, ByVal InnTilDato As String)
        blnDatoFeil = False
        Dim NesteDato As String
        If IsDBNull(InnFraDato) Then NesteDato = ""
        If InnFraDato = "" Then
            NesteDato = ""
        End If
        ' SjekkDatofelt returns "" for text it cannot read as a date, and that empty result is
        ' what triggers the error branch below.
        NesteDato = SjekkDatofelt(InnFraDato)
        If NesteDato = "" Then
            MsgBox("Klarer ikke å gjenkjenne " & InnFraDato & " som en dato. Formen 010112 eller 01.01.2012 vil virke.", MsgBoxStyle.OkOnly, "Feil i Fra-Dato")
            blnDatoFeil = True
            If Not InnRapport Then
                lblFraDato.Text = ""
                lblFraDato.Focus()
            End If
        Else
            If Not InnRapport Then lblFraDato.Text = NesteDato
            DatoFraBygg = NesteDato
            ' On the machine with this name, DatoFraBygg is replaced with a fixed earlier date,
            ' while ByggFraDato and ByggFraDatoAcc still use the entered date.
            If System.Environment.MachineName = "DEVPC-01" Then
                DatoFraBygg = #1/1/2000#
            End If
            ' Two forms of the same start date are built, one with the "ID" format and one with
            ' the "ACC" format, for the two kinds of query the build uses.
            ByggFraDato = ByggSQLDato(CDate(NesteDato), "ID")
            ByggFraDatoAcc = ByggSQLDato(CDate(NesteDato), "ACC")
        End If
        '
        If IsDBNull(InnTilDato) Then NesteDato = ""
        If InnTilDato = "" Then
            NesteDato = ""
        End If
        NesteDato = SjekkDatofelt(InnTilDato)
        If NesteDato = "" Then
            MsgBox("Klarer ikke å gjenkjenne " & InnTilDato & " som en dato. Formen 311212 eller 31.12.2012 vil virke.", MsgBoxStyle.OkOnly, "Feil i Til-Dato")
            blnDatoFeil = True
            If Not InnRapport Then
                lblTilDato.Text = ""
                lblTilDato.Focus()
            End If
        Else
            If Not InnRapport Then lblTilDato.Text = NesteDato
            DatoTilBygg = NesteDato
            ' ByggTilDatoAcc and DatoTilBygg get the inclusive end date and ByggTilDato gets the
            ' day after it. For example, 31.12.2023 gives 31.12.2023 for ACC and 01.01.2024 for ID.
            ByggTilDatoAcc = ByggSQLDato(DatoTilBygg, "ACC")
            Dim blnOK As Boolean = True
            ByggTilDato = ByggSQLDato(DatoTilBygg.AddDays(1), "ID")
        End If
    End Sub

    Private Sub Label9_Click(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' Keeps the send button in step with the transport choice: checking Helsenett unchecks the
    ''' stick option and relabels the button. With neither option checked the button is blanked and
    ''' disabled.
    ''' </summary>
    Private Sub RButHelsenett_CheckedChanged(sender As Object, e As EventArgs) Handles RButHelsenett.CheckedChanged
        If RButHelsenett.Checked Then
            cmdSendDiabData.Enabled = True
            cmdSendDiabData.Text = "Send via &Helsenett"
            RButHelsenett.Checked = True
            RButPinne.Checked = False
        End If
        If (RButHelsenett.Checked = False And RButPinne.Checked = False) Then
            cmdSendDiabData.Text = ""
            cmdSendDiabData.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Same handling for the memory-stick option; it does not clear RButHelsenett itself.
    ''' </summary>
    Private Sub RButPinne_CheckedChanged(sender As Object, e As EventArgs) Handles RButPinne.CheckedChanged
        If RButPinne.Checked Then
            cmdSendDiabData.Enabled = True
            cmdSendDiabData.Text = "Skriv til &Minnepinne"
        End If
        If (RButHelsenett.Checked = False And RButPinne.Checked = False) Then
            cmdSendDiabData.Text = ""
            cmdSendDiabData.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Runs one full export. The steps are: check that a transport is chosen, ask before a repeat,
    ''' validate the period, build the report database, extend the schema, write the XML, remove
    ''' duplicates, zip and deliver, record the send date, and clean up. blnByggAvbrutt is checked
    ''' between steps so a cancel or failure skips the rest.
    ''' </summary>
    Private Sub cmdSendDiabData_Click(sender As Object, e As EventArgs) Handles cmdSendDiabData.Click
        Dim strTmp As String
        Dim intSvar As Short
        If RButHelsenett.Checked = False And RButPinne.Checked = False Then
            MsgBox("Du må velge enten helsenett eller minnepinne!")
            Exit Sub
        Else
            lblStatus.Text = ""
            lblStatus.Visible = False
            ' The button stays disabled during the run and is enabled again on the cancel path or
            ' at the end.
            cmdSendDiabData.Enabled = False
            ' Marks the run as active; from here cmdAvslutt_Click cancels instead of closing.
            blnByggAvbrutt = False
            blnXML = True
            blnPapir = False
            blnHelsenett = False
            blnMinnePinne = False
            If RButHelsenett.Checked Then
                blnHelsenett = True
            End If
            If RButPinne.Checked Then
                blnMinnePinne = True
            End If
            '
            'Melding om rapport tatt ut før, og eventuelt avbrudd
            If blnRoSaModus = False Then
                If AarsRappSkrevet() Then
                    strTmp = "Diabetes-data til VALNEVIK for " & strAarSistSkrevet & vbCrLf
                    strTmp = strTmp & "er tatt ut " & strDatoSistSkrevet & vbCrLf & vbCrLf
                    strTmp = strTmp & "Vil du likevel ta de ut for å sende på nytt?"
                    ' Only an explicit Yes continues; No ends the handler before any data is
                    ' touched, with the send button still disabled.
                    intSvar = MsgBox(strTmp, MsgBoxStyle.YesNo, "Data hentet ut tidligere")
                    If intSvar <> MsgBoxResult.Yes Then
                        Exit Sub
                    End If
                End If
            End If
            '
            FraTilDato(False, lblFraDato.Text, lblTilDato.Text)
            'Rapportdata overføres til Access database for brukskopi
            'Navn er MDR_BrSign.MDB hvor Brsign=AP_DannNN, f.eks. AP_Odda
            strRappDBNavn = DataBaseOmr & "\MDR_" & BrSign.Replace(" ", "_").Replace("-", "_") & ".mdb"
            Dim blnTilNorDiab As Boolean
            blnTilNorDiab = False
            If blnByggAvbrutt = False Then
                ' Skipped if the run was cancelled by the time this line is reached.
                ByggBase(blnTilNorDiab)
            End If
            Dim blnFirstMeld As Boolean = True
            Dim rstFantDiabPas As DAO.Recordset
            ' The Helsenett path passes the Ok check below without any question being asked.
            If blnHelsenett Then
                intSvar = MsgBoxResult.Ok
            End If
            If blnMinnePinne Then
                intSvar = MsgBox("Mot slutten av kjøringen skal det" & Chr(13) & Chr(10) & "skrives til minnepinne. " & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
                                 "NB! Kun minnepinne mottatt fra VALNEVIK" & Chr(13) & Chr(10) & "til dette formål kan benyttes!" & Chr(13) & Chr(10) & "Hvis ikke oppstår feilmelding." & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
                                 "Sett minnepinnen på plass," & Chr(13) & Chr(10) & "og trykk derette 'OK'! " & Chr(13) & Chr(10) & "Har du ikke riktig minnepinne, trykk 'AVBRYT' og prøv" & Chr(13) & Chr(10) & "på nytt senere." & Chr(13) & Chr(10), MsgBoxStyle.OkCancel, "Sett på plass minnepinne")
            End If
            ' Cancelling the stick prompt re-enables the send button but leaves blnByggAvbrutt
            ' False, so the form stays in the running state until Avslutt is pressed.
            If intSvar <> MsgBoxResult.Ok Then
                strTmp = "Du valgte å avbryte kjøringen. Trykk OK og du" & Chr(13) & Chr(10) & "blir satt tilbake til hovedbildet. Der kan" & Chr(13) & Chr(10) & "du trykke AVBRYT, eller trykke start-knappen" & Chr(13) & Chr(10) & "på nytt når du har "
                If blnHelsenett Then
                    strTmp = strTmp & "helsenettet"
                End If
                If blnMinnePinne Then
                    strTmp = strTmp & "minnepinnen"
                End If
                strTmp = strTmp & " klar."
                MsgBox(strTmp, MsgBoxStyle.OkOnly, "Avbrudd")
                cmdSendDiabData.Enabled = True
                lblFraDato.Focus()
            Else
                MsgBox("Nå vet programmet det som trengs for å gjøre" & Chr(13) & Chr(10) & "denne jobben. Etter at du har trykket OK" & Chr(13) & Chr(10) & "under, kan du gjerne forlate arbeidsplassen." & Chr(13) & Chr(10) & "Programmet vil sette opp meldinger om hvordan" & Chr(13) & Chr(10) & "kjøringen går i vinduet i hovedbildet." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Kjøringen kan ta noe tid, og ved normal" & Chr(13) & Chr(10) & "avslutning skal siste melding fortelle at" & Chr(13) & Chr(10) & "kjøringen er ferdig.", MsgBoxStyle.OkOnly, "Starter kjøringen")
                '
                'Ved NOKLUSs forespørsel må følgende variable legges til for å inkluder fortsatt-kontrollfeltet.
                'Lagt til flere variable for NDV og fedme-kirurgi.
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD Fkort Text(10);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                'Tilsvarende for FastMedisiner
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD " & _
                        "GLP1 Text(10), DPP4 Text(10), SGLT2 Text(10), InsulinAdm Text(30), AmputasjonDebut Text(10);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                'Tilsvarende for nye tilleggs-variable
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD FedmeKirurgi Text(10);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    ' This block closes with LukkDB instead of LukkSkjemaDB, unlike the blocks
                    ' around it.
                    LukkDB()
                End Try
                'Tilsvarende for fast medisiner
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD FasteMedisiner Text(200);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                'Tilsvarende for Dato i innstillinger
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblInnstillinger ADD Dato DateTime;"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD NDV_HENV_ENDO Text(10), " &
                        "NDV_HENV_OYE Text(10), NDV_MANGEL_AARSAK Text(60), NDV_KOMMENTAR Text(250);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD EPI_ENDO Text(10), EPI_OYE Text(10);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD SKJEMA_BRUKT Text(10);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD NDV_HENV_INDR Text(10);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD EPI_INDR Text(10);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD Fkort Text(10);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD " &
                        "GLP1 Text(10), DPP4 Text(10), SGLT2 Text(10), InsulinAdm Text(30), AmputasjonDebut Text(10);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD FedmeKirurgi Text(10);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                'Tilsvarende for fast medisiner
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblPeldevioDiab ADD FasteMedisiner Text(200);"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                'Tilsvarende for Dato i innstillinger
                Try
                    AApneSkjemaDB()
                    SQLsetn = "ALTER TABLE tblInnstillinger ADD Dato DateTime;"
                    dbNOKL2skj.Execute(SQLsetn)
                Catch ex As Exception
                Finally
                    LukkSkjemaDB()
                End Try
                ' Adds the DatoRapp column to tblGjeldendeAar and then builds the XML files.
                ' Skipped if the run was cancelled.
                If Not blnByggAvbrutt Then
                    SkrivStatus("Forbereder data, lager fil...")
                    'Tabellen tblGjeldendeAar får et felt for dato for uthenting
                    AApneSkjemaDB()
                    Dim rstUtTabell As DAO.Recordset
                    rstUtTabell = dbNOKL2skj.OpenRecordset("tblSenterInfo", DAO.RecordsetTypeEnum.dbOpenSnapshot)
                    rstFantDiabPas = rstUtTabell
                    With rstFantDiabPas
                        ' The loop runs its body at most once because of Exit Do: the ALTER is
                        ' attempted only when tblSenterInfo has at least one row, and an empty
                        ' table skips it.
                        If .RecordCount > 0 Then .MoveFirst()
                        Do While .EOF <> True
                            Try
                                SQLsetn = "Alter Table tblGjeldendeAar Add DatoRapp Date;"
                                dbNOKL2skj.Execute(SQLsetn)
                            Catch ex As Exception
                            End Try
                            Exit Do
                        Loop
                        .Close()
                    End With
                    rstUtTabell = Nothing
                    LukkSkjemaDB()
                    rstFantDiabPas = Nothing
                    ' The AppStarting cursor shows that work is going on while the XML files are
                    ' written, and is reset afterwards.
                    Me.Cursor = Cursors.AppStarting
                    MeHentDiabData_SkrivXML()
                    SkrivStatus("Har laget fil.")
                    Me.Cursor = Cursors.Default
                End If
                '
                'Her tømmer vi for eventuelle dubletter
                If Not blnByggAvbrutt Then
                    SlettDubletter()
                End If

                '
                'Nå skriver vi til minnepinne eller sender over Helsenettet
                If blnMinnePinne Then SkrivStatus("Skal skrive minnepinne...")
                Dim Filnavn As String
                Filnavn = ""
                'Finner navn på kryptert fil
                If blnXML And Not blnByggAvbrutt Then
                    'Følgende rutine kopierer de ferdige XML-filene inn i en ZIP-fil
                    Filnavn = ZipVALNEVIK()
                End If
                ' This status is written whenever the Helsenett option is checked. ZipVALNEVIK has
                ' already reported success or failure in lblStatus.
                If RButHelsenett.Checked Then
                    SkrivStatus("Sending over Helsenettet er avsluttet.")
                End If
                If blnMinnePinne Then
                    ' ZipVALNEVIK returns "Pinnefeil" when no stick was found, which suppresses the
                    ' success messages.
                    If Filnavn = "Pinnefeil" Then
                    Else
                        SkrivStatus("Minnepinne ferdig.")

                    End If
                End If
                ' The send date is recorded only if neither the build nor the delivery set
                ' blnByggAvbrutt. ZipVALNEVIK sets it on a failed upload or a declined stick
                ' retry.
                If Not blnByggAvbrutt Then
                    SkrivSendeDato()
                End If
                ' On cancel the user is told and FjernLinkJournal runs before the common cleanup.
                If blnByggAvbrutt Then
                    SkrivStatus("Kjøringen avbrutt!")
                    SkrivStatus("Gi nye parametre, eller avslutt!")
                    FjernLinkJournal()
                End If
                ' Rydd runs on every path through the confirmed run, whether it completed or was
                ' cancelled.
                Rydd()
                If Not blnByggAvbrutt Then
                    If blnMinnePinne Then
                        If Filnavn = "Pinnefeil" Then
                        Else
                            SkrivStatus("Kjøringen avsluttet normalt.")
                        End If

                    End If
                End If
                ' Puts the form back into the idle state so the next Avslutt closes it and the
                ' send button can start a new run.
                blnByggAvbrutt = True
                cmdSendDiabData.Enabled = True
                cmdAvslutt.Text = "&Avslutt"
            End If
        End If
    End Sub

    '
    '
    'Pakker XML-filene i en ZIP-fil, og sender den over Helsenettet eller skriver den til minnepinne
    Public Function ZipVALNEVIK() As String
        Dim intTmp As Short
        Dim blnSkrivPinne As Boolean
        Dim intSvar As Short
        Dim vTmp, vTmp1 As String
        Dim strPinner As String
        Dim strZip As String = ""
        blnSkrivPinne = False
        Dim frmZentaRenDataKryp As Form = New frmFenlaLor
        ' The transport is read again from the radio button, which resets blnMinnePinne: stick
        ' delivery is used whenever Helsenett is not checked.
        Dim blnSkrivHelsenett As Boolean = RButHelsenett.Checked
        If blnSkrivHelsenett Then
            'Alltid sending via Helsenettet. 
            blnMinnePinne = False
        Else
            blnMinnePinne = True
        End If
        If blnSkrivHelsenett Then
            SkrivStatus("Forbereder fil for sending i Helsenett...")
        End If
        If blnMinnePinne Then
            SkrivStatus("Skriver resultat til minnepinne...")
        End If
        'Vanlig passord sendes nå. VALNEVIK må bruke dette formatet for å låse opp.
        Dim strPassord As String = "ZIP_PASSWORD_PLACEHOLDER"
        ' The archive name uses today's date, not the report period, for example
        ' Diab_20240115_<strSenterID>.zip.
        Dim objStrFileName As String = "Diab_" & Now.ToString("yyyyMMdd") & "_" & strSenterID & ".zip"
        Dim strZipFil As String = DataBaseOmr & "\" & objStrFileName

        Dim strFile() As String = {DataBaseOmr & "\XMLDK_.xml",
                                   DataBaseOmr & "\XMLDL_.xml",
                                   DataBaseOmr & "\XMLDD_.xml",
                                   DataBaseOmr & "\XMLDA_.xml",
                                   DataBaseOmr & "\XMLDF_.xml"
                                  }
        ' RoSa mode adds XMLDX_.xml as a sixth file; the same list is used later for deleting.
        Dim strFileTeST() As String = {DataBaseOmr & "\XMLDK_.xml",
                                       DataBaseOmr & "\XMLDL_.xml",
                                       DataBaseOmr & "\XMLDD_.xml",
                                       DataBaseOmr & "\XMLDA_.xml",
                                       DataBaseOmr & "\XMLDF_.xml",
                                       DataBaseOmr & "\XMLDX_.xml"
                                      }
        If blnRoSaModus Then
            strZipFil = strZipFil.Replace("Diab_", "RDiab_")
            objStrFileName = objStrFileName.Replace("Diab_", "RDiab_")
        End If
        Dim strZippen As String
        If blnRoSaModus Then
            strZippen = ZipUtil.ZipFiles(strFileTeST, strZipFil, strPassord)
        Else
            strZippen = ZipUtil.ZipFiles(strFile, strZipFil, strPassord)
        End If
        If blnSkrivHelsenett Then
            lblStatus.Visible = True
            Dim strMeld As String
            strMeld = "Vennligst vent mens filen sendes til VALNEVIK..."
            SkrivStatus("Filen sendes til VALNEVIK")
            lblStatus.ForeColor = System.Drawing.Color.DarkOrange
            lblStatus.Text = strMeld
            ' DoEvents lets the orange waiting message paint before the upload blocks the UI
            ' thread.
            Application.DoEvents()
            ' PutFile returns 0 on success; any other code is treated as a failed send and cancels
            ' the rest of the run.
            Dim status_code As Integer = modZipSend.PutFile(strZipFil, DestinationFolder & "/" & objStrFileName)
            If status_code = 0 Then
                strMeld = "Den krypterte filen er sendt til VALNEVIK."
                SkrivStatus(strMeld)
                lblStatus.Text = strMeld
                lblStatus.ForeColor = System.Drawing.Color.DarkGreen
                Try
                    Try
                        ' CreateDirectory errors are ignored so a folder that already exists or
                        ' cannot be made does not stop the copy attempt; a failed copy is then
                        ' reported.
                        System.IO.Directory.CreateDirectory(DataBaseOmr & "\Lager")
                    Catch exp As Exception

                    End Try
                    System.IO.File.Copy(strZipFil, DataBaseOmr & "\Lager\" & objStrFileName, True)
                Catch exp As Exception
                    MsgBox("Feil ved kopi av fil til lokal lagermappe. Teknisk feilmelding: " & vbCrLf & exp.ToString, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "VALNEVIK praksisprofil")
                End Try

            Else
                strMeld = "Noe gikk galt under sending. Filen er ikke mottatt hos VALNEVIK."
                blnByggAvbrutt = True
                SkrivStatus(strMeld)
                lblStatus.Text = strMeld
                lblStatus.ForeColor = System.Drawing.Color.Red
            End If
            Application.DoEvents()
            ' This runs whatever the send result was, so a copy is kept in Lager even when VALNEVIK
            ' did not receive the file. Overwrite is on, so after a success it simply replaces the
            ' copy made above.
            Try
                Try
                    System.IO.Directory.CreateDirectory(DataBaseOmr & "\Lager")
                Catch exp As Exception

                End Try
                System.IO.File.Copy(strZipFil, DataBaseOmr & "\Lager\" & objStrFileName, True)
            Catch exp As Exception

            End Try
        End If
        '
        If blnMinnePinne = True Then
            ' FinnPinne is expected to return a drive root such as "E:\". Only a three-character
            ' value ending in ":\" is used; any other result goes to the no-stick branch.
            strPinner = FinnPinne()
            Application.DoEvents()
            vTmp = "Minnepinnen"
            intTmp = -1
            If Len(strPinner) = 3 Then
                ' A three-character value that does not end in ":\" skips both the copy and the
                ' no-stick message, so nothing is written and the return value stays "".
                If Mid$(strPinner, 2) = ":\" Then
                    ' Retries the copy to the stick until it succeeds or the user declines.
                    ' intSvar is reset to Cancel on each pass, so a successful copy ends the loop,
                    ' and only pressing OK after a failure runs it again.
                    Do
                    intSvar = MsgBoxResult.Cancel
                    Try
                        ' A failure here, for example a missing or write-protected stick, goes to
                        ' the outer Catch. A failure in the Lager copy only shows a message and
                        ' the loop still ends.
                        FileCopy(strZipFil, strPinner & objStrFileName)
                        Try
                            Try
                                System.IO.Directory.CreateDirectory(DataBaseOmr & "\Lager")
                            Catch exp As Exception

                            End Try
                            System.IO.File.Copy(strZipFil, DataBaseOmr & "\Lager\" & objStrFileName, True)
                            blnSkrivPinne = True
                        Catch exp As Exception
                            MsgBox("Feil ved kopi av fil til lokal lagermappe. Teknisk feilmelding: " & vbCrLf & exp.ToString, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "VALNEVIK praksisprofil")
                        End Try
                    Catch exept As Exception
                        'Denne oppdager skrivefeil
                        SkrivStatus("Skriving av " & vTmp & " feilet!")
                        ' blnSkrivHelsenett is always False in the stick branch, so only the
                        ' memory-stick text below is used for the prompt.
                        If blnSkrivHelsenett Then
                            vTmp1 = "En feil har oppstått ved skriving av disketten." & Chr(13) & Chr(10) & "Mulige årsaker:" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & " * Disketten er ikke på plass i stasjon A" & Chr(13) & Chr(10) & " * Disketten er skrivebeskyttet" & Chr(13) & Chr(10) & " * Disketten inneholder andre data" & Chr(13) & Chr(10) & " * Disketten er ødelagt (fysisk feil)" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Sjekk om noe av dette kan være tilfelle, og bytt" & Chr(13) & Chr(10) & "eventuelt diskett. Trykk så OK for nytt forsøk." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Trykker du Avbryt/CANCEL avbrytes kjøringen," & Chr(13) & Chr(10) & "og disketten skrives ikke."
                        End If
                        If blnMinnePinne Then
                            vTmp1 = "En feil har oppstått ved skriving til minnepinnen." & Chr(13) & Chr(10) & "Mulige årsaker:" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & " * Minnepinnen er ikke satt på plass" & Chr(13) & Chr(10) & " * Minnepinnen er skrivebeskyttet" & Chr(13) & Chr(10) & " * Minnepinnen er ikke en VALNEVIK-pinne for dette formålet" & Chr(13) & Chr(10) & " * Minnepinnen er ødelagt (fysisk feil)" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Sjekk om noe av dette kan være tilfelle, og prøv" & Chr(13) & Chr(10) & "eventuelt en annen minnepinne. Trykk så OK for nytt forsøk." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Trykker du Avbryt/CANCEL avbrytes kjøringen," & Chr(13) & Chr(10) & "og data skrives ikke til minnepinnen." & "Kode: " & CStr(intTmp)
                        End If
                        intSvar = MsgBox(vTmp1, MsgBoxStyle.OkCancel, "Skrive-feil")
                        ' Declining the retry marks the run as cancelled, so the caller skips
                        ' recording the send date and shows the cancel messages.
                        If intSvar <> MsgBoxResult.Ok Then
                            SkrivStatus(vTmp & " ikke skrevet!")
                            blnSkrivPinne = True
                            blnByggAvbrutt = True
                        End If
                    End Try
                    Loop While intSvar = MsgBoxResult.Ok
                End If
            Else
                SkrivStatus("Finner ingen minnepinne å skrive filen til...")
                MsgBox("Finner ingen minnepinne å skrive filen til...")
                strZip = "Pinnefeil"
            End If
        End If
        ' The local zip is always deleted at the end. After a successful send or stick copy the
        ' Lager copy remains; errors such as a missing file are ignored.
        Try
            System.IO.File.Delete(strZipFil)
        Catch exp As Exception

        End Try
        ' The XML files are removed whatever the delivery result was, so a new run has to rebuild
        ' them.
        If blnRoSaModus Then
            For Each objStrFiles As String In strFileTeST
                Try
                    System.IO.File.Delete(objStrFiles)
                Catch exp As Exception

                End Try
            Next
        Else
            For Each objStrFiles As String In strFile
                Try
                    System.IO.File.Delete(objStrFiles)
                Catch exp As Exception

                End Try
            Next
        End If
        cmdAvslutt.Text = "Avslutt"
        cmdAvslutt.Focus()
        Return strZip
    End Function

End Class
