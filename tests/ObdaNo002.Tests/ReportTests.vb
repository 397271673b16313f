Imports System.IO
Imports ObdaNo
Imports Xunit

''' <summary>The report viewer's jobs, each done through the main form as a user does it.</summary>
Public Class ReportTests

    ''' <summary>
    ''' Read once for the class, so every expected date below comes from the same day that Practice
    ''' uses to date its records.
    ''' </summary>
    Private Shared ReadOnly Today As Date = Date.Today

    ''' <summary>Two doctors and three patients: Ola (ABC's, T90, an open form), Kari (ABC's, E11, a locked form)
    ''' and Per (XYZ's, T90, no form), plus Lise, whose diagnosis is older than the period.</summary>
    Private Shared Sub Practice(ByVal o As Office)
        ' Users 1 and 12 are the two doctors; the second argument of Patient is the patient's
        ' doctor, and the last argument of Diagnosis is the doctor who made it.
        o.User(1, "ABC") : o.User(12, "XYZ")
        o.Patient(1, 1, "Nordmann", "Ola", #6/15/1950#, "M", "ABC")
        o.Patient(2, 1, "Hansen", "Kari", #2/1/1960#, "F", "ABC")
        o.Patient(3, 12, "Berg", "Per", #1/1/1970#, "M", "XYZ")
        o.Patient(4, 1, "Lie", "Lise", #3/3/1980#, "F", "ABC")
        o.Diagnosis(1, Today.AddMonths(-10), "T90", 1)
        o.Diagnosis(2, Today.AddMonths(-12), "E11.9", 1)
        o.Diagnosis(3, Today.AddMonths(-8), "T90", 12)
        ' Three years back lies outside the two-year period that Start proposes, so Lise never
        ' appears in report 1.
        o.Diagnosis(4, Today.AddYears(-3), "T90", 1)
        o.Form(1, Today.AddMonths(-9), "ABC", fields:={"Samtykke=ja", "DiabType=2"})
        ' Kari's form is locked and has the consent "nei", against Ola's open form with "ja";
        ' report 1 shows both values.
        o.Form(2, Today.AddMonths(-7), "ABC_m", locked:=True, fields:={"Samtykke=nei", "DiabType=1"})
    End Sub

    ''' <summary>
    ''' Formats a date as year.month.day with month and day zero-padded, the way the grids print
    ''' dates.
    ''' </summary>
    Private Shared Function D(ByVal day As Date) As String
        Return day.ToString("yyyy.MM.dd")
    End Function

    <Fact>
    Public Sub Start_ReadsSystemXSettingsAndProposesTheLastTwoYears()
        Using o As New Office()
            Dim f As frmObdaNo = o.Start()
            ' The proposed period runs from two years back plus one day up to today, both ends
            ' included.
            Dim from As Date = Today.AddYears(-2).AddDays(1)
            ' Day and month are joined as plain integers, so the 5th day of March shows as "5.3."
            ' and then the year, with no zero padding.
            Assert.Equal(from.Day & "." & from.Month & "." & from.Year, f.txtFraDatoR.Text)
            Assert.Equal(Today.Day & "." & Today.Month & "." & Today.Year, f.txtTilDatoR.Text)
            ' Both paths are built from the sandbox root: the Interbase address joins it with "/",
            ' the form file with "\".
            Assert.Equal(o.Root & "/sx/SX.gdb", modFellesRappInnsend.InterbaseAdr)
            Assert.Equal(o.Root & "\Dormelix\Data\NOKL2skj.mdb", modFellesRappInnsend.SkjemaFil)
            Assert.Equal("Versjon basert på SYSTEM X journalsystem", f.txtStatus.Text)
            Assert.NotNull(f.imaLogo.Image)
            Assert.Empty(o.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub SignatureBox_ChoosesAllDoctorsOneDoctorOrOneDoctorsForms()
        Using o As New Office()
            Dim f As frmObdaNo = o.Start()
            f.txtSign.Text = "*"
            ' A lone "*" leaves BrSign empty and sets Stjerne; the star is split off from any
            ' signature it follows, as the next two cases show.
            Assert.Equal({"", "*"}, {modFellesRappInnsend.BrSign, modFellesRappInnsend.Stjerne})
            f.txtSign.Text = "ABC"
            Assert.Equal({"ABC", ""}, {modFellesRappInnsend.BrSign, modFellesRappInnsend.Stjerne})
            f.txtSign.Text = "ABC*"
            Assert.Equal({"ABC", "*"}, {modFellesRappInnsend.BrSign, modFellesRappInnsend.Stjerne})
        End Using
    End Sub

    <Fact>
    Public Sub SignatureBox_RefusesTooLongAndUnknownSignatures()
        Using o As New Office()
            Practice(o)
            Dim f As frmObdaNo = o.Start()
            ' "abcdef" is six characters, one over the limit of five that includes the star. The
            ' report returns Nothing, the message shows the signature in upper case, and the box
            ' is cleared.
            Assert.Null(o.Report(f, "abcdef", 1))
            Assert.Equal({"Signaturen ABCDEF er for lang! (Max 5 inkl. stjerne)"}, o.Messages)
            Assert.Equal("", f.txtSign.Text)
            o.Messages.Clear()
            Assert.Null(o.Report(f, "QQ", 1))
            Assert.Equal({"Finner ikke signaturen QQ" & vbCrLf & "i databasen. Tast OK og prøv igjen!"}, o.Messages)
            ' A refused signature leaves no MDR_ file for it in the common application data
            ' folder.
            Assert.False(File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dormelix", "MDR_QQ.mdb")))
        End Using
    End Sub

    <Fact>
    Public Sub Report1_ListsThePatientsWithADiabetesDiagnosisInThePeriod()
        Using o As New Office()
            Practice(o)
            ' Kari's form is external; an older form outside the period, read after it, does not undo that.
            RunScript(o.Nokl2skj, "UPDATE tblPeldevioDiab SET Ekstern = 1 WHERE PasID = '2'")
            ' This form is read after the external flag is set and lies outside the period, yet
            ' Kari keeps her "*** " mark.
            o.Form(2, Today.AddYears(-5), "ABC")
            Dim g As frmSpread = o.Report(o.Start(), "*", 1)
            Assert.Equal("Nr.|Pasientnavn|Født|Kjønn|Alder|Samtykke|DiabType|Siste diagn|Siste skjema|Fastlege",
                         String.Join("|", Enumerable.Range(1, 10).Select(Function(c) Office.Cell(g, c, 1))))
            Dim diagOla As Date = Today.AddMonths(-10)
            ' Ola's age at his diagnosis is counted in whole years, one less when the diagnosis
            ' falls before his birthday (15 June) in that year.
            Dim ageOla As Integer = diagOla.Year - 1950 - If(diagOla < New Date(diagOla.Year, 6, 15), 1, 0)
            ' Kari's age is whole months from birth to diagnosis, divided by 12 with integer
            ' division.
            Dim ageKari As Integer = CInt(DateDiff(DateInterval.Month, #2/1/1960#, Today.AddMonths(-12))) \ 12
            ' Rows are sorted by name. The external patient gets "*** ", sex F shows as K, and Per
            ' has no form, so his consent, type and form columns are empty. Kari's locked form
            ' shows one day after the date it was given.
            Assert.Equal({
                "1|BERG, PER|1970.01.01|M|" & (CInt(DateDiff(DateInterval.Month, #1/1/1970#, Today.AddMonths(-8))) \ 12) & " år|||" & D(Today.AddMonths(-8)) & "||XYZ",
                "2|*** HANSEN, KARI|1960.02.01|K|" & ageKari & " år|nei|1|" & D(Today.AddMonths(-12)) & "|" & D(Today.AddMonths(-7).AddDays(1)) & ". Låst|ABC",
                "3|NORDMANN, OLA|1950.06.15|M|" & ageOla & " år|ja|2|" & D(Today.AddMonths(-10)) & "|" & D(Today.AddMonths(-9)) & ". Åpent|ABC"},
                Office.Rows(g, 10))
            ' The finished status is written to the main form's default instance, not to the grid
            ' window.
            Assert.Equal("Kjøringen er ferdig", frmObdaNo.DefInstance.txtStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Report2_ShowsEveryFormVariableAndLabValue_NewestOrAllForms()
        Using o As New Office()
            Practice(o)
            o.LabGroup(1, 101, "HbA1c") : o.LabGroup(6, 106, "Kreatinin")
            ' The HbA1c entered as "7,0" shows as 53 in the grid.
            o.Lab(2, 101, "7,0", Today.AddMonths(-7))
            o.Lab(2, 106, "88", Today.AddMonths(-7))
            ' The text after "#" in KtrVekt is a date; the Vekt column expects only the 60 before
            ' it.
            o.Form(2, Today.AddMonths(-2), "ABC", fields:={"Hoyde=165", "KtrVekt=60#" & Today.AddMonths(-2).ToString("dd.MM.yyyy")})
            Dim g As frmSpread = o.Report(o.Start(), "*", 2)
            ' col gives a 1-based column for a header name, and 0 when the name is missing.
            Dim heads As List(Of String) = Enumerable.Range(1, 71).Select(Function(c) Office.Cell(g, c, 1)).ToList()
            Dim col = Function(name As String) heads.IndexOf(name) + 1
            ' Report 2 writes names in mixed case and in no fixed order, so they are sorted before
            ' comparing. Per has no form and gets no row.
            Assert.Equal({"Nordmann, Ola", "Hansen, Kari"}, Enumerable.Range(2, 2).Select(Function(r) Office.Cell(g, 1, r)).OrderByDescending(Function(s) s))
            Dim kari As Integer = If(Office.Cell(g, 1, 2) = "Hansen, Kari", 2, 3)
            ' Kari has forms at seven and two months back; the newest is the one shown first.
            Assert.Equal(D(Today.AddMonths(-2)), Office.Cell(g, col("Dato"), kari))
            Assert.Equal("165", Office.Cell(g, col("Høyde"), kari))
            Assert.Equal("60", Office.Cell(g, col("Vekt"), kari))
            Assert.Equal("53", Office.Cell(g, col("HbA1c"), kari).Trim())
            Assert.Equal(Today.AddMonths(-7).ToString("dd.MM.yyyy"), Office.Cell(g, col("HbA1c-dato"), kari))
            Dim age As Integer = CInt(DateDiff(DateInterval.Month, #2/1/1960#, Today)) \ 12
            ' The expected eGFR uses Kari's creatinine of 88 divided by 88.4, raised to -1.154,
            ' her age today raised to -0.203, and the factor 0.742 for women, rounded to a whole
            ' number.
            Assert.Equal(Format(175 * ((88 / 88.4) ^ -1.154) * (age ^ -0.203) * 0.742, "##0"), Office.Cell(g, col("eGFR"), kari))
            ' DataRowCnt counts the header row, so 3 means two patients.
            Assert.Equal(3, g.SpreadArk.DataRowCnt)

            g.KunSiste.PerformClick()
            ' The click opens a new grid window, which frmSpreadPeker now points to.
            Dim all As frmSpread = modValnevikRpt.frmSpreadPeker
            Assert.Equal("Vis Siste", all.KunSiste.Text)
            ' Header, Ola's single form and Kari's two forms make four rows.
            Assert.Equal(4, all.SpreadArk.DataRowCnt)
            ' Kari's forms are listed newest first.
            Assert.Equal({D(Today.AddMonths(-2)), D(Today.AddMonths(-7))},
                         Enumerable.Range(2, 3).Where(Function(r) Office.Cell(all, 1, r) = "Hansen, Kari").Select(Function(r) Office.Cell(all, col("Dato"), r)))
        End Using
    End Sub

    <Fact>
    Public Sub Report3_SumsUpProceduresAndTreatmentGoals()
        Using o As New Office()
            Practice(o)
            o.LabGroup(1, 101, "HbA1c")
            o.Lab(1, 101, "53", Today.AddMonths(-9))
            o.Lab(2, 101, "61", Today.AddMonths(-7))
            o.Form(1, Today.AddMonths(-1), "ABC", fields:={"KtrBT=140/80", "KtrRoyk=nei", "KtrOye=ja"})
            RunBT(o)
            Dim g As frmSpread = o.Report(o.Start(), "*", 3)
            ' n counts patients with a filled-in form: Ola and Kari, not Per.
            Assert.Equal("Prosentandel (n=2)*", Office.Cell(g, 3, 1))
            ' Both patients have an HbA1c, so 2 and 100 %, with the average (53 + 61) / 2 = 57.
            Assert.Equal({"Måling av HbA1c", "2", "100", "57"}, Row(g, 2))
            ' Systolic values 140 from Ola and 130 from RunBT average to 135.
            Assert.Equal({"Måling av systolisk blodtrykk", "2", "100", "135"}, Row(g, 3))
            Assert.Equal({"Måling av diastolisk blodtrykk", "2", "100", "80"}, Row(g, 4))
            ' KtrRoyk=nei is expected to count 0 for smoking habits, so the average column is not
            ' checked.
            Assert.Equal({"Røykevaner angitt", "0", "0"}, Row(g, 11).Take(3))
            ' Only Ola's form has the eye exam, so 1 of 2 is 50 %.
            Assert.Equal({"Undersøkelse av øyebunn", "1", "50"}, Row(g, 14).Take(3))
            Assert.Equal("*n=antall pasienter der diabetesskjemaet er utfylt", Office.Cell(g, 1, 15).Trim())
        End Using
    End Sub

    ''' <summary>
    ''' Gives Kari a form three months back with the blood pressure 130/80, followed by "#" and its
    ''' measuring date.
    ''' </summary>
    Private Shared Sub RunBT(ByVal o As Office)
        o.Form(2, Today.AddMonths(-3), "ABC", fields:={"KtrBT=130/80#" & Today.AddMonths(-3).ToString("dd.MM.yyyy")})
    End Sub

    ''' <summary>
    ''' The first four cells of a summary row, trimmed of padding.
    ''' </summary>
    Private Shared Function Row(ByVal g As frmSpread, ByVal r As Integer) As String()
        Return Enumerable.Range(1, 4).Select(Function(c) Office.Cell(g, c, r).Trim()).ToArray()
    End Function

    <Fact>
    Public Sub GridWindow_SortsByAColumnHeader_Prints_ExportsAndCloses()
        Using o As New Office()
            Practice(o)
            Dim g As frmSpread = o.Report(o.Start(), "*", 1)
            ' The grid control is read as the DataGridView that SpreadArk holds as its first
            ' child.
            Dim grid As DataGridView = CType(g.SpreadArk.Controls(0), DataGridView)
            ' A click on the header of "Siste skjema" sorts by it, a second click the other way.
            grid.CurrentCell = grid(8, 0)
            ' The click event is 1-based (column 9, row 1 is the "Siste skjema" header), while the
            ' grid index 8 is 0-based.
            Office.Invoke(g, "SpreadArk_ClickEvent", g.SpreadArk, New AxFPSpread._DSpreadEvents_ClickEvent(9, 1))
            ' Ascending by last form: Per has none, then Ola at nine months back, then Kari at
            ' about seven.
            Assert.Equal({"BERG, PER", "NORDMANN, OLA", "HANSEN, KARI"}, Enumerable.Range(2, 3).Select(Function(r) Office.Cell(g, 2, r)))
            Office.Invoke(g, "SpreadArk_ClickEvent", g.SpreadArk, New AxFPSpread._DSpreadEvents_ClickEvent(9, 1))
            Assert.Equal({"HANSEN, KARI", "NORDMANN, OLA", "BERG, PER"}, Enumerable.Range(2, 3).Select(Function(r) Office.Cell(g, 2, r)))

            ' Print, OK in the printer dialog: the page lists the patients in the grid's order, with the page footer.
            Dim since As DateTime = DateTime.UtcNow
            ' ClickOK answers the printer dialog. It is cleared afterwards so that later dialogs
            ' are not answered by it.
            o.OnDialog = AddressOf ClickOK
            g.cmdPrint.PerformClick()
            o.OnDialog = Nothing
            Assert.Empty(o.Messages)
            Dim page As String = PdfText(Printed(since, Function(pdf) PdfText(pdf).Contains("NORDMANN, OLA")))
            ' The printed page follows the grid's current descending order and ends with the
            ' one-page footer.
            Assert.Matches("HANSEN, KARI .*NORDMANN, OLA .*BERG, PER .*VALNEVIK Diabetesrapport Side 1 av 1", page)

            ' SendTilExcel takes the folder and file name from these module fields.
            modValnevikRpt.strExcelPath = o.Root
            modValnevikRpt.strExcelNavn = "diabetesliste"
            modValnevikRpt.SendTilExcel(g.SpreadArk)
            Dim file As String = Path.Combine(o.Root, "diabetesliste.xls")
            Assert.Equal({"Eksport til " & o.Root & "\diabetesliste.xls gikk bra."}, o.Messages)
            Using s As New FileStream(file, FileMode.Open)
                ' Row 0 is the header; the rows after it keep the grid's sorted order, Kari first
                ' and Per third.
                Dim sheet = New NPOI.HSSF.UserModel.HSSFWorkbook(s).GetSheetAt(0)
                Assert.Equal("Pasientnavn", sheet.GetRow(0).GetCell(1).StringCellValue)
                Assert.Equal("BERG, PER", sheet.GetRow(3).GetCell(1).StringCellValue)
                Assert.Equal("HANSEN, KARI", sheet.GetRow(1).GetCell(1).StringCellValue)
            End Using

            g.cmdAvslutt.PerformClick()
            ' Closing the window clears frmSpreadPeker.
            Assert.Null(modValnevikRpt.frmSpreadPeker)
            Assert.True(g.IsDisposed OrElse Not g.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub WrongDates_AreRefusedWithTheProgramsMessage()
        Using o As New Office()
            Practice(o)
            Dim f As frmObdaNo = o.Start()
            ' The 31st of February does not exist, so the date is refused, its message is recorded
            ' and the box is cleared.
            f.txtFraDatoR.Text = "31.02.2024"
            Assert.Null(o.Report(f, "*", 1))
            Assert.Equal({"Klarer ikke å gjenkjenne 31.02.2024 som en dato. Formen 010112 eller 01.01.2012 vil virke."}, o.Messages)
            Assert.Equal("", f.txtFraDatoR.Text)
        End Using
    End Sub

End Class
