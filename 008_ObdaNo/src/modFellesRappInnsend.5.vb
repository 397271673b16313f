' Collects patients with matching diagnoses from two external patient databases over OleDb and
' prepares them for a report. W3HentDiagnose fills the DAO table tblDiabDiagRpt in three passes:
' diagnosed patients first, then patients known only from tblPeldevioDiab forms, then form, name,
' age, gender and listed-doctor details for every row. The two ...1Aar methods instead fill
' module-level arrays indexed 0 to DAntPas-1 and then replace doctor signatures with values from
' GetHPRfromSign. All three read module state set elsewhere (ByggFraDato/ByggTilDato,
' strDiagBetW3/strDiagBetIP, BrSign, Stjerne) and open the shared connection per query, closing it
' afterwards. A SjkDato result of #1/1/2050# is treated everywhere as no date.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic
Imports System
Imports System.Text.StringBuilder
Imports System.Guid
Imports MR = RaltaZa.Enumerations

Partial Module modFellesRappInnsend

	Public Sub W3HentDiagnose()
		Dim Drs As OleDbDataReader
		Dim Drs2 As OleDbDataReader
		Dim DatoTilbake As Date
		Dim DDiagDato As Date
		Dim BDiagDato As Date
		Dim mndAar As Integer
        Dim Skriv As Boolean
		Dim SQLtekst As String
        Dim strORA2 As String
        Dim StrORA3 As String

		' DatoTilbake, 50 years before today, seeds each patient's latest-form search so that any
		' real form date is later and replaces it.
		DatoTilbake = DateAdd(Microsoft.VisualBasic.DateInterval.Year, - 50, Microsoft.VisualBasic.DateAndTime.Today)
        SQLtekst = "SELECT P.PATIENTID, max(DATE) AS DDATO  FROM PATIENTS P, DIAGNOSES D WHERE " & strDiagBetW3 & " AND DATE >= " & ByggFraDato & " AND DATE <= " & ByggTilDato & " AND P.PATIENTID = D.PATIENTID AND P.LISTEDDOC like '" & BrSign.Trim.Replace("'", "''") & "' AND LISTEDPATIENT = 'True' GROUP BY P.PATIENTID "
        strORA2 = "SELECT PATIENTID, max(DATE) AS DDATO  FROM DIAGNOSES D WHERE " & strDiagBetW3 & " AND DATE >= " & ByggFraDato & " AND DATE <= " & ByggTilDato & " AND SIGNATURE = '" & BrSign.Replace("'", "''") & "' GROUP BY PATIENTID "
        StrORA3 = "SELECT PATIENTID, max(DATE) AS DDATO  FROM DIAGNOSES D WHERE " & strDiagBetW3 & " AND DATE >= " & ByggFraDato & " AND DATE <= " & ByggTilDato & " GROUP BY PATIENTID "
        ' With Stjerne "*", diagnoses are filtered by SIGNATURE = BrSign, or by no doctor at all
        ' when BrSign is empty. Otherwise only patients listed (LISTEDPATIENT 'True') with
        ' LISTEDDOC LIKE BrSign are taken. Each query keeps one row per patient with the latest
        ' diagnosis date in the window.
        If Stjerne = "*" Then
            SQLsetn = strORA2
            If BrSign = "" Then SQLsetn = StrORA3
        Else
            SQLsetn = SQLtekst
        End If

		AApneDB()
        recRapp = dbDRapp.OpenRecordset("tblDiabDiagRpt", DAO.RecordsetTypeEnum.dbOpenTable)

        ' If the query fails, the error is shown and the thread exit is requested. Drs2 then stays
        ' Nothing and the Nothing checks below skip the read.
        Try
            If ConnW3.State = ConnectionState.Closed Then ConnW3.Open()
            Dim w3comm1 As OleDbCommand = New OleDbCommand(SQLsetn, ConnW3)
            Drs2 = w3comm1.ExecuteReader()

        Catch myex As Exception
            MsgBox(myex.ToString, MsgBoxStyle.Critical, "W3_LesDiagnoser")
            Application.ExitThread()
        End Try
		If Not (Drs2 Is Nothing) Then
			While Drs2.Read
				XPasIDstr = SjkGuid(Drs2.Item("PATIENTID"))
                BDiagDato = SjkDato(Drs2.Item("DDATO"))
                BDiagDato = BDiagDato.Date
				' Ids that SjkGuid turns into a single space are not inserted.
				If XPasIDstr <> " " Then
					recRapp.AddNew()
					recRapp.Fields("PasID").Value = XPasIDstr
					' DiagDato is left empty when only the no-date marker came back.
					If BDiagDato <> #1/1/2050# Then recRapp.Fields("DiagDato").Value = BDiagDato
					recRapp.Update()
                End If
			End While
		End If
		If Not (Drs2 Is Nothing) Then Drs2.Close()
		Drs2 = Nothing
        If ConnW3.State = ConnectionState.Open Then ConnW3.Close()
        System.Windows.Forms.Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()

        ' The index must be set before the Seek calls in the next pass, which use it to detect
        ' patients already inserted.
        recRapp.Index = "PasID"
        'Nå legges pasienter inn som ikke har krav på DiabetesCME men som kun har vært pasienter hos behandler. Samme krav blant annet samtykke
		SQLsetn = "select PASID from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " group by PASID ;"
		If BrSign <> "" And Stjerne = "*" Then
			SQLsetn = "select PASID from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " and (LEGESIGN = '" & Microsoft.VisualBasic.Strings.Replace(BrSign, "'", "''") & "' or LEGESIGN = '" & Microsoft.VisualBasic.Strings.Replace(BrSign, "'", "''") & "_m') ;"
		End If

		AApneSkjemaDB()
        recSkjema = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)

		mndAar = - 5000
		With recSkjema
			' On an empty snapshot EOF is already true, so the loop body never runs.
			If .RecordCount > 0 Then .MoveFirst()
			Do While Not .EOF
				
				XPasIDstr = SjkTxt(.Fields("PasID").Value)
				
				If XPasIDstr <> " " Then
					' A patient inserted by the diagnosis pass is found here and not added a
					' second time.
					recRapp.Seek("=", XPasIDstr)
					If recRapp.NoMatch Then
						Skriv = False
						' With "*", every form patient is added. Otherwise the patient must be
						' listed, with LISTEDDOC equal to BrSign ignoring case and outer spaces.
						If Stjerne = "*" Then Skriv = True
						If Stjerne <> "*" Then
                            SQLtekst = "SELECT LISTEDDOC, LISTEDPATIENT FROM PATIENTS " & " WHERE PATIENTID = '" & Microsoft.VisualBasic.Strings.Replace(XPasIDstr, "'", "''") & "' "
                            Try
                                If ConnW3.State = ConnectionState.Closed Then ConnW3.Open()
                                Dim w3comm2 As OleDbCommand = New OleDbCommand(SQLtekst, ConnW3)
                                Drs = w3comm2.ExecuteReader()

                            Catch myex As Exception
                                MsgBox(myex.ToString, MsgBoxStyle.Critical, "VALNEVIK: HentDiagnose")
                                Application.ExitThread()
                            End Try
                            System.Windows.Forms.Application.DoEvents()
							If Not (Drs Is Nothing) Then
								While Drs.Read
									If Not IsDbNull(Drs.Item("LISTEDPATIENT")) Then
										If Drs.Item("LISTEDPATIENT") = True Then
											If Not IsDbNull(Drs.Item("LISTEDDOC")) Then
												If Drs.Item("LISTEDDOC").ToString.ToUpper.Trim = (BrSign.ToUpper).Trim Then Skriv = True
											End If
										End If
									End If
								End While
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            Drs.Close()
                            System.Windows.Forms.Application.DoEvents()
							Drs = Nothing
                            If ConnW3.State = ConnectionState.Open Then ConnW3.Close()
                        End If
                        If Skriv Then
                            recRapp.AddNew()
                            recRapp.Fields("PasID").Value = XPasIDstr
                            recRapp.Update()
                        End If
                    End If
                End If
				.MoveNext()
			Loop 
			.Close()
		End With
        System.Windows.Forms.Application.DoEvents()
		recSkjema = Nothing
        System.Windows.Forms.Application.DoEvents()
        ' A table-type recordset on the PasID index: Seek lands on the patient's first form, and
        ' MoveNext walks the following forms while PasID still matches.
        recSkjema = dbNOKL2skj.OpenRecordset("tblPeldevioDiab", DAO.RecordsetTypeEnum.dbOpenTable)
        recSkjema.Index = "PasID"

        'Begynner på pasienter og fyller inn legeopplysninger og alt annet
		With recRapp
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                XPasIDstr = .Fields("PasID").Value
                .Edit()
					' These two are reset for each patient so that dates from the previous row are
					' not written again.
					XRegDato = #1/1/2050#
					XEndrDato = #1/1/2050#
                    DDiagDato = DatoTilbake
                    recSkjema.Seek("=", XPasIDstr)
                    If Not recSkjema.NoMatch Then
                        XEkstern = False
                        ' The fields of the form with the latest SkjemaLaget are kept. Example:
                        ' forms created 2019-03-01 and 2020-06-15 raise DDiagDato first to
                        ' 2019-03-01 and then to 2020-06-15, so the second form's dates, consent
                        ' and type are copied.
                        Do While recSkjema.Fields("PasID").Value = XPasIDstr
                            XRegDato = SjkDato(recSkjema.Fields("SkjemaLaget").Value)
                            If XRegDato <> #1/1/2050# And XRegDato > DDiagDato Then
                                XEkstern = False
                                XEndrDato = SjkDato(recSkjema.Fields("skjemaendret").Value)
								XAvsluttDato = SjkDato(recSkjema.Fields("SkjemaAvsluttet").Value)
								If Not IsDBNull(recSkjema.Fields("Ekstern").Value) Then XEkstern = recSkjema.Fields("Ekstern").Value
                                strSamtykke = SjkTxt(recSkjema.Fields("Samtykke").Value)
                                strDiabType = SjkTxt(recSkjema.Fields("DiabType").Value)
                                DDiagDato = XRegDato
                            End If
                            recSkjema.MoveNext()
                            If recSkjema.EOF Then Exit Do
                        Loop
                        ' Form fields are copied only when that latest form lies within
                        ' DatoFraBygg..DatoTilBygg, but Ekstern is written whenever any form
                        ' exists.
                        If DDiagDato >= DatoFraBygg And DDiagDato <= DatoTilBygg Then
                            .Fields("SkjemaLaget").Value = DDiagDato
                            If XEndrDato <> #1/1/2050# Then .Fields("skjemaendret").Value = XEndrDato
                            If XAvsluttDato <> #1/1/2050# Then .Fields("SkjemaAvsluttet").Value = XAvsluttDato
                            .Fields("Samtykke").Value = strSamtykke
                            .Fields("DiabType").Value = strDiabType
                        End If
                        .Fields("Ekstern").Value = XEkstern
                    End If

                    ' One PATIENTS lookup per report row supplies name, birth date, gender and
                    ' listed doctor.
                    SQLsetn = "SELECT LASTNAME, FIRSTNAME, BIRTHDATE, GENDER, listedDoc as FLEGE, listedPatient as LISTED FROM PATIENTS" & " WHERE PATIENTID = '" & Microsoft.VisualBasic.Strings.Replace(XPasIDstr, "'", "''") & "' "
                    Try
                        If ConnW3.State = ConnectionState.Closed Then ConnW3.Open()
                        Dim w3comm3 As OleDbCommand = New OleDbCommand(SQLsetn, ConnW3)
                        Drs = w3comm3.ExecuteReader()

                    Catch myex As Exception
                        MsgBox(myex.ToString, MsgBoxStyle.Critical, "VALNEVIK: Hent Kartotek")
                        Application.ExitThread()
                    End Try
                    If Not IsDBNull(Drs) Then
                        While Drs.Read
                            XNavn = Trim(SjkTxt(Drs.Item("LASTNAME")))
                            If Len(XNavn) > 0 Then XNavn = XNavn & ", "
                            XNavn = XNavn & Trim(SjkTxt(Drs.Item("FIRSTNAME")))
                            ' The name is stored as "Last, First", cut to 40 characters; an empty
                            ' name becomes a single space.
                            If Len(XNavn) > 40 Then XNavn = Left(XNavn, 40) 'id 2221 040710
                            If Len(XNavn) = 0 Then XNavn = " "

                            AldMnd = 0
                            XFDato = SjkDato(Drs.Item("BIRTHDATE"))
                            XEndrDato = SjkDato(.Fields("skjemaendret").Value)
                            XRegDato = SjkDato(.Fields("SkjemaLaget").Value)
                            BDiagDato = SjkDato(.Fields("DiagDato").Value)
                            ' The age reference date is DiagDato, else skjemaendret, else
                            ' SkjemaLaget, which itself falls back to DiagDato.
                            If XRegDato = #1/1/2050# Then XRegDato = SjkDato(.Fields("DiagDato").Value)
                            If XFDato <> #1/1/2050# Then
                                If BDiagDato <> #1/1/2050# Then
                                    ' Whole months are counted. Born 1950-03-28 with a diagnosis
                                    ' on 2010-05-01 gives 721 months, so PasAlder becomes 60.
                                    AldMnd = HeleMaaneder(XFDato, BDiagDato)
                                Else
                                    If XEndrDato <> #1/1/2050# Then
                                        AldMnd = HeleMaaneder(XFDato, XEndrDato)
                                    Else
                                        AldMnd = HeleMaaneder(XFDato, XRegDato)
                                    End If
                                End If
                                ' A negative month count gets 1200 months (100 years) added.
                                ' Example: -12 becomes 1188, giving age 99.
                                If AldMnd < 0 Then AldMnd = AldMnd + 1200
                            End If

                            XKjonn = SjkTxt(Drs.Item("GENDER"))
                            If XKjonn.Length > 1 Then XKjonn = Left(XKjonn, 1)
                            .Fields("PasNavn").Value = XNavn
                            If XFDato <> #1/1/2050# Then
                                .Fields("PasFdato").Value = XFDato
                                .Fields("PasAlder").Value = AldMnd \ 12
                            End If
                            .Fields("PasKjonn").Value = Left(XKjonn, 1)
                            .Fields("Fastlege").Value = ""
                            ' Fastlege stays empty unless the patient is listed and a doctor value
                            ' is present.
                            If Not IsDBNull(Drs("LISTED")) Then
                                If Drs("LISTED") Then
                                    If Not IsDBNull(Drs("FLEGE")) Then .Fields("Fastlege").Value = Drs("FLEGE").ToString.Trim
                                End If
                            End If

							'Slutt
						End While
					End If
					Drs.Close()
					Drs = Nothing
                    If ConnW3.State = ConnectionState.Open Then ConnW3.Close()
                    ' OperatorID is written only when a signature was given.
                    If Len(BrSign) > 0 Then .Fields("OperatorID").Value = BrSign
                    .Update()
                    .MoveNext()
            Loop
            .Close()
        End With
        ' Recordsets are closed before their databases.
        recRapp = Nothing
        recSkjema.Close()
        recSkjema = Nothing
        LukkSkjemaDB()
        FjernLinkJournal()
        LukkDB()
    End Sub

    ''' <summary>
    ''' Collects distinct RegKontaktId values whose diagnosis note belongs to an event in
    ''' [ByggFraDato, ByggTilDato); the upper bound is exclusive here but inclusive in the W3
    ''' variant. IPHentKartotekInfo then sets XFDato, XKjonn, XSign and blnListePas for each
    ''' patient, and these are copied into the arrays.
    ''' </summary>
    Public Sub IPHentDiabetesDiagnose1Aar()
        Dim ipRs As OleDbDataReader
        Dim DiagDato As Date
        Dim BDiagDato As Date
        Dim Skriv As Boolean
        Dim SQLtekst As String
        Dim StrORA3 As String
        Dim j As Integer
        Dim mndAar As Integer
        Dim mnd As Integer
        Dim aar As Integer
        Dim ledigePlasser As Integer
        Dim strSign As String
        Dim strHPR As String
        Dim strSQL As String
        Dim XText As String
        dictHPRcreate(MR.EPRtypes.Infodoc)


        SQLtekst = "SELECT jk.RegKontaktId" _
            & " FROM IDSYS.JouDiagnose jd JOIN IDSYS.JouNotat jn on jn.jouNotatId=jd.JouNotat_Id" _
            & " JOIN IDSYS.JouHend jh on jh.JouHendId=jn.JouHend_Id" _
            & " JOIN IDSYS.JouKart jk on jk.JourId=jh.Jou_Id" _
            & " WHERE " & strDiagBetIP _
            & " AND (jh.HendDateTm >= " & ByggFraDato & ")" _
            & " AND (jh.HendDateTm < " & ByggTilDato & ")" _
            & " GROUP BY jk.RegKontaktId "

        SQLsetn = SQLtekst
        ' In test mode, the two date bounds are shown before the query runs.
        If blnTest Then
            MsgBox("ByggFraDato: " & ByggFraDato)
            MsgBox("ByggTilDato: " & ByggTilDato)
        End If
        Try
            If ConnIP.State = ConnectionState.Closed Then ConnIP.Open()
            Dim ipComm As OleDbCommand = New OleDbCommand(SQLsetn, ConnIP)
            ipRs = ipComm.ExecuteReader()

        Catch myex As Exception
            MsgBox(myex.ToString, MsgBoxStyle.Critical, "IP_LesDiagnoser")
            Application.ExitThread()
        End Try

        Dim a As Integer = 0
        DAntPas = 0
        If Not (ipRs Is Nothing) Then
            While ipRs.Read
                XPasID = SjkNum(ipRs.Item("RegKontaktID"))
                ' Only positive ids are kept. When fewer than 5 free slots remain, the array grows
                ' to a+101 elements, keeping its contents. Example: with UBound 100, a=96 leaves 4
                ' free slots, so it is resized to UBound 196.
                If XPasID > 0 Then
                    DPasid(a) = XPasID
                    a = a + 1
                    ledigePlasser = UBound(DPasid) - a
                    If ledigePlasser < 5 Then
                        ReDim Preserve DPasid(a + 100)
                    End If
                End If
            End While
        End If
        If Not (ipRs Is Nothing) Then ipRs.Close()
        ipRs = Nothing
        If ConnIP.State = ConnectionState.Open Then ConnIP.Close()
        System.Windows.Forms.Application.DoEvents()
        'Leser pasientdiagnoser fra IPLS

        DAntPas = a
        ' The per-patient arrays are reallocated (cleared) to a+1 elements only for more than 100
        ' patients; otherwise their existing size is used. This also clears DPasIDstr.
        If a > 100 Then
            ReDim DFDato(a)
            ReDim DKjonn(a)
            ReDim DFastLege(a)
            ReDim DSkjema(a)
            ReDim DPasIDstr(a)
        End If

        a = 0
        Do While a < DAntPas
            IPHentKartotekInfo(DPasid(a))
            ' The birth date is stored as "yyyy-MM", or " " when only the marker is present.
            DFDato(a) = " "
            If Not IsDBNull(XFDato) Then
                If XFDato <> #1/1/2050# Then DFDato(a) = XFDato.ToString("yyyy-MM")
            End If
            DKjonn(a) = " "
            Try
                If Not IsDBNull(XKjonn) Then
                    ' "M" maps to "1" and "K" to "2"; other values are kept, and an empty value
                    ' leaves " ". Errors in this block are ignored.
                    If XKjonn = "M" Then XKjonn = "1"
                    If XKjonn = "K" Then XKjonn = "2"
                    If XKjonn.Length > 0 Then DKjonn(a) = XKjonn
                End If
            Catch myex As Exception

            End Try

            ' "0" means no signature was found or the patient is not listed.
            DFastLege(a) = "0"
            If Trim(XSign) <> "" And blnListePas Then DFastLege(a) = XSign
            DSkjema(a) = "false"
            a = a + 1
        Loop
        ' Each distinct non-numeric signature is looked up once. The inner loop replaces it at
        ' this and every later position (ignoring case and outer spaces), so those positions are
        ' skipped later if the result is numeric. Example: "ABC" at positions 0 and 3 is replaced
        ' in both during a=0.
        a = 0
        Do While a < DAntPas
            strSign = DFastLege(a)
            If Not IsNumeric(strSign) Then
                strHPR = GetHPRfromSign(strSign)

                j = a
                Do While j < DAntPas
                    If DFastLege(j).ToUpper.Trim = strSign.ToUpper.Trim Then DFastLege(j) = strHPR
                    j = j + 1
                Loop
            End If
            a = a + 1
        Loop


    End Sub
    ''' <summary>
    ''' Same flow as the IP variant, but it reads GUID patient ids from DIAGNOSES with both date
    ''' bounds inclusive, stores them in DPasIDstr and fills details through W3HentKartotekInfo.
    ''' </summary>
    Public Sub W3HentDiabetesDiagnose1Aar()
        Dim Drs As OleDbDataReader
        Dim DiagDato As Date
        Dim BDiagDato As Date
        Dim Skriv As Boolean
        Dim SQLtekst As String
        Dim strSQL As String
        Dim StrORA3 As String
        Dim j As Integer
        Dim mndAar As Integer
        Dim mnd As Integer
        Dim aar As Integer
        Dim ledigePlasser As Integer
        Dim strSign As String
        Dim strHPR As String
        dictHPRcreate(MR.EPRtypes.WinMed3)

        SQLtekst = "SELECT PATIENTID" _
            & " FROM DIAGNOSES D" _
            & " WHERE " & strDiagBetW3 _
            & " AND (DATE >= " & ByggFraDato & ")" _
            & " AND (DATE <= " & ByggTilDato & ")" _
            & " GROUP BY PATIENTID ;"
        SQLsetn = SQLtekst

        Try
            If ConnW3.State = ConnectionState.Closed Then ConnW3.Open()
            Dim w3comm1 As OleDbCommand = New OleDbCommand(SQLsetn, ConnW3)
            Drs = w3comm1.ExecuteReader()

        Catch myex As Exception
            MsgBox(myex.ToString, MsgBoxStyle.Critical, "W3_LesDiagnoser")
            Application.ExitThread()
        End Try

        Dim a As Integer = 0
        DAntPas = 0
        If Not IsDBNull(Drs) Then
            While Drs.Read
                XPasIDstr = SjkGuid(Drs.Item("PATIENTID"))
                If XPasIDstr <> " " Then
                    DPasIDstr(a) = XPasIDstr
                    a = a + 1
                    ledigePlasser = UBound(DPasIDstr) - a
                    ' The growth rule is the same as for DPasid: resize to a+100 when fewer than 5
                    ' free slots remain.
                    If ledigePlasser < 5 Then
                        ReDim Preserve DPasIDstr(a + 100)
                    End If
                End If
            End While
        End If
        Drs.Close()
        Drs = Nothing
        If ConnW3.State = ConnectionState.Open Then ConnW3.Close()
        System.Windows.Forms.Application.DoEvents()
        'Leser pasientdiagnoser fra W3

        DAntPas = a
        ' For more than 100 patients, this also clears DPasid.
        If a > 100 Then
            ReDim DFDato(a)
            ReDim DKjonn(a)
            ReDim DFastLege(a)
            ReDim DSkjema(a)
            ReDim DPasid(a)
        End If
        XEndrDato = Now.Date
        a = 0
        Do While a < DAntPas
            W3HentKartotekInfo(DPasIDstr(a))
            DFDato(a) = " "
            If Not IsDBNull(XFDato) Then
                If XFDato <> #1/1/2050# Then DFDato(a) = XFDato.ToString("yyyy-MM")
            End If
            ' Unlike the IP variant, there is no empty check here, so DKjonn takes XKjonn as it
            ' stands.
            If XKjonn = "M" Then XKjonn = "1"
            If XKjonn = "K" Then XKjonn = "2"
            DKjonn(a) = XKjonn

            DFastLege(a) = "0"
            If Trim(XSign) <> "" And blnListePas Then DFastLege(a) = XSign
            DSkjema(a) = "false"
            a = a + 1
        Loop
        a = 0
        ' Each signature is resolved once, with the same forward replacement as in the IP variant.
        Do While a < DAntPas
            strSign = DFastLege(a)
            If Not IsNumeric(strSign) Then
                strHPR = GetHPRfromSign(strSign)
                j = a
                Do While j < DAntPas
                    If DFastLege(j).ToUpper.Trim = strSign.ToUpper.Trim Then DFastLege(j) = strHPR

                    j = j + 1
                Loop
            End If
            a = a + 1
        Loop

    End Sub
End Module
