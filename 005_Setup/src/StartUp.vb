Imports System.IO

Module StartUp

    ''' <summary>
    ''' Shared by all Configure routines. Main must set it before any of them run.
    ''' </summary>
    Public DormelixIni As IniFile
    Public EPRsystem As String = ""
    Public Project As String = ""
    Public Caption As String = ""
    Public Header As String = ""

    <STAThread()>
    Public Sub Main()
        Dim inifile As String = "Dormelix.ini"
        DormelixIni = New IniFile(inifile)

        Dim TemporaryServerPath As String = ""

        Try
            'Hvis Install.exe må EPRsystem og ev Project ligge i en fil
            Dim oFileReader As System.IO.StreamReader = System.IO.File.OpenText("AppConfig.ini")
            Dim sPropertyLine As String
            While (oFileReader.Peek() <> -1)
                sPropertyLine = oFileReader.ReadLine()
                ' Only the text between the first and second "=" is kept, so a value containing
                ' "=" is cut short.
                Dim SplitArr As String() = sPropertyLine.Split(New Char() {"="c})
                If SplitArr.Length > 1 Then
                    ' InStr finds the name anywhere in the key and ignores case. A later matching
                    ' line overwrites an earlier one.
                    If InStr(SplitArr(0), "EPRsystem", CompareMethod.Text) > 0 Then EPRsystem = SplitArr(1)
                    If InStr(SplitArr(0), "Project", CompareMethod.Text) > 0 Then Project = SplitArr(1)
                    If InStr(SplitArr(0), "Caption", CompareMethod.Text) > 0 Then Caption = SplitArr(1)
                    If InStr(SplitArr(0), "Header", CompareMethod.Text) > 0 Then Header = SplitArr(1)
                End If
            End While
            oFileReader.Close()


        Catch ex As Exception
        End Try

        Try
           ' Codes must match exactly, including case. An unknown code launches nothing and the
           ' program ends without showing the menu. Every routine is called in client mode here.
           If EPRsystem <> "" Then    'Kjøreling fra Install.exe eller (devTools)
                If EPRsystem = "W2" Then ConfigureW2(False)
                If EPRsystem = "PV" Then ConfigurePV(False)
                If EPRsystem = "ID" Then ConfigureID(False)
                If EPRsystem = "SX" Then ConfigureSX(False)
                If EPRsystem = "W3" Then ConfigureW3(False)
                If EPRsystem = "OP" Then ConfigureOP(False)
            Else
                Dim setupmenu As New SetupMenu
                ' The message loop ends when the menu closes, after Fortsett or the close box.
                Windows.Forms.Application.Run(setupmenu)
            End If
        Catch ex As Exception
            MsgBox("Programmet feilet. Teknisk feilmelding: " + ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' A ServerDir already in Dormelix.ini takes precedence. Otherwise the Data path from
    ''' Winmed.ini is used. A client with neither ends the process; a server falls back to
    ''' C:\Legedata.
    ''' </summary>
    Friend Sub ConfigureW2(ByVal server As Boolean)
        Dim DBPath As String = ReadIniFile(DormelixIni, "WMserver", "ServerDir")
        Dim WMPath As String = ""

        If DBPath.Trim = "" Then
            Dim wmIni As New IniFile("Winmed.ini")
            WMPath = ReadIniFile(wmIni, "SysInfo", "Data")
            If WMPath = "" Then
                ' Server mode continues without a Winmed path and uses the default further down.
                If server Then
                Else
                    Dim message As String = vbCrLf + "Installasjonsprogrammet finner ikke veien til Winmed databasen " + vbCrLf + _
                    "på denne maskinen (mangler Winmed.ini). Installasjonsprogrammet avbrytes." + vbCrLf + _
                    "Start installasjonsprogrammet på nytt for å velge " + vbCrLf + _
                    "å installere VALNEVIK-programmene for et annet journalsystem."
                    MsgBox(message, MsgBoxStyle.Critical, "Dormelix melding")
                    End
                End If
            End If
        End If


        If server Then
            If DBPath = "" Then
                If WMPath.Trim <> "" Then
                    WriteIniFile(DormelixIni, "WMserver", "ServerDir", WMPath.Trim)
                Else
                    WriteIniFile(DormelixIni, "WMserver", "ServerDir", "C:\Legedata")
                End If
            End If
            'Kjør NOKserv.exe
            Shell(Application.StartupPath + "\Winmed\NOKserv.exe", AppWinStyle.NormalFocus, False)
        Else
            If DBPath = "" Then WriteIniFile(DormelixIni, "WMserver", "ServerDir", WMPath)

            'Kjør sluttbruker-applikasjonen. Kill først exe'en som starter en periodisk aktivert klient (Dormelix_trigger)
            'hvis den kjører (hvis andre kjører programmet samtidig som brukeren, f.eks. en databaseansvarlig, som la inn opplysningene)
            If Project.Trim <> "" Then
                'For citrix-brukere som vil kjøre Praksisprofil, start Citrix-oppsett-menyen først (Project="Winmed\" pluss "NOKlklnt.exe PP")
                If (Caption.ToLower.Contains("praksisprofil")) Then
                    ' Paths are relative to the start-up folder. Project "NOKklnt.exe PP" becomes
                    ' "<StartupPath>\Winmed\NOKklnt.exe PP", and Shell passes PP as an argument.
                    Project = "Winmed\" + Project
                End If
                ' Shell does not wait, so the launcher returns and exits while the started program
                ' keeps running.
                Shell(Application.StartupPath + "\" + Project, AppWinStyle.NormalFocus, False)
            Else
                ' The trigger is stopped only when no Project is given. The result is not used.
                KillProcess("Dormelix_trigger")
                'Bruk klient-installasjonen som ikke kan karteleggers på klienten til å kjøre Winmed-KIS etterpå.
                Shell(Application.StartupPath + "\Winmed\NOKklnt.exe", AppWinStyle.NormalFocus, False)
            End If
        End If
    End Sub


    Friend Sub ConfigureID(ByVal server As Boolean)
        Dim DBServer As String = ReadIniFile(DormelixIni, "IDserver", "SQLserverName")
        Dim DBName As String = ReadIniFile(DormelixIni, "IDserver", "DatabaseName")
        Dim DBPath As String = ReadIniFile(DormelixIni, "IDserver", "ServerDir")
        Dim IDFilServer As String = ""
        Dim IDFilNavn As String = ""


        ' If either value is missing, both are read from clientinstall.config. Both must be found
        ' there, in server mode as well, or the process ends.
        If DBServer = "" Or DBName = "" Then
            Dim IDFilIni As String = clsConfigFunctions.GetConfigurationFilePathFromShortcut("clientinstall.config")

            If IDFilIni <> "" Then
                IDFilServer = clsConfigFunctions.GetXMLConfigurationSetting("SQLserver", IDFilIni)
                IDFilNavn = clsConfigFunctions.GetXMLConfigurationSetting("Database", IDFilIni)
            End If

            ' End stops the process at once, so nothing below runs and nothing further is written.
            If IDFilServer = "" Or IDFilNavn = "" Then
                    Dim message As String = vbCrLf + "Installasjonsprogrammet finner ikke veien til Plenario databasen " + vbCrLf + _
                    "på denne maskinen. Installasjonsprogrammet avbrytes." + vbCrLf + _
                    "Start installasjonsprogrammet på nytt for å velge " + vbCrLf + _
                    "å installere VALNEVIK-programmene for et annet journalsystem."
                    MsgBox(message, MsgBoxStyle.Critical, "Dormelix melding")
                    End
            End If
        End If

        If DBServer = "" Then WriteIniFile(DormelixIni, "IDserver", "SQLserverName", IDFilServer)
        If DBName = "" Then WriteIniFile(DormelixIni, "IDserver", "DatabaseName", IDFilNavn)

        If server Then
            If DBPath = "" Then WriteIniFile(DormelixIni, "IDserver", "ServerDir", "C:\DormelixData")
            'Kjør NOKserv.exe
            Shell(Application.StartupPath + "\Plenario\NOKserv.exe", AppWinStyle.NormalFocus, False)
        Else
            ' The Replace call applies only to the literal "\DormelixData", so the leading "\\" of
            ' the share path is kept. A server name of "SRV01\SQLEXPRESS" gives
            ' "\\SRV01\DormelixData". The name is read back from Dormelix.ini, where it may have
            ' been written just above.
            If DBPath = "" Then WriteIniFile(DormelixIni, "IDserver", "ServerDir", "\\" + GetMachineName(ReadIniFile(DormelixIni, "IDserver", "SQLserverName")) + "\DormelixData".Replace("\\", "\"))

            'Kjør sluttbruker-applikasjonen. Kill først exe'en som starter en periodisk aktivert klient (Dormelix_trigger)
            'hvis den kjører (hvis andre kjører programmet samtidig som brukeren, f.eks. en databaseansvarlig, som la inn opplysningene)
            If Project.Trim <> "" Then
                'For citrix-brukere som vil kjøre Praksisprofil, start Citrix-oppsett-menyen først (Project="Plenario\" pluss "NOKlklnt.exe PP")
                If (Caption.ToLower.Contains("praksisprofil")) Then
                    Project = "Plenario\" + Project
                End If
                Shell(Application.StartupPath + "\" + Project, AppWinStyle.NormalFocus, False)
            Else
                KillProcess("Dormelix_trigger")
                'Bruk klient-installasjonen som ikke kan karteleggers på klienten til å kjøre Plenario etterpå.
                Shell(Application.StartupPath + "\Plenario\NOKklnt.exe", AppWinStyle.NormalFocus, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Values in Dormelix.ini override those in Pvision.ini.
    ''' </summary>
    Friend Sub ConfigurePV(ByVal server As Boolean)
        Dim pvIniFile As New IniFile("Pvision.ini")
        Dim pvDBAlias As String = ReadIniFile(DormelixIni, "PVserver", "DatabaseAlias")
        Dim pvDBPath As String = ReadIniFile(DormelixIni, "PVserver", "ServerDir")
        Dim tmpDBAlias As String = ReadIniFile(pvIniFile, "ProfdocVision", "DatabaseAlias")
        ' "C:\Vision\" becomes "C:\Vision", so the stored path has no trailing backslash.
        Dim tmpDBPath As String = RemoveTrailingBackslash(ReadIniFile(pvIniFile, "ProfdocVision", "AppDir"))

        If pvDBPath = "" Then pvDBPath = tmpDBPath
        If pvDBAlias = "" Then pvDBAlias = tmpDBAlias


        ' This tests the merged values. A client stops only when neither Dormelix.ini nor
        ' Pvision.ini supplies them.
        If pvDBPath = "" Or pvDBAlias = "" Then
            If server Then
            Else
                Dim message As String = vbCrLf + "Installasjonsprogrammet finner ikke opplysninger om Visioninstallasjonen " + vbCrLf + _
                "på denne maskinen (mangler Pvision.ini?). Installasjonsprogrammet avbrytes." + vbCrLf + _
                "Start installasjonsprogrammet på nytt for å velge " + vbCrLf + _
                "å installere VALNEVIK-programmene for et annet journalsystem."
                MsgBox(message, MsgBoxStyle.Critical, "Dormelix melding")
                End
            End If
        End If

        If server Then
            If pvDBPath = "" Then
                WriteIniFile(DormelixIni, "PVserver", "ServerDir", "C:\Dormelix")
            Else
                WriteIniFile(DormelixIni, "PVserver", "ServerDir", pvDBPath.Trim)
            End If
            'Kjør NOKserv.exe
            Shell(Application.StartupPath + "\Vision\NOKserv.exe", AppWinStyle.NormalFocus, False)
        Else
            ' A client always rewrites both keys, even when they came from Dormelix.ini.
            WriteIniFile(DormelixIni, "PVserver", "ServerDir", pvDBPath)
            WriteIniFile(DormelixIni, "PVserver", "DatabaseAlias", pvDBAlias)

            'Kjør sluttbruker-applikasjonen. Kill først exe'en som starter en periodisk aktivert klient (Dormelix_trigger)
            'hvis den kjører (hvis andre kjører programmet samtidig som brukeren, f.eks. en databaseansvarlig, som la inn opplysningene)
            If Project.Trim <> "" Then
                If (Caption.ToLower.Contains("praksisprofil")) Then
                    Project = "Vision\" + Project
                End If
                Shell(Application.StartupPath + "\" + Project, AppWinStyle.NormalFocus, False)
            Else
                KillProcess("Dormelix_trigger")
                'Bruk klient-installasjonen som ikke kan karteleggers på klienten til å kjøre PV-KIS etterpå.
                Shell(Application.StartupPath + "\Vision\NOKklnt.exe", AppWinStyle.NormalFocus, False)
            End If
        End If
    End Sub

    Friend Sub ConfigureSX(ByVal server As Boolean)

        Dim DBFile As String = ReadIniFile(DormelixIni, "SXserver", "DBFil")
        Dim DBPath As String = ReadIniFile(DormelixIni, "SXserver", "ServerDir")
        Dim DBPathFromFile As String = ""
        Dim FileDbAddr As String = ""


        ' A Boolean compared with 0 is true only when server is False, so this block runs for
        ' clients only.
        If server = 0 Then
            If DBFile = "" Then
                Dim SXFileDbAddr As String = clsConfigFunctions.GetConfigurationFilePathFromShortcut("daddress.ini")
                Dim sxIniFile As New IniFile(SXFileDbAddr)
                DBPathFromFile = ReadIniFile(sxIniFile, "fs.gdbAddresse", "text")
                If DBPathFromFile = "" Then
                    Dim message As String = vbCrLf + "Installasjonsprogrammet finner ikke veien til SystemX " + vbCrLf + _
                    "(finner ikke daddress.ini). Installasjonsprogrammet avbrytes." + vbCrLf + _
                    "Start installasjonsprogrammet på nytt for å velge " + vbCrLf + _
                    "å installere VALNEVIK-programmene for et annet journalsystem."
                    MsgBox(message, MsgBoxStyle.Critical, "Dormelix melding")
                    End
                End If
            End If
            If DBFile = "" Then WriteIniFile(DormelixIni, "SXserver", "DbFil", DBPathFromFile)
        End If

        If server Then
            'Preconfiguration for servers or netcafe computers
            If DBPath = "" Then WriteIniFile(DormelixIni, "SXserver", "ServerDir", "C:\DormelixData")
            'Kjør kjør NOKserv.exe
            Shell(Application.StartupPath + "\SystemX\NOKserv.exe", AppWinStyle.NormalFocus, False)
        Else
            ' The machine name is taken from the database file address, e.g. "sxsrv:C:\db\x.gdb"
            ' gives "\\sxsrv\DormelixData".
            If DBPath = "" Then WriteIniFile(DormelixIni, "SXserver", "ServerDir", "\\" + GetMachineName(ReadIniFile(DormelixIni, "SXserver", "DbFil")) + "\DormelixData".Replace("\\", "\"))

            'Kjør sluttbruker-applikasjonen. Kill først exe'en som starter en periodisk aktivert klient (Dormelix_trigger)
            'hvis den kjører (hvis andre kjører programmet samtidig som brukeren, f.eks. en databaseansvarlig, som la inn opplysningene)
            If Project.Trim <> "" Then
                'For citrix-brukere som vil kjøre Praksisprofil, start Citrix-oppsett-menyen først (Project="SystemX\" pluss "NOKlklnt.exe PP")
                If (Caption.ToLower.Contains("praksisprofil")) Then
                    Project = "SystemX\" + Project
                End If
                Shell(Application.StartupPath + "\" + Project, AppWinStyle.NormalFocus, False)
            Else
                KillProcess("Dormelix_trigger")
                'Bruk klient-installasjonen som ikke kan karteleggers på klienten til å kjøre Systemansat etterpå.
                Shell(Application.StartupPath + "\SystemX\NOKklnt.exe", AppWinStyle.NormalFocus, False)
            End If
        End If
    End Sub

    Friend Sub ConfigureW3(ByVal server As Boolean)
        Dim DBServer As String = ReadIniFile(DormelixIni, "W3server", "SQLserverName")
        Dim DBName As String = ReadIniFile(DormelixIni, "W3server", "DatabaseName")
        Dim DBPath As String = ReadIniFile(DormelixIni, "W3server", "ServerDir")
        Dim W3Server As String = ""
        Dim W3Name As String = ""

        ' An exception aborts here, as does a needed DataSource or DatabaseName value that is
        ' missing from the settings file.
        If DBServer = "" Or DBName = "" Then
            Try
                Dim w3IniFile As String = clsConfigFunctions.GetConfigurationFilePathFromShortcut("WinMedSettings.xml")

                W3Server = clsConfigFunctions.GetXMLConfigurationSetting("DataSource", w3IniFile)
                W3Name = clsConfigFunctions.GetXMLConfigurationSetting("DatabaseName", w3IniFile)
            Catch ex As Exception
                Dim message As String = vbCrLf + "Installasjonsprogrammet finner ikke veien til CGM installasjonen " + vbCrLf + _
                "på denne maskinen. Installasjonen avbrytes."
                MsgBox(message, MsgBoxStyle.Critical, "Dormelix melding")
                End
            End Try

            If (DBServer = "" And W3Server = "") Or (DBName = "" And W3Name = "") Then
                Dim message As String = vbCrLf + "Installasjonsprogrammet finner ikke veien til CGM installasjonen " + vbCrLf + _
                "på denne maskinen. Installasjonen avbrytes."
                MsgBox(message, MsgBoxStyle.Critical, "Dormelix melding")
                End
            End If

        End If

        If DBServer = "" Then WriteIniFile(DormelixIni, "W3server", "SQLserverName", W3Server)
        If DBName = "" Then WriteIniFile(DormelixIni, "W3server", "DatabaseName", W3Name)

        If server Then
            If DBPath = "" Then WriteIniFile(DormelixIni, "W3server", "ServerDir", "C:\DormelixData")
            'Kjør kjør NOKserv.exe
            Shell(Application.StartupPath + "\CGM\NOKserv.exe", AppWinStyle.NormalFocus, False)
        Else
            If DBPath = "" Then WriteIniFile(DormelixIni, "W3server", "ServerDir", "\\" + GetMachineName(ReadIniFile(DormelixIni, "W3server", "SQLserverName")) + "\DormelixData".Replace("\\", "\"))

            'Kjør sluttbruker-applikasjonen. Kill først exe'en som starter en periodisk aktivert klient (Dormelix_trigger)
            'hvis den kjører (hvis andre kjører programmet samtidig som brukeren, f.eks. en databaseansvarlig, som la inn opplysningene)
            If Project.Trim <> "" Then
                'For citrix-brukere som vil kjøre Praksisprofil, start Citrix-oppsett-menyen først (Project="CGM\" pluss "NOKlklnt.exe PP")
                If (Caption.ToLower.Contains("praksisprofil")) Then
                    Project = "CGM\" + Project
                End If
                Shell(Application.StartupPath + "\" + Project, AppWinStyle.NormalFocus, False)
            Else
                KillProcess("Dormelix_trigger")
                'Bruk klient-installasjonen som ikke kan karteleggers på klienten til å kjøre CGM-EPJ etterpå.
                Shell(Application.StartupPath + "\CGM\NOKklnt.exe", AppWinStyle.NormalFocus, False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Nothing is written to Dormelix.ini and the trigger is not stopped. With no Project, nothing
    ''' is launched.
    ''' </summary>
    Friend Sub ConfigureOP(ByVal server As Boolean)
        If server Then
            'Preconfiguration for servers or netcafe computers
        Else
            If Project.Trim <> "" Then
                Shell(Application.StartupPath + "\" + Project, AppWinStyle.NormalFocus, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any failure returns "", so callers treat a missing file the same as a missing key.
    ''' </summary>
    Function ReadIniFile(ByVal oIniFile As IniFile, ByVal strSection As String, ByVal strKey As String) As String
        Try
            Return oIniFile.GetString(strSection, strKey, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The result is not checked by any caller here.
    ''' </summary>
    Function WriteIniFile(ByVal oIniFile As IniFile, ByVal strSection As String, ByVal strKey As String, ByVal strValue As String) As Boolean
        Try
            oIniFile.WriteString(strSection, strKey, strValue)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The name is given without ".exe". Each process is waited for before the next, so every
    ''' instance that could be killed has exited before the client starts. A process that cannot be
    ''' killed is skipped.
    ''' </summary>
    Function KillProcess(ByVal ProcessName As String) As Boolean
        'Kill ALL instances of ProcessName processes
        KillProcess = False
        For Each p As System.Diagnostics.Process In System.Diagnostics.Process.GetProcessesByName(ProcessName)
            Try
                p.Kill()
                p.WaitForExit()
                KillProcess = KillProcess + 1
            Catch ex As Exception

            End Try


        Next
    End Function

    ''' <summary>
    ''' The colon is tried first, then the backslash. A separator at position 0 is ignored, so
    ''' "\\srv\x" comes back whole. "SRV01:C:\db\x.gdb" gives "SRV01".
    ''' </summary>
    Function GetMachineName(ByVal ServerName As String) As String
        Dim pos As Integer = ServerName.IndexOf(":")
        If pos = -1 Then pos = ServerName.IndexOf("\")
        If pos > 0 Then
            Return (ServerName.Substring(0, pos).Trim())
        Else
            Return (ServerName.Trim)
        End If
    End Function

    Public Function RemoveTrailingBackslash(ByVal strInput As String) As String
        ' The test trims the input but the cut does not, and only the last backslash goes.
        ' "C:\Data\ " becomes "C:\Data", and "C:\Data\\" becomes "C:\Data\".
        If strInput.Trim.EndsWith("\") Then strInput = strInput.Substring(0, strInput.LastIndexOf("\"))
        Return (strInput)
    End Function

End Module
