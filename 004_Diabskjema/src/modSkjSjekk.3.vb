Imports System.Data.Odbc

Partial Module modSkjSjekk

    Public Sub FinnOmr_OLD()    '- rutine som henter ut alle nødvendige lokalisasjons-strengen for programbruk
        JournalOmr = ""
        ProgramOmr = ""
        Dim p1 As Short, test As Boolean = False
        Dim blnCont As Boolean = True   '- settes til false, hvis mye tyder på at vi ikke er i miljøet til Dormelix
        JournalOmr = LesIniFile(DormelixIniPath, "IDserver", "ServerDir")
        ProgramOmr = LesIniFile(DormelixIniPath, "IDserver", "LocalNOKLUSdir")
        SQLserverName = LesIniFile(DormelixIniPath, "IDserver", "SQLserverName")
        DatabaseName = LesIniFile(DormelixIniPath, "IDserver", "DatabaseName")
        If JournalOmr = "" Then
            JournalOmr = CurDir()   '- gir katalogstrengen til programmet
            p1 = InStr(1, JournalOmr, "\Dormelix", vbTextCompare)
            If p1 > 0 Then JournalOmr = Left(JournalOmr, p1 - 1)   '- her strippes strengen fra og med mappen \Dormelix
        End If
        JournalOmr = JournalOmr.Trim
        If Len(JournalOmr) > 0 Then
            '- fjern avsluttende "\"
            If Right(JournalOmr, 1) = "\" Then JournalOmr = Left(JournalOmr, Len(JournalOmr) - 1)
        End If
        '
        '- finn manglende omr
        DormelixOmr = ""
        If JournalOmr <> "" Then DormelixOmr = JournalOmr
        If Right(LCase(DormelixOmr), 9) <> "\dormelix" Then
            '- legg til navn på dormelix-mappe
            DormelixOmr &= "\Dormelix"
        End If
        LoggOmr = ProgramOmr
        DataBaseOmr = "" : If DormelixOmr <> "" Then DataBaseOmr = DormelixOmr & "\"
        DataBaseOmr &= "Data"
        DataBaseFil = DataBaseOmr & "\NOKL2skj.mdb"
    End Sub

    Public Sub FinnOmr()
        JournalOmr = ""
        ProgramOmr = ""
        Dim p1 As Short, test As Boolean = False
        Dim blnCont As Boolean = True   '- settes til false, hvis mye tyder på at vi ikke er i miljøet til Dormelix
        JournalOmr = LesIniFile(DormelixIniPath, "IDserver", "ServerDir")
        ProgramOmr = LesIniFile(DormelixIniPath, "IDserver", "LocalNOKLUSdir")

        SQLserverName = LesIniFile(DormelixIniPath, "IDserver", "SQLserverName")
        DatabaseName = LesIniFile(DormelixIniPath, "IDserver", "DatabaseName")

        If JournalOmr = "" Then
            JournalOmr = CurDir()   '- gir katalogstrengen til programmet
            ' InStr is case-insensitive and finds the first "\Dormelix", so everything from that
            ' folder onward is dropped.
            p1 = InStr(1, JournalOmr, "\Dormelix", vbTextCompare)
            If p1 > 0 Then JournalOmr = Left(JournalOmr, p1 - 1) '- her strippes strengen fra og med mappen \Dormelix
        End If

        JournalOmr = JournalOmr.Trim
        If Len(JournalOmr) > 0 Then
            ' The trailing backslash is removed so that later appending "\Dormelix" or "\Data"
            ' never produces a double separator. For example, "D:\" becomes "D:".
            If Right(JournalOmr, 1) = "\" Then JournalOmr = Left(JournalOmr, Len(JournalOmr) - 1) '- fjern avsluttende "\"
        End If

        '- spesielt for RoSa:
        If JournalOmrUNC.StartsWith("\\") = True Then JournalOmr = JournalOmrUNC

        '- finn manglende omr
        DormelixOmr = ""
        If JournalOmr <> "" Then DormelixOmr = JournalOmr

        '- TRENGER BARE Å GJØRE DENNE SJEKKEN HVIS VI IKKE ER TILKOPLET NÆRSERVER.
        If DormelixOmr.Length > 3 Then
            If Right(LCase(DormelixOmr), 9) <> "\dormelix" Then
                DormelixOmr &= "\Dormelix" '- legg til navn på dormelix-mappe
            End If
        Else
            '- vi antar at dette er en regulær PC-installasjon
            If Dir(DormelixOmr & "\Data\Nokl2Skj.mdb") = "" Then
                If Right(LCase(DormelixOmr), 9) <> "\dormelix" Then
                    DormelixOmr &= "\Dormelix" '- legg til navn på dormelix-mappe
                End If
            End If
        End If
        LoggOmr = ProgramOmr
        ' When DormelixOmr is empty, DataBaseFil becomes the relative path "Data\NOKL2skj.mdb",
        ' resolved against the current directory.
        DataBaseOmr = "" : If DormelixOmr <> "" Then DataBaseOmr = DormelixOmr & "\"
        DataBaseOmr &= "Data"
        DataBaseFil = DataBaseOmr & "\NOKL2skj.mdb"
        ' The database is opened only as a probe, and LukkDB always closes it again. Open failures
        ' are swallowed here, so a missing file surfaces only when AApneDB is called later.
        Try
            Dim daoEngine As DAO.DBEngine = New DAO.DBEngineClass
            wrk = daoEngine.Workspaces(0)
            dbNOKL2skj = wrk.OpenDatabase(DataBaseFil, False)
        Catch ex As Exception
            Dim s As String = ""
        Finally
            LukkDB()
        End Try
    End Sub
    ''' <summary>
    ''' A missing key gives "". After an exception the message box is shown and the function returns
    ''' Nothing, which VB still treats as equal to "".
    ''' </summary>
    Public Function LesIniFile(ByVal strIniFile As String, ByVal strSection As String, ByVal strKey As String) As String

        Try
            Dim ini As New IniFile(strIniFile)
            Return ini.GetString(strSection, strKey, "")
        Catch e As Exception
            MsgBox(e.ToString, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The return value is never set, so callers always get Nothing.
    ''' </summary>
    Public Function SkrivIniFile(ByVal strIniFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strValue As String) As String

        Try
            Dim ini As New IniFile(strIniFile)
            ini.WriteString(strSection, strKey, strValue)
        Catch e As Exception
            MsgBox(e.ToString, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Sub OppstartDiab()

        ' mPasID is inserted without quotes, so it must be numeric text. Any query failure shows
        ' the error and ends the whole process.
        SQLsetn = "SELECT * FROM tblPeldevioDiab WHERE PasID=" & mPasID & " ORDER BY SkjemaID ;"

        '- Sett i gang Basehandling: Åpne databasen
        AApneDB()

        Try
            recPeldevioDiab = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Catch ex As Exception
            LukkDB()
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Try
                Call PeldevioDiab.DefInstance.Dispose()
            Catch
            End Try
            Call System.Windows.Forms.Application.DoEvents()
            Call System.Windows.Forms.Application.Exit()
            End
        End Try

        With recPeldevioDiab
            ' On a DAO snapshot a count above zero reliably means non-empty, even before MoveLast
            ' fills in the full count.
            If .RecordCount > 0 Then
                .MoveLast()
                '- ta hensyn til RoSa:
                If blnRosaModus = False Then
                    '- skal ikke åpne RoSa-skjemaene i ordinær modus:
                    '- lag sjekk for RoSa-skjema med SkjemaLaget=31.12.2014 og fjern disse skjemaene i enveis-rapport-utgaven:
                    '- SkjemaLaget=31.12.2014: disse er satt inn i RoSa-rapporteringen uten akseptable resultater medsendt!
                    '- - dermed må de rapporteres på nytt, men ikke i listen med 109-takster fra Dormelix, fordi de er sendt inn tidligere. Dette må være et unntak som må håndteres manuelt.
                    Dim skjemadato As Date = CDate(recPeldevioDiab.Fields("SkjemaLaget").Value)
                    Dim senesteDato As String = skjemadato.ToString("ddMMyyyy")
                    ' Forms created on this date belong to RoSa reporting and are skipped in
                    ' ordinary mode. Only one step back is taken, so two such forms in a row would
                    ' still leave one selected.
                    If senesteDato = "31122014" Then
                        Try
                            recPeldevioDiab.MovePrevious()
                        Catch ex As Exception
                            Exit Try
                        End Try
                    End If
                End If
                If .BOF Then
                    AapentSkjemaID = 0
                    Call FyllTomArray()
                Else
                    ' This must come after the date check, because it loads whichever record the
                    ' cursor is on.
                    Call LastSkjemaData(False)
                    '- Men sjekk om siste skjema er avsluttet:
                    If IsDate(.Fields("SkjemaAvsluttet").Value) Then
                        AapentSkjemaID = 0
                    Else
                        AapentSkjemaID = CInt(.Fields("SkjemaID").Value)
                        .MovePrevious()
                    End If
                End If
            Else
                AapentSkjemaID = 0
                Call FyllTomArray()
            End If

            .Close()
        End With
        recPeldevioDiab = Nothing

        '- lukk basen
        LukkDB()

    End Sub
    Public Sub OppstartDiab_RoSa()

        ' Access date literals are read as month/day/year regardless of the Windows locale.
        SQLsetn = "SELECT * FROM tblPeldevioDiab WHERE PasID=" & mPasID & " AND SkjemaLaget=#12/31/2014#;"

        '- Sett i gang Basehandling: Åpne databasen
        AApneDB()

        Try
            recPeldevioDiab = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Catch ex As Exception
            LukkDB()
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Try
                Call PeldevioDiab.DefInstance.Dispose()
            Catch
            End Try
            Call System.Windows.Forms.Application.DoEvents()
            Call System.Windows.Forms.Application.Exit()
            End
        End Try

        With recPeldevioDiab
            If .RecordCount > 0 Then
                '- ta siste skjemadata i rosa
                Call LastSkjemaData(True)
                AapentSkjemaID_RoSa = CInt(.Fields("SkjemaID").Value)
                PeldevioDiab.DefInstance.lblEndret.Text = "Editerer tidligere RoSa-skjema"
            Else
                AapentSkjemaID_RoSa = 0
                PeldevioDiab.DefInstance.lblEndret.Text = "Nytt RoSa-skjema"
            End If

            .Close()
        End With
        recPeldevioDiab = Nothing

        '- lukk basen
        LukkDB()

    End Sub

    Public Function FinnesVision() As Boolean
        Dim ld2 As Boolean
        Dim FinnWin As Integer = 0
        Dim strWinTitle As String
        '- beskjed om Vision er aktivt
        ld2 = True
        strWinTitle = "QBE"
        ' A zero window-name argument means any window title matches. Only the "QBE" class name
        ' decides whether a window is found.
        FinnWin = FindWindow(strWinTitle, 0)
        If FinnWin = 0 Then ld2 = False
        Return ld2
    End Function

    Public Sub GiVisionFokus()

    End Sub

    Private Sub HentVisionPas()
        '- identifiser riktig pas.

        Dim objNokIF As Object
        Dim i As Integer
        Dim Choice As Object
        LegeSign = ""

        ' blnStoppSkjema stays True on every early exit. It becomes False only after the diagnosis
        ' and HPR lookups have both succeeded.
        blnStoppSkjema = True
        '***** Sjekk for Vision aktivt:

        Try
            objNokIF = GetObject("", _
            "ProfdocVision.Application").ConnectGlobalObj()          ' Global Object
        Catch ex As Exception
            Exit Sub

        End Try
        If objNokIF Is Nothing Then
            ' Not connected
            Exit Sub

        End If

        '- vi er nå pålogget Vision

        AppDocID = 0

        '- hent id til lege
        Try
            AppDocID = CInt(objNokIF.GetCurrentDoc.GetID())
        Catch ex As Exception
            If AutoTrigget = False Then MsgBox("Finner ingen pålogget bruker i Vision.", MsgBoxStyle.Exclamation, "VALNEVIK diabetesskjema for Vision")
            Exit Sub
        End Try


        ' Get the current User
        i = objNokIF.GetCurrentUser.GetID()

        ' -------------------------------------
        ' Do we have a current user ?
        ' -------------------------------------
        If i > 0 Then
            ' Yes
            OperatorSign = i
        Else
            ' No
            OperatorSign = ""
        End If

        LegeSign = AppDocID

        ' -------------------------------------
        ' Get the current Client
        ' -------------------------------------

        Choice = objNokIF.GetCurrentClient

        If Choice Is Nothing Then
            ' No data
            Exit Sub
        End If

        ' -------------------------------------
        ' Display data
        ' ------------------------------------
        ' Internal ID
        mPasID = Choice.GetID().ToString
        System.Windows.Forms.Application.DoEvents()

        ' Lastname, Firstname
        mPasNavn = Choice.Lastname & ", " & Choice.Firstname
        PeldevioDiab.DefInstance.tlblNavn.Text = mPasNavn
        ' Birth date 
        mFDato = Choice.GetDOB(3512)
        PeldevioDiab.DefInstance.tlblFodt.Text = mFDato.ToString("dd.MM.yyyy")
        PeldevioDiab.DefInstance.tlblFodt.Text &= "  (" & DateDiff(DateInterval.Year, mFDato, Now) & " år)"
        '- dersom pasienten er under 18 år: skal ikke skjema åpnes umiddelbart
        If DateAdd(DateInterval.Year, 18, mFDato) > Now Then
            '- beskjed og stopp:
            If AutoTrigget = False Then
                Dim frm As New frmOK
                frm.Label1.Text = "Pasienten er yngre enn 18 år." & vbNewLine & "VALNEVIK diabetesskjema blir derfor ikke åpnet."
                frm.TopMost = True
                frm.StartPosition = FormStartPosition.CenterScreen
                frm.Refresh()
                frm.ShowDialog()
            End If
            End   '- avslutt prosessen
        End If

        '- vi trenger ikke rot:
        Choice = Nothing
        objNokIF = Nothing

        '- Undersøker nå diagnosene ("sjekk diabetesdiagnose")
        Call AapneVisionODBC()

        ' Only contacts with no CONT_COMMENT are searched for diagnoses.
        SQLsetn = "SELECT D.DIAG_CODE, D.DIAGSYS_ID FROM DIAGCONT DC, CONTACT C, DIAGNOSIS D WHERE C.CONT_COMMENT is NULL AND C.CONTACT_ID=DC.CONTACT_ID AND D.DIAG_ID=DC.DIAG_ID AND C.PAT_ID=" & mPasID

        frmMelding.DefInstance.lblMelding.Text = "Sjekker diabetesdiagnose for denne pasienten ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()

        Dim AdapterODBC As New OdbcDataAdapter(SQLsetn, ODBCVisionConn)
        Dim BuilderODBC As OdbcCommandBuilder = New OdbcCommandBuilder(AdapterODBC)
        Dim DataSetODBC As DataSet = New DataSet()
        Dim TabellODBC As DataTable = New DataTable()
        Dim Tabellnavn As String
        Dim AntallRader As Integer

        Try
            Tabellnavn = "Diagnoser"
            ' Fill opens a closed connection itself and closes it again. The Finally covers the
            ' case where AapneVisionODBC left it open.
            AntallRader = AdapterODBC.Fill(DataSetODBC, Tabellnavn)
            TabellODBC = DataSetODBC.Tables(Tabellnavn)
        Catch ex As Exception
            If AutoTrigget = False Then MsgBox(ex.ToString & vbNewLine & "Failing query: " & vbNewLine & SQLsetn, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Sub
        Finally
            If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
        End Try
        frmMelding.DefInstance.lblMelding.Text = "Bearbeider diagnoser ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()
        Dim sykdomFunnet As Boolean = False
        Dim rad As DataRow
        For Each rad In TabellODBC.Rows
            If rad("Diag_Code") Is DBNull.Value = False Then
                If rad("DiagSys_ID") Is DBNull.Value = False Then
                    ' Rows with DiagSys_ID 5 are matched against E10–E14, and every other system
                    ' against T89/T90. Codes are uppercased and stripped of spaces first, so "e
                    ' 11.9" still matches E11.
                    If rad("DiagSys_ID") = 5 Then
                        If rad("Diag_Code").ToString.ToUpper.Replace(" ", "").StartsWith("E10") Or rad("Diag_Code").ToString.ToUpper.Replace(" ", "").StartsWith("E11") Or rad("Diag_Code").ToString.ToUpper.Replace(" ", "").StartsWith("E12") Or rad("Diag_Code").ToString.ToUpper.Replace(" ", "").StartsWith("E13") Or rad("Diag_Code").ToString.ToUpper.Replace(" ", "").StartsWith("E14") Then
                            sykdomFunnet = True
                            Exit For
                        End If
                    Else
                        '- sjekker ICPC:
                        If rad("Diag_Code").ToString.ToUpper.Replace(" ", "").StartsWith("T90") Or rad("Diag_Code").ToString.ToUpper.Replace(" ", "").StartsWith("T89") Then
                            sykdomFunnet = True
                            Exit For
                        End If
                    End If
                End If
            End If
        Next
        If sykdomFunnet = False Then
            If AutoTrigget = False Then
                Dim frm As New frmOK
                frm.Label1.Text = "Pasienten har ingen diabetesdiagnose." & vbNewLine & "VALNEVIK diabetesskjema blir derfor ikke åpnet."
                frm.TopMost = True
                frm.StartPosition = FormStartPosition.CenterScreen
                frm.Refresh()
                frm.ShowDialog()
            End If
        Else  '- hent HPR-nummer til lege:

            SQLsetn = "SELECT USER_HPR_NO from SYS_USER where USER_ID=" & AppDocID

            frmMelding.DefInstance.lblMelding.Text = "Henter HPRnummer for innlogget lege ..."
            frmMelding.DefInstance.Refresh()
            System.Windows.Forms.Application.DoEvents()

            ' The same connection is reused after being closed; Fill reopens it for this query.
            AdapterODBC = New OdbcDataAdapter(SQLsetn, ODBCVisionConn)
            BuilderODBC = New OdbcCommandBuilder(AdapterODBC)
            DataSetODBC = New DataSet()
            TabellODBC = New DataTable()

            Try
                Tabellnavn = "HPRnummer"
                AntallRader = AdapterODBC.Fill(DataSetODBC, Tabellnavn)
                TabellODBC = DataSetODBC.Tables(Tabellnavn)
            Catch ex As Exception
                If AutoTrigget = False Then MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                Exit Sub
            Finally
                If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
            End Try
            frmMelding.DefInstance.lblMelding.Text = "Bearbeider HPRnummer ..."
            frmMelding.DefInstance.Refresh()
            System.Windows.Forms.Application.DoEvents()

            For Each rad In TabellODBC.Rows
                If rad("USER_HPR_NO") Is DBNull.Value = False Then
                    ' When several rows come back, the last one wins. With no rows, mHPR keeps
                    ' whatever value it already had.
                    mHPR = Trim(rad("USER_HPR_NO"))
                    ' Values shorter than seven characters are not accepted as HPR numbers and are
                    ' blanked.
                    If mHPR.Length < 7 Then mHPR = ""
                End If
            Next

            Dim fodtFunnet As Boolean = True
            Dim aldersjekk As DateTime = HentVisionTakst()

            Dim innsendtTakst As String = ""
            Try
                ' Only the year is compared, so any date in the current calendar year counts as
                ' already submitted.
                If aldersjekk.Year = System.DateTime.Now.Year Then
                    PeldevioDiab.DefInstance.lblTakst.Text = "Takst 109 er sendt inn i år"
                    PeldevioDiab.DefInstance.lblTakst.ForeColor = Color.DarkGreen
                Else

                End If
            Catch ex As Exception

            End Try

            ' This is reached only when a diabetes diagnosis was found and the HPR query did not
            ' fail.
            blnStoppSkjema = False

        End If
    End Sub

End Module
