Imports System.IO
Imports System.Xml.Linq
Imports ObdaNo
Imports Xunit

''' <summary>
''' Each test builds its own sandbox and disposes of it through Using. The send tests also start an
''' SftpServer and append its [SFTP] section to the sandbox's Dormelix.ini before the form is
''' started.
''' </summary>
Public Class SenderJobTests

    ' Job 1: the start reads Dormelix.ini [IDserver], finds the folders and the record system, and shows last year.
    <Fact>
    Public Sub Start_ReadsIniAndShowsLastYearReadyToSendOverHelsenett()
        Using box As New Sandbox()
            Dim f As frmFenlaLor = box.StartForm()
            ' The default period is the whole of box.Y, shown as dd.MM.yyyy from the first of
            ' January to the last of December.
            Assert.Equal("01.01." & box.Y, f.lblFraDato.Text)
            Assert.Equal("31.12." & box.Y, f.lblTilDato.Text)
            ' The program's folder is joined with backslashes; turning them into slashes makes it
            ' comparable with the form Path.Combine gives on this host.
            Assert.Equal(Path.Combine(box.Root, "Dormelix", "Data"), modFellesRappInnsend.DataBaseOmr.Replace("\", "/"))
            Assert.True(f.cmdSendDiabData.Enabled)
            Assert.Equal("Send via &Helsenett", f.cmdSendDiabData.Text)
            Assert.Contains("INFODOC PLENARIO", f.txtStatus.Text)
            ' Start must not show any message box.
            Assert.Empty(box.Messages)
        End Using
    End Sub

    ' A ServerDir that already ends in the Dormelix folder finds the same folders.
    <Fact>
    Public Sub Start_WithServerDirEndingInDormelix_FindsTheSameFolders()
        Using box As New Sandbox()
            Dim ini As String = Path.Combine(box.WinDir, "Dormelix.ini")
            ' Appending \Dormelix to ServerDir must give the same Data folder as before, so the
            ' Dormelix folder must not end up in the path twice.
            File.WriteAllText(ini, File.ReadAllText(ini).Replace("ServerDir=" & box.Root, "ServerDir=" & box.Root & "\Dormelix"))
            box.StartForm()
            Assert.Equal(Path.Combine(box.Root, "Dormelix", "Data"), modFellesRappInnsend.DataBaseOmr.Replace("\", "/"))
        End Using
    End Sub

    ' Job 2: send over Helsenett: the five XML files, zipped with the password, put on the SFTP server; the send
    ' date is recorded, a copy kept in Data\Lager and the working files removed.
    <Fact>
    Public Sub SendOverHelsenett_PutsZipWithFiveXmlFilesOnServerAndRecordsTheSend()
        Using box As New Sandbox(), server As New SftpServer()
            File.AppendAllText(Path.Combine(box.WinDir, "Dormelix.ini"), server.IniSection())
            AddOffice(box)
            ' A practice name holding "&" checks that the name comes through XML escaping whole.
            RunScript(box.Infodoc, "UPDATE SYSINSTALLATIONSETTINGS SET InstallationValue = 'Lege & Co'")
            AddPatient(box, 1, #3/14/1960#, "12345", "M")
            AddDiagnosis(box, 1, "T90", New Date(box.Y, 5, 10, 10, 0, 0))
            AddForm(box, 1, New Date(box.Y, 6, 2), "ja")
            Dim f As frmFenlaLor = box.StartForm()

            Send(f)

            ' The expected name is Diab_, then today's date as yyyyMMdd, then _123, looked for in
            ' the server's diabetes folder.
            Dim zipName As String = "Diab_" & Now.ToString("yyyyMMdd") & "_123.zip"
            Dim zipFile As String = Path.Combine(server.Folder, "diabetes", zipName)
            ' On failure, the caught message boxes joined by " | " become the assertion message,
            ' which shows why no upload happened.
            Assert.True(File.Exists(zipFile), String.Join(" | ", box.Messages))
            Dim docs = ReadZip(zipFile)
            ' Sorting the entry names makes the check independent of their order inside the zip.
            Assert.Equal({"XMLDA_.xml", "XMLDD_.xml", "XMLDF_.xml", "XMLDK_.xml", "XMLDL_.xml"}, docs.Keys.OrderBy(Function(k) k).ToArray())
            ' pasientid is the birth date as ddMMyy followed by the number given to AddPatient, so
            ' the patient added above gives "140360" then "12345".
            Assert.Equal("140360" & "12345", CStr(docs("XMLDK_.xml").Descendants("konsultasjon").Single().Attribute("pasientid")))
            Assert.StartsWith("Lege & Co,", CStr(docs("XMLDK_.xml").Root.Attribute("praksisnavn")))
            Assert.Single(docs("XMLDD_.xml").Descendants("kjønn"))
            ' Only the date part of the recorded send is compared with today.
            Assert.Equal(Now.Date, CDate(Query(box.Nokl2skj, "SELECT DatoRapp FROM tblAarsRapp")).Date)
            Assert.True(File.Exists(Path.Combine(box.DataDir, "Lager", zipName)))
            ' No XMLD* working file may stay in the Data folder, and neither may the MDR_.mdb
            ' checked next.
            Assert.Empty(Directory.GetFiles(box.DataDir, "XMLD*"))
            Assert.False(File.Exists(Path.Combine(box.DataDir, "MDR_.mdb")))
            Assert.Contains("Den krypterte filen er sendt til VALNEVIK.", f.lblStatus.Text)
        End Using
    End Sub

    ' Job 3: write to a memory stick: with no drive holding the marker file, the program's own message.
    <Fact>
    Public Sub WriteToStick_WithoutAStick_SaysSoAndWritesNothing()
        Using box As New Sandbox()
            AddOffice(box)
            Dim f As frmFenlaLor = box.StartForm()
            ' Choosing the stick relabels the send button before anything is sent.
            f.RButPinne.Checked = True
            Assert.Equal("Skriv til &Minnepinne", f.cmdSendDiabData.Text)

            Send(f)

            ' The exact message text is required, and no Lager folder means no copy was kept.
            Assert.Contains("Finner ingen minnepinne å skrive filen til...", box.Messages)
            Assert.False(Directory.Exists(Path.Combine(box.DataDir, "Lager")))
        End Using
    End Sub

    ' Job 4: Shift+F11 turns on RoSa mode (2012-2014), Shift+Q after it test mode.
    <Fact>
    Public Sub ShiftF11ThenShiftQ_TurnOnRoSaAndTestMode()
        Using box As New Sandbox()
            Dim f As frmFenlaLor = box.StartForm()
            ' Shift+Q before Shift+F11 must leave test mode off.
            Sandbox.Invoke(f, "OnKeyDown", New KeyEventArgs(Keys.Q Or Keys.Shift))
            Assert.False(modFellesRappInnsend.TestMode)

            PressShift(f, Keys.F11)
            Assert.True(f.lblRoSa.Visible)
            ' In RoSa mode the period is fixed to 2012 through 2014, whatever box.Y is.
            Assert.Equal("01.01.2012", f.lblFraDato.Text)
            Assert.Equal("31.12.2014", f.lblTilDato.Text)
            PressShift(f, Keys.Q)
            Assert.True(modFellesRappInnsend.TestMode)
            Assert.True(f.lblTestMode.Visible)
        End Using
    End Sub

    ' RoSa mode sends the 2012-2014 period: only the forms made on 2014-12-31, whatever their consent, with the
    ' extra register fields, the extra patient list XMLDX_ and an RDiab_ zip.
    <Fact>
    Public Sub RoSaSend_SendsTheFixedPeriodWithExtraFieldsAndFile()
        Using box As New Sandbox(), server As New SftpServer()
            File.AppendAllText(Path.Combine(box.WinDir, "Dormelix.ini"), server.IniSection())
            AddOffice(box)
            AddPatient(box, 1, #3/14/1960#, "12345", "M")
            AddDiagnosis(box, 1, "T90", #5/10/2013 10:00:00 AM#)
            ' The form on the last day, with consent "nei", must be sent and the earlier form with
            ' "ja" must not, so exactly one konsultasjon is expected.
            AddForm(box, 1, #12/31/2014#, "nei")
            AddForm(box, 1, #5/5/2013#, "ja")
            ' This sets the extra field on every form row, yet only the sent form's single value
            ' should appear.
            RunScript(box.Nokl2skj, "UPDATE tblPeldevioDiab SET NDV_HENV_ENDO = 'ja'")
            RunScript(box.Infodoc, "UPDATE SYSINSTALLATIONSETTINGS SET InstallationValue = 'Lege & Co'")
            Dim f As frmFenlaLor = box.StartForm()
            PressShift(f, Keys.F11)

            Send(f)

            ' In RoSa mode the zip name starts with RDiab_ instead of Diab_.
            Dim docs = ReadZip(Path.Combine(server.Folder, "diabetes", "RDiab_" & Now.ToString("yyyyMMdd") & "_123.zip"))
            Assert.Equal({"XMLDA_.xml", "XMLDD_.xml", "XMLDF_.xml", "XMLDK_.xml", "XMLDL_.xml", "XMLDX_.xml"}, docs.Keys.OrderBy(Function(k) k).ToArray())
            Dim form As XElement = docs("XMLDK_.xml").Descendants("konsultasjon").Single()
            Assert.Equal("2014-12-31", CStr(form.Attribute("konsultasjonsdato")))
            Assert.Equal({"nei"}, Values(docs("XMLDK_.xml"), "M_SAMTYKKESTATUS"))
            Assert.Equal({"ja"}, Values(docs("XMLDK_.xml"), "NDV_HENV_ENDO"))
            Assert.Equal("MEDIATA", CStr(docs("XMLDX_.xml").Root.Attribute("applikasjon")))
            ' Both forms belong to one patient, so one pasient element is expected.
            Assert.Single(docs("XMLDD_.xml").Descendants("pasient"))
        End Using
    End Sub

    ' A second send in the same year asks first; any answer but Yes stops before anything is built or sent.
    <Fact>
    Public Sub SecondSendInTheSameYear_WarnsAndStopsUnlessYes()
        Using box As New Sandbox()
            AddOffice(box)
            ' A send already recorded three days ago for the current year makes the next send a
            ' second one.
            RunScript(box.Nokl2skj, "INSERT INTO tblAarsRapp (GjeldendeAar, DatoRapp) VALUES (@p0, @p1)", CStr(Now.Year), Now.Date.AddDays(-3))
            Dim f As frmFenlaLor = box.StartForm()
            ' The warning box is answered No, which must stop the send.
            box.Answer = DialogResult.No

            Send(f)

            ' Only the warning was shown, and its text carries the earlier send date as
            ' dd.MM.yyyy.
            Assert.Equal(1, box.Messages.Count)
            Assert.Contains("er tatt ut " & Now.Date.AddDays(-3).ToString("dd.MM.yyyy"), box.Messages(0))
            ' Neither the MDR_.mdb is built nor a new tblAarsRapp row recorded.
            Assert.False(File.Exists(Path.Combine(box.DataDir, "MDR_.mdb")))
            Assert.Equal(1L, Query(box.Nokl2skj, "SELECT COUNT(*) FROM tblAarsRapp"))
        End Using
    End Sub

    ''' <summary>
    ''' Sends two key-downs, the Shift key on its own and then the key with the Shift modifier, the
    ''' way a real Shift press arrives; the RoSa and test-mode switches are driven through this
    ''' pair.
    ''' </summary>
    Friend Shared Sub PressShift(ByVal f As Form, ByVal key As Keys)
        Sandbox.Invoke(f, "OnKeyDown", New KeyEventArgs(Keys.ShiftKey Or Keys.Shift))
        Sandbox.Invoke(f, "OnKeyDown", New KeyEventArgs(key Or Keys.Shift))
    End Sub
End Class
