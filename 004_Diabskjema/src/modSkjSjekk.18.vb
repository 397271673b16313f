' Opens and closes the shared DAO handle to the local form database and the ODBC connections, and
' runs year-end upkeep on that database. Most steps here call AApneDB, run SQL or walk a recordset
' on dbNOKL2skj, and then call LukkDB, so each step reopens the handle. AarsSjekk runs at
' start-up. It stamps closing dates on last year's forms and reads the stored year from
' tblGjeldendeAar. When that year is behind the clock, it calls AarsAvslutning, which rebuilds
' tblAarsRapp and then rewrites tblGjeldendeAar through LagGjeldendeAarTabell. SjekkRappMelding
' later reads tblAarsRapp and XSkrevetDato to decide whether the yearly report message should be
' shown.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports ADODB
Imports System.Management

Partial Module modSkjSjekk

    ''' <summary>
    ''' Creates a DAO engine, takes its first workspace into wrk and opens DataBaseFil into
    ''' dbNOKL2skj. FeilTeller is not reset in this method, so the retry budget is shared across
    ''' calls. Once it reaches 10, a failure only shows a message (unless AutoTrigget) and leaves
    ''' dbNOKL2skj as it was.
    ''' </summary>
    Public Sub AApneDB()
        Dim workspace1 As DAO.DBEngine
        Dim X As Exception
Start0:
        workspace1 = New DAO.DBEngine
        wrk = workspace1.Workspaces(0)
        Try
            dbNOKL2skj = wrk.OpenDatabase(DataBaseFil, False)
        Catch X
            FeilTeller = FeilTeller + 1
            ' Jumps back to Start0 and builds a fresh engine for each retry, up to nine retries in
            ' total.
            If FeilTeller < 10 Then GoTo Start0
            If Not AutoTrigget Then MsgBox("Feil ved åpning av VALNEVIK databasen!" & vbNewLine & X.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
        End Try
    End Sub
    ''' <summary>
    ''' Reads a driver or DSN name and a database alias, then tries four connection-string forms in
    ''' order. The test connection that opens is closed and replaced by a new, unopened one with the
    ''' same string, so callers must Open ODBCVisionConn themselves. If no form works, End stops the
    ''' process.
    ''' </summary>
    Public Sub AapneVisionODBC()
        Dim connectionStrings(10) As String
        Dim connectCounter, workingConn As Integer
        Dim connFailed As Boolean
        Dim ODBCDriverName, DBnavn, LokalRegPath As String
        workingConn = 0
        ODBCDriverName = ""
        DBnavn = ""
        ODBCDriverName = LesIniFile(DormelixIniPath, "PVserver", "ODBCDriverName")
        DBnavn = LesIniFile(DormelixIniPath, "PVserver", "DatabaseAlias")
        ' LesIniFile can return Nothing; turning that into an empty string lets the test below
        ' treat a missing key like a blank one.
        If ODBCDriverName Is Nothing Then ODBCDriverName = ""
        If DBnavn Is Nothing Then DBnavn = ""
        If ODBCDriverName = "" And DBnavn = "" Then
            'Ingen PV verdier: kan nå være satt i PVision.ini
            ODBCDriverName = LesIniFile("Pvision.ini", "Reports", "ODBCDriverName")
            ' Only the DSN name gets a default, so DBnavn can stay blank and leave strings 1, 3
            ' and 4 without an alias.
            If ODBCDriverName = "" Then ODBCDriverName = "PVREPORT"
            DBnavn = LesIniFile("Pvision.ini", "ProfdocVision", "DatabaseAlias")
        End If
        connectionStrings(1) = "Driver={Microsoft ODBC for Oracle};CONNECTSTRING=" & DBnavn & ";uid=interfaceversion001;pwd=<password>;"
        connectionStrings(2) = "UID=interfaceversion001;PWD=<password>;DSN=" & ODBCDriverName & ";"
        connectionStrings(3) = "Data Source=interfaceversion001/<password>@//" & DBnavn & ";"
        connectionStrings(4) = "Driver={Oracle ODBC Driver};Dbq=" & DBnavn & ";Uid=interfaceversion001;Pwd=<password>"
        ' Only slots 1 to 4 of the array are filled and tried. For example, if slot 1 throws and
        ' slot 2 opens, workingConn becomes 2 and the loop ends.
        For connectCounter = 1 To 4
            connFailed = False
            Try
                ODBCVisionConn = New System.Data.Odbc.OdbcConnection(connectionStrings(connectCounter))
                ODBCVisionConn.Open()
            Catch
                connFailed = True
                ' Disposes the failed connection so the next attempt starts from a new object.
                If ODBCVisionConn IsNot Nothing Then ODBCVisionConn.Dispose()
            Finally

            End Try
            If Not connFailed Then
                workingConn = connectCounter
                Exit For
            End If
        Next
        If workingConn > 0 Then
            ODBCVisionConn.Close()
            ODBCVisionConn = New System.Data.Odbc.OdbcConnection(connectionStrings(workingConn))
        Else
            If Not AutoTrigget Then MessageBox.Show("Fant ingen Connection String som funket. Må dessverre avslutte.")
            End
        End If
    End Sub
    ''' <summary>
    ''' CursorLocation is set before Open so the recordset gets a client cursor, whose RecordCount
    ''' gives the actual row count that is shown.
    ''' </summary>
    Private Sub AapneVisionADODB()
        Dim mdCnADO As New ADODB.Connection
        Dim mdRs As New ADODB.Recordset
        Dim strODBC As String
        mdCnADO.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        Try
            strODBC = "Driver={Microsoft ODBC for Oracle};CONNECTSTRING=PV;uid=interfaceversion001;pwd=<password>;"
            mdCnADO.Open(strODBC)
            mdRs.Open("SELECT PAT_SEX from PATIENT", mdCnADO)
            MsgBox(mdRs.RecordCount)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        ' Checking State lets cleanup run whether or not the opens inside the Try succeeded.
        If mdRs.State = ADODB.ObjectStateEnum.adStateOpen Then mdRs.Close()
        If mdCnADO.State = ADODB.ObjectStateEnum.adStateOpen Then mdCnADO.Close()

    End Sub
    ''' <summary>
    ''' Stores the OLE DB connection in the module field oConnOleDb and opens it only when it is
    ''' closed. Errors are shown and not rethrown.
    ''' </summary>
    Private Sub AapneVisionOleDb()
        Dim strOleDbConn As String
        strOleDbConn = "Provider=MSDAOra;" & _
           "Data Source=PV;" & _
           "User Id=interfaceversion001;" & _
           "Password=<password>;"
        Try
            oConnOleDb = New OleDbConnection(strOleDbConn)
            If oConnOleDb.State = ConnectionState.Closed Then
                oConnOleDb.Open()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try

        Dim oCmdOleDb As New OleDbCommand
        Dim oRecOleDb As OleDbDataReader
        oCmdOleDb = New OleDbCommand(SQLsetn, oConnOleDb)
    End Sub
    ''' <summary>
    ''' Reads DBFil from the SXserver section and uses one string for both the ADO connection connSX
    ''' and the ODBC connection ODBCVisionConn.
    ''' </summary>
    Private Sub AapneSystemX_ADO()
        Dim DBFil As String
        DBFil = ""
        DBFil = LesIniFile(DormelixIniPath, "SXserver", "DBFil")
        Dim strODBC As String = _
             "Provider=SIBPROvider.2;Password=<password>;User ID=DBREAD;Data Source=" + DBFil & ";Persist Security Info=True"
        connSX = New ADODB.Connection
        ' This Open sits outside the Try, so a failure here reaches the caller. Only the ODBC open
        ' below is caught and shown.
        connSX.Open(strODBC)
        ODBCVisionConn = New System.Data.Odbc.OdbcConnection(strODBC)
        Try
            ODBCVisionConn.Open()
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Closes and clears dbNOKL2skj. Every exception is swallowed, including the one raised when
    ''' the handle is already Nothing, so back-to-back calls such as those at the end of
    ''' AarsAvslutning have no visible effect.
    ''' </summary>
    Public Sub LukkDB()
        Dim X As Exception
        Try
            dbNOKL2skj.Close()
            dbNOKL2skj = Nothing
        Catch X
        End Try
    End Sub
    Public Sub FjernLinkJournal()
        ' With Resume Next, a missing table or closed handle is skipped silently and the second
        ' delete still runs.
        On Error Resume Next
        dbNOKL2skj.TableDefs.Delete("Tbl00023")
        dbNOKL2skj.TableDefs.Delete("Tbl00060")

    End Sub
    ''' <summary>
    ''' Needs dbNOKL2skj opened beforehand. A failure is written through LoggStatus instead of being
    ''' raised.
    ''' </summary>
    Public Sub DroppTabell(ByRef tblNavn As String)
        Dim SQLdrop As String
        SQLdrop = "DROP TABLE " + tblNavn + " ;"
        Try
            dbNOKL2skj.Execute(SQLdrop)
        Catch X As Exception
            LoggStatus("Feil ved dropping av tabell: " + X.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes files in LoggOmr whose name holds a yyyyMMdd stamp after "\Logg\DL" that lies more
    ''' than two days back. The inner Try skips any name that does not parse, so one odd file does
    ''' not stop the loop.
    ''' </summary>
    Public Sub SlettLoggFiler()
        Dim FilNavn2 As String
        Dim Loggfiler() As String
        Dim FilNavn As String
        Dim DetSoekte As String
        Dim dato1 As Date
        Dim X As Exception
        Loggfiler = IO.Directory.GetFiles(LoggOmr)
        Try
            For Each FilNavn In Loggfiler
                Try
                    FilNavn2 = FilNavn.Replace("/", "\").Replace("\\", "\") ' Mono lists "...\Logg\/DL..." with "/"
                    ' Adding 8 skips the eight characters of "\Logg\DL". For example, if the
                    ' marker starts at index 10, the eight-digit stamp is read from index 18.
                    DetSoekte = FilNavn2.Substring(FilNavn2.IndexOf("\Logg\DL") + 8, 8)
                    ' Rearranges the year, month and day digits into month/day/year text for
                    ' parsing with nfe.
                    DetSoekte = DetSoekte.Substring(4, 2) & "/" & DetSoekte.Substring(6, 2) & "/" & DetSoekte.Substring(0, 4)

                    dato1 = Date.Parse(DetSoekte, nfe) 'diabetes.net bruker norsk datoformat
                    ' The parsed date is at midnight, so a file dated three calendar days back
                    ' gives about -3 and is deleted, while one dated two days back gives -2 and is
                    ' kept.
                    If DateDiff(DateInterval.Day, Now(), dato1) < -2 Then Kill(FilNavn)
                Catch X
                End Try
            Next
        Catch X
        End Try
    End Sub

    Public Sub AarsSjekk()
        'Skal kjøres på starten av året. Vil aarsavslutte alle som var avsluttet ila. forrige år
        Dim _year As Integer
        Dim SqlEndDato, SqlStartDato As String
        Dim SisteAar As String
        Dim recX As DAO.Recordset
        Dim blnIkkeTattIVed As Boolean

        _year = Now.Year
        _year -= 1
        ' Jet reads #...# literals in month/day/year order, so both bounds are built that way for
        ' the previous calendar year.
        SqlEndDato = "12/31/" & _year.ToString
        SqlStartDato = "1/1/" & _year.ToString

        SQLsetn = "UPDATE tblPeldevioDiab SET SkjemaAvsluttet='" & SqlEndDato & "' " & _
            "WHERE Skjemaendret>=#" & SqlStartDato & "# AND Skjemaendret<=#" & SqlEndDato & "# ;"
        AApneDB()
        Try
            dbNOKL2skj.Execute(SQLsetn)
        Catch X As Exception
            LoggStatus("Feil ved årsavslutning av skjema: " + X.ToString)
        End Try
        LukkDB()

        blnSkrivRappMelding = False

        blnIkkeTattIVed = False
        ' "2100" sorts above any real year, so the closing step at the end runs only if a stored
        ' year replaces it.
        SisteAar = "2100"
        XSkrevetDato = GmlDato

        SQLsetn = "select GjeldendeAar, DatoRapp from tblGjeldendeAar ;"
        Try
            AApneDB()
            recX = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
            With recX
                If recX.EOF Then
                    blnIkkeTattIVed = True
                Else
                    recX.MoveFirst()
                    If Not IsDBNull(recX.Fields("GjeldendeAar").Value) Then
                        SisteAar = recX.Fields("GjeldendeAar").Value
                        ' DatoRapp is copied to XSkrevetDato only when the stored year is the
                        ' current year; otherwise XSkrevetDato keeps GmlDato.
                        If SisteAar = Now.Date.ToString("yyyy") Then
                            If Not IsDBNull(recX.Fields("DatoRapp").Value) Then
                                If IsDate(recX.Fields("DatoRapp").Value) Then
                                    XSkrevetDato = recX.Fields("DatoRapp").Value
                                End If
                            End If
                        End If
                    End If

                End If
                recX.Close()
            End With
        Catch X As Exception
            ' A missing table or a read error is handled like an empty table, which makes the code
            ' below recreate it.
            blnIkkeTattIVed = True
        Finally
            LukkDB()
        End Try
        recX = Nothing
        If blnIkkeTattIVed Then
            ' Setting SisteAar to the current year here means a freshly created table never
            ' triggers AarsAvslutning.
            SisteAar = Now.Date.ToString("yyyy")
            LagGjeldendeAarTabell(SisteAar, False)
            XSkrevetDato = Today
        End If
        'Dette vil bare bli kjørt første gang programmet startes opp
        If SisteAar < Now.Date.ToString("yyyy") Then AarsAvslutning(Now.Date.ToString("yyyy"))
    End Sub
    ''' <summary>
    ''' Walks tblsatsdiab and stamps each row without a valid SkjemaAvsluttet date with the last day
    ''' of the previous year. It also collects the distinct doctor initials of those rows, then
    ''' rebuilds tblAarsRapp with one row per initial and marks InnAar as the new year in
    ''' tblGjeldendeAar.
    ''' </summary>
    Public Sub AarsAvslutning(ByVal InnAar As String)
        Dim X As Exception
        Dim LegeListe(300) As String
        Dim LegeIndex, IndexYY As Short
        Dim datoen As Date
        Dim blnSkrivLegeInit As Boolean

        IndexYY = 0
        ' Slot 0 holds a single space, the marker for a missing initial. Because the insert loop
        ' starts at 1, rows without initials get no tblAarsRapp entry.
        LegeListe(0) = " "

        If InnAar.Trim.Length < 2 Then Return

        ' nfno reads "1.1.<year>" day first, and subtracting one day gives 31 December of the year
        ' before InnAar.
        datoen = Date.Parse("1.1." & InnAar, nfno)
        datoen = DateAdd(DateInterval.Day, -1, datoen)

        AApneDB()

        recPeldevioDiab = dbNOKL2skj.OpenRecordset("tblsatsdiab", DAO.RecordsetTypeEnum.dbOpenDynaset)
        With recPeldevioDiab
            If Not .EOF Then
                .MoveFirst()
            End If
            Do While Not .EOF
                blnSkrivLegeInit = True
                If Not IsDBNull(.Fields("SkjemaAvsluttet").Value) Then
                    If IsDate(.Fields("SkjemaAvsluttet").Value) Then blnSkrivLegeInit = False
                End If
                If blnSkrivLegeInit Then
                    .Edit()
                    .Fields("SkjemaAvsluttet").Value = datoen
                    .Update()

                    'Hvis det mangler legeinitialer på pasienten, så gis den legestammens legeinitial som default.
                    'Grunnen til trimm, er at det kan finnes initialer i legestammen som er registrert med blanke i eller bak initialen
                    Dim myLegeInit As String = ""
                    Dim myPasLegeSign As Boolean = False
                    If Not IsDBNull(.Fields("LegeSign").Value) Then
                        myLegeInit = UCase(.Fields("LegeSign").Value)
                    End If
                    myLegeInit = Trim(myLegeInit)
                    ' Initials are upper-cased, trimmed and cut to five characters, so variants of
                    ' the same initial count as one.
                    If Len(myLegeInit) > 5 Then
                        myLegeInit = Left(myLegeInit, 5)
                    End If
                    If Len(myLegeInit) = 0 Then
                        myLegeInit = " "
                    End If
                    blnSkrivLegeInit = True
                    For LegeIndex = 0 To IndexYY
                        If myLegeInit = LegeListe(LegeIndex) Then
                            blnSkrivLegeInit = False
                        End If
                    Next
                    If blnSkrivLegeInit Then
                        ' Once IndexYY reaches 300, each further new initial overwrites slot 300
                        ' instead of running past the array.
                        If IndexYY < 300 Then IndexYY += 1
                        LegeListe(IndexYY) = myLegeInit
                    End If
                End If
                .MoveNext()
            Loop
            .Close()
        End With
        recPeldevioDiab = Nothing

        ' The drop error is ignored, so a first run without the table still continues to the
        ' create.
        SQLsetn = "Drop Table tblAarsRapp ;"
        Try
            dbNOKL2skj.Execute(SQLsetn)
        Catch X
        End Try

        SQLsetn = "Create table tblAarsRapp (GjeldendeAar Text(4), LegeSign Text(10), AntBeskjedRapp Integer, DatoMeldLege Datetime) ;"
        Try
            dbNOKL2skj.Execute(SQLsetn)
        Catch X
        End Try

        If IndexYY > 0 Then
            For LegeIndex = 1 To IndexYY
                SQLsetn = "insert into tblAarsRapp (GjeldendeAar, LegeSign, AntBeskjedRapp) values ('" & Replace(InnAar, "'", "''") & _
                    "', '" & Replace(LegeListe(LegeIndex), "'", "''") & "', 0) ;"
                Try
                    dbNOKL2skj.Execute(SQLsetn)
                Catch X
                    ' A failed insert is treated as fatal: the form is disposed, pending events
                    ' are pumped and the process ends.
                    MsgBox(X.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                    Try
                        PeldevioDiab.DefInstance.Dispose()
                    Catch
                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    System.Windows.Forms.Application.Exit()
                    End
                End Try
            Next
        End If

        LukkDB()
        ' LagGjeldendeAarTabell opens and closes the database itself, which is why the handle is
        ' closed just before it.
        LagGjeldendeAarTabell(InnAar, True)
        LukkDB()

    End Sub
    ''' <summary>
    ''' Returns True only from 15 January to the end of March, in a year other than XSkrevetDato's.
    ''' It also needs the tblAarsRapp row for LegeSign to have no message date or an earlier one, so
    ''' the message comes at most once a day per doctor. Any error jumps to L0 and returns False.
    ''' </summary>
    Function SjekkRappMelding() As Boolean
        On Error GoTo L0
        Dim mnd, dag As Short
        Dim recX As DAO.Recordset
        Dim blnFant As Boolean

        mnd = Now.Month
        ' Leaving early keeps the default return value, False.
        If mnd > 3 Then Exit Function
        If mnd = 1 Then
            dag = Now.Day
            If dag < 15 Then Exit Function
        End If
        If Now.Year = XSkrevetDato.Year Then Exit Function

        AApneDB()
        recX = dbNOKL2skj.OpenRecordset("tblAarsRapp", DAO.RecordsetTypeEnum.dbOpenDynaset)
        blnFant = False
        With recX
            If Not recX.EOF Then .MoveFirst()
            Do While Not .EOF
                blnFant = False
                If Not IsDBNull(.Fields("LegeSign").Value) Then
                    ' The match is exact, so LegeSign must be in the same trimmed, upper-case form
                    ' stored by AarsAvslutning.
                    If .Fields("LegeSign").Value = LegeSign Then
                        blnFant = True
                        ' Exit Do leaves the recordset on the matching row, so the fields read
                        ' below belong to that doctor.
                        Exit Do
                    End If
                End If
                .MoveNext()
            Loop
            If blnFant Then
                blnSkrivRappMelding = False
                If IsDBNull(.Fields("DatoMeldLege").Value) Then
                    blnSkrivRappMelding = True
                End If
                If Not IsDBNull(.Fields("DatoMeldLege").Value) Then
                    If IsDate(.Fields("DatoMeldLege").Value) Then
                        ' A positive day count means the stored date is before today. A date of
                        ' today gives 0 and suppresses a repeat.
                        If DateDiff(DateInterval.Day, .Fields("DatoMeldLege").Value, Today) > 0 Then
                            blnSkrivRappMelding = True
                        End If
                    Else
                        blnSkrivRappMelding = True
                    End If
                End If
                If blnSkrivRappMelding Then
                    .Edit()
                    .Fields("DatoMeldLege").Value = Today
                    .Update()
                End If
            Else
                'Har ikke trykket ok på AvsluttPas i år
                blnSkrivRappMelding = True
                ' A doctor without a row gets one for the current year, stamped today, so later
                ' calls the same day return False.
                .AddNew()
                .Fields("GjeldendeAar").Value = Now.Date.ToString("yyyy")
                .Fields("DatoMeldLege").Value = Today
                .Fields("LegeSign").Value = LegeSign
                .Update()

            End If
            .Close()
        End With

        recX = Nothing
        LukkDB()
        If blnSkrivRappMelding Then Return True
        Exit Function
L0:
        LukkDB()
        Return False
    End Function

    ''' <summary>
    ''' Drops, recreates and refills tblGjeldendeAar, opening and closing the database around each
    ''' statement. With InnNyttAar True, DatoRapp stays null, so the next AarsSjekk keeps
    ''' XSkrevetDato at GmlDato. Otherwise today's date is stored.
    ''' </summary>
    Public Sub LagGjeldendeAarTabell(ByVal InnAar As String, ByVal InnNyttAar As Boolean)
        Dim DatoTxt As String
        SQLsetn = "drop table tblGjeldendeAar ;"
        Try
            AApneDB()
            dbNOKL2skj.Execute(SQLsetn)
        Catch X As Exception
            If Not AutoTrigget Then MsgBox(X.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
        Finally
            LukkDB()
        End Try

        SQLsetn = "Create table tblGjeldendeAar (GjeldendeAar Text(4), DatoRapp Datetime) ;"
        Try
            AApneDB()
            dbNOKL2skj.Execute(SQLsetn)
        Catch X As Exception
            If Not AutoTrigget Then MsgBox(X.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
        Finally
            LukkDB()
        End Try
        DatoTxt = Now.Date.ToString("yyyy/MM/dd")
        ' Single quotes in InnAar are doubled so the year text cannot end the SQL string early.
        SQLsetn = "insert into tblGjeldendeAar (GjeldendeAar, DatoRapp) values ('" & Replace(InnAar, "'", "''") & "', '" & DatoTxt & "');"
        If InnNyttAar Then
            SQLsetn = "insert into tblGjeldendeAar (GjeldendeAar) values ('" & Replace(InnAar, "'", "''") & "') ;"
        End If
        Try
            AApneDB()
            dbNOKL2skj.Execute(SQLsetn)
        Catch X As Exception
            ' If the insert fails, the table is left empty, and the program shuts down in the same
            ' way as in AarsAvslutning.
            MsgBox(X.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Try
                PeldevioDiab.DefInstance.Dispose()
            Catch
            End Try
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Application.Exit()
            End
        Finally
            LukkDB()
        End Try
    End Sub
End Module
