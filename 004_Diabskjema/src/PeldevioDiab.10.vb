' Builds a lab-result history grid. ByggGrid reads the temporary lab table named after LegeSign,
' newest first, and groups the results by day into rows of a 2-D string array. For each kind of
' result it also keeps the newest value from the last two years in form-level Sist* fields. The
' array is then written transposed into a newly created tmpLx_ table, one record per kind of
' result and one field per date, and that table is read back into the Ark grid. The latest blood
' pressure and weight from the current year go into their text boxes, and BeregnBMI turns the
' height and weight boxes into a BMI.
Imports VB = Microsoft.VisualBasic
Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' The tmpLab_ table for LegeSign must exist. AApneDB is called before the table is read, and
	''' LukkDB after the grid is filled. Rows of arrX are days (0 to 20) and columns are kinds of
	''' result (0 to 10): 0 date, 1 HbA1c, 2 Kol/Hdl, 3 Ldl, 4 Trig, 5 Syst/Diast, 6 Vekt, 8 the
	''' labtype 6 value, 9 REGFR and 10 labtype 13. Column 7 is not filled here.
	''' </summary>
	Private Sub ByggGrid()
		
		Dim Dato As Date
        Dim BTdt As Integer
        Dim hovedR As Short
		Dim Kol, Hdl As Single
        Dim arrX(,) As String
        Dim Fnavn As String
        Dim inrekke As Boolean
        ReDim arrX(20, 10)
		
		' The status text and DoEvents keep the message window painted while the records are read.
		frmMelding.DefInstance.lblMelding.Text = "Henter mellomlagring ..." 
		frmMelding.DefInstance.Refresh() 
		
		System.Windows.Forms.Application.DoEvents() 

        Dim FraDato, TilDato As Date

        ' Records are not filtered by FraDato; it is only a starting value. Fifty years back is
        ' earlier than any real result, so the first record of a row-starting labtype opens row 0,
        ' and every Sist*Dato starts from it.
        FraDato = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -50, Now)
		Dim Kolonne As Short
        ' Sist* values are taken only from rows dated after TilDato, which means within the last
        ' two years.
        TilDato = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -2, Now)

        AApneDB()
		
        ' The table name is LegeSign with '-' and ' ' turned into '_' and '!' removed. Sorting by
        ' LabDato descending makes the first qualifying value of each kind the newest one.
        SQLsetn = "select * from tmpLab_" & LegeSign.Replace("-", "_").Replace(" ", "_").Replace("!", "") & " order by LabDato desc ;"
        recTmp = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
		
		' Empty cells hold a single space, so a kind with no result still gives non-empty text in
		' the table.
		For Kolonne = 0 To 9
			For hovedR = 0 To 20
				arrX(hovedR, Kolonne) = " "
			Next hovedR
		Next Kolonne
		
		Kol = 0
		Hdl = 0
        Dim Syst, Diast As Integer

        Syst = 0
        Diast = 0
        ' -1 marks "not found yet". Each Sist* value is set only while it is still negative, so
        ' the first value found, which is the newest, wins.
        SistSyst =  - 1
        SistBT = ""
		SistKol =  - 1
		SistHdl =  - 1
		SistLdl =  - 1
		SistTrig =  - 1
		SistHbA1c =  - 1
		SistKreat =  - 1
		SistAlbu =  - 1
		SistAlbuTekst = " "
		SistHoyde =  - 1
		SistVekt =  - 1
		SistACR =  - 1
		
		' -1 means no row yet. The first record that starts a new day moves it to 0.
		hovedR =  - 1
		
		Dato = FraDato
		SistKolDato = FraDato
		SistHdlDato = FraDato
		SistLdlDato = FraDato
		SistTrigDato = FraDato
		SistHbA1cDato = FraDato
		SistKreatDato = FraDato
        SistBTdato = FraDato
		SistACRDato = FraDato
		
		Dim sKolHdl As String
        Dim xx As Integer
		Dim PeldevioVekt As Date
		Dim tVekt() As String
		sKolHdl = ""
		BTdt = 0
		PeldevioVekt = FraDato
        xx = 0

        With recTmp
            If .RecordCount > 0 Then
                .MoveFirst()
            End If

            ' The loop stops at the end of the records or once a row above 16 has been opened. At
            ' most 18 rows (0 to 17) are filled, and only rows 0 to 15 reach the table.
            While Not (.EOF Or hovedR > 16)
                ' A failure on a record, such as a bad date, a non-numeric value or a blood
                ' pressure text without '/', skips only the rest of that record. MoveNext still
                ' runs.
                Try
                    ' A new row starts when the day differs from the current row and the labtype
                    ' is not 5, 9, 11 or 12. Days are compared as dd.MM.yy, so the time of day is
                    ' ignored. Records of the excluded types are counted under whatever row is
                    ' current.
                    If (CDate(.Fields("LabDato").Value).ToString("dd.MM.yy") <> Dato.ToString("dd.MM.yy")) And Not (.Fields("labtype").Value = 5 Or .Fields("labtype").Value = 11 Or .Fields("labtype").Value = 12 Or .Fields("labtype").Value = 9) Then
                        ' Before leaving a row, pending Kol and Hdl go into column 2. With both
                        ' present it holds the ratio, e.g. Kol 5.2 and Hdl 1.3 give "4.0
                        ' (5.2/1.3)". Kol alone gives "Kol 5.2", and Hdl alone is dropped.
                        If (Kol > 0 And Hdl > 0) = True Then
                            sKolHdl = VB.Format(Kol / Hdl, "#0.0")
                            arrX(hovedR, 2) = sKolHdl & " (" & Kol & "/" & Hdl & ")"
                            Kol = 0
                            Hdl = 0
                            sKolHdl = ""
                        Else
                            If (Kol > 0 And Hdl = 0) = True Then
                                arrX(hovedR, 2) = "Kol " & Kol
                                Kol = 0
                            End If
                            Hdl = 0
                        End If

                        ' Blood pressure is written for the row only when both parts are positive.
                        ' The last reading read for that day is the one kept.
                        If Syst > 0 And Diast > 0 Then
                            arrX(hovedR, 5) = Syst & "/" & Diast
                            Syst = 0
                            Diast = 0
                        End If

                        hovedR = hovedR + 1
                        Dato = CDate(.Fields("LabDato").Value)
                        arrX(hovedR, 0) = CStr(Dato)

                    End If
                    ' Dato in the checks below is the current row's date. For labtypes 5, 9, 11
                    ' and 12 it can differ from the record's own LabDato.
                    If .Fields("labtype").Value = 1 Then
                        Dim kSendt As String = .Fields("LabRes").Value.ToString.Replace(",", ".").Replace("%", "").Trim
                        Dim kres As Double = VB.Val(kSendt)

                        If kres > 0 AndAlso kres < 20 Then
                            ' Results above 0 and below 20 are read as HbA1c in percent and converted to
                            ' mmol/mol. For example, 7.0 gives (7.0 - 2.152) / 0.09148 = 53.0,
                            ' shown as "53". Larger values are taken as already in mmol/mol.
                            kres = (kres - (2.152)) / (0.09148)
                            arrX(hovedR, 1) = kres.ToString("##0")
                        Else
                            arrX(hovedR, 1) = VB.Format(.Fields("LabRes").Value, "##0")
                        End If
                        ' SistHbA1c stores kres, so a percent result is stored already converted
                        ' to mmol/mol.
                        If SistHbA1c < 0 Then
                            If CDate(Dato) > TilDato Then
                                SistHbA1c = kres
                                SistHbA1cDato = Dato
                            End If
                        End If
                    End If
                    If .Fields("labtype").Value = 3 Then
                        ' Kol and Hdl are held until the row closes because they arrive as
                        ' separate records, in either order.
                        Hdl = CSng(.Fields("LabRes").Value)
                        If SistHdl < 0 Then
                            If CDate(Dato) > TilDato Then
                                SistHdl = Hdl
                                SistHdlDato = Dato
                            End If
                        End If
                    End If
                    If .Fields("labtype").Value = 4 Then
                        Kol = CSng(.Fields("LabRes").Value)
                        If SistKol < 0 Then
                            If CDate(Dato) > TilDato Then
                                SistKol = Kol
                                SistKolDato = Dato
                            End If
                        End If
                    End If
                    If .Fields("labtype").Value = 13 Then
                        arrX(hovedR, 10) = VB.Format(.Fields("LabRes").Value, "##0.0")
                        If SistACR < 0 Then
                            If CDate(Dato) > TilDato Then
                                SistACR = CSng(.Fields("LabRes").Value)
                                SistACRDato = Dato
                            End If
                        End If
                    End If
                    If .Fields("labtype").Value = 10 Then
                        arrX(hovedR, 3) = VB.Format(.Fields("LabRes").Value, "##0.0")
                        If SistLdl < 0 Then
                            If CDate(Dato) > TilDato Then
                                SistLdl = .Fields("LabRes").Value
                                SistLdlDato = Dato
                            End If
                        End If
                    End If
                    If .Fields("labtype").Value = 7 Then
                        arrX(hovedR, 4) = VB.Format(.Fields("LabRes").Value, "##0.0")
                        If SistTrig < 0 Then
                            If CDate(Dato) > TilDato Then
                                SistTrig = .Fields("LabRes").Value
                                SistTrigDato = Dato
                            End If
                        End If
                    End If
                    If .Fields("labtype").Value = 8 Then
                        Dim LesVekt As Double
                        LesVekt = VB.Format(.Fields("LabRes").Value, "##0.0")
                        ' Weights outside 25 to 250 are neither shown in column 6 nor used for
                        ' SistVekt.
                        If LesVekt <= 250 And LesVekt >= 25 Then
                            arrX(hovedR, 6) = CStr(LesVekt)
                            If SistVekt < 0 Then
                                If CDate(Dato) > TilDato Then
                                    SistVekt = .Fields("LabRes").Value
                                    SisteVektDato = Dato
                                End If
                            End If
                        End If
                    End If
                    If .Fields("labtype").Value = 6 Then
                        arrX(hovedR, 8) = VB.Format(.Fields("LabRes").Value, "##0")
                        ' A failure inside this block only leaves column 9 blank. Column 8 is
                        ' already written, and SistKreat is still handled below.
                        Try
                            Dim aSendt As Integer = .Fields("LabRes").Value
                            ' Age counts completed birthdays.
                            Dim alder As Integer = DateDiff(Microsoft.VisualBasic.DateInterval.Year, mFDato, Now)
                            If Now < DateAdd(Microsoft.VisualBasic.DateInterval.Year, alder, mFDato) Then alder = alder - 1

                            ' REGFR stays 0, and column 9 stays blank, when the age or the value
                            ' is not positive or mPasKjonn is neither "K" nor "M". The exponent on
                            ' the value changes at 62 for K and at 80 for M. For example, M with
                            ' value 100 and age 60 gives 141 × (100/79.56)^-1.209 × 0.993^60 ≈ 141
                            ' × 0.758 × 0.656 ≈ 70, shown as "70".
                            If alder > 0 And aSendt > 0 Then
                                Dim REGFR As Double = 0

                                If mPasKjonn = "K" Then
                                    If aSendt <= 62 Then
                                        REGFR = 144 * (aSendt / 61.88) ^ (-0.329) * 0.993 ^ alder
                                    End If
                                    If aSendt > 62 Then
                                        REGFR = 144 * (aSendt / 61.88) ^ (-1.209) * 0.993 ^ alder
                                    End If
                                ElseIf mPasKjonn = "M" Then
                                    If aSendt <= 80 Then
                                        REGFR = 141 * (aSendt / 79.56) ^ (-0.411) * 0.993 ^ alder
                                    End If
                                    If aSendt > 80 Then
                                        REGFR = 141 * (aSendt / 79.56) ^ (-1.209) * 0.993 ^ alder
                                    End If
                                End If
                                If REGFR > 0 Then
                                    arrX(hovedR, 9) = VB.Format(REGFR, "##0")

                                End If

                            End If
                        Catch ex As Exception

                        End Try

                        If SistKreat < 0 Then
                            If CDate(Dato) > TilDato Then
                                SistKreat = CInt(.Fields("LabRes").Value)
                                SistKreatDato = Dato
                            End If
                        End If
                    End If
                    If .Fields("labtype").Value = 9 Then
                        If SistHoyde < 0 Then
                            If CDate(Dato) > TilDato Then
                                If .Fields("LabRes").Value > 0 Then
                                    Dim HoydeTest As Double = .Fields("LabRes").Value
                                    ' Heights below 5 are read as metres and converted to
                                    ' centimetres, e.g. 1.75 becomes 175. Only 50 to 220 cm is
                                    ' accepted.
                                    If HoydeTest < 5 Then
                                        HoydeTest = VB.Format(.Fields("LabRes").Value * 100, "##0.0")
                                    End If
                                    If HoydeTest <= 220 And HoydeTest >= 50 Then
                                        SistHoyde = HoydeTest
                                        SisteHoydeDato = Dato
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If .Fields("labtype").Value = 101 Then 'Blodtrykk/puls
                        Dim TmpBTstr As String = .Fields("LabResTxt").Value
                        ' LabResTxt is split on "/" into systolic and diastolic parts. A text
                        ' without "/" makes tVekt(1) throw, and the outer Catch skips the record.
                        tVekt = VB.Split(TmpBTstr, "/")
                        If IsNumeric(tVekt(0)) = True And IsNumeric(tVekt(1)) = True Then
                            Syst = tVekt(0)
                            Diast = tVekt(1)
                            If Syst > 0 And Diast > 0 Then
                                ' SistBT is replaced when none is stored yet or when this row's
                                ' date is later than SistBTdato. With newest-first order, the
                                ' first valid reading is the one kept. No two-year limit applies
                                ' to blood pressure.
                                If SistSyst < 0 Or DateDiff(Microsoft.VisualBasic.DateInterval.Day, Dato, SistBTdato) < 0 Then
                                    SistSyst = Syst
                                    SistBT = TmpBTstr
                                    SistBTdato = Dato
                                End If
                            End If
                        End If
                    End If
                    If .Fields("labtype").Value = 101 Then 'Blodtrykk/puls
                        BTdt = .Fields("LabRes").Value
                        PeldevioVekt = .Fields("LabDato").Value
                    Else
                        BTdt = 0
                        PeldevioVekt = FraDato
                    End If

                Catch ex2 As Exception
                End Try

                .MoveNext()
            End While

            ' Writes the pending Kol/Hdl and blood pressure of the last row. This runs only when
            ' the records ran out, not when the row limit ended the loop.
            If .EOF And hovedR > -1 Then ' Siste innlasting
                If (Kol > 0 And Hdl > 0) = True Then
                    sKolHdl = VB.Format(Kol / Hdl, "#0.0")
                    arrX(hovedR, 2) = sKolHdl & " (" & Kol & "/" & Hdl & ")"
                Else
                    If (Kol > 0 And Hdl = 0) = True Then
                        arrX(hovedR, 2) = "Kol " & Kol
                    End If
                End If
                If Syst > 0 And Diast > 0 Then
                    arrX(hovedR, 5) = Syst & "/" & Diast
                End If
                ' With no valid reading stored, SistBT falls back to column 5 of the last, oldest
                ' row. That cell is " " when the row had none, and the Trim check further down
                ' then ignores it.
                If SistBT = "" Then
                    SistBT = arrX(hovedR, 5)
                End If
            End If

            .Close()
        End With
		LoggStatus("Ferdig med array")
		frmMelding.DefInstance.lblMelding.Text = "Sorterer ..." 
		frmMelding.DefInstance.Refresh() 
		
		System.Windows.Forms.Application.DoEvents() 
		
		inrekke = False
		
		' The name is cleaned the same way as the tmpLab_ table name. The table is dropped and
		' recreated on each call, so it holds only this call's data.
		Fnavn = "tmpLx_" & LegeSign
        Fnavn = Fnavn.Replace("-", "_").Replace(" ", "_").Replace("!", "")
		DroppTabell((Fnavn))
        SQLsetn = "create table " & Fnavn & " (F1 Text (50), F2 Text(50), F3 Text(50), F4 Text(50), F5 Text(50), F6 Text (50), F7 Text(50), F8 Text(50), F9 Text(50), F10 Text (50), F11 Text(50), F12 Text(50), F13 Text(50), F14 Text (50), F15 Text(50), F16 Text(50)) ;"
        dbNOKL2skj.Execute(SQLsetn)

        recTmp = dbNOKL2skj.OpenRecordset((Fnavn), DAO.RecordsetTypeEnum.dbOpenTable)

        With recTmp
            ' The array is written transposed. Record n holds column n of arrX: record 0 the
            ' dates, record 1 HbA1c, and so on. Fields F1 to F16 hold rows 0 to 15, one per day,
            ' with the newest in F1.
            For hovedR = 0 To 10
                .AddNew()
                .Fields("F1").Value = arrX(0, hovedR)
                .Fields("F2").Value = arrX(1, hovedR)
                .Fields("F3").Value = arrX(2, hovedR)
                .Fields("F4").Value = arrX(3, hovedR)
                .Fields("F5").Value = arrX(4, hovedR)
                .Fields("F6").Value = arrX(5, hovedR)
                .Fields("F7").Value = arrX(6, hovedR)
                .Fields("F8").Value = arrX(7, hovedR)
                .Fields("F9").Value = arrX(8, hovedR)
                .Fields("F10").Value = arrX(9, hovedR)
                .Fields("F11").Value = arrX(10, hovedR)
                .Fields("F12").Value = arrX(11, hovedR)
                .Fields("F13").Value = arrX(12, hovedR)
                .Fields("F14").Value = arrX(13, hovedR)
                .Fields("F15").Value = arrX(14, hovedR)
                .Fields("F16").Value = arrX(15, hovedR)
                .Update()
            Next hovedR


            LoggStatus("Fyller Spread")
            hovedR = 0
            ' arrVekt gets the weight text of the first 16 day rows, or " " where a row had none.
            For hovedR = 0 To 15
                arrVekt(hovedR) = arrX(hovedR, 6)
            Next hovedR
            frmMelding.DefInstance.lblMelding.Text = "Fyller rutenettet ..."
            frmMelding.DefInstance.Refresh()

            System.Windows.Forms.Application.DoEvents()

            ' Grid row n is filled from the n-th record, and grid column k from field F(k).
            .MoveFirst()

            hovedR = 0
            For hovedR = 0 To 10
                ' A failing SetText skips the rest of that grid row. MoveNext is outside the Try,
                ' so the next record is still reached.
                Try
                    Ark.SetText(1, hovedR, .Fields("F1"))
                    If hovedR = 0 Then
                        Ark.SetText(1, hovedR, .Fields("F1").Value)
                    End If
                    Ark.SetText(2, hovedR, .Fields("F2"))
                    If hovedR = 0 Then
                        Ark.SetText(2, hovedR, .Fields("F2").Value)
                    End If
                    Ark.SetText(3, hovedR, .Fields("F3"))
                    If hovedR = 0 Then
                        Ark.SetText(3, hovedR, .Fields("F3").Value)
                    End If
                    Ark.SetText(4, hovedR, .Fields("F4"))
                    If hovedR = 0 Then
                        Ark.SetText(4, hovedR, .Fields("F4").Value)
                    End If
                    Ark.SetText(5, hovedR, .Fields("F5"))
                    If hovedR = 0 Then
                        Ark.SetText(5, hovedR, .Fields("F5").Value)
                    End If
                    Ark.SetText(6, hovedR, .Fields("F6"))
                    If hovedR = 0 Then
                        Ark.SetText(6, hovedR, .Fields("F6").Value)
                    End If
                    Ark.SetText(7, hovedR, .Fields("F7"))
                    If hovedR = 0 Then
                        Ark.SetText(7, hovedR, .Fields("F7").Value)
                    End If
                    Ark.SetText(8, hovedR, .Fields("F8"))
                    If hovedR = 0 Then
                        Ark.SetText(8, hovedR, .Fields("F8").Value)
                    End If
                    Ark.SetText(9, hovedR, .Fields("F9"))
                    If hovedR = 0 Then
                        Ark.SetText(9, hovedR, .Fields("F9").Value)
                    End If
                    Ark.SetText(10, hovedR, .Fields("F10"))
                    If hovedR = 0 Then
                        Ark.SetText(10, hovedR, .Fields("F10").Value)
                    End If
                    Ark.SetText(11, hovedR, .Fields("F11"))
                    If hovedR = 0 Then
                        Ark.SetText(11, hovedR, .Fields("F11").Value)
                    End If
                    Ark.SetText(12, hovedR, .Fields("F12"))
                    If hovedR = 0 Then
                        Ark.SetText(12, hovedR, .Fields("F12").Value)
                    End If
                    Ark.SetText(13, hovedR, .Fields("F13"))
                    If hovedR = 0 Then
                        Ark.SetText(13, hovedR, .Fields("F13").Value)
                    End If
                    Ark.SetText(14, hovedR, .Fields("F14"))
                    If hovedR = 0 Then
                        Ark.SetText(14, hovedR, .Fields("F14").Value)
                    End If
                    Ark.SetText(15, hovedR, .Fields("F15"))
                    If hovedR = 0 Then
                        Ark.SetText(15, hovedR, .Fields("F15").Value)
                    End If
                    Ark.SetText(16, hovedR, .Fields("F16"))
                    If hovedR = 0 Then
                        Ark.SetText(16, hovedR, .Fields("F16").Value)
                    End If
                Catch XX2 As Exception
                End Try
                .MoveNext()
            Next hovedR
            .Close()
        End With
        recTmp = Nothing
        LukkDB()

        LoggStatus("Ferdig med Spread")
        Dim nn As System.Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo("nb-NO", False).DateTimeFormat

        ' The latest blood pressure and weight are shown only when they are dated in the current
        ' calendar year.
        If SistBT.Trim <> "" Then
            If DatePart(Microsoft.VisualBasic.DateInterval.Year, SistBTdato) = DatePart(Microsoft.VisualBasic.DateInterval.Year, Now) Then
                DefInstance.tlblBTdato.Text = SistBTdato.ToString("dd.MM.yyyy")
                DefInstance.txtBT.Text = SistBT

            End If
        End If

        If SistVekt > 0 Then
            If DatePart(Microsoft.VisualBasic.DateInterval.Year, SisteVektDato) = DatePart(Microsoft.VisualBasic.DateInterval.Year, Now) Then
                DefInstance.tlblVektDato.Text = SisteVektDato.ToString("dd.MM.yyyy")
                DefInstance.txtVekt.Text = SistVekt

            End If
        End If
       
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		Refresh() 
	End Sub
	''' <summary>
	''' Reads height in centimetres from txtHoyde and weight in kilograms from txtVekt, and writes
	''' kg / m² to txtKMI. For example, 80 and 180 give 80 / (1.8 × 1.8) = 24.69, shown as "24.7".
	''' Without a positive numeric height, txtKMI is left as it was. With a height but no numeric
	''' weight, it is cleared.
	''' </summary>
	Private Sub BeregnBMI()
		
		Dim Hoyde, BMI As Double
		Dim BMIstr As String
		Dim Vekt As String
		BMI = 0
		Hoyde = 0
		If txtHoyde.Text.Trim.Length > 0 Then
			If IsNumeric(txtHoyde.Text.Trim) Then
                Hoyde = CDbl(txtHoyde.Text.Trim)
			End If
		End If
		
		If Hoyde > 0 Then
			txtKMI.Text = ""
			
			Vekt = VB.Trim(txtVekt.Text)
			If Vekt <> "" Then
				If IsNumeric(Vekt) Then
					BMI = Vekt / ((Hoyde / 100) * (Hoyde / 100))
					
					BMIstr = VB.Format(BMI, "##0.0")
					txtKMI.Text = BMIstr
				End If
			End If
		End If
	End Sub
End Class
