Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' One send over Helsenett of a made-up year, read back from the SFTP server: the rules the XML files rest on.
''' </summary>
Public Class SentYear
    Implements IDisposable

    Friend ReadOnly Box As New Sandbox()
    Private ReadOnly m_Server As New SftpServer()
    Public ReadOnly Docs As Dictionary(Of String, XDocument)
    Public ReadOnly Y As Integer = Now.Year - 1

    Public Sub New()
        Try
            File.AppendAllText(Path.Combine(Box.WinDir, "Dormelix.ini"), m_Server.IniSection())
            AddOffice(Box)
            ' 1: diabetic, form with consent, a lab by AB, a prescription by CD, and two prescriptions that must stay out.
            AddPatient(Box, 1, #3/14/1960#, "12345", "M")
            AddDiagnosis(Box, 1, "T90", New Date(Y, 5, 10, 10, 0, 0))
            AddForm(Box, 1, New Date(Y, 6, 2), "ja")
            AddLab(Box, 1, "HbA1c", "7,0", New Date(Y, 6, 1, 9, 30, 0), 10)
            AddPrescription(Box, 1, "A10BA02", "Metformin", New Date(Y, 8, 1, 11, 0, 0), 11)
            AddPrescription(Box, 1, "N02BE01", "Paracetamol", New Date(Y, 8, 1, 11, 0, 0), 11)
            AddPrescription(Box, 1, "A10BA02", "Metformin", New Date(Y + 1, 1, 1, 10, 0, 0), 11)
            ' 2: withdrawn from the register. 3: no diabetes diagnosis. 4: a child. 5: no consent.
            AddPatient(Box, 2, #7/1/1955#, "54321", "K")
            AddDiagnosis(Box, 2, "E11", New Date(Y, 3, 3, 8, 0, 0))
            AddForm(Box, 2, New Date(Y, 4, 4), "utmeldt")
            AddPatient(Box, 3, #1/1/1950#, "11111", "M")
            AddDiagnosis(Box, 3, "K86", New Date(Y, 3, 3, 8, 0, 0))
            AddPatient(Box, 4, New Date(Y - 9, 2, 2), "22222", "K")
            AddDiagnosis(Box, 4, "T90", New Date(Y, 3, 3, 8, 0, 0))
            AddForm(Box, 4, New Date(Y, 4, 4), "ja")
            AddPatient(Box, 5, #2/2/1970#, "33333", "M")
            AddDiagnosis(Box, 5, "T90", New Date(Y, 3, 3, 8, 0, 0))
            AddForm(Box, 5, New Date(Y, 4, 4), "nei")
            ' 6: diagnosed at midnight after the period. 7: on the last day, form never changed, a lab by CD.
            AddPatient(Box, 6, #6/6/1980#, "44444", "K")
            AddDiagnosis(Box, 6, "T90", New Date(Y + 1, 1, 1))
            AddPatient(Box, 7, #5/5/1965#, "55555", "K")
            AddDiagnosis(Box, 7, "T89", New Date(Y, 12, 31, 15, 0, 0))
            AddForm(Box, 7, New Date(Y, 12, 31), "ja", DBNull.Value)
            AddLab(Box, 7, "HbA1c", "48", New Date(Y, 12, 31, 10, 0, 0), 11)
            Send(Box.StartForm())
            Docs = ReadZip(Path.Combine(m_Server.Folder, "diabetes", "Diab_" & Now.ToString("yyyyMMdd") & "_123.zip"))
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Server.Dispose()
        Box.Dispose()
    End Sub
End Class

Public Class SentYearRuleTests
    Implements IClassFixture(Of SentYear)

    Private ReadOnly m_Year As SentYear
    Private ReadOnly Y As String

    Public Sub New(ByVal year As SentYear)
        m_Year = year
        Y = CStr(year.Y)
    End Sub

    Private Function Consultation(ByVal pasientid As String) As XElement
        Return m_Year.Docs("XMLDK_.xml").Descendants("konsultasjon").Single(Function(k) CStr(k.Attribute("pasientid")) = pasientid)
    End Function

    ' The patient list: diabetes diagnoses (T89, T90, E10-E14) dated in the period, its whole last day included and
    ' the midnight after it left out; birth as yyyy-MM, sex 1/2, the listed GP's HPR number, and whether a form exists.
    <Fact>
    Public Sub PatientList_HoldsThePeriodsDiabetesDiagnosesOnly()
        Dim pas = m_Year.Docs("XMLDD_.xml").Descendants("pasient").ToList()
        Assert.Equal({"1955-07", "1960-03", "1965-05", "1970-02", CStr(m_Year.Y - 9) & "-02"}, pas.Select(Function(p) CStr(p.Element("fødtårmåned"))).OrderBy(Function(s) s).ToArray())
        Dim first = pas.Single(Function(p) CStr(p.Element("fødtårmåned")) = "1960-03")
        Assert.Equal("1", CStr(first.Element("kjønn")))
        Assert.Equal("1111111", CStr(first.Element("helsepnr_fastlege")))
        Assert.Equal("true", CStr(first.Element("harskjema")))
    End Sub

    ' The forms: only adult patients with consent "ja" or "utmeldt"; a withdrawn patient's consultation holds its
    ' consent status alone.
    <Fact>
    Public Sub Consultations_FollowConsentAndAge()
        Dim ids = m_Year.Docs("XMLDK_.xml").Descendants("konsultasjon").Select(Function(k) CStr(k.Attribute("pasientid"))).ToArray()
        Assert.Equal({"01075554321", "05056555555", "14036012345"}, ids.OrderBy(Function(s) s).ToArray())
        Dim withdrawn = Consultation("01075554321")
        Assert.Equal({"M_SAMTYKKESTATUS"}, withdrawn.Elements("variabel").Select(Function(v) CStr(v.Attribute("navn"))).ToArray())
        Assert.Equal("utmeldt", CStr(withdrawn.Element("variabel").Element("verdi")))
    End Sub

    ' Dates as yyyy-MM-dd (the change date of the form; none when the form was never changed), blood pressure split
    ' at "/", HbA1c in percent given in mmol/mol, each lab with the HPR number of the one who signed it.
    <Fact>
    Public Sub Formats_DatesNumbersAndSigners()
        Dim k = Consultation("14036012345")
        Assert.Equal(Y & "-06-02", CStr(k.Attribute("konsultasjonsdato")))
        Assert.Equal("1111111", CStr(k.Attribute("helsepnr")))
        Assert.Equal({"140"}, Values(New XDocument(k), "SYSTOL_BT"))
        Assert.Equal({"85"}, Values(New XDocument(k), "DIASTOL_BT"))
        Assert.Equal("", CStr(Consultation("05056555555").Attribute("konsultasjonsdato")))
        Dim labs = m_Year.Docs("XMLDL_.xml").Descendants("labtest").ToList()
        Dim lab1 = labs.Single(Function(l) CStr(l.Attribute("pasientid")) = "14036012345")
        Assert.Equal("53", CStr(lab1.Element("variabel").Element("verdi")))
        Assert.Equal(Y & "-06-01", CStr(lab1.Element("variabel").Element("analysedato")))
        Assert.Equal("HBA1C", CStr(lab1.Element("variabel").Attribute("navn")))
        Assert.Equal("1111111", CStr(lab1.Attribute("helsepnr")))
        Dim lab7 = labs.Single(Function(l) CStr(l.Attribute("pasientid")) = "05056555555")
        Assert.Equal("2222222", CStr(lab7.Attribute("helsepnr")))
        Assert.Equal("48", CStr(lab7.Element("variabel").Element("verdi")))
    End Sub

    ' Prescriptions: the diabetes-related ATC codes prescribed within the period, up to its last day.
    <Fact>
    Public Sub Prescriptions_OnlyListedAtcCodesWithinThePeriod()
        Dim rx = m_Year.Docs("XMLDF_.xml").Descendants("variabel").ToList()
        Assert.Equal({"A10BA02"}, rx.Select(Function(v) CStr(v.Element("verdi"))).ToArray())
        Assert.Equal(Y & "-08-01", CStr(rx(0).Element("forskrdato")))
        Assert.Equal("14036012345", CStr(rx(0).Parent.Attribute("pasientid")))
        Assert.Equal({"HBA1C", "U-ALBUMIN"}, m_Year.Docs("XMLDA_.xml").Descendants("navn").Select(Function(n) CStr(n)).OrderBy(Function(s) s).ToArray())
    End Sub
End Class
