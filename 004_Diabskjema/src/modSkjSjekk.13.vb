' Collects one patient's lab results, blood pressures and weights from three sources into a
' per-user temporary table (recTmp) in the local DAO database. First it builds, from
' tblValgGruppeLab, a comma-delimited list of test IDs for each group 1–13. It then reads the
' patient's LABANA rows over OLE DB, matching each ANANR against those lists and splitting "BT"
' analyses into systolic/diastolic. Next it scans journal notes from the last two years for
' "sys/dia" pairs and "vekt" values, reusing the same connection. Finally it adds blood pressures
' and weights stored in tblPeldevioDiab. Labtype holds the group number for lab results, 8 for
' weight, 101 for blood pressure and 102 for diastolic values from notes.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb

Partial Public Module modSkjSjekk

    ''' <summary>
    ''' Reads module state set elsewhere: mPasID selects the patient, LegeSign names the temp table
    ''' and InterBaseAdr is the lab database source. recTmp must be open before any step writes to
    ''' it, so the table is created before any source is read.
    ''' </summary>
    Private Sub HentSystemXLabBT()
        Dim SkjemaNr As Short
        ' Index 0 is never filled by the loop below. Each list starts as "," and every ID is
        ' appended with a trailing comma, so IDs are comma-wrapped and a search for ",5," cannot
        ' match inside ",45,".
        Dim ProveListe(13) As String
        Dim kProve As Short
        Dim recLab As DAO.Recordset
        Dim datoGrense50 As Date
        Dim datoGrense10 As Date
        Dim Pdato As Date
        Dim DatoNotat As Date
        Dim sProveNr As String
        Dim ProveNr As Short
        Dim Menuinndex As Short
        Dim sVal As Object
        Dim Rverdi As Single
        Dim connectionString As String
        Dim connection As OleDbConnection
        Dim recBT As OleDbDataReader
        Dim MinsVal As Single
        Dim MinAdrID As String
        Dim MinT As Short
        Dim AnNr As Short
        Dim MinStreng As String

        ' datoGrense50 is also the fallback date for rows without a usable date; because the
        ' filter requires a date strictly later than it, such rows are dropped.
        datoGrense50 = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -50, Now)
        datoGrense10 = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -10, Now)

        For kProve = 0 To 13
            ProveListe(kProve) = ","
        Next

        ' Refresh plus DoEvents lets the message form repaint while this long method blocks the UI
        ' thread.
        frmMelding.DefInstance.lblMelding.Text = "Tolker prøvenavn ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' Generer en tabell av prøver som er lagt inn for gruppene 1 til 13
        '           1 Glucose
        '           2 HbA1C
        '           3 Faste triglyserider,CHOL
        '           4 Blodtrykk, HDL Kolesterol
        '           5 Mikroalbuminuri,LDL
        '           6 Serumkreatinin,albuminuri
        '           7 eGFR,S-Elektrolytt,S-Albumin, Fritekst
        '           8 Vekt
        '           9 Høyde
        '           10 Midjemål
        '           11 Kateterurin,24timers urin
        '           12 Alkohol
        '           13 Ikke-HDL
        AApneDB()       'Åpner hoveddatabasen dbOBDALOR

        recLab = dbNOKL2skj.OpenRecordset("tblValgGruppeLab", DAO.RecordsetTypeEnum.dbOpenSnapshot)

        With recLab
            ' MoveFirst is only called when rows exist; on an empty snapshot EOF is already true
            ' and the loop is skipped.
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                If Not IsDBNull(.Fields("LabGruppe").Value) Then
                    If IsNumeric(.Fields("LabGruppe").Value) Then
                        If Not IsDBNull(.Fields("ProveID").Value) Then
                            If IsNumeric(.Fields("ProveID").Value) Then
                                ' Groups outside 1–13 are ignored, which also keeps the index
                                ' inside ProveListe's bounds.
                                If .Fields("LabGruppe").Value > 0 And .Fields("LabGruppe").Value < 14 Then
                                    ' Example: group 2 rows with ProveID 17 and 230 turn
                                    ' ProveListe(2) from "," into ",17,230,".
                                    ProveListe(.Fields("LabGruppe").Value) = ProveListe(.Fields("LabGruppe").Value) & CStr(.Fields("ProveID").Value) & ","
                                End If
                            End If
                        End If
                    End If
                End If
                .MoveNext()
            Loop
            .Close()
        End With

        recLab = Nothing

        frmMelding.DefInstance.lblMelding.Text = "Lagrer navn på prøver ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()


        ' Lag en temp-tabell for å legge verdiene inn i
        LtblNavn = "tmpLab_" & LegeSign
        ' Dashes and spaces are replaced so the name works as an unquoted table name, e.g.
        ' LegeSign "X-Y Z" gives tmpLab_X_Y_Z.
        LtblNavn = LtblNavn.Replace("-", "_")
        LtblNavn = LtblNavn.Replace(" ", "_")
        LoggStatus("Sletter temp-fil for lagring av aktuelle prøver")
        ' Dropping first keeps CREATE TABLE from failing on a table left over from an earlier run.
        DroppTabell(LtblNavn)
        LoggStatus("Lager temp-fil for lagring av aktuelle prøver")

        SQLsetn = "create table " & LtblNavn & " (LabType Integer, LabDato Date,  LabResTxt Text(50), LabRes Single) ;"

        Try
            dbNOKL2skj.Execute(SQLsetn)
            ' A table-type recordset is opened so later steps can AddNew rows; it stays open until
            ' the end of the method.
            recTmp = dbNOKL2skj.OpenRecordset(LtblNavn, DAO.RecordsetTypeEnum.dbOpenTable)
        Catch ex As Exception
            ' If the temp table cannot be made, the database is closed and no source is read.
            MsgBox(ex.ToString() & vbNewLine & vbNewLine & SQLsetn, vbCritical, "VALNEVIK diabetesskjema")
            LukkDB()
            Exit Sub
        End Try
        LoggStatus("Temp-fil er laget")

        frmMelding.DefInstance.lblMelding.Text = "Henter lab..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()

        frmMelding.DefInstance.lblMelding.Text = "Åpner lab-filen for lesing..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()

        LoggStatus("Henter labdata")


        ' Forberedelser for å lese fra labfilen
        Dim sData As String = JournalOmr & "\Data"

        ' The "?" placeholder is bound by position, so the parameter name "ID" given below does
        ' not have to match anything in the SQL.
        SQLsetn = "SELECT ANALYSIS, DATO, ANANR, ANARESULT from LABANA WHERE ID=?"

        Try
            ' First attempt uses one read account; any failure in opening or executing falls
            ' through to a second account in the Catch block.
            connectionString = "Provider=Lcpi.IBPROVIDER;Password=PLACEHOLDER_PASSWORD_1;User ID=READIT;Data Source=" & InterBaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
            connection = New OleDbConnection(connectionString)
            If connection.State = ConnectionState.Closed Then connection.Open()
            Dim command As OleDbCommand
            command = New OleDbCommand()

            command = New OleDbCommand(SQLsetn, connection)
            command.Parameters.AddWithValue("ID", mPasID)
            recBT = command.ExecuteReader()
        Catch exErr As Exception
            LoggStatus("Feiler på bruker READIT med følgende SQL query:" & vbNewLine & SQLsetn)
            ' The failed connection is closed before the variable is replaced with the second one.
            If Not IsNothing(connection) Then connection.Close()
            Try
                connectionString = "Provider=Lcpi.IBPROVIDER;Password=PLACEHOLDER_PASSWORD_2;User ID=DBREAD;Data Source=" & InterBaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                connection = New OleDbConnection(connectionString)
                If connection.State = ConnectionState.Closed Then connection.Open()
                Dim command As OleDbCommand
                command = New OleDbCommand()

                command = New OleDbCommand(SQLsetn, connection)
                command.Parameters.AddWithValue("ID", mPasID)
                recBT = command.ExecuteReader()
            Catch ex As Exception
                LoggStatus("Feiler på bruker DBREAD med følgende SQL query:" & vbNewLine & SQLsetn)
                ' The dialog is suppressed when AutoTrigget is set and shows the first account's
                ' error; the cleanup below runs either way.
                If Not AutoTrigget Then
                    MsgBox(exErr.ToString(), vbCritical, "VALNEVIK diabetesskjema")
                End If
                If Not IsNothing(connection) Then connection.Close()
                ' recTmp was opened earlier and must be released here because the method exits
                ' before the normal cleanup.
                recTmp.Close()
                recTmp = Nothing
                LukkDB()
                Exit Sub
            End Try
        End Try

        If IsNothing(recBT) Then
            LoggStatus("reader = nothing - avslutter leserutinen for labtabell")
        Else
            LoggStatus("Starter prosessering av labprøver og blodtrykk fra EPJ")
            '3)	Gå gjennom labfilen
            While recBT.Read()
                Try

                ' Rows without a valid DATO keep the 50-year fallback and are then filtered out by
                ' the date check.
                Pdato = datoGrense50

                If Not IsDBNull(recBT("DATO")) Then
                    If IsDate(recBT("DATO")) Then
                        Pdato = CDate(recBT("DATO"))
                    End If
                End If

                kProve = 0
                ' ProveNr stays 0 when ANANR is missing or not numeric, and ",0," matches only if
                ' 0 was listed in a group.
                ProveNr = 0
                If Not IsDBNull(recBT("ANANR")) Then
                    If IsNumeric(recBT("ANANR")) Then
                        ProveNr = recBT("ANANR")
                    End If
                End If

                ' Example: ANANR 17 gives ",17,", which is found in ",17,230,".
                sProveNr = "," & ProveNr & ","

                ' All 13 groups are tested, so a test ID listed in several groups produces one row
                ' per matching group.
                For Menuinndex = 1 To 13
                    If InStr(1, ProveListe(Menuinndex), sProveNr, CompareMethod.Text) > 0 Then
                        kProve = Menuinndex
                        sVal = ""
                        If Not IsDBNull(recBT("ANARESULT")) Then
                            sVal = recBT("ANARESULT")
                        End If

                        ' Empty or null results are replaced by a single space before being passed
                        ' to TrekkTall.
                        If sVal = "" Then
                            sVal = " "
                        End If
                        Rverdi = TrekkTall(sVal)
                        ' In group 5, a result containing "neg" in any letter case is stored as 0.
                        If Menuinndex = 5 And InStr(1, sVal, "neg", CompareMethod.Text) > 0 Then Rverdi = 0

                        ' 3.a
                        If Rverdi >= 0 And Pdato > datoGrense50 Then
                            ' Reached only when Rverdi is not negative and the sample date is
                            ' later than the 50-year limit.
                            recTmp.AddNew()
                            recTmp.Fields("labtype").Value = kProve
                            recTmp.Fields("LabDato").Value = Pdato
                            ' Cut to 50 characters to fit the Text(50) column.
                            recTmp.Fields("LabResTxt").Value = Left(sVal, 50)
                            recTmp.Fields("LabRes").Value = Rverdi
                            recTmp.Update(1, False)
                        End If
                    End If
                Next
                Catch ex As Exception
                    ' A failing row is logged and skipped; the blood-pressure parsing for the same
                    ' row still runs below.
                    LoggStatus("Krasjer i innlesingen av labprøve AnaNr " & ProveNr & vbNewLine &
                               "Resultat: " & sVal & vbNewLine &
                               "Teknisk feilmelding: " & ex.ToString())
                End Try
                'Blodtrykk i labsvar
                Try
                    ' Starter med å nullstille blodtrykksvariablene
                    NumSystBT = 0
                    ' Reset for every row so values from the previous row cannot be stored again.
                    NumDiasBT = 0
                    sVal = ""
                    MinStreng = ""
                    MinAdrID = ""
                    If Not IsDBNull(recBT("ANALYSIS")) Then
                        MinStreng = recBT("ANALYSIS").ToString
                    End If
                    If Not IsDBNull(recBT("ANARESULT")) Then
                        sVal = recBT("ANARESULT").ToString
                    End If
                    ' Tolker lab-resultater for blodtrykk
                    If MinStreng = "BT" Then
                        Dim BTresStreng() As String
                        ' Example: "140/85" splits into "140" and "85". A result without "/" has
                        ' only one element, so reading element 1 throws and the Catch below logs
                        ' it.
                        BTresStreng = sVal.Split("/")
                        ' Velger det første tallet som er systolisk blodtrykk eller vekt
                        If IsNumeric(BTresStreng(0).Trim) Then
                            NumSystBT = Val(BTresStreng(0).Trim)
                        End If
                        ' Velger det neste tallet som er diastolisk blodtrykk eller høyde
                        If IsNumeric(BTresStreng(1).Trim) Then
                            NumDiasBT = Val(BTresStreng(1).Trim)
                        End If

                        ' Both values must be positive and systolic above diastolic, so "85/140"
                        ' is not stored.
                        If NumSystBT > 0 And NumDiasBT > 0 And NumSystBT > NumDiasBT Then
                            recTmp.AddNew()
                            recTmp.Fields("labtype").Value = 101
                            recTmp.Fields("LabDato").Value = Pdato
                            ' Lab-sourced blood pressure gets LabRes 1 and a single type-101 row;
                            ' no type-102 row is written here.
                            recTmp.Fields("LabRes").Value = 1
                            recTmp.Fields("LabResTxt").Value = NumSystBT.ToString & "/" & NumDiasBT.ToString
                            recTmp.Update(1, False)
                        End If
                    End If
                Catch ex As Exception
                    LoggStatus("Feiler på blodtrykk fra lab: " & sVal)
                End Try

            End While
            recBT.Close()
        End If
        recBT.Close()

        ' Forsøker å trekke ut blodtrykk og vekt fra fritekstnotatene.
        LoggStatus("Henter blodtrykk fra fritekst")
        ' Free-text notes are read only for the last two years. The limit goes into the SQL as
        ' year-month-day text.
        Dim datoGrenseBt As Date = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -2, Now.Date)
        ' Invariant culture keeps the text as year-month-day on every machine; the date is
        ' concatenated into the SQL while the ID is bound as a parameter.
        Dim Dato2ar As String = datoGrenseBt.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        SQLsetn = "Select NOTEDATE As NOTATDATO, NOTE As NOTAT, DOCINIT AS SIGNATUR FROM JOURNAL WHERE ID=?" &
            " AND NOTEDATE >= '" & Dato2ar & "' ORDER BY NOTEDATE"
        LoggStatus("Henter blodtrykk fra fritekst basert på følgende spørring: " & SQLsetn)


        Dim recPT As OleDbDataReader = Nothing
        Try
            ' Reuses the connection from the lab step; if both login attempts had failed the
            ' method would already have returned.
            If connection.State = ConnectionState.Closed Then connection.Open()
            Dim command As OleDbCommand
            command = New OleDbCommand()

            command = New OleDbCommand(SQLsetn, connection)
            command.Parameters.AddWithValue("ID", mPasID)
            recPT = command.ExecuteReader()
        Catch exp As Exception
            LoggStatus("Feil ved åpning av EPJ-notat på denne pasienten" & vbNewLine & exp.ToString())
        End Try

        Dim AntallBtNotat As Integer = 0

        If IsNothing(recPT) Then
            LoggStatus("recBT = nothing - avslutter leserutinen for blodtrykk fra fritekst")
        Else
            LoggStatus("Leter etter blodtrykk i hvert notat.")
            ' Gå gjennom hvert notat og se om det er et blodtrykk angitt der
            Dim StartPos As Short
            Dim SeksTegn As String
            Dim SeksTegn1 As String
            Dim SeksTegn2 As String
            Dim j As Short
            Dim BTlagret As Boolean
            Dim BtStreng As String
            Dim VektStreng As String
            Dim MinVekt As String
            Dim PosVekt As String
            Dim AntallTestBt As Integer = 0
            Dim NotatVekt As String
            While recPT.Read()
                Try
                    DatoNotat = datoGrense50

                If Not IsDBNull(recPT("NOTATDATO")) Then
                    If IsDate(recPT("NOTATDATO")) Then
                        DatoNotat = CDate(recPT("NOTATDATO"))
                    End If
                End If

                ' Sette standardverdier for oprettholding av BT funnet i notat
                BTlagret = False
                ' -1 marks "nothing found yet" for this note.
                NumSystBT = -1
                NumDiasBT = -1
                StartPos = 1
                BtStreng = ""
                If Not IsDBNull(recPT("Notat")) Then
                    ' The note is prefixed with a space, so text before a slash is read from a
                    ' window of up to four characters.
                    BtStreng = " " & Microsoft.VisualBasic.Strings.Left(recPT("Notat"), recPT("Notat").ToString.Length)
                End If

                ' Every "/" in the note is examined in turn.
                j = InStr(StartPos, BtStreng, "/", CompareMethod.Binary)
                While j > 0
                    Try
                        ' Example: in " BT 140/85 puls" the slash is at 8, so StartPos is 4 and
                        ' Mid gives " 140"; the four characters after it give "85 p", which Val
                        ' reads as 85.
                        StartPos = j - 4
                        If StartPos < 1 Then StartPos = 1
                        ' Val reads digits up to the first character that cannot be part of a
                        ' number.
                        SeksTegn1 = Val(Trim(Mid(BtStreng, StartPos, j - StartPos)))
                        SeksTegn2 = Val(Trim(Mid(BtStreng, j + 1, 4)))

                        If IsNumeric(SeksTegn1) Then
                            NumSystBT = SeksTegn1
                            ' Values outside 50–250 systolic or 30–150 diastolic become 0, which
                            ' fails the check below; for example "12/05" is rejected.
                            If NumSystBT > 250 Or NumSystBT < 50 Then NumSystBT = 0
                        End If
                        If IsNumeric(SeksTegn2) Then
                            NumDiasBT = SeksTegn2
                            If NumDiasBT > 150 Or NumDiasBT < 30 Then NumDiasBT = 0
                        End If

                        ' Every valid pair writes two rows: 101 with systolic in LabRes and
                        ' "sys/dia" text, and 102 with diastolic in LabRes. Several pairs in one
                        ' note are all stored.
                        If NumSystBT > 0 And NumDiasBT > 0 And NumSystBT > NumDiasBT Then
                            BTlagret = True
                            recTmp.AddNew()
                            recTmp.Fields("labtype").Value = 101
                            recTmp.Fields("LabDato").Value = DatoNotat
                            recTmp.Fields("LabRes").Value = NumSystBT
                            recTmp.Fields("LabResTxt").Value = NumSystBT.ToString() & "/" & NumDiasBT.ToString()
                            recTmp.Update(1, False)
                            recTmp.AddNew()
                            recTmp.Fields("labtype").Value = 102
                            recTmp.Fields("LabDato").Value = DatoNotat
                            recTmp.Fields("LabRes").Value = NumDiasBT
                            recTmp.Update(1, False)
                            AntallBtNotat = AntallBtNotat + 1
                            LoggStatus("Lagrer blodtrykk " & AntallBtNotat.ToString())
                        End If


                        ' The search continues just after the current slash; a slash at the very
                        ' end stops the loop.
                        StartPos = j + 1

                        If StartPos > Len(BtStreng) Then
                            j = 0
                        Else
                            j = InStr(StartPos, BtStreng, "/", CompareMethod.Binary)
                        End If
                    Catch ex As Exception
                        ' On an error the scan jumps to the next slash, so the loop still
                        ' finishes.
                        j = InStr(j + 1, BtStreng, "/", CompareMethod.Binary)
                    End Try
                End While

                ' Se etter vekt til dette notatet.
                StartPos = 1
                BtStreng = ""
                ' The note is reloaded to search for weight independently of the blood-pressure
                ' scan.
                If Not IsDBNull(recPT("Notat")) Then
                    BtStreng = " " & Microsoft.VisualBasic.Strings.Left(recPT("Notat"), recPT("Notat").ToString.Length)
                End If

                'Prøver først på 'VEKT:"
                PosVekt = CStr(InStr(StartPos, BtStreng.ToLower, "vekt", CompareMethod.Binary))

                'Prøver så å finne tallet vekta
                MinVekt = CStr(0)
                ' PosVekt holds, as text, the position of the first "vekt" in the lowercased note;
                ' later occurrences in the same note are not read.
                If CDbl(PosVekt) > 0 Then
                    LoggStatus("Funnet vekt i notat, skal lagre")
                    Try
                        ' Skips the four letters plus one separator and takes six characters.
                        ' Example: " vekt: 82,5 kg" gives " 82,5 ", which becomes 82.5 after the
                        ' comma is replaced.
                        BtStreng = Mid(BtStreng, PosVekt + 5, 6)
                        MinVekt = Val(BtStreng.Replace(",", "."))
                        ' Lagrer kroppsvekt hvis det ikke ble tolket til å være nonsens
                        If MinVekt <= 250 And MinVekt >= 25 Then
                            recTmp.AddNew()
                            recTmp.Fields("labtype").Value = 8
                            recTmp.Fields("LabDato").Value = DatoNotat
                            recTmp.Fields("LabRes").Value = MinVekt
                            ' The text copy is written with a decimal comma.
                            recTmp.Fields("LabResTxt").Value = MinVekt.ToString.Replace(".", ",")
                            recTmp.Update(1, False)
                            LoggStatus("Lagrer vekt fra samme notat")
                        End If
                    Catch ex As Exception
                    End Try

                End If
                ' Counts every note processed, with or without a finding.
                AntallTestBt = AntallTestBt + 1
                LoggStatus("Testet i notat " & AntallTestBt.ToString())

                Catch ex As Exception
                    ' A failure in one note is logged and the loop moves on to the next note.
                    LoggStatus("Feilet på tolking av BT eller vekt i journalnotat. Teknisk feilmelding: " & ex.ToString)
                End Try


            End While

            LoggStatus("Antall blodtrykk funnet i fritekst: " & AntallBtNotat.ToString)
            recPT.Close()

        End If
        ' Closed only after both readers are done, because the note query reused it.
        connection.Close()

        'Overført fra modPasient
        'Henter data for BT eller og Vekt fra Valnevik databasen hvis det finnes en verdi
        frmMelding.DefInstance.lblMelding.Text = "Henter blodtrykk og vekt fra skjema ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()
        LoggStatus("Henter blodtrykk og vekt fra skjema")

        '   Start med tabellen over skjema for diabetes
        SQLsetn = "PARAMETERS pPasID Long; SELECT * FROM tblPeldevioDiab WHERE PasID=pPasID ORDER BY SkjemaID ;"
        Try
            ' An empty name makes this a temporary QueryDef that is not saved in the database.
            Dim qdfPas As DAO.QueryDef = dbNOKL2skj.CreateQueryDef("", SQLsetn)
            qdfPas.Parameters("pPasID").Value = mPasID
            recLab = qdfPas.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Catch ex As Exception
            ' A failure here ends the whole application through End, not just this method.
            MsgBox(ex.ToString(), vbCritical, "VALNEVIK diabetesskjema")
            Try
                PeldevioDiab.DefInstance.Dispose()
            Catch
            End Try
            Application.DoEvents()
            Application.Exit()
            End
        End Try

        With recLab
            Do While Not .EOF
                Try
                    ' KtrBT holds "sys/dia", optionally followed by "#" and a date; bt(1) is cut
                    ' at "#" so only the diastolic number remains.
                    If Not IsDBNull(.Fields("KtrBT").Value) Then
                        If .Fields("KtrBT").Value.length > 0 Then
                            Dim bt() As String = Split(.Fields("KtrBT").Value, "/")
                            Dim splitt() As String = bt(1).Split(CChar("#"))
                            bt(1) = splitt(0)

                            If IsNumeric(bt(0)) And IsNumeric(bt(1)) Then
                                recTmp.AddNew()
                                recTmp.Fields("labtype").Value = 101
                                ' With a "#" part, that text is parsed as a Norwegian-format date;
                                ' if it is blank, LabDato stays unset. Without "#", SkjemaEndret
                                ' is used when it is a date.
                                If splitt.Length > 1 Then
                                    If splitt(1).Trim <> "" Then
                                        Dim nbFormat As Globalization.DateTimeFormatInfo = New Globalization.CultureInfo("nb-NO", False).DateTimeFormat
                                        recTmp.Fields("LabDato").Value = DateTime.Parse(splitt(1), nbFormat)
                                    End If

                                Else
                                    If IsDate(.Fields("SkjemaEndret").Value) Then recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret")
                                End If
                                recTmp.Fields("LabResTxt").Value = bt(0) & "/" & bt(1)
                                ' LabRes 2 marks blood pressure taken from the form.
                                recTmp.Fields("LabRes").Value = 2
                                recTmp.Update(1, False)
                            End If
                        End If
                    End If

                Catch ex As Exception
                    LoggStatus("Feilet på innlesing av blodtrykk fra Valnevik databasen. Teknisk feilmelding: " & ex.ToString())
                End Try
                ' Henter vekt
                Try
                    If Not IsDBNull(.Fields("KtrVekt").Value) Then
                        If .Fields("KtrVekt").Value.length > 0 Then
                            ' KtrVekt uses the same "value#date" layout as KtrBT, and the date is
                            ' chosen by the same rules.
                            Dim MinVekt As String = .Fields("KtrVekt").Value
                            Dim splitt() As String = MinVekt.Split(CChar("#"))
                            MinVekt = splitt(0)
                            If IsNumeric(MinVekt) Then
                                recTmp.AddNew()
                                recTmp.Fields("labtype").Value = 8
                                If splitt.Length > 1 Then
                                    If splitt(1).Trim <> "" Then
                                        Dim nbFormat As Globalization.DateTimeFormatInfo = New Globalization.CultureInfo("nb-NO", False).DateTimeFormat
                                        recTmp.Fields("LabDato").Value = DateTime.Parse(splitt(1), nbFormat)
                                    End If

                                Else
                                    If IsDate(.Fields("SkjemaEndret").Value) Then recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret")
                                End If
                                recTmp.Fields("LabResTxt").Value = MinVekt
                                recTmp.Fields("LabRes").Value = CDbl(MinVekt)
                                recTmp.Update(1, False)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    LoggStatus("Feilet på innlesing av vekt. Teknisk feilmelding: " & ex.ToString())
                End Try
                ' MoveNext sits outside both Try blocks, so a bad row never stops the loop from
                ' advancing.
                .MoveNext()
            Loop
        End With

        recLab.Close()
        System.Windows.Forms.Application.DoEvents()
        ' recTmp is closed before LukkDB so the new rows are written before the database closes.
        recTmp.Close()
        System.Windows.Forms.Application.DoEvents()
        recLab = Nothing
        System.Windows.Forms.Application.DoEvents()
        recTmp = Nothing
        System.Windows.Forms.Application.DoEvents()

        LukkDB()

        LoggStatus("Fullført innlesing av lab og BT")


    End Sub

End Module
