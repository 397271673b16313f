' Reads server and program directories from an INI file into public module fields, builds the path
' of a local Access database from them, and opens and closes that database through DAO. FinnOmr
' must run before AApneDB, because AApneDB opens whatever path FinnOmr left in DiabFil. FinnOmr
' also stores the SQL Server name and database name that GetInfodocConnection uses. LesIniFile
' wraps the Windows GetPrivateProfileString call, and every setting here is read through it.
' SkrivStatus keeps a short rolling history of status lines on the main form, and AApneDB and
' LukkDB report their errors through it.
Imports System.Reflection
Imports System.IO
Imports System.Data.Odbc
Imports DAO

Module modAFAdm
    ''' <summary>
    ''' Two-letter system code. ByggSQLDato takes such a code as IJSys: "PV" and "WM" each select a
    ''' date format, and any other value, this one included, passes the text through unchanged.
    ''' </summary>
    Public Const JSys As String = "W3"
    Private wrk As DAO.Workspace
    Private i As Short
    Private GmlDato As Date
    Private GmlDatoString As String = "01/01/1950"
    ''' <summary>
    ''' Opened by AApneDB from DiabFil and closed by LukkDB; it is usable only between those two
    ''' calls.
    ''' </summary>
    Public dbDiab As DAO.Database
    Private recLabV As DAO.Recordset
    Private Dato3aar As DateTime, SQLDato3aar As String
    ''' <summary>
    ''' Counts failed attempts inside AApneDB, and LukkDB prints it in its status line. It is reset
    ''' to 0 after a successful open and again when the retries run out.
    ''' </summary>
    Private FeilTeller As Short
    Private Msg As String
    Public SQLsetn As String
    Public KontorKode As Integer
    Public JournalOmr As String
    ''' <summary>
    ''' FinnOmr sets this to the same directory it puts in JournalOmr, but without the trailing
    ''' semicolon that JournalOmr gets.
    ''' </summary>
    Public JournalOmrX As String
    Public DormelixOmr As String
    Public ProgramOmr As String
    Public LogoOmr As String
    Public PeldevioDatOmr As String
    Public DataBaseOmr As String
    ''' <summary>
    ''' Full path of the Access database file; FinnOmr sets it and AApneDB opens it.
    ''' </summary>
    Public DiabFil As String
    Public Avbryt As Boolean = False
    Public TestMode As Boolean = False
    ''' <summary>
    ''' A bare file name, so GetPrivateProfileString looks for it in the Windows directory instead
    ''' of the working directory.
    ''' </summary>
    Public DormelixIniPath As String = "Dormelix.ini"
    Public MediataIniPath As String = "Mediata.ini"
    Const StorPasID = 987654321
    Public InterBaseAdr As String
    Public SQLserverName As String
    Public DatabaseName As String
    ''' <summary>
    ''' Nine entries, with index 0 the newest; SkrivStatus shifts them one place down on each call.
    ''' </summary>
    Private StatusTxt(8) As String

    ''' <summary>
    ''' The ANSI variant; it returns the number of characters copied, not counting the terminating
    ''' null.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal lSize As Integer, ByVal lpFilename As String) As Integer

    ''' <summary>
    ''' Returns the trimmed value, or "" when the key is missing or empty, because the default is
    ''' empty and the call then returns 0. Values longer than 254 characters are cut, since the
    ''' 255-character buffer also holds the null terminator.
    ''' </summary>
    Public Function LesIniFile(ByVal strIniFile As String, ByVal strSECTION As String, ByVal strKey As String) As String
        'strIniFile file name
        'strSECTION search text
        'strKey  key text

        Const BUFFER_LENGTH As Integer = 255
        Dim strValue As String
        Dim lIndex As Short
        Dim strReturn As String
        Dim strDefault As String

        ' The API writes into the string's own memory, so the string must already be BUFFER_LENGTH
        ' characters long.
        strValue = Space(BUFFER_LENGTH)

        strDefault = "" 'NO VALUE

        If GetPrivateProfileString(strSECTION, strKey, strDefault, strValue, BUFFER_LENGTH, strIniFile) > 0 Then
            strReturn = strValue
            'removes Null characters by finding first one
            lIndex = InStr(strReturn, Chr(0))
            If lIndex > 0 Then strReturn = Left(strReturn, lIndex - 1)
            'remove right whitespace
            strReturn = RTrim(strReturn)
        Else
            'no value
            strReturn = ""
        End If
        LesIniFile = strReturn
    End Function
    ''' <summary>
    ''' Writes one key through the IniFile class and shows any exception in a message box. The
    ''' return value is never assigned, so callers always get Nothing.
    ''' </summary>
    Public Function SkrivIniFile(ByVal strIniFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strValue As String) As String
        'strIniFile file name
        'strSECTION search text
        'strKey  key text

        Dim oIniFileReader As IniFile
        If TestMode Then
            MsgBox("Startet LesIniFile")
        End If
        Try
            oIniFileReader = New IniFile(strIniFile)
            oIniFileReader.WriteString(strSection, strKey, strValue)
        Catch oEx As Exception
            MsgBox(oEx.ToString, MsgBoxStyle.Critical)
            Exit Function
        End Try
        If TestMode Then
            MsgBox("Ferdig med LesInifile")
        End If
    End Function

    ''' <summary>
    ''' Reads the directories, builds DiabFil, and opens the database once only to check that it can
    ''' be reached. A failure is shown to the user, but DiabFil is still set to the path it tried.
    ''' </summary>
    Public Sub FinnOmr()
        Dim oDBEngine As DAO.DBEngine
        Dim ojournalDatabase As DAO.Database
        Dim strpath As String

        JournalOmr = ""
        ProgramOmr = ""
        strpath = ""
        If TestMode Then
            MsgBox("Startet Finnomr")
        End If
        If False Then
            JournalOmr = LesIniFile(DormelixIniPath, "PVserver", "ServerDir")
            ProgramOmr = LesIniFile(DormelixIniPath, "PVserver", "LocalNOKLUSdir")
        ElseIf False Then
            JournalOmr = LesIniFile(DormelixIniPath, "IDserver", "ServerDir")
            ProgramOmr = LesIniFile(DormelixIniPath, "IDserver", "LocalNOKLUSdir")
            SQLserverName = LesIniFile(DormelixIniPath, "IDserver", "SQLserverName")
            DatabaseName = LesIniFile(DormelixIniPath, "IDserver", "DatabaseName")
        ElseIf False Then
            JournalOmr = LesIniFile(DormelixIniPath, "WMserver", "ServerDir")
            ProgramOmr = LesIniFile(DormelixIniPath, "WMserver", "LocalNOKLUSdir")
        ElseIf True Then
            JournalOmr = LesIniFile(DormelixIniPath, "W3server", "ServerDir")
            ProgramOmr = LesIniFile(DormelixIniPath, "W3server", "LocalNOKLUSdir")
            SQLserverName = LesIniFile(DormelixIniPath, "W3server", "SQLserverName")
            DatabaseName = LesIniFile(DormelixIniPath, "W3server", "DatabaseName")
        ElseIf False Then
            JournalOmr = LesIniFile(DormelixIniPath, "SXserver", "ServerDir")
            ProgramOmr = LesIniFile(DormelixIniPath, "SXserver", "LocalNOKLUSdir")
            InterBaseAdr = LesIniFile(DormelixIniPath, "SXserver", "DBFil")
        End If
        If TestMode Then
            MsgBox("DiabStart: " + JournalOmr)
        End If
        ' The trailing backslash is removed so the appended parts do not give a double separator.
        ' For example "\\srv\share\" becomes "\\srv\share", and then "\\srv\share\Dormelix".
        JournalOmr = JournalOmr.Trim
        If Len(JournalOmr) > 0 Then
            If Right(JournalOmr, 1) = "\" Then
                JournalOmr = Left(JournalOmr, Len(JournalOmr) - 1)
            End If
        End If
        DormelixOmr = ""
        If JournalOmr <> "" Then DormelixOmr = JournalOmr
        ' With an empty ServerDir, DormelixOmr becomes "\Dormelix", and the database path is then
        ' relative to the root of the current drive.
        If Right(LCase(DormelixOmr), 9) <> "\dormelix" Then
            ' The test is case-insensitive, so a ServerDir that already ends in \DORMELIX is kept
            ' as it is and does not get a second Dormelix folder.
            DormelixOmr += "\Dormelix"
        End If
        DataBaseOmr = DormelixOmr + "\Data"
        ' For example, "\\srv\share" gives "\\srv\share\Dormelix\Data\Nokl2skj.mdb".
        strpath = DataBaseOmr + "\Nokl2skj.mdb"
        Try
            ' The database is opened here only as a probe; Finally closes it, and AApneDB opens it
            ' again later through dbDiab.
            oDBEngine = New DAO.DBEngine
            wrk = oDBEngine.Workspaces(0)
            ojournalDatabase = wrk.OpenDatabase(strpath)

        Catch oEx As Exception
            Try
                If JournalOmr <> "" Then DormelixOmr = JournalOmr
                DataBaseOmr = DormelixOmr + "\Data"
                strpath = DataBaseOmr + "\Nokl2skj.mdb"
                oDBEngine = New DAO.DBEngine
                wrk = oDBEngine.Workspaces(0)
                ojournalDatabase = wrk.OpenDatabase(strpath)

            Catch oEx2 As Exception
                ' The message shows the path that was tried, which is the one that ends up in
                ' DiabFil.
                MsgBox("Får ikke åpnet VALNEVIK-databasen på server: Forsøkte å finne: " + strpath _
                    + vbCrLf + "Teknisk feilmelding: " + oEx2.ToString, MsgBoxStyle.Critical, "Valnevik Kobling av labratorieprøver")
            End Try

        Finally
            Try
                ' If both opens failed, ojournalDatabase is Nothing, and the exception from Close
                ' is swallowed by the empty Catch.
                ojournalDatabase.Close()
                ojournalDatabase = Nothing
            Catch oMyEx As Exception
                'do nothing
            End Try
        End Try

        ' With an empty ServerDir, JournalOmr stays "" and JournalOmrX keeps whatever value it had
        ' before.
        If JournalOmr <> "" Then
            JournalOmrX = JournalOmr + "\Data"
            JournalOmr = JournalOmr + "\Data;"
        End If
        ' DormelixOmr is never empty at this point because of the append above, so LogoOmr is
        ' always set. An empty ProgramOmr gives "\Bilder".
        If DormelixOmr <> "" Then LogoOmr = ProgramOmr + "\Bilder"

        DiabFil = strpath
    End Sub

    ''' <summary>
    ''' Every branch condition is False, so JournalOmr and ProgramOmr stay "". DiabFil then becomes
    ''' "\Dormelix\Data\NOKL2Skj.mdb", and no database is opened to check it.
    ''' </summary>
    Public Sub FinnOmr_x()
        Dim FLAGG As Short

        JournalOmr = ""
        DormelixOmr = ""
        ProgramOmr = ""
        If False Then
            JournalOmr = LesIniFile(DormelixIniPath, "WMserver", "ServerDir")
            JournalOmr = Trim(JournalOmr)
            If Len(JournalOmr) > 0 Then
                If Right(JournalOmr, 1) = "\" Then
                    JournalOmr = Left(JournalOmr, Len(JournalOmr) - 1)
                End If
            End If
            ' DormelixOmr is rebuilt from JournalOmr alone after this If block, so the value set
            ' in these branches does not last.
            DormelixOmr = "Dormelix"
            If Len(JournalOmr) > 0 Then
                DormelixOmr = JournalOmr + "\" + DormelixOmr
            End If
            ProgramOmr = LesIniFile(DormelixIniPath, "WMserver", "LocalVALNEVIKDir")
            ProgramOmr = Trim(ProgramOmr)
            If Len(ProgramOmr) > 0 Then
                If Right(ProgramOmr, 1) = "\" Then
                    ProgramOmr = Left(ProgramOmr, Len(ProgramOmr) - 1)
                End If
            End If
        ElseIf False Then
            JournalOmr = LesIniFile(DormelixIniPath, "PVserver", "ServerDir")
        ElseIf False Then 'IberBase
            JournalOmr = LesIniFile(DormelixIniPath, "SXserver", "ServerDir")
            JournalOmr = Trim(JournalOmr)
            If Len(JournalOmr) > 0 Then
                If Right(JournalOmr, 1) = "\" Then
                    JournalOmr = Left(JournalOmr, Len(JournalOmr) - 1)
                End If
            End If
            DormelixOmr = "Dormelix"
            If Len(JournalOmr) > 0 Then
                DormelixOmr = JournalOmr + "\" + DormelixOmr
            End If

            ProgramOmr = LesIniFile(DormelixIniPath, "SXserver", "LocalVALNEVIKDir")
            ProgramOmr = Trim(ProgramOmr)
            If Len(ProgramOmr) > 0 Then
                If Right(ProgramOmr, 1) = "\" Then
                    ProgramOmr = Left(ProgramOmr, Len(ProgramOmr) - 1)
                End If
            End If
            InterBaseAdr = LesIniFile(DormelixIniPath, "SXserver", "DBFil")
        ElseIf False Then
            JournalOmr = LesIniFile(DormelixIniPath, "IDserver", "ServerDir")
            JournalOmr = Trim(JournalOmr)
            If Len(JournalOmr) > 0 Then
                If Right(JournalOmr, 1) = "\" Then
                    JournalOmr = Left(JournalOmr, Len(JournalOmr) - 1)
                End If
            End If
            DormelixOmr = "Dormelix"
            If Len(JournalOmr) > 0 Then
                DormelixOmr = JournalOmr + "\" + DormelixOmr
            End If

            ProgramOmr = LesIniFile(DormelixIniPath, "IDserver", "LocalVALNEVIKDir")
            ProgramOmr = Trim(ProgramOmr)
            If Len(ProgramOmr) > 0 Then
                If Right(ProgramOmr, 1) = "\" Then
                    ProgramOmr = Left(ProgramOmr, Len(ProgramOmr) - 1)
                End If
            End If
            SQLserverName = LesIniFile(DormelixIniPath, "IDserver", "SQLserverName")
            DatabaseName = LesIniFile(DormelixIniPath, "IDserver", "DatabaseName")
        End If

        DormelixOmr = ""
        If JournalOmr <> "" Then DormelixOmr = JournalOmr
        If Right(LCase(DormelixOmr), 9) <> "\dormelix" Then
            DormelixOmr += "\Dormelix"
        End If
        DiabFil = ""
        If JournalOmr <> "" Then
            JournalOmrX = JournalOmr + "\Data"
            JournalOmr = JournalOmr + "\Data;"
        End If
        If DormelixOmr <> "" Then
            DataBaseOmr = DormelixOmr + "\Data"
            LogoOmr = ProgramOmr + "\Bilder"
        End If

        If DiabFil = "" Then
            ' Windows file names are case-insensitive, so this names the same file as FinnOmr's
            ' Nokl2skj.mdb.
            DiabFil = DataBaseOmr + "\NOKL2Skj.mdb"
        End If
    End Sub
    ''' <summary>
    ''' Adds a time-stamped line to the history and shows the latest five lines, oldest first.
    ''' Entries 5 to 8 are kept in the array but not displayed. The prefix has the form HH:mm:ss:
    ''' with a trailing colon.
    ''' </summary>
    Public Sub SkrivStatus(ByRef Tekst As String)
        Dim T As Date = Now
        Dim Tid As String
        Dim i As Short

        Tid = T.ToString("HH") & ":"
        Tid = Tid & T.ToString("mm") & ":"
        Tid = Tid & T.ToString("ss") & ":"

        ' The loop runs from the top down so that each entry is moved before it is overwritten.
        ' Counting upward would copy StatusTxt(0) into every slot.
        For i = 8 To 1 Step -1
            StatusTxt(i) = StatusTxt((i - 1))
        Next
        StatusTxt(0) = Tid & Tekst
        ' Only the display shows the newest text in upper case; StatusTxt(0) stores it unchanged,
        ' so it appears in its original case once it moves to position 1.
        frmVelgLab.DefInstance.txtStatus.Text = StatusTxt(4) & vbCrLf & StatusTxt(3) & vbCrLf & StatusTxt(2) & vbCrLf & StatusTxt(1) & vbCrLf & Tid & UCase(Tekst)
        frmVelgLab.DefInstance.txtStatus.Refresh()
    End Sub

    ''' <summary>
    ''' DatoText must be in yyyyMMdd form. "PV" gives 'dd-MM-yyyy' in quotes and "WM" gives
    ''' {MM/dd/yyyy} in braces. Characters after the eighth are ignored, and other codes return the
    ''' text unchecked.
    ''' </summary>
    Public Function ByggSQLDato(ByRef DatoText As String, ByRef IJSys As String) As String
        Dim DDdd, MMmm, YYyy As String
        Dim SQLDato As String

        If IJSys = "PV" Then
            Try

                ' Text shorter than 8 characters makes Substring throw, which shows a message and
                ' returns "".
                YYyy = DatoText.Substring(0, 4)
                MMmm = DatoText.Substring(4, 2)
                DDdd = DatoText.Substring(6, 2)
                SQLDato = "'" & DDdd & "-" & MMmm & "-" & YYyy & "'"
            Catch oEx As Exception
                MsgBox("Feil ved bygging av datoformat for ProfdocVision. Inndato= " + DatoText, MsgBoxStyle.Critical, "Kobling av laboratorieprøver")
                Return ""
            End Try

        ElseIf IJSys = "WM" Then

            Try

                YYyy = DatoText.Substring(0, 4)
                MMmm = DatoText.Substring(4, 2)
                DDdd = DatoText.Substring(6, 2)
                SQLDato = "{" & MMmm & "/" & DDdd & "/" & YYyy & "}"
            Catch oEx As Exception
                MsgBox("Feil ved bygging av datoformat for Winmed2. Inndato= " + DatoText, MsgBoxStyle.Critical, "Kobling av laboratorieprøver")
                Return ""
            End Try

        Else
            SQLDato = DatoText
        End If
        Return SQLDato
    End Function

    ''' <summary>
    ''' Retries the open up to 10 times in all. After the tenth failure it resets FeilTeller and
    ''' raises the last error to the caller.
    ''' </summary>
    Public Sub AApneDB()

        On Error GoTo FEIL

GJENTA:
        wrk = DAODBEngine_definst.Workspaces(0)
        dbDiab = wrk.OpenDatabase(DiabFil)
        FeilTeller = 0
        Exit Sub
FEIL:
        Msg = "AApneDB " & FeilTeller & ": " & Err.Number & " "
        SkrivStatus(Msg & Err.Description)

        FeilTeller = FeilTeller + 1
        If FeilTeller < 10 Then
            If Err.Number = 3186 Then
                Err.Clear()
                ' Runs again the statement that raised the error, without calling Vent first.
                Resume
            Else
                Err.Clear()
                dbDiab = Nothing
                ' The period grows with each failure: 0.2, then 0.4, and so on up to 1.8.
                Vent(0.2 * FeilTeller)
                Resume GJENTA
            End If
        End If
        FeilTeller = 0
        Err.Raise(Err.Number)
    End Sub
    ''' <summary>
    ''' Errors are only written to the status box and never reach the caller; dbDiab keeps its
    ''' reference after Close.
    ''' </summary>
    Public Sub LukkDB()
        On Error GoTo LukkDBFeil
        dbDiab.Close()
        Exit Sub

LukkDBFeil:
        Msg = "LukkDB " & FeilTeller & ": " & Err.Number & " "
        SkrivStatus(Msg & Err.Description)
    End Sub

    ''' <summary>
    ''' Reads the driver name and alias, tries each candidate connection string, and leaves
    ''' ODBCVisionConn built from a string that opened. If none opens, it shows a message and ends
    ''' the application.
    ''' </summary>
    Public Sub AapneVisionODBC()
        Dim i As Integer
        Dim TryNextConnStr As Boolean
        Dim VisionODBCDriverName As String
        Dim VisionDatabaseAlias As String
        Dim ConnStrs(10) As String
        Dim j As Integer

        j = 0
        VisionODBCDriverName = ""
        VisionDatabaseAlias = ""
        VisionODBCDriverName = LesIniFile(DormelixIniPath, "PVserver", "ODBCDriverName")
        VisionDatabaseAlias = LesIniFile(DormelixIniPath, "PVserver", "DatabaseAlias")
        If VisionODBCDriverName Is Nothing Then
            VisionODBCDriverName = ""
        End If
        If VisionDatabaseAlias Is Nothing Then
            VisionDatabaseAlias = ""
        End If

        ' The fallback runs only when both values are empty; if only one is set, the other stays
        ' "".
        If VisionODBCDriverName = "" And VisionDatabaseAlias = "" Then
            VisionODBCDriverName = LesIniFile("Pvision.ini", "Reports", "ODBCDriverName")
            If VisionODBCDriverName = "" Then
                VisionODBCDriverName = "PVREPORT"
            End If
            VisionDatabaseAlias = LesIniFile("Pvision.ini", "ProfdocVision", "DatabaseAlias")
        End If
        ' Slots 1 to 4 hold the candidates, and the loop below reads only those.
        ConnStrs(1) = "Driver={Microsoft ODBC for Oracle};CONNECTSTRING=" & VisionDatabaseAlias & ";uid=interfaceversion001;pwd=YOUR_PASSWORD;"
        ConnStrs(2) = "UID=interfaceversion001;PWD=YOUR_PASSWORD;DSN=" & VisionODBCDriverName & ";"
        ConnStrs(3) = "Data Source=interfaceversion001/YOUR_PASSWORD@//" & VisionDatabaseAlias & ";"
        ConnStrs(4) = "Driver={Oracle ODBC Driver};Dbq=" & VisionDatabaseAlias & ";UID=interfaceversion001;PWD=YOUR_PASSWORD"


        ' Every candidate is tried even after one has worked, so j ends as the highest index that
        ' opened.
        For i = 1 To 4
            TryNextConnStr = False
            Try
                ODBCVisionConn = New OdbcConnection(ConnStrs(i))
                ODBCVisionConn.Open()
            Catch ex As Exception
                TryNextConnStr = True
            Finally

            End Try
            If Not TryNextConnStr Then
                ' The connection was opened only as a test, so it is closed right away.
                ODBCVisionConn.Close()
                j = i
            End If
        Next i

        If j > 0 Then
            ' A new connection that is not yet open; callers must open it themselves.
            ODBCVisionConn = New OdbcConnection(ConnStrs(j))
        Else
            ' End then stops the whole application.
            MessageBox.Show("Fant ingen Connection String som funket. Må dessverre avslutte.")
            End
        End If


    End Sub
    ''' <summary>
    ''' The connection to Infodoc's SQL Server database named by SQLserverName and DatabaseName (read by
    ''' FinnOmr), with the Windows login of the machine; the caller opens it.
    ''' </summary>
    Public Function GetInfodocConnection() As OleDb.OleDbConnection
        Return New OleDb.OleDbConnection("Provider=SQLOLEDB;Data Source=" & SQLserverName & ";Initial Catalog=" & DatabaseName & ";Integrated Security=SSPI;")
    End Function

    Public Sub AapneRDO()
    End Sub
    Public Sub Vent(ByRef Periode As Single)
    End Sub

End Module
