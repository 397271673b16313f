' Saves the diabetes form into the tblPeldevioDiab table through DAO. The routine opens the
' database and chooses between editing the open record, when it was created today, and adding a
' new one. It then writes header data (signing doctor, HPR number, program version, dates) and a
' long list of form values into named fields, and calls Update. Most values are read from xML1 by
' a fixed index, so each index must stay paired with its field name; the dates and the
' fixed-medication list come from labels on the form. The recordset is closed before LukkDB closes
' the database that AApneDB opened at the start.
Option Strict Off
Option Explicit On

Imports DAO
Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Writes the diabetes form for the current patient to tblPeldevioDiab. It edits today's form if
	''' one is open, otherwise it adds a new record, fills every field, saves, and closes the
	''' recordset and then the database.
	''' </summary>
	Private Sub LagreDiabData() 'Lagrer data til database
        Dim mDato As String
        ' Holds the field name for the current block; each block sets the index, reads the value,
        ' names the field and writes it.
        Dim mTekst As Object 'Variabelnavn som tas ut av tabel
        Dim Variabelverdi As String 'Verdi for variabel
        ' Decides between Edit and AddNew below; it only becomes True when the seeked record was
        ' created today.
        Dim EditertSkjema As Boolean

        LoggStatus("LagreDiabData. Åpner først database")
        ' The recordset below is opened on dbNOKL2skj right after this call, and LukkDB at the end
        ' of the routine pairs with it.
        AApneDB()

        LoggStatus("LagreDiabData. Database åpnet, Åpner tblPeldevioDiab datasett")

        ' Opened as a table-type recordset because the Index and Seek calls below work only on
        ' that DAO recordset type.
        recPeldevioDiab = dbNOKL2skj.OpenRecordset("tblPeldevioDiab", RecordsetTypeEnum.dbOpenTable)
        With recPeldevioDiab

            ' Reset on every call so a missing or zero AapentSkjemaID always leads to a new
            ' record.
            EditertSkjema = False
            ' With Option Strict Off the ID is converted to Boolean, so a value that converts to
            ' False, such as zero, skips the lookup entirely.
            If AapentSkjemaID Then 'Vi har først sjekket om det finnes
                LoggStatus("LagreDiabData. ÅpentSkjemaID=" & AapentSkjemaID.ToString)
                .Index = "SkjemaID"
                .Seek("=", AapentSkjemaID)

                ' A form opened on an earlier day is not overwritten: a new record is added and
                ' today's date becomes its SkjemaLaget. Only a record created today is edited in
                ' place.
                If recPeldevioDiab.Fields("SkjemaLaget").Value = DagensDato Then EditertSkjema = True Else EditertSkjema = False

                LoggStatus("LagreDiabData. Editerer eksisterende skjema:" & EditertSkjema.ToString)
            End If


            If EditertSkjema = True Then
                LoggStatus("LagreDiabData. Editerer")
                .Edit()
            Else
                LoggStatus("LagreDiabData. Lag ny record")
                ' PasID and SkjemaLaget are set only for new records, so an edited record keeps
                ' its original patient and creation date.
                .AddNew()
                recPeldevioDiab.Fields("SkjemaLaget").Value = DagensDato
                ' Apostrophes are stripped from the patient ID before it is stored, for example
                ' O'Hara becomes OHara.
                recPeldevioDiab.Fields("PasID").Value = mPasID.ToString.Replace("'", "")
            End If

            recPeldevioDiab.Fields("OperatorID").Value = AppDocID
            ' The closing date is stamped only when the user saves and closes; otherwise an edited
            ' record keeps whatever SkjemaAvsluttet it already had. SkjemaEndret is refreshed on
            ' every save.
            If LagreAvslutt = True Then recPeldevioDiab.Fields("SkjemaAvsluttet").Value = DagensDato
            recPeldevioDiab.Fields("SkjemaEndret").Value = DagensDato

            '********************************************************
            'Her skjer datafangst for ulike variabler til databasen'** mTekst alltid navn fra skjema
            '********************************************************
            LoggStatus("LagreDiabData. Fyller skjema med variabler.")
            Variabelverdi = Trim(LegeSign)
            ' For a co-worker signature, SkjemaLege is stored when set. Only then is the HPR
            ' number written, and only if SkjemaLegeHPR is non-empty, so an edited record can keep
            ' its old HPRnr. Without SkjemaLege, the logged-in signature gets an "_m" suffix, for
            ' example ABC becomes ABC_m, together with mHPR.
            If Medarbeider Then 'Hvis det er en medarbeider som signerer skjemaet så stemmer ikke legene opplysninger i databasen. Vi legger derfor inn signert lege i fritekst feltet
                If SkjemaLege <> "" Then 'Finnes SkjemaLege får han sin egen signatur
                    recPeldevioDiab.Fields("LegeSign").Value = SkjemaLege
                    If SkjemaLegeHPR <> "" Then recPeldevioDiab.Fields("HPRnr").Value = SkjemaLegeHPR
                Else
                    recPeldevioDiab.Fields("LegeSign").Value = LegeSign & "_m"
                    recPeldevioDiab.Fields("HPRnr").Value = mHPR
                End If
            Else
                If IsDBNull(LegeSign) Then LegeSign = " "
                ' An empty signature is replaced by a single space, so LegeSign always receives a
                ' non-empty string in this branch.
                If LegeSign = "" Then LegeSign = " "
                recPeldevioDiab.Fields("LegeSign").Value = LegeSign
                recPeldevioDiab.Fields("HPRnr").Value = mHPR
            End If
            ' The stored version is the running application's ProductVersion with the prefix
            ' "ID_". EPJversjon is always written as a single space.
            recPeldevioDiab.Fields("Versjon").Value = "ID_" & Application.ProductVersion
            recPeldevioDiab.Fields("EPJversjon").Value = " "
            Dim intKat As Integer = 0
            mDato = ""


            '************************************************************************************************************************************
            'Nytt skjema basert på objektdata
            '************************************************************************************************************************************
            recPeldevioDiab.Fields("SkjemaValg").Value = "O" 'To skjematyper: O, og S
            intKat = 0
            ' Each block from here reads xML1 at the current intKat; changing the order or
            ' numbering of xML1 shifts values into the wrong fields.
            Variabelverdi = xML1(intKat)
            mTekst = "Samtykke"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 1
            Variabelverdi = xML1(intKat)
            mTekst = "DiabType"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 2
            Variabelverdi = xML1(intKat)
            mTekst = "DiagAar"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            ' Fields followed by this check are set to Null when the form value is empty. The
            ' other fields receive the empty string exactly as read.
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            intKat = 3
            Variabelverdi = xML1(intKat)
            mTekst = "Kurs"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 4
            Variabelverdi = xML1(intKat)
            mTekst = "Hoyde"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            intKat = 5
            Variabelverdi = xML1(intKat)
            mTekst = "Risiko"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            'Blodtrykksdatoer må skrives inn i databasen sammen med verdien
            intKat = 6
            Variabelverdi = xML1(intKat)
            mTekst = "KtrBT"
            ' When a blood-pressure date label is filled, the value is stored as value#date, for
            ' example 140/80 becomes 140/80# followed by the date extracted from the label text.
            ' Without a date the bare value is stored.
            If tlblBTdato.Text.Trim <> "" Then recPeldevioDiab.Fields(mTekst).Value = Variabelverdi & "#" & ExtractDateFromString(tlblBTdato.Text) Else recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            ' The empty check runs after the composed write, so an empty value always ends as Null
            ' even when a date label is present.
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            'Vektdatoer må skrives inn i databasen sammen med verdien
            intKat = 7
            Variabelverdi = xML1(intKat)
            mTekst = "ktrVekt"
            ' Weight uses the same value#date form, with the date taken from tlblVektDato.
            If tlblVektDato.Text.Trim <> "" Then recPeldevioDiab.Fields(mTekst).Value = Variabelverdi & "#" & ExtractDateFromString(tlblVektDato.Text) Else recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            'Vektdatoer må skrives inn i databasen sammen med verdien
            intKat = 8
            Variabelverdi = xML1(intKat)
            mTekst = "KtrBMI"
            ' BMI is paired with the weight date label, not a label of its own, so weight and BMI
            ' always carry the same date.
            If tlblVektDato.Text.Trim <> "" Then recPeldevioDiab.Fields(mTekst).Value = Variabelverdi & "#" & ExtractDateFromString(tlblVektDato.Text) Else recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            intKat = 9
            Variabelverdi = xML1(intKat)
            mTekst = "KtrMidje"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            intKat = 10
            Variabelverdi = xML1(intKat)
            mTekst = "KtrFotpuls"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 11
            Variabelverdi = xML1(intKat)
            mTekst = "KtrVibra"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 12
            Variabelverdi = xML1(intKat)
            mTekst = "KtrEgenktr"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 13
            Variabelverdi = xML1(intKat)
            mTekst = "KtrRoyk"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 14
            Variabelverdi = xML1(intKat)
            mTekst = "KtrMosjon"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 15
            Variabelverdi = xML1(intKat)
            mTekst = "KtrOye"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 16
            Variabelverdi = xML1(intKat)
            mTekst = "KtrIndremed"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 17
            Variabelverdi = xML1(intKat)
            mTekst = "ArvForeldreBarn"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 18
            Variabelverdi = xML1(intKat)
            mTekst = "ArvHjerteslekt"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 19
            Variabelverdi = xML1(intKat)
            mTekst = "ArvEtnisk"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 20
            Variabelverdi = xML1(intKat)
            mTekst = "BehKost"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 21
            Variabelverdi = xML1(intKat)
            mTekst = "BehMet"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 22
            Variabelverdi = xML1(intKat)
            mTekst = "BehSU"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 23
            Variabelverdi = xML1(intKat)
            mTekst = "BehGlit"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 24

            intKat = 25
            Variabelverdi = xML1(intKat)
            mTekst = "BehAndreD"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 26
            Variabelverdi = xML1(intKat)
            mTekst = "BehAndreD_Start"
            ' BehAndreD_Start is always written as a single space, whatever xML1(26) holds.
            recPeldevioDiab.Fields(mTekst).Value = " "

            intKat = 27
            Variabelverdi = xML1(intKat)
            mTekst = "BehIns"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 28
            Variabelverdi = xML1(intKat)
            mTekst = "BehTromb"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 29
            Variabelverdi = xML1(intKat)
            mTekst = "BehWarfarin"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 30
            Variabelverdi = xML1(intKat)
            mTekst = "BehLipid"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 31
            Variabelverdi = xML1(intKat)
            mTekst = "BehACE"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 32
            Variabelverdi = xML1(intKat)
            mTekst = "BehAntallBT"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 33
            Variabelverdi = xML1(intKat)
            mTekst = "KplHjerte"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 34
            Variabelverdi = xML1(intKat)
            mTekst = "KplKoronardebut"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            ' Debut fields such as this one are also set to Null when empty.
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            intKat = 35
            Variabelverdi = xML1(intKat)
            mTekst = "KplAtrieflimmer"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 36
            Variabelverdi = xML1(intKat)
            mTekst = "KplHjerne"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 37
            Variabelverdi = xML1(intKat)
            mTekst = "KplHjerneslagDebut"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            intKat = 38
            Variabelverdi = xML1(intKat)
            mTekst = "KplRetinopati"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 39
            Variabelverdi = xML1(intKat)
            mTekst = "KplLaser"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            intKat = 40
            Variabelverdi = xML1(intKat)
            mTekst = "KplSyn"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 41
            Variabelverdi = xML1(intKat)
            mTekst = "KplNyrepat"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 42
            Variabelverdi = xML1(intKat)
            mTekst = "KplNevropati"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 43
            Variabelverdi = xML1(intKat)
            mTekst = "KplSirkulasjon"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 44
            Variabelverdi = xML1(intKat)
            mTekst = "KplAmputasjon"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 45
            Variabelverdi = xML1(intKat)
            mTekst = "KplSaar"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 46
            Variabelverdi = xML1(intKat)
            mTekst = "KplHypoglyk"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 47
            Variabelverdi = xML1(intKat)
            mTekst = "MalHbA1c"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            ' The target values (Mal...) all fall back to Null when the form left them empty.
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            intKat = 48
            Variabelverdi = xML1(intKat)
            mTekst = "MalKolRatio"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            intKat = 49
            Variabelverdi = xML1(intKat)
            mTekst = "MalLDL"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value


            intKat = 50
            Variabelverdi = xML1(intKat)
            mTekst = "MalTrigl"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            intKat = 51
            Variabelverdi = xML1(intKat)
            mTekst = "MalBT"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            intKat = 52
            Variabelverdi = xML1(intKat)
            mTekst = "MalVekt"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi
            If Variabelverdi = "" Then .Fields(mTekst).Value = System.DBNull.Value

            mTekst = "S1"
            ' S1 is 1 whenever BekreftetO equals 1; otherwise it takes BekreftetS. For example,
            ' BekreftetO = 0 with BekreftetS = 1 stores S1 = 1.
            If BekreftetO = 1 Then recPeldevioDiab.Fields(mTekst).Value = 1 Else recPeldevioDiab.Fields(mTekst).Value = BekreftetS

            mTekst = "S2"
            ' S2 to S4 and O2 to O6 are always written as 1; only S1 and O1 depend on the
            ' confirmation values.
            recPeldevioDiab.Fields(mTekst).Value = 1

            mTekst = "S3"
            recPeldevioDiab.Fields(mTekst).Value = 1

            mTekst = "S4"
            recPeldevioDiab.Fields(mTekst).Value = 1

            mTekst = "O1"
            recPeldevioDiab.Fields(mTekst).Value = BekreftetO

            mTekst = "O2"
            recPeldevioDiab.Fields(mTekst).Value = 1

            mTekst = "O3"
            recPeldevioDiab.Fields(mTekst).Value = 1

            mTekst = "O4"
            recPeldevioDiab.Fields(mTekst).Value = 1

            mTekst = "O5"
            recPeldevioDiab.Fields(mTekst).Value = 1

            mTekst = "O6"
            recPeldevioDiab.Fields(mTekst).Value = 1


            intKat = 55
            Variabelverdi = xML1(intKat)
            mTekst = "Fkort"
            ' Fkort gets a single space instead of Null when empty, unlike the Null-fallback
            ' fields above.
            If Variabelverdi = "" Then Variabelverdi = " "
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 56
            Variabelverdi = xML1(intKat)
            mTekst = "GLP1"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 57
            Variabelverdi = xML1(intKat)
            mTekst = "DPP4"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 58
            Variabelverdi = xML1(intKat)
            mTekst = "SGLT2"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 59
            Variabelverdi = xML1(intKat)
            mTekst = "InsulinAdm"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 60
            Variabelverdi = xML1(intKat)
            mTekst = "AmputasjonDebut"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 61
            Variabelverdi = xML1(intKat)
            mTekst = "FedmeKirurgi"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            intKat = 62

            intKat = 63
            ' The fixed-medication list is read from the label text, not from xML1.
            Variabelverdi = lblFasteMedisiner.Text.Trim
            mTekst = "FasteMedisiner"
            ' Longer texts are cut to 199 characters plus a "+" marker, so the stored value never
            ' exceeds 200 characters. A 250-character list becomes its first 199 characters
            ' followed by "+".
            If Variabelverdi.Length > 200 Then Variabelverdi = Variabelverdi.Substring(0, 199) & "+"
            recPeldevioDiab.Fields(mTekst).Value = Variabelverdi

            LoggStatus("LagreDiabData. Fylt datasett med variabler, oppdaterer databasen.")
            Try
                ' A failed Update is only shown in a message box. Execution then continues, so the
                ' recordset and database are still closed and the caller gets no sign that nothing
                ' was saved.
                .Update()
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try


            ' The recordset is closed inside the With block, before LukkDB closes the database it
            ' belongs to.
            .Close()
        End With

        LoggStatus("LagreDiabData. Databasen oppdatert, lukker databasen.")
        LukkDB()
        LoggStatus("LagreDiabData. Databasen lukket.")
        ' Lets the form process pending window messages before control returns to the caller.
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
