Imports ObdaNo
Imports Xunit

''' <summary>The rules the reports rest on: which patients and forms a signature and the period take in, the
''' summary's arithmetic, eGFR and the printed page count.</summary>
Public Class RuleTests

    Private Shared ReadOnly Today As Date = Date.Today

    ''' <summary>
    ''' Returns an empty array when the report was refused (Nothing); otherwise it reads the given
    ''' column from row 2 to DataRowCnt, since row 1 is the header.
    ''' </summary>
    Private Shared Function Names(ByVal g As frmSpread, ByVal col As Integer) As String()
        If g Is Nothing Then Return New String() {}
        ' Math.Max keeps the count at zero when the grid holds no rows, and the names are sorted
        ' so that order does not matter.
        Return Enumerable.Range(2, Math.Max(0, g.SpreadArk.DataRowCnt - 1)).Select(Function(r) Office.Cell(g, col, r)).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub ListPatients_AreTheDoctorsOwn_MatchedOnTheWholeDoctorId()
        Using o As New Office()
            o.User(1, "ABC") : o.User(12, "XYZ")
            o.Patient(1, 1, "Nordmann", "Ola", #6/15/1950#, "M")
            o.Patient(2, 12, "Berg", "Per", #1/1/1970#, "M")
            o.Patient(3, 12, "Dahl", "Siv", #1/1/1975#, "F")
            o.Diagnosis(1, Today.AddMonths(-3), "T90", 1)
            ' Per's T89 diagnosis is made by doctor 12, so XYZ's list takes him in through the
            ' diagnosis alone.
            o.Diagnosis(2, Today.AddMonths(-3), "T89", 12)
            ' Only forms: Ola's doctor is 1, which is a part of XYZ's id 12; Siv is XYZ's.
            o.Form(1, Today.AddMonths(-2), "ABC")
            o.Form(3, Today.AddMonths(-2), "ABC")
            Dim f As frmObdaNo = o.Start()
            ' Siv comes in through her form, since she is XYZ's own patient. Ola is left out,
            ' although his doctor id 1 appears inside 12.
            Assert.Equal({"BERG, PER", "DAHL, SIV"}, Names(o.Report(f, "XYZ", 1), 2))
            Assert.Equal({"NORDMANN, OLA"}, Names(o.Report(f, "ABC", 1), 2))
            ' With the star, the forms signed "ABC" count regardless of whose patient it is, which
            ' brings in Siv as well as Ola.
            Assert.Equal({"DAHL, SIV", "NORDMANN, OLA"}, Names(o.Report(f, "ABC*", 1), 2))
        End Using
    End Sub

    <Fact>
    Public Sub ListPatients_OfADoctorWhoseInitialsEndInDollar_AreFoundByTheInitialsWithoutIt()
        Using o As New Office()
            o.User(20, "DEF$")
            o.Patient(1, 20, "Nordmann", "Ola", #6/15/1950#, "M")
            o.Diagnosis(1, Today.AddMonths(-3), "T90", 20)
            ' The report for "DEF" finds the patients of the user whose initials are "DEF$".
            Assert.Equal({"NORDMANN, OLA"}, Names(o.Report(o.Start(), "DEF", 1), 2))
        End Using
    End Sub

    <Fact>
    Public Sub FormsTable_TakesThePeriod_AndTheSignaturesOwnListOrSignedForms()
        Using o As New Office()
            ' Doctor 1's INIT carries a "$"; ABC signs in as user 5.
            o.User(1, "$ABC") : o.User(5, "ABC") : o.User(12, "XYZ")
            o.Patient(1, 1, "Nordmann", "Ola", #6/15/1950#, "M")
            o.Patient(2, 12, "Berg", "Per", #1/1/1970#, "M")
            o.Patient(3, 12, "Dahl", "Siv", #1/1/1975#, "F")
            o.Form(1, Today.AddMonths(-2), "XYZ")
            o.Form(2, Today.AddMonths(-2), "ABC_m")
            ' Siv's form lies three years back, outside the period, so no signature brings her in.
            o.Form(3, Today.AddYears(-3), "ABC")
            Dim f As frmObdaNo = o.Start()
            ' "ABC" takes in doctor 1's own patients even though Ola's form is signed "XYZ".
            Assert.Equal({"Nordmann, Ola"}, Names(o.Report(f, "ABC", 2), 1))
            ' "ABC*" takes in forms signed "ABC_m", so only Per's form counts.
            Assert.Equal({"Berg, Per"}, Names(o.Report(f, "ABC*", 2), 1))
            Assert.Equal({"Berg, Per", "Nordmann, Ola"}, Names(o.Report(f, "*", 2), 1))
        End Using
    End Sub

    <Fact>
    Public Sub Summary_CountsEachPatientOnce_TakesTheNewestValue_AndShowsAnAverageOfZero()
        Using o As New Office()
            o.User(1, "ABC")
            o.LabGroup(4, 104, "Kolesterol") : o.LabGroup(1, 101, "HbA1c")
            For id As Integer = 1 To 3
                o.Patient(id, 1, "P" & id, "X", #1/1/1960#, "M")
            Next
            o.Form(1, Today.AddMonths(-6), "ABC", fields:={"KtrVekt=100"})
            o.Form(1, Today.AddMonths(-1), "ABC", fields:={"KtrVekt=90", "KtrFotpuls=nei"})
            o.Form(2, Today.AddMonths(-1), "ABC", fields:={"KtrVekt=61"})
            o.Form(3, Today.AddMonths(-1), "ABC")
            o.Lab(1, 104, "0", Today.AddMonths(-1))
            o.Lab(2, 101, "0", Today.AddMonths(-1))
            Dim g As frmSpread = o.Report(o.Start(), "*", 3)
            ' All three patients have a form in the period, so n=3.
            Assert.Equal("Prosentandel (n=3)*", Office.Cell(g, 3, 1))
            Dim row = Function(r As Integer) Enumerable.Range(1, 4).Select(Function(c) Office.Cell(g, c, r).Trim()).ToArray()
            ' Only patient 2 has an HbA1c: 1 of 3 is 33 %, and the average of 0 still shows as
            ' "0".
            Assert.Equal({"Måling av HbA1c", "1", "33", "0"}, row(2))
            ' The cholesterol average is printed with one decimal, so 0 becomes "0,0".
            Assert.Equal({"Måling av total-kolesterol", "1", "33", "0,0"}, row(5))
            ' Patient 1 counts once, with the newest weight of 90 rather than 100: (90 + 61) / 2 =
            ' 75.5, shown as 76, and 2 of 3 is 67 %.
            Assert.Equal({"Vekt angitt", "2", "67", "76"}, row(8))
            Assert.Equal({"Undersøkelse av fotpuls", "1", "33", ""}, row(12))
        End Using
    End Sub

    <Fact>
    Public Sub EGFR_ComesFromCreatinineAgeAndSex()
        ' For 88 and age 60, 175 × (88 / 88.4)^-1.154 × 60^-0.203 ≈ 76.6, shown as 77; for sex K
        ' it is multiplied by 0.742, ≈ 56.9, shown as 57. An age of 0, an empty creatinine or a
        ' sex code other than M or K gives "0".
        Assert.Equal("77", modValnevikRpt.EGFR(60, "88", "M"))
        Assert.Equal("57", modValnevikRpt.EGFR(60, "88", "K"))
        Assert.Equal("0", modValnevikRpt.EGFR(0, "88", "M"))
        Assert.Equal("0", modValnevikRpt.EGFR(60, "", "M"))
        Assert.Equal("0", modValnevikRpt.EGFR(60, "88", "2"))
    End Sub

    <Fact>
    Public Sub PrintedList_CountsItsPagesFromTheDataRows()
        Using o As New Office()
            o.User(1, "ABC")
            For id As Integer = 1 To 41
                o.Patient(id, 1, "P" & id, "X", #1/1/1960#, "M")
                o.Diagnosis(id, Today.AddMonths(-1), "T90", 1)
            Next
            Dim g As frmSpread = o.Report(o.Start(), "*", 1)
            ' 41 patients plus the header row make 42 data rows.
            Assert.Equal(42, g.SpreadArk.DataRowCnt)
            g.cmdPrint.PerformClick()
            ' The footer's page count comes from the data rows, so 42 rows need two pages.
            Assert.EndsWith(" av 2", g.SpreadArk.PrintFooter)
        End Using
    End Sub

End Class
