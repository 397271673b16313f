' Reads the ATC codes of a patient's ongoing medication from one of several journal databases and
' shows them on the diabetes form. Each Hent…FastMed routine queries its own source with the
' patient id mPasID, keeps each non-blank code once, and passes the array to SettFastMed.
' SettFastMed sorts the codes into drug groups by prefix and fills the labels on
' PeldevioDiab.DefInstance. The routines share the module-level SQLsetn, the shared OleDb
' connection oConnOleDb and the AutoTrigget flag. If a query fails, the routine exits before
' SettFastMed, so the form keeps its previous values.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data.Odbc
Partial Public Module modSkjSjekk
	
	
	
	
	''' <summary>
	''' Collects the current codes through the shared connection. If the full query fails, it
	''' retries with a simpler one before giving up.
	''' </summary>
	Public Sub HentInfodocFastMed(ByVal OppdaterSkjema As Boolean)

		Dim oCommand As Oledb.OleDbCommand
		Dim oDataReader As Oledb.OleDbDataReader
		Dim strFastMedATC() As String
		Dim i As Integer
		Dim ATCString As String
        ' Today's date as yyyyMMdd is spliced into the SQL as a literal and compared with
        ' expirationdate, so prescriptions expiring today or earlier are excluded.
        Dim dbdate As String = Now.ToString("yyyyMMdd")

		'**** Oppretter og åpner tilkobling til database
		
		'**** Henter initial data
		
		Try
			
            ' Rows are ordered by code and then by newest note first, so the first row of each
            ' code group is its most recent prescription; the loop below depends on that order.
            SQLsetn = "SELECT NotatDateTm, jr.ATC as ATC_CODE, SepositDateTm FROM IDSYS.JouRpPrescription jr " & _
                       "JOIN IDSYS.JouNotat jn ON jn.JouNotatId=jr.JouNotat_Id " & _
                       "JOIN IDSYS.JOUHEND jh ON jh.JouHendID=jn.JouHend_Id " & _
                       "JOIN IDSYS.JOUKART jk ON jk.JourID=jh.Jou_Id WHERE(jr.Rptype = 1 And jk.RegKontaktID=?) and RpFlags = '32' and (expirationdate is NULL or expirationdate>'" & dbdate & "') " & _
                       "ORDER BY jr.ATC, NotatDateTm DESC"


			' oConnOleDb is shared with other routines, so it is opened only when closed; it is
			' closed again once the reader is done.
			If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
			Dim oCmd As Oledb.OleDbCommand = New Oledb.OleDbCommand(SQLsetn, oConnOleDb)
			' OleDb parameters are positional, so the "?" name is only a placeholder; mPasID must
			' convert to Long or the call throws and the fallback runs.
			oCmd.Parameters.AddWithValue("?", CLng(mPasID))
			oDataReader = oCmd.ExecuteReader
			
		Catch excp As Exception
			Try
                ' The fallback drops the expiration filter and the ordering and returns each code
                ' once, with SepositDateTm always null, so every code it returns passes the check
                ' in the loop.
                SQLsetn = "SELECT DISTINCT jr.ATC as ATC_CODE, null as SepositDateTm from IDSYS.JouRpPrescription jr " &
                            "JOIN IDSYS.JouNotat jn ON jn.JouNotatId=jr.JouNotat_Id " & _
                       "JOIN IDSYS.JOUHEND jh ON jh.JouHendID=jn.JouHend_Id " & _
                       "JOIN IDSYS.JOUKART jk ON jk.JourID=jh.Jou_Id " &
                     "WHERE jr.Rptype=1 And SepositDatetm is NULL And jk.RegKontaktID=?"

				If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
				Dim oCmd As Oledb.OleDbCommand = New Oledb.OleDbCommand(SQLsetn, oConnOleDb)
				oCmd.Parameters.AddWithValue("?", CLng(mPasID))
				oDataReader = oCmd.ExecuteReader
			Catch e As Exception
				' Unlike the other routines, this message is shown even when AutoTrigget is set.
				MsgBox(e.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
				Exit Sub
			End Try
		End Try
		
		'**** Behandler data
		
		ReDim strFastMedATC(0)
		' ATCString holds the previous row's code, so only the first row of each adjacent group is
		' considered.
		ATCString = ""
		Do While oDataReader.Read
			
			If Not IsDBNull(oDataReader.Item("ATC_CODE")) Then
				If oDataReader.Item("ATC_CODE").trim <> "" Then
					
					' ATCString is updated for every non-blank row, so the newest row alone
					' decides a code. For rows (X, null), (X, dated), (Y, dated), (Y, null), X is
					' added and Y is not, because Y's first row has a SepositDateTm.
					If SjkTxt(oDataReader.Item("ATC_CODE")) <> ATCString And IsDBNull(oDataReader.Item("SepositDatetM")) Then
						If i = 0 Then
							strFastMedATC(0) = SjkTxt(oDataReader.Item("ATC_CODE"))
						Else
							' Slot 0 already exists after the initial ReDim, so the array grows
							' only from the second code on. With no qualifying rows, the single
							' element stays Nothing and is still passed on.
							ReDim Preserve strFastMedATC(i)
							strFastMedATC(i) = SjkTxt(oDataReader.Item("ATC_CODE"))
						End If
						i = i + 1
					End If
					ATCString = SjkTxt(oDataReader.Item("ATC_CODE"))
				End If
			End If
		Loop 
		oDataReader.Close()
		If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
		' The form is updated only after the reader and connection are released.
		SettFastMed(strFastMedATC, OppdaterSkjema)
	End Sub
	
	
	''' <summary>
	''' Reads the codes flagged FASTMED from a file database in the Data folder under the journal
	''' area. It opens its own connection instead of the shared one.
	''' </summary>
	Public Sub HentWinmedFastMed(ByVal OppdaterSkjema As Boolean)
		
		Dim oDataReader As Oledb.OleDbDataReader
		Dim dbConnected As Oledb.OleDbConnection
		Dim strConnection As String
		Dim intcount As Object
		Dim dbsProviderCString As String
		Dim strFastMedATC() As String
		Dim i As Integer
		Dim ATCString As String
		
        Dim JournalOmr As String = modSkjSjekk.Journalomr & "\Data"

        dbConnected = New Oledb.OleDbConnection
		SQLsetn = "SELECT ATCNR, DATO from TBL00092 where FASTMED and PASIENTID=? ORDER BY ATCNR, DATO DESC;"
		
		'**** Oppretter og åpner tilkobling til database
		
		Try
			' The connection is opened read-only and shares the files with other programs.
			dbsProviderCString = "Provider=VFPOLEDB.1;Data Source=" & JournalOmr & ";Mode=Read|Share Deny None;Collating Sequence=general"
			dbConnected = New Oledb.OleDbConnection(dbsProviderCString)
			If dbConnected.State = ConnectionState.Closed Then dbConnected.Open()
			Dim oCmd As Oledb.OleDbCommand = New Oledb.OleDbCommand(SQLsetn, dbConnected)
			oCmd.Parameters.AddWithValue("?", CLng(mPasID))
			oDataReader = oCmd.ExecuteReader
		Catch excp As Exception
			' Any failure while opening or querying ends the routine. The message is suppressed
			' when AutoTrigget is true, so automatic runs fail silently.
			If dbConnected.State = ConnectionState.Open Then dbConnected.Close()
			If AutoTrigget = False Then
				MsgBox(excp.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
			End If
			Exit Sub
		End Try
		
		
		'**** Behandler data
		
		ReDim strFastMedATC(0)
		ATCString = ""
		Do While oDataReader.Read
			
			If Not IsDBNull(oDataReader.Item("ATCNR")) Then
				If oDataReader.Item("ATCNR").trim <> "" Then
					
					' No discontinuation column is checked here, so each distinct non-blank code
					' is kept; the ordering by ATCNR keeps duplicates adjacent.
					If SjkTxt(oDataReader.Item("ATCNR")) <> ATCString Then
						If i = 0 Then
							strFastMedATC(0) = SjkTxt(oDataReader.Item("ATCNR"))
						Else
							ReDim Preserve strFastMedATC(i)
							strFastMedATC(i) = SjkTxt(oDataReader.Item("ATCNR"))
						End If
						i = i + 1
					End If
					ATCString = SjkTxt(oDataReader.Item("ATCNR"))
				End If
			End If
		Loop 
		oDataReader.Close()
		If dbConnected.State = ConnectionState.Open Then dbConnected.Close()
		SettFastMed(strFastMedATC, OppdaterSkjema)
		
	End Sub
	
	''' <summary>
	''' Joins the fixed-medication table to the medication register by product number. The routine
	''' tries to log in with two different user IDs in turn.
	''' </summary>
	Public Sub HentSystemXFastMed(ByVal OppdaterSkjema As Boolean)
		
		Dim oDataReader As Oledb.OleDbDataReader
		Dim dbConnected As Oledb.OleDbConnection
		Dim strConnection As String
		Dim intcount As Object
		Dim dbsProviderCString As String
		Dim strFastMedATC() As String
		Dim i As Integer
		Dim ATCString As String
		
		Dim JournalOmr As String = modSkjSjekk.Journalomr & "\Data"
		
		dbConnected = New Oledb.OleDbConnection
		SQLsetn = "SELECT b.ATCCODE, a.Dato, a.Sepdate from MEDFASTE a INNER JOIN MEDLEXT b ON a.MEDLNUMB=b.MEDLNUMB WHERE a.ID=? ORDER BY b.ATCCODE, a.Dato DESC"
		
		'**** Oppretter og åpner tilkobling til database
		
		Try
			' The first login is tried, and on any failure the connection is closed and the second
			' login is tried with the same SQL.
			dbsProviderCString = "Provider=Lcpi.IBPROVIDER;Password=<readit-password>;User ID=READIT;Data Source=" & InterBaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
			dbConnected = New Oledb.OleDbConnection(dbsProviderCString)
			If dbConnected.State = ConnectionState.Closed Then dbConnected.Open()
			Dim oCmd As Oledb.OleDbCommand = New Oledb.OleDbCommand(SQLsetn, dbConnected)
			oCmd.Parameters.AddWithValue("?", CLng(mPasID))
			oDataReader = oCmd.ExecuteReader
		Catch excp As Exception
			If dbConnected.State = ConnectionState.Open Then dbConnected.Close()
			Try
				dbsProviderCString = "Provider=Lcpi.IBPROVIDER;Password=<dbread-password>;User ID=DBREAD;Data Source=" & InterBaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
				dbConnected = New Oledb.OleDbConnection(dbsProviderCString)
				If dbConnected.State = ConnectionState.Closed Then dbConnected.Open()
				Dim oCmd As Oledb.OleDbCommand = New Oledb.OleDbCommand(SQLsetn, dbConnected)
				oCmd.Parameters.AddWithValue("?", CLng(mPasID))
				oDataReader = oCmd.ExecuteReader
			Catch e As Exception
				
				' Only reached when both logins fail. The message reports the first login's
				' exception, not the second.
				If AutoTrigget = False Then
					MsgBox(excp.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
				End If
				Exit Sub
			End Try
		End Try
		
		'**** Behandler data
		
		ReDim strFastMedATC(0)
		ATCString = ""
		Do While oDataReader.Read
			
			If Not IsDBNull(oDataReader.Item("ATCCODE")) Then
				If oDataReader.Item("ATCCODE").trim <> "" Then
					
					' A code is kept only when its newest row (the dates are sorted descending)
					' has no Sepdate; the rule works as in the journal routine above.
					If SjkTxt(oDataReader.Item("ATCCODE")) <> ATCString And IsDBNull(oDataReader.Item("Sepdate")) Then
						If i = 0 Then
							strFastMedATC(0) = SjkTxt(oDataReader.Item("ATCCODE"))
						Else
							ReDim Preserve strFastMedATC(i)
							strFastMedATC(i) = SjkTxt(oDataReader.Item("ATCCODE"))
						End If
						i = i + 1
					End If
					ATCString = SjkTxt(oDataReader.Item("ATCCODE"))
				End If
			End If
		Loop 
		oDataReader.Close()
		If dbConnected.State = ConnectionState.Open Then dbConnected.Close()
		SettFastMed(strFastMedATC, OppdaterSkjema)
		
	End Sub
	
	''' <summary>
	''' Uses the ODBC connection ODBCVisionConn and a DataSet instead of a reader. DISTINCT already
	''' returns each code once, so no adjacency check is needed.
	''' </summary>
	Public Sub HentVisionFastMed(ByVal OppdaterSkjema As Boolean)
		
		Dim strFastMedATC() As String
		Dim i As Integer
		
		
		
		SQLsetn = "SELECT DISTINCT ATC_CODE from PRESCRIPT, MED_PACK WHERE PRESCRIPT.PACK_ID=MED_PACK.PACK_ID AND PRES_STAT <>'S' AND PRES_ACTIVE=1 AND PAT_ID=?"
		
		' The command builder is attached to the adapter, but only Fill is used here.
		Dim odbcDataSetCommand As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(SQLsetn, ODBCVisionConn)
		Dim odbcDataSetCmdBuilder As Odbc.OdbcCommandBuilder = New Odbc.OdbcCommandBuilder(odbcDataSetCommand)
		Dim odbcDataSet As DataSet = New DataSet
		Dim odbcDataSetTable As DataTable = New DataTable
		Dim rowsCount As Integer
		
		
		Try
			odbcDataSetCommand.SelectCommand.Parameters.AddWithValue("?", CLng(mPasID))
			Dim odbcTableName As String = "FastMed"
			rowsCount = odbcDataSetCommand.Fill(odbcDataSet, odbcTableName)
			odbcDataSetTable = odbcDataSet.Tables(odbcTableName)
		Catch excp As Exception
			MsgBox(excp.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
			Exit Sub
		Finally
			' Runs on both success and failure, so the ODBC connection is never left open after
			' this routine.
			If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
		End Try
		
		
		ReDim strFastMedATC(0)
		Dim myRow As DataRow
		' Every row is copied without a null or blank check; the result depends on how SjkTxt
		' handles such values.
		For Each myRow In odbcDataSetTable.Rows
			If i = 0 Then
				strFastMedATC(0) = SjkTxt(myRow.Item("ATC_CODE"))
			Else
				ReDim Preserve strFastMedATC(i)
				strFastMedATC(i) = SjkTxt(myRow.Item("ATC_CODE"))
			End If
			i = i + 1
		Next myRow
		
		SettFastMed(strFastMedATC, OppdaterSkjema)
		
	End Sub

	''' <summary>
	''' The main query is ordered by ATC code, so rows of one code arrive together and repeated
	''' codes are skipped.
	''' </summary>
	Public Sub HentW3FastMed(ByVal OppdaterSkjema As Boolean)

		Dim oDataReader As Oledb.OleDbDataReader
		Dim dbConnected As Oledb.OleDbConnection
		Dim strConnection As String
		Dim intcount As Object
		Dim dbsProviderCString As String
		Dim strFastMedATC() As String
		Dim i As Integer
		Dim ATCString As String
		' Tomorrow's date, used below so that medications starting today are included by the
		' StartDate filter.
		Dim dt As Date = DateAdd(DateInterval.Day, 1, Now)

        SQLsetn = "SELECT dr.contactid, j.id AS JournalId, j.patientid, lib.created AS startDate, lib.discontinuedDate AS endDate, dr.responsibleInitials AS signature, createUser.initials AS usersign, " & _
                 "p.atcCode as ATC_CODE, p.name AS medName, p.format AS type, p.strength, p.no AS number, p.dosage AS ddd, p.externalId AS medicineId, '' AS atcVersion, p.usageType Bruk, dr.datarowDate AS editdate " & _
             "FROM dbo.FestV2Prescription AS p INNER JOiN dbo.Datarow AS dr ON dr.id = p.id " & _
             "INNER JOIN dbo.Journal AS j ON dr.journalid = j.id " & _
             "INNER JOIN dbo.UserPosition AS createUser ON createUser.positionId = dr.createPositionId " & _
             "INNER JOIN dbo.FestV2DrugInUse AS lib ON lib.prescriptionId = p.id " & _
             "WHERE (1 = 1) AND (lib.deleted <> 1) " & _
             "AND (NOT EXISTS (SELECT 'X' AS Expr1 FROM dbo.FestV2Prescription AS p2 WHERE (p.id = associatedPrescriptionId))) AND p.usageType IN(1) AND lib.discontinuedDate is NULL AND j.patientID=? " & _
             "ORDER BY p.atcCode"
        ' On one named machine the query is replaced by a simpler one against a CurrentMed table.
        ' Both queries expose ATC_CODE and endDate, which the loop reads.
        If Environment.MachineName = "DEV01-LAPTOP" Then
            SQLsetn = "SELECT [Date], atcCode as ATC_CODE, EndDate from CurrentMed WHERE PatientID=? AND StartDate<='" & dt.ToString("yyyyMMdd") & "' " & _
             " AND endDate is NULL and Bruk='1' ORDER BY atcCode, [Date] DESC"
        End If

        '**** Oppretter og åpner tilkobling til database

        Try

            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
            Dim oCmd As Oledb.OleDbCommand = New Oledb.OleDbCommand(SQLsetn, oConnOleDb)
            oCmd.Parameters.AddWithValue("?", CLng(mPasID))
            oDataReader = oCmd.ExecuteReader

        Catch excp As Exception
            If AutoTrigget = False Then
                MsgBox(excp.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            End If
            Exit Sub
        End Try

        '**** Behandler data

        ReDim strFastMedATC(0)
        ATCString = ""
        Do While oDataReader.Read

            If Not IsDBNull(oDataReader.Item("ATC_CODE")) Then
                If oDataReader.Item("ATC_CODE").trim <> "" Then

                    ' Both queries already require a null end date, so the endDate check filters
                    ' nothing extra for their rows.
                    If SjkTxt(oDataReader.Item("ATC_CODE")) <> ATCString And IsDBNull(oDataReader.Item("endDate")) Then
                        If i = 0 Then
                            strFastMedATC(0) = SjkTxt(oDataReader.Item("ATC_CODE"))
                        Else
                            ReDim Preserve strFastMedATC(i)
                            strFastMedATC(i) = SjkTxt(oDataReader.Item("ATC_CODE"))
                        End If
                        i = i + 1
                    End If
                    ATCString = SjkTxt(oDataReader.Item("ATC_CODE"))
                End If
            End If
        Loop
        oDataReader.Close()
        If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
        SettFastMed(strFastMedATC, OppdaterSkjema)

    End Sub
	
	
	''' <summary>
	''' Turns a code array into "ja"/"nei" captions for each drug group, a count label and a
	''' semicolon-separated list of the matched codes. Labels change only when Oppdaterskjema is
	''' true, but lblFasteMedisiner is always rewritten.
	''' </summary>
	Public Sub SettFastMed(ByVal strFastMedATC() As String, ByVal Oppdaterskjema As Boolean)
		
		Dim ATC As String
		Dim ATC1 As String
        Dim ATC3 As String
        '*** NY
        Dim ATC4 As String
        '*** Slutt NY
        Dim ATC5 As String
		Dim i As Integer
        '*** NY
        Dim NiMedAceBT As Integer
        Dim AceBTPå As Boolean
		Dim ProteaseInhib As Boolean
		Dim GluFast As Boolean
		Dim FastMedISTR As String
		
		'*** Setter variabler for den enkelte ATC-kode og oppdaterer post
		AceBTPå = False
		FastMedISTR = ""
		' The code list is rebuilt from scratch on each call.
		PeldevioDiab.DefInstance.lblFasteMedisiner.Text = ""
		NiMedAceBT = 0
		' Every group starts at "nei" and diet-only (lblKost) at "ja". A single match turns a
		' group to "ja", and nothing turns it back within the loop.
		If Oppdaterskjema = True Then
			PeldevioDiab.DefInstance.lblKost.Caption = "ja"
			PeldevioDiab.DefInstance.lblIns.Caption = "nei"
			PeldevioDiab.DefInstance.lblMet.Caption = "nei"
			PeldevioDiab.DefInstance.lblSU.Caption = "nei"
			PeldevioDiab.DefInstance.lblGlit.Caption = "nei"
			PeldevioDiab.DefInstance.lblGLP1.Caption = "nei"
			PeldevioDiab.DefInstance.lblDPP4.Caption = "nei"
			PeldevioDiab.DefInstance.lblSGLT2.Caption = "nei"
			PeldevioDiab.DefInstance.lblAndreD.Caption = "nei"
			PeldevioDiab.DefInstance.lblTromb.Caption = "nei"
			PeldevioDiab.DefInstance.lblWarfarin.Caption = "nei"
			PeldevioDiab.DefInstance.lblLipid.Caption = "nei"
			PeldevioDiab.DefInstance.lblACE.Caption = "nei"
		End If
		
		For i = 0 To strFastMedATC.Length - 1
			
			ATC = SjkTxt(strFastMedATC(i)).ToUpper
			ATC1 = " "
            ATC3 = " "
            '*** NY
            ATC4 = " "
            '*** Slutt NY
            ATC5 = " "
			' ATC1, ATC3, ATC4 and ATC5 are the first 3, 4, 5 and 7 characters. Left returns the
			' whole string when it is shorter, so "A10" gives "A10" in all four. Codes of two
			' characters or fewer keep " " and match nothing.
			If VB.Len(ATC) > 2 Then
				ATC1 = VB.Left(ATC, 3)
                '*** NY
                ATC3 = VB.Left(ATC, 4)
                '*** Slutt NY
                ATC4 = VB.Left(ATC, 5)
                ATC5 = VB.Left(ATC, 7)
			End If
			GluFast = False
			ProteaseInhib = False
			
			' GluFast is set here and cleared by any later group test that matches the same code,
			' so lblAndreD turns "ja" only for codes in these two groups that match no other
			' group.
			If ATC4 = "A10BX" Or ATC4 = "A10BF" Then
				GluFast = True
				ProteaseInhib = True
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblKost.Caption = "nei"
				End If
				FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			If ATC3 = "A10A" Then
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblIns.Caption = "ja"
				End If
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblKost.Caption = "nei"
				End If
				FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			' A code can match several groups, and each match appends it to the list again.
			' A10BD05 sets both lblMet and lblGlit and is listed twice.
			If ATC5 = "A10BA02" Or ATC5 = "A10BD02" Or ATC5 = "A10BD03" Or ATC5 = "A10BD05" Or ATC5 = "A10BD07" Or ATC5 = "A10BD08" Or ATC5 = "A10BD10" Or ATC5 = "A10BD11" Or ATC5 = "A10BD15" Or ATC5 = "A10BD20" Or ATC5 = "A10BD23" Then
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblMet.Caption = "ja"
				End If
				GluFast = False
				ProteaseInhib = False
				FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			If ATC4 = "A10BB" Then
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblSU.Caption = "ja"
				End If
				GluFast = False
				ProteaseInhib = False
				FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			If ATC5 = "A10BD03" Or ATC5 = "A10BD04" Or ATC5 = "A10BD05" Or ATC5 = "A10BD06" Or ATC5 = "A10BD09" Or ATC4 = "A10BG" Then
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblGlit.Caption = "ja"
				End If
				GluFast = False
				ProteaseInhib = False
				FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			If ATC4 = "A10BJ" Or ATC5 = "A10AE54" Or ATC5 = "A10AE56" Then
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblGLP1.Caption = "ja"
				End If
				GluFast = False
				ProteaseInhib = False
				FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			If ATC4 = "A10BH" Or ATC5 = "A10BD07" Or ATC5 = "A10BD08" Or ATC5 = "A10BD10" Or ATC5 = "A10BD11" Or ATC5 = "A10BD19" Or ATC5 = "A10BD21" Or ATC5 = "A10BD24" Then
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblDPP4.Caption = "ja"
				End If
				GluFast = False
				ProteaseInhib = False
				FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			If ATC4 = "A10BK" Or ATC5 = "A10BD15" Or ATC5 = "A10BX12" Or ATC5 = "A10BD20" Or ATC5 = "A10BD19" Or ATC5 = "A10BD21" Or ATC5 = "A10BD23" Or ATC5 = "A10BD24" Then
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblSGLT2.Caption = "ja"
				End If
				GluFast = False
				ProteaseInhib = False
				FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			' Example: A10BX12 sets GluFast at the first test, then matches the SGLT2 list, which
			' clears it, so only lblSGLT2 becomes "ja".
			If GluFast = True And Oppdaterskjema = True Then
				PeldevioDiab.DefInstance.lblAndreD.Caption = "ja"
			End If
			
			If ATC5 = "B01AC04" Or ATC5 = "B01AC05" Or ATC5 = "B01AC06" Or ATC5 = "B01AC07" Or ATC5 = "B01AC22" Or ATC5 = "B01AC24" Or ATC5 = "B01AC30" Then
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblTromb.Caption = "ja"
				End If
				FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			If ATC4 = "B01AA" Or ATC4 = "B01AE" Or ATC4 = "B01AF" Then
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblWarfarin.Caption = "ja"
				End If
				FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			
			If ATC1 = "C10" Then
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblLipid.Caption = "ja"
				End If
				FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			' Counts codes in these five three-character groups, except the two excluded codes.
			If (ATC1 = "C02" Or ATC1 = "C03" Or ATC1 = "C07" Or ATC1 = "C08" Or ATC1 = "C09") And Not (ATC5 = "C07AA07" Or ATC5 = "C03XA01") Then
                '*** Ny
                NiMedAceBT = NiMedAceBT + 1
                ' Codes under these prefixes count twice. For example, C09DA01 adds 1 here and 1
                ' above, giving 2.
                If ATC3 = "C09D" Or ATC3 = "C09B" Or ATC3 = "C07B" Then
                    NiMedAceBT = NiMedAceBT + 1
                    AceBTPå = True
                ElseIf ATC1 = "C03" Then
                    AceBTPå = True

                End If
                '*** Slutt ny
                FastMedISTR = FastMedISTR & ATC5 & ";"
			End If
			
			If ATC3 = "C09A" Or ATC3 = "C09B" Or ATC3 = "C09C" Or ATC3 = "C09D" Or ATC3 = "C09X" Then
				If Oppdaterskjema = True Then
					PeldevioDiab.DefInstance.lblACE.Caption = "ja"
				End If
			End If
            '*** Ny
            If ATC5 = "C09DX01" Then
                ' This test is outside the group check, so C09DX01 adds 1 (group) + 1 (C09D) + 1
                ' (here) = 3.
                NiMedAceBT = NiMedAceBT + 1
            End If
            '*** Slutt ny

        Next 
        ' The count covers all codes in the array and is written once, after the loop.
        If Oppdaterskjema = True Then
            PeldevioDiab.DefInstance.lblAntallBT.Caption = NiMedAceBT.ToString
        End If

		' The list ends with ";" when at least one code matched, and it is empty when none did.
		PeldevioDiab.DefInstance.lblFasteMedisiner.Text = FastMedISTR

    End Sub

End Module
