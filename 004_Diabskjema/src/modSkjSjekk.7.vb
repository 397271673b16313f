' Collects a patient's lab results, blood pressure, height and weight into a per-user temporary
' table in the local DAO database, drawing on three sources in turn. Test names grouped by number
' in tblValgGruppeLab decide which journal lab samples are kept and under which type. Note text
' from chosen journal chapters is then scanned for blood pressure, height and weight, and values
' typed into earlier diabetes forms are added last. AApneDB must open the DAO database before any
' table work, and on the normal path LukkDB closes it at the end; the OLE DB connection is opened
' on demand and closed after the journal reads. Every row goes through the shared recordset
' recTmp, which is closed before LukkDB.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb

Partial Module modSkjSjekk


    ''' <summary>
    ''' Fills the table named in LtblNavn for patient mPasID. Rows get LabType 1 to 13 for grouped
    ''' lab tests, 8 for weight, 9 for height and 101 for blood pressure. If the lab sample table in
    ''' the journal database cannot be queried, the work goes to HentInfodocLabBT_OLD instead.
    ''' </summary>
    Private Sub HentInfodocLabBT()

        Dim i As Int16
        ' Indexed by lab group number; 1 to 13 are filled, and index 0 only ever holds its initial
        ' comma.
        Dim labNavnPrGruppe(13) As String

        Dim tdfFlytt As DAO.Recordset

        Dim LabResultat As Object
        Dim LabDatoens As Date
        Dim LabResTall As Single
        Dim Tekstsnutt As String
        Dim TypeNr As Int16

        Dim TdfSjekkGruppeX As DAO.Recordset

        ' dLabDat (now minus 50 years) is the fallback date for undated rows. dCutOff (now minus
        ' 10 years) limits only the blood pressure, height and weight text, not lab samples.
        Dim dLabDat As Date = DateAdd(DateInterval.Year, -50, Now)
        Dim dCutOff As Date = DateAdd(DateInterval.Year, -10, Now)

        ' Each list starts with a comma and every appended name is followed by one, so a list
        ' reads like ",A,B," and a test name can be matched whole by searching for it wrapped in
        ' commas.
        For i = 0 To 13
            labNavnPrGruppe(i) = ","
        Next i

        frmMelding.DefInstance.lblMelding.Text = "Tolker prøvenavn ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents() '

        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

        LoggStatus("Tolker prøvenavn fra VALNEVIK-databasen")
        AApneDB()

        'Hent test navn fra VALNEVIK database
        TdfSjekkGruppeX = dbNOKL2skj.OpenRecordset("SELECT * FROM tblValgGruppeLab",
                                                   DAO.RecordsetTypeEnum.dbOpenDynaset)

        With TdfSjekkGruppeX
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF

                If Not IsDBNull(.Fields("LabGruppe").Value) Then
                    If IsNumeric(.Fields("LabGruppe").Value) Then
                        If Not IsDBNull(.Fields("Navn").Value) Then
                            ' Group numbers outside 1 to 13 are skipped, which also keeps the
                            ' array index in range. Rows with a missing or non-numeric group, or a
                            ' missing name, are skipped too.
                            If .Fields("LabGruppe").Value > 0 And
                               .Fields("LabGruppe").Value < 14 Then
                                labNavnPrGruppe(.Fields("LabGruppe").Value) = labNavnPrGruppe(.Fields("LabGruppe").Value) & .Fields("Navn").Value & ","
                            End If
                        End If
                    End If
                End If

                .MoveNext()
            Loop
            .Close()
        End With

        TdfSjekkGruppeX = Nothing

        frmMelding.DefInstance.lblMelding.Text = "Lagrer navn på prøver ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents() '

        'Spar på navnene i VALNEVIK databasen
        LtblNavn = "tmpLab_" & LegeSign

        ' The signature is cleaned so it can stand in the table name used in the SQL below, giving
        ' each user a separate table.
        LtblNavn = LtblNavn.Replace("-", "_")
        LtblNavn = LtblNavn.Replace(" ", "_")
        LtblNavn = LtblNavn.Replace("!", "")

        ' Any table left from an earlier run is dropped, so the create below starts from an empty
        ' table.
        Call DroppTabell((LtblNavn))
        LoggStatus("Lager tabell " & LtblNavn & " og lagrer prøver" & LtblNavn)
        SQLsetn = "create table " & LtblNavn & " (LabType Integer, LabDato Date,  LabResTxt Text(50), LabRes Single) ;"

        Try
            dbNOKL2skj.Execute(SQLsetn)
            recTmp = dbNOKL2skj.OpenRecordset(LtblNavn, DAO.RecordsetTypeEnum.dbOpenTable)
        Catch ex As Exception
            MsgBox(ex.ToString & vbCrLf & "Feilende SQLsetning: " & vbCrLf & SQLsetn, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
        End Try


        frmMelding.DefInstance.lblMelding.Text = "Henter lab..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents() '

        frmMelding.DefInstance.lblMelding.Text = "Åpner lab-filen for lesing..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents() '


        Dim oOleDbDataReader As OleDbDataReader

        Dim hostname As String = JournalOmr & "\" & "Data"

        Dim selectcmd As New OleDb.OleDbCommand

        ' Probe query. If it fails, the name lists and the open recTmp are handed to
        ' HentInfodocLabBT_OLD and this method returns at once.
        SQLsetn = "SELECT TOP 1 SampleName FROM IDSYS.JouLabSample"
        Try
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
            selectcmd = New OleDbCommand(SQLsetn, oConnOleDb)
            oOleDbDataReader = selectcmd.ExecuteReader()
            oOleDbDataReader.Close()
        Catch ex As Exception
            HentInfodocLabBT_OLD(labNavnPrGruppe, recTmp)
            Exit Sub
        End Try


        ' Reads the patient's lab samples through note, event, chart, event link, session and
        ' user, for events of type 64 only. mPasID fills the single ? parameter, which OLE DB
        ' binds by position.
        SQLsetn = "SELECT sus.Signature, krt.RegKontaktID, jnt.NotatDateTm, hnd.HendDatetm as [Date], " _
                & " jtx.SampleName, jtx.DisplayName, jtx.Result " _
                & "FROM IDSYS.JOULABSAMPLE jtx " _
                & " INNER JOIN IDSYS.JOUNOTAT jnt ON jtx.JouNotat_Id=jnt.JouNotatId " _
                & " INNER JOIN IDSYS.JOUHEND hnd ON jnt.JouHend_Id=hnd.JouHendID " _
                & " INNER JOIN IDSYS.JOUKART krt ON hnd.Jou_Id=krt.JourID " _
                & " INNER JOIN IDSYS.SYSEVENTLINK sel ON jnt.Local_Id=sel.EventLocal_Id " _
                & " INNER JOIN IDSYS.SYSEVENT sev ON sel.SysEvent_ID=sev.SysEventID " _
                & " INNER JOIN IDSYS.SYSSESSION sss ON sev.SysSession_Id=sss.SysSessionId " _
                & " INNER JOIN IDSYS.SYSUSER sus ON sss.User_Id=sus.SysUserID " _
                & "WHERE SysEventType=64 AND krt.RegKontaktID=?" _
                & " ORDER BY hnd.HendDatetm DESC"


        Try
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
            selectcmd = New OleDbCommand(SQLsetn, oConnOleDb)
            selectcmd.Parameters.AddWithValue("?", mPasID)

            oOleDbDataReader = selectcmd.ExecuteReader()
        Catch ex As Exception
            ' Automatic runs suppress the message box. The loop below then finds the probe's reader
            ' closed and reads nothing.
            If Not AutoTrigget Then
                MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            End If
        End Try

        Dim ix As Int16
        Dim sTestNavn As String

        ' IsClosed is checked first, so when the query above failed the loop ends without reading.
        Do While Not oOleDbDataReader.IsClosed AndAlso oOleDbDataReader.Read
            LabDatoens = dLabDat
            ' Rows without a valid date keep dLabDat and are later dropped by the strict
            ' comparison with dLabDat.
            If Not IsDBNull(oOleDbDataReader("Date")) Then
                If IsDate(oOleDbDataReader("Date")) Then LabDatoens = CDate(oOleDbDataReader("Date"))
            End If

            ix = 0
            sTestNavn = ""

            If Not IsDBNull(oOleDbDataReader("SampleName")) Then
                sTestNavn = oOleDbDataReader("SampleName").ToString
            End If
            ' When DisplayName is present, it replaces SampleName as the name matched against the
            ' groups.
            If Not IsDBNull(oOleDbDataReader("DisplayName")) Then
                sTestNavn = oOleDbDataReader("DisplayName").ToString
            End If
            ' Names are cut to 20 characters before matching, so a name in tblValgGruppeLab longer
            ' than that can never match.
            If sTestNavn.Length > 20 Then sTestNavn = sTestNavn.Substring(0, 20)

            Tekstsnutt = "," & sTestNavn & ","
            ' The loop does not stop at the first match, so a name listed under several groups
            ' yields one row per group. The search ignores case.
            For i = 1 To 13
                If InStr(1, labNavnPrGruppe(i), Tekstsnutt, CompareMethod.Text) > 0 Then
                    ix = i
                    LabResultat = ""
                    If Not IsDBNull(oOleDbDataReader("result")) Then
                        LabResultat = oOleDbDataReader("result")
                    End If
                    ' An empty or null result becomes a single space before TrekkTall reads a
                    ' number from it.
                    If LabResultat = "" Then LabResultat = " "
                    LabResTall = TrekkTall(LabResultat)

                    ' For group 5, a result containing "neg" in any case is stored with the number
                    ' 0, whatever TrekkTall gave.
                    If i = 5 And InStr(1, LabResultat, "neg", CompareMethod.Text) > 0 Then LabResTall = 0

                    ' Only rows with a number of zero or more and a real date are saved. The text
                    ' result is cut to the 50 characters of the LabResTxt column.
                    If LabResTall >= 0 And LabDatoens > dLabDat Then
                        recTmp.AddNew()
                        recTmp.Fields("labtype").Value = ix
                        recTmp.Fields("LabDato").Value = LabDatoens
                        recTmp.Fields("LabResTxt").Value = Left(LabResultat, 50)
                        recTmp.Fields("LabRes").Value = LabResTall
                        recTmp.Update()
                    End If
                End If
            Next i

        Loop
        oOleDbDataReader.Close()

        ' Second query: note text from chapters named funn, Andre us or lab, for the same patient
        ' and event type. With no wildcards, like matches these names only as whole values.
        SQLsetn = "SELECT sus.Signature, krt.RegKontaktID, jnt.NotatDateTm, hnd.HendDatetm, jtx.tekst " _
                & "FROM IDSYS.JOUTEXT jtx " _
                & " INNER JOIN IDSYS.JouChaptersInDefinition jid ON jtx.JouChaptersInDefinition_Id=jid.JouChaptersInDefinitionId " _
                & " INNER JOIN IDSYS.JouChapterDefinition jcd ON jid.JouChapterDefinition_Id=jcd.JouChapterDefinitionID " _
                & " INNER JOIN IDSYS.JOUNOTAT jnt ON jtx.JouNotat_Id=jnt.JouNotatId " _
                & " INNER JOIN IDSYS.JOUHEND hnd ON jnt.JouHend_Id=hnd.JouHendID " _
                & " INNER JOIN IDSYS.JOUKART krt ON hnd.Jou_Id=krt.JourID " _
                & " INNER JOIN IDSYS.SYSEVENTLINK sel ON jnt.Local_Id=sel.EventLocal_Id " _
                & " INNER JOIN IDSYS.SYSEVENT sev ON sel.SysEvent_ID=sev.SysEventID " _
                & " INNER JOIN IDSYS.SYSSESSION sss ON sev.SysSession_Id=sss.SysSessionId " _
                & " INNER JOIN IDSYS.SYSUSER sus ON sss.User_Id=sus.SysUserID " _
            & " WHERE (jcd.Name like 'funn' or jcd.Name like 'Andre us' or jcd.Name like 'lab') AND SysEventType=64 AND krt.RegKontaktID=?"


        LoggStatus("Henter data for pasienten fra 'Funn' i Plenario for å tolke blodtrykk")
        Try
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
            selectcmd = New OleDbCommand(SQLsetn, oConnOleDb)
            selectcmd.Parameters.AddWithValue("?", mPasID)
            oOleDbDataReader = selectcmd.ExecuteReader()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Sub
        End Try

        LoggStatus("Bearbeider blodtrykk, høyde og vekt fra 'Funn'")

        Dim btTekst As String
        Dim btDeler() As String
        Dim hoyde As Double
        Dim tekstDel As Object
        Dim HendDato As Date
        Dim funnTekst As String
        Dim treffPos As Int16


        Do While oOleDbDataReader.Read

            ' Undated rows get dLabDat, which is older than dCutOff. The test below therefore
            ' drops them, together with anything ten years old or more.
            HendDato = dLabDat

            If Not IsDBNull(oOleDbDataReader("HendDatetm")) Then
                If IsDate(oOleDbDataReader("HendDatetm")) Then
                    HendDato = CDate(oOleDbDataReader("HendDatetm"))
                End If
            End If

            'Rejects value if older than 10 year
            If HendDato > dCutOff Then

                ' TypeNr serves only as the start position 1 for the InStr searches below.
                TypeNr = 1

                funnTekst = " " & oOleDbDataReader("tekst")

                ' The pressure values live outside this method, so they are reset for each row.
                ' Otherwise a row without a valid pressure could save the previous row's numbers.
                NumSystBT = 0
                NumDiasBT = 0

                'Tolker blodtrykk
                treffPos = InStr(TypeNr, funnTekst, "/")

                ' Any slash starts the attempt. strWashBP reduces the text, and only a result that
                ' splits into exactly two numeric parts counts. For example, if it returns
                ' "140/85", systolic is 140 and diastolic 85.
                If treffPos > 0 Then
                    btTekst = strWashBP(funnTekst, "/")
                    btDeler = btTekst.Split("/")
                    If btDeler.Length = 2 Then
                        If IsNumeric(btDeler(0)) Then NumSystBT = btDeler(0)
                        If IsNumeric(btDeler(1)) Then NumDiasBT = btDeler(1)
                    End If
                    ' A reading is kept only if both values are positive and systolic is above
                    ' diastolic. For journal text, LabRes holds 1 rather than a measured value,
                    ' and the reading itself goes in LabResTxt.
                    If NumSystBT > 0 And NumDiasBT > 0 And NumSystBT > NumDiasBT Then
                        recTmp.AddNew()
                        recTmp.Fields("labtype").Value = 101
                        recTmp.Fields("LabDato").Value = HendDato
                        recTmp.Fields("LabRes").Value = 1
                        recTmp.Fields("LabResTxt").Value = NumSystBT.ToString & "/" & NumDiasBT.ToString
                        recTmp.Update()
                    End If
                End If
                treffPos = 0

                'Tolker lengde
                treffPos = InStr(TypeNr, funnTekst, "lengd", CompareMethod.Text)
                ' Three spellings are tried in turn, and the first found wins. A single note can
                ' yield pressure, height and weight rows all at once.
                If treffPos = 0 Then treffPos = InStr(funnTekst, "høyd", CompareMethod.Text)
                If treffPos = 0 Then treffPos = InStr(funnTekst, "høgd", CompareMethod.Text)

                If treffPos > 0 Then
                    ' InStr is 1-based and Substring is 0-based, so the text passed on starts at
                    ' the keyword's second letter. TrekkTall then reads the number from the rest.
                    tekstDel = funnTekst.Substring(treffPos)
                    hoyde = TrekkTall(tekstDel)
                    If hoyde > 0 Then
                        ' Values under 5 are taken as metres and turned into centimetres; for
                        ' example, 1.75 becomes 175 and is saved as text "175".
                        If hoyde < 5 Then hoyde = hoyde * 100
                        recTmp.AddNew()
                        recTmp.Fields("labtype").Value = 9
                        recTmp.Fields("LabDato").Value = HendDato
                        recTmp.Fields("LabRes").Value = hoyde
                        recTmp.Fields("LabResTxt").Value = hoyde.ToString("##0")
                        recTmp.Update()
                    End If
                End If
                treffPos = 0

                'Tolker vekt
                treffPos = InStr(TypeNr, funnTekst, "vekt", CompareMethod.Text)
                ' Weight is read the same way from the text after "vekt" and saved as type 8, with
                ' one decimal in the text.
                If treffPos > 0 Then
                    tekstDel = funnTekst.Substring(treffPos)
                    Dim vekt As Double
                    vekt = TrekkTall(tekstDel)
                    If vekt > 0 Then
                        recTmp.AddNew()
                        recTmp.Fields("labtype").Value = 8
                        recTmp.Fields("LabDato").Value = HendDato
                        recTmp.Fields("LabRes").Value = vekt
                        recTmp.Fields("LabResTxt").Value = vekt.ToString("##0.0")
                        recTmp.Update()
                    End If
                End If

            End If

        Loop
        oOleDbDataReader.Close()
        oOleDbDataReader = Nothing

        ' The journal connection is closed here; the rest reads only the local DAO database.
        If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()

        frmMelding.DefInstance.lblMelding.Text = "Henter blodtrykk og vekt fra skjema ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents() '

        LoggStatus("Henter blodtrykk og vekt fra tidligere diabetesskjema")
        ' Earlier forms for the patient are read in SkjemaID order through a parameter query, so
        ' mPasID is passed as a value rather than placed in the SQL text.
        SQLsetn = "SELECT * FROM tblPeldevioDiab WHERE PasID=[prmPasID] ORDER BY SkjemaID ;"
        Try
            Dim qdfPeldevio As DAO.QueryDef = dbNOKL2skj.CreateQueryDef("", SQLsetn)
            qdfPeldevio.Parameters("prmPasID").Value = mPasID
            tdfFlytt = qdfPeldevio.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenDynaset)

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Try
                PeldevioDiab.DefInstance.Dispose()
            Catch
            End Try
            System.Windows.Forms.Application.DoEvents() '

            ' A failure here ends the whole program. The form is disposed with any error ignored,
            ' then Application.Exit and End stop the process.
            System.Windows.Forms.Application.Exit()
            End
        End Try


        Dim KtrDato As Date
        With tdfFlytt
            Do While Not .EOF
                If Not IsDBNull(.Fields("KtrBT").Value) Then
                    If .Fields("KtrBT").Value.length > 0 Then
                        ' KtrBT holds systolic/diastolic, optionally followed by '#' and a date.
                        ' For example, "140/85#" plus a date gives "140" and "85#" plus the date
                        ' here.
                        Dim strBT() As String = Split(.Fields("KtrBT").Value, "/")
                        ' Without a slash, the second part is padded as empty. This avoids an
                        ' index error below, and the value then fails the numeric test, so no row
                        ' is saved.
                        If strBT.Length < 2 Then strBT = New String() {strBT(0), ""}
                        ' Splitting on '#' separates the diastolic value from the date; dato2 has
                        ' one element when there is no '#'.
                        Dim dato2() As String = strBT(1).Split("#")
                        strBT(1) = dato2(0)
                        If IsNumeric(strBT(0)) And IsNumeric(strBT(1)) Then
                            recTmp.AddNew()
                            recTmp.Fields("labtype").Value = 101
                            ' Without '#', the form's SkjemaEndret is used. With '#' followed by
                            ' blanks or by no valid date, LabDato is left empty.
                            If dato2.Length > 1 Then
                                If dato2(1).Trim <> "" Then
                                    ' Date text after '#' is parsed with Norwegian (nb-NO)
                                    ' formats, regardless of the machine's culture.
                                    Dim myDTFI As System.Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo("nb-NO", False).DateTimeFormat
                                    If Date.TryParse(dato2(1), myDTFI, Globalization.DateTimeStyles.None, KtrDato) Then recTmp.Fields("LabDato").Value = KtrDato
                                End If
                            Else
                                If IsDate(.Fields("SkjemaEndret").Value) Then recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret")
                            End If
                            recTmp.Fields("LabResTxt").Value = strBT(0) & "/" & strBT(1)
                            ' Form readings get 2 in LabRes, while pressure found in journal text
                            ' got 1, so the table tells the two sources apart.
                            recTmp.Fields("LabRes").Value = 2
                            recTmp.Update()
                        End If
                    End If
                End If
                If Not IsDBNull(.Fields("KtrVekt").Value) Then
                    If (.Fields("KtrVekt").Value).length > 0 Then
                        Dim Vekten As String
                        Vekten = .Fields("KtrVekt").Value
                        ' KtrVekt follows the same value, '#', date layout, and its date is
                        ' handled the same way as for pressure.
                        Dim str() As String = Vekten.Split("#")
                        Vekten = str(0)
                        If IsNumeric(Vekten) Then
                            recTmp.AddNew()
                            recTmp.Fields("labtype").Value = 8
                            If str.Length > 1 Then
                                If str(1).Trim <> "" Then
                                    Dim myDTFI As System.Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo("nb-NO", False).DateTimeFormat
                                    If Date.TryParse(str(1), myDTFI, Globalization.DateTimeStyles.None, KtrDato) Then recTmp.Fields("LabDato").Value = KtrDato
                                End If
                            Else
                                If IsDate(.Fields("SkjemaEndret").Value) Then recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret")
                            End If
                            recTmp.Fields("LabResTxt").Value = Vekten
                            ' CDbl converts using the current culture's decimal separator, while
                            ' the original text is kept in LabResTxt.
                            recTmp.Fields("LabRes").Value = CDbl(Vekten)
                            recTmp.Update()
                        End If
                    End If
                End If
                .MoveNext()
            Loop

        End With

        LoggStatus("Ferdig med bearbeiding av prøvedata")


        ' Both recordsets are closed before LukkDB closes the database they belong to.
        tdfFlytt.Close()
        System.Windows.Forms.Application.DoEvents() '

        recTmp.Close()
        System.Windows.Forms.Application.DoEvents() '

        tdfFlytt = Nothing
        System.Windows.Forms.Application.DoEvents() '

        recTmp = Nothing
        System.Windows.Forms.Application.DoEvents() '

        LukkDB()

    End Sub
End Module
