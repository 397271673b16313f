Imports System.Globalization
Imports System.Threading
Imports Diabskjema
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The rules in modSkjSjekk that the form's field checks rest on, called as the form calls them,
''' on a Norwegian machine (decimal comma), with every message box answered and its text kept.
''' </summary>
Public Class RuleTests
    Implements IDisposable

    ''' <summary>
    ''' The field initializer runs before the constructor body, so this keeps the caller's culture
    ''' from before the switch to nb-NO, and Dispose puts it back.
    ''' </summary>
    Private ReadOnly OldCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts with an empty list.
    ''' AssertAccepted relies on this when it checks that no box was shown.
    ''' </summary>
    Private ReadOnly Messages As New List(Of String)

    Public Sub New()
        ' With nb-NO the decimal separator is a comma, so the expected results such as "172,5"
        ' hold only under this culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("nb-NO")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = OldCulture
    End Sub

    ''' <summary>Runs a check, closing each message box it shows and keeping the box's text.</summary>
    Private Function Answered(Of T)(check As Func(Of T)) As T
        ' allDialogs:=True makes every dialog the check opens be answered, so a refusal cannot
        ' block the test run.
        Using boxes As New MessageBoxes(allDialogs:=True)
            Try
                Return check()
            Finally
                ' This is in Finally so the texts are kept even when the check throws. A failing
                ' test can then still show which boxes appeared.
                Messages.AddRange(boxes.Messages)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' A refusal must return "Error", set the module flag ValueError and show exactly this one
    ''' message.
    ''' </summary>
    Private Sub AssertRefused(result As String, message As String)
        Assert.Equal("Error", result)
        Assert.True(modSkjSjekk.ValueError)
        Assert.Equal({message}, Messages)
    End Sub

    Private Sub AssertAccepted(expected As String, result As String)
        Assert.Equal(expected, result)
        Assert.False(modSkjSjekk.ValueError)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub SjekkAar_TakesAYearSinceBirthAndClearsAnEmptyField()
        ' The flag is set to True first. The accepting asserts then prove that SjekkAar clears it,
        ' not that an earlier test left it False.
        modSkjSjekk.ValueError = True
        ' A field of only spaces counts as empty: it returns "" without a message. " +1990 " is
        ' trimmed and loses its plus sign.
        AssertAccepted("", modSkjSjekk.SjekkAar("  ", "1950"))
        AssertAccepted("1990", modSkjSjekk.SjekkAar(" +1990 ", "1950"))
    End Sub

    <Theory>
    <InlineData("19x0", "FEIL I ÅRSTALL! Inntastingen må være numerisk i formatet åååå")>
    <InlineData("90", "FEIL I ÅRSTALL! Må angis i formatet åååå og verdien må være rimelig!")>
    <InlineData("1949", "FEIL I ÅRSTALL! Det er angitt før pasientens fødselsår!")>
    Public Sub SjekkAar_RefusesWithTheProgramsMessage(year As String, message As String)
        ' The birth year passed is 1950, so "1949" fails only on the before-birth rule.
        AssertRefused(Answered(Function() modSkjSjekk.SjekkAar(year, "1950")), message)
    End Sub

    <Fact>
    Public Sub SjekkHoyde_ReadsADecimalPointAsComma()
        ' The point becomes a comma, the spaces are trimmed and the trailing zero is dropped: "
        ' 172.50 " gives "172,5".
        AssertAccepted("172,5", modSkjSjekk.SjekkHoyde(" 172.50 "))
    End Sub

    <Theory>
    <InlineData("1x72", "Feltet kan bare inneholde tall og komma!")>
    <InlineData("49", "Urimelig verdi for høyde!")>
    Public Sub SjekkHoyde_Refuses(value As String, message As String)
        AssertRefused(Answered(Function() modSkjSjekk.SjekkHoyde(value)), message)
    End Sub

    <Theory>
    <InlineData("82.4", "82,4", Nothing)>
    <InlineData("24,9", "Error", "Urimelig verdi for vekt!")>
    <InlineData("80kg", "Error", "Feltet kan bare inneholde tall og komma!")>
    Public Sub SjekkVekt_Range25To250(value As String, expected As String, message As String)
        Dim result = Answered(Function() modSkjSjekk.SjekkVekt(value))
        ' A Nothing message marks the rows that should be accepted.
        If message Is Nothing Then AssertAccepted(expected, result) Else AssertRefused(result, message)
    End Sub

    <Theory>
    <InlineData("95.5", "95,5", Nothing)>
    <InlineData("39", "Error", "Urimelig verdi for midjemål!")>
    <InlineData("ca 90", "Error", "Kun tall er tillatt i feltet!")>
    Public Sub SjekkMidje_Range40To250(value As String, expected As String, message As String)
        Dim result = Answered(Function() modSkjSjekk.SjekkMidje(value))
        If message Is Nothing Then AssertAccepted(expected, result) Else AssertRefused(result, message)
    End Sub

    <Fact>
    Public Sub SjekkBlodtrykk_KeepsSystolicAndDiastolic()
        ' The check also leaves both numbers in module fields as Short values, 135S and 85S.
        AssertAccepted("135/85", modSkjSjekk.sjekkBlodtrykk(" 135/85 "))
        Assert.Equal(135S, modSkjSjekk.SystNum)
        Assert.Equal(85S, modSkjSjekk.DiasNum)
    End Sub

    <Theory>
    <InlineData("135-85", "Blodtrykk må oppgis med skråstrek som skilletegn. Eksempel: 130/80")>
    <InlineData("251/80", "Systolisk blodtrykk kan ikke være under 50 eller over 250")>
    <InlineData("140/29", "Diastolisk blodtrykk kan ikke være under 30 eller over 150!")>
    <InlineData("140/x", "Blodtrykksverdiene må være tall!")>
    <InlineData("80/80", "Systolisk blodtrykk må være større enn diastolisk!")>
    Public Sub SjekkBlodtrykk_Refuses(value As String, message As String)
        AssertRefused(Answered(Function() modSkjSjekk.sjekkBlodtrykk(value)), message)
    End Sub

    <Fact>
    Public Sub SjekkDato_NormalisesMonthAndYear()
        Dim entry As String = " 3/020 "
        AssertAccepted("03/20", modSkjSjekk.SjekkDato(entry))
        ' The entry is still "3/020" afterwards. The normalised "03/20" comes only through the
        ' return value, with the month padded and the year cut to two digits.
        Assert.Equal("3/020", entry)
    End Sub

    <Theory>
    <InlineData("3/2020", "Formatet må være mm/åå!")>
    <InlineData("NEXT", "Angitt år ligger fram i tid!")>
    <InlineData("13/20", "Måned må være mellom 1 og 12!")>
    <InlineData("m3/20", "Måned angis med to siffer!")>
    <InlineData("03/2x", "Årstall angis med to siffer!")>
    <InlineData("03-20", "Bruk skråstrek som skilletegn mellom måned og år!")>
    Public Sub SjekkDato_Refuses(value As String, message As String)
        ' "NEXT" is turned into January of next year, in two digits, when the test runs. This
        ' keeps the future-year case true in any year.
        If value = "NEXT" Then value = "01/" & ((Today.Year + 1) Mod 100).ToString("00")
        AssertRefused(Answered(Function() modSkjSjekk.SjekkDato(value)), message)
    End Sub

    <Theory>
    <InlineData("ca 7,5 %", 7.5)>
    <InlineData("-2,5", -2.5)>
    <InlineData("- 3", -3.0)>
    <InlineData("ikke målt", -5000000.0)>
    <InlineData("", -5000000.0)>
    Public Sub TrekkTall_ReadsTheFirstNumber(text As String, expected As Double)
        ' Text with no number gives -5000000. A sign with a space after it still counts, so "- 3"
        ' reads as -3. The comparison uses 6 decimal places.
        Assert.Equal(expected, modSkjSjekk.TrekkTall(CObj(text)), 6)
    End Sub

    <Fact>
    Public Sub SettKomma_TurnsTheDecimalPointIntoAComma()
        ' SettKomma takes no argument and works on the module field Tekstnavn, so the box must be
        ' set first.
        modSkjSjekk.Tekstnavn = New TextBox With {.Text = "6.5"}
        modSkjSjekk.SettKomma()
        Assert.Equal("6,5", modSkjSjekk.Tekstnavn.Text)
    End Sub

    ''' <summary>
    ''' A start on WinMed reads the signature from the patient window's caption; "!" after it marks a staff
    ''' member. No WinMed data is found here, so the patient lookup after it ends quietly (AutoTrigget).
    ''' </summary>
    <Theory>
    <InlineData("PASIENT, PER 24/01/70- [AH!] FL:AH Adr: Gate 1", True)>
    <InlineData("PER [AH] FL:AH", False)>
    Public Sub WinMedCaption_GivesTheSignatureAndMarksAStaffMember(caption As String, staff As Boolean)
        Dim w As New Form With {.Text = caption}
        w.Show()
        ' DoEvents lets the window appear with its caption before the lookup runs.
        Application.DoEvents()
        Try
            ' Medarbeider starts False, so a True result can come only from the "!" in the
            ' caption.
            modSkjSjekk.Medarbeider = False : modSkjSjekk.AutoTrigget = True : modSkjSjekk.JournalOmr = IO.Path.GetTempPath()
            ' HentWinMedPas is a private shared method, so it is reached by reflection. It is
            ' called with no instance and no arguments.
            GetType(modSkjSjekk).GetMethod("HentWinMedPas", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, Nothing)
            Assert.Equal("AH", modSkjSjekk.LegeSign)
            Assert.Equal(staff, modSkjSjekk.Medarbeider)
        Finally
            w.Close()
            ' These are shared module fields, so they are reset for the tests that follow. Tests
            ' run one at a time because the assembly disables parallel runs.
            modSkjSjekk.Medarbeider = False : modSkjSjekk.AutoTrigget = False
        End Try
    End Sub

End Class
