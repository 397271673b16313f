' Turns the current answers on the PeldevioDiab diabetes form into a Norwegian free-text summary.
' The function reads label captions, text boxes and the module-level latest lab values (SistLdl,
' SistHbA1c, SistACR and their dates) and appends them to one growing string. That string is also
' the formatting state: before each addition the code checks whether it ends with ".", ", " or
' vbNewLine to decide whether a space, period or line break is needed. Because of this, the order
' of the blocks sets the punctuation of the result.
Partial Module modSkjSjekk


    ''' <summary>
    ''' Builds the note from the captions and text boxes on PeldevioDiab in four sections: basic data,
    ''' risk factors, annual check and treatment. In most fields "?" and "vet ikke" produce no text.
    ''' Sentences are joined by adding a space after a period, and lists are joined with ", ", where
    ''' the last comma is turned into a period.
    ''' </summary>
    Public Function LagNotat(ByVal SkjemaNavn As String) As String
        ' The heading is always written, so the result is never empty even if every field is blank
        ' or unknown.
        Dim ret As String = "Oppsummering fra VALNEVIK diabetesskjema" & vbNewLine
        Dim tekst As String = ""
        Dim txt As String = ""
        ' arr holds the month/two-digit-year parts of date captions; monofilament keeps the sensor
        ' result apart so it can be combined with foot pulse later.
        Dim arr(), monofilament As String
        Dim dream() As String

        ret = ret & "Basisdata og komplikasjoner:" & vbNewLine

        ' Later InStr checks override earlier ones, and InStr is case-sensitive. A caption that
        ' matches none of these is written verbatim.
        tekst = PeldevioDiab.DefInstance.lblDiabType.Caption
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = "Diabetestype ukjent."
        If InStr(tekst, "annen") > 0 Then tekst = "Annen diabetes."
        If InStr(tekst, "type 1") > 0 Then tekst = "Type 1 -diabetes."
        If InStr(tekst, "type 2") > 0 Then tekst = "Type 2 -diabetes."
        If tekst <> "" Then
            ret = ret & tekst
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.txtDiagAar.Text
        If tekst <> "" Then
            ' A space is added only when the previous text ends a sentence, so the first item
            ' after the section heading's line break gets no leading space.
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & "Debut " & tekst & "."
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblFkort.Caption
        If tekst = "?" Then tekst = ""
        If tekst <> "" Then
            ' A caption like "03/27" becomes "Førerkort gyldig til mars 2027." The month names
            ' here are lower case, unlike the eye-exam block below. "nei" gives "Har ikke
            ' førerkort."; any other caption without "/" is appended unchanged.
            If InStr(tekst, "/") > 0 Then
                arr = tekst.Split("/")
                If arr(0) = "01" Then arr(0) = "januar"
                If arr(0) = "02" Then arr(0) = "februar"
                If arr(0) = "03" Then arr(0) = "mars"
                If arr(0) = "04" Then arr(0) = "april"
                If arr(0) = "05" Then arr(0) = "mai"
                If arr(0) = "06" Then arr(0) = "juni"
                If arr(0) = "07" Then arr(0) = "juli"
                If arr(0) = "08" Then arr(0) = "august"
                If arr(0) = "09" Then arr(0) = "september"
                If arr(0) = "10" Then arr(0) = "oktober"
                If arr(0) = "11" Then arr(0) = "november"
                If arr(0) = "12" Then arr(0) = "desember"
                ' CInt throws if the part after "/" is not numeric, so this block relies on the
                ' caption being exactly MM/YY.
                If CInt(arr(1)) < 50 Then arr(1) = "20" & arr(1) Else arr(1) = "20" & arr(1)
                tekst = "Førerkort gyldig til " & arr(0) & " " & arr(1) & "."
            ElseIf tekst.ToLower = "nei" Then
                tekst = "Har ikke førerkort."
            End If
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & tekst
        End If
        If ret.EndsWith(", ") Then
            ret = Left(ret, ret.Length - 2) & "."
        End If

        tekst = ""
        ' Same pattern for each yes/no complication below: "ja" gives a fixed sentence, "nei", "?"
        ' and "vet ikke" give nothing, and any other caption is appended as it stands.
        tekst = PeldevioDiab.DefInstance.lblHjerte.Caption
        If tekst = "ja" Then tekst = "Koronarsyk."
        If tekst = "nei" Then tekst = ""
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""
        If tekst <> "" Then
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & tekst
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblAtrieflimmer.Caption
        If tekst = "ja" Then tekst = "Atrieflimmer."
        If tekst = "nei" Then tekst = ""
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""
        If tekst <> "" Then
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & tekst
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblHjerne.Caption
        If tekst = "ja" Then tekst = "Hjerneslag."
        If tekst = "nei" Then tekst = ""
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""
        If tekst <> "" Then
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & tekst
        End If

        tekst = ""
        ' Both laser-related answers report retinopathy; only the treatment status differs.
        tekst = PeldevioDiab.DefInstance.lblRetinopati.Caption
        If tekst = "laserbeh." Then tekst = "Laserbehandlet retinopati."
        If tekst = "ikke laser" Then tekst = "Ikke laserbehandlet retinopati."
        If tekst = "nei" Then tekst = ""
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""
        If tekst <> "" Then
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & tekst
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblSyn.Caption
        If tekst = "ja" Then tekst = "Nedsatt syn."
        If tekst = "nei" Then tekst = ""
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""
        If tekst <> "" Then
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & tekst
        End If

        tekst = ""
        ' Each kidney stage maps to its own sentence; "nei", "vet ikke" and "?" add nothing.
        tekst = PeldevioDiab.DefInstance.lblNyrepat.Caption
        If tekst = "nei" Then tekst = ""
        If tekst = "tidl. mikroalb." Then tekst = "Tidligere mikroalbuminuri."
        If tekst = "mikroalb." Then tekst = "Mikroalbuminuri."
        If tekst = "proteinuri" Then tekst = "Proteinuri."
        If tekst = "dialyse" Then tekst = "Dialysebehandlet."
        If tekst = "nyretranspl." Then tekst = "Nyretransplantert."
        If tekst = "vet ikke" Then tekst = ""
        If tekst = "?" Then tekst = ""
        If tekst <> "" Then
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & tekst
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblSirkulasjon.Caption
        If tekst = "nei" Then tekst = ""
        If tekst = "ja" Then tekst = "Karsyk."
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""
        If tekst <> "" Then
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & tekst
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblAmputasjon.Caption
        If tekst = "nei" Then tekst = ""
        If tekst = "fot tom. ankel" Then tekst = "Amputert under ankel."
        If tekst = "over ankel" Then tekst = "Amputert over ankel."
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""
        If tekst <> "" Then
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & tekst
        End If

        tekst = ""
        ' One foot ulcer and several foot ulcers both produce the same sentence, so the count is
        ' not in the note.
        tekst = PeldevioDiab.DefInstance.lblSaar.Caption
        If tekst = "nei" Then tekst = ""
        If tekst = "ja, en gang" Then tekst = "Tidligere fotsår."
        If tekst = "ja, flere ggr." Then tekst = "Tidligere fotsår."
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""
        If tekst = "aldri" Then tekst = ""
        If tekst <> "" Then
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & tekst
        End If

        tekst = ""
        ' Consent goes on its own line. tekst is still empty here, so the following block adds
        ' nothing.
        If PeldevioDiab.DefInstance.lblSamtykke.Caption = "ja" Then
            ret = ret & vbNewLine & "Pasienten har samtykket til registrering i diabetesregisteret."
        End If
        If tekst <> "" Then
            If ret.EndsWith(".") Then ret = ret & " "
            ret = ret & tekst
        End If

        ret = ret & vbNewLine & "Risikofaktorer:" & vbNewLine

        tekst = ""
        ' Height, weight and BMI are chained on one line. Example: 180, 75 and 23.1 give "Høyde
        ' 180 cm, vekt 75 kg, KMI 23.1 kg/m2."
        tekst = PeldevioDiab.DefInstance.txtHoyde.Text
        If tekst <> "" Then
            ret = ret & "Høyde " & tekst & " cm, "
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.txtVekt.Text
        txt = "Vekt "
        ' Weight is lower-cased only when it continues the height clause that ends with ", ".
        If ret.EndsWith(", ") Then txt = "vekt "
        If tekst <> "" Then
            ret = ret & txt & tekst & " kg, "
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.txtKMI.Text
        If tekst <> "" Then
            ret = ret & "KMI " & tekst & " kg/m2."
        End If
        ' The line is broken only after a complete BMI sentence. If BMI is blank, exercise and
        ' smoking continue on the same line after the trailing ", ".
        If ret.EndsWith(".") Then ret = ret & vbNewLine

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblMosjon.Caption
        ' Only the first space-separated token is tested for a number, so "1" gives the singular
        ' form and e.g. "3" gives "Mosjonerer 3 ganger pr. uke, ". An empty caption yields one
        ' empty token, which is not numeric.
        dream = tekst.Split(" ")
        If IsNumeric(dream(0)) Then
            If Int(dream(0)) = 1 Then
                tekst = "Mosjonerer 1 gang pr. uke, "
            Else
                tekst = "Mosjonerer " & dream(0) & " ganger pr. uke, "
            End If
        End If
        'Midlertidig data inntil annet er fastsatt
        If tekst = "fysisk umulig" Then
            tekst = "Fysisk umulig å mosjonere, "
        End If
        If tekst = "nei" Then
            tekst = "Mosjonerer ikke, "
        End If
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""
        If tekst <> "" Then
            ret = ret & tekst
        End If
        'Slutt midlertidig

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblRoyk.Caption
        ' The smoking sentences end with ".", so the trailing-comma fix below applies only when
        ' smoking is blank or unknown.
        If tekst = "aldri daglig" Then tekst = "Aldri røykt daglig."
        If tekst = "x-dagligrøyk" Then tekst = "Eks-dagligrøyker."
        If tekst = "dagligrøyker" Then tekst = "Dagligrøyker."
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""
        If tekst <> "" Then
            ret = ret & tekst
        End If
        ' The ", " left by weight or exercise is turned into a period. Example: "Mosjonerer ikke,
        ' " with no smoking answer becomes "Mosjonerer ikke."
        If ret.EndsWith(", ") Then
            ret = Left(ret, ret.Length - 2) & "."
        End If
        If Not ret.EndsWith(vbNewLine) Then
            ret = ret & vbNewLine
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblHjerteslekt.Caption
        If tekst = "ja" Then tekst = "Tidlig koronarsykdom i familien."
        If tekst = "nei" Then tekst = ""
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""
        If tekst <> "" Then
            ' The family history sentence gets its own line.
            ret = ret & tekst & vbNewLine
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.txtBT.Text
        ' The blood pressure date comes straight from the date text box, unchecked.
        txt = PeldevioDiab.DefInstance.tlblBTdato.Text
        If tekst <> "" Then
            ret = ret & "BT " & tekst & " mmHg (" & txt & "), "
        End If

        tekst = ""
        ' "-1" in the stored latest value suppresses the LDL entry; the same convention is used
        ' for HbA1c and ACR below.
        tekst = SistLdl
        ' The stored date is formatted as dd.MM.yyyy, parsed back with nfno and converted to a
        ' date. Assigning it to the String txt gives the text shown in brackets. This runs even
        ' when the value is "-1", so an unparsable date would throw regardless.
        txt = CDate(Date.Parse(SistLdlDato.ToString("dd.MM.yyyy"), nfno))
        If tekst <> "-1" Then
            ret = ret & "LDL " & tekst & " mmol/l (" & txt & "), "
        End If

        tekst = ""
        tekst = SistHbA1c
        txt = CDate(Date.Parse(SistHbA1cDato.ToString("dd.MM.yyyy"), nfno))
        If tekst <> "-1" Then
            ret = ret & "HbA1c " & tekst & " mmol/mol (" & txt & "), "
        End If

        tekst = ""
        tekst = SistACR
        txt = CDate(Date.Parse(SistACRDato.ToString("dd.MM.yyyy"), nfno))
        If tekst <> "-1" Then
            ' ACR is written without a unit, unlike LDL and HbA1c.
            ret = ret & "ACR " & tekst & " (" & txt & "), "
        End If

        ' Each lab entry ends with ", "; the last one is closed with a period. Example: BT and
        ' HbA1c only gives "BT 130/80 mmHg (...), HbA1c 53 mmol/mol (...)."
        If ret.EndsWith(", ") Then
            ret = Left(ret, ret.Length - 2) & "."
        End If
        ret = ret & vbNewLine & "Årskontroll:" & vbNewLine

        tekst = ""
        ' Foot pulse is only translated here and written together with the monofilament result
        ' below.
        tekst = PeldevioDiab.DefInstance.lblFotpuls.Caption
        If tekst = "ja, begge ft." Then tekst = "Normal fotpuls bilateralt."
        If tekst = "ja, hø. fot" Then tekst = "Fotpuls kun høyre side."
        If tekst = "ja, ve. fot" Then tekst = "Fotpuls kun venstre side."
        If tekst = "nei" Then tekst = "Manglende fotpuls bilateralt."
        If tekst = "ikke us." Then tekst = "Fotpuls er ikke undersøkt."
        If tekst = "?" Then tekst = ""
        If tekst = "vet ikke" Then tekst = ""

        monofilament = ""
        monofilament = PeldevioDiab.DefInstance.lblVibra.Caption
        ' Scores 0/8–3/8 read as strongly suggesting neuropathy, 4/8–6/8 as possible, 7/8–8/8 as
        ' unlikely. Other captions pass through unchanged.
        If monofilament = "0/8" Then
            monofilament = "Monofilamenttest 0/8 tyder sterkt på nevropati."
        End If
        If monofilament = "1/8" Then
            monofilament = "Monofilamenttest 1/8 tyder sterkt på nevropati."
        End If
        If monofilament = "2/8" Then
            monofilament = "Monofilamenttest 2/8 tyder sterkt på nevropati."
        End If
        If monofilament = "3/8" Then
            monofilament = "Monofilamenttest 3/8 tyder sterkt på nevropati."
        End If
        If monofilament = "4/8" Then
            monofilament = "Monofilamenttest 4/8 mulig nevropati."
        End If
        If monofilament = "5/8" Then
            monofilament = "Monofilamenttest 5/8 mulig nevropati."
        End If
        If monofilament = "6/8" Then
            monofilament = "Monofilamenttest 6/8 mulig nevropati."
        End If
        If monofilament = "7/8" Then
            monofilament = "Monofilamenttest 7/8 nevropati usannsynlig."
        End If
        If monofilament = "8/8" Then
            monofilament = "Monofilamenttest 8/8 nevropati usannsynlig."
        End If
        If monofilament = "ikke us." Then monofilament = "Monofilamenttest ikke utført."
        If monofilament = "?" Then monofilament = ""
        If monofilament = "vet ikke" Then monofilament = ""

        'Lagre fotstatus
        If tekst <> "" Then
            ret = ret & "Fotstatus: " & tekst
            If monofilament <> "" Then
                ret = ret & " " & monofilament
            End If
        Else
            If monofilament <> "" Then
                ret = ret & "Fotstatus: " & monofilament
            End If
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblOye.Caption
        ' Works like the driver's licence date but with capitalised months and a century rule:
        ' below 50 means 20xx, otherwise 19xx. Example: "07/98" gives "Juli 1998", "03/15" gives
        ' "Mars 2015".
        If InStr(tekst, "/") > 0 Then
            arr = tekst.Split("/")
            If arr(0) = "01" Then arr(0) = "Januar"
            If arr(0) = "02" Then arr(0) = "Februar"
            If arr(0) = "03" Then arr(0) = "Mars"
            If arr(0) = "04" Then arr(0) = "April"
            If arr(0) = "05" Then arr(0) = "Mai"
            If arr(0) = "06" Then arr(0) = "Juni"
            If arr(0) = "07" Then arr(0) = "Juli"
            If arr(0) = "08" Then arr(0) = "August"
            If arr(0) = "09" Then arr(0) = "September"
            If arr(0) = "10" Then arr(0) = "Oktober"
            If arr(0) = "11" Then arr(0) = "November"
            If arr(0) = "12" Then arr(0) = "Desember"
            If CInt(arr(1)) < 50 Then arr(1) = "20" & arr(1) Else arr(1) = "19" & arr(1)
            tekst = "Siste besøk hos øyelege: " & arr(0) & " " & arr(1) & vbNewLine
        End If
        If tekst = "aldri us." Then tekst = "Siste besøk hos øyelege: aldri undersøkt." & vbNewLine
        ' This variant has no trailing line break; the next block's EndsWith check supplies it.
        If tekst = "vet ikke" Then tekst = "Siste besøk hos øyelege: vet ikke."
        If tekst = "?" Then tekst = ""
        If tekst <> "" Then
            If Not ret.EndsWith(vbNewLine) Then ret = ret & vbNewLine
            ret = ret & tekst
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblEgenktr.Caption
        If tekst = "nei" Then
            tekst = "Egenmåling hyppighet: 0." & vbNewLine
        ElseIf Left(tekst, 2) = "<1" Then
            tekst = "Egenmåling hyppighet: <1 gang/uke." & vbNewLine
        ElseIf tekst = "vet ikke" Then
            tekst = "Egenmåling hyppighet: ukjent." & vbNewLine
        Else
            ' Val reads the leading number of the caption, e.g. Val("2") = 2, giving "2
            ' ganger/uke". A caption not starting with a positive number stays as it is and,
            ' unless it is "?", is appended verbatim.
            If Val(tekst) > 0 Then
                If Val(tekst) = 1 Then
                    tekst = "Egenmåling hyppighet: 1 gang/uke." & vbNewLine
                Else
                    tekst = "Egenmåling hyppighet: " & Val(tekst) & " ganger/uke." & vbNewLine
                End If
            End If
        End If
        If tekst = "?" Then tekst = ""
        If tekst <> "" Then
            If Not ret.EndsWith(vbNewLine) Then ret = ret & vbNewLine
            ret = ret & tekst
        End If

        tekst = ""
        tekst = PeldevioDiab.DefInstance.lblHypoglyk.Caption
        ' Only positive counts are reported. "aldri", "?", "vet ikke" and other non-numeric
        ' captions add nothing.
        If tekst = "aldri" Then
            tekst = ""
        Else
            If Val(tekst) > 0 Then
                If Val(tekst) = 1 Then
                    tekst = "Alvorlig hypoglykemi: 1 gang siste år." & vbNewLine
                Else
                    tekst = "Alvorlig hypoglykemi: " & Val(tekst) & " ganger siste år." & vbNewLine
                End If
                If tekst <> "" Then
                    ' Added without a line-break check because the self-monitoring block normally
                    ' ends with vbNewLine.
                    ret = ret & tekst
                End If
            End If
        End If

        ' Keeps exactly one line break before the treatment heading, whatever the previous block
        ' ended with.
        If ret.EndsWith(vbNewLine) Then
            ret = ret & "Behandling:" & vbNewLine
        Else
            ret = ret & vbNewLine & "Behandling:" & vbNewLine
        End If


        tekst = ""
        ' Diet-only treatment excludes the drug list entirely. Otherwise each marked drug class
        ' adds "Name, ". If none is marked, the bare heading "Antidiabetisk behandling: " is
        ' appended as it stands.
        If PeldevioDiab.DefInstance.lblKost.Caption = "ja" Then
            tekst = "Antidiabetisk behandling: Kun kostregulering."
        Else
            tekst = "Antidiabetisk behandling: "
            ' The three insulin answers come from one caption, so "Insulin, " is added at most
            ' once.
            If PeldevioDiab.DefInstance.lblIns.Caption = "sprøyte/penn" Then
                tekst = tekst & "Insulin, "
            End If
            If PeldevioDiab.DefInstance.lblIns.Caption = "pumpe" Then
                tekst = tekst & "Insulin, "
            End If
            If PeldevioDiab.DefInstance.lblIns.Caption = "ja" Then
                tekst = tekst & "Insulin, "
            End If
            If PeldevioDiab.DefInstance.lblMet.Caption = "ja" Then
                tekst = tekst & "Metformin, "
            End If
            If PeldevioDiab.DefInstance.lblSU.Caption = "ja" Then
                tekst = tekst & "Sulfonylurea, "
            End If
            If PeldevioDiab.DefInstance.lblGlit.Caption = "ja" Then
                tekst = tekst & "Glitazon, "
            End If
            If PeldevioDiab.DefInstance.lblGLP1.Caption = "ja" Then
                tekst = tekst & "GLP-1 analog, "
            End If
            If PeldevioDiab.DefInstance.lblDPP4.Caption = "ja" Then
                tekst = tekst & "DPP4-hemmer, "
            End If
            If PeldevioDiab.DefInstance.lblSGLT2.Caption = "ja" Then
                tekst = tekst & "SGLT2-hemmer, "
            End If
            If PeldevioDiab.DefInstance.lblAndreD.Caption = "ja" Then
                tekst = tekst & "Andre antidiabetika, "
            End If
        End If
        If tekst <> "" Then
            ret = ret & tekst
        End If
        ' Closes the drug list. Example: insulin and metformin give "Antidiabetisk behandling:
        ' Insulin, Metformin."
        If ret.EndsWith(", ") Then
            ret = Left(ret, ret.Length - 2) & "."
        Else
        End If

        tekst = ""
        If PeldevioDiab.DefInstance.lblTromb.Caption = "ja" Then tekst = tekst & "Albyl-E/andre platehemmere, "
        If PeldevioDiab.DefInstance.lblWarfarin.Caption = "ja" Then tekst = tekst & "Antikoagulasjonsbehandling, "
        If PeldevioDiab.DefInstance.lblLipid.Caption = "ja" Then tekst = tekst & "Lipidsenkende, "
        If PeldevioDiab.DefInstance.lblACE.Caption = "ja" Then tekst = tekst & "ACE-hemmer/AII-blokker, "
        ' Blood pressure drug counts: "1" uses the singular noun, "mer enn 5" the plural, and the
        ' caption text itself is used as the number.
        If PeldevioDiab.DefInstance.lblAntallBT.Caption = "mer enn 5" Then tekst = tekst & PeldevioDiab.DefInstance.lblAntallBT.Caption & " blodtrykksenkende medikamenter, "
        If PeldevioDiab.DefInstance.lblAntallBT.Caption = "1" Then tekst = tekst & PeldevioDiab.DefInstance.lblAntallBT.Caption & " blodtrykksenkende medikament, "
        ' This compares text, not numbers, so the single-digit captions "2" to "5" fall in this
        ' range.
        If PeldevioDiab.DefInstance.lblAntallBT.Caption > "1" And PeldevioDiab.DefInstance.lblAntallBT.Caption <= "5" Then tekst = tekst & PeldevioDiab.DefInstance.lblAntallBT.Caption & " blodtrykksenkende medikamenter, "
        If tekst <> "" Then
            ' Other treatment continues on the same line as the diabetes drugs, separated by a
            ' space after the period.
            If ret.EndsWith(".") Then ret = ret & " "
            tekst = "Annen behandling: " & tekst
            ret = ret & tekst
        End If
        ' Turns the last ", " of the other-treatment list into a period.
        If ret.EndsWith(", ") Then
            ret = Left(ret, ret.Length - 2) & "."
        Else
        End If

        tekst = ""
        ' The leading space separates this sentence from the period that ends the preceding
        ' treatment text.
        If PeldevioDiab.DefInstance.lblFedme.Caption = "ja" Then tekst = " Gjennomgått fedmekirurgi."
        If tekst <> "" Then
            ret = ret & tekst
        End If

        ' The note is only returned; the function does not store or display it. SkjemaNavn is not
        ' used in the body.
        Return ret
    End Function

End Module
