' Collects one patient's lab results, blood pressures and weights into a temporary DAO table named
' after the user's signature, so they can be read from one place. HentW3LabBT first loads which
' analysis IDs belong to each of lab groups 1 to 13. It then recreates the table and fills it from
' four sources in turn: Analyses rows read over the OLE DB connection, paired systolic and
' diastolic readings, blood pressures found in journal notes, and values stored on earlier forms.
' SqlHeltall checks the patient ID before it is pasted into each SQL string. The shared recTmp,
' dbNOKL2skj and oConnOleDb stay open across these steps and are closed at the end of the routine.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Globalization

Partial Module modSkjSjekk

  '## For SQL setning

  '## For å sette om navn i db, da det under testing vil være to som vil benytte samme

  '## For variabel som sier om skjema er startet for automatisk utkikk


  Private Sub HentW3LabBT()
    ' Indexes 1 to 13 hold each lab group's comma-separated analysis IDs; index 0 is never filled
    ' by the group read below.
    Dim LabChar(13) As String
    Dim RSet As DAO.Recordset
    Dim HK, i3 As Short
    Dim dTxt, strWork, nTxt, str1, svar As String
    Dim LabRes As Single
    Dim TxtMax As Single
    Dim i As Short
    Dim tmp As String
    Dim labResTall As Single
    Dim labTypeNr As Short
    Dim labResultat As Object
    Dim InnDta As String
    Dim LabDato As Date
    Dim LabDatoMin, LabDatoMinLab As Date


    '## Datoer for skillevilkår for labtyper
    LabDatoMinLab = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -50, Now)
    ' Two cutoffs are used: lab rows must be newer than 50 years ago, and journal-note blood
    ' pressures newer than 10 years ago. LabDatoMinLab is also the fallback for rows without a
    ' valid date, and because the checks use a strict greater-than, such rows are skipped.
    LabDatoMin = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -10, Now)

    '## Klargjør labChar
    For i = 0 To 13
      ' Each list starts with a comma, so every appended ID ends up enclosed by commas, e.g. IDs
      ' 12 and 7 in group 3 give ",12,7,".
      LabChar(i) = ","
    Next

    frmMelding.DefInstance.lblMelding.Text = "Tolker prøvenavn ..."
    frmMelding.DefInstance.Refresh()
    System.Windows.Forms.Application.DoEvents()
    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

    '## Åpner databasen
    AApneDB()

    RSet = dbNOKL2skj.OpenRecordset("SELECT * FROM tblValgGruppeLab", DAO.RecordsetTypeEnum.dbOpenDynaset)
    With RSet
      If .RecordCount > 0 Then .MoveFirst()
      Do While Not .EOF
        If Not IsDBNull(.Fields("LabGruppe").Value) Then
          If IsNumeric(.Fields("LabGruppe").Value) Then
            If Not IsDBNull(.Fields("ProveID").Value) Then
              ' Groups outside 1 to 13 are ignored, which keeps the index within LabChar's bounds.
              If (.Fields("LabGruppe").Value > 0 And .Fields("LabGruppe").Value < 14) Then
                LabChar(.Fields("LabGruppe").Value) = LabChar(.Fields("LabGruppe").Value) & .Fields("ProveID").Value & ","
              End If
            End If
          End If
        End If
        .MoveNext()
      Loop
      .Close()
    End With
    RSet = Nothing

    '## Setter opp kundetabellen
    frmMelding.DefInstance.lblMelding.Text = "Lagrer navn på prøver ..."
    frmMelding.DefInstance.Refresh()
    System.Windows.Forms.Application.DoEvents()


    ' Dashes and spaces become underscores so the name can be used unquoted in the CREATE TABLE
    ' text, e.g. signature "AB-C D" gives tmpLab_AB_C_D.
    LtblNavn = "tmpLab_" & LegeSign
    LtblNavn = LtblNavn.Replace("-", "_")
    LtblNavn = LtblNavn.Replace(" ", "_")


    LoggStatus("Dropper brukertabell i Valnevik databasen: " & LtblNavn)
    ' Any table left from an earlier run is dropped first, so the CREATE does not collide and no
    ' old rows remain.
    DroppTabell(LtblNavn)

    SQLsetn = "create table " & LtblNavn & " (LabType Integer, LabDato Date,  LabResTxt Text(50), LabRes Single) ;"
    Try
      dbNOKL2skj.Execute(SQLsetn)
      LoggStatus("Laget ny brukertabell i Valnevik databasen: " & LtblNavn)
    Catch eh As Exception
      ' A failed CREATE is only reported and logged, and the routine goes on; the open below then
      ' decides whether it can continue. Message boxes are left out when AutoTrigget is set.
      If AutoTrigget = False Then MsgBox("Feil ved opprettelse av tabell: " & LtblNavn & vbCrLf & "Teknisk feilmelding: " & vbCrLf & eh.ToString(), MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
      LoggStatus("Feilet ved opprettelse av tabellen: " & LtblNavn)
    End Try

    '## Åpner datatabellen
    Try
      recTmp = dbNOKL2skj.OpenRecordset(LtblNavn, DAO.RecordsetTypeEnum.dbOpenTable)
    Catch eh As Exception
      If AutoTrigget = False Then MsgBox("Feil ved åpning av tabell: " & LtblNavn & vbCrLf & "Teknisk feilmelding: " & vbCrLf & eh.ToString(), MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
      LukkDB()
      Exit Sub
    End Try


    frmMelding.DefInstance.lblMelding.Text = "Henter lab..."
    frmMelding.DefInstance.Refresh()
    System.Windows.Forms.Application.DoEvents()


    frmMelding.DefInstance.lblMelding.Text = "Åpner lab-filen for lesing..."
    frmMelding.DefInstance.Refresh()
    System.Windows.Forms.Application.DoEvents()
    SQLsetn = "SELECT Date, analysisId, result from Analyses WHERE PatientID=" & SqlHeltall(mPasID) & " ;"

    Dim oCmdOleDb As System.Data.OleDb.OleDbCommand
    Dim dr As System.Data.OleDb.OleDbDataReader
    'Open database connection.
    Try
      ' The connection is reused if it is already open, and opened only when closed.
      If oConnOleDb.State = ConnectionState.Closed Then
        oConnOleDb.Open()
      End If

      'Perform query.
      oCmdOleDb = New System.Data.OleDb.OleDbCommand(SQLsetn, oConnOleDb)
      'Read the data.
      dr = oCmdOleDb.ExecuteReader()
    Catch e As Exception
      MsgBox(e.ToString(), MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
      recTmp.Close()
      recTmp = Nothing
      If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
      LukkDB()
      Exit Sub
    End Try

    Do While dr.Read()
      Try
        LabDato = LabDatoMinLab
        If Not IsDBNull(dr("Date")) Then
          If IsDate(dr("Date")) Then
            LabDato = dr("Date")
          End If
        End If
        labTypeNr = 0
        tmp = CStr(0)
        If Not IsDBNull(dr("analysisId")) Then
          tmp = dr("analysisId").ToString
        End If
        '## tmp skal være tekst, inkludert lengden, for å sjekke at eksakt analysenavn
        tmp = "," & tmp & ","
        ' The ID was wrapped in commas so that, for example, ID 1 matches ",1," but not the 1
        ' inside ",12,". The loop does not stop at the first hit, so an ID listed under several
        ' groups is written once per group.
        For i = 1 To 13
          '## Finner ut aktuell prøve
          If InStr(1, LabChar(i), tmp, vbTextCompare) > 0 Then
            labTypeNr = i
            labResultat = ""
            If Not IsDBNull(dr("result")) Then labResultat = dr("result")
            ' A blank result is replaced by a single space before TrekkTall reads it.
            If labResultat = "" Then labResultat = " "
            labResTall = TrekkTall(labResultat)
            ' In group 5, any result containing "neg" in any letter case counts as 0, so a text
            ' such as "Negativ" is stored with value 0 instead of whatever TrekkTall returns.
            If i = 5 And InStr(1, labResultat, "neg", CompareMethod.Text) > 0 Then labResTall = 0
            ' Only non-negative values on rows with a date newer than the cutoff are saved; the
            ' text is cut to 50 characters to fit the LabResTxt column.
            If (labResTall >= 0 And LabDato > LabDatoMinLab) Then
              recTmp.AddNew()
              recTmp.Fields("labtype").Value = labTypeNr
              recTmp.Fields("LabDato").Value = LabDato
              recTmp.Fields("LabResTxt").Value = Left(CStr(labResultat), 50)
              recTmp.Fields("LabRes").Value = labResTall
              recTmp.Update(, False)
            End If
          End If
        Next

      Catch eh As Exception
      End Try

    Loop
    dr.Close()
    '## blodtrykk fras dias
    SQLsetn = "Select Syst.[Date], SystBT, DiastBT " & _
    "FROM ((SELECT result as SystBT, [Date] from Analyses WHERE PatientID=" & SqlHeltall(mPasID) & " AND AnalysisName='BP-Systolisk') Syst " & _
    "INNER JOIN (SELECT result as DiastBT, [Date] from Analyses WHERE PatientID=" & SqlHeltall(mPasID) & " AND AnalysisName='BP-Diastolisk') Diast " & _
    "on Syst.[Date]=Diast.[Date])"


    ' The query pairs systolic and diastolic rows by identical date, so a reading without a
    ' partner on the same date is not returned.
    Try
      If oConnOleDb.State = ConnectionState.Closed Then
        oConnOleDb.Open()
      End If

      'Perform query.
      oCmdOleDb = New System.Data.OleDb.OleDbCommand(SQLsetn, oConnOleDb)
      'Read the data.
      dr = oCmdOleDb.ExecuteReader()
    Catch e As Exception
      MsgBox(e.ToString(), MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
      recTmp.Close()
      recTmp = Nothing
      If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
      LukkDB()
      Exit Sub
    End Try

    Do While dr.Read()
      Try
        LabDato = LabDatoMinLab
        If Not IsDBNull(dr("Date")) Then
          If IsDate(dr("Date")) Then
            LabDato = dr("Date")

            NumSystBT = 0
            NumDiasBT = 0
            If Not IsDBNull(dr("SystBT")) And Not IsDBNull(dr("DiastBT")) Then
              If IsNumeric(dr("SystBT")) Then NumSystBT = CInt(dr("SystBT"))
              If IsNumeric(dr("DiastBT")) Then NumDiasBT = CInt(dr("DiastBT"))
            End If
            ' A reading is kept only when both parts are positive and systolic exceeds diastolic,
            ' e.g. 140 and 85 give text "140/85", while 85/140 or 0/80 is dropped. Type 101 marks
            ' blood pressure; LabRes holds a marker (1 here and for journal notes, 2 for form
            ' values), not a measured number.
            If (NumSystBT > 0 And NumDiasBT > 0 And NumSystBT > NumDiasBT) Then
              recTmp.AddNew()
              recTmp.Fields("labtype").Value = 101
              recTmp.Fields("LabDato").Value = LabDato
              '## 1=Systolisk
              recTmp.Fields("LabRes").Value = 1
              recTmp.Fields("LabResTxt").Value = NumSystBT.ToString & "/" & NumDiasBT.ToString
              recTmp.Update(, False)
            End If
          End If
        End If
      Catch eh As Exception
      End Try

    Loop
    dr.Close()


    'Hvis blodtrykk ikke finnes, så leter man kun opp de siste 10 årene!
    '## Neste sjekk -> tekstfil
    SQLsetn = "SELECT Note, NoteDate FROM JournalNote WHERE keyword LIKE 'Findings' AND patientId=" & SqlHeltall(mPasID)
    ' A failure here returns at once, with recTmp and the database still open.
    Try
      If oConnOleDb.State = ConnectionState.Closed Then
        oConnOleDb.Open()
      End If

      'Perform query.
      oCmdOleDb = New System.Data.OleDb.OleDbCommand(SQLsetn, oConnOleDb)
      'Read the data.
      dr = oCmdOleDb.ExecuteReader()
    Catch e As Exception
      MsgBox(e.ToString(), MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
      Exit Sub
    End Try

    Do While dr.Read()
      Try
        LabDato = LabDatoMinLab
        NumSystBT = 0
        NumDiasBT = 0
        If Not IsDBNull(dr("NoteDate")) Then
          If IsDate(dr("NoteDate")) Then
            LabDato = dr("NoteDate")
          End If
        End If

        ' Notes older than the 10-year cutoff, or without a valid date, are skipped.
        If (LabDato > LabDatoMin) Then
          HK = 1
          InnDta = " " & dr("Note")
          ' Only notes containing a slash are parsed. The text returned by strWashBP must split
          ' into exactly two numeric parts, e.g. "150/90" gives 150 and 90, and then passes the
          ' same systolic-above-diastolic check as above.
          i3 = InStr(CInt(HK), InnDta, "/", CompareMethod.Binary)
          If (i3 > 0) Then
            strWork = strWashBP(InnDta, "/")
            Dim strArray() As String = strWork.Split("/"c)
            If strArray.Length = 2 Then
              If IsNumeric(strArray(0)) Then
                NumSystBT = CInt(strArray(0))
              End If
              If IsNumeric(strArray(1)) Then
                NumDiasBT = CInt(strArray(1))
              End If
            End If

            If (NumSystBT > 0 And NumDiasBT > 0 And NumSystBT > NumDiasBT) Then
              recTmp.AddNew()
              recTmp.Fields("labtype").Value = 101
              recTmp.Fields("LabDato").Value = LabDato
              '## 1=Systolisk
              recTmp.Fields("LabRes").Value = 1
              recTmp.Fields("LabResTxt").Value = NumSystBT.ToString & "/" & NumDiasBT.ToString
              recTmp.Update(, False)
            End If
          End If
        End If
      Catch eh As Exception
      End Try
    Loop
    dr.Close()
    dr = Nothing
    ' The OLE DB connection is closed here, after all three queries against it have been read.
    If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()

    '## For vekt og blodtrykk! FINNES FRA EDB!
    '## NB! Lagre originale verdier! Både når strenger er ulike verdier, og tallverdien
    '## Legger fra o til lab- tabellen....
    frmMelding.DefInstance.lblMelding.Text = "Henter blodtrykk og vekt fra skjema ..."
    frmMelding.DefInstance.Refresh()
    System.Windows.Forms.Application.DoEvents()
    SQLsetn = "SELECT * FROM tblPeldevioDiab WHERE PasID=" & SqlHeltall(mPasID) & " ORDER BY SkjemaID ;"
    Try
      RSet = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenDynaset)
    Catch ex As Exception
      MsgBox(ex.ToString(), MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
      '## Kjører avslutting av skjema
      Try
        ' Failing to read the forms ends the whole application, not just this routine.
        PeldevioDiab.DefInstance.Dispose()
      Catch
      End Try
      System.Windows.Forms.Application.DoEvents()
      System.Windows.Forms.Application.Exit()
      End
    End Try

    With RSet
      Do While Not .EOF
        Try
          If Not IsDBNull(.Fields("KtrBT").Value) Then
            ' KtrBT holds "systolic/diastolic", optionally followed by "#" and a date. For
            ' example, "130/80#<date>" gives 130 and 80, with the date parsed using nb-NO formats;
            ' without "#", the form's SkjemaEndret is used if it is a valid date. A value without
            ' a slash makes mySplit(1) fail, and the catch skips only this field.
            If .Fields("KtrBT").Value.length > 0 Then
              Dim mySplit() As String
              mySplit = Split(.Fields("KtrBT").Value, "/")
              '## Strenges i verdier
              Dim strArray() As String
              strArray = mySplit(1).Split("#"c)
              mySplit(1) = strArray(0)
              If IsNumeric(mySplit(0)) And IsNumeric(mySplit(1)) Then
                recTmp.AddNew()
                recTmp.Fields("labtype").Value = 101
                If strArray.Length > 1 Then
                  If strArray(1).Trim <> "" Then
                    Dim myProvider As DateTimeFormatInfo = New CultureInfo("nb-NO", False).DateTimeFormat
                    recTmp.Fields("LabDato").Value = DateTime.Parse(strArray(1), myProvider)
                  End If
                Else
                  '# OBS denne gir ingen verdier, siden skjemaEndret er tildelt automatisk ved overføring....
                  If IsDate(.Fields("SkjemaEndret").Value) Then
                    recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret")
                  End If
                End If
                recTmp.Fields("LabResTxt").Value = mySplit(0) & "/" & mySplit(1)
                ' LabRes 2 marks readings taken from forms, setting them apart from the type-101
                ' rows written earlier with 1.
                recTmp.Fields("LabRes").Value = 2
                recTmp.Update(, False)
              End If

            End If
          End If

        Catch eh As Exception
        End Try
        ' A separate Try block means a bad KtrBT value does not stop the weight on the same form
        ' row from being read.
        Try
          '## For vekt.. LabType=8 og skal være tallverdi i labRES
          If Not IsDBNull(.Fields("KtrVekt").Value) Then
            ' KtrVekt uses the same "value#date" layout; e.g. "82#<date>" stores text "82" and
            ' LabRes 82 as weight type 8.
            If .Fields("KtrVekt").Value.length > 0 Then
              Dim s As String
              s = .Fields("KtrVekt").Value
              Dim strArray() As String
              strArray = s.Split("#"c)
              s = strArray(0)
              If IsNumeric(s) Then
                recTmp.AddNew()
                recTmp.Fields("labtype").Value = 8
                If strArray.Length > 1 Then
                  If strArray(1).Trim <> "" Then
                    Dim myProvider As DateTimeFormatInfo = New CultureInfo("nb-NO", False).DateTimeFormat
                    recTmp.Fields("LabDato").Value = DateTime.Parse(strArray(1), myProvider)
                  End If
                Else
                  If IsDate(.Fields("SkjemaEndret").Value) Then
                    recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret")
                  End If
                End If

                recTmp.Fields("LabResTxt").Value = s
                recTmp.Fields("LabRes").Value = CDbl(s)
                recTmp.Update(, False)
              End If
            End If
          End If
        Catch eh As Exception
        End Try

        .MoveNext()
      Loop
      .Close()
    End With
    System.Windows.Forms.Application.DoEvents()
    ' recTmp is closed only after all four sources have been written, and the database is released
    ' last through LukkDB.
    recTmp.Close()
    System.Windows.Forms.Application.DoEvents()

    RSet = Nothing
    System.Windows.Forms.Application.DoEvents()
    recTmp = Nothing
    System.Windows.Forms.Application.DoEvents()
    LukkDB()

  End Sub

  '## Gir pasient-ID som rent heltall til SQL, ellers tom tekst
  Private Function SqlHeltall(ByVal verdi As String) As String
    Dim tall As Long
    ' NumberStyles.Integer allows surrounding white space and a leading sign, so " 42 " becomes
    ' "42" and "-7" stays "-7". Text such as "12a", or an empty ID, returns empty text, so only
    ' digits and a sign from the ID reach the SQL string.
    If Long.TryParse(verdi, NumberStyles.Integer, CultureInfo.InvariantCulture, tall) Then
      Return tall.ToString(CultureInfo.InvariantCulture)
    End If
    Return ""
  End Function

End Module
