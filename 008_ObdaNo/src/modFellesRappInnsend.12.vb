' Fills the report table tblDiabDiagRpt with a row per patient for the current reporting period,
' reading a journal database through OleDb and a local forms database through DAO. A first pass
' adds each patient whose latest diagnosis matching strDiagBet falls in the period. A second pass
' adds patients who only have a diabetes form in the period, filtered by doctor signature or by
' DOC_ID. A third pass edits every row with data from the patient's latest form and the patient's
' name, birth date, age and sex. Each journal query tries the READIT login first and falls back to
' DBREAD, and module-level variables such as SQLsetn and XPasID are reused from pass to pass.
Partial Module modFellesRappInnsend


    '====================

    Public Sub SXHentDiagnose_prev()
        'Henter siste diagnose for populasjonen som skal behandles denne korsttoget

        Dim strSel As String = "select KARTOTEK.ID, max(DIAGNOSE.DATO) DDATO from DIAGNOSE, KARTOTEK where " & strDiagBet & " and DIAGNOSE.DATO >= " & ByggFraDato & " and DIAGNOSE.DATO <= " & ByggTilDato & " and DIAGNOSE.ID = KARTOTEK.ID and KARTOTEK.DOC_ID IN (DOC_ID) " & " group by KARTOTEK.ID "
        Dim strVSel As String = "select ID, max(DATO) DDATO from DIAGNOSE where " & strDiagBet & " and DOC_ID IN (DOC_ID) " & " and DATO >= " & ByggFraDato & " and DATO <= " & ByggTilDato & " group by ID "

        ' All three queries return one row per patient ID with the latest diagnosis date inside
        ' the period. ByggFraDato and ByggTilDato are spliced straight into the journal SQL text.
        Dim strG As String = "select ID, max(DATO) DDATO from DIAGNOSE where " & strDiagBet & " and DATO >= " & ByggFraDato & " and DATO <= " & ByggTilDato & " group by ID "
        Dim DDato As Date
        Dim SisteDato As Date

        ' Stjerne "*" with a signature uses the query filtered only on DIAGNOSE.DOC_ID. Stjerne
        ' "*" with an empty BrSign uses the query with no DOC_ID filter. Any other Stjerne uses
        ' the query joined to KARTOTEK.
        If Stjerne = "*" Then
            SQLsetn = strVSel
            If BrSign = "" Then
                SQLsetn = strG
            End If
        Else
            SQLsetn = strSel
        End If
        'Open the diabetesregister for write operations/appends
        AApneDB() 'mdiabdata fra hoveddatamappe + pasttid.mdb fra aktuelt år (nåværende, eller forrige hvis det er nødvendig)
        ' A table-type recordset is used so rows can be appended here and, once indexed, found
        ' with Seek in the next pass.
        recRapp = dbDRapp.OpenRecordset("tblDiabDiagRpt", DAO.RecordsetTypeEnum.dbOpenTable)
        Dim strSjekk As String
        Dim Sjekk As OleDb.OleDbDataReader = Nothing
        Dim res As OleDb.OleDbDataReader = Nothing
        Dim conStr As String
        Dim con As OleDb.OleDbConnection = Nothing
        Dim Kommando As OleDb.OleDbCommand
        Try
            ' The READIT login is tried first. Any exception while connecting or executing falls
            ' through to the DBREAD login below.
            conStr = "Provider=Lcpi.IBPROVIDER;" & _
            "Password=YOUR_READIT_PASSWORD;" & _
            "User ID=READIT;" & _
            "Data Source=" & InterbaseAdr & ";" & _
            "Auto_commit=True;unicode_mode=true;" & _
            "ctype=NONE;" & _
            "ctype_none=WIN1252"
            con = New OleDb.OleDbConnection(conStr)
            If con.State = ConnectionState.Closed Then con.Open()
            Kommando = New OleDb.OleDbCommand(SQLsetn, con)
            res = Kommando.ExecuteReader
        Catch exC As Exception
            ' The connection from the failed attempt is closed before a new one is built for the
            ' retry.
            If con IsNot Nothing AndAlso con.State = ConnectionState.Open Then con.Close()
            Try
                conStr = "Provider=Lcpi.IBPROVIDER;" & _
                "Password=YOUR_DBREAD_PASSWORD;" & _
                "User ID=DBREAD;" & _
                "Data Source=" & InterbaseAdr & ";" & _
                "Auto_commit=True;" & _
                "ctype=NONE;unicode_mode=true;" & _
                "ctype_none=WIN1252"
                con = New OleDb.OleDbConnection(conStr)
                If con.State = ConnectionState.Closed Then con.Open()
                Kommando = New OleDb.OleDbCommand(SQLsetn, con)
                res = Kommando.ExecuteReader
            Catch ex2 As Exception
                MsgBox(ex2.ToString, MsgBoxStyle.Critical, "SXHentDiagnose1")
                ' If both logins fail, the message is shown and the thread is ended, so no report
                ' rows are written.
                Application.ExitThread()
                Exit Sub
            End Try
        End Try
        If IsDBNull(res) Then GoTo NesteSk2
        Do While res.Read

            ' The ID column name comes from JSys. Rows whose ID does not convert to a positive
            ' number are skipped.
            XPasID = SjkNum(res.Item(JSys))
            DDato = SjkDato(res.Item("DDATO"))
            If XPasID > 0 Then
                recRapp.AddNew()
                recRapp.Fields("PasID").Value = XPasID
                ' Throughout this method, 1 Jan 2050 is the value treated as "no date", so
                ' DiagDato is left empty in that case.
                If DDato <> #1/1/2050# Then recRapp.Fields("DiagDato").Value = DDato
                recRapp.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
            End If
        Loop
NesteSk2:
        res.Close()
        res = Nothing
        If con.State = ConnectionState.Open Then con.Close()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        ' Indexing on PasID lets the next pass use Seek to tell whether a patient already has a
        ' row.
        recRapp.Index = "PasID"
        ' The forms query runs against the DAO database, so it uses the Acc date variants.
        SQLsetn = "select PASID from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " group by PASID ;"
        If BrSign <> "" And Stjerne = "*" Then
            ' Single quotes are doubled so the signature stays inside the SQL literal. Forms
            ' signed with the plain signature or with the signature plus "_m" both match.
            Dim SignSql As String = Replace(BrSign, "'", "''")
            SQLsetn = "select PASID from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " and (LEGESIGN = '" & SignSql & "' or LEGESIGN = '" & SignSql & "_m') ;"
        End If
        AApneSkjemaDB()

        recSkjema = dbLORVELOR2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Dim aldri As Integer
        Dim OK As Boolean
        aldri = -5000
        With recSkjema
            ' MoveFirst is only called when the snapshot has rows. On an empty result the loop
            ' ends at once on EOF.
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                XPasID = SjkNum(.Fields("PasID").Value)
                If XPasID > 0 Then
                    ' Patients already added from the diagnosis query are skipped, so they are not
                    ' inserted a second time.
                    recRapp.Seek("=", XPasID)
                    If recRapp.NoMatch Then
                        OK = False
                        ' With "*" every unseen form patient is accepted. Otherwise the patient's
                        ' KARTOTEK DOC_ID decides.
                        If Stjerne = "*" Then OK = True
                        If Stjerne <> "*" Then
                            strSjekk = "select DOC_ID, FLEGE from KARTOTEK where ID = " & XPasID & " ;"
                            Try
                                conStr = "Provider=Lcpi.IBPROVIDER;" & _
                                "Password=YOUR_READIT_PASSWORD;" & _
                                "User ID=READIT;" & _
                                "Data Source=" & InterbaseAdr & ";" & _
                                "Auto_commit=True;" & _
                                "ctype=NONE;unicode_mode=true;" & _
                                "ctype_none=WIN1252"
                                con = New OleDb.OleDbConnection(conStr)
                                If con.State = ConnectionState.Closed Then con.Open()
                                Kommando = New OleDb.OleDbCommand(strSjekk, con)
                                ' A fresh connection is opened per patient, with the same
                                ' READIT-then-DBREAD fallback as the first query.
                                Sjekk = Kommando.ExecuteReader
                            Catch exWc As Exception
                                Try
                                    conStr = "Provider=Lcpi.IBPROVIDER;" & _
                                    "Password=YOUR_DBREAD_PASSWORD;" & _
                                    "User ID=DBREAD;" & _
                                    "Data Source=" & InterbaseAdr & ";" & _
                                    "Auto_commit=True;" & _
                                    "ctype=NONE;unicode_mode=true;" & _
                                    "ctype_none=WIN1252"
                                    con = New OleDb.OleDbConnection(conStr)
                                    If con.State = ConnectionState.Closed Then con.Open()
                                    Kommando = New OleDb.OleDbCommand(strSjekk, con)
                                    Sjekk = Kommando.ExecuteReader
                                Catch ex As Exception
                                    MsgBox(ex.ToString, MsgBoxStyle.Critical, "SXHentDiagnose2")
                                    Application.ExitThread()
                                End Try
                            End Try
                            Application.DoEvents()
                            If Not Sjekk Is Nothing Then
                                Do While Sjekk.Read
                                    If Not IsDBNull(Sjekk.Item("DOC_ID")) Then
                                        ' OK becomes True when a DOC_ID occurs anywhere in the
                                        ' string SX_BrukerNR returns for BrSign. The match is a
                                        ' case-insensitive substring search, not an exact
                                        ' comparison.
                                        If InStr(SX_BrukerNR(BrSign), Sjekk.Item("DOC_ID"), CompareMethod.Text) > 0 Then OK = True
                                    End If

                                Loop
                            End If
                            Application.DoEvents()
                            If Not Sjekk Is Nothing Then Sjekk.Close()
                            Application.DoEvents()
                            Sjekk = Nothing
                            If con.State = ConnectionState.Open Then con.Close()
                        End If
                        ' Rows added here carry only PasID. DiagDato stays empty and is filled in
                        ' the final pass only if a form supplies dates.
                        If OK = True Then
                            recRapp.AddNew()
                            recRapp.Fields("PasID").Value = XPasID
                            recRapp.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                        End If
                    End If
                End If
                .MoveNext()
            Loop
            .Close()
        End With
        Application.DoEvents()
        recSkjema = Nothing
        Application.DoEvents()
        ' The earlier snapshot was a query result. The table is reopened as a table-type recordset
        ' so it can be indexed on PasID and searched with Seek per report row.
        recSkjema = dbLORVELOR2skj.OpenRecordset("tblPeldevioDiab", DAO.RecordsetTypeEnum.dbOpenTable)

        recSkjema.Index = "PasID"
        With recRapp
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF

                XPasID = .Fields("PasID").Value
                ' Every report row is put into edit mode. The pending changes are committed by the
                ' Update at the end of this loop body.
                .Edit()
                XRegDato = #1/1/2050#
                XEndrDato = #1/1/2050#
                ' Defaults are reset per patient. SisteDato starts fifty years back as a floor, so
                ' the first in-range form date beats it.
                SisteDato = DateAdd(DateInterval.Year, -50, Today())
                strSamtykke = "-"
                strDiabType = "-"

                ' Seek lands on the first index entry for the patient. Entries for the same PasID
                ' follow it, so the loop stops when PasID changes or the table ends.
                recSkjema.Seek("=", XPasID)
                If Not recSkjema.NoMatch Then
                    XEkstern = False
                    Do While recSkjema.Fields("PasID").Value = XPasID
                        XRegDato = SjkDato(recSkjema.Fields("SkjemaLaget").Value)
                        ' A form replaces the current choice only if it is later than SisteDato.
                        ' For example, in-range forms dated 5 Mar and 20 Jun leave the 20 Jun
                        ' form's dates, consent and type in the variables, whatever order they are
                        ' read in.
                        If XRegDato <> #1/1/2050# And XRegDato > SisteDato And XRegDato >= DatoFraBygg And XRegDato <= DatoTilBygg Then
                            XEndrDato = SjkDato(recSkjema.Fields("skjemaendret").Value)
                            XAvsluttDato = SjkDato(recSkjema.Fields("SkjemaAvsluttet").Value)
                            If Not IsDBNull(recSkjema.Fields("Ekstern").Value) Then XEkstern = recSkjema.Fields("Ekstern").Value
                            If Not IsDBNull(recSkjema.Fields("Samtykke").Value) Then strSamtykke = recSkjema.Fields("Samtykke").Value
                            If Not IsDBNull(recSkjema.Fields("DiabType").Value) Then strDiabType = recSkjema.Fields("DiabType").Value
                            SisteDato = XRegDato
                        End If
                        recSkjema.MoveNext()
                        If recSkjema.EOF Then
                            Exit Do
                        End If
                    Loop

                    ' SisteDato falls inside the period only if some form qualified, because the
                    ' fifty-year floor fails this test. Otherwise the form fields are left
                    ' untouched. Ekstern is still written for any patient found in the forms
                    ' table.
                    If SisteDato >= DatoFraBygg And SisteDato <= DatoTilBygg Then
                        .Fields("SkjemaLaget").Value = SisteDato
                        If XEndrDato <> #1/1/2050# Then .Fields("skjemaendret").Value = XEndrDato
                        If XAvsluttDato <> #1/1/2050# Then .Fields("SkjemaAvsluttet").Value = XAvsluttDato
                        .Fields("Samtykke").Value = strSamtykke
                        .Fields("DiabType").Value = strDiabType
                    End If
                    .Fields("Ekstern").Value = XEkstern
                End If

                ' Demographics come from the journal, one query and one connection per report row.
                SQLsetn = "select ENAVN, FNAVN, FDATO, KJOENN, FLEGE, DOC_ID from KARTOTEK where ID = " & XPasID

                Try
                    conStr = "Provider=Lcpi.IBPROVIDER;" & _
                    "Password=YOUR_READIT_PASSWORD;" & _
                    "User ID=READIT;" & _
                    "Data Source=" & InterbaseAdr & ";" & _
                    "Auto_commit=True;" & _
                    "ctype=NONE;unicode_mode=true;" & _
                    "ctype_none=WIN1252"
                    con = New OleDb.OleDbConnection(conStr)
                    If con.State = ConnectionState.Closed Then con.Open()
                    Dim Kommando2 As New OleDb.OleDbCommand(SQLsetn, con)
                    Sjekk = Kommando2.ExecuteReader
                Catch exX As Exception
                    Try
                        conStr = "Provider=Lcpi.IBPROVIDER;" & _
                        "Password=YOUR_DBREAD_PASSWORD;" & _
                        "User ID=DBREAD;" & _
                        "Data Source=" & InterbaseAdr & ";" & _
                        "Auto_commit=True;" & _
                        "ctype=NONE;unicode_mode=true;" & _
                        "ctype_none=WIN1252"
                        con = New OleDb.OleDbConnection(conStr)
                        If con.State = ConnectionState.Closed Then con.Open()
                        Dim Kommando2 As New OleDb.OleDbCommand

                        Kommando2 = New OleDb.OleDbCommand(SQLsetn, con)
                        Sjekk = Kommando2.ExecuteReader
                    Catch ex As Exception
                        MsgBox(ex.ToString, MsgBoxStyle.Critical, "SXHentDiagnose3")
                        Application.ExitThread()
                        ' The pending edit is discarded before leaving, so the current row is not
                        ' half-written.
                        .CancelUpdate()
                        Exit Sub
                    End Try
                End Try

                If Not IsDBNull(Sjekk) Then

                    Do While Sjekk.Read
                        XNavn = Trim(SjkTxt(Sjekk.Item("ENAVN")))
                        ' ENAVN "A" and FNAVN "B" give "A, B". With an empty ENAVN only the first
                        ' name remains. Longer names are cut to 40 characters, and an empty result
                        ' becomes a single space.
                        If Len(XNavn) > 0 Then XNavn = XNavn & ", "
                        XNavn = XNavn & Trim(SjkTxt(Sjekk.Item("FNAVN")))
                        If Len(XNavn) > 40 Then XNavn = Left(XNavn, 40)
                        If Len(XNavn) = 0 Then XNavn = " "
                        AldMnd = 0
                        XFDato = SjkDato(Sjekk.Item("FDATO"))
                        XEndrDato = SjkDato(.Fields("skjemaendret").Value)
                        XRegDato = SjkDato(.Fields("SkjemaLaget").Value)
                        DDato = SjkDato(.Fields("DiagDato").Value)

                        ' With no form creation date, the diagnosis date stands in as the last
                        ' fallback for the age calculation.
                        If XRegDato = #1/1/2050# Then XRegDato = SjkDato(.Fields("DiagDato").Value)
                        ' Age is measured at the diagnosis date if there is one, otherwise at the
                        ' form's change date, otherwise at the registration date, in whole months.
                        ' Born 15 Mar 1960 and diagnosed 10 Feb 2020 gives 718 months, stored as
                        ' 59 years.
                        If XFDato <> #1/1/2050# Then
                            If DDato <> #1/1/2050# Then
                                AldMnd = HeleMaaneder(XFDato, DDato)
                            Else
                                If XEndrDato <> #1/1/2050# Then
                                    AldMnd = HeleMaaneder(XFDato, XEndrDato)
                                Else
                                    AldMnd = HeleMaaneder(XFDato, XRegDato)
                                End If
                            End If
                            ' A negative month count, meaning a birth date after the reference
                            ' date, gets 1200 months (100 years) added. For example, -5 becomes
                            ' 1195 and is stored as 99 years.
                            If AldMnd < 0 Then AldMnd = AldMnd + 1200
                        End If
                        XKjonn = SjkTxt(Sjekk.Item("KJOENN"))
                        If XKjonn.Length > 1 Then XKjonn = Left(XKjonn, 1)
                        ' Only the first character of KJOENN is kept, and "F" is stored as "K".
                        If XKjonn = "F" Then XKjonn = "K"
                        .Fields("PasNavn").Value = XNavn
                        If XFDato <> #1/1/2050# Then
                            .Fields("PasFdato").Value = XFDato
                            ' Integer division turns whole months into whole years, for example
                            ' 718 \ 12 = 59.
                            .Fields("PasAlder").Value = AldMnd \ 12
                        End If
                        .Fields("PasKjonn").Value = Left(XKjonn, 1)
                    Loop
                End If
                ' The reader is closed before its connection, and both are released before the
                ' next row opens new ones.
                Sjekk.Close()
                Sjekk = Nothing
                If con.State = ConnectionState.Open Then con.Close()

                'jeg antar at det alltid skal være legesignaturen som er igjen
                If Len(BrSign) > 0 Then
                    ' OperatorID is only set when a signature is present. Otherwise any existing
                    ' value is kept.
                    .Fields("OperatorID").Value = BrSign

                End If
                ' The update commits this row's edit before moving on, so a failure on a later row
                ' does not undo earlier rows.
                .Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                .MoveNext()
            Loop
            .Close()
        End With
        recRapp = Nothing

        recSkjema.Close()
        recSkjema = Nothing
        ' The forms database is closed first, then FjernLinkJournal runs, and the main database
        ' opened by AApneDB is closed last.
        LukkSkjemaDB()
        FjernLinkJournal()
        LukkDB()
    End Sub
End Module
