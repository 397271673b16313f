''' <summary>
''' Rebuilds the lab-test lookup tables in the local DAO database dbDiab and binds them to list
''' boxes on frmVelgLab. LagFyllDatabase empties tblBrukerAnalyser and tblLabtxt, then refills them
''' from a SQL Server source with per-analysis counts since a cutoff and with one name per analysis.
''' FyllLabTxt joins those two tables into lstLabTxt as "name&lt;Tab&gt;(count)" rows keyed by
''' ProveID. KobleAutoMR reads those rows back, sorts each name into a lab group with keyword and
''' regex rules, and appends new matches to tblValgGruppeLab, which FyllBrukerTxt lists for the
''' group in LabGr. FyllLabTxt, LagFyllDatabase and KobleAutoMR open and close the database through
''' modAFAdm, while FyllBrukerTxt needs it already open.
''' </summary>
Module modVelgLab

    ''' <summary>
    ''' Sixteen slots (0 to 15) that LagFyllDatabase fills, one per tblLabGrupper row in table
    ''' order; a table with more than 16 rows would index past the end.
    ''' </summary>
    Dim LabNavnArr(15) As String
    Dim LabGrNrArr(15) As Short
    Public Sign As String
    ''' <summary>
    ''' Group number that FyllBrukerTxt compares with each row's Labgruppe field to choose which
    ''' tblValgGruppeLab entries to show.
    ''' </summary>
    Public LabGr As Short
    Public tdfWMtab As DAO.TableDef
    Public tdfIDtab As DAO.TableDef
    Public recLabGrupper As DAO.Recordset
    ''' <summary>
    ''' Module-level recordset that both FyllBrukerTxt and KobleAutoMR open over tblValgGruppeLab;
    ''' each routine closes it and sets it to Nothing before returning.
    ''' </summary>
    Public recValgLab As DAO.Recordset
    Dim recBrukerProver As DAO.Recordset
    Dim recIDLab As DAO.Recordset
    Dim linje As String
    Public ODBCVisionConn As Odbc.OdbcConnection
    Dim SoekeOrd As clsSearchWords
    ''' <summary>
    ''' One instance, created when the module initialises, that every FinnInfodocLab call passes
    ''' words to via Store.
    ''' </summary>
    Dim SearchWords As clsSearchWords = New clsSearchWords


    ''' <summary>
    ''' Fills lstLabTxt with one row per analysis that has both a count in tblBrukerAnalyser and a
    ''' name in tblLabTxt, so KobleAutoMR can later read the same rows back.
    ''' </summary>
    Public Sub FyllLabTxt()

        ' The rest of the routine reads dbDiab, so it must be open first; LukkDB at the end closes
        ' it again.
        modAFAdm.AApneDB()

        ' The inner join drops any ProveID that is missing from either table, and GROUP BY with
        ' MAX collapses duplicates to one name and one count per ProveID. Rows come back sorted by
        ' that name.
        SQLsetn = "SELECT X.ProveID as Provenr, MAX(Navn) as PNavn, MAX(Antall) as Ant " _
                  & "FROM tblBrukerAnalyser as X, tblLabTxt as Y " _
                  & "WHERE X.ProveID = Y.ProveID " _
                  & "GROUP BY X.ProveID " _
                  & "ORDER BY MAX(Navn) ;"
        ' A snapshot is a read-only static copy, which is enough because rows are only read here.
        recBrukerProver = dbDiab.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)

        Dim NewRow As DataRow
        Dim LabTxttable As DataTable = New DataTable
        LabTxttable.Columns.Add(New DataColumn("Display", GetType(String)))
        LabTxttable.Columns.Add(New DataColumn("Id", GetType(String)))
        frmVelgLab.DefInstance.lstLabTxt.Items.Clear()
        With recBrukerProver
            ' MoveFirst on an empty recordset would raise an error, so it runs only when rows
            ' exist; with no rows EOF is already true and the loop is skipped.
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                NewRow = LabTxttable.NewRow()
                ' Display text is the name, a Tab, then the count in brackets, e.g.
                ' "HbA1c<Tab>(120)". KobleAutoMR relies on this layout and cuts the name off at
                ' the Tab.
                NewRow(0) = .Fields("Pnavn").Value & Chr(9) & "(" & .Fields("Ant").Value & ")"
                ' The hidden Id column holds ProveID; it becomes the list's ValueMember and is
                ' what KobleAutoMR stores as ProveID.
                NewRow(1) = .Fields("Provenr").Value
                LabTxttable.Rows.Add(NewRow)
                .MoveNext()
            Loop
            .Close()
        End With
        ' Binding the DataTable makes each list item a DataRowView, so callers index an item's
        ' columns by position: 0 is Display and 1 is Id.
        frmVelgLab.DefInstance.lstLabTxt.DataSource = LabTxttable
        frmVelgLab.DefInstance.lstLabTxt.DisplayMember = "Display"
        frmVelgLab.DefInstance.lstLabTxt.ValueMember = "Id"

        recBrukerProver = Nothing
        modAFAdm.LukkDB()
    End Sub

    Public Sub PVFyllLabTxt()

    End Sub

    ''' <summary>
    ''' Lists the tblValgGruppeLab entries of the current group (LabGr) in lstBrukerTxt, showing
    ''' Navn with ProveID as the value. It does not call AApneDB, so dbDiab must already be open.
    ''' </summary>
    Public Sub FyllBrukerTxt()

        ' The whole table is read and filtered row by row in the loop rather than with a WHERE
        ' clause.
        recValgLab = dbDiab.OpenRecordset("tblValgGruppeLab", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        ' Clearing the old binding first detaches the previous DataTable before the new one is
        ' bound further down.
        frmVelgLab.DefInstance.lstBrukerTxt.DataSource = Nothing

        Dim NewRow As DataRow
        Dim LabTxttable As DataTable = New DataTable
        LabTxttable.Columns.Add(New DataColumn("Display", GetType(String)))
        LabTxttable.Columns.Add(New DataColumn("Id", GetType(String)))

        With recValgLab
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                ' Only rows whose Labgruppe equals LabGr are kept; with no match the list is bound
                ' to an empty table.
                If .Fields("Labgruppe").Value = LabGr Then
                    NewRow = LabTxttable.NewRow()
                    NewRow(0) = .Fields("Navn").Value
                    NewRow(1) = .Fields("ProveID").Value
                    LabTxttable.Rows.Add(NewRow)
                End If
                .MoveNext()
            Loop
            .Close()
        End With
        frmVelgLab.DefInstance.lstBrukerTxt.DataSource = LabTxttable
        frmVelgLab.DefInstance.lstBrukerTxt.DisplayMember = "Display"
        frmVelgLab.DefInstance.lstBrukerTxt.ValueMember = "Id"
        recValgLab = Nothing

    End Sub

    ''' <summary>
    ''' Loads the group list into lstLabGr, then clears and rebuilds tblBrukerAnalyser and tblLabtxt
    ''' from the SQL Server source for the period since the cutoff date.
    ''' </summary>
    Public Sub LagFyllDatabase(ByRef KallType As Short)
        Dim s, s2, s3, s4, s5, s6 As String
        Dim ind As Short = 0

        ' Opens dbDiab for the whole routine; every exit path in the live loading branch below
        ' calls LukkDB before leaving.
        modAFAdm.AApneDB()

        ' Rows are read in the table's stored order, and that order decides which slot of
        ' LabNavnArr each group lands in.
        recLabGrupper = dbDiab.OpenRecordset("tblLabGrupper", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        ' This list is filled through Items directly, unlike the DataSource binding used for
        ' lstLabTxt and lstBrukerTxt.
        frmVelgLab.DefInstance.lstLabGr.Items.Clear()
        With recLabGrupper
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                ' The group name is indented by two spaces and followed by 150 spaces, which
                ' pushes the group number appended on the next line far past the visible part of
                ' the list text while keeping it at the end of the string.
                LabNavnArr(ind) = "  " & .Fields("Navn").Value & Space(150)
                LabNavnArr(ind) = LabNavnArr(ind) & .Fields("Labgruppe").Value
                ' ind counts rows read, so the sixteenth row fills slot 15 and a seventeenth would
                ' be out of range.
                ind = ind + 1
                .MoveNext()
            Loop
            .Close()
        End With

        With frmVelgLab.DefInstance
            ' Only nine slots are shown, in the fixed order 0, 3, 2, 9, 6, 5, 12, 7, 8, so the
            ' on-screen order follows these indexes rather than table order. Slot 12 is used, so
            ' tblLabGrupper is expected to hold at least 13 rows.
            .lstLabGr.Items.Add(LabNavnArr(0))
            .lstLabGr.Items.Add(LabNavnArr(3))
            .lstLabGr.Items.Add(LabNavnArr(2))
            .lstLabGr.Items.Add(LabNavnArr(9))
            .lstLabGr.Items.Add(LabNavnArr(6))
            .lstLabGr.Items.Add(LabNavnArr(5))
            .lstLabGr.Items.Add(LabNavnArr(12))
            .lstLabGr.Items.Add(LabNavnArr(7))
            .lstLabGr.Items.Add(LabNavnArr(8))
        End With

        Dim tdato As Date
        ' The cutoff is two years before now; only analyses dated on or after it are counted.
        tdato = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -2, Now)
        ' On a machine with this exact name the window widens to twenty years.
        If Environment.MachineName = "2003SERVER" Then tdato = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -20, Now)
        ' The cutoff is formatted as eight digits, year then month then day, before ByggSQLDato
        ' turns it into the form the queries use.
        Dim datoS3 As String = tdato.ToString("yyyyMMdd")
        ' The converted value is what the live query places inside quotes in its Date comparison.
        datoS3 = modAFAdm.ByggSQLDato(datoS3, "W3")

        ' Both tables are emptied before reloading, so the counts and names reflect only this run;
        ' without it, rows from earlier runs would stay and be repeated.
        s = "DELETE FROM tblBrukerAnalyser;"
        dbDiab.Execute(s)
        s = "DELETE FROM tblLabtxt;"
        dbDiab.Execute(s)

        Dim CHRID As String
        Dim CHRANT As String
        Dim SQLsetn As String
        Dim recLabTxt As DAO.Recordset
        Dim NavnPv As String
        Dim oleDbConnection As System.Data.OleDb.OleDbConnection
        Dim oleDbDataReader, oleDbDataReader2 As System.Data.OleDb.OleDbDataReader

        If False Then

            SQLsetn = "SELECT PRØVEID as PRID, count(PRØVEID) as ANT FROM Tbl00023 WHERE DATO >= " & datoS3 & " GROUP BY PRØVEID ;"
            Try
                Dim oleDbConnectionString As String
                oleDbConnectionString = "Provider=VFPOLEDB.1;" _
                                        & "Data Source=" & JournalOmrX & ";" _
                                        & "Mode=Read|Share Deny None;" _
                                        & "Collating Sequence=general"

                oleDbConnection = New System.Data.OleDb.OleDbConnection(oleDbConnectionString)
                If oleDbConnection.State = ConnectionState.Closed Then oleDbConnection.Open()
                Dim oleDbCommand As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(SQLsetn, oleDbConnection)
                oleDbDataReader = oleDbCommand.ExecuteReader()
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
            End Try

            While oleDbDataReader.Read

                If Not IsDBNull(oleDbDataReader.Item("PRID")) Then
                    CHRID = oleDbDataReader.Item("PRID")
                    CHRANT = oleDbDataReader.Item("ANT")
                    s = "INSERT INTO tblBrukerAnalyser " _
                        & "(Signatur, ProveID, Antall) " _
                        & "VALUES (' '," & CHRID & ", " & CHRANT & ") "
                    dbDiab.Execute(s)
                End If

            End While

            ' LAGE TABELL FOR Å OVERFØRE BARE NUMMER VERDIER TIL ID FELTET I LABPRØVEREGISTRET --- 

            s = "SELECT ID, max(NAVN) as MNavn FROM Tbl00020 GROUP BY ID ;"
            Try
                Dim oleDbConnectionString As String
                oleDbConnectionString = "Provider=VFPOLEDB.1;" _
                                        & "Data Source=" & JournalOmrX & ";" _
                                        & "Mode=Read|Share Deny None;" _
                                        & "Collating Sequence=general"

                oleDbConnection = New System.Data.OleDb.OleDbConnection(oleDbConnectionString)
                If oleDbConnection.State = ConnectionState.Closed Then oleDbConnection.Open()

                Dim oleDbCommand2 As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(s, oleDbConnection)

                oleDbDataReader2 = oleDbCommand2.ExecuteReader()
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
            End Try
            recLabTxt = dbDiab.OpenRecordset("tblLabTxt", DAO.RecordsetTypeEnum.dbOpenTable)

            While oleDbDataReader2.Read
                If Not IsDBNull(oleDbDataReader2.Item("ID")) Then
                    If oleDbDataReader2.Item("ID") > 0 Then
                        NavnPv = " "
                        If Not IsDBNull(oleDbDataReader2.Item("MNAVN")) Then NavnPv = oleDbDataReader2.Item("MNAVN")
                        If NavnPv = "" Then NavnPv = " "
                        recLabTxt.AddNew()
                        recLabTxt.Fields("ProveID").Value = oleDbDataReader2.Item("ID")
                        recLabTxt.Fields("Navn").Value = NavnPv
                        recLabTxt.Update()
                    End If
                End If
            End While
            oleDbDataReader2.Close()
            oleDbDataReader2 = Nothing
            recLabTxt.Close()
            recLabTxt = Nothing

            s = "INSERT INTO tblLabtxt " _
                & "(ProveID, Navn) " _
                & "VALUES ( 0, 'UKJENT' ) ;"
            dbDiab.Execute(s)

        End If

        If False Then
            modAFAdm.AapneVisionODBC()

            SQLsetn = "SELECT ANALYSIS_ID, count(ANALYSIS_ID) AANT FROM ANALYSIS_RESULT " _
                      & "WHERE SPECIMEN_TAKEN_TS >= TO_DATE(" & datoS3 & ", 'DD-MM-YYYY') " _
                      & "GROUP BY ANALYSIS_ID "

            Dim ODBCdataAdapter = New System.Data.Odbc.OdbcDataAdapter(SQLsetn, ODBCVisionConn)
            Dim ODBCcommandBuilder As New Odbc.OdbcCommandBuilder(ODBCdataAdapter)
            Dim ODBCdataSet = New DataSet
            Dim ODBCdataTable = New DataTable

            Dim tabnavn As String
            Dim tabantall As Integer
            Try
                tabnavn = "Analyser"
                tabantall = ODBCdataAdapter.Fill(ODBCdataSet, tabnavn)
                ODBCdataTable = ODBCdataSet.Tables(tabnavn)
            Catch ex As Exception
                MsgBox(ex.ToString, MsgBoxStyle.Critical, "Feil i LagFyllDatabase")
                Exit Sub
            Finally
                If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
            End Try

            Dim Treff As Boolean = False

            For Each DR As DataRow In ODBCdataTable.Rows
                recBrukerProver = dbDiab.OpenRecordset("tblBrukerAnalyser", DAO.RecordsetTypeEnum.dbOpenTable)
                If Not IsDBNull(DR.Item("ANALYSIS_ID")) Then
                    If IsNumeric(DR.Item("ANALYSIS_ID")) Then
                        CHRID = " "
                        CHRID = DR.Item("ANALYSIS_ID")
                        CHRANT = DR.Item("AANT")
                        s = "INSERT INTO tblBrukerAnalyser " _
                            & "(Signatur, ProveID, Antall) " _
                            & "VALUES (' '," & CHRID & ", " & CHRANT & ") "
                        dbDiab.Execute(s)
                    End If
                End If
            Next

            ' LAGE TABELL FOR Å OVERFØRE BARE NUMMER VERDIER TIL ID FELTET I LABPRØVEREGISTRET --- 

            SQLsetn = "SELECT ANALYSIS_ID, max(NAME_SHORT) MNavn " _
                      & " FROM ANALYSIS GROUP BY ANALYSIS_ID "
            ODBCdataAdapter = New System.Data.Odbc.OdbcDataAdapter(SQLsetn, ODBCVisionConn)
            ODBCcommandBuilder = New Odbc.OdbcCommandBuilder(ODBCdataAdapter)
            ODBCdataSet = New DataSet
            ODBCdataTable = New DataTable
            Try
                tabnavn = "Analyser"
                tabantall = ODBCdataAdapter.Fill(ODBCdataSet, tabnavn)
                ODBCdataTable = ODBCdataSet.Tables(tabnavn)
            Catch ex As Exception
                MsgBox(ex.ToString, MsgBoxStyle.Critical, "Feil i LagFyllDatabase")
                Exit Sub
            Finally
                If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
            End Try

            recLabTxt = dbDiab.OpenRecordset("tblLabTxt", DAO.RecordsetTypeEnum.dbOpenTable)

            For Each DR As DataRow In ODBCdataTable.Rows
                If Not IsDBNull(DR.Item("ANALYSIS_ID")) Then
                    If IsNumeric(DR.Item("ANALYSIS_ID")) Then
                        NavnPv = " "

                        If Not IsDBNull(DR.Item("MNAVN")) Then
                            If Len(DR.Item("MNAVN")) > 0 Then NavnPv = DR.Item("MNAVN")
                        End If
                        If NavnPv.Length > 30 Then NavnPv = NavnPv.Substring(0, 30)
                        recLabTxt.AddNew()
                        recLabTxt.Fields("ProveID").Value = DR.Item("ANALYSIS_ID")
                        recLabTxt.Fields("Navn").Value = NavnPv
                        recLabTxt.Update()
                    End If
                End If
            Next

            System.Windows.Forms.Application.DoEvents()
            recLabTxt.Close()
            System.Windows.Forms.Application.DoEvents()

            recLabTxt = Nothing
            System.Windows.Forms.Application.DoEvents()

            s = "INSERT INTO tblLabtxt " _
                & "(ProveID, Navn) " _
                & "VALUES ( 0, 'UKJENT' ) ;"
            dbDiab.Execute(s)
            System.Windows.Forms.Application.DoEvents()

        End If

        If False Then
            datoS3 = datoS3.Substring(0, 4) & "-" & datoS3.Substring(4, 2) & "-" & datoS3.Substring(6, 2)
            SQLsetn = "SELECT ANANR as PRID, count(ANANR) as ANT FROM LABANA WHERE DATO>='" & datoS3 & "' GROUP BY ANANR"
            Dim oleDbConnectionStringIB, oleDbConnectionStringIB2 As String
            Dim IBConnection As System.Data.OleDb.OleDbConnection
            Try

                oleDbConnectionStringIB = "Provider=Lcpi.IBPROVIDER;" _
                                        & "Password=<IB_PASSWORD>;" _
                                        & "User ID=lab_reader;" _
                                        & "Data Source=" & InterBaseAdr & ";" _
                                        & "Auto_commit=True;" _
                                        & "ctype=NONE;" _
                                        & "unicode_mode=true;" _
                                        & "ctype_none=WIN1252"

                IBConnection = New System.Data.OleDb.OleDbConnection(oleDbConnectionStringIB)
                If IBConnection.State = ConnectionState.Closed Then
                    IBConnection.Open()
                End If
                Dim oleDbCommandIB As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(SQLsetn, IBConnection)
                oleDbDataReader = oleDbCommandIB.ExecuteReader()
            Catch ex As Exception
                Try
                    oleDbConnectionStringIB = "Provider=Lcpi.IBPROVIDER;" _
                                            & "Password=<IB_PASSWORD_2>;" _
                                            & "User ID=db_reader;" _
                                            & "Data Source=" & InterBaseAdr & ";" _
                                            & "Auto_commit=True;" _
                                            & "ctype=NONE;" _
                                            & "unicode_mode=true;" _
                                            & "ctype_none=WIN1252"

                    IBConnection = New System.Data.OleDb.OleDbConnection(oleDbConnectionStringIB)
                    If IBConnection.State = ConnectionState.Closed Then
                        IBConnection.Open()
                    End If
                    Dim oleDbCommandIB As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(SQLsetn, IBConnection)
                    oleDbDataReader = oleDbCommandIB.ExecuteReader()
                Catch ex2 As Exception

                    MsgBox(ex2.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetes")
                    If IBConnection.State = ConnectionState.Open Then IBConnection.Close()
                    Exit Sub
                End Try

            End Try

            While oleDbDataReader.Read
                If Not IsDBNull(oleDbDataReader.Item("PRID")) Then
                    Try
                        CHRID = oleDbDataReader.Item("PRID")
                        CHRANT = oleDbDataReader.Item("ANT")
                        s = "INSERT INTO tblBrukerAnalyser " _
                            & "(Signatur, ProveID, Antall) " _
                            & "VALUES (' '," & CHRID & ", " & CHRANT & ") "
                        dbDiab.Execute(s)
                    Catch ex As Exception
                        MsgBox("Følgende Labprøve ble ikke lagt til i bildet på grunn av en feil. Innlesingen fortsetter likevel etter du har trykket OK." _
                               & vbCrLf & "PrøveID=" & CHRID & vbCrLf & "Antall=" & CHRANT _
                               & vbCrLf & vbCrLf & "Teknisk feilmelding: " & ex.ToString, MsgBoxStyle.Information, "Valnevik - kobling av analyser")
                    End Try

                End If
            End While
            If IBConnection.State = ConnectionState.Open Then IBConnection.Close()

            oleDbDataReader.Close()

            ' LAGE TABELL FOR Å OVERFØRE BARE NUMMER VERDIER TIL ID FELTET I LABPRØVEREGISTRET --- 

            SQLsetn = "SELECT ANANR, max(ANALYSIS) as MNavn FROM ANALISTE GROUP BY ANANR"
            Try
                If IBConnection.State = ConnectionState.Closed Then IBConnection.Open()

                Dim oleDbCommand2 As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(SQLsetn, IBConnection)

                oleDbDataReader = oleDbCommand2.ExecuteReader()
            Catch ex As Exception
                MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetes")
                If IBConnection.State = ConnectionState.Open Then IBConnection.Close()
                Exit Sub
            End Try
            recLabTxt = dbDiab.OpenRecordset("tblLabTxt", DAO.RecordsetTypeEnum.dbOpenTable)
            While oleDbDataReader.Read
                If Not IsDBNull(oleDbDataReader.Item("ANANR")) Then
                    If oleDbDataReader.Item("ANANR") > 0 Then
                        NavnPv = " "
                        If Not IsDBNull(oleDbDataReader.Item("Mnavn")) Then NavnPv = oleDbDataReader.Item("Mnavn")
                        If NavnPv.Length > 30 Then NavnPv = NavnPv.Substring(0, 30)
                        If NavnPv = "" Then NavnPv = " "
                        recLabTxt.AddNew()
                        recLabTxt.Fields("ProveID").Value = oleDbDataReader.Item("ANANR")
                        recLabTxt.Fields("Navn").Value = NavnPv
                        recLabTxt.Update()
                    End If
                End If
            End While
            If IBConnection.State = ConnectionState.Open Then IBConnection.Close()
            oleDbDataReader.Close()

            oleDbDataReader = Nothing

            s = "INSERT INTO tblLabtxt " _
               & "(ProveID, Navn) " _
               & "VALUES ( 0, 'UKJENT' ) ;"
            dbDiab.Execute(s)

        End If

        If False Then

            ' LEGGE TIL DE ANALYSENE (ID'ENE) SOM ER MÅLT MEN IKKE ER LENKET.

            Dim IDconnection As OleDb.OleDbConnection = New OleDb.OleDbConnection
            Dim frmIndi As frmVelgLab = New frmVelgLab
            modAFAdm.SkrivStatus("Setter opp forbindelsen til Plenario...")
            frmIndi.Refresh()
            System.Windows.Forms.Application.DoEvents()

            IDconnection = GetInfodocConnection()
            modAFAdm.SkrivStatus("Tester for Plenario versjon...")
            frmIndi.Refresh()
            System.Windows.Forms.Application.DoEvents()

            Dim IDdatareader As System.Data.OleDb.OleDbDataReader
            Dim IDcommand As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
            Dim SearchString As String

            Dim HovedPos As Integer
            Dim Ant As Integer
            Dim StrengOk20 As String

            Try
                ' Vi ser hva som er registrert i Infodoc:

                SQLsetn = "SELECT TOP 1 SampleName FROM IDSYS.JouLabSample"
                If IDconnection.State = ConnectionState.Closed Then IDconnection.Open()
                IDcommand = New System.Data.OleDb.OleDbCommand(SQLsetn, IDconnection)
                IDdatareader = IDcommand.ExecuteReader()
                IDdatareader.Close()

                SoekeOrd = New clsSearchWords

                ' Lager en rad med søkeord...
                SQLsetn = "SELECT SampleName, DisplayName FROM IDSYS.JouLabSample jtx " _
                      & "INNER JOIN IDSYS.JOUNOTAT jnt ON jtx.JouNotat_Id=jnt.JouNotatId " _
                      & "WHERE (jnt.NotatDateTm >='" & datoS3 & "')"
                IDcommand = New System.Data.OleDb.OleDbCommand(SQLsetn, IDconnection)
                IDdatareader = IDcommand.ExecuteReader()

                Do While (IDdatareader.Read())

                    CHRID = ""
                    If Not IsDBNull(IDdatareader.Item("DisplayName")) Then CHRID = Left(IDdatareader.Item("DisplayName"), 20)
                    If CHRID = "" Then
                        If Not IsDBNull(IDdatareader.Item("SampleName")) Then CHRID = Left(IDdatareader.Item("SampleName"), 20)
                    End If
                    If CHRID <> "" Then
                        SoekeOrd.Store(CHRID, 1)
                    End If


                Loop
                IDdatareader.Close()
                IDdatareader = Nothing
                modAFAdm.AApneDB()

                recLabTxt = dbDiab.OpenRecordset("tblValgGruppeLab", DAO.RecordsetTypeEnum.dbOpenTable)
                Dim RecordsetErProveID As Boolean = False
                Try
                    recLabTxt.MoveFirst()
                    If recLabTxt.Fields("ProveID").Type = DAO.DataTypeEnum.dbLong Then RecordsetErProveID = True
                Catch ex As Exception
                    RecordsetErProveID = True
                End Try
                modAFAdm.LukkDB()

                modAFAdm.AApneDB()

                If RecordsetErProveID Then
                    s = "DELETE FROM tblValgGruppeLab;"
                    dbDiab.Execute(s)
                    Try
                        s = "ALTER TABLE tblValgGruppeLab DROP ProveID"
                        dbDiab.Execute(s)
                    Catch
                    End Try
                    Try
                        s = "ALTER TABLE tblValgGruppeLab ADD ProveID Text(20);"
                        dbDiab.Execute(s)
                    Catch

                    End Try
                    Try
                        s = "ALTER TABLE tblBrukerAnalyser DROP ProveID"
                        dbDiab.Execute(s)
                    Catch
                    End Try
                    Try
                        s = "ALTER TABLE tblBrukerAnalyser ADD ProveID Text(20);"
                        dbDiab.Execute(s)
                    Catch

                    End Try
                    Try
                        s = "ALTER TABLE tblLabtxt DROP ProveID"
                        dbDiab.Execute(s)
                    Catch
                    End Try
                    Try
                        s = "ALTER TABLE tblLabtxt ADD ProveID Text(20);"
                        dbDiab.Execute(s)
                    Catch

                    End Try

                End If

                CHRANT = 1
                Do
                    SearchString = SoekeOrd.Retrieve
                    Dim TmpStrings() As String = SearchString.Split("#")
                    CHRANT = TmpStrings(0)
                    CHRID = TmpStrings(1)
                    If CHRANT = "0" Then Exit Do

                    s2 = "INSERT INTO tblBrukerAnalyser " _
                            & "(Signatur, ProveID, Antall) " _
                            & "VALUES (' ','" & Replace(CHRID, "'", "''") & "', " & CHRANT & ") ;"
                    dbDiab.Execute(s2)

                    s2 = "INSERT INTO tblLabTxt " _
                      & "(ProveID, Navn) " _
                      & "VALUES ('" & Replace(CHRID, "'", "''") & "', '" & Replace(CHRID, "'", "''") & "') ;"
                    dbDiab.Execute(s2)

                Loop
                s = "INSERT INTO tblLabtxt " _
                              & "(ProveID, Navn) " _
                              & "VALUES ( 0, 'UKJENT' ) ;"

                dbDiab.Execute(s)

                SoekeOrd.RemoveAllWords()
                SoekeOrd = Nothing


            Catch ex As Exception

                If IDconnection.State = ConnectionState.Open Then IDconnection.Close()

                Try

                    ' Lager en rad med søkeord...
                    SQLsetn = "SELECT sus.Signature, krt.RegKontaktID, CONVERT(varchar(10), jnt.NotatDateTm, 104) AS DatoTxt, jtx.tekst, jnc.ChainType " _
                              & "FROM IDSYS.JOUTEXT jtx " _
                              & "INNER JOIN IDSYS.JouChapterDefinition jcd ON jtx.JouChaptersInDefinition_Id=jcd.JouChapterDefinitionID " _
                              & "INNER JOIN IDSYS.JOUNOTAT jnt ON jtx.JouNotat_Id=jnt.JouNotatId " _
                              & "INNER JOIN IDSYS.JOUHEND hnd ON jnt.JouHend_Id=hnd.JouHendID " _
                              & "INNER JOIN IDSYS.JOUKART krt ON hnd.Jou_Id=krt.JourID " _
                              & "INNER JOIN IDSYS.SYSEVENTLINK sel ON jnt.Local_Id=sel.EventLocal_Id " _
                              & "INNER JOIN IDSYS.SYSEVENT sev ON sel.SysEvent_ID=sev.SysEventID " _
                              & "INNER JOIN IDSYS.SYSSESSION sss ON sev.SysSession_Id=sss.SysSessionId " _
                              & "INNER JOIN IDSYS.SYSUSER sus ON sss.User_Id=sus.SysUserID " _
                              & "LEFT OUTER JOIN IDSYS.JouNoteChain jnc ON jnt.JouNotatId=jnc.ParentNote_ID " _
                              & "WHERE (jcd.Name LIKE 'Lab') " _
                              & "AND (jnt.NotatDateTm >='" & datoS3 & "') AND SysEventType=64"

                    If IDconnection.State = ConnectionState.Closed Then IDconnection.Open()
                    IDcommand = New System.Data.OleDb.OleDbCommand(SQLsetn, IDconnection)
                    IDdatareader = IDcommand.ExecuteReader()
                    Dim fant As Boolean
                    Dim NavnFraBase As String

                    modAFAdm.SkrivStatus("Skriver til VALNEVIK-databasen 1 ...")
                    frmIndi.Refresh()
                    System.Windows.Forms.Application.DoEvents()

                    While IDdatareader.Read()
                        If Not IsDBNull(IDdatareader.Item("Tekst")) Then
                            NavnFraBase = IDdatareader.Item("Tekst")
                            Call FinnInfodocLab(NavnFraBase)
                        End If
                    End While
                    IDdatareader.Close()
                    IDdatareader = Nothing

                    ' FORSØK PÅ OPPDELING AV TEKSTEN:

                    Dim Pos As Integer
                    Dim NokStreng As String
                    Dim NewIDRec As DAO.Recordset
                    Dim CharOk50 As String
                    Dim HashNr As Integer
                    Pos = -1
                    CharOk50 = ""
                    HovedPos = 0
                    NokStreng = ""
                    HashNr = 0
                    Ant = 0
                    NewIDRec = dbDiab.OpenRecordset("tblLabTxt", DAO.RecordsetTypeEnum.dbOpenTable)

                    Do Until Pos = 0
                        NokStreng = ""
                        Ant = 0
                        HashNr = 0
                        CharOk50 = SearchWords.Retrieve
                        HovedPos = InStr(1, CharOk50, "#")
                        Pos = Left(CharOk50, HovedPos - 1)
                        NokStreng = Trim(Mid(CharOk50, HovedPos + 1))
                        If NokStreng.Length > 30 Then NokStreng = Left(NokStreng, 30)
                        Ant = Pos
                        HashNr = 0
                        StrengOk20 = ""
                        HashNr = NokStreng.GetHashCode()
                        If NokStreng <> "" Then

                            s2 = "INSERT INTO tblBrukerAnalyser " _
                                & "(Signatur, ProveID, Antall) " _
                                & "VALUES (' ','" & HashNr & "', " & Ant & ") "
                            dbDiab.Execute(s2)

                            NewIDRec.AddNew()
                            NewIDRec.Fields("ProveID").Value = HashNr
                            NewIDRec.Fields("Navn").Value = NokStreng
                            NewIDRec.Update()

                        End If
                    Loop

                    s = "INSERT INTO tblLabtxt " _
                        & "(ProveID, Navn) " _
                        & "VALUES ( 0, 'UKJENT' ) ;"

                    dbDiab.Execute(s)

                    If IDconnection.State = ConnectionState.Open Then
                        IDconnection.Close()
                    End If

                Catch ex2 As Exception

                End Try


            End Try

        End If

        If True Then
            Dim MediataSQL As String
            ' Reads the I3 and I2 entries from the ini file at MediataIniPath and passes each
            ' through IniFile.DeHex and then IniFile.Crypt.
            MediataSQL = modAFAdm.LesIniFile(MediataIniPath, "MediataApp", "I3")
            MediataSQL = IniFile.DeHex(MediataSQL)
            MediataSQL = IniFile.Crypt(MediataSQL, "<DECRYPT_KEY>")
            Dim MediataInterBaseServer As String
            MediataInterBaseServer = modAFAdm.LesIniFile(MediataIniPath, "MediataApp", "I2")
            MediataInterBaseServer = IniFile.DeHex(MediataInterBaseServer)
            MediataInterBaseServer = IniFile.Crypt(MediataInterBaseServer, "<DECRYPT_KEY>") ' KRYPTERT PÅLOGGING
            ' MSSQL AV TYPE Microsoft OLE DB driver for SQL server
            Dim MedIniWinAuth As String
            ' The I4 entry controls the fallback below: when it is non-empty a failed first
            ' connection is reported and the routine stops; when it is empty a second attempt with
            ' Windows integrated security is made.
            MedIniWinAuth = LesIniFile(MediataIniPath, "MediataApp", "I4")
            If MedIniWinAuth <> "" Then
                MediataInterBaseServer = MedIniWinAuth
            End If
            ' MedIniWinAuth skal inneholde enten "" eller UserNavn på den som skal ha Windowsinnlogging
            SQLsetn = "SELECT analysisId as PRID, count(analysisId) as ANT FROM Analyses WHERE Date>='" & datoS3 & "' GROUP BY analysisId"
            Dim SQLconnection As System.Data.OleDb.OleDbConnection
            Dim SQLconnectionString As String
            Try
                ' The first attempt uses a SQL Server login through the SQLOLEDB provider against
                ' SQLserverName and DatabaseName.
                SQLconnectionString = "Provider=SQLOLEDB;" _
                                        & "Data Source=" & SQLserverName & ";" _
                                        & "Initial Catalog=" & DatabaseName & ";" _
                                        & "Connect Timeout=30;" _
                                        & "User Id=lab_user;" _
                                        & "Password=<SQL_PASSWORD>;"

                SQLconnection = New System.Data.OleDb.OleDbConnection(SQLconnectionString)
                If SQLconnection.State = ConnectionState.Closed Then SQLconnection.Open()
                Dim SQLcommand As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(SQLsetn, SQLconnection)
                oleDbDataReader = SQLcommand.ExecuteReader()
            Catch ex As Exception
                ' The half-opened connection is closed before either reporting the error or
                ' retrying, so it is not left behind.
                If SQLconnection IsNot Nothing Then SQLconnection.Close()
                If MedIniWinAuth <> "" Then
                    MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK Kobling av analyser")
                    modAFAdm.LukkDB()
                    Exit Sub
                Else
                    Try
                        ' The retry keeps the same server, catalog and timeout but authenticates
                        ' as the current Windows user (SSPI).
                        SQLconnectionString = "Provider=SQLOLEDB;" _
                        & "Data Source=" & SQLserverName & ";" _
                        & "Initial Catalog=" & DatabaseName & ";" _
                        & "Connect Timeout=30;" _
                        & "Integrated Security=SSPI"

                        SQLconnection = New System.Data.OleDb.OleDbConnection(SQLconnectionString)
                        If SQLconnection.State = ConnectionState.Closed Then SQLconnection.Open()
                        Dim SQLcommand As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(SQLsetn, SQLconnection)
                        oleDbDataReader = SQLcommand.ExecuteReader()
                    Catch ex2 As Exception
                        If SQLconnection IsNot Nothing Then SQLconnection.Close()
                        MsgBox(ex2.ToString, MsgBoxStyle.Critical, "VALNEVIK Kobling av analyser")
                        ' LukkDB runs before Exit Sub so dbDiab, opened at the start of the
                        ' routine, is not left open on this failure path.
                        modAFAdm.LukkDB()
                        Exit Sub
                    End Try
                End If
            End Try
            ' The same reader and connection from whichever attempt succeeded are used here; rows
            ' with a null PRID are skipped.
            While oleDbDataReader.Read
                If Not IsDBNull(oleDbDataReader.Item("PRID")) Then
                    ' ToString lets ProveID be stored as text whatever type the source column has,
                    ' because the insert below quotes it.
                    CHRID = (oleDbDataReader.Item("PRID").ToString)
                    CHRANT = oleDbDataReader.Item("ANT")
                    ' Single quotes in the id are doubled to keep the SQL literal intact, e.g. A'1
                    ' becomes 'A''1'. Signatur is a single space and Antall goes in unquoted as a
                    ' number.
                    s = "INSERT INTO tblBrukerAnalyser " _
                        & "(Signatur, ProveID, Antall) " _
                        & "VALUES (' ','" & Replace(CHRID, "'", "''") & "', " & CHRANT & ") "
                    dbDiab.Execute(s)
                End If
            End While
            ' The reader is closed but the connection stays open for the name query that follows.
            oleDbDataReader.Close()
            ' LAGE TABELL FOR Å OVERFØRE BARE NUMMER VERDIER TIL ID FELTET I LABPRØVEREGISTRET --- 
            SQLsetn = "SELECT AnalysisId, max(AnalysisName) as MNavn FROM AnalyseName GROUP BY AnalysisId"
            Try
                ' Reopens only if the connection was dropped; normally it is still open from the
                ' count query.
                If SQLconnection.State = ConnectionState.Closed Then SQLconnection.Open()
                Dim SQLcommand2 As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(SQLsetn, SQLconnection)
                oleDbDataReader = SQLcommand2.ExecuteReader()
            Catch ex As Exception
                ' On failure the connection is closed and dbDiab released before leaving, as on
                ' the other error paths.
                SQLconnection.Close()
                MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK Kobling av analyser")
                modAFAdm.LukkDB()
                Exit Sub
            End Try
            ' A table-type recordset is opened because AddNew and Update are used to append rows
            ' one at a time.
            recLabTxt = dbDiab.OpenRecordset("tblLabTxt", DAO.RecordsetTypeEnum.dbOpenTable)
            While oleDbDataReader.Read
                ' Null ids and ids whose text is empty are skipped, so every stored ProveID is
                ' non-empty.
                If Not IsDBNull(oleDbDataReader.Item("AnalysisId")) Then
                    If oleDbDataReader.Item("AnalysisId").ToString <> "" Then
                        ' Navn defaults to a single space and stays that way when the source name
                        ' is null or empty.
                        NavnPv = " "
                        If Not IsDBNull(oleDbDataReader.Item("Mnavn")) Then NavnPv = oleDbDataReader.Item("Mnavn")
                        If NavnPv = "" Then NavnPv = " "
                        ' Names longer than 30 characters keep only their first 30, e.g. a
                        ' 45-character name loses its last 15.
                        If NavnPv.Length > 30 Then NavnPv = Left(NavnPv, 30)
                        recLabTxt.AddNew()
                        ' ProveID is stored as text to match the quoted ids written into
                        ' tblBrukerAnalyser, so FyllLabTxt's join lines the two tables up.
                        recLabTxt.Fields("ProveID").Value = oleDbDataReader.Item("AnalysisId").ToString
                        recLabTxt.Fields("Navn").Value = NavnPv
                        recLabTxt.Update()
                    End If
                End If
            End While
            oleDbDataReader.Close()
            oleDbDataReader = Nothing
            recLabTxt.Close()
            recLabTxt = Nothing
            SQLconnection.Close()
            ' Adds a fixed row with ProveID 0 and name UKJENT; FyllLabTxt's inner join shows it
            ' only if tblBrukerAnalyser also has a row with ProveID 0.
            s = "INSERT INTO tblLabtxt " _
               & "(ProveID, Navn) " _
               & "VALUES ( 0, 'UKJENT' ) ;"
            dbDiab.Execute(s)
        End If
        ' Closes dbDiab on the normal path of the routine.
        modAFAdm.LukkDB()
    End Sub

    ''' <summary>
    ''' Walks the rows FyllLabTxt put in lstLabTxt, assigns each name a lab group code through
    ''' ordered keyword rules, and appends every newly matched ProveID to tblValgGruppeLab. Each
    ''' rule may overwrite LType, so the last matching rule wins; the exclusion blocks further down
    ''' then reset some matches to -1, which means no group.
    ''' </summary>
    Sub KobleAutoMR()
        ' The list must already be filled by FyllLabTxt, since each item is read by column
        ' position and must contain a Tab.
        modAFAdm.AApneDB()

        ' Opened as a table so matches can be appended with AddNew and Update.
        recValgLab = dbDiab.OpenRecordset("tblValgGruppeLab", DAO.RecordsetTypeEnum.dbOpenTable)

        Dim ii As Integer
        Dim ProveID As String
        Dim LType As Short
        Dim ILPID As String
        Dim GrptxtPosUKEFF As Short
        Dim UKEFF As Boolean

        Dim AntLinjerL As Integer
        AntLinjerL = frmVelgLab.DefInstance.lstLabTxt.Items.Count
        ' One pass per list row; rows are handled independently except for UKEFF, which is
        ' declared outside the loop.
        For ii = 0 To AntLinjerL - 1
            ' Column 0 of the bound DataRowView is the Display text built by FyllLabTxt.
            ILPID = (frmVelgLab.DefInstance.lstLabTxt.Items(ii))(0)
            ' Keeps the text before the Tab, e.g. "HbA1c<Tab>(120)" gives "HbA1c". A row with no
            ' Tab would make the length -1, so the row format from FyllLabTxt is required.
            ILPID = Left(ILPID, InStr(ILPID, Chr(9)) - 1)

            ' Column 1 is the Id column, i.e. the ProveID that is written into tblValgGruppeLab on
            ' a match.
            ProveID = (frmVelgLab.DefInstance.lstLabTxt.Items(ii))(1).ToString
            ' -1 means no group; a row keeps it unless a rule below matches.
            LType = -1
            ILPID = Trim(ILPID)
            Dim TmpUC As String

            ' The original casing is kept in TmpUC for the Navn field, while every rule tests the
            ' upper-cased copy.
            TmpUC = ILPID
            ILPID = UCase(ILPID)

            ' Code 4 is keyed on KOL or CHOL anywhere in the name, e.g. S-KOLESTEROL; later rules
            ' can still move it to 3 or 10, and the type 4 exclusions further down apply to it.
            If InStr(ILPID, "KOL") > 0 Then LType = 4
            If InStr(ILPID, "CHOL") > 0 Then LType = 4
            ' InStr with a start position only looks for EROL at or after the first KO, so
            ' KOLESTEROL matches but a name with EROL before any KO does not.
            GrptxtPosUKEFF = InStr(ILPID, "KO")
            If GrptxtPosUKEFF > 0 Then
                If InStr(GrptxtPosUKEFF, ILPID, "EROL") > 0 Then LType = 4
            End If
            If ILPID = "TC" Then LType = 4
            ' An exact S-AKOL gets code 3, and so does any name containing HDL, e.g. S-HDL-KOL
            ' moves from 4 to 3 here.
            If ILPID = "S-AKOL" Then LType = 3
            If InStr(ILPID, "HDL") > 0 Then LType = 3

            'HBA1C
            If InStr(ILPID, "A1C") > 0 Then LType = 1
            ' Each following search starts at the first HB, so HBA1C, HBAC and HBC1 variants give
            ' code 1 only when the second part comes after HB.
            GrptxtPosUKEFF = InStr(ILPID, "HB")
            If GrptxtPosUKEFF > 0 Then
                If InStr(GrptxtPosUKEFF, ILPID, "A|C") > 0 Then LType = 1
                If InStr(GrptxtPosUKEFF, ILPID, "AC") > 0 Then LType = 1
                If InStr(GrptxtPosUKEFF, ILPID, "C1") > 0 Then LType = 1
            End If
            'GLYKOHB
            GrptxtPosUKEFF = InStr(ILPID, "GLY")
            ' GLY followed later by HE or HB also gives code 1.
            If GrptxtPosUKEFF > 0 Then
                If InStr(GrptxtPosUKEFF, ILPID, "HE") > 0 Then LType = 1
                If InStr(GrptxtPosUKEFF, ILPID, "HB") > 0 Then LType = 1
            End If
            ' These extra checks apply only when the name starts with B, e.g. B-HBA1C: HB is found
            ' at position 3 and A1 after it, giving 1.
            If InStr(ILPID, "B") = 1 Then
                If InStr(ILPID, "GLYKO") > 0 Then LType = 1
                GrptxtPosUKEFF = InStr(ILPID, "HB")
                If GrptxtPosUKEFF > 0 Then
                    If InStr(GrptxtPosUKEFF, ILPID, "A1") > 0 Then LType = 1
                End If
                ' A result of 2 means the name starts with B-GL; an H after position 2 and a B
                ' after that H then give code 1.
                If InStr(ILPID, "-GL") = 2 Then
                    GrptxtPosUKEFF = InStr(2, ILPID, "H")
                    If GrptxtPosUKEFF > 0 Then
                        If InStr(GrptxtPosUKEFF, ILPID, "B") > 0 Then LType = 1
                    End If
                End If
                If InStr(ILPID, "-HB") = 2 Then
                    If InStr(2, ILPID, "GLY") > 0 Then LType = 1
                End If
                If ILPID = "GLYKOH" Then LType = 1
            End If
            'LDL-KOL
            If InStr(ILPID, "LDL") > 0 Then LType = 10
            ' LDL or -L-KOL gives code 10, overriding the earlier KOL match; e.g. S-LDL-KOL went
            ' to 4 at the KOL rule and ends here as 10. CHOL followed later by LD also gives 10.
            If InStr(ILPID, "-L-KOL") > 0 Then LType = 10
            GrptxtPosUKEFF = InStr(ILPID, "CHOL")
            If GrptxtPosUKEFF > 0 Then
                If InStr(GrptxtPosUKEFF, ILPID, "LD") > 0 Then LType = 10
            End If
            'KREAT
            If ILPID = "KREA" Then LType = 6
            ' Exact short forms and the S-CRE and S-KRE prefixes give code 6.
            If ILPID = "SKR" Then LType = 6
            If Left(ILPID, 5) = "S-CRE" Then LType = 6
            If Left(ILPID, 5) = "S-KRE" Then LType = 6
            GrptxtPosUKEFF = InStr(ILPID, "REAT")
            ' The position must be above 1 so the character before REAT exists; a C or K there, as
            ' in KREATININ, gives 6.
            If GrptxtPosUKEFF > 1 Then
                If Mid(ILPID, GrptxtPosUKEFF - 1, 1) = "C" Or Mid(ILPID, GrptxtPosUKEFF - 1, 1) = "K" Then LType = 6
            End If
            GrptxtPosUKEFF = InStr(ILPID, "CR")
            ' KR is searched only when no CR is found, and TIN must come at or after that
            ' position, e.g. S-KREATININ has KR at 3 and TIN later, so it gets 6.
            If GrptxtPosUKEFF = 0 Then GrptxtPosUKEFF = InStr(ILPID, "KR")
            If GrptxtPosUKEFF > 0 Then
                If InStr(GrptxtPosUKEFF, ILPID, "TIN") <> 0 Then LType = 6
            End If
            If InStr(ILPID, "KRNN") > 0 Then LType = 6
            'TRIG
            If ILPID = "S-TG" Then LType = 7
            ' Exact short forms, TRIG anywhere, -TG anywhere or a TGLY prefix give code 7, e.g.
            ' S-TRIGLYSERIDER.
            If ILPID = "TG" Then LType = 7
            If ILPID = "TGL" Then LType = 7
            If ILPID = "TRG" Then LType = 7
            If ILPID = "STG" Then LType = 7
            If ILPID = "TRI" Then LType = 7
            If InStr(ILPID, "TRIG") > 0 Then LType = 7
            If InStr(ILPID, "-TG") > 0 Then LType = 7
            If Left(ILPID, 4) = "TGLY" Then LType = 7
            'HOYDE
            If ILPID = "H" Then LType = 9
            ' Exact spellings give code 9, as does any name over three characters starting with H
            ' and ending in GDE or YDE, e.g. HØYDE.
            If ILPID = "HEIGHT" Then LType = 9
            If ILPID = "MCXHOJDE" Then LType = 9
            If ILPID = "HØYDEN" Then LType = 9
            If ILPID = "HØJDE" Then LType = 9
            If ILPID = "HøJDE" Then LType = 9
            If Left(ILPID, 1) = "H" Then
                If Len(ILPID) > 3 Then
                    If Right(ILPID, 3) = "GDE" Then LType = 9
                    If Right(ILPID, 3) = "YDE" Then LType = 9
                End If
            End If
            If Right(ILPID, 5) = "HØYDE" Then LType = 9
            If Left(ILPID, 1) = "L" Then
                ' Names starting with L, longer than four characters, with Ä as the second
                ' character and NGD at positions 3 to 5 also give 9, e.g. LÄNGD.
                If Len(ILPID) > 4 Then
                    If Mid(ILPID, 2, 1) = "Ä" Or Mid(ILPID, 2, 1) = "ä" Then
                        If Mid(ILPID, 3, 3) = "NGD" Then LType = 9
                    End If
                End If
            End If

            'VEKT
            If ILPID = "V" Then LType = 8
            ' Exact spellings or a name ending in VEKT give code 8.
            If ILPID = "WEIGHT" Then LType = 8
            If ILPID = "VEKT" Then LType = 8
            If ILPID = "VIKT" Then LType = 8
            If ILPID = "VEIER" Then LType = 8
            If ILPID = "VÄGER" Then LType = 8
            If ILPID = "VäGER" Then LType = 8
            If ILPID = "VÅG" Then LType = 8
            If ILPID = "VåG" Then LType = 8
            If ILPID = "MCXVAEGT" Then LType = 8
            If ILPID = "VEKTEN" Then LType = 8
            If ILPID = "VIKTEN" Then LType = 8
            If ILPID = "VÆGT" Then LType = 8
            If Right(ILPID, 4) = "VEKT" Then LType = 8
            ' A weight match is dropped if the name contains "sp" in any case, because
            ' CompareMethod.Text ignores case; e.g. SPVEKT ends in VEKT but becomes -1.
            If LType = 8 Then If InStr(ILPID, "sp", CompareMethod.Text) > 0 Then LType = -1

            Dim xr As System.Text.RegularExpressions.Regex
            ' Any match anywhere in the name gives code 13, case-insensitively, and overrides
            ' every earlier code; e.g. U-ALB/KREA matches ALB.*[CK]RE.
            Dim pattern As String = "ALB.*[CK]RA|[AB]/[CK]|ACR|ALB.*[CK]RE|ALB.*RATIO|A[CK].*RATI|ALB?KR|UALBR|A.*K.*RAT|^AKR|A:C|A/U|ALB/U"
            xr = New System.Text.RegularExpressions.Regex(pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim m As System.Text.RegularExpressions.Match
            m = xr.Match(ILPID)
            ' Match.Value is empty when nothing matched, so a non-empty value means the name
            ' matched.
            If m.Value.ToString <> "" Then
                LType = 13
            Else
                ' Fallback phrase match, also case-insensitive through CompareMethod.Text.
                If InStr(ILPID, "u-albumin pr mmol kr", CompareMethod.Text) > 0 Then LType = 13
            End If
            If LType = 13 Then
                ' A second pattern vetoes code 13, e.g. ALB/KREA KVAL matches the first pattern
                ' but contains KVAL, so it ends as -1.
                Dim ptrn2 As String = "GUA|SCT|X|LIM|KOL|CC|BAKT|[CK]AN|KEL|CLINI|RISIKO|KVAL|CK|[CK]AL[SC]|SCR|OMN|BEREGN"
                xr = New System.Text.RegularExpressions.Regex(ptrn2, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                m = xr.Match(ILPID)
                If m.Value.ToString <> "" Then LType = -1
            End If

            ' Type 4 is dropped if the name contains any of these letters or fragments; that is
            ' why S-KOLESTEROL survives while names with D, G, B, M, J or Y do not.
            If LType = 4 Then
                If InStr(ILPID, "M") > 0 Then LType = -1
                If InStr(ILPID, "D") > 0 Then LType = -1
                If InStr(ILPID, "G") > 0 Then LType = -1
                If InStr(ILPID, "J") > 0 Then LType = -1
                If InStr(ILPID, "Y") > 0 Then LType = -1
                If InStr(ILPID, "B") > 0 Then LType = -1
                If InStr(ILPID, "E-") > 0 Then LType = -1
                If InStr(ILPID, "LP") > 0 Then LType = -1
                If InStr(ILPID, "PR") > 0 Then LType = -1
                If InStr(ILPID, "KK") > 0 Then LType = -1
                If InStr(ILPID, "IS") > 0 Then LType = -1
                If InStr(ILPID, "AS") > 0 Then LType = -1
                If InStr(ILPID, "TRC") > 0 Then LType = -1
                If InStr(ILPID, "RAT") > 0 Then LType = -1
                If InStr(ILPID, "AKOL") > 0 Then LType = -1
                If InStr(ILPID, "LOR") > 0 Then LType = -1
                If InStr(ILPID, "L-KOL") > 0 Then LType = -1
                If InStr(ILPID, "MÅL") > 0 Then LType = -1
                If InStr(ILPID, "CALC") > 0 Then LType = -1
                If InStr(ILPID, "KATE") > 0 Then LType = -1
            End If
            ' HDL matches (3) are dropped when they look like ratios or target values (RAT, a
            ' slash, MÅL, GOAL).
            If LType = 3 Then
                If InStr(ILPID, "RAT") > 0 Then LType = -1
                If InStr(ILPID, "/") > 0 Then LType = -1
                If InStr(ILPID, "MÅL") > 0 Then LType = -1
                If InStr(ILPID, "GOAL") > 0 Then LType = -1
            End If
            ' HbA1c matches (1) are dropped when HEPA appears.
            If LType = 1 Then
                If InStr(ILPID, "HEPA") > 0 Then LType = -1
            End If
            ' LDL matches (10) are dropped for VL, HD, GOAL or MÅL, e.g. anything containing HDL.
            If LType = 10 Then
                If InStr(ILPID, "VL") > 0 Then LType = -1
                If InStr(ILPID, "HD") > 0 Then LType = -1
                If InStr(ILPID, "GOAL") > 0 Then LType = -1
                If InStr(ILPID, "MÅL") > 0 Then LType = -1
            End If
            ' Creatinine matches (6) are dropped for urine and albumin fragments and for AR, AK,
            ' AL, LE or KIN anywhere; S-KREATININ contains none of these and stays 6.
            If LType = 6 Then
                If InStr(ILPID, "UR") > 0 Then LType = -1
                If InStr(ILPID, "U-") > 0 Then LType = -1
                If InStr(ILPID, "ALB") > 0 Then LType = -1
                If InStr(ILPID, "LE") > 0 Then LType = -1
                If InStr(ILPID, "KIN") > 0 Then LType = -1
                If InStr(ILPID, "AR") > 0 Then LType = -1
                If InStr(ILPID, "AK") > 0 Then LType = -1
                If InStr(ILPID, "AL") > 0 Then LType = -1
            End If
            ' Triglyceride matches (7) are dropped for these fragments, including ratio and target
            ' markers.
            If LType = 7 Then
                If InStr(ILPID, "A-") > 0 Then LType = -1
                If InStr(ILPID, "RAT") > 0 Then LType = -1
                If InStr(ILPID, "LOB") > 0 Then LType = -1
                If InStr(ILPID, "LAMO") > 0 Then LType = -1
                If InStr(ILPID, "ANTI") > 0 Then LType = -1
                If InStr(ILPID, "GOAL") > 0 Then LType = -1
                If InStr(ILPID, "MÅL") > 0 Then LType = -1
            End If
            Dim NavnTest As String = ""
            ' Only rows still holding a group code (0 or above) are written.
            If LType > -1 Then
                NavnTest = ""
                ' UKEFF is set to True only when the row has a ProveID; NavnTest then holds that
                ' ProveID for the duplicate scan.
                If ProveID.Length > 0 Then
                    NavnTest = ProveID
                    UKEFF = True
                End If
                ' Linear scan over the whole table for each matched row, so the cost grows with
                ' table size times list size.
                With recValgLab
                    If .RecordCount > 0 Then .MoveFirst()
                    Do While Not .EOF
                        ' A row whose ProveID already exists in tblValgGruppeLab is not added
                        ' again, so reruns do not duplicate links.
                        If .Fields("ProveID").Value = NavnTest Then
                            UKEFF = False
                            Exit Do
                        End If
                        .MoveNext()
                    Loop
                    If UKEFF = True Then

                        .AddNew()
                        ' The new link stores the group code, a blank Signatur, the name in its
                        ' original casing and the ProveID from the list row.
                        .Fields("Labgruppe").Value = LType
                        .Fields("Signatur").Value = " "
                        .Fields("Navn").Value = TmpUC
                        .Fields("ProveID").Value = NavnTest
                        .Update()

                    End If
                End With
            End If
        Next
        ' Releases the recordset and closes dbDiab, pairing with the AApneDB call at the start.
        recValgLab.Close()
        recValgLab = Nothing
        LukkDB()
    End Sub

    ''' <summary>
    ''' Turns an eight-character date string with the day and month in positions 1-2 and 4-5 and a
    ''' two-digit year in positions 7-8 into a Date, or returns DBNull when no valid date can be
    ''' built.
    ''' </summary>
    Public Function DatoPunktum(ByRef InnDato As String)
        Dim UtDato, DatoAar, DatoMnd, DatoDag As String
        ' The placeholder "A" is never a date, so input whose length is not 8 ends as DBNull.
        UtDato = "A"
        If Len(InnDato) = 8 Then
            DatoAar = "20"
            ' Two-digit years starting with 8 or 9 go to the 1900s and all others to the 2000s,
            ' e.g. 95 becomes 1995 and 07 becomes 2007.
            If Mid(InnDato, 7, 1) = "8" Or Mid(InnDato, 7, 1) = "9" Then DatoAar = "19"
            DatoAar = DatoAar & Mid(InnDato, 7, 2)
            DatoDag = Mid(InnDato, 4, 2)
            DatoMnd = Mid(InnDato, 1, 2)
            ' Month-first is tried first; IsDate follows the current culture, so if that order is
            ' not accepted the day and month are swapped and tried again.
            UtDato = DatoMnd & "/" & DatoDag & "/" & DatoAar
            If Not IsDate(UtDato) Then UtDato = DatoDag & "/" & DatoMnd & "/" & DatoAar
        End If
        ' If neither order gives a valid date, the result is DBNull.Value rather than a Date.
        If IsDate(UtDato) Then
            DatoPunktum = CDate(UtDato)
        Else
            DatoPunktum = System.DBNull.Value
        End If
    End Function

    ''' <summary>
    ''' Removes the named table definition from dbDiab.
    ''' </summary>
    Public Sub Fjern_Link(ByRef TblNavn As String)
        ' Prosedyre som fjerner linken til Vision eller Modulab
        On Error GoTo ErrHandler
        ' Any error here, for example no table with that name, jumps to ErrHandler, and Resume
        ' Next continues at Exit Sub, so the routine ends quietly whatever happens.
        dbDiab.TableDefs.Delete(TblNavn)
        Exit Sub
ErrHandler:
        Resume Next
    End Sub

    ''' <summary>
    ''' Picks label words out of free lab text and hands each one to SearchWords with a count of 1.
    ''' The parameter is ByVal, so the cleaning below does not change the caller's string.
    ''' </summary>
    Sub FinnInfodocLab(ByVal Labstreng As String)
        ' Line breaks and double hyphens become spaces, apostrophes are removed, and double spaces
        ' are replaced by single ones before and after, so the text splits cleanly on spaces.
        Labstreng = Labstreng.Replace(vbCrLf, " ").Replace("  ", " ").Replace("'", "").Replace("--", " ").Replace("  ", " ")
        Dim AlleOrd() As String
        Dim Tekstboks As String = ""
        Dim CommaPos As Integer
        Dim DateStreng, LabProeve As String
        ' Splitting on single spaces can yield empty entries; they hold no colon and are skipped
        ' by the loop.
        AlleOrd = Labstreng.Split(" ")
        Dim OrdOver As Integer = 0
        Dim i As Integer

        For i = 0 To AlleOrd.Length - 1
            ' Only tokens containing a colon are treated as "label:value" pairs, e.g. "HbA1c:7,2"
            ' gives the label HbA1c.
            CommaPos = InStr(AlleOrd(i), ":")
            If CommaPos > 0 Then
                LabProeve = Trim(Left(AlleOrd(i), CommaPos - 1))
                ' A label that is numeric once >, <, %, comma and period are removed is discarded,
                ' e.g. the 10 in a clock time like 10:30.
                If IsNumeric(LabProeve.Replace(">", "").Replace("<", "").Replace("%", "").Replace(",", "").Replace(".", "")) Then
                    LabProeve = ""
                End If
                DateStreng = ""
                ' A colon at the start of a token gives an empty label, which is not stored.
                If LabProeve <> "" Then
                    SearchWords.Store(LabProeve, 1)
                End If
            End If
        Next

    End Sub

End Module
