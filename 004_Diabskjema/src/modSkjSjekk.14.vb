' Builds a temporary table of the current patient's lab results, blood pressure, weight and height
' for the diabetes form. It first reads tblValgGruppeLab to sort test IDs into 13 groups, then
' pulls rows for mPasID from three result tables in the Visual FoxPro journal database. Each row
' whose PRØVEID is listed in a group becomes a row tagged with that group number. It then adds
' pressure, weight and height from TBL00060, and finally pressure and weight entries saved on
' earlier forms in tblPeldevioDiab. AApneDB must open dbNOKL2skj first, and recTmp stays open
' across every section until the end, just before LukkDB. If any source fails to open, the
' exception is shown and the application ends.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Data.OleDb
Imports System.Globalization.DateTimeFormatInfo
Partial Module modSkjSjekk
	
	Private Sub HentWinmedLabBT()
		Dim i As Short
		Dim rsSjekk As DAO.Recordset
		Dim Orgnr, prover, OrgInit As String
		Dim systBt As Short
		Dim diasBT, pasId As Short
		Dim provedato As Date
		Dim datoFellesGr1 As Date
		Dim datoFellesGr2 As Date
		Dim datoFellesGr3 As Date
		Dim tidligsteDato As Date
		Dim sisteDato As Date
		Dim ResTxt As Object
		Dim ResNum As Single
		Dim vektGr2 As Single
		Dim hoyde As Single
		Dim resgr, KodeGr As Short
		Dim provenavn As String
		Dim Lkode, LpasID As Short
		Dim ProveID As Short
		Dim provetype As Short
		Dim LabResStreng, LabproveNavn As String
		Dim LabDato As String
		Dim SkjemaDato As String
		Dim beskr As Short
		Dim DatoBT As Date
		Dim labtyperBT As String
		Dim labBP(13) As String
		Dim PKode, Lprovedato As String
		
		Dim legeKode As String
		'''''''''''''''''''''''''''''''''''''''''''''''
		'''' hent lokal labfil
		Dim Lostars, vectorstring, Lablinje As String
		Dim proverLag As Object
		Dim LabNr, Labr As String
		'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		
		tidligsteDato = DateAdd(DateInterval.Year, -50, Now)
		datoFellesGr1 = DateAdd(DateInterval.Year, -10, Now) '10 yrs old
		
		' Every group string starts as "," and each ID is appended with a trailing comma, so the
		' lookup key ",ID," matches whole IDs only. For example, group 3 with IDs 12 and 45
		' becomes ",12,45,", and ",112," will not match it.
		For i = 0 To 13
			labBP(i) = ","
		Next 
		frmMelding.DefInstance.lblMelding.Text = "Tolker prøvenavn ..."
		frmMelding.DefInstance.Refresh()
		System.Windows.Forms.Application.DoEvents()
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		
		''''''''''''''''''
		AApneDB()
		' The snapshot is only read here and is closed as soon as the group lists are built.
		rsSjekk = dbNOKL2skj.OpenRecordset("tblValgGruppeLab", DAO.RecordsetTypeEnum.dbOpenSnapshot)
		
		
		With rsSjekk
			If .RecordCount > 0 Then .MoveFirst()
			Do While Not .EOF()
				If Not IsDBNull(.Fields("LabGruppe").Value) Then
					If IsNumeric(.Fields("LabGruppe").Value) Then
						If Not IsDBNull(.Fields("ProveID").Value) Then
							If IsNumeric(.Fields("ProveID").Value) Then
								' Only groups 1 to 13 are filled. labBP(0) stays "," and is never
								' searched, because the lookup loops start at 1.
								If .Fields("LabGruppe").Value > 0 And .Fields("LabGruppe").Value < 14 Then
									labBP(.Fields("LabGruppe").Value) = labBP(.Fields("LabGruppe").Value) & CStr(.Fields("ProveID").Value) & ","
								End If
							End If
						End If
					End If
				End If
				.MoveNext()
			Loop 
			.Close()
		End With
		
		rsSjekk = Nothing
		
		frmMelding.DefInstance.lblMelding.Text = "Lagrer navn på prøver ..."
		frmMelding.DefInstance.Refresh()
		System.Windows.Forms.Application.DoEvents()
		'''''''''''''''''''''''''''''''''''''
		''  lager tmp tabell
		LtblNavn = "tmpLab_" & LegeSign
		LtblNavn = LtblNavn.Replace("-", "_")
		LtblNavn = LtblNavn.Replace(" ", "_")
		DroppTabell(LtblNavn)
		SQLsetn = "create table " & LtblNavn & _
				" (LabType Integer, LabDato Date, LabResTxt Text(50), LabRes Single) ;"
		
		Try
			dbNOKL2skj.Execute(SQLsetn)
			' recTmp is opened as a table-type recordset and receives every row added in all later
			' sections.
			recTmp = dbNOKL2skj.OpenRecordset(LtblNavn, DAO.RecordsetTypeEnum.dbOpenTable)
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
		End Try
		frmMelding.DefInstance.lblMelding.Text = "Henter lab..."
		frmMelding.DefInstance.Refresh()
		System.Windows.Forms.Application.DoEvents()
		''''''''''''
		
		
		frmMelding.DefInstance.lblMelding.Text = "Åpner lab-filen for lesing..."
		frmMelding.DefInstance.Refresh()
		System.Windows.Forms.Application.DoEvents()
		
		' OleDb binds "?" parameters by position, not by name, and the patient ID is passed as a
		' Double.
		SQLsetn = "select DATOSVAR, PRØVEID, SVAR from TBL00023 where PASIENTID=?"
		'''''''''''''''''''''''''''''''''''''''
		'''''''''''''''''''''''''''''
		
		Dim cmd As OleDbCommand
		
		Dim DbPath As String
		
		DbPath = JournalOmr & "\Data"
		
		Dim readerOrg As OleDbDataReader
		
		Try
			' The connection string opens the journal data folder read-only with Share Deny None,
			' so no lock is taken against other users of the files.
			Dim constring As String = "Provider=VFPOLEDB.1;Data Source=" & DbPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
			Dim conn As OleDbConnection = New OleDbConnection(constring)
			If conn.State = ConnectionState.Closed Then conn.Open()
			cmd = New OleDbCommand
			
			cmd = New OleDbCommand(SQLsetn, conn)
			cmd.Parameters.AddWithValue("?", CDbl(mPasID))
			' With CloseConnection, closing the reader also closes conn, which is not closed any
			' other way.
			readerOrg = cmd.ExecuteReader(CommandBehavior.CloseConnection)
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema, hent lab")
			' On any failure the main form is disposed and the process stops at End, so the loop
			' below never runs without a reader.
			Try
				PeldevioDiab.DefInstance.Dispose()
			Catch
			End Try
			System.Windows.Forms.Application.DoEvents()
			System.Windows.Forms.Application.Exit()
			End
		End Try
		
		'''''''''''''''''''''''''''''''''''''
		'''''''''''''''''''''''''''''
		
		Dim i1 As Integer
		
		
		Dim GlemtSign As String
		Dim unBt As String
		While readerOrg.Read
			' Each row starts from the fallback date and from group 0 / type 0, so values from the
			' previous row cannot carry over.
			provedato = tidligsteDato
			If Not IsDBNull(readerOrg.Item("DATOSVAR")) Then
				If IsDate(readerOrg.Item("DATOSVAR")) Then
					provedato = readerOrg.Item("DATOSVAR")
				End If
			End If
			resgr = 0
			provetype = 0
			If Not IsDBNull(readerOrg.Item("PRØVEID")) Then
				If IsNumeric(readerOrg.Item("PRØVEID")) Then
					provetype = readerOrg.Item("PRØVEID")
				End If
			End If
			
			' A null or non-numeric PRØVEID gives the key ",0,", which matches only if a group
			' lists ID 0.
			LabproveNavn = "," & provetype & ","
			
			
			' The loop does not stop at the first match, so an ID listed in several groups adds
			' one row per group.
			For i = 1 To 13
				If InStr(1, labBP(i), LabproveNavn, CompareMethod.Text) > 0 Then
					resgr = i
					ResTxt = ""
					
					If Not IsDBNull(readerOrg.Item("SVAR")) Then
						ResTxt = readerOrg.Item("SVAR")
					End If
					' A null or empty answer is turned into a single space before it is parsed.
					If ResTxt = "" Then
						ResTxt = " "
					End If
					ResNum = TrekkTall(ResTxt)
					' For group 5, any answer containing "neg" in any letter case is stored with
					' LabRes 0. For example, "Negativ" is kept even when TrekkTall would return a
					' negative number for it.
					If i = 5 And InStr(1, ResTxt, "neg", CompareMethod.Text) > 0 Then
						ResNum = 0
					End If
					' Rows are stored only when the result is non-negative and the date is real.
					' The text is cut to 50 characters to fit the Text(50) column.
					If ResNum >= 0 And provedato > tidligsteDato Then
						recTmp.AddNew()
						recTmp.Fields("labtype").Value = resgr
						recTmp.Fields("LabDato").Value = provedato 
						recTmp.Fields("LabResTxt").Value = Left(ResTxt, 50)
						recTmp.Fields("LabRes").Value = ResNum
						recTmp.Update(1, False)
					End If
				End If
			Next 
		End While
		readerOrg.Close()
		readerOrg = Nothing
		
		
		' The same parsing is applied to rows in TBL00076 that are not signed, and their results
		' are appended to the same table.
		SQLsetn = "select DATOSVAR, PRØVEID, SVAR from TBL00076 where (PASIENTID=? ) And Not SIGNERT "
		
		Dim readerOrgUSign As OleDbDataReader
		
		Try
			Dim constring As String = "Provider=VFPOLEDB.1;Data Source=" & DbPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
			Dim conn As OleDbConnection = New OleDbConnection(constring)
			If conn.State = ConnectionState.Closed Then conn.Open()
			cmd = New OleDbCommand
			
			cmd = New OleDbCommand(SQLsetn, conn)
			cmd.Parameters.AddWithValue("?", CDbl(mPasID))
			readerOrgUSign = cmd.ExecuteReader(CommandBehavior.CloseConnection)
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema, hent usign lokal lab")
			Try
				PeldevioDiab.DefInstance.Dispose()
			Catch
			End Try
			System.Windows.Forms.Application.DoEvents()
			System.Windows.Forms.Application.Exit()
			End
		End Try
		
		
		While readerOrgUSign.Read
			provedato = tidligsteDato
			If Not IsDBNull(readerOrgUSign.Item("DATOSVAR")) Then
				If IsDate(readerOrgUSign.Item("DATOSVAR")) Then
					provedato = readerOrgUSign.Item("DATOSVAR")
				End If
			End If
			resgr = 0
			provetype = 0
			If Not IsDBNull(readerOrgUSign.Item("PRØVEID")) Then
				If IsNumeric(readerOrgUSign.Item("PRØVEID")) Then
					provetype = readerOrgUSign.Item("PRØVEID")
				End If
			End If
			
			LabproveNavn = "," & provetype & ","
			
			
			For i = 1 To 13
				If InStr(1, labBP(i), LabproveNavn, CompareMethod.Text) > 0 Then
					resgr = i
					ResTxt = ""
					
					If Not IsDBNull(readerOrgUSign.Item("SVAR")) Then
						ResTxt = readerOrgUSign.Item("SVAR")
					End If
					If ResTxt = "" Then
						ResTxt = " "
					End If
					ResNum = TrekkTall(ResTxt)
					If i = 5 And InStr(1, ResTxt, "neg", CompareMethod.Text) > 0 Then
						ResNum = 0
					End If
					If ResNum >= 0 And provedato > tidligsteDato Then
						recTmp.AddNew()
						recTmp.Fields("labtype").Value = resgr
						recTmp.Fields("LabDato").Value = provedato 
						recTmp.Fields("LabResTxt").Value = Left(ResTxt, 50)
						recTmp.Fields("LabRes").Value = ResNum
						recTmp.Update(1, False)
					End If
				End If
			Next 
		End While
		readerOrgUSign.Close()
		readerOrgUSign = Nothing
		
		
		' The same again for rows in TBL00081 that are not signed.
		SQLsetn = "select DATOSVAR, PRØVEID, SVAR from TBL00081 where (PASIENTID=? ) And Not SIGNERT "
		
		Dim readerORgUSignExt As OleDbDataReader
		
		Try
			Dim constring As String = "Provider=VFPOLEDB.1;Data Source=" & DbPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
			Dim conn As OleDbConnection = New OleDbConnection(constring)
			If conn.State = ConnectionState.Closed Then conn.Open()
			cmd = New OleDbCommand
			
			cmd = New OleDbCommand(SQLsetn, conn)
			cmd.Parameters.AddWithValue("?", CDbl(mPasID))
			readerORgUSignExt = cmd.ExecuteReader(CommandBehavior.CloseConnection)
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema, hent usign ext lab")
			Try
				PeldevioDiab.DefInstance.Dispose()
			Catch
			End Try
			System.Windows.Forms.Application.DoEvents()
			System.Windows.Forms.Application.Exit()
			End
		End Try
		
		
		While readerORgUSignExt.Read
			provedato = tidligsteDato
			If Not IsDBNull(readerORgUSignExt.Item("DATOSVAR")) Then
				If IsDate(readerORgUSignExt.Item("DATOSVAR")) Then
					provedato = readerORgUSignExt.Item("DATOSVAR")
				End If
			End If
			resgr = 0
			provetype = 0
			If Not IsDBNull(readerORgUSignExt.Item("PRØVEID")) Then
				If IsNumeric(readerORgUSignExt.Item("PRØVEID")) Then
					provetype = readerORgUSignExt.Item("PRØVEID")
				End If
			End If
			
			LabproveNavn = "," & provetype & ","
			
			
			For i = 1 To 13
				If InStr(1, labBP(i), LabproveNavn, CompareMethod.Text) > 0 Then
					resgr = i
					ResTxt = ""
					
					If Not IsDBNull(readerORgUSignExt.Item("SVAR")) Then
						ResTxt = readerORgUSignExt.Item("SVAR")
					End If
					If ResTxt = "" Then
						ResTxt = " "
					End If
					ResNum = TrekkTall(ResTxt)
					If i = 5 And InStr(1, ResTxt, "neg", CompareMethod.Text) > 0 Then
						ResNum = 0
					End If
					If ResNum >= 0 And provedato > tidligsteDato Then
						recTmp.AddNew()
						recTmp.Fields("labtype").Value = resgr
						recTmp.Fields("LabDato").Value = provedato 
						recTmp.Fields("LabResTxt").Value = Left(ResTxt, 50)
						recTmp.Fields("LabRes").Value = ResNum
						recTmp.Update(1, False)
					End If
				End If
			Next 
		End While
		readerORgUSignExt.Close()
		readerORgUSignExt = Nothing
		
		'''''''''''''''''''''''''''''''''''''''
		'''''''''''''''''''''''''''''''''''''''
		
		'' henter blodtrykk og vekt fra Bt-skjema, TBL00060
		
		'''''''''''''''''''''''''''''''''''''''
		datoFellesGr2 = tidligsteDato
		DatoBT = tidligsteDato
		datoFellesGr3 = tidligsteDato
		Dim OrgDatoTxtBT As String
		
		Dim gruppeTxt As String
		
		' Blood pressure, weight and height come from TBL00060, and each row can add up to three
		' rows, with labtype 101, 8 and 9.
		SQLsetn = "select PRØVEDATO, HØYDE, VEKT, SYSTOLISK, DIASTOLISK from TBL00060 where PASIENTID=?"
		
		Dim readerORgBT As OleDbDataReader
		
		Try
			Dim constring As String = "Provider=VFPOLEDB.1;Data Source=" & DbPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
			Dim conn As OleDbConnection = New OleDbConnection(constring)
			If conn.State = ConnectionState.Closed Then conn.Open()
			cmd = New OleDbCommand
			
			cmd = New OleDbCommand(SQLsetn, conn)
			cmd.Parameters.AddWithValue("?", CDbl(mPasID))
			readerORgBT = cmd.ExecuteReader(CommandBehavior.CloseConnection)
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
			Try
				PeldevioDiab.DefInstance.Dispose()
			Catch
			End Try
			System.Windows.Forms.Application.DoEvents()
			System.Windows.Forms.Application.Exit()
			End
		End Try
		
		While readerORgBT.Read
			provedato = tidligsteDato
			If Not IsDBNull(readerORgBT.Item("PRØVEDATO")) Then
				If IsDate(readerORgBT.Item("PRØVEDATO")) Then
					provedato = readerORgBT.Item("PRØVEDATO")
				End If
			End If
			
			' NumSystBT and NumDiasBT are not declared in this method. They are reset for every
			' row, so a missing value reads as 0.
			NumSystBT = 0
			NumDiasBT = 0
			hoyde = 0
			vektGr2 = 0
			resgr = 0
			
			If Not IsDBNull(readerORgBT.Item("SYSTOLISK")) Then
				If IsNumeric(readerORgBT.Item("SYSTOLISK")) Then
					NumSystBT = readerORgBT.Item("SYSTOLISK")
				End If
			End If
			
			' Values outside 70–300 systolic or 40–200 diastolic, including a missing 0, become
			' -1. A pair is stored only when both values are positive and systolic is higher, so
			' 140/90 is kept as "140/90" and 80/95 is dropped.
			If NumSystBT < 70 Or NumSystBT > 300 Then
				NumSystBT = -1
			End If
			
			If Not IsDBNull(readerORgBT.Item("DIASTOLISK")) Then
				If IsNumeric(readerORgBT.Item("DIASTOLISK")) Then
					NumDiasBT = readerORgBT.Item("DIASTOLISK")
				End If
			End If
			If NumDiasBT < 40 Or NumDiasBT > 200 Then
				NumDiasBT = -1
			End If
			
			If Not IsDBNull(readerORgBT.Item("vekt")) Then
				If IsNumeric(readerORgBT.Item("vekt")) Then
					vektGr2 = readerORgBT.Item("vekt")
				End If
			End If
			
			If Not IsDBNull(readerORgBT.Item("HØYDE")) Then
				If IsNumeric(readerORgBT.Item("HØYDE")) Then
					hoyde = readerORgBT.Item("HØYDE")
				End If
			End If
			
			' Heights below 3 are scaled by 100 (1.75 becomes 175). Any value above 300 after that
			' is discarded as 0, and values from 3 to 300 are kept as given.
			If hoyde > 0 Then
				If hoyde < 3 Then
					hoyde = hoyde * 100
				End If
			End If
			
			If hoyde > 300 Then
				hoyde = 0
			End If
			' Pressure rows from this table get LabRes 1, while those from earlier forms get
			' LabRes 2, which separates the two sources within labtype 101. Errors while adding
			' this row are ignored so the read continues.
			If NumSystBT > 0 And NumDiasBT > 0 And NumSystBT > NumDiasBT Then
				Try
					recTmp.AddNew()
					recTmp.Fields("labtype").Value = 101
					recTmp.Fields("LabDato").Value = provedato
					recTmp.Fields("LabRes").Value = 1
					recTmp.Fields("LabResTxt").Value = NumSystBT.ToString & "/" & NumDiasBT.ToString
					recTmp.Update(1, False)
				Catch ex As Exception
				End Try
			End If
			
			' Weight rows carry no LabResTxt, only the number.
			If vektGr2 > 0 Then
				
				recTmp.AddNew()
				recTmp.Fields("labtype").Value = 8
				recTmp.Fields("LabDato").Value = provedato
				recTmp.Fields("LabRes").Value = vektGr2 
				recTmp.Update(1, False)
			End If
			
			' Height is stored through CInt, which rounds half to even: 175.5 gives 176 and 174.5
			' gives 174.
			If hoyde > 0 Then
				
				recTmp.AddNew()
				recTmp.Fields("labtype").Value = 9
				recTmp.Fields("LabDato").Value = provedato
				recTmp.Fields("LabRes").Value = CInt(hoyde)
				recTmp.Update(1, False)
			End If
			
		End While
		
		System.Windows.Forms.Application.DoEvents()
		readerORgBT.Close()
		System.Windows.Forms.Application.DoEvents()
		readerORgBT = Nothing
		System.Windows.Forms.Application.DoEvents()
		
		frmMelding.DefInstance.lblMelding.Text = "Henter blodtrykk og vekt fra skjema ..."
		frmMelding.DefInstance.Refresh()
		System.Windows.Forms.Application.DoEvents()
		
		' The patient ID is bound as a declared DAO parameter, and the form rows are read in
		' SkjemaID order.
		SQLsetn = "PARAMETERS pPasID Double; SELECT * FROM tblPeldevioDiab WHERE PasID=[pPasID] ORDER BY SkjemaID ;"
		Try
			Dim qdSjekk As DAO.QueryDef = dbNOKL2skj.CreateQueryDef("", SQLsetn)
			qdSjekk.Parameters("pPasID").Value = CDbl(mPasID)
			rsSjekk = qdSjekk.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)
		Catch ex As Exception
			MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
			Try
				PeldevioDiab.DefInstance.Dispose()
			Catch
			End Try
			System.Windows.Forms.Application.DoEvents()
			System.Windows.Forms.Application.Exit()
			End
		End Try
		
		
		With rsSjekk
			
			Do While Not .EOF()
				' KtrBT holds "systolic/diastolic", optionally followed by "#" and a date. For
				' example, "140/85#dd.mm.yyyy" splits into "140" and "85#dd.mm.yyyy", and the "#"
				' split then separates "85" from the date.
				If Not IsDBNull(.Fields("KtrBT").Value) Then
					If .Fields("KtrBT").Value.length > 0 Then
						Dim LabSkjema() As String
						LabSkjema = Split(.Fields("KtrBT").Value, "/")
						' A value without "/" gets an empty diastolic part, which fails IsNumeric,
						' so no row is written for it.
						If LabSkjema.Length < 2 Then LabSkjema = New String() {LabSkjema(0), ""}
						Dim ktrBtTid() As String
						ktrBtTid = LabSkjema(1).Split("#"c)
						LabSkjema(1) = ktrBtTid(0)
						
						
						' A row is written only when both halves are numeric. The text is rebuilt
						' as "sys/dia" without the date part, and LabRes 2 marks a form entry.
						If IsNumeric(LabSkjema(0)) And IsNumeric(LabSkjema(1)) Then
							recTmp.AddNew()
							recTmp.Fields("labtype").Value = 101
							' A date after "#" is parsed as Norwegian (day.month.year). A "#" with
							' a blank or invalid date leaves LabDato empty. With no "#", SkjemaEndret is used
							' when it holds a date.
							If ktrBtTid.Length > 1 Then
								If ktrBtTid(1).Trim <> "" Then
									Dim format As DateTimeFormatInfo = New CultureInfo("nb-NO", False).DateTimeFormat
									If Date.TryParse(ktrBtTid(1), format, DateTimeStyles.None, DatoBT) Then recTmp.Fields("LabDato").Value = DatoBT
								End If
							Else
								If IsDate(.Fields("SkjemaEndret").Value) Then
									recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret")
								End If
							End If
							recTmp.Fields("LabResTxt").Value = LabSkjema(0) & "/" & LabSkjema(1)
							recTmp.Fields("LabRes").Value = 2
							recTmp.Update(1, False)
						End If
					End If
				End If
				
				' KtrVekt holds a weight, optionally followed by "#" and a date, and gets the same
				' date handling as KtrBT.
				If Not IsDBNull(.Fields("KtrVekt").Value) Then
					If .Fields("KtrVekt").Value.length > 0 Then
						
						Dim arrVekt As String
						arrVekt = .Fields("KtrVekt").Value
						Dim ktrVektTid() As String
						ktrVektTid = arrVekt.Split("#"c)
						arrVekt = ktrVektTid(0)
						
						
						
						' IsNumeric and CDbl both read the weight with the current culture's
						' decimal separator. The original text is kept in LabResTxt and the number
						' in LabRes.
						If IsNumeric(arrVekt) Then
							recTmp.AddNew()
							recTmp.Fields("labtype").Value = 8
							If ktrVektTid.Length > 1 Then
								If ktrVektTid(1).Trim <> "" Then
									Dim format As DateTimeFormatInfo = New CultureInfo("nb-NO", False).DateTimeFormat
									If Date.TryParse(ktrVektTid(1), format, DateTimeStyles.None, DatoBT) Then recTmp.Fields("LabDato").Value = DatoBT
								End If
							Else
								If IsDate(.Fields("SkjemaEndret").Value) Then
									recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret")
								End If
							End If
							recTmp.Fields("LabResTxt").Value = arrVekt
							recTmp.Fields("LabRes").Value = CDbl(arrVekt)
							recTmp.Update(1, False)
						End If
					End If
				End If
				
				
				
				.MoveNext()
			Loop 
		End With
		
		' recTmp belongs to dbNOKL2skj, so it is closed, along with the form snapshot, before
		' LukkDB is called.
		rsSjekk.Close()
		System.Windows.Forms.Application.DoEvents()
		recTmp.Close()
		System.Windows.Forms.Application.DoEvents()
		rsSjekk = Nothing
		System.Windows.Forms.Application.DoEvents()
		recTmp = Nothing
		System.Windows.Forms.Application.DoEvents()
		'''''''''''''
		LukkDB()
		
	End Sub
	
End Module
