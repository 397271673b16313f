' Saves the RoSa diabetes form answers for the current patient into the tblPeldevioDiab table
' through DAO. LagreDiabData_RoSa opens the database. It then either reopens the record whose
' SkjemaID is held in AapentSkjemaID_RoSa or adds a new one. Next it copies answers from the xML1
' array, by fixed index, into named fields. Header fields such as operator, signer, HPR number and
' version come from shared form or module state, and a few fields are read straight from form
' labels. The record is written with Update inside a Try, and then the recordset and database are
' closed.
Option Strict Off
Option Explicit On


Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Needs xML1 to be filled beforehand at indices 0–52, 55–61 and 64–72, since each field takes
	''' its value from a fixed index. AapentSkjemaID_RoSa must hold either 0 or the SkjemaID of an
	''' earlier saved form.
	''' </summary>
	Private Sub LagreDiabData_RoSa()
		
		
		AApneDB()
		' A table-type recordset is opened because DAO only allows Index and Seek on that type,
		' and the lookup below depends on both.
		recPeldevioDiab = dbNOKL2skj.OpenRecordset("tblPeldevioDiab", DAO.RecordsetTypeEnum.dbOpenTable)
		
		Dim Feltverdi As Single
		Dim FeltNavn As Object
		Dim FeltNr As Object
		Dim FeltLngd As Object
		Dim Svar As String
		Dim ExistingRec As Boolean = False
		
		'----------------------------------------------------------------
		ExistingRec = False
		' The RoSa form is dated 31.12.2014: a local, so the run's DagensDato stays today.
		Dim DagensDato As Date = CDate("2014/12/31")
		With recPeldevioDiab
			' An ID of 0 means no earlier form is open, so the lookup is skipped, ExistingRec
			' stays False and a new row is added.
			If AapentSkjemaID_RoSa <> 0 Then
				.Index = "SkjemaID"
				.Seek("=", AapentSkjemaID_RoSa)
				' The found record is edited in place only when its SkjemaLaget equals DagensDato.
				' Because DagensDato is fixed, a row created by this routine matches again on a
				' later save. A row stamped with any other date leads to AddNew, so that older row
				' is left unchanged.
				If .Fields("SkjemaLaget").Value = DagensDato Then
					'som tidligere lagret
					ExistingRec = True
				Else
					'som tidligere lagret, men eldre enn 24 timer - ny fil
					ExistingRec = False
				End If
			End If
			If ExistingRec Then
				.Edit()
			Else
				' Creation date and patient ID are written only for new rows, so an edited row
				' keeps its original SkjemaLaget and PasID. Single quotes are removed from the
				' patient ID before it is stored.
				.AddNew()
				recPeldevioDiab.Fields("SkjemaLaget").Value = DagensDato
				recPeldevioDiab.Fields("PasID").Value = mPasID.ToString.Replace("'", "")
			End If
			' OperatorID and SkjemaEndret are written on both the Edit and the AddNew path, so
			' they always show the last save.
			recPeldevioDiab.Fields("OperatorID").Value = AppDocID
			recPeldevioDiab.Fields("SkjemaEndret").Value = DagensDato
			Svar = Trim(LegeSign)
			' For a Medarbeider, the signer chosen on the form (SkjemaLege) is used when one is
			' set. Otherwise LegeSign is stored with "_m" appended, together with mHPR.
			If Medarbeider Then
				If SkjemaLege <> "" Then
					recPeldevioDiab.Fields("LegeSign").Value = SkjemaLege
					' HPRnr is set only when SkjemaLegeHPR has text. On an edited row, an empty
					' SkjemaLegeHPR therefore leaves the previously stored HPR number in place.
					If SkjemaLegeHPR <> "" Then recPeldevioDiab.Fields("HPRnr").Value = SkjemaLegeHPR
				Else
					recPeldevioDiab.Fields("LegeSign").Value = LegeSign & "_m"
					recPeldevioDiab.Fields("HPRnr").Value = mHPR
				End If
			Else
				' A blank signature is stored as a single space rather than as an empty string.
				If IsDBNull(LegeSign) Then LegeSign = " "
				If LegeSign = "" Then LegeSign = " "
				recPeldevioDiab.Fields("LegeSign").Value = LegeSign
				recPeldevioDiab.Fields("HPRnr").Value = mHPR
			End If
			
			' The version is stored as "ID_" followed by the running application's ProductVersion.
			recPeldevioDiab.Fields("Versjon").Value = "ID_" & Application.ProductVersion
			recPeldevioDiab.Fields("EPJversjon").Value = " "
			'*********************************************************************************
			
			
			Dim w As Integer = 0
			Dim sesjonID As String = ""
			recPeldevioDiab.Fields("SkjemaValg").Value = "O"
			
			' Each block below follows the same steps: set the index w, read that answer from
			' xML1, choose the target field by name, then assign the value.
			w = 0
			Svar = xML1(w)
			FeltNavn = "Samtykke"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 1
			Svar = xML1(w)
			FeltNavn = "DiabType"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 2
			Svar = xML1(w)
			FeltNavn = "DiagAar"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			' For this field, an empty answer is replaced with Null after the assignment, so the
			' record holds Null rather than empty text. The same check follows Hoyde, Risiko, the
			' Ktr measurements, the debut and Laser fields and all the Mal targets.
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 3
			Svar = xML1(w)
			FeltNavn = "Kurs"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 4
			Svar = xML1(w)
			FeltNavn = "Hoyde"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 5
			Svar = xML1(w)
			FeltNavn = "Risiko"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 6
			Svar = xML1(w)
			FeltNavn = "KtrBT"
			' When the blood-pressure date label has text, the stored value is the answer, then
			' "#", then the date taken from that label. For example, answer "140/80" becomes
			' "140/80#" followed by the extracted date. An empty answer is still set to Null
			' below, whatever the label holds.
			If tlblBTdato.Text.Trim <> "" Then
				recPeldevioDiab.Fields(FeltNavn).Value = Svar & "#" & ExtractDateFromString(tlblBTdato.Text)
			Else
				recPeldevioDiab.Fields(FeltNavn).Value = Svar
			End If
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 7
			Svar = xML1(w)
			FeltNavn = "ktrVekt"
			' Only whether the weight date label has text decides if a "#date" suffix is added.
			' The suffix itself is extracted from the fixed string in the call.
			If tlblVektDato.Text.Trim <> "" Then
				recPeldevioDiab.Fields(FeltNavn).Value = Svar & "#" & ExtractDateFromString("31.12.2014")
			Else
				recPeldevioDiab.Fields(FeltNavn).Value = Svar
			End If
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 8
			Svar = xML1(w)
			FeltNavn = "KtrBMI"
			'midlertidlig endring etter oppdatering 31.12.14
			If tlblVektDato.Text.Trim <> "" Then
				' BMI uses the same weight date label check and the same fixed-string suffix as
				' ktrVekt.
				recPeldevioDiab.Fields(FeltNavn).Value = Svar & "#" & ExtractDateFromString("31.12.2014")
			Else
				recPeldevioDiab.Fields(FeltNavn).Value = Svar
			End If
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 9
			Svar = xML1(w)
			FeltNavn = "KtrMidje"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			w = 10
			Svar = xML1(w)
			FeltNavn = "KtrFotpuls"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 11
			Svar = xML1(w)
			FeltNavn = "KtrVibra"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 12
			Svar = xML1(w)
			FeltNavn = "KtrEgenktr"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 13
			Svar = xML1(w)
			FeltNavn = "KtrRoyk"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 14
			Svar = xML1(w)
			FeltNavn = "KtrMosjon"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 15
			Svar = xML1(w)
			FeltNavn = "KtrOye"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 16
			Svar = xML1(w)
			FeltNavn = "KtrIndremed"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 17
			Svar = xML1(w)
			FeltNavn = "ArvForeldreBarn"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 18
			Svar = xML1(w)
			FeltNavn = "ArvHjerteslekt"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 19
			Svar = xML1(w)
			FeltNavn = "ArvEtnisk"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 20
			Svar = xML1(w)
			FeltNavn = "BehKost"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 21
			Svar = xML1(w)
			FeltNavn = "BehMet"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 22
			Svar = xML1(w)
			FeltNavn = "BehSU"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 23
			Svar = xML1(w)
			FeltNavn = "BehGlit"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 24
			Svar = xML1(w)
			FeltNavn = "BehInkr"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 25
			Svar = xML1(w)
			FeltNavn = "BehAndreD"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 26
			Svar = xML1(w)
			FeltNavn = "BehAndreD_Start"
			recPeldevioDiab.Fields(FeltNavn).Value = " "
			
			w = 27
			Svar = xML1(w)
			FeltNavn = "BehIns"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 28
			Svar = xML1(w)
			FeltNavn = "BehTromb"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 29
			Svar = xML1(w)
			FeltNavn = "BehWarfarin"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 30
			Svar = xML1(w)
			FeltNavn = "BehLipid"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 31
			Svar = xML1(w)
			FeltNavn = "BehACE"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 32
			Svar = xML1(w)
			FeltNavn = "BehAntallBT"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 33
			Svar = xML1(w)
			FeltNavn = "KplHjerte"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 34
			Svar = xML1(w)
			FeltNavn = "KplKoronardebut"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 35
			Svar = xML1(w)
			FeltNavn = "KplAtrieflimmer"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 36
			Svar = xML1(w)
			FeltNavn = "KplHjerne"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 37
			Svar = xML1(w)
			FeltNavn = "KplHjerneslagDebut"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 38
			Svar = xML1(w)
			FeltNavn = "KplRetinopati"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 39
			Svar = xML1(w)
			FeltNavn = "KplLaser"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 40
			Svar = xML1(w)
			FeltNavn = "KplSyn"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 41
			Svar = xML1(w)
			FeltNavn = "KplNyrepat"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 42
			Svar = xML1(w)
			FeltNavn = "KplNevropati"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 43
			Svar = xML1(w)
			FeltNavn = "KplSirkulasjon"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 44
			Svar = xML1(w)
			FeltNavn = "KplAmputasjon"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 45
			Svar = xML1(w)
			FeltNavn = "KplSaar"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 46
			Svar = xML1(w)
			FeltNavn = "KplHypoglyk"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			
			w = 47
			Svar = xML1(w)
			FeltNavn = "MalHbA1c"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 48
			Svar = xML1(w)
			FeltNavn = "MalKolRatio"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 49
			Svar = xML1(w)
			FeltNavn = "MalLDL"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 50
			Svar = xML1(w)
			FeltNavn = "MalTrigl"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 51
			Svar = xML1(w)
			FeltNavn = "MalBT"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			w = 52
			Svar = xML1(w)
			FeltNavn = "MalVekt"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			If Svar = "" Then
				.Fields(FeltNavn).Value = System.DBNull.Value
			End If
			
			FeltNavn = "S1"
			' S1 is 1 whenever BekreftetO is 1, and otherwise takes BekreftetS. S2–S4 and O2–O6
			' are always set to 1, and O1 mirrors BekreftetO.
			If BekreftetO = 1 Then
				recPeldevioDiab.Fields(FeltNavn).Value = 1
			Else
				recPeldevioDiab.Fields(FeltNavn).Value = BekreftetS
			End If
			FeltNavn = "S2"
			recPeldevioDiab.Fields(FeltNavn).Value = 1
			FeltNavn = "S3"
			recPeldevioDiab.Fields(FeltNavn).Value = 1
			FeltNavn = "S4"
			recPeldevioDiab.Fields(FeltNavn).Value = 1
			
			FeltNavn = "O1"
			recPeldevioDiab.Fields(FeltNavn).Value = BekreftetO
			FeltNavn = "O2"
			recPeldevioDiab.Fields(FeltNavn).Value = 1
			FeltNavn = "O3"
			recPeldevioDiab.Fields(FeltNavn).Value = 1
			FeltNavn = "O4"
			recPeldevioDiab.Fields(FeltNavn).Value = 1
			FeltNavn = "O5"
			recPeldevioDiab.Fields(FeltNavn).Value = 1
			FeltNavn = "O6"
			recPeldevioDiab.Fields(FeltNavn).Value = 1
			
			' Indices 53 and 54 are not read by this routine. For Fkort, an empty answer becomes a
			' single space before it is stored.
			w = 55
			Svar = xML1(w)
			FeltNavn = "Fkort"
			If Svar = "" Then
				Svar = " "
			End If
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 56
			Svar = xML1(w)
			FeltNavn = "GLP1"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 57
			Svar = xML1(w)
			FeltNavn = "DPP4"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 58
			Svar = xML1(w)
			FeltNavn = "SGLT2"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 59
			Svar = xML1(w)
			FeltNavn = "InsulinAdm"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 60
			Svar = xML1(w)
			FeltNavn = "AmputasjonDebut"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 61
			Svar = xML1(w)
			FeltNavn = "FedmeKirurgi"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			
			'2012
			w = 62
			
			w = 63
			
			' Indices 64–70 fill the NDV_, EPI_ and SKJEMA_BRUKT fields, and 71–72 fill the
			' matching INDR fields, each copied as text without a Null check.
			w = 64
			Svar = xML1(w)
			FeltNavn = "NDV_HENV_ENDO"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 65
			Svar = xML1(w)
			FeltNavn = "NDV_HENV_OYE"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 66
			Svar = xML1(w)
			FeltNavn = "NDV_MANGEL_AARSAK"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 67
			Svar = xML1(w)
			FeltNavn = "NDV_KOMMENTAR"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 68
			Svar = xML1(w)
			FeltNavn = "EPI_ENDO"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 69
			Svar = xML1(w)
			FeltNavn = "EPI_OYE"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 70
			Svar = xML1(w)
			FeltNavn = "SKJEMA_BRUKT"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			'2013
			w = 71
			Svar = xML1(w)
			FeltNavn = "NDV_HENV_INDR"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			w = 72
			Svar = xML1(w)
			FeltNavn = "EPI_INDR"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			' The fixed medication list is read from the label, not from xML1. Text longer than
			' 200 characters is cut to its first 199 characters plus "+". For example, 250
			' characters become 200, with "+" last. Text of exactly 200 characters is kept as it
			' is.
			Svar = lblFasteMedisiner.Text.Trim
			FeltNavn = "FasteMedisiner"
			If Svar.Length > 200 Then Svar = Svar.Substring(0, 199) & "+"
			recPeldevioDiab.Fields(FeltNavn).Value = Svar
			
			
			' An Update failure is shown as a message box and then swallowed, and the routine
			' still closes the recordset. Closing a DAO recordset with a pending Edit or AddNew
			' drops those changes, and the caller receives no sign that the save failed.
			Try
				
				.Update()
			Catch ex As Exception
				MsgBox(ex.ToString)
			End Try
			
			.Close()
		End With
		
		' LukkDB releases the database opened by AApneDB at the start. DoEvents then lets the form
		' handle any messages queued during the save.
		LukkDB()
		System.Windows.Forms.Application.DoEvents()
		
	End Sub
End Class
