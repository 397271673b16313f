Imports System.IO
Imports Xunit

''' <summary>
''' Each test runs in a fresh Sandbox: the current folder is its root, where AppConfig.ini is
''' written, and WINDIR is its win folder, which holds Dormelix.ini.
''' </summary>
Public Class SetupJobTests

    ' Job 1: AppConfig.ini names the record system; Main runs its Configure routine in client mode,
    ' fills in the missing Dormelix.ini keys from the record system's own configuration file (found
    ' through a shortcut) and starts the client program.
    <Fact>
    Public Sub Main_WithAppConfigNamingID_WritesIDserverKeysAndStartsClient()
        Using box As New Sandbox()
            Dim cfgDir As String = Path.Combine(box.Root, "Plenario")
            Directory.CreateDirectory(cfgDir)
            ' The two tags sit at different indents, and both values must be read.
            File.WriteAllText(Path.Combine(cfgDir, "clientinstall.config"),
                "<config>" & vbCrLf & "<SQLserver>SRV01\PLENARIO</SQLserver>" & vbCrLf & "    <Database>IDDB</Database>" & vbCrLf & "</config>")
            ' The shortcut's target is written Windows-style, and the config file is looked for in
            ' that target's folder.
            box.AddShortcut(cfgDir.Replace("/", "\") & "\Plenario.exe")
            File.WriteAllText("AppConfig.ini", "EPRsystem=ID" & vbCrLf & "Caption=Oppsett" & vbCrLf)
            ' AddProgram puts a script in the program's folder that touches the returned mark file
            ' when it is started.
            Dim started As String = box.AddProgram("Plenario\NOKklnt.exe")

            Setup.StartUp.Main()

            Dim ini As New IniFile("Dormelix.ini")
            Assert.Equal("SRV01\PLENARIO", ini.GetString("IDserver", "SQLserverName", ""))
            Assert.Equal("IDDB", ini.GetString("IDserver", "DatabaseName", ""))
            ' ServerDir is built from the host part of SQLserverName: "SRV01\PLENARIO" gives
            ' SRV01, hence \\SRV01\DormelixData.
            Assert.Equal("\\SRV01\DormelixData", ini.GetString("IDserver", "ServerDir", ""))
            ' WaitFor polls for the mark for about five seconds, since the client runs as a
            ' separate process.
            Assert.True(Sandbox.WaitFor(started))
            Assert.Empty(box.Messages)
        End Using
    End Sub

    ' Job 2: the menu. Fortsett with no system chosen says so and stays; choosing server warns;
    ' a chosen system runs its routine and closes the menu.
    <Fact>
    Public Sub SetupMenu_ChooseSystemAndContinue_ConfiguresAndCloses()
        Using box As New Sandbox()
            ' Only the server name and database are given; ServerDir must be added from the name
            ' with its non-ASCII letters kept.
            File.WriteAllText(box.DormelixIni, "[W3server]" & vbLf & "SQLserverName=LEGEKONTOR-ÅS" & vbLf & "DatabaseName=W3DB" & vbLf)
            Dim started As String = box.AddProgram("CGM\NOKklnt.exe")
            Dim menu As New Setup.SetupMenu()
            menu.Show()
            ' Lets the shown form handle its pending messages before buttons are clicked.
            Application.DoEvents()

            ' Fortsett with no system chosen must only warn and leave the menu open.
            menu.Button1.PerformClick()
            Assert.Contains("Du må velge journalsystem før du fortsetter", box.Messages)
            Assert.True(menu.Visible)

            ' Picking the server option must show a second message; the client option is then
            ' chosen.
            menu.Option2.Checked = True
            Assert.Equal(2, box.Messages.Count)
            menu.Option1.Checked = True

            menu.btnW3.PerformClick()
            ' The chosen system is marked by bold button text.
            Assert.True(menu.btnW3.Font.Bold)
            menu.Button1.PerformClick()

            ' A menu that is either disposed or hidden counts as closed.
            Assert.True(menu.IsDisposed OrElse Not menu.Visible)
            Assert.Equal("\\LEGEKONTOR-ÅS\DormelixData", New IniFile("Dormelix.ini").GetString("W3server", "ServerDir", ""))
            Assert.True(Sandbox.WaitFor(started))
        End Using
    End Sub

    ' Job 3: System X falls back to daddress.ini beside the shortcut's target; Winmed 2 reads Winmed.ini.
    <Fact>
    Public Sub ConfigureSXAndW2_ReadTheRecordSystemsOwnFiles()
        Using box As New Sandbox()
            Dim sxDir As String = Path.Combine(box.Root, "SystemX")
            Directory.CreateDirectory(sxDir)
            ' The value is host, colon, database path: DBFil keeps it whole, while ServerDir takes
            ' "sxsrv" before the colon, giving \\sxsrv\DormelixData.
            File.WriteAllText(Path.Combine(sxDir, "daddress.ini"), "[fs.gdbAddresse]" & vbCrLf & "text=sxsrv:C:\db\sx.gdb" & vbCrLf)
            box.AddShortcut(sxDir.Replace("/", "\") & "\SystemX.exe")
            ' The trailing space after the folder must be trimmed from the stored ServerDir.
            File.WriteAllText(Path.Combine(box.WinDir, "Winmed.ini"), "[SysInfo]" & vbCrLf & "Data=D:\Legedata " & vbCrLf)
            Dim sxStarted As String = box.AddProgram("SystemX\NOKklnt.exe")
            Dim w2Started As String = box.AddProgram("Winmed\NOKserv.exe")

            ' The argument chooses client (False, which starts NOKklnt) or server (True, which
            ' starts NOKserv).
            Setup.StartUp.ConfigureSX(False)
            Setup.StartUp.ConfigureW2(True)
            Assert.True(Sandbox.WaitFor(sxStarted) AndAlso Sandbox.WaitFor(w2Started))

            Dim ini As New IniFile("Dormelix.ini")
            Assert.Equal("sxsrv:C:\db\sx.gdb", ini.GetString("SXserver", "DBFil", ""))
            Assert.Equal("\\sxsrv\DormelixData", ini.GetString("SXserver", "ServerDir", ""))
            Assert.Equal("D:\Legedata", ini.GetString("WMserver", "ServerDir", ""))
        End Using
    End Sub

    ' ProfdocVision: the values of Pvision.ini are always written for a client.
    <Fact>
    Public Sub ConfigurePV_Client_WritesAliasAndFolderFromPvisionIni()
        Using box As New Sandbox()
            ' AppDir ends in a backslash, and the check only needs the stored folder to start with
            ' it, so keeping or dropping the trailing backslash both pass.
            File.WriteAllText(Path.Combine(box.WinDir, "Pvision.ini"), "[ProfdocVision]" & vbCrLf & "DatabaseAlias=PVDB" & vbCrLf & "AppDir=\\pvsrv\Vision\" & vbCrLf)
            Dim started As String = box.AddProgram("Vision\NOKklnt.exe")

            Setup.StartUp.ConfigurePV(False)
            Assert.True(Sandbox.WaitFor(started))

            Dim ini As New IniFile("Dormelix.ini")
            Assert.Equal("PVDB", ini.GetString("PVserver", "DatabaseAlias", ""))
            Assert.StartsWith("\\pvsrv\Vision", ini.GetString("PVserver", "ServerDir", ""))
        End Using
    End Sub
End Class

''' <summary>
''' Rule tests of the ini reader and writer, AppConfig parsing and the config-file lookup.
''' </summary>
Public Class SetupRuleTests

    <Fact>
    Public Sub IniFile_ThroughTheStandIn_MatchesAnyCaseKeepsOtherKeysAndGivesDefaults()
        Using box As New Sandbox()
            ' A comment line, spaces around "=" and an upper-case key that the lookups below must
            ' still match.
            File.WriteAllText(box.DormelixIni, "; comment" & vbCrLf & "[SXserver]" & vbCrLf & "DBFIL = a.gdb" & vbCrLf & "[Other]" & vbCrLf & "x=1" & vbCrLf)
            ' A file name in another case than on disk must still open the file.
            Dim ini As New IniFile("dormelix.INI")
            Assert.Equal("a.gdb", ini.GetString("sxserver", "DbFil", "d"))
            Assert.Equal("d", ini.GetString("SXserver", "Missing", "d"))
            ' Writes replace the existing key whatever its case, add a new section and leave the
            ' other sections alone.
            ini.WriteString("sxSERVER", "dbfil", "b.gdb")
            ini.WriteString("New", "Key", "v")
            Assert.Equal("b.gdb", ini.GetString("SXserver", "DBFil", ""))
            Assert.Equal("1", ini.GetString("Other", "x", ""))
            Assert.Equal("v", ini.GetString("NEW", "KEY", ""))
            ' An empty file name or a missing folder gives the default instead of failing.
            Assert.Equal("", New IniFile("").GetString("A", "B", ""))
            Assert.Equal("", New IniFile(Path.Combine(box.Root, "none\missing.ini")).GetString("A", "B", ""))
            ' the modules' own Declare reads the same file
            Assert.Equal("v", Setup.StartUp.ReadIniFile(New IniFile(box.DormelixIni.Replace("/", "\")), "new", "key"))
        End Using
    End Sub

    <Fact>
    Public Sub IniFile_CryptUndoesItselfAndHexRoundTrips()
        ' Crypt with the same key undoes itself, and the non-ASCII letters check that the text
        ' survives both passes and the hex round trip.
        Dim secret As String = IniFile.Crypt("bruker:ø", "nøkkel")
        Assert.NotEqual("bruker:ø", secret)
        Assert.Equal("bruker:ø", IniFile.Crypt(IniFile.DeHex(IniFile.HexString(secret)), "nøkkel"))
    End Sub

    <Fact>
    Public Sub AppConfig_KeepsTheTextBetweenTheFirstAndSecondEqualsAndMatchesKeysInAnyCase()
        Using box As New Sandbox()
            ' "eprSYSTEM=XX=extra" yields XX, because the key matches in any case and the value
            ' stops at the second "="; the line without "=" is skipped.
            File.WriteAllText("AppConfig.ini", "eprSYSTEM=XX=extra" & vbCrLf & "MyProject=run.exe" & vbCrLf & "noequals" & vbCrLf)
            Setup.StartUp.Main()
            Assert.Equal("XX", Setup.StartUp.EPRsystem)
            Assert.Equal("run.exe", Setup.StartUp.Project)
            ' With the unknown system XX, Main writes no Dormelix.ini.
            Assert.False(File.Exists(box.DormelixIni))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurationFile_FoundThroughShortcutTarget_AndTagValueReadAtAnyIndent()
        Using box As New Sandbox()
            Dim dir As String = Path.Combine(box.Root, "App")
            Directory.CreateDirectory(dir)
            ' One tag starts its line and one is indented; the lookup of "databasename" shows that
            ' tag names match in any case.
            File.WriteAllText(Path.Combine(dir, "WinMedSettings.xml"), "<DataSource>srv</DataSource>" & vbCrLf & "      <DatabaseName>db1</DatabaseName>")
            box.AddShortcut(dir.Replace("/", "\") & "\App.exe")
            ' The file is found beside a desktop shortcut's target and returned as a Windows-style
            ' path.
            Dim found As String = Setup.clsConfigFunctions.GetConfigurationFilePathFromShortcut("WinMedSettings.xml")
            Assert.Equal(dir.Replace("/", "\") & "\WinMedSettings.xml", found)
            Assert.Equal("srv", Setup.clsConfigFunctions.GetXMLConfigurationSetting("DataSource", found))
            Assert.Equal("db1", Setup.clsConfigFunctions.GetXMLConfigurationSetting("databasename", found))
            ' A file that sits beside no shortcut target gives "".
            Assert.Equal("", Setup.clsConfigFunctions.GetConfigurationFilePathFromShortcut("nothere.cfg"))
        End Using
    End Sub
End Class
