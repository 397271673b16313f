Imports VelgLab
Imports Xunit

''' <summary>
''' VelgLab's jobs, each through the program's own form and code on a Nokl2skj.mdb and a record-system database
''' the test makes: the start's import, the two lists, the automatic links, choosing a group, linking ("&lt;&lt;")
''' with its refusals, unlinking ("&gt;&gt;") and Avslutt.
''' </summary>
Public Class VelgLabTests

    ''' <summary>
    ''' One month back, so inside the window the start counts: in the first test 101's two dates,
    ''' one month and one year back, both count, while 105's dates, three years and two years and a
    ''' day back, count for nothing.
    ''' </summary>
    Private Shared ReadOnly Recent As Date = Today.AddMonths(-1)

    ''' <summary>
    ''' Selecting by index fires the list's selection events as a click would. An id not in the list
    ''' throws here, so a test fails at this step rather than later on a wrong selection.
    ''' </summary>
    Private Shared Sub SelectTest(ByVal list As ListBox, ByVal proveId As String)
        For i As Integer = 0 To list.Items.Count - 1
            If CStr(CType(list.Items(i), DataRowView)("Id")) = proveId Then list.SelectedIndex = i : Return
        Next
        Throw New ArgumentException("No test " & proveId & " in " & list.Name)
    End Sub

    ''' <summary>
    ''' Group items are padded text ending in the group number (the list test collapses the spaces).
    ''' Matching the trimmed start against the name plus a space keeps a name from also matching a
    ''' longer group name that begins with it.
    ''' </summary>
    Private Shared Sub SelectGroup(ByVal f As frmVelgLab, ByVal name As String)
        For i As Integer = 0 To f.lstLabGr.Items.Count - 1
            If CStr(f.lstLabGr.Items(i)).Trim().StartsWith(name & " ") Then f.lstLabGr.SelectedIndex = i : Return
        Next
        Throw New ArgumentException("No group " & name)
    End Sub

    ''' <summary>
    ''' Display is the text the list shows; in lstLabTxt it is the name, a tab and the count in
    ''' parentheses.
    ''' </summary>
    Private Shared Function Shown(ByVal list As ListBox) As List(Of String)
        Return list.Items.Cast(Of DataRowView).Select(Function(r) CStr(r("Display"))).ToList()
    End Function

    <Fact>
    Public Sub StartReplacesTheRegisterWithTheTestsOfTheLastTwoYears()
        Using box As New Sandbox()
            box.AddTest("101", "HbA1c", Recent, Today.AddYears(-1))
            box.AddTest("104", "Natrium", Recent)
            box.AddTest("105", "Gammel prøve", Today.AddYears(-3), Today.AddYears(-2).AddDays(-1))
            box.AddTest("107", "Et navn som er lengre enn tretti tegn")
            ' ProveID 999 has no test in the record system; its row is placed before the start so
            ' that its absence afterwards shows the register is replaced, not added to.
            RunScript(box.Nokl2skj, "INSERT INTO tblBrukerAnalyser (Signatur, ProveID, Antall) VALUES (' ', '999', 5)")
            box.Start()
            ' 101 counts both dates (2), 104 one; 105, with only dates older than two years, and
            ' 107, with none, get no row.
            Assert.Equal({"101=2", "104=1"}, Rows(box.Nokl2skj, "SELECT ProveID || '=' || Antall FROM tblBrukerAnalyser ORDER BY ProveID"))
            ' Every name is kept here, dated or not, with a row 0=UKJENT. 107's name is cut to its
            ' first thirty characters, ending in "tret".
            Assert.Equal({"0=UKJENT", "101=HbA1c", "104=Natrium", "105=Gammel prøve", "107=Et navn som er lengre enn tret"},
                         Rows(box.Nokl2skj, "SELECT ProveID || '=' || Navn FROM tblLabTxt ORDER BY ProveID"))
        End Using
    End Sub

    <Fact>
    Public Sub StartWithoutTheRecordSystemSaysSoAndStillShowsTheGroups()
        Using box As New Sandbox()
            ' With W3DB.db removed the record system cannot be read; the start should show exactly
            ' one message, leave the test list empty and still list all nine groups.
            IO.File.Delete(box.Server)
            Dim f As frmVelgLab = box.Start()
            Assert.Single(box.Messages)
            Assert.Empty(f.lstLabTxt.Items)
            Assert.Equal(9, f.lstLabGr.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ListsShowTheTestsWithTheirCountsAndTheRegisterGroups()
        Using box As New Sandbox()
            box.AddTest("104", "Natrium", Recent)
            box.AddTest("101", "HbA1c", Recent, Recent)
            box.AddTest("102", "HDL-kolesterol", Recent)
            Dim f As frmVelgLab = box.Start()
            ' 104 was added first but comes last, so the list is sorted by name. HbA1c before
            ' HDL-kolesterol ('b' before 'D') shows the sort ignores case.
            Assert.Equal({"HbA1c" & vbTab & "(2)", "HDL-kolesterol" & vbTab & "(1)", "Natrium" & vbTab & "(1)"}, Shown(f.lstLabTxt))
            ' Runs of padding spaces are collapsed before comparing. The order is neither by name
            ' nor by group number.
            Assert.Equal({"HbA1c 1", "Kolesterol 4", "HDL-kolesterol 3", "LDL-kolesterol 10", "Triglyserider 7", "Kreatinin 6",
                          "U-albumin/kreatinin-ratio 13", "Vekt 8", "Høyde 9"},
                         f.lstLabGr.Items.Cast(Of String).Select(Function(s) String.Join(" ", s.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))))
        End Using
    End Sub

    ''' <summary>The name rules of the automatic links, their exclusions, and a test linked before that keeps its group.</summary>
    <Fact>
    Public Sub StartLinksTestsToGroupsByTheirNames()
        Using box As New Sandbox()
            Dim names As String() = {"HbA1c", "HDL-kolesterol", "Kolesterol", "S-Kreatinin", "Triglyserider", "Vekt", "Høyde",
                                     "LDL-kolesterol", "U-albumin/kreatinin ratio", "Natrium", "Kolesterol mål", "U-kreatinin",
                                     "ACR kval", "Spedbarnsvekt", "B-Glukose"}
            ' Ids go by position from 200, so names(8), "U-albumin/kreatinin ratio", is ProveID
            ' 208 and B-Glukose is 214.
            For i As Integer = 0 To names.Length - 1
                box.AddTest(CStr(200 + i), names(i), Recent)
            Next
            ' An earlier link to group 7 under a name no rule matches, to show the start leaves
            ' existing links alone.
            RunScript(box.Nokl2skj, "INSERT INTO tblValgGruppeLab (Labgruppe, Signatur, Navn, ProveID) VALUES (7, ' ', 'B-Glukose', '214')")
            box.Start()
            ' 200–208 are linked by name, e.g. S-Kreatinin (203) to Kreatinin 6 and the ratio
            ' without a hyphen (208) to 13. 209–213 stay unlinked even where the name holds a
            ' group's word (Kolesterol mål, U-kreatinin, Spedbarnsvekt). 214 keeps 7.
            Assert.Equal({"200=1", "201=3", "202=4", "203=6", "204=7", "205=8", "206=9", "207=10", "208=13", "214=7"}, box.Links())
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingAGroupShowsItsLinkedTests()
        Using box As New Sandbox()
            box.AddTest("101", "HbA1c", Recent)
            box.AddTest("102", "HDL-kolesterol", Recent)
            Dim f As frmVelgLab = box.Start()
            ' 102 was linked to HDL-kolesterol by name at the start; 101 went to group 1, so only
            ' 102 is listed.
            SelectGroup(f, "HDL-kolesterol")
            Assert.Equal(3, modVelgLab.LabGr)
            Assert.Equal("HDL-kolesterol", f.lblProveOverskr.Text)
            Assert.Equal({"HDL-kolesterol"}, Shown(f.lstBrukerTxt))
        End Using
    End Sub

    <Fact>
    Public Sub LinkPutsTheChosenTestInTheChosenGroup()
        Using box As New Sandbox()
            box.AddTest("104", "Natrium", Recent)
            Dim f As frmVelgLab = box.Start()
            ' Natrium matches no name rule, so it is still unlinked when group Kreatinin (6) is
            ' chosen.
            SelectGroup(f, "Kreatinin")
            SelectTest(f.lstLabTxt, "104")
            f.cmdLeggTil.PerformClick()
            Assert.Equal({"104=6"}, box.Links())
            Assert.Equal({"Natrium"}, Shown(f.lstBrukerTxt))
        End Using
    End Sub

    <Fact>
    Public Sub LinkRefusesWithoutAGroupAndForATestInAnotherGroup()
        Using box As New Sandbox()
            box.AddTest("101", "HbA1c", Recent)
            Dim f As frmVelgLab = box.Start()
            ' No group chosen yet (the sandbox sets LabGr to 0), so the click only shows the
            ' refusal.
            SelectTest(f.lstLabTxt, "101")
            f.cmdLeggTil.PerformClick()
            Assert.Equal({"Du må først velge lab-gruppe!"}, box.Messages)
            ' HbA1c was linked to group 1 at the start, so linking it to Kolesterol is refused and
            ' the link stays 101=1; only the message's start is checked.
            SelectGroup(f, "Kolesterol")
            SelectTest(f.lstLabTxt, "101")
            f.cmdLeggTil.PerformClick()
            Assert.StartsWith("Prøven finnes allerede i en gruppe.", box.Messages.Last())
            Assert.Equal({"101=1"}, box.Links())
        End Using
    End Sub

    <Fact>
    Public Sub UnlinkMarksTheTestsRowWithGroupMinusOne()
        Using box As New Sandbox()
            box.AddTest("101", "HbA1c", Recent)
            Dim f As frmVelgLab = box.Start()
            SelectGroup(f, "HbA1c")
            SelectTest(f.lstBrukerTxt, "101")
            f.cmdFjern.PerformClick()
            ' The row is kept with Labgruppe -1 rather than deleted.
            Assert.Equal({"101=-1"}, box.Links())
            Assert.Empty(f.lstBrukerTxt.Items)
        End Using
    End Sub

    <Fact>
    Public Sub AnUnlinkedTestLinksAgainInItsOldRow()
        Using box As New Sandbox()
            box.AddTest("101", "HbA1c", Recent)
            Dim f As frmVelgLab = box.Start()
            SelectGroup(f, "HbA1c")
            SelectTest(f.lstBrukerTxt, "101")
            f.cmdFjern.PerformClick()
            SelectGroup(f, "Kolesterol")
            SelectTest(f.lstLabTxt, "101")
            ' After the unlink, -1 counts as no group: no refusal, and the old row is reused, so
            ' Links has one 101 row, now 4.
            f.cmdLeggTil.PerformClick()
            Assert.Equal({"101=4"}, box.Links())
            Assert.Empty(box.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AvsluttClosesTheProgramAndTheLinksStay()
        Using box As New Sandbox()
            box.AddTest("104", "Natrium", Recent)
            Dim f As frmVelgLab = box.Start()
            SelectGroup(f, "Vekt")
            SelectTest(f.lstLabTxt, "104")
            f.cmdLeggTil.PerformClick()
            f.cmdAvslutt.PerformClick()
            Assert.True(f.IsDisposed)
            ' The link is still in Nokl2skj.mdb after Avslutt has disposed the form.
            Assert.Equal({"104=8"}, box.Links())
        End Using
    End Sub
End Class
