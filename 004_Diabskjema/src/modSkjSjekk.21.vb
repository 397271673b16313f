' Loads one saved diabetes form for the patient in mPasID from the NOKL2skj database and shows it
' on the PeldevioDiab form as history. Data passes through the module-level array xMLhistorikk in
' two passes. First each recordset column is copied into its slot; then each slot is defaulted and
' copied to a label or text box, so both passes must agree slot by slot. AApneDB must run before
' the query and LukkDB closes the database at the end. With Option Strict Off, field values and
' slot text are converted implicitly to the slot and variable types.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Module modSkjSjekk
    ''' <summary>
    ''' Reads one saved form for the patient and date into fixed slots of xMLhistorikk, 0 to 63, and
    ''' then copies the slots onto PeldevioDiab. Slot numbers must match on the reading and display
    ''' sides, which is why i is reset to fixed values at 6, 17, 20, 33, 47, 55, 62 and 63. The
    ''' saved targets are also stored in the Maal*2 variables so later edits can be compared with
    ''' them.
    ''' </summary>
    Public Sub LastHistorikkData(ByVal strDato As String, ByVal Skjemavalg As String)
        '
        ' Setter historikkdata inn på skjemaet.
        '
        MaalHbA1c2 = 0 ' For sjekk av forandringer
        ' Every target baseline starts at zero, so a target that is blank, or a blood pressure
        ' target without a slash, keeps 0 for the later change checks.
        MaalVekt2 = 0
        MaalTrigl2 = 0
        MaalLDL2 = 0
        MaalRatio2 = 0
        MaalSystBT2 = 0
        MaalDiasBT2 = 0
        '
        Dim i As Integer
        Dim felt As String
        Dim tblDiab As DAO.Recordset
        '
        Dim strMeldS As String = ""
        Dim strMeldO As String = ""
        '
        xMLhistorikk.Initialize()
        ' ReDim without Preserve to the same length clears every slot. Without it, a column that
        ' is null in this record would leave the previous form's value in its slot, because the
        ' reads below assign only non-null values.
        ReDim xMLhistorikk(xMLhistorikk.Length - 1)
        '
        AApneDB() ' Må åpne, - vi leser rett fra  NOKL2skj.mdb!!!
        '
        SQLsetn = "SELECT * FROM tblPeldevioDiab WHERE PasID=" & mPasID & " AND SkjemaEndret=#" & (strDato) & "# ;"
        Try
            ' A dynaset over the matching rows; the fields below are read from the current record,
            ' so the caller must pass a patient and date for which a saved form exists.
            tblDiab = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "VALNEVIK diabetesskjema")
            Try
                ' On failure the form is disposed, pending window messages are processed by
                ' DoEvents, and Application.Exit followed by End stops the program. The caller
                ' never gets control back in that case.
                PeldevioDiab.DefInstance.Dispose()
            Catch
            End Try
            System.Windows.Forms.Application.DoEvents()
            System.Windows.Forms.Application.Exit()
            End
        End Try
        '
        With tblDiab
            Skjemavalg = "O" ' Skjemavalget settes som foreleggende problem
            '
            i = 0
            felt = "Samtykke"
            ' Every column uses the same pattern: a non-null value is copied into its slot, and a
            ' null leaves the slot as cleared by the ReDim.
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "DiabType"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "DiagAar"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "Kurs"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "Hoyde"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "Risiko"
            ' Risiko alone is set to an empty string when null, so txtRisiko is always given a
            ' string rather than the cleared slot value.
            If Not IsDBNull(.Fields(felt).Value) Then
                xMLhistorikk(i) = .Fields(felt).Value
            Else
                xMLhistorikk(i) = ""
            End If
            ' Risiko sits in slot 5 without a following increment, so the block of checks starts
            ' at a fixed slot 6 to match the display side.
            i = 6
            felt = "ktrBT"
            If Not IsDBNull(.Fields(felt).Value) Then
                ' The column holds a value and an extra text separated by '#'. For "140/85#abc",
                ' slot 6 gets "140/85" and strMeldS gets "abc". With no '#' only ct(0) exists and
                ' strMeldS stays "".
                Dim ct As String() = .Fields(felt).Value.ToString.Split("#"c)
                xMLhistorikk(i) = ct(0)
                If ct.Length > 1 Then strMeldS = ct(1)
            End If
            i = i + 1
            felt = "ktrVekt"
            If Not IsDBNull(.Fields(felt).Value) Then
                ' Same split as ktrBT; the text after '#' goes to strMeldO, which is shown later
                ' in tlblVektDato.
                Dim ct As String() = .Fields(felt).Value.ToString.Split("#"c)
                xMLhistorikk(i) = ct(0)
                If ct.Length > 1 Then strMeldO = ct(1)
            End If
            i = i + 1
            felt = "ktrBMI"
            If Not IsDBNull(.Fields(felt).Value) Then
                ' Only the part before '#' is kept for BMI; any text after it is dropped.
                Dim ct As String() = .Fields(felt).Value.ToString.Split("#"c)
                xMLhistorikk(i) = ct(0)
            End If
            i = i + 1
            felt = "ktrMidje"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "ktrFotpuls"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "ktrVibra"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "ktrEgenktr"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "ktrRoyk"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            ' Two long smoking answers are shortened before display. A null column leaves the slot
            ' cleared, and neither replacement matches.
            If xMLhistorikk(i) = "eks-dagligrøyker" Then xMLhistorikk(i) = "x-dagligrøyk"
            If xMLhistorikk(i) = "aldri røykt daglig" Then xMLhistorikk(i) = "aldri daglig"
            i = i + 1
            felt = "ktrMosjon"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "ktrOye"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1

            felt = "ktrIndremed"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            ' ktrIndremed filled slot 16, so heredity starts at fixed slot 17.
            i = 17
            felt = "arvForeldreBarn"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "arvHjerteslekt"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "arvEtnisk"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = 20
            '
            felt = "behKost"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "behMet"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "behSU"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "behGlit"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            ' The second increment leaves slot 24 unfilled, so behAndreD lands in 25. The display
            ' side steps twice at the same place to stay aligned.
            i = i + 1
            felt = "behAndreD"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "behAndreD_Start"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "behIns"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "behTromb"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "behWarfarin"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "behLipid"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "behACE"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "behAntallBT"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            ' behAntallBT filled slot 32, so complications start at fixed slot 33 and run through
            ' kplHypoglyk at 46.
            i = 33
            '
            felt = "kplHjerte"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplKoronarDebut"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplAtrieflimmer"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplHjerne"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplHjerneslagDebut"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplRetinopati"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplLaser"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplSyn"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplNyrepat"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplNevropati"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplSirkulasjon"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplAmputasjon"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplSaar"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "kplHypoglyk"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            '
            i = 47
            felt = "malHbA1c"
            If Not IsDBNull(.Fields(felt).Value) Then
                ' Commas become points and '%' is dropped because Val only reads '.' as a decimal
                ' point. "7,5 %" becomes "7.5", which converts to (7.5 - 2.152) / 0.09148 ≈ 58.46
                ' and shows as "58". Without the replacement, Val("7,5") gives 7. Text that Val
                ' reads as 0 falls to the Else branch and is kept as stored.
                Dim tempStr As String = .Fields(felt).Value.ToString.Replace(",", ".").Replace("%", "").Trim
                Dim tempDbl As Double = Val(tempStr)
                If tempDbl > 0 AndAlso tempDbl < 20 Then
                    ' Stored values above 0 and below 20 are converted and rounded to a whole number, e.g. 7
                    ' gives (7 - 2.152) / 0.09148 ≈ 53.0, shown as "53". Values of 20 or more are
                    ' kept exactly as stored.
                    tempDbl = (tempDbl - 2.152) / 0.09148 ' IFCC -> DCCT!!
                    xMLhistorikk(i) = tempDbl.ToString("##0")
                Else
                    xMLhistorikk(i) = .Fields(felt).Value
                End If
            End If
            i = i + 1
            felt = "malKolRatio"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "malLDL"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "malTrigl"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "malBT"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "malVekt"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            '
            i = 55
            ' The targets end at malVekt in slot 52; the fields from Fkort onward fill slots 55 to
            ' 61 in read order.
            felt = "Fkort"
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "GLP1" ' 2022 01 28 Ny
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "DPP4" ' 2022 01 28 Ny
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1
            felt = "SGLT2" ' 2022 01 28 Ny
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1

            felt = "InsulinAdm" ' 2022 04 Ny
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1

            felt = "AmputasjonDebut" ' 2023 Ny
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            i = i + 1

            felt = "FedmeKirurgi" ' 2023 Ny
            If Not IsDBNull(.Fields(felt).Value) Then xMLhistorikk(i) = .Fields(felt).Value
            ' Slots 62 and 63 take the texts split off ktrBT and ktrVekt, or "" when those columns
            ' were null or had no '#'.
            i = 62
            xMLhistorikk(i) = strMeldS ' Special
            i = 63
            xMLhistorikk(i) = strMeldO ' Special
            '
        End With
        '
        '
        ' Må ha på NO, Motag -  Men Ikke NAV!
        i = 0
        ' Unanswered choice fields are shown as "?" so they are visibly unset on the form. The
        ' changed value is also written back into the slot.
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblSamtykke.Caption = xMLhistorikk(i)
        i = i + 1
        ' Diabetes type and diagnosis year get no "?" default and are shown as read, blank when
        ' the column was null.
        PeldevioDiab.DefInstance.lblDiabType.Caption = xMLhistorikk(i)
        i = i + 1
        PeldevioDiab.DefInstance.txtDiagAar.Text = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblKurs.Caption = xMLhistorikk(i) ' 3
        i = i + 1
        PeldevioDiab.DefInstance.txtHoyde.Text = xMLhistorikk(i)
        i = i + 1
        PeldevioDiab.DefInstance.txtRisiko.Text = xMLhistorikk(i)
        ' Fixed slot 6 again, matching the reading side.
        i = 6
        PeldevioDiab.DefInstance.txtBT.Text = xMLhistorikk(i)
        i = i + 1
        PeldevioDiab.DefInstance.txtVekt.Text = xMLhistorikk(i)
        i = i + 1
        PeldevioDiab.DefInstance.txtKMI.Text = xMLhistorikk(i)
        i = i + 1
        PeldevioDiab.DefInstance.txtMidje.Text = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblFotpuls.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblVibra.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblEgenktr.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblRoyk.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblMosjon.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblOye.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblIndremed.Caption = xMLhistorikk(i)
        i = 17
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblForeldreBarn.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblHjerteslekt.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblEtnisk.Caption = xMLhistorikk(i)
        i = 20
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblKost.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblMet.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblSU.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblGlit.Caption = xMLhistorikk(i)
        i = i + 1
        ' The double step skips slot 24, mirroring the reading side, so behIns is still read from
        ' slot 27.
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblAndreD.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblIns.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblTromb.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblWarfarin.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblLipid.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblACE.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblAntallBT.Caption = xMLhistorikk(i)
        i = 33
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblHjerte.Caption = xMLhistorikk(i)
        i = i + 1
        ' This reassignment keeps onset fields blank instead of "?". It also turns a slot left
        ' cleared by the ReDim into a real empty string before it goes into the caption.
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = ""
        PeldevioDiab.DefInstance.lblKoronarDebut.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblAtrieflimmer.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblHjerne.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = ""
        PeldevioDiab.DefInstance.lblHjerneslagDebut.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblRetinopati.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = ""
        PeldevioDiab.DefInstance.lblLaser.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblSyn.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblNyrepat.Caption = xMLhistorikk(i)
        i = i + 1
        ' Slot 42 (kplNevropati) is read but has no control here; the double step keeps
        ' lblSirkulasjon on slot 43.
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblSirkulasjon.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblAmputasjon.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblSaar.Caption = xMLhistorikk(i)
        i = i + 1
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblHypoglyk.Caption = xMLhistorikk(i)
        i = 47
        ' Tekstnavn is a shared variable that JusterTekst works on, so it must point at the right
        ' text box before each call.
        Tekstnavn = PeldevioDiab.DefInstance.txtM_HbA1c
        Tekstnavn.Text = VB.Trim(xMLhistorikk(i))
        JusterTekst()
        ' The target is read back from the text box after JusterTekst, so the saved baseline
        ' matches what the form displays.
        MaalHbA1c2 = SjkNum(PeldevioDiab.DefInstance.txtM_HbA1c.Text)
        i = i + 1
        Tekstnavn = PeldevioDiab.DefInstance.txtM_KolRatio
        Tekstnavn.Text = VB.Trim(xMLhistorikk(i))
        JusterTekst()
        MaalRatio2 = SjkNum(PeldevioDiab.DefInstance.txtM_KolRatio.Text)
        i = i + 1
        Tekstnavn = PeldevioDiab.DefInstance.txtM_LDL
        Tekstnavn.Text = VB.Trim(xMLhistorikk(i))
        JusterTekst()
        MaalLDL2 = SjkNum(PeldevioDiab.DefInstance.txtM_LDL.Text)
        i = i + 1
        Tekstnavn = PeldevioDiab.DefInstance.txtM_Trigl
        Tekstnavn.Text = VB.Trim(xMLhistorikk(i))
        JusterTekst()
        MaalTrigl2 = SjkNum(PeldevioDiab.DefInstance.txtM_Trigl.Text)
        i = i + 1
        ' A blood pressure target is kept only in the form "systolic/diastolic"; anything else
        ' clears the box, and both BT baselines stay 0.
        If VB.Trim(xMLhistorikk(i)).Length > 0 Then
            Dim t4 As Integer = InStr(VB.Trim(xMLhistorikk(i)), "/")
            If t4 > 0 Then
                Tekstnavn = PeldevioDiab.DefInstance.txtM_BT
                Tekstnavn.Text = xMLhistorikk(i)
                JusterTekst()
                ' For "140/85", InStr returns 4, so Left takes "140" and Mid from position 5 takes
                ' "85".
                MaalSystBT2 = SjkNum(VB.Left(VB.Trim(xMLhistorikk(i)), t4 - 1))
                MaalDiasBT2 = SjkNum(VB.Mid(VB.Trim(xMLhistorikk(i)), t4 + 1))
            Else
                PeldevioDiab.DefInstance.txtM_BT.Text = ""
            End If
        Else
            PeldevioDiab.DefInstance.txtM_BT.Text = ""
        End If
        i = i + 1
        Tekstnavn = PeldevioDiab.DefInstance.txtM_Vekt
        Tekstnavn.Text = VB.Trim(xMLhistorikk(i))
        JusterTekst()
        MaalVekt2 = SjkNum(PeldevioDiab.DefInstance.txtM_Vekt.Text)
        i = 53
        ' Each flag starts at 0; if the slot text cannot be converted to a number, the exception
        ' is swallowed and the flag stays 0.
        BekreftetS = 0
        Try
            BekreftetS = xMLhistorikk(i)
        Catch
        End Try
        i = 54
        BekreftetO = 0
        Try
            BekreftetO = xMLhistorikk(i)
        Catch
        End Try
        ' When BekreftetO is 1, the confirm label and button are hidden.
        If BekreftetO = 1 Then
            PeldevioDiab.DefInstance.lblBekreft.Visible = False
            PeldevioDiab.DefInstance.btnBekreft.Visible = False
        End If
        ' Nye, (2015)
        i = 55
        ' Same "?" default as the earlier choice fields, for slots 55 to 61.
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblFkort.Caption = xMLhistorikk(i)
        i = 56
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblGLP1.Caption = xMLhistorikk(i)
        i = 57
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblDPP4.Caption = xMLhistorikk(i)
        i = 58
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblSGLT2.Caption = xMLhistorikk(i)
        i = 59
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblInsulinAdm.Caption = xMLhistorikk(i)
        i = 60
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblAmputasjonDebut.Caption = xMLhistorikk(i)
        i = 61
        If xMLhistorikk(i) = "" Then xMLhistorikk(i) = "?"
        PeldevioDiab.DefInstance.lblFedme.Caption = xMLhistorikk(i)
        i = 62
        ' strMeldS and strMeldO are used directly. They hold the same text as slots 62 and 63, so
        ' setting i here has no effect on the result.
        PeldevioDiab.DefInstance.tlblBTdato.Text = strMeldS ' Hva, om vi vil...
        i = 63
        PeldevioDiab.DefInstance.tlblVektDato.Text = strMeldO ' Hva, om vi vil...

        '
        ' Må ha på NO, Motag -  Men Ikke NAV! NB!
        '
        '
        tblDiab.Close()
        tblDiab = Nothing
        '
        LukkDB()
        OppdaterActiveCaption()
        PeldevioDiab.DefInstance.chkFastMed.Visible = False
        ' ControlLockStatus(False) runs only when Historikk changes from False to True. Loading
        ' another history form while one is showing skips it.
        If Not Historikk Then ControlLockStatus(False)
        Historikk = True
    End Sub
End Module
