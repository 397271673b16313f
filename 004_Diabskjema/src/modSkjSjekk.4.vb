' Loads the patient and clinician context the diabetes form needs, and decides whether the form
' may open at all. HentSystemXpas splits FrameParam into a patient ID and signatures, then reads
' the patient record and refuses patients under 18. It also requires a diabetes diagnosis before
' it fills the name and birth labels on PeldevioDiab, looks up the doctor's HPR number and marks
' whether takst 109 was sent this year. Each database query first tries the READIT login and falls
' back to DBREAD. Results go into shared module fields such as mPasID, mPasNavn, mFDato,
' mPasKjonn, mHPR and LegeSign.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Partial Public Module modSkjSjekk
	'Dette er hovedmodulen for skjemaet.
	
	'Deklarerer initielle variable for pasient, hentes fra allmennxp (TX eller G16).

    'For å angi hvem som er pålogget søsterskjemaet

	
	Private Sub HentSystemXpas()
		
		'FrameParam er pasient-ID (TX) fra allmennlegens sammenligningsteknologi ved trigging.
		'FrameParam kan også være pasient-ID fra G16.
		
		mPasID = ""
		' These resets mean that a failed lookup leaves the name and gender empty and the birth
		' date set to the current moment.
		mPasNavn = ""
		mFDato = Now
		mPasKjonn = ""
		
        LoggStatus("Skal hente caption")
		HentCaptionTxtSX()
		LoggStatus("Har hentet caption")
		
        ' The flag stays True on every early return, so only a run that reaches the end of the
        ' method clears it.
        blnStoppSkjema = True

		If FrameParam = "" Then
			LoggStatus("FrameParam er blank, avslutter")
			Return
		Else
			LoggStatus("Fant Frame å jobbe med")
			Dim strFrameParam() As String
			' The expected form is ID#doctor or ID#doctor#operator; for example "123#AB#CD" gives
			' mPasID 123, LegeSign AB, OperatorSign CD and Medarbeider True, while "123#AB" gives
			' Medarbeider False.
			strFrameParam = FrameParam.Split("#")
			If strFrameParam.Length = 3 Then
				Medarbeider = True
				LegeSign = strFrameParam(1)
				OperatorSign = strFrameParam(2)
			Else
				Medarbeider = False
				LegeSign = strFrameParam(1)
			End If
			mPasID = strFrameParam(0)
		End If
		
		LoggStatus("Søker pasienten i kartotek")
		Dim rsPas As IDataReader
		Dim tmpConn As String
		Dim rootDir As String
		rootDir = JournalOmr & "\Data"

        Dim Moja_veza As OleDbConnection

        ' OleDb parameters are positional, so the "?" name passed to AddWithValue has no effect;
        ' only the order of the added values matters.
        SQLsetn = "SELECT * FROM KARTOTEK WHERE ID=?"
		Try 
			tmpConn = "Provider=Lcpi.IBPROVIDER" & _
			";Password=<READIT_PASSWORD>" & _
			";User ID=READIT" & _
			";Data Source=" & InterBaseAdr & _
			";Auto_commit=True" & _
			";ctype=NONE" & _
			";unicode_mode=true" & _
			";ctype_none=WIN1252"
			
			Moja_veza = New OleDbConnection(tmpConn)
			If Moja_veza.State = ConnectionState.Closed Then
				Moja_veza.Open()
			End If
			
			Dim Moja_komanda As New OleDbCommand(SQLsetn, Moja_veza)
			Moja_komanda.Parameters.AddWithValue("?", mPasID)
			
			'Execute the SQL command.
			rsPas = Moja_komanda.ExecuteReader
		Catch eks As Exception
			' The first connection is closed before the same query is retried with the DBREAD
			' login.
			If Moja_veza IsNot Nothing Then Moja_veza.Close()
			'Neste script skal kjøre mot basen via VALNEVIK
			Try 
				tmpConn = "Provider=Lcpi.IBPROVIDER" & _
				";Password=<DBREAD_PASSWORD>" & _
				";User ID=DBREAD" & _
				";Data Source=" & InterBaseAdr & _
				";Auto_commit=True" & _
				";ctype=NONE" & _
				";unicode_mode=true" & _
				";ctype_none=WIN1252"
				
				Moja_veza = New OleDbConnection(tmpConn)
				If Moja_veza.State = ConnectionState.Closed Then
					Moja_veza.Open()
				End If
				
				Dim Moja_komanda As New OleDbCommand(SQLsetn, Moja_veza)
				Moja_komanda.Parameters.AddWithValue("?", mPasID)
				
				'Execute the SQL command.
				rsPas = Moja_komanda.ExecuteReader
			Catch eks2 As Exception
				' If both logins fail, the message shows the first exception, not the second, and
				' it appears only when a user started the form.
				If AutoTrigget = False Then
					MsgBox(eks.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
				End If
				If Moja_veza IsNot Nothing Then Moja_veza.Close()
				Return
			End Try
			
		End Try
		
		Dim d1 As Date
		Dim navn As String
		Dim fnavn As String
        ' Only rows with a non-null FDATO are used; if several rows match, the values from the
        ' last one remain.
        Do While rsPas.Read
            If Not IsDBNull(rsPas.Item("FDATO")) Then
                d1 = CDate(rsPas.Item("FDATO"))
                If Not IsDBNull(rsPas.Item("ENAVN")) Then
                    navn = CStr(rsPas.Item("ENAVN"))
                End If
                If Not IsDBNull(rsPas.Item("FNAVN")) Then
                    fnavn = CStr(rsPas.Item("FNAVN"))
                End If
                If Not IsDBNull(rsPas.Item("KJOENN")) Then
                    mPasKjonn = CStr(rsPas.Item("KJOENN"))
                End If
            End If
        Loop

        mPasKjonn = UCase(mPasKjonn)
		' A gender code of F becomes K, so later code sees K for both spellings.
		If mPasKjonn = "F" Then
			mPasKjonn = "K"
		End If
        ' With no patient row, this yields a single space, which is why the check below trims
        ' before comparing.
        mPasNavn = fnavn & " " & navn
		mFDato = d1
        rsPas.Close()
        rsPas = Nothing
		'Slå av kontakt med DB
        If Moja_veza.State = ConnectionState.Open Then
            Moja_veza.Close()
        End If

        If mPasNavn.Trim <> "" Then
            LoggStatus("Fant pasienten i kartotek")
        Else
            LoggStatus("Fant ikke pasienten i kartotek")
        End If
		
		' Only completed years count: the patient is under 18 until the 18th birthday. If no
		' patient row was read, d1 keeps the default date and the check passes. End below
		' terminates the whole application, not just this method.
		If d1.AddYears(18) > Now Then
			If AutoTrigget = False Then
				Dim frmOK1 As New frmOK
                frmOK1.Label1.Text = "Pasienten er yngre enn 18 år." & vbNewLine & "VALNEVIK diabetesskjema blir derfor ikke åpnet."
                frmOK1.TopMost = True
                frmOK1.StartPosition = FormStartPosition.CenterScreen
                frmOK1.Refresh()
                frmOK1.ShowDialog()
            Else
                LoggStatus("Pasienten er under 18 år, Diabskjema avslutter normalt.")
            End If
			End
		End If
		
		'Sjekk diagnoser
		LoggStatus("Søker pasientens diagnoser etter diabetes")
		' Diagnoses use the same two-login fallback as the patient lookup; any failure returns
		' before the form is filled.
		SQLsetn = "SELECT * FROM DIAGNOSE WHERE ID=?"
		Try 
            tmpConn = "Provider=Lcpi.IBPROVIDER" & _
            ";Password=<READIT_PASSWORD>" & _
            ";User ID=READIT" & _
            ";Data Source=" & InterBaseAdr & _
            ";Auto_commit=True" & _
            ";ctype=NONE" & _
            ";unicode_mode=true" & _
            ";ctype_none=WIN1252"

            Moja_veza = New OleDbConnection(tmpConn)
            If Moja_veza.State = ConnectionState.Closed Then
                Moja_veza.Open()
            End If

            Dim Moja_komanda As New OleDbCommand(SQLsetn, Moja_veza)
            Moja_komanda.Parameters.AddWithValue("?", mPasID)

            'Execute the SQL command.
            rsPas = Moja_komanda.ExecuteReader
		Catch eks As Exception
            'Neste script skal kjøre mot basen via VALNEVIK
            Try
                tmpConn = "Provider=Lcpi.IBPROVIDER" & _
                ";Password=<DBREAD_PASSWORD>" & _
                ";User ID=DBREAD" & _
                ";Data Source=" & InterBaseAdr & _
                ";Auto_commit=True" & _
                ";ctype=NONE" & _
                ";unicode_mode=true" & _
                ";ctype_none=WIN1252"
                
                Moja_veza = New OleDbConnection(tmpConn)
                If Moja_veza.State = ConnectionState.Closed Then
                    Moja_veza.Open()
                End If
                
                Dim Moja_komanda As New OleDbCommand(SQLsetn, Moja_veza)
                Moja_komanda.Parameters.AddWithValue("?", mPasID)
                
                'Execute the SQL command.
                rsPas = Moja_komanda.ExecuteReader
			Catch eks2 As Exception
                If AutoTrigget = False Then
                    MsgBox(eks.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                End If
                Return
            End Try
			
		End Try
		Dim Diabetes As Boolean
		Diabetes = False
		' The scan stops at the first row that counts as diabetes, so the rows after it are not
		' read.
		Do While rsPas.Read
			If Not IsDBNull(rsPas.Item("ICPCNR")) Then
				If Not IsDBNull(rsPas.Item("VER")) Then
					Dim strICPC As String
					' Normalising the code lets variants match; for example " e11.9" and "E 11"
					' both become strings starting with E11.
					strICPC = rsPas.Item("ICPCNR").ToString.ToUpper.Replace(" ", "")
					' When VER is 10, only the E10–E14 prefixes count; any other VER value also
					' accepts T89 and T90.
					If rsPas.Item("VER") = 10 Then
						If strICPC.StartsWith("E10") Or strICPC.StartsWith("E11") Or strICPC.StartsWith("E12") Or _
						strICPC.StartsWith("E13") Or strICPC.StartsWith("E14") Then
							Diabetes = True
							Exit Do
						End If
					Else
						If strICPC.StartsWith("T90") Or strICPC.StartsWith("E10") Or strICPC.StartsWith("E11") Or _
						strICPC.StartsWith("E12") Or strICPC.StartsWith("E13") Or strICPC.StartsWith("E14") Or _
						strICPC.StartsWith("T89") Then
							Diabetes = True
							Exit Do
						End If
					End If
				End If
			End If
		Loop
        rsPas.Close()
        rsPas = Nothing
		'Slå av kontakt med DB
        If Moja_veza.State = ConnectionState.Open Then
            Moja_veza.Close()
        End If

        If Diabetes = True Then
            LoggStatus("Fant diabetes-diagnose")
        End If
		
		'Gå ikke videre hvis dette ikke er en diabetikk
		If Diabetes = True Then
		Else
			Dim blnStoppSkjema As Boolean
			blnStoppSkjema = True
            LoggStatus("Fant ingen diabetes-diagnose")
            ' Without a diabetes code, a user-started run gets a dialog, and an automatic run only
            ' logs before returning.
            If AutoTrigget = False Then
				Dim frmOK1 As New frmOK
                frmOK1.Label1.Text = "Pasienten har ingen diabetesdiagnose." & vbNewLine & "VALNEVIK diabetesskjema blir derfor ikke åpnet."
                frmOK1.TopMost = True
                frmOK1.StartPosition = FormStartPosition.CenterScreen
                frmOK1.Refresh()
                frmOK1.ShowDialog()
            Else
                LoggStatus("Fant ingen diabetes-diagnose på denne pasienten. Avslutter Diabskjema normalt")
            End If
			Return
		End If
		
		
		'Brukerdata
		LoggStatus("Søker brukerdata")
		Dim DatoStr As String
		' For example, a birth date of 5 March 1960 is shown as 05.03.1960, followed by the age in
		' years.
		DatoStr = d1.ToString("dd.MM.yyyy")
		' The age shown counts calendar-year boundaries with DateDiff.
		PeldevioDiab.DefInstance.tlblFodt.Text = DatoStr & "  (" & DateDiff(DateInterval.Year, d1, Now) & " år)"
        PeldevioDiab.DefInstance.tlblNavn.Text = mPasNavn

        'Eksistens av skjemaer
        Dim DiabExist = True
		
		'Finne HPRnrFra BRUKERE etter init fra BRUKERE
		LoggStatus("Skal finne HPR og initialer")
		' mHPR is cleared first, so it stays empty when no user matches or the query fails.
		mHPR = ""
		' The query fetches every user, and the matching is done in the loop below rather than in
		' SQL.
		SQLsetn = "SELECT HPRNR, INIT FROM BRUKERE"
		
		Try 
            tmpConn = "Provider=Lcpi.IBPROVIDER" & _
            ";Password=<READIT_PASSWORD>" & _
            ";User ID=READIT" & _
            ";Data Source=" & InterBaseAdr & _
            ";Auto_commit=True" & _
    ";ctype=NONE" & _
    ";unicode_mode=true" & _
    ";ctype_none=WIN1252"

            Moja_veza = New OleDbConnection(tmpConn)
            If Moja_veza.State = ConnectionState.Closed Then
                Moja_veza.Open()
            End If

            Dim Moja_komanda As New OleDbCommand(SQLsetn, Moja_veza)

            'Execute the SQL command.
            rsPas = Moja_komanda.ExecuteReader
		Catch eks As Exception
            'Neste script skal kjøre mot basen via VALNEVIK
            Try
                tmpConn = "Provider=Lcpi.IBPROVIDER" & _
                ";Password=<DBREAD_PASSWORD>" & _
                ";User ID=DBREAD" & _
                ";Data Source=" & InterBaseAdr & _
                ";Auto_commit=True" & _
                ";ctype=NONE" & _
                ";unicode_mode=true" & _
                ";ctype_none=WIN1252"
                
                Moja_veza = New OleDbConnection(tmpConn)
                If Moja_veza.State = ConnectionState.Closed Then
                    Moja_veza.Open()
                End If
                
                Dim Moja_komanda As New OleDbCommand(SQLsetn, Moja_veza)
                
                'Execute the SQL command.
                rsPas = Moja_komanda.ExecuteReader
			Catch eks2 As Exception
                If AutoTrigget = False Then
                    MsgBox(eks.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                End If
                Return
            End Try
			
		End Try
		
        Do While rsPas.Read
            If (Not IsDBNull(rsPas.Item("INIT"))) And (Not IsDBNull(rsPas.Item("HPRNR"))) Then
                ' INIT matches LegeSign after trimming, ignoring case, and the HPR number must be
                ' exactly 7 characters; for example INIT " ab " matches LegeSign "AB" only if
                ' HPRNR trims to something like "1234567".
                If UCase(Trim(CStr(rsPas.Item("INIT")))) = UCase(LegeSign) And Trim(CStr(rsPas.Item("HPRNR"))).Length = 7 Then
                    mHPR = Trim(CStr(rsPas.Item("HPRNR")))
                    Exit Do
                End If
            End If
        Loop

        rsPas.Close()
        rsPas = Nothing
		'Slå av kontakt med DB
        If Moja_veza.State = ConnectionState.Open Then
            Moja_veza.Close()
        End If

        If mHPR.Trim <> "" Then
            LoggStatus("Fant legens HPRnummer")
        Else
            LoggStatus("Fant ikke denne legens HPRnummer")
        End If

        'takst 109
        LoggStatus("Søker takst 109 på denne pasienten")
		' Only the year of the returned date is used below.
		Dim datoTak109 As Date = HentSystemXTakst()
		Dim strTxtIsTakstSendt As String = ""

        ' Any error here is swallowed, leaving the label unchanged, so a failed takst check never
        ' stops the form.
        Try
            ' A date from an earlier year leaves the label at its default text and only writes to
            ' the log.
            If datoTak109.Year = Now.Year Then
                PeldevioDiab.DefInstance.lblTakst.Text = "Takst 109 er sendt inn i år"
                PeldevioDiab.DefInstance.lblTakst.ForeColor = Drawing.Color.DarkGreen
                LoggStatus("Takst 109 er sendt inn i år")
            Else
                LoggStatus("Takst 109 er IKKE sendt inn i år")
            End If
		Catch eks As Exception
			
		End Try
		
		Dim status_1 As Boolean
		status_1 = True
        LoggStatus("Ferdigmed HentSystemXpas")
        ' Clearing the flag marks that every check passed and the form may open.
        blnStoppSkjema = False
		
	End Sub
End Module
