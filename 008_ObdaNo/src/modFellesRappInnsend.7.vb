' Builds a per-patient diagnosis report in the recordset tblDiabDiagRpt, and provides small
' helpers that turn raw database values and free text into usable numbers, text and dates.
' WMHentDiagnose fills the report in three passes. First it adds patients whose diagnosis entries
' fall in the date range, read through an OLE DB connection. Next it adds patients who have forms
' in the form database but are not yet in the report. Last it fills each row with the newest
' in-range form's data and the patient's name, birth date, age and sex. The Sjk functions map null
' or wrongly typed values to fixed fallbacks (0, a space, the dummy date), and the report code
' tests for those fallbacks before writing a field. Everything depends on module-wide state such
' as BrSign, Stjerne, strDiagBet, the date-range values and the shared recordsets recRapp and
' recSkjema.
Partial Module modFellesRappInnsend
    '=======================================================

    Public dbLORVELOR2skj As DAO.Database

    Public Sub WMHentDiagnose()
        'Henter register over alle pasienter, og sjekk om de skal ha
        ' og sjekker da hvem som har henholdsvis legeskjema og lab.utt.skjema,
        ' og inkluderer det i rapporten
        ' Sjekker også om det finnes registrert som fastlege - om pasienten skal med....
        '
        Dim DDiagDato As Date
        Dim DDato As Date
        Dim strRapportTekst As String
        Dim intPasLastError As Integer
        Dim Tilbake As Boolean
        Dim SQLsettner As String
        Dim SQLsettner2 As String
        Dim SQLsettner3 As String
        Dim recT As System.Data.OleDb.OleDbDataReader = Nothing
        Dim recT2 As System.Data.OleDb.OleDbDataReader = Nothing
        Dim connectionString As String
        Dim dbConnection As System.Data.OleDb.OleDbConnection
        Dim command As System.Data.OleDb.OleDbCommand
        '
        '
        Dim SQLsetning As String
        Dim SQLsetning2 As String
        Dim SQLsetning3 As String

        ' Newest diagnosis date per patient in the range, limited to patients whose FASTLEGE
        ' equals the ? parameter and whose ERRTVFAST flag is set; strDiagBet is spliced in right
        ' after WHERE, so it must be a complete condition.
        SQLsetning = "SELECT PASIENTID, max(DATO) AS DDATO " &
                            " FROM TBL00004, TBL00015 WHERE " &
                            strDiagBet &
                             " AND DATO >= " & ByggFraDato &
                             " AND DATO <= " & ByggTilDato &
                             " AND PASIENTID = TBL00015.ID AND TBL00015.FASTLEGE = ?" &
                             " AND ERRTVFAST" &
                            " GROUP BY PASIENTID ;"

        ' Same grouping, but matched on the SIGNATUR of the diagnosis entry instead of the
        ' patient's FASTLEGE.
        SQLsetning2 = "SELECT PASIENTID, max(DATO) AS DDATO " &
                            " FROM TBL00004 WHERE " &
                            strDiagBet &
                             " AND DATO >= " & ByggFraDato &
                             " AND DATO <= " & ByggTilDato &
                             " AND SIGNATUR = ?" &
                    " GROUP BY PASIENTID ;"

        ' Same grouping for every patient; it has no placeholder, so no parameter may be added for
        ' it.
        SQLsetning3 = "SELECT PASIENTID, max(DATO) AS DDATO " &
                            " FROM TBL00004 WHERE " &
                            strDiagBet &
                             " AND DATO >= " & ByggFraDato &
                             " AND DATO <= " & ByggTilDato &
                            " GROUP BY PASIENTID ;"
        ' With Stjerne = "*" the report takes entries signed by BrSign, or all entries when BrSign
        ' is empty; any other Stjerne limits it to patients whose FASTLEGE is BrSign.
        If Stjerne = "*" Then
            SQLsetn = SQLsetning2
            If BrSign = "" Then
                SQLsetn = SQLsetning3
            End If
        Else
            SQLsetn = SQLsetning
        End If
        AApneDB()
        ' Opened as a table so that Index and Seek can be used on it later; the rows below are
        ' appended to it.
        recRapp = dbDRapp.OpenRecordset("tblDiabDiagRpt", DAO.RecordsetTypeEnum.dbOpenTable)
        '
        'Øverste del av funksjonen henter pasienter med riktig diagnosekode
        '------------------------------------------

        Try
            connectionString = "Provider=VFPOLEDB.1;Data Source=" & strDataPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
            dbConnection = New System.Data.OleDb.OleDbConnection(connectionString)
            If dbConnection.State = ConnectionState.Closed Then
                dbConnection.Open()
            End If
            command = New System.Data.OleDb.OleDbCommand(SQLsetn, dbConnection)
            ' Only the two queries with a ? placeholder get a parameter; OLE DB binds it by
            ' position, not by name, and a Nothing BrSign is passed as an empty string.
            If SQLsetn <> SQLsetning3 Then
                command.Parameters.AddWithValue("BrSign", If(BrSign, ""))
            End If
            recT2 = command.ExecuteReader
        Catch ex As System.Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK: FinnesSign")
            System.Windows.Forms.Application.ExitThread()
        End Try

        If Not IsDBNull(recT2) Then
            Do While recT2.Read
                '
                XPasID = SjkNum(recT2("PASIENTID"))
                DDiagDato = SjkDato(recT2("DDATO"))
                '-------------------------------
                If XPasID > 0 Then
                    recRapp.AddNew()
                    recRapp.Fields("PasID").Value = XPasID
                    ' 1 Jan 2050 is SjkDato's mark for a missing or unreadable date, and DiagDato
                    ' stays empty then.
                    If DDiagDato <> #1/1/2050# Then
                        recRapp.Fields("DiagDato").Value = DDiagDato
                    End If
                    recRapp.Update()
                End If
                '-------------------------------
            Loop
        End If
        recT2.Close()
        recT2 = Nothing
        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        '========================================================================

        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Application.DoEvents()

        ' Seek needs an active index; with PasID set, the second pass can tell whether a patient
        ' found through the forms is already in the report.
        recRapp.Index = "PasID"

        ' Patients with a form created within the date range, one row each because of GROUP BY.
        SQLsetn = "select PASID from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " group by PASID ;"
        If BrSign <> "" And Stjerne = "*" Then
            ' With a signature and Stjerne = "*", only forms whose LEGESIGN is BrSign or BrSign
            ' followed by _m are taken, and single quotes are doubled so the name stays inside the
            ' literal. This query has no GROUP BY, so a patient can come back once per form, and
            ' the Seek below keeps a repeat from adding a second row.
            SQLsetn = "select PASID from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " and (LEGESIGN = '" & Replace(BrSign, "'", "''") & "' or LEGESIGN = '" & Replace(BrSign, "'", "''") & "_m') ;"
        End If
        AApneSkjemaDB()
        recSkjema = dbLORVELOR2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        intPasLastError = -5000


        With recSkjema
            ' MoveFirst on an empty recordset raises an error, so it is called only when rows
            ' exist; otherwise EOF ends the loop at once.
            If .RecordCount > 0 Then
                .MoveFirst()
            End If
            Do While Not .EOF
                '--------------------------
                XPasID = SjkNum(.Fields("PasID").Value)

                If XPasID > 0 Then
                    '--- Noklearbeidet 18.Apr.07 ------
                    '    Legger kun til ny pasient hvis pasienten ikke allerede er med
                    recRapp.Seek("=", XPasID)
                    '-----------------------------------
                    '   Ny pasient fra skjema, hvis ny i Rapport er oppbygget på FASTLEGE=SIGN (eller alle hvis stjerne)
                    '-----------------------------------
                    If recRapp.NoMatch Then
                        ' A patient not yet in the report is added straight away when Stjerne is
                        ' "*". Otherwise the patient is added only when the patient register shows
                        ' BrSign as FASTLEGE with ERRTVFAST set, the same rule the first-pass
                        ' query applies.
                        Tilbake = False
                        If Stjerne = "*" Then
                            Tilbake = True
                        End If
                        If Stjerne <> "*" Then
                            ' A new connection is opened and closed for each such patient, since
                            ' the first-pass connection has already been closed.
                            SQLsettner = "select FASTLEGE, ERRTVFAST" &
                                        " from TBL00015" &
                                        " where ID = " & XPasID & " ;"
                            Try
                                connectionString = "Provider=VFPOLEDB.1;Data Source=" & strDataPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
                                dbConnection = New System.Data.OleDb.OleDbConnection(connectionString)
                                If dbConnection.State = ConnectionState.Closed Then
                                    dbConnection.Open()
                                End If
                                Dim commandn As New System.Data.OleDb.OleDbCommand(SQLsettner, dbConnection)
                                recT = commandn.ExecuteReader
                            Catch ex As System.Exception
                                MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK: FinnesSign")
                                System.Windows.Forms.Application.ExitThread()
                            End Try
                            System.Windows.Forms.Application.DoEvents()

                            If Not recT Is Nothing Then
                                Do While recT.Read()
                                    If Not IsDBNull(recT("ERRTVFAST")) Then
                                        ' ERRTVFAST is converted implicitly to Boolean, so any
                                        ' non-zero value counts as set.
                                        If recT("ERRTVFAST") Then
                                            If Not IsDBNull(recT("FASTLEGE")) Then
                                                If recT("FASTLEGE") = BrSign Then
                                                    Tilbake = True
                                                End If
                                            End If
                                        End If
                                    End If
                                Loop
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            recT.Close()
                            System.Windows.Forms.Application.DoEvents()
                            recT = Nothing
                            If dbConnection.State = ConnectionState.Open Then
                                dbConnection.Close()
                            End If
                        End If
                        '==============================================
                        If Tilbake Then
                            '-------------------------------------
                            recRapp.AddNew()
                            ' The row gets only PasID, so DiagDato stays empty and the age further
                            ' down falls back to the form dates.
                            recRapp.Fields("PasID").Value = XPasID
                            recRapp.Update()
                            '-------------------------------------
                        End If

                    End If 'recRapp.NoMatch

                End If
                '--------------------
                .MoveNext()
            Loop

            .Close()
        End With
        System.Windows.Forms.Application.DoEvents()
        recSkjema = Nothing
        System.Windows.Forms.Application.DoEvents()
        ' Reopened as a table indexed on PasID, so Seek lands on a patient's first form and
        ' MoveNext walks that patient's forms in index order.
        recSkjema = dbLORVELOR2skj.OpenRecordset("tblPeldevioDiab", DAO.RecordsetTypeEnum.dbOpenTable)
        recSkjema.Index = "PasID"
        '=================================================
        '' Genererer tXTlinjer
        With recRapp
            If .RecordCount > 0 Then
                .MoveFirst()
            End If
            Do While Not .EOF
                XPasID = .Fields("PasID").Value
                .Edit()
                '
                XRegDato = #1/1/2050#
                ' Each report row starts from the dummy date and "-" values; a patient with no
                ' in-range form keeps them, and the guards below then skip the date fields.
                XEndrDato = #1/1/2050#
                Dim MinDato As Date
                ' MinDato starts 50 years before today, so forms older than that are ignored;
                ' after the loop it holds the date of the last accepted form.
                MinDato = DateAdd(DateInterval.Year, -50, Today)
                strSamtykke = "-"
                strDiabType = "-"
                '-----------------------------
                recSkjema.Seek("=", XPasID)
                If Not recSkjema.NoMatch Then
                    ' Seek puts the cursor on the first form with this PasID; the loop stops when
                    ' PasID changes or the table ends.
                    Do While recSkjema.Fields("PasID").Value = XPasID
                        XEkstern = False
                        XRegDato = SjkDato(recSkjema.Fields("SkjemaLaget").Value)
                        ' Each accepted form raises MinDato, so a later form in index order counts
                        ' only if its date is later still. For example, forms of 9 May and then 3
                        ' Feb in a January-to-June range keep 9 May and its values.
                        If XRegDato <> #1/1/2050# And XRegDato > MinDato And XRegDato >= DatoFraBygg And XRegDato <= DatoTilBygg Then
                            XEndrDato = SjkDato(recSkjema.Fields("skjemaendret").Value)
                            XAvsluttDato = SjkDato(recSkjema.Fields("SkjemaAvsluttet").Value)
                            ' A null field leaves the value set before: False for Ekstern, "-" or
                            ' an earlier form's text for the others.
                            If Not IsDBNull(recSkjema.Fields("Ekstern").Value) Then
                                XEkstern = recSkjema.Fields("Ekstern").Value
                            End If
                            If Not IsDBNull(recSkjema.Fields("Samtykke").Value) Then
                                strSamtykke = recSkjema.Fields("Samtykke").Value
                            End If
                            If Not IsDBNull(recSkjema.Fields("DiabType").Value) Then
                                strDiabType = recSkjema.Fields("DiabType").Value
                            End If
                            MinDato = XRegDato  ' senere skjemadato
                        End If
                        recSkjema.MoveNext()
                        If recSkjema.EOF Then Exit Do
                    Loop
                    '-----------------------------
                    ' finnes ikke fra før/nyeste skjema opereres på:
                    If MinDato >= DatoFraBygg And MinDato <= DatoTilBygg Then
                        ' MinDato lies inside the range only if some form was accepted, so these
                        ' fields are written only for patients with an in-range form.
                        .Fields("SkjemaLaget").Value = MinDato
                        If XEndrDato <> #1/1/2050# Then
                            .Fields("skjemaendret").Value = XEndrDato
                        End If
                        If XAvsluttDato <> #1/1/2050# Then
                            .Fields("SkjemaAvsluttet").Value = XAvsluttDato
                        End If
                        .Fields("Samtykke").Value = strSamtykke
                        .Fields("DiabType").Value = strDiabType
                    End If
                    ' XEkstern is reset on each form, so it reflects the last form walked for this
                    ' patient, and is False when that form was out of range or had no value.
                    .Fields("Ekstern").Value = XEkstern
                End If
                '----------------------------------------------
                '' Henter INFO fra Kartotek
                SQLsetn = "select ETTERNAVN, FORNAVN, FDATO, KJØNN" &
                        " from TBL00015" &
                        " where ID = " & XPasID & " ; "
                ' Name, birth date and sex come from the patient register through a new OLE DB
                ' connection for each report row.
                Try
                    connectionString = "Provider=VFPOLEDB.1;Data Source=" & strDataPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
                    dbConnection = New System.Data.OleDb.OleDbConnection(connectionString)
                    If dbConnection.State = ConnectionState.Closed Then
                        dbConnection.Open()
                    End If
                    Dim commandn As New System.Data.OleDb.OleDbCommand(SQLsetn, dbConnection)
                    recT = commandn.ExecuteReader
                Catch ex As System.Exception
                    MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK: Hent Kartotek")
                    System.Windows.Forms.Application.ExitThread()
                End Try

                If Not IsDBNull(recT) Then
                    Do While recT.Read
                        XNavn = Trim(SjkTxt(recT("ETTERNAVN")))
                        ' The name becomes "surname, first name", cut to 40 characters. SjkTxt
                        ' gives a space for null, which Trim empties, so a missing surname leaves
                        ' only the first name, and a missing name becomes one space.
                        If Len(XNavn) > 0 Then XNavn = XNavn & ", "
                        XNavn = XNavn & Trim(SjkTxt(recT("FORNAVN")))
                        If Len(XNavn) > 40 Then XNavn = Left(XNavn, 40)
                        If Len(XNavn) = 0 Then XNavn = " "
                        AldMnd = 0
                        XFDato = SjkDato(recT("FDATO"))
                        XEndrDato = SjkDato(.Fields("skjemaendret").Value)
                        XRegDato = SjkDato(.Fields("SkjemaLaget").Value)
                        DDiagDato = SjkDato(.Fields("DiagDato").Value)
                        ' Without a form date the diagnosis date stands in, so the last age
                        ' fallback still has a value.
                        If XRegDato = #1/1/2050# Then XRegDato = SjkDato(.Fields("DiagDato").Value)
                        If XFDato <> #1/1/2050# Then
                            If DDiagDato <> #1/1/2050# Then
                                ' Age is measured to the diagnosis date, else the form-change
                                ' date, else the form date, in whole months, so 31 Jan 1950 to
                                ' 1 Feb 2020 gives 840 months, which becomes age 70 after the
                                ' division below.
                                AldMnd = HeleMaaneder(XFDato, DDiagDato)
                            Else
                                If XEndrDato <> #1/1/2050# Then
                                    AldMnd = HeleMaaneder(XFDato, XEndrDato)
                                Else
                                    AldMnd = HeleMaaneder(XFDato, XRegDato)
                                End If
                            End If
                            ' A negative month count gets 100 years added; for example, -6 months
                            ' becomes 1194, which gives age 99.
                            If AldMnd < 0 Then AldMnd = AldMnd + (100 * 12)
                        End If
                        ' KJØNN 1 gives M, 2 gives K, and anything else a space.
                        XKjonnNum = SjkNum(recT("KJØNN"))
                        XKjonn = " "
                        If XKjonnNum = 1 Then XKjonn = "M"
                        If XKjonnNum = 2 Then XKjonn = "K"
                        '-----------------------------------------
                        .Fields("PasNavn").Value = XNavn
                        If XFDato <> #1/1/2050# Then
                            .Fields("PasFdato").Value = XFDato
                            ' Integer division truncates, so 839 months gives age 69.
                            .Fields("PasAlder").Value = (AldMnd \ 12)
                        End If
                        .Fields("PasKjonn").Value = Left(XKjonn, 1)
                    Loop
                End If
                recT.Close()
                recT = Nothing
                If dbConnection.State = ConnectionState.Open Then
                    dbConnection.Close()
                End If
                '-----------------------------------------


                '-----------------------------------------
                '' Sikrer at man alltid kan endre etterpå - selv etter feil Initialer
                If Len(BrSign) > 0 Then
                    ' When a signature is set it overwrites OperatorID on every row; with an empty
                    ' BrSign, existing values stay.
                    .Fields("OperatorID").Value = BrSign
                End If
                '-----------------------------------------
                .Update()
                .MoveNext()
            Loop
            '===============================================================================================================================
            .Close()
        End With
        '
        recRapp = Nothing
        ' Both recordsets are closed before the form database is released; FjernLinkJournal runs
        ' before the main database is closed by LukkDB.
        recSkjema.Close()
        recSkjema = Nothing
        LukkSkjemaDB()


        'Udokumenterte pasienter fra fastlege - ikke i tbl00004 selv om lege står!
        FjernLinkJournal()
        LukkDB()

    End Sub

    Public Function FinnInit(ByVal InnNavn As String) As String
        'Plukker ut forbokstaver fra leddene i navn til initialer.
        'fjerner mellomrom.
        Dim I As Short
        Dim strBokstav As String
        Dim strNyInnit As String
        Dim intMellStrek As Short
        Dim intMellTegn As Short
        '
        strNyInnit = ""
        I = 0
        '-----------------------------------------
        Do While I < Len(InnNavn)
            strBokstav = Microsoft.VisualBasic.Mid(InnNavn, I + 1, 1)
            If strBokstav <> " " And strBokstav <> "-" Then
                strNyInnit = strNyInnit & UCase(strBokstav)
            End If
            intMellStrek = InStr(I + 1, InnNavn, " ")
            intMellTegn = InStr(I + 1, InnNavn, "-")
            I = Len(InnNavn)
            If intMellStrek > 0 And intMellStrek < I Then I = intMellStrek
            If intMellTegn > 0 And intMellTegn < I Then I = intMellTegn
        Loop
        '
        FinnInit = strNyInnit
        '
    End Function

    ''' <summary>
    ''' Null gives False; anything else goes through CBool, so 0 is False and any other number is
    ''' True.
    ''' </summary>
    Public Function SjkBool(ByVal InnVarB As Object) As Boolean
        'Sjekker om variabel er boolsk og bruker den i så fall - ellers returneres false
        Dim InnBool As Boolean
        InnBool = False
        If Not IsDBNull(InnVarB) Then
            InnBool = CBool(InnVarB)
        End If
        SjkBool = InnBool
    End Function

    ''' <summary>
    ''' CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Public Function SjkNum(ByVal InnVarN As Object) As Integer
        'Sjekker om variabel er tall og bruker den i så fall - ellers returneres 0
        Dim InnNum As Integer
        '
        InnNum = 0
        If Not IsDBNull(InnVarN) Then
            If IsNumeric(InnVarN) Then
                InnNum = CInt(InnVarN)
            End If
        End If
        SjkNum = InnNum
    End Function

    ''' <summary>
    ''' Same as SjkNum, but keeps fractions as a Single.
    ''' </summary>
    Public Function SjkSing(ByVal InnVarN As Object) As Single
        'Sjekker om variabel er tall og bruker den i så fall - ellers returneres 0
        Dim InnNum As Single
        '
        InnNum = 0
        If Not IsDBNull(InnVarN) Then
            If IsNumeric(InnVarN) Then
                InnNum = CSng(InnVarN)
            End If
        End If
        SjkSing = InnNum
    End Function

    ''' <summary>
    ''' Only a value whose runtime type is String is used; numbers, dates and nulls all give a
    ''' single space, never an empty string.
    ''' </summary>
    Public Function SjkTxt(ByVal InnVarT As Object) As String
        'Sjekker om variabel er streng og bruker den i så fall - ellers returneres spacer/blank
        Dim InnStrengType As String
        Dim InnText As String
        '
        InnText = " "
        If Not IsDBNull(InnVarT) Then
            InnStrengType = InnVarT.GetType.ToString
            If InnStrengType.Length > 0 Then InnStrengType = LCase(InnStrengType)
            If InnStrengType = "system.string" Then InnText = CStr(InnVarT)
        End If
        SjkTxt = InnText

    End Function

    ''' <summary>
    ''' Same pattern for Guid values, which come back in the standard hyphenated text form; any
    ''' other type gives a space.
    ''' </summary>
    Public Function SjkGuid(ByVal InnVarT As Object) As String
        'Sjekker om variabel er Guid og bruker den i så fall som en tekstvariabel
        Dim InnStrengType As String
        Dim InnText As String
        Dim xGuid As Guid
        '
        InnText = " "
        If Not IsDBNull(InnVarT) Then
            InnStrengType = InnVarT.GetType.ToString
            If InnStrengType.Length > 0 Then InnStrengType = LCase(InnStrengType)
            If InnStrengType = "system.guid" Then
                xGuid = CType(InnVarT, System.Guid)
                InnText = xGuid.ToString
            End If
        End If
        SjkGuid = InnText

    End Function

    ''' <summary>
    ''' Keeps the first InnAnt characters of the number's text, so 12345 with 3 gives "123". A null
    ''' or non-numeric value, or an InnAnt of 0, gives a space.
    ''' </summary>
    Public Function SjkTxt2(ByVal InnVarN As Object, ByVal InnAnt As Short) As String
        'Sjekker om variabel er tall og lager tekstvariabel av antall ønskede tegn innover i tallrekken

        Dim InnNummer As String
        Dim InnText As String
        '
        InnText = " "
        If Not IsDBNull(InnVarN) Then
            If IsNumeric(InnVarN) Then
                InnNummer = CStr(InnVarN)
            End If
        End If
        '
        If Len(InnNummer) > InnAnt Then
            InnNummer = Left(InnNummer, InnAnt)
        End If
        If InnNummer = "" Then InnNummer = " "
        InnText = InnNummer
        SjkTxt2 = InnText

    End Function

    ''' <summary>
    ''' 1 gives "Ja" and 2 gives "Nei"; null, text or any other number gives "?".
    ''' </summary>
    Public Function SjkTxtX(ByVal InnVarN As Object) As String
        'Sjekker om variabel er tall (Skjema) og setter Ja/Nei hvis 1/2
        Dim InnText As String
        '
        InnText = "?"
        If Not IsDBNull(InnVarN) Then
            If IsNumeric(InnVarN) Then
                If InnVarN = 1 Then InnText = "Ja"
                If InnVarN = 2 Then InnText = "Nei"
            End If
        End If
        SjkTxtX = InnText

    End Function

    ''' <summary>
    ''' Divides by 10 until the value is at most 2.5, so both 178 and 1780 become 1.78; 0 and
    ''' negative values come back unchanged.
    ''' </summary>
    Public Function SjkHoyde(ByVal InnVarH As Object) As Single
        'Sjekker om variabel er høyde og returnerer meter (ikke 6366m høyde!!!!)
        Dim InnHoyde As Single
        '
        InnHoyde = 0
        If Not IsDBNull(InnVarH) Then
            If IsNumeric(InnVarH) Then
                InnHoyde = CSng(InnVarH)
            End If
        End If
        Do While InnHoyde > 2.5
            InnHoyde = InnHoyde / 10
        Loop
        SjkHoyde = InnHoyde
        '
    End Function

    ''' <summary>Whole months from the birth date to the date: a month counts once its day is reached, so
    ''' 15 Mar 1950 to 10 Mar 2020 gives 839.</summary>
    Public Function HeleMaaneder(ByVal FraDato As Date, ByVal TilDato As Date) As Integer
        ' DateDiff counts only month boundaries crossed, so one month is removed when the end day
        ' comes before the start day; 31 Jan to 28 Feb gives 0.
        HeleMaaneder = CInt(DateDiff(DateInterval.Month, FraDato, TilDato)) - If(TilDato.Day < FraDato.Day, 1, 0)
    End Function

    ''' <summary>
    ''' IsDate accepts date values and date-like text; anything else, including null, gives
    ''' DummyDato, which callers test against.
    ''' </summary>
    Public Function SjkDato(ByVal InnVarD As Object) As Date
        'Sjekker om variabel er dato, og bruker den i så fall - ellers returneres DummyDato (#01/01/2050#)
        Dim InnData As Date
        '
        InnData = DummyDato
        If Not IsDBNull(InnVarD) Then
            If IsDate(InnVarD) Then
                InnData = CDate(InnVarD)
            End If
        End If
        SjkDato = InnData
        '
    End Function

    ''' <summary>
    ''' Commas become points and percent signs become spaces, then leading characters are dropped
    ''' until a digit is reached, and Val reads the rest. For example, "*12,5%" becomes "12.5 ",
    ''' which gives 12.5.
    ''' </summary>
    Public Function TrekkTall(ByVal InnTxt As Object) As Single
        'Tillater stjerner, % og - i starten!
        Dim strEndret As String
        Dim O As Short
        Dim intAnt As Short
        Dim strBokstav As String
        Dim TallVerdi As Double
        '
        strEndret = ""
        If Not IsDBNull(InnTxt) Then
            strEndret = Trim(CStr(InnTxt))
        End If
        '---------------------------------
        '------------------------
        If Len(strEndret) > 0 Then
            O = InStr(1, strEndret, ",")
            Do While O > 0
                strEndret = Microsoft.VisualBasic.Left(strEndret, O - 1) & "." & Microsoft.VisualBasic.Right(strEndret, Len(strEndret) - O)
                O = InStr(1, strEndret, ",")
            Loop
            O = InStr(1, strEndret, "%")
            Do While O > 0
                strEndret = Microsoft.VisualBasic.Left(strEndret, O - 1) & " " & Microsoft.VisualBasic.Right(strEndret, Len(strEndret) - O)
                O = InStr(1, strEndret, "%")
            Loop
        End If
        '------------------------
        Do While Len(strEndret) > 0
            strBokstav = Microsoft.VisualBasic.Left(strEndret, 1)
            If IsNumeric(strBokstav) Then
                ' Fint tall tas bare med helt til venstre (og evnt komma og desimaler til høyre)
                Exit Do
            Else
                ' A leading minus is kept only when, after any spaces, a digit follows, so "- 7"
                ' reaches Val as "- 7" and gives -7. A minus alone, or one followed by any other
                ' character, leaves nothing.
                If strBokstav = "-" Then
                    If Len(strEndret) = 1 Then
                        strEndret = ""
                        Exit Do
                    Else
                        intAnt = Len(strEndret)
                        For O = 2 To intAnt
                            strBokstav = Microsoft.VisualBasic.Mid(strEndret, O, 1)
                            If IsNumeric(strBokstav) Then
                                Exit Do
                            Else
                                If strBokstav <> " " Then
                                    strEndret = Microsoft.VisualBasic.Right(strEndret, Len(strEndret) - 1)
                                    Exit For
                                End If
                            End If
                        Next O
                        strEndret = ""
                    End If
                Else
                    strEndret = Microsoft.VisualBasic.Right(strEndret, Len(strEndret) - 1)
                End If
            End If
        Loop
        ' -5000000 comes back when nothing usable remains, as for null, empty text or "abc".
        TallVerdi = -5000000.0#
        If Len(strEndret) > 0 Then
            TallVerdi = Val(strEndret)
        End If
        TrekkTall = TallVerdi
    End Function
End Module
