Imports System.Data.OleDb
Imports System.Data.Odbc

Public Class Form1

    ''' <summary>
    ''' Runs once when the form loads. It fixes the source-system code that Button2_Click branches
    ''' on. It also decides whether DormelixIniPath gets a value; every later LesIniFile call in
    ''' this form reads its settings from that file.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim StattIni As String
        Dim TestModeOn As Boolean = False
        Dim TestModeOff As Boolean = False
        Dim TestModeUnknown As Boolean = True

        ' Jsys picks one of the source-system branches in Button2_Click ("WM", "PV", "W3", "ID",
        ' "ID_gammel" or "SX"). With "SX" set here, the SX connection and the KARTOTEK lookup are
        ' the ones taken.
        Jsys = "SX"

        Dim LocalOeVersion As Boolean = False
        Dim KillThisProgram As Boolean = False
        Dim UsingAccess2007 As Boolean = False

        ' Label1 shows this introduction until Button2_Click replaces it with per-row progress
        ' text and, at the end, the final count.
        Label1.Text = "Dette programmet overfører data som er laget av VALNEVIK diabetesskjema for SystemX" + vbCrLf +
        "til VALNEVIK-databasen for WinMed3. Denne konverteringen er nødvendig fordi" + vbCrLf +
        "pasientenes ID-numre i WinMed3-databasen er helt andre enn i SystemX."
        CenterToScreen()

        ' The relative path resolves against the process's current working directory, so the
        ' settings file is looked for one folder above it.
        StattIni = "..\Dormelix.ini"
        ' The section name is built from Jsys, so with "SX" the key is read from section
        ' "SXserver". A missing file or key gives Nothing, which the next line turns into an empty
        ' string.
        StattIni = LesIniFile(StattIni, Jsys & "server", "LocalNOKLUSdir")
        If StattIni Is Nothing Then StattIni = ""
        ' DormelixIniPath is assigned only when that key holds something; otherwise it keeps
        ' whatever value it already had, and Button2_Click reads all its settings through it.
        If Not StattIni = "" Then DormelixIniPath = "..\Dormelix.ini"

    End Sub

    ''' <summary>
    ''' Looks up a patient's ID in tbl00015 by birth date and personal number and returns it as
    ''' text. It returns an empty string when the personal number is blank, no row matches or
    ''' anything throws. The connection is opened here if closed and closed again after a successful
    ''' lookup.
    ''' </summary>
    Private Function WMGetNewPatientID(ByVal birthDate As DateTime, ByVal personalId As String, ByVal connOleDb As OleDbConnection) As String
        Try
            ' A blank or whitespace-only personal number returns "" without touching the
            ' connection. A Nothing personalId makes Trim throw, which the Catch also turns into
            ' "".
            If Not personalId.Trim = "" Then
                If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                ' The braces form a date literal in month/day/year order. It is formatted with the
                ' invariant culture so the slashes stay slashes, e.g. 12 December 1972 becomes
                ' {12/12/1972}. The personal number goes in as the single positional ? parameter.
                Dim sqlGetId As String = "SELECT ID FROM tbl00015 WHERE FDATO={" & birthDate.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "} AND PERSNR=?"
                Dim cmdGetId As New OleDbCommand(sqlGetId, connOleDb)
                cmdGetId.Parameters.AddWithValue("PERSNR", personalId.Trim)
                ' ExecuteScalar returns Nothing when no row matches; ToString on it then throws,
                ' and the Catch below yields "". A DBNull ID becomes an empty string through
                ' ToString.
                Dim newId As String = cmdGetId.ExecuteScalar.ToString
                If connOleDb.State = ConnectionState.Open Then connOleDb.Close()
                Return newId
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same contract as WMGetNewPatientID, but against IDSYS.REGKONTAKT: the birth date is
    ''' eight-digit text, the personal number is a parameter, and only rows whose Deleted column
    ''' matches 0 count.
    ''' </summary>
    Private Function IDGetNewPatientID(ByVal birthDate As DateTime, ByVal personalId As String, ByVal connOleDb As OleDbConnection) As String
        Try
            If Not personalId.Trim = "" Then
                If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                ' ToString("yyyyMMdd") gives digits only, e.g. 12 December 1972 becomes
                ' '19721212', so the current culture does not change the text.
                Dim sqlGetId As String = "SELECT IDSYS.REGKONTAKT.RegKontaktID FROM IDSYS.REGKONTAKT WHERE IDSYS.REGKONTAKT.FodtDato='" & birthDate.ToString("yyyyMMdd") & "' AND IDSYS.REGKONTAKT.PersonNummer=? AND IDSYS.REGKONTAKT.Deleted like 0"
                Dim cmdGetId As New OleDbCommand(sqlGetId, connOleDb)
                cmdGetId.Parameters.AddWithValue("PersonNummer", personalId.Trim)
                Dim newId As String = cmdGetId.ExecuteScalar.ToString
                If connOleDb.State = ConnectionState.Open Then connOleDb.Close()
                Return newId
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same contract as the other lookups, against the KARTOTEK table, where the birth date is
    ''' compared as day.month.year text.
    ''' </summary>
    Private Function SXGetNewPatientID(ByVal birthDate As DateTime, ByVal personalId As String, ByVal connOleDb As OleDbConnection) As String

        ' *******************************************************
        ' **********  Denne er forskjellig fra WINMED
        ' ***************************************************

        Try
            If Not personalId.Trim = "" Then
                If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                ' In a .NET custom format the dot is a literal character, so 12 December 1972 is
                ' always written '12.12.1972' whatever the culture.
                Dim sqlGetId As String = "SELECT ID FROM KARTOTEK WHERE FDATO='" & birthDate.ToString("dd.MM.yyyy") & "' AND PERSNR=?"
                Dim cmdGetId As New OleDbCommand(sqlGetId, connOleDb)
                cmdGetId.Parameters.AddWithValue("PERSNR", personalId.Trim)
                Dim newId As String = cmdGetId.ExecuteScalar.ToString
                If connOleDb.State = ConnectionState.Open Then connOleDb.Close()
                Return newId
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' ODBC counterpart of the lookups above, for the PATIENT table. It behaves the same on blank
    ''' input, no match and errors.
    ''' </summary>
    Private Function PVgetNewPatientID(ByVal birthDate As DateTime, ByVal personalId As String, ByVal connODBC As Odbc.OdbcConnection) As String
        Try
            If Not personalId.Trim = "" Then
                If connODBC.State = ConnectionState.Closed Then connODBC.Open()
                ' Here the slash is the .NET date-separator placeholder and is replaced by the
                ' current culture's separator. So 12 December 1972 is written '12/12/1972' only
                ' where that culture uses slashes.
                Dim pvsqlGetId As String = "SELECT Pat_ID FROM PATIENT WHERE Pat_DOB='" & birthDate.ToString("dd/MM/yyyy") & "' AND Pat_Personal_No=?"
                Dim odbccmdGetId As New Odbc.OdbcCommand(pvsqlGetId, connODBC)
                odbccmdGetId.Parameters.AddWithValue("Pat_Personal_No", personalId.Trim)
                Dim newId As String = odbccmdGetId.ExecuteScalar.ToString
                If connODBC.State = ConnectionState.Open Then connODBC.Close()
                Return newId
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' This is the lookup Button2_Click uses for every source system. It finds patientId in the
    ''' Patients table of the target SQL database by birth date and personal number. It returns ""
    ''' on a blank number, no match, a DBNull ID or any exception.
    ''' </summary>
    Private Function W3GetNewPatientID(ByVal birthDate As DateTime, ByVal personalId As String, ByVal connOleDb As OleDbConnection) As String
        ' The override runs before the blank check and outside the Try. On a machine with exactly
        ' this name, every call searches for the same fixed birth date and number, so every
        ' converted record gets the same target ID.
        If System.Environment.MachineName = "TESTMACHINE" Then
            ' Datatypen i denne databasen er tilpasset W3, og ikke det nyeste
            ' Løsningen her under er tilpasset test-PC'en, som brukes til testing
            birthDate = #12/12/1972#
            personalId = "10000"
        End If

        Try
            If Not personalId.Trim = "" Then
                If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                ' The birth date is compared as eight-digit text, e.g. 12 December 1972 as
                ' '19721212'; the personal number is bound to the positional parameter.
                Dim sqlGetId As String = "SELECT patientId FROM Patients WHERE birthDate='" & birthDate.ToString("yyyyMMdd") & "' AND personalID=?"
                Dim cmdGetId As New OleDbCommand(sqlGetId, connOleDb)
                cmdGetId.Parameters.AddWithValue("personalID", personalId.Trim)
                ' Kept as Object so the no-row case (Nothing) and a NULL ID (DBNull) can be
                ' checked below instead of throwing inside ToString.
                Dim newId As Object = cmdGetId.ExecuteScalar
                ' The connection is closed on the success path. Button2_Click passes connSQL here,
                ' so that connection is reopened and closed once per looked-up patient.
                If connOleDb.State = ConnectionState.Open Then connOleDb.Close()
                If newId Is Nothing OrElse IsDBNull(newId) Then Return ""
                Return newId.ToString
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT for tblPeldevioDiab from the reader's current row, taking column names
    ''' from the reader's schema and writing values as SQL literals. Column 0 is never copied,
    ''' column 1 always receives strNewID, and any column named SenterID is left out. Example:
    ''' columns 1 PasID, 2 Dato (7 March 1999) and 3 Merknad (a NULL text), with strNewID "1234",
    ''' give INSERT INTO tblPeldevioDiab (PasID, Dato, Merknad) VALUES('1234', '1999/03/07', NULL).
    ''' </summary>
    Private Function SQLqueryForInsert(ByVal reader As OleDbDataReader, ByVal strNewID As String) As String
        Dim firstPart As String = "("
        Dim secondPart As String = "("
        Dim i As Integer

        ' Starting at 1 skips column 0 of the source row. A reader with a single column produces
        ' empty column and value lists.
        For i = 1 To reader.FieldCount - 1
            Dim schemaTable As DataTable = reader.GetSchemaTable
            ' Each schema-table row describes one result column. Item 0 is ColumnName and item 5
            ' is DataType, a System.Type whose text (e.g. "System.DateTime" or "System.String")
            ' the InStr tests below search.
            Dim strColumn As String = schemaTable.Rows(i)(0)
            Dim strDataType As String = schemaTable.Rows(i)(5).ToString
            Dim value As String = ""
            If Not IsDBNull(reader.Item(i)) Then
                If InStr(strDataType, "Date", CompareMethod.Text) > 0 Then
                    ' A date is turned to text with CStr and parsed back by DateTime.Parse, both
                    ' under the current culture. It is then written as year/month/day with the
                    ' invariant culture, e.g. 7 March 1999 becomes 1999/03/07.
                    value = DateTime.Parse(CStr(reader.Item(i))).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
                Else
                    ' Other non-null values are written with the invariant culture, so a decimal
                    ' such as 7.5 keeps a dot as separator whatever the regional settings.
                    value = Convert.ToString(reader.Item(i), Globalization.CultureInfo.InvariantCulture)
                End If
            Else
                value = "NULL"
            End If
            ' Convert.ToString renders Booleans as "True"/"False", which become 1/0 here. The
            ' replacement runs on the text of every column, not only Boolean ones, and Trim also
            ' strips surrounding spaces from text values.
            value = value.Replace("False", "0").Replace("True", "1").Trim
            ' Only date and string columns are quoted. An empty string becomes NULL first. Any
            ' other value has each single quote doubled, so O'Hara becomes 'O''Hara'. Numbers and
            ' NULL stay bare.
            If InStr(strDataType, "DateTime", CompareMethod.Text) > 0 Or InStr(strDataType, "string", CompareMethod.Text) > 0 Then
                If InStr(strDataType, "string", CompareMethod.Text) > 0 And value = "" Then value = "NULL"
                If value <> "NULL" Then value = "'" & value.Replace("'", "''") & "'"
            End If
            ' Column 1 is overwritten with the new patient ID as quoted text, whatever the source
            ' row held there.
            If i = 1 Then value = "'" & strNewID & "'"
            ' Column 2 has all its quotes removed and is wrapped once in quotes. An already quoted
            ' date or text therefore ends up quoted once, a NULL here becomes the text 'NULL', and
            ' O''Hara becomes 'OHara'.
            If i = 2 Then value = "'" & value.Replace("'", "") & "'"

            ' The comma logic relies on column 1 being appended first: every later column gets a
            ' leading comma and column 1 never does.
            If Not strColumn = "SenterID" Then
                If i = 1 Then firstPart &= strColumn Else firstPart &= ", " & strColumn
                If i = 1 Then secondPart &= value Else secondPart &= ", " & value
            End If
        Next
        firstPart &= ")"
        secondPart &= ")"
        ' Button2_Click runs the returned statement against the new Access file through
        ' connAccessNew.
        Return "INSERT INTO tblPeldevioDiab " & firstPart & " VALUES" & secondPart
    End Function

    ''' <summary>
    ''' Runs the whole conversion in one pass on the UI thread. It prepares the target Access file
    ''' and connects to the source patient system chosen by Jsys and to the target SQL database. It
    ''' then locates the old Access file and copies each old row whose patient can be matched,
    ''' rewriting the patient ID. Label1 shows progress, and Application.DoEvents keeps the form
    ''' repainting during the row loop.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click

        ' Both buttons stay disabled during the run. The early returns after failed logins
        ' re-enable Button1 only, and this method never re-enables Button2.
        Button1.Enabled = False
        Button2.Enabled = False
        Dim connOleDb As New OleDbConnection
        Dim cmdOleDb As New OleDbCommand
        Dim odbcConn As New Odbc.OdbcConnection
        Dim odbccmd As New Odbc.OdbcCommand
        Dim ValnevikDbFile As String = ""
        Dim SQLserver1 As String = ""
        Dim connSQL As New OleDbConnection
        Dim cmdSQL As New OleDbCommand
        Dim odbcConnr As New Odbc.OdbcConnection
        Dim odbccmdr As New Odbc.OdbcCommand
        Dim Database As String = ""
        Dim SQLserver As String = ""
        Dim svr As String = ""
        Dim ValnevikDbServer As String = ""
        Dim ValnevikDbfilePath As String = ""
        Dim oleReader As OleDbDataReader
        Dim odbcreader As Odbc.OdbcDataReader
        Dim SQLstring As String = ""
        Dim oleCmd As OleDbCommand
        Dim connAccessOld1 As OleDbConnection
        Dim cmdAccessOld1 As OleDbCommand
        Dim oleReader1 As OleDbDataReader
        Dim ProfdocDateOfBirth As Date
        Dim TestModeOn As Boolean = False
        Dim TestModeOff As Boolean = False
        Dim TestModeUnknown As Boolean = True

        'Denne går mot den nye Valnevik databasen under oppdatering bak redaksjonen
        ValnevikDbfilePath = LesIniFile(DormelixIniPath, "W3server", "ServerDir")
        ' Reads the target server folder; the new Access file is expected under it at
        ' \Dormelix\Data\NOKL2skj.mdb. A missing setting ends the whole application through End,
        ' not just this handler.
        If IsNothing(ValnevikDbfilePath) Then ValnevikDbfilePath = ""
        If ValnevikDbfilePath = "" Then
            MsgBox("Finner ikke banen til NOKLUSdatabasen for WinMed3. Er VALNEVIK serverinstallasjon utført for WinMed3?")
            End
        End If
        ValnevikDbfilePath &= "\Dormelix\Data\NOKL2skj.mdb"
        If TestMode Then MsgBox("Åpner ny Valnevik database: " & ValnevikDbfilePath)
        'The following line is to make sure that the access database file with all tables is copied to the server at VALNEVIK
        Dim connAccessNew As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ValnevikDbfilePath & ";")
        ' Opening and immediately closing only checks that the file can be reached. On failure a
        ' message is shown and the method carries on; each schema change below then fails on Open
        ' and is swallowed.
        Try
            connAccessNew.Open()
        Catch ex As Exception
            MsgBox("Får ikke åpnet forbindelsen til den nye Valnevik databasen", MsgBoxStyle.Critical)
        Finally
            connAccessNew.Close()
        End Try
        If TestMode Then MsgBox("Åpnet forbindelsen til ny Valnevik database: " & ValnevikDbfilePath)

        'Make sure e new fields will be accepted in the new Valnevik database for CommonDM 
        Try
            ' Each schema change has its own Open, ALTER TABLE and Close, with an empty Catch. A
            ' change that throws, for example because the column already exists, is ignored and
            ' the next one still runs. A table that has already been extended is left as it is.
            connAccessNew.Open()
            'From 8.3
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD Fkort Text(10);"
            Dim cmdSetFkort As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetFkort.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            'From 8.4
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD GLP1 Text(10), DPP4 Text(10), SGLT2 Text(10), InsulinAdm Text(30), AmputasjonDebut Text(10);"
            Dim cmdSetMedAmp As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetMedAmp.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try

        Try
            connAccessNew.Open()
            'From 8.5
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD FedmeKirurgi Text(10);"
            Dim cmdSetKirurgi As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetKirurgi.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try

        Try
            connAccessNew.Open()
            'From 8.5
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD FasteMedisiner Text(200);"
            Dim cmdSetFastMed As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetFastMed.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try

        Try
            connAccessNew.Open()
            'From 9.1
            SQLsetn = "ALTER TABLE tblInnstillinger ADD Dato DateTime;"
            Dim cmdSetPassordDato As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetPassordDato.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try

        'Ny fra 19.10.18
        Try
            connAccessNew.Open()
            'From 9.1
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD NDV_HENV_ENDO Text(10), NDV_HENV_OYE Text(10), NDV_MANGEL_AARSAK Text(60), NDV_KOMMENTAR Text(250);"
            Dim cmdSetVhendvnd As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetVhendvnd.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            'From 9.1
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD EPI_ENDO Text(10), EPI_OYE Text(10);"
            Dim cmdSetVEpvnd As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetVEpvnd.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            'From 9.2
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD SKJEMA_BRUKT Text(10);"
            Dim cmdSetSSKJEMA As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetSSKJEMA.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try

        'Nytt 02.10.2019
        Try
            connAccessNew.Open()
            'From 9.x
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD NDV_HENV_INDR Text(10);"
            Dim cmdSetNDVmedINDR As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetNDVmedINDR.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            'From 9.x
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD EPI_INDR Text(10);"
            Dim cmdSetEPImedINDR As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetEPImedINDR.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try

        ' These statements repeat the ones above one by one. Against a table that already has
        ' those columns, each throws and is swallowed, so the resulting schema is the same.
        Try
            connAccessNew.Open()
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD Fkort Text(10);"
            Dim cmdSetFkort2 As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetFkort2.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD GLP1 Text(10), DPP4 Text(10), SGLT2 Text(10), InsulinAdm Text(30), AmputasjonDebut Text(10);"
            Dim cmdSetMedAmp2 As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetMedAmp2.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD FedmeKirurgi Text(10);"
            Dim cmdSetKirurgi2 As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetKirurgi2.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD FasteMedisiner Text(200);"
            Dim cmdSetFastMed2 As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetFastMed2.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            SQLsetn = "ALTER TABLE tblInnstillinger ADD Dato DateTime;"
            Dim cmdSetPassordDato2 As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetPassordDato2.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD NDV_HENV_ENDO Text(10), NDV_HENV_OYE Text(10), NDV_MANGEL_AARSAK Text(60), NDV_KOMMENTAR Text(250);"
            Dim cmdSetVhendvnd2 As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetVhendvnd2.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD EPI_ENDO Text(10), EPI_OYE Text(10);"
            Dim cmdSetVEpvnd2 As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetVEpvnd2.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD SKJEMA_BRUKT Text(10);"
            Dim cmdSetSSKJEMA2 As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetSSKJEMA2.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD NDV_HENV_INDR Text(10);"
            Dim cmdSetNDVmedINDR2 As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetNDVmedINDR2.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try
        Try
            connAccessNew.Open()
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD EPI_INDR Text(10);"
            Dim cmdSetEPImedINDR2 As New OleDbCommand(SQLsetn, connAccessNew)
            cmdSetEPImedINDR2.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            connAccessNew.Close()
        End Try


        ' The variable is cleared for reuse as the source-system folder. connAccessNew already
        ' holds the full target path in its own connection string.
        ValnevikDbfilePath = ""
        ' Each branch prepares the source connection that the row loop later reads birth date and
        ' personal number from: connOleDb for WM, W3, ID, ID_gammel and SX, and odbcConn for PV.
        ' Only the WM, PV and SX branches also set ValnevikDbServer, the folder searched for the
        ' old Access file.
        If Jsys = "WM" Then
            'Set up connection to the VALNEVIK database for WinMed2 files
            ValnevikDbfilePath = LesIniFile(DormelixIniPath, "WMserver", "ServerDir") 'Se om vi har denne banen fra før
            If IsNothing(ValnevikDbfilePath) Then ValnevikDbfilePath = "" 'Gjør det slik at den både kan være Nothing, vbNullstring eller "".
            ' When the settings file has no folder, the user picks one. A cancelled dialog leaves
            ' the path empty.
            If ValnevikDbfilePath = "" Then
                FolderBrowserDialog1.Description = "Velg Legedatamappen som innholder de gamle Winmed2 filene"
                FolderBrowserDialog1.ShowNewFolderButton = False
                If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then ValnevikDbfilePath = FolderBrowserDialog1.SelectedPath
            End If
            ValnevikDbServer = ValnevikDbfilePath

            ' Mode=Read|Share Deny None opens the source files read-only without locking out other
            ' programs that have them open.
            connOleDb = New OleDbConnection("Provider=VFPOLEDB.1;Data Source=" & ValnevikDbfilePath & "\Data\;Mode=Read|Share Deny None;Collating Sequence=general")
            SQLstring = "SELECT * from tbl00015"
            cmdOleDb = New OleDbCommand(SQLstring, connOleDb)
            Try
                If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                ' With CommandBehavior.CloseConnection, closing the reader also closes the
                ' connection. This read only checks that the table opens; errors are shown but do
                ' not stop the run.
                oleReader = cmdOleDb.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                oleReader.Close()
            Catch ex As Exception
                MsgBox("Feil ved åpning av tabellen med Pasientinformasjon i Winmed2. Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString)
            End Try

        ElseIf Jsys = "PV" Then

            ValnevikDbServer = LesIniFile(DormelixIniPath, "PVserver", "ServerDir") 'Se om vi har denne banen fra før
            If IsNothing(ValnevikDbServer) Then ValnevikDbServer = "" 'Gjør det slik at den både kan være Nothing, vbNullstring eller "".
            If ValnevikDbServer = "" Then
                FolderBrowserDialog1.Description = "Velg mappen på server som inneholder de gamle Visionfilene."
                FolderBrowserDialog1.ShowNewFolderButton = False
                If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then ValnevikDbServer = FolderBrowserDialog1.SelectedPath
            End If

            ValnevikDbFile = LesIniFile(DormelixIniPath, "PVserver", "DatabaseAlias")
            odbcConn = New Odbc.OdbcConnection("Driver={Microsoft ODBC for Oracle};CONNECTSTRING=" & ValnevikDbFile & ";uid=interfaceversion001;pwd=PASSWORD_PLACEHOLDER")
            SQLstring = "SELECT pat_id from PATIENT"
            odbccmd = New Odbc.OdbcCommand(SQLstring, odbcConn)
            Try
                If odbcConn.State = ConnectionState.Closed Then odbcConn.Open()
                odbcreader = odbccmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
            Catch ex As Exception
                MsgBox("Feil ved åpning av tabellen med Pasientinformasjon i ProfdocVision. Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString)
            End Try

        ElseIf Jsys = "W3" Then
            'Set up connection to the VALNEVIK database for WinMed3 files
            SQLserver1 = LesIniFile(DormelixIniPath, "W3server", "SQLserverName")
            '1.1.11 Bruker bare WinMedValnevik som databasenavn
            ValnevikDbFile = LesIniFile(DormelixIniPath, "W3server", "DatabaseName")
            ' The W3server section supplies server and catalog. A fixed SQL login is used for this
            ' source connection, separately from connSQL set up further down.
            connOleDb = New OleDbConnection("Provider=SQLOLEDB;Data Source=" & SQLserver1 & ";Initial Catalog=" & ValnevikDbFile & ";Connect Timeout=30;User Id=valnevik_user;Password=PASSWORD_PLACEHOLDER;")
            SQLstring = "SELECT * FROM Patients"
            cmdOleDb = New OleDbCommand(SQLstring, connOleDb)
            Try
                If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                oleReader = cmdOleDb.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                oleReader.Close()
            Catch ex As Exception
                MsgBox("Feil ved åpning av tabellen med pasientinformasjon i CGM journal (WinMed3). Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString)
            End Try

        ElseIf Jsys = "ID" Then
            'Set up connection to the VALNEVIK database for Infodoc Plenario
            SQLserver1 = LesIniFile(DormelixIniPath, "IDserver", "SQLserverName")
            ValnevikDbFile = LesIniFile(DormelixIniPath, "IDserver", "DatabaseName")
            connOleDb = New OleDbConnection("Provider=SQLOLEDB;Data Source=" & SQLserver1 & ";Initial Catalog=" & ValnevikDbFile & ";Connect Timeout=30;User Id=IDUSER;Password=PASSWORD_PLACEHOLDER;")
            ' TOP 1 limits this check to a single row.
            SQLstring = "SELECT TOP 1 * FROM IDSYS.REGKONTAKT"
            cmdOleDb = New OleDbCommand(SQLstring, connOleDb)
            Try
                If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                oleReader = cmdOleDb.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                oleReader.Close()
            Catch ex As Exception
                MsgBox("Feil ved åpning av tabellen med pasientinformasjon i Infodoc Plenario. Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString)
            End Try

        ElseIf Jsys = "ID_gammel" Then
            'Set up connection to the VALNEVIK database for Infodoc Plenario
            SQLserver1 = LesIniFile(DormelixIniPath, "IDserver_gammel", "SQLserverName")
            ' Same as the ID branch, with settings read from the IDserver_gammel section.
            ValnevikDbFile = LesIniFile(DormelixIniPath, "IDserver_gammel", "DatabaseName")
            connOleDb = New OleDbConnection("Provider=SQLOLEDB;Data Source=" & SQLserver1 & ";Initial Catalog=" & ValnevikDbFile & ";Connect Timeout=30;User Id=IDUSER;Password=PASSWORD_PLACEHOLDER;")
            SQLstring = "SELECT TOP 1 * FROM IDSYS.REGKONTAKT"
            cmdOleDb = New OleDbCommand(SQLstring, connOleDb)
            Try
                If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                oleReader = cmdOleDb.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                oleReader.Close()
            Catch ex As Exception
                MsgBox("Feil ved åpning av tabellen med pasientinformasjon i Infodoc Plenario. Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString)
            End Try

        ElseIf Jsys = "SX" Then
            ValnevikDbServer = LesIniFile(DormelixIniPath, "SXserver", "ServerDir") 'Se om vi har denne banen fra før
            If IsNothing(ValnevikDbServer) Then ValnevikDbServer = "" 'Gjør det slik at den både kan være Nothing, vbNullstring eller "".

            ValnevikDbFile = LesIniFile(DormelixIniPath, "SXserver", "DBFIL")

            ' Uten access rettigheter
            Dim passw As String = ""
            Try
                ' Two fixed logins are tried in turn on the same database file. If both fail, the
                ' error is shown, Button1 is re-enabled and the handler returns. On success
                ' connOleDb stays open; each KARTOTEK lookup below closes it through its reader
                ' and reopens it for the next row.
                passw = "Provider=Lcpi.IBPROVIDER.3;Data Source=" & ValnevikDbFile & ";User ID=READID;Password=PASSWORD_PLACEHOLDER;Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                connOleDb = New OleDbConnection(passw)
                If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
            Catch ex As Exception
                Try
                    passw = "Provider=Lcpi.IBPROVIDER.3;Data Source=" & ValnevikDbFile & ";User ID=DBREAD;Password=PASSWORD_PLACEHOLDER;Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                    connOleDb = New OleDbConnection(passw)
                    If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                Catch ex2 As Exception
                    MsgBox(ex2.ToString, vbOKOnly + vbCritical, "VALNEVIK")
                    Button1.Enabled = True
                    Exit Sub
                End Try
            End Try

        End If
        Dim create As Boolean = False

        Dim ValnevikDBaaccessDB As Boolean = True

        ' Set up connection to the VALNEVIK database for WinMed3 data
        SQLserver = LesIniFile(DormelixIniPath, "W3server", "SQLserverName")
        ' connSQL, set up below, points at the target SQL database whose Patients table
        ' W3GetNewPatientID searches, whatever the source system is.
        Database = LesIniFile(DormelixIniPath, "W3server", "DatabaseName")
        Dim NoklusbrukerTemp As String = LesIniFile(DormelixIniPath, "DormelixApp", "I2")
        ' The login name and password are stored encoded in the settings file. Each passes through
        ' IniFile.DeHex and then IniFile.Crypt before use, and an empty result falls back to the
        ' fixed values on the following lines.
        NoklusbrukerTemp = IniFile.DeHex(NoklusbrukerTemp)
        NoklusbrukerTemp = IniFile.Crypt(NoklusbrukerTemp, "CRYPT_KEY_PLACEHOLDER")
        Dim NoklusbrukerPassord As String = LesIniFile(DormelixIniPath, "DormelixApp", "I3")
        NoklusbrukerPassord = IniFile.DeHex(NoklusbrukerPassord)
        NoklusbrukerPassord = IniFile.Crypt(NoklusbrukerPassord, "CRYPT_KEY_PLACEHOLDER")
        If NoklusbrukerTemp = "" Then NoklusbrukerTemp = "valnevik_user"
        If NoklusbrukerPassord = "" Then NoklusbrukerPassord = "PASSWORD_PLACEHOLDER"

        ' End here stops the whole application, not only this handler.
        If NoklusbrukerPassord.Trim.Length = 0 Then
            If NoklusbrukerPassord.Trim.Length = 0 Then
                MsgBox("Mangler info for tilkobling til WinMed3 databasen." & vbCrLf & _
                "VALNEVIK må være aktivert i WinMed3 før koblingen fungerer.", MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                End
            End If
        End If
        SQLsetn = "Select TOP 1 * FROM Patients"

        Try
            ' The configured SQL login is tried first and checked with a one-row read. If that
            ' throws, Windows integrated security (SSPI) is tried. If both fail, the error is
            ' shown, Button1 is re-enabled and the handler returns before any row is copied.
            connSQL = New OleDbConnection("Provider=SQLOLEDB;Data Source=" & SQLserver & ";Initial Catalog=" & Database & ";Connect Timeout=30;User Id=" & NoklusbrukerTemp & ";Password=" & NoklusbrukerPassord & ";")
            If connSQL.State = ConnectionState.Closed Then connSQL.Open()
            cmdSQL = New OleDbCommand(SQLsetn, connSQL)
            oleReader = cmdSQL.ExecuteReader()
            ' Closing this reader leaves connSQL open because no CloseConnection was requested.
            ' The first W3GetNewPatientID call then reuses it and closes it.
            oleReader.Close()
        Catch ex As Exception
            Try
                connSQL = New OleDbConnection("Provider=SQLOLEDB;Data Source=" & SQLserver & ";Initial Catalog=" & Database & ";Connect Timeout=30;Integrated Security=SSPI")
                If connSQL.State = ConnectionState.Closed Then connSQL.Open()
                cmdSQL = New OleDbCommand(SQLsetn, connSQL)
                oleReader = cmdSQL.ExecuteReader()
                oleReader.Close()
            Catch ex2 As Exception
                MsgBox(ex2.ToString, vbOKOnly + vbCritical, "VALNEVIK")
                Button1.Enabled = True
                Exit Sub
            End Try
        End Try


        MsgBox("Setter opp forbindelsen til gamle Noklusdatabasen")

        ' Dir returns an empty string when the file is missing. In the W3, ID and ID_gammel
        ' branches ValnevikDbServer stays empty, so the path checked begins at "\Dormelix", the
        ' root of the current drive.
        If Dir(ValnevikDbServer & "\Dormelix\Data\NOKL2skj.mdb", FileAttribute.Normal) <> "" Then
            MsgBox("NOKLUSdatabasen til SystemX er funnet! Trykk OK for å starte konverteringen (konverteringen går raskt!)")
            ValnevikDbServer &= "\Dormelix\Data\NOKL2skj.mdb"
        Else
            MsgBox("NOKLUSdatabasen til SystemX ble ikke funnet på ventet sted. Let fram VALNEVIK databasen for SystemX direkte (NOKL2skj.mdb)")
            OpenFileDialog1.Title = "Let fram VALNEVIK databasen for Winmed2 direkte (NOKL2skj.mdb)"
            OpenFileDialog1.ReadOnlyChecked = True
            ' A cancelled dialog leaves ValnevikDbServer unchanged.
            If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then ValnevikDbServer = OpenFileDialog1.FileName
        End If
        If TestMode Then MsgBox("Ferdig med forbindelsen til den gamle Noklusdatabasen")

        ' Another attempt at the Fkort column. This one checks the state before Open and Close,
        ' and any error is ignored as above.
        Try
            SQLsetn = "ALTER TABLE tblPeldevioDiab ADD Fkort Text(10);"
            If connAccessNew.State = ConnectionState.Closed Then connAccessNew.Open()
            oleCmd = New OleDbCommand(SQLsetn, connAccessNew)
            oleCmd.ExecuteNonQuery()
        Catch ex As Exception

        Finally
            If connAccessNew.State = ConnectionState.Open Then connAccessNew.Close()
        End Try

        ' The old Access file is read whole. If it fails to open, a message is shown and the
        ' application is told to exit.
        connAccessOld1 = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ValnevikDbServer & ";")
        SQLstring = "SELECT * from tblPeldevioDiab"
        cmdAccessOld1 = New OleDbCommand(SQLstring, connAccessOld1)
        Try
            If connAccessOld1.State = ConnectionState.Closed Then connAccessOld1.Open()
            ' This reader stays on the current row during the source lookup and the insert,
            ' because SQLqueryForInsert reads that same row from it.
            oleReader1 = cmdAccessOld1.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox("Feil ved åpning av tabellen med VALNEVIK data for SystemX.")
            Application.Exit()
            Exit Sub
        End Try
        Dim CountRecord As Integer = 0

        ' *********************************************
        '
        '   Setter opp først tabellen med nye rader
        '
        ' *******************************************

        While oleReader1.Read
            ' Rows with a NULL PasID are skipped and not counted. For the others, the old patient
            ' ID fetches birth date and personal number from the source system, which
            ' W3GetNewPatientID then maps to the target ID.
            If Not IsDBNull(oleReader1("PasID")) Then
                Dim OldPatientPersnr As String = ""
                Dim NewPatientID As String = ""
                If Jsys = "WM" Then
                    ' In this branch PasID is spliced into the SQL text as is; the other branches
                    ' bind it as a parameter.
                    SQLstring = "SELECT * from tbl00015 WHERE ID=" & oleReader1("PasID").ToString
                    cmdOleDb = New OleDbCommand(SQLstring, connOleDb)
                    Try
                        If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                        oleReader = cmdOleDb.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                        While oleReader.Read
                            ' These columns are read without a DBNull test. A NULL Fdato or Persnr
                            ' throws, the Catch shows the error, and NewPatientID stays empty, so
                            ' the row is skipped.
                            ProfdocDateOfBirth = oleReader("Fdato")
                            OldPatientPersnr = oleReader("Persnr")
                            Dim LoginShowText1 As Boolean = False : Dim LoginShowSetPassw As Boolean = False : Dim LoginCheck As Boolean = True
                            ' If the source query returns several rows, each calls the lookup and
                            ' the last result is kept.
                            NewPatientID = W3GetNewPatientID(ProfdocDateOfBirth, OldPatientPersnr, connSQL)
                        End While
                        oleReader.Close()
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                ElseIf Jsys = "PV" Then
                    SQLstring = "SELECT * from PATIENT WHERE PAT_ID=" & oleReader1("PasID").ToString
                    odbccmd = New Odbc.OdbcCommand(SQLstring, odbcConn)
                    Try
                        If odbcConn.State = ConnectionState.Closed Then odbcConn.Open()
                        odbcreader = odbccmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                        While odbcreader.Read
                            ' ProfdocDateOfBirth is declared once for the whole method, so a NULL
                            ' date leaves the value from the previous record. OldPatientPersnr is
                            ' reset per record, and an empty one makes the lookup return "".
                            If Not IsDBNull(odbcreader("Pat_DOB")) Then ProfdocDateOfBirth = odbcreader("Pat_DOB")
                            If Not IsDBNull(odbcreader("Pat_Personal_no")) Then OldPatientPersnr = odbcreader("Pat_Personal_no")
                            Dim LoginShowText1 As Boolean = False : Dim LoginShowSetPassw As Boolean = False : Dim LoginCheck As Boolean = True
                            NewPatientID = W3GetNewPatientID(ProfdocDateOfBirth, OldPatientPersnr, connSQL)
                        End While
                        odbcreader.Close()
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                ElseIf Jsys = "W3" Then
                    SQLstring = "SELECT * from Patients WHERE patientID=?"
                    cmdOleDb = New OleDbCommand(SQLstring, connOleDb)
                    ' The old ID is bound as text to the positional parameter; birth date and
                    ' personal number are then read with the same DBNull tests as in the PV
                    ' branch.
                    cmdOleDb.Parameters.AddWithValue("patientID", oleReader1("PasID").ToString)
                    Try
                        If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                        oleReader = cmdOleDb.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                        While oleReader.Read
                            If Not IsDBNull(oleReader("birthDate")) Then ProfdocDateOfBirth = oleReader("birthDate")
                            If Not IsDBNull(oleReader("personalID")) Then OldPatientPersnr = oleReader("personalID")
                            Dim LoginShowText1 As Boolean = False : Dim LoginShowSetPassw As Boolean = False : Dim LoginCheck As Boolean = True
                            NewPatientID = W3GetNewPatientID(ProfdocDateOfBirth, OldPatientPersnr, connSQL)
                        End While
                        oleReader.Close()
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                ElseIf Jsys = "ID" Then ' Infodoc Plenario
                    SQLstring = "SELECT * FROM IDSYS.REGKONTAKT WHERE IDSYS.REGKONTAKT.RegKontaktID=?"
                    cmdOleDb = New OleDbCommand(SQLstring, connOleDb)
                    cmdOleDb.Parameters.AddWithValue("RegKontaktID", oleReader1("PasID").ToString)
                    Try
                        If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                        oleReader = cmdOleDb.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                        While oleReader.Read
                            If Not IsDBNull(oleReader("FodtDato")) Then ProfdocDateOfBirth = oleReader("FodtDato")
                            If Not IsDBNull(oleReader("PersonNummer")) Then OldPatientPersnr = oleReader("PersonNummer")
                            Dim LoginShowText1 As Boolean = False : Dim LoginShowSetPassw As Boolean = False : Dim LoginCheck As Boolean = True
                            NewPatientID = W3GetNewPatientID(ProfdocDateOfBirth, OldPatientPersnr, connSQL)
                        End While
                        oleReader.Close()
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                ElseIf Jsys = "ID_gammel" Then ' Infodoc Plenario
                    SQLstring = "SELECT * FROM IDSYS.REGKONTAKT WHERE IDSYS.REGKONTAKT.RegKontaktID=?"
                    cmdOleDb = New OleDbCommand(SQLstring, connOleDb)
                    cmdOleDb.Parameters.AddWithValue("RegKontaktID", oleReader1("PasID").ToString)
                    Try
                        If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                        oleReader = cmdOleDb.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                        While oleReader.Read
                            If Not IsDBNull(oleReader("FodtDato")) Then ProfdocDateOfBirth = oleReader("FodtDato")
                            If Not IsDBNull(oleReader("PersonNummer")) Then OldPatientPersnr = oleReader("PersonNummer")
                            Dim LoginShowText1 As Boolean = False : Dim LoginShowSetPassw As Boolean = False : Dim LoginCheck As Boolean = True
                            NewPatientID = W3GetNewPatientID(ProfdocDateOfBirth, OldPatientPersnr, connSQL)
                        End While
                        oleReader.Close()
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                ElseIf Jsys = "SX" Then
                    ' This branch matches the Jsys value set at load: PasID is matched against
                    ' KARTOTEK.ID, and FDato and PERSNR give birth date and personal number.
                    SQLstring = "SELECT * FROM KARTOTEK WHERE ID=?"
                    cmdOleDb = New OleDbCommand(SQLstring, connOleDb)
                    cmdOleDb.Parameters.AddWithValue("ID", oleReader1("PasID").ToString)
                    Try
                        If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                        oleReader = cmdOleDb.ExecuteReader(System.Data.CommandBehavior.CloseConnection)
                        While oleReader.Read
                            ' *********************
                            ' annen kolonne
                            ' *********************
                            If Not IsDBNull(oleReader("FDato")) Then ProfdocDateOfBirth = oleReader("FDato")
                            ' *********************
                            ' annen kolonne
                            ' *********************
                            If Not IsDBNull(oleReader("PERSNR")) Then OldPatientPersnr = oleReader("PERSNR")
                            Dim LoginShowText1 As Boolean = False : Dim LoginShowSetPassw As Boolean = False : Dim LoginCheck As Boolean = True
                            NewPatientID = W3GetNewPatientID(ProfdocDateOfBirth, OldPatientPersnr, connSQL)
                        End While
                        oleReader.Close()
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                End If
                ' An empty value means no match or a failed lookup. The row is then left out of
                ' the new database and out of the count.
                Dim strNewID As String = NewPatientID.ToString
                If strNewID <> "" Then
                    ' The counter goes up before the insert runs, so a row whose INSERT fails is
                    ' still counted in the final message.
                    CountRecord += 1
                    SQLstring = SQLqueryForInsert(oleReader1, strNewID)
                    Try
                        If connAccessNew.State = ConnectionState.Closed Then connAccessNew.Open()
                        oleCmd = New OleDbCommand(SQLstring, connAccessNew)
                        Label1.Text = "Setter inn rad " & CountRecord & " i den nye VALNEVIK-databasen."
                        ' DoEvents lets the label repaint during the loop. Both buttons are
                        ' disabled, so no click can start a second run meanwhile.
                        Application.DoEvents()
                        Dim rowsInserted As Integer = oleCmd.ExecuteNonQuery()
                    Catch ex As Exception
                        MsgBox("Feil ved skriving til tabellen med data til den nye VALNEVIK-databasen. Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString)
                    Finally
                        ' The target connection is opened and closed for every row. Insert errors
                        ' are shown one at a time and the loop moves on to the next row.
                        If connAccessNew.State = ConnectionState.Open Then connAccessNew.Close()
                    End Try
                End If

            End If ' Slutt på første colonne (PasID)
        End While

        Label1.Text = "Ferdig! " & CountRecord & " rader er overført til den nye VALNEVIK databasen."
        ' Button2 stays disabled, so the conversion runs once per start of the program; Button1
        ' ends the application.
        Button1.Enabled = True : Button2.Enabled = False : Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Reads the IDserver settings into JournalOmr, ProgramOmr, SQLserverName and DatabaseName,
    ''' then opens a SQL connection with a fixed login. On failure it shows the server and database
    ''' names and ends the application. On success the returned connection is open.
    ''' </summary>
    Private Function GetInfodocConnection_x(ByVal connAccessNew As OleDbConnection) As OleDbConnection

        JournalOmr = LesIniFile(DormelixIniPath, "IDserver", "ServerDir")
        ProgramOmr = LesIniFile(DormelixIniPath, "IDserver", "LocalNOKLUSdir")
        SQLserverName = LesIniFile(DormelixIniPath, "IDserver", "SQLserverName")
        DatabaseName = LesIniFile(DormelixIniPath, "IDserver", "DatabaseName")

        ' *************************************************************************
        Dim connstring As String = "Provider=SQLOLEDB;Data Source=" & SQLserverName & ";Initial Catalog=" & DatabaseName & ";user Id=valnevik;Password=PASSWORD_PLACEHOLDER;"
        ' *************************************************************************

        Dim connOleDb As New OleDbConnection(connstring)
        Try
            If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
        Catch ex As Exception
            MsgBox("Klarte ikke å åpne forbindelsen til Plenario med SQLservername: " & SQLserverName & " og database: " & DatabaseName, MsgBoxStyle.Critical)
            End
        End Try
        Return connOleDb
    End Function

    ''' <summary>
    ''' Tries up to four logins on the database named by SQLserverName and DatabaseName and returns
    ''' the connection of the first that opens, or Nothing if all fail. This method does not assign
    ''' those two values itself; FinnOmr runs first. The first three attempts return an open
    ''' connection. The fourth, using credentials stored in tblSenterInfo of the Access file, is
    ''' closed again before returning.
    ''' </summary>
    Private Function GetInfodocConnection(ByVal connAccessNew As OleDbConnection) As OleDbConnection

        FinnOmr()

        Dim connstring As String

        Dim connOleDb As OleDbConnection

        Dim lokalomr As String = ""
        Dim MaskinLogin As String = ""

        Dim cmdOleDb As New OleDbCommand
        Dim reader As OleDbDataReader
        Dim SQLstring As String
        Try
            ' Only the first row's Logins is read: Exit While leaves the loop after it, whether it
            ' was NULL or not. This Try has no Catch, so an error opening the Access file reaches
            ' the caller after the Finally closes it.
            If connAccessNew.State = ConnectionState.Closed Then connAccessNew.Open()
            SQLstring = "SELECT Logins FROM tblSenterInfo"
            cmdOleDb = New OleDbCommand(SQLstring, connAccessNew)
            reader = cmdOleDb.ExecuteReader()
            While reader.Read
                Try
                    If Not IsDBNull(reader("Logins")) Then MaskinLogin = reader("Logins").ToString
                    Exit While
                Catch ex As Exception

                End Try
            End While

        Finally
            If connAccessNew.State = ConnectionState.Open Then connAccessNew.Close()
        End Try

        If TestMode Then MsgBox("Loginstring = " & MaskinLogin)

        Try

            connstring = "Provider=SQLOLEDB;Data Source=" & SQLserverName & ";Initial Catalog=" & DatabaseName & ";User Id=IDUSER;Password=PASSWORD_PLACEHOLDER;"
            connOleDb = New OleDbConnection(connstring)
            If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()

        Catch ex As Exception
            If TestMode Then MsgBox("Første innlogging feilet")
            Dim Jvrsysix As Integer
            Try
                If Not MaskinLogin = "" Then Jvrsysix = "error"
                ' The second attempt uses the "sa" login with a password made of the database name
                ' followed by "!", e.g. database Demo gives Demo!.
                connstring = "Provider=SQLOLEDB;Data Source=" & SQLserverName & ";Initial Catalog=" & DatabaseName & ";Connect Timeout=100;User Id=" & "sa" & ";Password=" & DatabaseName & "!;"
                connOleDb = New OleDbConnection(connstring)
                If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
            Catch ex2 As Exception
                If TestMode Then MsgBox("Andre innlogging feilet")
                Dim Jvrsysix2 As Integer
                Try
                    If Not MaskinLogin = "" Then Jvrsysix2 = "error"
                    ' The third attempt uses Windows integrated security with the current user's
                    ' account.
                    connstring = "Provider=SQLOLEDB;Data Source=" & SQLserverName & ";Initial Catalog=" & DatabaseName & ";Connect Timeout=100;Integrated Security=SSPI;"
                    connOleDb = New OleDbConnection(connstring)
                    If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()
                Catch ex3 As Exception
                    If TestMode Then MsgBox("Tredje innlogging feilet - tester med passord")
                    Dim loginPassord As String = ""
                    Dim loginBruker As String = ""
                    Try
                        If Not MaskinLogin = "" Then
                            ' The stored login is decoded with IniFile.DeHex and IniFile.Crypt,
                            ' then split at the last '#': text before it is the password and text
                            ' after it the user. For example, "pw#with#hash#user" gives password
                            ' "pw#with#hash" and user "user". Without a '#' the whole text is the
                            ' password and the user stays empty.
                            MaskinLogin = IniFile.DeHex(MaskinLogin)
                            MaskinLogin = IniFile.Crypt(MaskinLogin, "CRYPT_KEY_PLACEHOLDER")

                            If MaskinLogin.Contains("#") Then
                                Dim LastPound As Integer = MaskinLogin.LastIndexOf("#")
                                loginPassord = MaskinLogin.Substring(0, LastPound)
                                loginBruker = MaskinLogin.Substring(LastPound + 1)
                            Else
                                loginPassord = MaskinLogin
                            End If
                        End If

                        connstring = "Provider=SQLOLEDB;Data Source=" & SQLserverName & ";Initial Catalog=" & DatabaseName & ";Connect Timeout=100;User Id=" & loginBruker & ";Password=" & loginPassord & ";"
                        connOleDb = New OleDbConnection(connstring)
                        If connOleDb.State = ConnectionState.Closed Then connOleDb.Open()

                        ' A successful open is closed straight away, so this path returns a closed
                        ' connection that the caller has to open itself.
                        If connOleDb.State = ConnectionState.Open Then connOleDb.Close()

                    Catch ex4 As Exception
                        ex4.ToString()
                        ' The caller receives Nothing when all four attempts fail.
                        connOleDb = Nothing
                    End Try
                End Try
            End Try
        End Try

        Return connOleDb

    End Function

    ''' <summary>
    ''' End stops the whole process at once.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        End
    End Sub
End Class
