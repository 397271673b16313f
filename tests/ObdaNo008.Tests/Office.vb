Imports System.IO
Imports System.Xml.Linq
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Made-up office data: the office's settings in NOKL2skj.mdb, its doctors in the record system, and patients
''' with diagnoses, lab results, prescriptions (record system) and diabetes forms (tblPeldevioDiab).
''' </summary>
Friend Module Office

    ''' <summary>The office (SenterID 123, customer 123 = DatabaseName ID00123), doctors AB (HPR 1111111) and CD (HPR 2222222), HbA1c linked to group 1.</summary>
    Public Sub AddOffice(ByVal box As Sandbox)
        RunScript(box.Nokl2skj,
            "INSERT INTO tblSenterInfo (SenterID) VALUES ('123');" &
            "INSERT INTO tblVersjon (Versjon) VALUES ('7.1');" &
            "INSERT INTO tblValgGruppeLab (LabGruppe, ProveID) VALUES (1, 'HbA1c');" &
            "INSERT INTO tblLabtxt (ProveID, Navn) VALUES ('HbA1c', 'HbA1c'), ('U-ALB', 'U-Albumin');")
        RunScript(box.Infodoc,
            "INSERT INTO INFTYPE (InfTypeID, Beskrivelse) VALUES (1, 'Pasient');" &
            "INSERT INTO SYSINSTALLATION (SysInstallationID, CustomerNr) VALUES (1, 123);" &
            "INSERT INTO SYSINSTALLATIONSETTINGS (SysInstallation_Id, InstallationKey, InstallationValue) VALUES (1, 'DisplayName', 'Testlegene');" &
            "INSERT INTO REGKONTAKT (RegKontaktID, InfTypeID, Identifikasjon, EtterNavn, ForNavn, MellomNavn) VALUES (900, 2, '1111111', 'Lege', 'Anne', ''), (901, 2, '2222222', 'Doktor', 'Carl', '');" &
            "INSERT INTO SYSUSER (SysUserID, Signature, RegContact_ID, Flags) VALUES (10, 'AB', 900, 0), (11, 'CD', 901, 0);" &
            "INSERT INTO SYSSESSION (SysSessionId, User_Id) VALUES (10, 10), (11, 11);")
    End Sub

    ''' <summary>A patient in the record system, with AB as listed GP.</summary>
    Public Sub AddPatient(ByVal box As Sandbox, ByVal id As Integer, ByVal born As Date, ByVal pnr As String, ByVal sex As String)
        RunScript(box.Infodoc,
            "INSERT INTO REGKONTAKT (RegKontaktID, InfTypeID, EtterNavn, ForNavn, MellomNavn, FodtDato, PersonNummer, Kjonn) VALUES (@p0, 1, 'Pasient', 'Test', '', @p1, @p2, @p3);" &
            "INSERT INTO JOUKART (JouKartID, RegKontaktID, JourID, Lege) VALUES (@p0, @p0, @p0, 'AB'); INSERT INTO JOUKARTA (JouKartID, PAL) VALUES (@p0, 'AB');", id, born, pnr, sex)
    End Sub

    ''' <summary>A journal note of the patient at that time, written by the user (10 = AB, 11 = CD); returns its id.</summary>
    Private Function AddNote(ByVal box As Sandbox, ByVal id As Integer, ByVal at As Date, ByVal user As Integer) As Integer
        Dim n As Integer = CInt(Query(box.Infodoc, "SELECT COUNT(*) FROM JOUNOTAT")) + 1
        RunScript(box.Infodoc,
            "INSERT INTO JOUHEND (JouHendID, Jou_Id, HendDateTm) VALUES (@p0, @p1, @p2); INSERT INTO JOUNOTAT (JouNotatId, JouHend_Id, Jou_Id, Local_Id, System_Id, NotatDateTm) VALUES (@p0, @p0, @p1, @p0, 1, @p2);" &
            "INSERT INTO SYSEVENT (SysEventID, SysEventType, SysSession_Id) VALUES (@p0, 64, @p3); INSERT INTO SYSEVENTLINK (EventLocal_Id, EventSystem_Id, SysEvent_Id) VALUES (@p0, 1, @p0);", n, id, at, user)
        Return n
    End Function

    Public Sub AddDiagnosis(ByVal box As Sandbox, ByVal id As Integer, ByVal code As String, ByVal at As Date)
        RunScript(box.Infodoc, "INSERT INTO JOUDIAGNOSE (JouNotat_Id, VALUE) VALUES (@p0, @p1);", AddNote(box, id, at, 10), code)
    End Sub

    Public Sub AddLab(ByVal box As Sandbox, ByVal id As Integer, ByVal name As String, ByVal result As String, ByVal at As Date, ByVal user As Integer)
        RunScript(box.Infodoc, "INSERT INTO JOULABSAMPLE (JouNotat_Id, SampleName, DisplayName, Result) VALUES (@p0, @p1, @p1, @p2);", AddNote(box, id, at, user), name, result)
    End Sub

    Public Sub AddPrescription(ByVal box As Sandbox, ByVal id As Integer, ByVal atc As String, ByVal name As String, ByVal at As Date, ByVal user As Integer)
        RunScript(box.Infodoc, "INSERT INTO JOURPPRESCRIPTION (JouNotat_Id, ATC, Name, Paragraph, RpType) VALUES (@p0, @p1, @p2, '', 1);",
            AddNote(box, id, at, user), atc, name)
    End Sub

    ''' <summary>A diabetes form for the patient, made and last changed on that day.</summary>
    Public Sub AddForm(ByVal box As Sandbox, ByVal id As Integer, ByVal made As Date, ByVal consent As String, Optional ByVal changed As Object = Nothing)
        RunScript(box.Nokl2skj,
            "INSERT INTO tblPeldevioDiab (PasID, SkjemaLaget, SkjemaEndret, Samtykke, LegeSign, HPRnr, DiabType, ktrBT, ktrVekt) " &
            "VALUES (@p0, @p1, @p2, @p3, 'AB', '1111111', '2', '140/85#', '82,5');", id, made, If(changed, made), consent)
    End Sub

    ''' <summary>Clicks Send on the started form (the sandbox answers its message boxes).</summary>
    Public Sub Send(ByVal f As ObdaNo.frmFenlaLor)
        f.cmdSendDiabData.PerformClick()
    End Sub

    ''' <summary>The entries of the zip that the program made (opened with the program's own password), as XML documents.</summary>
    Public Function ReadZip(ByVal zipFile As String) As Dictionary(Of String, XDocument)
        Dim docs As New Dictionary(Of String, XDocument)
        Using z As New ZipFile(zipFile)
            z.Password = "ZIP_PASSWORD_PLACEHOLDER"
            For Each e As ZipEntry In z
                ' Read in the encoding the file declares (ISO-8859-1).
                docs(e.Name) = XDocument.Load(z.GetInputStream(e))
            Next
        End Using
        Return docs
    End Function

    Public Function Values(ByVal doc As XDocument, ByVal variable As String) As List(Of String)
        Return doc.Descendants("variabel").Where(Function(v) CStr(v.Attribute("navn")) = variable).Select(Function(v) CStr(v.Element("verdi"))).ToList()
    End Function
End Module
