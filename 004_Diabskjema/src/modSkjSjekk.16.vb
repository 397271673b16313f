' Loads one saved diabetes form record from recPeldevioDiab into the shared string array xML0 at
' fixed slot indexes, then copies those slots into the controls of PeldevioDiab.DefInstance.
' Reading must finish before display, because the display pass walks the same slot numbers and
' writes "?" back into many empty slots, so xML0 leaves the method holding "?" rather than "" for
' them. Alongside the slots it sets module state such as NyAarsKontroll, SkjemaLege, SkjemaDato,
' BekreftetS, BekreftetO and the Maal*2 goal numbers. When the change date text contains "2014",
' it also mirrors the check fields into arRoSa2014. Option Strict Off is what lets the late-bound
' Replace call on a field value compile.
Option Strict Off
Option Explicit On
Partial Public Module modSkjSjekk


    ''' <summary>
    ''' Copies the current recPeldevioDiab record into xML0, the form controls and module state. Slot
    ''' layout: 0-5 basics, 6-16 checks, 17-19 heredity, 20-32 treatment, 33-46 complications, 47-52
    ''' goals, 53-54 confirmations, 55-72 later fields. When RoSA is True, the BT and weight date
    ''' labels are blanked.
    ''' </summary>
    Private Sub LastSkjemaData(ByVal RoSA As Boolean)
        Dim PeldevioFelt As Integer
        ' The BT goal numbers are only assigned again further down when the stored BT goal holds a
        ' "/", so this reset is what leaves MaalSystBT2 and MaalDiasBT2 at 0 for a record without
        ' one; the other goal numbers are reassigned from SjkNum on every call.
        MaalHbA1c2 = 0 : MaalVekt2 = 0 : MaalTrigl2 = 0 : MaalLDL2 = 0
        MaalRatio2 = 0
        MaalSystBT2 = 0 : MaalDiasBT2 = 0
        Dim SkjemaNavn As String
        Dim Skjernr As Integer
        Skjernr = 2015

        ' Array.Initialize only runs constructors for value-type elements, so string slots are
        ' emptied here. A read below that skips a null field then leaves its slot as "".
        xML0.Initialize()
        For PeldevioFelt = 0 To xML0.Length - 1 : xML0(PeldevioFelt) = "" : Next
        Dim EnDatotekst As String
        EnDatotekst = ""
        Dim Mltall As Integer
        ' RoyksporsHalvt decides whether the check fields are mirrored into arRoSa2014; it only
        ' becomes True through the SkjemaEndret test below.
        Dim RoyksporsHalvt As Boolean
        RoyksporsHalvt = False
        With recPeldevioDiab
            ' NyAarsKontroll is module state, and this method only ever sets it to True, when
            ' SkjemaAvsluttet holds a date; a True left from an earlier call stays. While it is
            ' True, most check slots and kplHypoglyk are emptied instead of loaded, and both
            ' confirmation slots are forced to "0".
            If Not IsDBNull(recPeldevioDiab.Fields("SkjemaAvsluttet")) Then
                If IsDate(recPeldevioDiab.Fields("SkjemaAvsluttet").Value) Then NyAarsKontroll = True
            End If
            ' arRoSa2014 slots 0-10 mirror xML0 slots 6-16 (index PeldevioFelt - 6), and slot 11 takes
            ' kplHypoglyk, so the array needs at least 12 elements. A slot that gets no value
            ' stays "".
            For Mltall = 0 To arRoSa2014.Length - 1
                arRoSa2014(Mltall) = ""
            Next

            If Not IsDBNull(recPeldevioDiab.Fields("SkjemaEndret")) Then
                If IsDate(recPeldevioDiab.Fields("SkjemaEndret").Value) Then
                    ' The test looks for "2014" anywhere in the text form of the date, so a change
                    ' date whose year is 2014 sets the flag; the text layout follows the current
                    ' culture.
                    If InStr(recPeldevioDiab.Fields("SkjemaEndret").Value.ToString(), "2014", CompareMethod.Text) <> 0 Then RoyksporsHalvt = True
                End If
            End If

            SkjemaNavn = "LegeSign"
            ' Both values start from "" so a null field leaves them empty instead of keeping what
            ' an earlier record put there; a signature containing "_m" then clears both again.
            SkjemaLege = "" : SkjemaLegeHPR = ""
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then SkjemaLege = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            If Not IsDBNull(recPeldevioDiab.Fields("HPRnr").Value) Then SkjemaLegeHPR = CType(recPeldevioDiab.Fields("HPRnr").Value, String)
            If InStr(SkjemaLege, "_m") <> 0 Then SkjemaLege = "" : SkjemaLegeHPR = ""

            'Skjemadato uten automatkopiering: Velg Nåverdi for skjemadato fra recPeldevioDiab:
            If Not IsDBNull(recPeldevioDiab.Fields("SkjemaLaget")) Then
                ' SkjemaDato is only overwritten when the field is a parsable date; a null or
                ' non-date value leaves the value it had before the call.
                If IsDate(recPeldevioDiab.Fields("SkjemaLaget").Value) Then SkjemaDato = CType(recPeldevioDiab.Fields("SkjemaLaget").Value, Date)
            End If

            ' The view choice is set to "O" on every load, and AktivtDagensBilde is kept equal to
            ' it.
            SkjemaValg = "O" : AktivtDagensBilde = SkjemaValg
            If Not IsDBNull(recPeldevioDiab.Fields("SkjemaEndret").Value) Then
                Dim SendtDato As Date
                ' Only DBNull is guarded here; CType then converts the value to Date, so a
                ' non-date value in SkjemaEndret ends in a conversion exception.
                SendtDato = CType(recPeldevioDiab.Fields("SkjemaEndret").Value, Date)
                PeldevioDiab.DefInstance.lblEndret.Text = "Skjema sist endret: " & SendtDato.ToString("dd.MM.yyyy")
                ' EnDatotekst is the day/month shown in the history combo entry. A change made in
                ' an earlier calendar year shows today's day and month; one made this year shows
                ' its own. Example: changed 15.03 last year and loaded 02.06 gives "02/06", while
                ' changed 15.03 this year gives "15/03". In a .NET format string "/" stands for
                ' the culture's date separator, "." in a Norwegian culture, so Replace turns it
                ' back into "/".
                If Short.Parse(SendtDato.ToString("yyyy")) < Short.Parse(Now.Date.ToString("yyyy")) Then
                    EnDatotekst = Now.ToString("dd/MM").Replace(".", "/")
                Else
                    EnDatotekst = SendtDato.ToString("dd/MM").Replace(".", "/")
                End If

            Else
                ' With no change date EnDatotekst stays "", so the combo entry added at the end
                ' reads "Årets skjema ()".
                PeldevioDiab.DefInstance.lblEndret.Text = ""
            End If

            ' Slots 0-5 are read by stepping PeldevioFelt one at a time; the display pass walks
            ' the same indexes, so inserting a field here means shifting both places.
            PeldevioFelt = 0
            SkjemaNavn = "Samtykke"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 'Diabetestype
            SkjemaNavn = "DiabType"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 'Diabetesdebut
            SkjemaNavn = "DiagAar"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 'Kurs
            SkjemaNavn = "Kurs"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)

            PeldevioFelt = PeldevioFelt + 1 'Skjemahøyde
            SkjemaNavn = "Hoyde"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)

            PeldevioFelt = PeldevioFelt + 1 'Beregnet risiko
            SkjemaNavn = "Risiko"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else xML0(PeldevioFelt) = ""
            ' On a new annual check the measured items (BT, weight, BMI, waist, foot pulse,
            ' vibration, self-check and exercise) start empty, while smoking, eye and internal
            ' medicine (slots 13, 15 and 16) are still carried over from the record.
            If NyAarsKontroll Then
                PeldevioFelt = 6 : SkjemaNavn = "ktrBT"
                xML0(PeldevioFelt) = "" 'Tømmer fra ev. førre innlasting.
                If RoyksporsHalvt Then
                    ' The slot has just been emptied, so the Else part stores "" and arRoSa2014
                    ' keeps the record's value only when the field is not null; the form slot
                    ' itself stays empty.
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If
                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrVekt"
                xML0(PeldevioFelt) = ""
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrBMI"
                xML0(PeldevioFelt) = ""
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrMidje"
                xML0(PeldevioFelt) = ""
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrFotpuls"
                xML0(PeldevioFelt) = "" 'Tømmer fra ev. førre innlasting.
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrVibra"
                xML0(PeldevioFelt) = ""
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrEgenktr" 'Kan ikke finne denne varianten av feltnavn viss eldre skjema benyttet
                xML0(PeldevioFelt) = ""
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrRoyk"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                ' Two long smoking answers are shortened to the label texts; any other value,
                ' including "", passes through unchanged. Example: "eks-dagligrøyker" becomes
                ' "x-dagligrøyk".
                If xML0(PeldevioFelt) = "eks-dagligrøyker" Then xML0(PeldevioFelt) = "x-dagligrøyk"
                If xML0(PeldevioFelt) = "aldri røykt daglig" Then xML0(PeldevioFelt) = "aldri daglig"
                If RoyksporsHalvt Then
                    ' For smoking, eye and internal medicine the mirror copies the xML0 slot, so
                    ' the smoking value reaches arRoSa2014 already shortened; a null field leaves
                    ' the mirror slot at "".
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrMosjon"
                xML0(PeldevioFelt) = "" 'Tømmer fra ev. førre innlasting.
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrOye"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrIndremed"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

            Else
                ' Without a new annual check all eleven check fields 6-16 are loaded. Here the
                ' mirror takes the raw field text and falls back to the xML0 slot, which is "" for
                ' a null field.
                PeldevioFelt = 6 : SkjemaNavn = "ktrBT" 'Pasientopplysninger
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrVekt"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrBMI"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrMidje"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrFotpuls"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrVibra"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrEgenktr" 'Kan ikke finne denne varianten av feltnavn viss eldre skjema benyttet
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrRoyk"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If xML0(PeldevioFelt) = "eks-dagligrøyker" Then xML0(PeldevioFelt) = "x-dagligrøyk"
                If xML0(PeldevioFelt) = "aldri røykt daglig" Then xML0(PeldevioFelt) = "aldri daglig"
                If RoyksporsHalvt Then
                    ' In this branch the mirror gets the raw database text, so a long smoking
                    ' answer reaches arRoSa2014 unshortened, unlike in the annual-check branch.
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrMosjon"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrOye"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

                PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "ktrIndremed"
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                If RoyksporsHalvt Then
                    If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(PeldevioFelt - 6) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String) Else arRoSa2014(PeldevioFelt - 6) = xML0(PeldevioFelt)
                End If

            End If

            ' Heredity fields (17-19) and the treatment and complication fields that follow are
            ' loaded the same way whatever NyAarsKontroll says; a null field keeps its slot at "".
            PeldevioFelt = 17 : SkjemaNavn = "arvForeldreBarn"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "arvHjerteslekt"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "arvEtnisk"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)

            PeldevioFelt = 20 : SkjemaNavn = "behKost"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "behMet"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "behSU"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "behGlit"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)

            ' Slot 24 gets no field in the read; it stays "" and the display pass later turns it
            ' into "?" for lblGLP1.
            PeldevioFelt = PeldevioFelt + 1 'Vi mangler GLP1!

            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "behAndreD"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "behAndreD_Start"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "behIns"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "behTromb"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "behWarfarin"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "behLipid"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "behACE"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "behAntallBT"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)

            ' Complication fields fill slots 33-46 in order, each slot one step after the last.
            PeldevioFelt = 33 : SkjemaNavn = "kplHjerte"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplKoronarDebut"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplAtrieflimmer"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplHjerne"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplHjerneslagDebut"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplRetinopati"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplLaser"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplSyn"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplNyrepat"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplNevropati"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplSirkulasjon"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplAmputasjon"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplSaar"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "kplHypoglyk"
            ' kplHypoglyk is the one complication emptied on a new annual check, yet
            ' arRoSa2014(11) below still receives the record's value whenever RoyksporsHalvt is
            ' set and the field is not null.
            If NyAarsKontroll Then
                xML0(PeldevioFelt) = "" 'Tømmer fra ev. førre innlasting.
            Else
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            End If
            If RoyksporsHalvt Then
                If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then arRoSa2014(11) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            End If

            PeldevioFelt = 47 : SkjemaNavn = "malHbA1c"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then
                ' Commas become dots and "%" is dropped because Val reads only "." as the decimal
                ' point and stops at the first character it cannot parse. Example: "7,0 %" becomes
                ' "7.0" and Val gives 7.0, while "abc" gives 0.
                Dim EndreHbAc As String = recPeldevioDiab.Fields(SkjemaNavn).Value.Replace(",", ".").Replace("%", "").Trim()
                Dim EndreHbAentall As Double = Val(EndreHbAc)
                ' A value above 0 and under 20 is taken as a percentage and turned into mmol/mol with the
                ' standard HbA1c master equation. A value of 20 or more is kept as stored.
                ' Example: 7,0 % gives (7.0 - 2.152) / 0.09148 = 52.99, shown as "53".
                If EndreHbAentall > 0 AndAlso EndreHbAentall < 20 Then
                    EndreHbAentall = (EndreHbAentall - 2.152) / 0.09148
                    xML0(PeldevioFelt) = EndreHbAentall.ToString("##0")
                Else
                    ' Text that Val reads as 0 or less, such as a blank or non-numeric goal, is
                    ' also kept as the stored text.
                    xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
                End If
            End If

            ' The remaining goals are copied as stored text; they are turned into numbers only in
            ' the display pass, through SjkNum.
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "malKolRatio"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "malLDL"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "malTrigl"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)

            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "malBT"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
            PeldevioFelt = PeldevioFelt + 1 : SkjemaNavn = "malVekt"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        End With

        If NyAarsKontroll Then
            ' A new annual check starts with both confirmations cleared, in module state as well
            ' as in the slots.
            PeldevioFelt = 53 : BekreftetS = 0 : xML0(PeldevioFelt) = "0"
            PeldevioFelt = 54 : BekreftetO = 0 : xML0(PeldevioFelt) = "0"
        Else
            PeldevioFelt = 53
            ' Each read sits in its own Try, so a failing read or a text that CInt rejects is
            ' ignored. When the read itself fails, the slot stays "" and BekreftetS keeps its
            ' earlier value until it is recomputed after the display pass.
            Try
                xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields("S1").Value, String)
                BekreftetS = CInt(xML0(PeldevioFelt))
            Catch
            End Try
            PeldevioFelt = 54
            Try
                xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields("O1").Value, String)
                BekreftetO = CInt(xML0(PeldevioFelt))
            Catch
            End Try
        End If

        ' Each later field is read inside its own Try; an exception from the read is swallowed, so
        ' the slot keeps "" and loading moves on to the next field.
        PeldevioFelt = 55
        Try
            SkjemaNavn = "Fkort"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 56
        Try
            SkjemaNavn = "GLP1"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 57
        Try
            SkjemaNavn = "DPP4"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 58
        Try
            SkjemaNavn = "SGLT2"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 59
        Try
            SkjemaNavn = "InsulinAdm"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 60
        Try
            SkjemaNavn = "AmputasjonDebut"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 61
        Try
            SkjemaNavn = "FedmeKirurgi"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        ' Slots 62 and 63 get no field here and stay "" from the fill at the start.
        PeldevioFelt = 64
        Try
            SkjemaNavn = "NDV_HENV_ENDO"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 65
        Try
            SkjemaNavn = "NDV_HENV_OYE"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 66
        Try
            SkjemaNavn = "NDV_MANGEL_AARSAK"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 67
        Try
            SkjemaNavn = "NDV_KOMMENTAR"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 68
        Try
            SkjemaNavn = "EPI_ENDO"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 69
        Try
            SkjemaNavn = "EPI_OYE"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 70
        Try
            SkjemaNavn = "SKJEMA_BRUKT"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 71
        Try
            SkjemaNavn = "NDV_HENV_INDR"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        PeldevioFelt = 72
        Try
            SkjemaNavn = "EPI_INDR"
            If Not IsDBNull(recPeldevioDiab.Fields(SkjemaNavn).Value) Then xML0(PeldevioFelt) = CType(recPeldevioDiab.Fields(SkjemaNavn).Value, String)
        Catch ex As Exception
        End Try

        ' Display pass: slots go to their controls in the order they were read. An unanswered item
        ' gets "?", written back into xML0 before the caption is set, so the array keeps that "?"
        ' after the method returns.
        PeldevioFelt = 0 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblSamtykke.Caption = xML0(PeldevioFelt)
        ' Diabetes type, debut year, height and risk are shown exactly as stored, so an empty slot
        ' shows empty; of slots 0-5 only consent (0) and course (3) get "?".
        PeldevioFelt = PeldevioFelt + 1 : PeldevioDiab.DefInstance.lblDiabType.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : PeldevioDiab.DefInstance.txtDiagAar.Text = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblKurs.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : PeldevioDiab.DefInstance.txtHoyde.Text = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : PeldevioDiab.DefInstance.txtRisiko.Text = xML0(PeldevioFelt)
        ' Comparing a String with Nothing in Visual Basic treats Nothing as "", so an empty slot
        ' takes the Else branch and clears both the value box and its date label.
        PeldevioFelt = 6 : If xML0(PeldevioFelt) <> Nothing Then
            ' The slot may hold a value and a date joined by "#". Example: "140/85#12.03" puts
            ' "140/85" in txtBT and "12.03" in tlblBTdato; without "#" only aa(0) exists.
            Dim aa() As String = xML0(PeldevioFelt).Split("#")
            PeldevioDiab.DefInstance.txtBT.Text = aa(0)
            ' The Else part is itself a single-line If: with RoSA False and no "#" in the slot,
            ' the date label is not assigned and keeps whatever text it had.
            If RoSA Then PeldevioDiab.DefInstance.tlblBTdato.Text = "" Else If aa.Length > 1 Then PeldevioDiab.DefInstance.tlblBTdato.Text = aa(1)
        Else
            PeldevioDiab.DefInstance.txtBT.Text = "" : PeldevioDiab.DefInstance.tlblBTdato.Text = ""
        End If
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) <> Nothing Then
            Dim aa() = xML0(PeldevioFelt).Split("#")
            PeldevioDiab.DefInstance.txtVekt.Text = aa(0)
            If RoSA Then PeldevioDiab.DefInstance.tlblVektDato.Text = "" Else If aa.Length > 1 Then PeldevioDiab.DefInstance.tlblVektDato.Text = aa(1)
        Else
            PeldevioDiab.DefInstance.txtVekt.Text = "" : PeldevioDiab.DefInstance.tlblVektDato.Text = ""
        End If
        ' BMI uses the same "#" layout, but only the part before "#" is shown; any date part is
        ' not displayed.
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) <> Nothing Then
            Dim aa() = xML0(PeldevioFelt).Split("#")
            PeldevioDiab.DefInstance.txtKMI.Text = aa(0)
        Else
            PeldevioDiab.DefInstance.txtKMI.Text = ""
        End If

        ' Waist gets no "?" placeholder; an empty slot gives an empty text box.
        PeldevioFelt = PeldevioFelt + 1 : PeldevioDiab.DefInstance.txtMidje.Text = xML0(PeldevioFelt)
        ' Slots 10-16 get "?" when empty, which includes the items emptied by a new annual check,
        ' so those show "?" until answered again.
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblFotpuls.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblVibra.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblEgenktr.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblRoyk.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblMosjon.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblOye.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblIndremed.Caption = xML0(PeldevioFelt)

        PeldevioFelt = 17 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblForeldreBarn.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblHjerteslekt.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblEtnisk.Caption = xML0(PeldevioFelt)

        PeldevioFelt = 20 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblKost.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblMet.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblSU.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblGlit.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        ' lblGLP1 gets slot 24 here, but the same caption is set again from slot 56 further down,
        ' so the slot 56 value is what the label ends with.
        PeldevioDiab.DefInstance.lblGLP1.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblAndreD.Caption = xML0(PeldevioFelt)
        ' Slot 26 is given "?" in xML0 but is not put on any control; the next step moves to slot
        ' 27 for lblIns.
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblIns.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblTromb.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblWarfarin.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblLipid.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblACE.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblAntallBT.Caption = xML0(PeldevioFelt)

        PeldevioFelt = 33 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblHjerte.Caption = xML0(PeldevioFelt)
        ' The debut slots 34 and 38 and the laser slot 39 keep "" when empty instead of getting
        ' "?".
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = ""
        PeldevioDiab.DefInstance.lblKoronarDebut.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblAtrieflimmer.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblHjerne.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = ""
        PeldevioDiab.DefInstance.lblHjerneslagDebut.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblRetinopati.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = ""
        PeldevioDiab.DefInstance.lblLaser.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblSyn.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblNyrepat.Caption = xML0(PeldevioFelt)
        ' Slot 42 is stepped over with no placeholder and no control; the next step is slot 43 for
        ' lblSirkulasjon.
        PeldevioFelt = PeldevioFelt + 1
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblSirkulasjon.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblAmputasjon.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblSaar.Caption = xML0(PeldevioFelt)
        PeldevioFelt = PeldevioFelt + 1 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblHypoglyk.Caption = xML0(PeldevioFelt)

        ' Each goal box gets the trimmed slot, JusterTekst runs with Tekstnavn pointing at that
        ' box, and the goal number is then read back from the box, so whatever JusterTekst leaves
        ' in the text is what SjkNum parses.
        PeldevioFelt = 47 : Tekstnavn = PeldevioDiab.DefInstance.txtM_HbA1c : Tekstnavn.Text = Trim(xML0(PeldevioFelt)) : JusterTekst() : MaalHbA1c2 = SjkNum(PeldevioDiab.DefInstance.txtM_HbA1c.Text)
        PeldevioFelt = PeldevioFelt + 1 : Tekstnavn = PeldevioDiab.DefInstance.txtM_KolRatio : Tekstnavn.Text = Trim(xML0(PeldevioFelt)) : JusterTekst() : MaalRatio2 = SjkNum(PeldevioDiab.DefInstance.txtM_KolRatio.Text)
        PeldevioFelt = PeldevioFelt + 1 : Tekstnavn = PeldevioDiab.DefInstance.txtM_LDL : Tekstnavn.Text = Trim(xML0(PeldevioFelt)) : JusterTekst() : MaalLDL2 = SjkNum(PeldevioDiab.DefInstance.txtM_LDL.Text)
        PeldevioFelt = PeldevioFelt + 1 : Tekstnavn = PeldevioDiab.DefInstance.txtM_Trigl : Tekstnavn.Text = Trim(xML0(PeldevioFelt)) : JusterTekst() : MaalTrigl2 = SjkNum(PeldevioDiab.DefInstance.txtM_Trigl.Text)

        PeldevioFelt = PeldevioFelt + 1
        ' The BT goal must be written as "systolic/diastolic". Example: "130/80" gives Mltall 4,
        ' Left takes "130" and Mid from position 5 takes "80", so MaalSystBT2 is 130 and
        ' MaalDiasBT2 is 80. A text without "/" clears the box and leaves both numbers at the 0
        ' set at the start.
        If Trim(xML0(PeldevioFelt)).Length > 0 Then
            Mltall = InStr(Trim(xML0(PeldevioFelt)), "/")
            If Mltall > 0 Then
                ' The box gets the slot untrimmed, while both numbers are parsed from the trimmed
                ' text, so surrounding spaces do not affect them.
                Tekstnavn = PeldevioDiab.DefInstance.txtM_BT : Tekstnavn.Text = xML0(PeldevioFelt) : JusterTekst()
                MaalSystBT2 = CInt(SjkNum(Left(Trim(xML0(PeldevioFelt)), Mltall - 1)))
                MaalDiasBT2 = CInt(SjkNum(Mid(Trim(xML0(PeldevioFelt)), Mltall + 1)))
            Else
                PeldevioDiab.DefInstance.txtM_BT.Text = ""
            End If
        Else
            PeldevioDiab.DefInstance.txtM_BT.Text = ""
        End If
        PeldevioFelt = PeldevioFelt + 1 : Tekstnavn = PeldevioDiab.DefInstance.txtM_Vekt : Tekstnavn.Text = Trim(xML0(PeldevioFelt)) : JusterTekst() : MaalVekt2 = SjkNum(PeldevioDiab.DefInstance.txtM_Vekt.Text)

        ' Both confirmation numbers are recomputed from the slots. At this point a slot holds "0"
        ' on a new annual check, the stored S1/O1 text, or "" when the read failed; "" or any
        ' other text CInt rejects leaves the value at 0.
        PeldevioFelt = 53
        BekreftetS = 0
        Try
            BekreftetS = CInt(xML0(PeldevioFelt))
        Catch
        End Try
        PeldevioFelt = 54
        BekreftetO = 0
        Try
            BekreftetO = CInt(xML0(PeldevioFelt))
        Catch
        End Try
        ' Only BekreftetO = 1 hides the confirm label and button; for other values this method
        ' leaves their Visible state as it was before the call.
        If BekreftetO = 1 Then
            PeldevioDiab.DefInstance.lblBekreft.Visible = False
            PeldevioDiab.DefInstance.btnBekreft.Visible = False
        End If

        ' The later fields follow the same "?" rule, except the insulin administration slot 59,
        ' which keeps "" when empty.
        PeldevioFelt = 55 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblFkort.Caption = xML0(PeldevioFelt)
        PeldevioFelt = 56 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblGLP1.Caption = xML0(PeldevioFelt)
        PeldevioFelt = 57 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblDPP4.Caption = xML0(PeldevioFelt)
        PeldevioFelt = 58 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblSGLT2.Caption = xML0(PeldevioFelt)
        PeldevioFelt = 59 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = ""
        PeldevioDiab.DefInstance.lblInsulinAdm.Caption = xML0(PeldevioFelt)
        PeldevioFelt = 60 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblAmputasjonDebut.Caption = xML0(PeldevioFelt)
        PeldevioFelt = 61 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioDiab.DefInstance.lblFedme.Caption = xML0(PeldevioFelt)
        ' Slots 62, 63 and 67 are left as they are. Slots 64-66 and 68-70 get "?" only in xML0,
        ' since no control is set for them here, and slots 71 and 72 are not touched.
        PeldevioFelt = 62
        PeldevioFelt = 63
        PeldevioFelt = 64 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioFelt = 65 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioFelt = 66 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioFelt = 67
        PeldevioFelt = 68 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioFelt = 69 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"
        PeldevioFelt = 70 : If xML0(PeldevioFelt) = "" Then xML0(PeldevioFelt) = "?"

        ' The current form entry is added and selected first, followed by the history dates. The
        ' list is not cleared here, so each call appends after whatever the combo already holds.
        PeldevioDiab.DefInstance.cmbHistorikk.Items.Add("Årets skjema (" & EnDatotekst & ")")
        PeldevioDiab.DefInstance.cmbHistorikk.Text = "Årets skjema (" & EnDatotekst & ")"
        Dim i As Integer
        If HistorikkDatoer.Length > 0 Then
            For i = 0 To HistorikkDatoer.Length - 1
                ' Entries that are Nothing, empty or only spaces are skipped; the others are added
                ' untrimmed.
                If HistorikkDatoer(i) IsNot Nothing Then If HistorikkDatoer(i).Trim <> "" Then PeldevioDiab.DefInstance.cmbHistorikk.Items.Add(HistorikkDatoer(i))
            Next
        End If
        Exit Sub

    End Sub
End Module
