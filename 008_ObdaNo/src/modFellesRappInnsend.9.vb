' Gathers patient data for reports from several databases. WMHentMedInfo reads a patient's fixed
' medications from a Visual FoxPro table and passes each one to BrukMed. PVHentDiagnose fills the
' report table tblDiabDiagRpt in three passes: patients with a T89/T90 diagnosis contact in the
' build period, then patients who only have a form in tblPeldevioDiab, then a pass that adds form
' dates, name, birth date, age and sex to every report row. Both routines work through module
' state (XPasID, SQLsetn, BrSign, Stjerne, the period variables, recRapp and recSkjema), and
' PVHentDiagnose sets blnByggAvbrutt to True when it gives up.
Imports System.Data.Odbc
Imports DAO
Imports RaltaZa4

Partial Module modFellesRappInnsend

    'Databaser

    'Generelle variabler

    'Kartotekvariabler


    'Arbeidsvariabler
    ''' <summary>
    ''' Reads fixed medications for the current XPasID and passes each one to BrukMed.
    ''' </summary>
    Public Sub WMHentMedInfo()
        ' Only rows with FASTMED true for the current XPasID are read, and the ID is joined into
        ' the text as a number.
        SQLsetn = "select ATCNR, MEDIKAMENT, REFPUNKT from TBL00092 where FASTMED and PASIENTID = " & XPasID & " ; "
        Dim MyReader As System.Data.OleDb.OleDbDataReader
        Try
            ' Opens the folder in strDataPath through the Visual FoxPro OLE DB provider, read-only
            ' and without locking other users out.
            Dim strConn As String = "Provider=VFPOLEDB.1;Data Source=" & strDataPath & _
                "" & ";Mode=Read|Share Deny None;Collating Sequence=general"
            Dim MyConnection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection(strConn)
            If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()

            Dim MyCommand As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand(SQLsetn, MyConnection)

            ' CloseConnection means that closing the reader at the end also closes MyConnection,
            ' which is not closed anywhere else.
            MyReader = MyCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Catch Excep As System.Exception
            ' Any failure while opening or running the query shows the full exception and ends the
            ' application's message loop.
            MsgBox(Excep.ToString, MsgBoxStyle.Critical, "VALNEVIK: FinnesSign")
            Application.ExitThread()
        End Try
        ' MyReader is still Nothing when the Try failed before ExecuteReader, so this keeps the
        ' loop from running on it.
        If MyReader Is Nothing Then Exit Sub

        Do While MyReader.Read()
            ' The name keeps only its first two space-separated words: for "Metformin 500 mg
            ' tablett" the first space is at 10 and the second at 14, which gives "Metformin 500".
            ' A name with at most one space is kept whole.
            XFast1M = Trim(SjkTxt(MyReader.Item("MEDIKAMENT")))
            kPos2 = 0 : kPos1 = InStr(1, XFast1M, " ", CompareMethod.Binary)
            If kPos1 > 0 And kPos1 < Len(XFast1M) Then kPos2 = InStr(kPos1 + 1, XFast1M, " ", CompareMethod.Binary)
            If kPos2 > 0 Then XFast1M = Left(XFast1M, kPos2 - 1)
            XATCNr = SjkTxt(MyReader.Item("ATCNR"))
            XRefPkt = SjkNum(MyReader.Item("REFPUNKT"))

            ' Only the ATC number and reference point are passed, and the shortened name stays in
            ' the module variable XFast1M.
            BrukMed(XATCNr, XRefPkt)
        Loop
        MyReader.Close()
    End Sub
    ''' <summary>
    ''' Builds the report rows in tblDiabDiagRpt and stops early, with blnByggAvbrutt set, when the
    ''' signature or the diagnosis IDs cannot be found.
    ''' </summary>
    Public Sub PVHentDiagnose()
        ' AApneDB has to run first because dbDRapp is used right away. recRapp is opened as a
        ' table so that Seek on the PasID index works later.
        AApneDB()
        recRapp = dbDRapp.OpenRecordset _
        ("tblDiabDiagRpt", RecordsetTypeEnum.dbOpenTable)

        ' PV_BrukerNR_SQL returns a condition fragment that is later joined after "DC.OWNER_ID". A
        ' single space means no match, and an empty BrSign skips this check.
        BrukerNrStr = PV_BrukerNR_SQL(BrSign)
        If BrSign <> "" And BrukerNrStr = " " Then
            MsgBox("Finner ikke signaturen " & BrSign & " i journalsystemet! Må avbryte!", MsgBoxStyle.OkOnly, "Feil i signatur")
            blnByggAvbrutt = True
            Exit Sub
        End If

        SQLsetn = "select DIAG_ID from DIAGNOSIS where DIAG_CODE = 'T89' or DIAG_CODE = 'T90' order by DIAG_ID "

        ' Each query opens the connection only if it is closed and closes it again in Finally, so
        ' no connection stays open between steps.
        If ODBCVisionConn.State = ConnectionState.Closed Then ODBCVisionConn.Open()
        Dim MyCommand As Odbc.OdbcDataAdapter
        Dim MyCommandBuilder As Odbc.OdbcCommandBuilder
        MyCommand = New Odbc.OdbcDataAdapter(SQLsetn, ODBCVisionConn)
        MyCommandBuilder = New Odbc.OdbcCommandBuilder(MyCommand)

        Dim MyDataSet As DataSet = New DataSet
        Dim MyDataTable As DataTable = New DataTable
        Dim MyDataRow As DataRow

        Dim aReturnValue As Integer
        Dim ANavnetabell As String
        Try
            ANavnetabell = "Brukere"
            aReturnValue = MyCommand.Fill(MyDataSet, ANavnetabell)
            MyDataTable = MyDataSet.Tables(ANavnetabell)
        Catch Excep As System.Exception
            MsgBox(Excep.ToString, MsgBoxStyle.Critical, "Feil i PV_BrukerNR")
            Exit Sub
        Finally
            If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
        End Try

        Dim strSkjema As String = ""
        Dim strDiagID As String
        Dim intNode As Short = 0

        For Each MyDataRow In MyDataTable.Rows

            strDiagID = MyDataRow.Item("DIAG_ID")
            strDiagID = SjkTxt(strDiagID)
            ' IDs that SjkTxt turns into a single space are left out and not counted.
            If strDiagID <> " " Then
                strSkjema = strSkjema & ", " & strDiagID
                intNode += 1
            End If
        Next

        If intNode = 0 Then
            MsgBox("Finner ingen diagnosenummer å knytte til kodene T89/T90. Må avbryte!", MsgBoxStyle.OkOnly, "Feil ved diagnose-søk")
            blnByggAvbrutt = True
            Exit Sub
        End If

        ' Removes the leading ", ": ", 12, 15" becomes "12, 15" and then "IN (12, 15)", while a
        ' single ID 12 becomes "= 12".
        strSkjema = Right(strSkjema, Len(strSkjema) - 2)
        If intNode = 1 Then
            strSkjema = "= " & strSkjema
        Else
            strSkjema = "IN (" & strSkjema & ")"
        End If

        ' Doubling single quotes lets the signature sit inside a quoted SQL literal.
        Dim strSignSQL As String = Replace(BrSign, "'", "''")

        Dim SQLrapp1 As String
        ' Each of the three queries returns one row per patient with the latest contact time in
        ' the period. SQLrapp1 keeps patients whose regular user has the initials BrSign, SQLrapp2
        ' keeps diagnoses owned by BrukerNrStr, and SQLrapp3 keeps all of them. ByggFraDato and
        ' ByggTilDato are inserted as they stand into TO_DATE with the format DD-MM-YYYY.
        SQLrapp1 = "select C.PAT_ID, max(CONT_TS) TS from DIAGCONT DC, CONTACT C, PATIENT P, SYS_USER S where DC.DIAG_ID " & strSkjema & " and CONT_TS >= TO_DATE(" & ByggFraDato & ", 'DD-MM-YYYY') and CONT_TS <= TO_DATE(" & ByggTilDato & ", 'DD-MM-YYYY') and USER_INITIALS = '" & strSignSQL & "' and C.CONTACT_ID = DC.CONTACT_ID and C.PAT_ID = P.PAT_ID and S.USER_ID = P.USER_ID group by C.PAT_ID "

        Dim SQLrapp2 As String
        SQLrapp2 = "select PAT_ID, max(CONT_TS) TS from DIAGCONT DC, CONTACT C where DC.DIAG_ID " & strSkjema & " and DC.OWNER_ID " & BrukerNrStr & " and CONT_TS >= TO_DATE(" & ByggFraDato & ", 'DD-MM-YYYY') and CONT_TS <= TO_DATE(" & ByggTilDato & ", 'DD-MM-YYYY') and C.CONTACT_ID = DC.CONTACT_ID group by PAT_ID "

        Dim SQLrapp3 As String
        SQLrapp3 = "select PAT_ID, max(CONT_TS) TS from DIAGCONT DC, CONTACT C where DC.DIAG_ID " & strSkjema & " and CONT_TS >= TO_DATE(" & ByggFraDato & ", 'DD-MM-YYYY') and CONT_TS <= TO_DATE(" & ByggTilDato & ", 'DD-MM-YYYY') and C.CONTACT_ID = DC.CONTACT_ID group by PAT_ID "

        ' With "*" and a signature, SQLrapp2 is used. With "*" and no signature, SQLrapp3 is used.
        ' Without "*", SQLrapp1 is used.
        If Stjerne = "*" Then
            SQLsetn = SQLrapp2
            If BrSign = "" Then
                SQLsetn = SQLrapp3
            End If
        Else
            SQLsetn = SQLrapp1
        End If

        If ODBCVisionConn.State = ConnectionState.Closed Then ODBCVisionConn.Open()
        MyCommand = New Odbc.OdbcDataAdapter(SQLsetn, ODBCVisionConn)
        MyCommandBuilder = New Odbc.OdbcCommandBuilder(MyCommand)

        MyDataSet = New DataSet
        MyDataTable = New DataTable

        Try
            ANavnetabell = "Brukere"
            aReturnValue = MyCommand.Fill(MyDataSet, ANavnetabell)
            MyDataTable = MyDataSet.Tables(ANavnetabell)
        Catch Excep As System.Exception
            MsgBox(Excep.ToString, MsgBoxStyle.Critical, "Feil i PV_BrukerNR")
            Exit Sub
        Finally
            If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
        End Try

        Dim XDiagDato As Date
        For Each MyDataRow In MyDataTable.Rows
            ' Rows with an ID of 0 or less are skipped. #1/1/2050# is what SjkDato gives for no
            ' date, so DiagDato stays empty then, and DateValue drops the time part.
            XPasID = SjkNum(MyDataRow.Item("PAT_ID"))
            XDiagDato = SjkDato(MyDataRow.Item("TS"))
            If XPasID > 0 Then
                recRapp.AddNew()
                recRapp.Fields("PasID").Value = XPasID
                If XDiagDato <> #1/1/2050# Then recRapp.Fields("DiagDato").Value = DateValue(XDiagDato)
                recRapp.Update()
            End If
        Next

        System.Windows.Forms.Application.DoEvents()

        ' This index is needed by the Seek in the form pass below.
        recRapp.Index = "PasID"
        SQLsetn = "select PASID from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " group by PASID ;"
        ' With both a signature and "*", only forms signed with BrSign or with BrSign followed by
        ' "_m" count.
        If BrSign <> "" And Stjerne = "*" Then SQLsetn = "select PASID from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " and (LEGESIGN = '" & strSignSQL & "' or LEGESIGN = '" & strSignSQL & "_m') group by PASID ;"
        AApneSkjemaDB()
        recSkjema = dbLORVELOR2skj.OpenRecordset(SQLsetn, RecordsetTypeEnum.dbOpenSnapshot)

        Dim XEldstDato As Date
        Dim PSN As Boolean

        With recSkjema
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                XPasID = SjkNum(recSkjema.Fields("PasID"))
                If XPasID > 0 Then
                    recRapp.Seek("=", XPasID)
                    ' A form patient not already in the report is added directly when Stjerne is
                    ' "*". Otherwise the patient is added only if the initials of its regular user
                    ' in SYS_USER match BrSign.
                    If recRapp.NoMatch Then
                        PSN = False
                        If Stjerne = "*" Then PSN = True
                        If Stjerne <> "*" Then
                            Dim strSQLbruker As String
                            strSQLbruker = "select S.USER_INITIALS SIGN from SYS_USER S, PATIENT P where PAT_ID = " & XPasID & " and S.USER_ID = P.USER_ID "
                            If ODBCVisionConn1.State = ConnectionState.Closed Then ODBCVisionConn1.Open()
                            MyCommand = New Odbc.OdbcDataAdapter(strSQLbruker, ODBCVisionConn1)
                            MyCommandBuilder = New Odbc.OdbcCommandBuilder(MyCommand)

                            MyDataSet = New DataSet
                            MyDataTable = New DataTable

                            Try
                                ANavnetabell = "Brukere"
                                aReturnValue = MyCommand.Fill(MyDataSet, ANavnetabell)
                                MyDataTable = MyDataSet.Tables(ANavnetabell)
                            Catch Excep As System.Exception
                                MsgBox(Excep.ToString, MsgBoxStyle.Critical, "Feil i PV_BrukerNR")
                                Exit Sub
                            Finally
                                If ODBCVisionConn1.State = ConnectionState.Open Then ODBCVisionConn1.Close()
                            End Try

                            System.Windows.Forms.Application.DoEvents()
                            For Each MyDataRow In MyDataTable.Rows
                                If Not IsDBNull(MyDataRow.Item("SIGN")) Then
                                    If MyDataRow.Item("SIGN") = BrSign Then PSN = True
                                End If
                            Next
                        End If
                        If PSN Then
                            recRapp.AddNew()
                            recRapp.Fields("PasID").Value = XPasID
                            recRapp.Update()
                        End If
                    End If
                End If

                .MoveNext()

            Loop
            .Close()
        End With

        recSkjema = Nothing
        System.Windows.Forms.Application.DoEvents()

        ' The table is reopened with the PasID index so that a Seek followed by MoveNext walks
        ' through all forms of one patient in order.
        recSkjema = dbLORVELOR2skj.OpenRecordset("tblPeldevioDiab", RecordsetTypeEnum.dbOpenTable)
        recSkjema.Index = "PasID"

        Dim recPasDB As Recordset
        recPasDB = recRapp
        With recPasDB
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                XPasID = recPasDB.Fields("PasID").Value
                ' Edit is started before the fields are set, and the Update further down commits
                ' it even when nothing changed.
                .Edit()
                XEndrDato = #1/1/2050#
                XRegDato = #1/1/2050#
                ' Starts 50 years back. A form is taken only if its date is later than the last
                ' one taken, so the loop ends on the latest form in the period whose date lies
                ' after all forms taken before it.
                XEldstDato = DateAdd(DateInterval.Year, -50, Today)
                recSkjema.Seek("=", XPasID)
                If Not recSkjema.NoMatch Then
                    XEkstern = False
                    ' The loop runs while the rows belong to the same patient and stops at the end
                    ' of the table.
                    Do While recSkjema.Fields("PasID").Value = XPasID
                        XRegDato = SjkDato(recSkjema.Fields("SkjemaLaget"))
                        If XRegDato <> #1/1/2050# And XRegDato > XEldstDato And XRegDato >= DatoFraBygg And XRegDato <= DatoTilBygg Then
                            XEndrDato = SjkDato(recSkjema.Fields("skjemaendret"))
                            XAvsluttDato = SjkDato(recSkjema.Fields("SkjemaAvsluttet"))
                            If Not IsDBNull(recSkjema.Fields("Ekstern").Value) Then XEkstern = recSkjema.Fields("Ekstern").Value Else XEkstern = False
                            If Not IsDBNull(recSkjema.Fields("Samtykke").Value) Then strSamtykke = recSkjema.Fields("Samtykke").Value Else strSamtykke = ""
                            If Not IsDBNull(recSkjema.Fields("DiabType").Value) Then strDiabType = recSkjema.Fields("DiabType").Value Else strDiabType = ""
                            XEldstDato = XRegDato
                        End If
                        recSkjema.MoveNext()
                        If recSkjema.EOF Then Exit Do
                    Loop
                    ' This holds only when at least one form was taken, because the starting value
                    ' 50 years back normally lies before DatoFraBygg.
                    If XEldstDato >= DatoFraBygg And XEldstDato <= DatoTilBygg Then
                        recPasDB.Fields("SkjemaLaget").Value = XEldstDato
                        If XEndrDato <> #1/1/2050# Then recPasDB.Fields("skjemaendret").Value = XEndrDato
                        If XAvsluttDato <> #1/1/2050# Then recPasDB.Fields("SkjemaAvsluttet").Value = XAvsluttDato
                        recPasDB.Fields("Samtykke").Value = strSamtykke
                        recPasDB.Fields("DiabType").Value = strDiabType
                    End If
                    ' Written for every patient with at least one form: the external flag of the
                    ' form whose date was chosen, False when none was accepted.
                    recPasDB.Fields("Ekstern").Value = XEkstern
                End If

                ' SQL1 and SQL_ListePas are module-level query texts that the patient ID is
                ' appended to.
                SQLsetn = SQL1 & XPasID & " "

                If ODBCVisionConn.State = ConnectionState.Closed Then ODBCVisionConn.Open()
                MyCommand = New Odbc.OdbcDataAdapter(SQLsetn, ODBCVisionConn)
                MyCommandBuilder = New Odbc.OdbcCommandBuilder(MyCommand)

                MyDataSet = New DataSet
                MyDataTable = New DataTable

                Dim MyCommand1 As Odbc.OdbcDataAdapter
                Dim MyCommandBuilder1 As Odbc.OdbcCommandBuilder
                Dim aReturnValue1 As Integer
                Try
                    Dim aNavnetabell2 As String = "Kartotek"
                    aReturnValue = MyCommand.Fill(MyDataSet, aNavnetabell2)
                    MyDataTable = MyDataSet.Tables(aNavnetabell2)
                Catch Excep As System.Exception
                    MsgBox(Excep.ToString, MsgBoxStyle.Critical, "Kartotek")
                    Exit Sub
                Finally
                    If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
                End Try

                System.Windows.Forms.Application.DoEvents()

                SQLsetn = SQL_ListePas & XPasID & " "

                If ODBCVisionConn1.State = ConnectionState.Closed Then ODBCVisionConn1.Open()
                MyCommand1 = New Odbc.OdbcDataAdapter(SQLsetn, ODBCVisionConn1)
                MyCommandBuilder1 = New Odbc.OdbcCommandBuilder(MyCommand1)

                Dim MyDataSet1 As DataSet = New DataSet
                Dim MyDataTable1 As DataTable = New DataTable

                Try
                    Dim aNavnetabell1 As String = "Listepas"
                    aReturnValue1 = MyCommand1.Fill(MyDataSet1, aNavnetabell1)
                    MyDataTable1 = MyDataSet1.Tables(aNavnetabell1)
                Catch Excep As System.Exception
                    MsgBox(Excep.ToString, MsgBoxStyle.Critical, "Feil i PV_BrukerNR")
                    Exit Sub
                Finally
                    If ODBCVisionConn1.State = ConnectionState.Open Then ODBCVisionConn1.Close()
                End Try

                System.Windows.Forms.Application.DoEvents()

                ' A row is filled only when the patient query found the patient and, unless
                ' Stjerne is "*", the list query also returned a row.
                If MyDataTable.Rows.Count > 0 And (Stjerne = "*" Or MyDataTable1.Rows.Count > 0) Then
                    MyDataRow = MyDataTable.Rows(0)

                    XNavn = Trim(SjkTxt(MyDataRow.Item("PAT_LASTNAME")))
                    ' The name is written as "Last, First" and cut to 40 characters. An empty name
                    ' becomes a single space.
                    If Len(XNavn) > 0 Then XNavn = XNavn & ", "
                    XNavn = XNavn & Trim(SjkTxt(MyDataRow.Item("PAT_FIRSTNAME")))
                    If Len(XNavn) > 40 Then XNavn = Left(XNavn, 40)
                    If Len(XNavn) = 0 Then XNavn = " "
                    XFDato = SjkDato(MyDataRow.Item("PAT_DOB"))
                    If XFDato <> #1/1/2050# Then
                        AldMnd = 0
                        If Not IsDBNull(recPasDB.Fields("DiagDato").Value) Then
                            If IsDate(recPasDB.Fields("DiagDato").Value) Then
                                ' Age in months is taken from the diagnosis date first, then the
                                ' form-changed date, then the registration date, in whole months:
                                ' born 15 March 1950 and diagnosed 10 February 2010 gives 718
                                ' months, which is age 59.
                                AldMnd = HeleMaaneder(XFDato, CDate(recPasDB.Fields("DiagDato").Value))
                            End If
                        End If
                        If AldMnd = 0 Then If XEndrDato <> #1/1/2050# Then AldMnd = HeleMaaneder(XFDato, XEndrDato)
                        If AldMnd = 0 Then If XRegDato <> #1/1/2050# Then AldMnd = HeleMaaneder(XFDato, XRegDato)

                        ' A negative month count has 1200 months (100 years) added.
                        If AldMnd < 0 Then AldMnd = AldMnd + 1200
                    End If
                    XKjonn = SjkTxt(MyDataRow.Item("PAT_SEX"))

                    recPasDB.Fields("PasNavn").Value = XNavn
                    ' OperatorID gets a single space when no signature is given.
                    If BrSign = "" Then
                        recPasDB.Fields("OperatorID").Value = " "
                    Else
                        recPasDB.Fields("OperatorID").Value = BrSign
                    End If
                    If XFDato <> #1/1/2050# Then
                        recPasDB.Fields("PasFdato").Value = XFDato
                        ' Integer division turns months into whole years of age.
                        recPasDB.Fields("PasAlder").Value = AldMnd \ 12
                    End If
                    ' Only the first character of the sex code is stored.
                    recPasDB.Fields("PasKjonn").Value = Left(XKjonn, 1)
                End If
                .Update()

                .MoveNext()      ' Move to next record
            Loop

            .Close()
        End With
        recPasDB = Nothing
        ' The recordsets are released before LukkSkjemaDB and LukkDB close their databases.
        recSkjema.Close()
        recSkjema = Nothing
        LukkSkjemaDB()
        recRapp = Nothing
        LukkDB()

        System.Windows.Forms.Application.DoEvents()
    End Sub

End Module
