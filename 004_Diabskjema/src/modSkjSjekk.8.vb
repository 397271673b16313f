' Gathers a patient's lab values, blood pressure, height and weight into the caller's DAO
' recordset by parsing numbers out of free-text journal notes and earlier diabetes forms. Journal
' rows come over the shared OleDb connection oConnOleDb, filtered by mPasID, and are parsed with
' HentInfodocVerdiFraStreng, TrekkTall and strWashBP. Earlier forms are read through dbNOKL2skj.
' Each value becomes one recTmp row tagged by labtype: the LabID index 1 to 13 for lab matches,
' 101 for blood pressure, 9 for height and 8 for weight. The OleDb connection is closed after the
' journal passes, and LukkDB is called at the end of a successful run.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Module modSkjSjekk
    Public dbLORVELOR2skj As DAO.Database

    ''' <summary>
    ''' Fills recTmp with rows from three sources in order: 'Lab' and 'funn' notes matched against
    ''' LabID, then 'funn' notes for blood pressure, height and weight, then earlier forms in
    ''' tblPeldevioDiab. The recTmp parameter hides the module-level recTmp of the same name.
    ''' </summary>
    Private Sub HentInfodocLabBT_OLD(ByVal LabID() As String, ByRef recTmp As DAO.Recordset)
        'Hente labprøVerdier fra Visma/Infodoc, journ
        Dim tilDatoD6 As Date
        Dim tilDatoM10 As Date
        ' i walks LabID from index 1 to 13, so the caller's array must have at least 14 slots. j
        ' holds the matched index written as labtype.
        Dim i, j, k As Short
        Dim DBans As Object
        Dim VerdiTmp As Single
        Dim dCounter As Short
        Dim ProveDato As Date
        Dim LabSvar As OleDb.OleDbDataReader
        ' The 50-year-old date serves two roles. It is the fallback for rows without HendDatetm,
        ' and it is the lower bound in the lab pass, so undated rows fail the strict > test and
        ' are never stored there.
        tilDatoD6 = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -50, Now)
        ' Blood pressure, height and weight from notes count only if dated within the last 10
        ' years.
        tilDatoM10 = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -10, Now)
        frmMelding.DefInstance.lblMelding.Text = "Tolker prøvenavn ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        frmMelding.DefInstance.lblMelding.Text = "Åpner lab-filen for lesing..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()

        '=========================================
        '=====   Plenario-prøveverdier   =========
        '=========================================

        '   LabID(1) =  FP-Glukose
        '   LabID(2) =  FP-Kolesterol
        '   LabID(3) =  FP-HDL
        '   LabID(4) =  FP-Triglyserider
        '   LabID(5) =  FP-mikroalbumin
        '   LabID(6) =  FP-Kreatinin
        '   LabID(7) =  FP-ALAT
        '   LabID(8) =  FP-eGFR
        '   LabID(9) =  FP-HbA1c
        '   LabID(10) =  FP-LDL-kolesterol
        '   LabID(11) =  Skjema blodtrykk
        '   LabID(12) =  Makro-album/Krea
        '   LabID(13) =  Funn høyde/vekt/BT/BMI

        Dim PlenarioSti As String = JournalOmr & "\Data"
        ' The query follows each note text up to its chapter definition and to the signing user's
        ' session. It keeps chapters named Lab or funn with event type 64 for one contact. OleDb
        ' binds the ? marker by position, not by name.
        SQLsetn = "SELECT sus.Signature, krt.RegKontaktID, jnt.NotatDateTm, hnd.HendDatetm, " & _
          "jtx.tekst, jnc.ChainType " & _
          "FROM IDSYS.JOUTEXT jtx " & _
          "INNER JOIN IDSYS.JouChaptersInDefinition jid ON jtx.JouChaptersInDefinition_Id=jid.JouChaptersInDefinitionId " & _
          "INNER JOIN IDSYS.JouChapterDefinition jcd ON jid.JouChapterDefinition_Id=jcd.JouChapterDefinitionID " & _
          "INNER JOIN IDSYS.JOUNOTAT jnt ON jtx.JouNotat_Id=jnt.JouNotatId " & _
          "INNER JOIN IDSYS.JOUHEND hnd ON jnt.JouHend_Id=hnd.JouHendID " & _
          "INNER JOIN IDSYS.JOUKART krt ON hnd.Jou_Id=krt.JourID " & _
          "INNER JOIN IDSYS.SYSEVENTLINK sel ON jnt.Local_Id=sel.EventLocal_Id " & _
          "INNER JOIN IDSYS.SYSEVENT sev ON sel.SysEvent_ID=sev.SysEventID " & _
          "INNER JOIN IDSYS.SYSSESSION sss ON sev.SysSession_Id=sss.SysSessionId " & _
          "INNER JOIN IDSYS.SYSUSER sus ON sss.User_Id=sus.SysUserID " & _
          "LEFT OUTER JOIN IDSYS.JouNoteChain jnc ON jnt.JouNotatId=jnc.ParentNote_ID " & _
          "WHERE ((jcd.Name LIKE 'Lab') or (jcd.Name LIKE 'funn')) AND SysEventType=64 AND krt.RegKontaktID=?"

        LoggStatus("Henter data for pasienten fra 'Lab' og 'Funn' i Plenario")
        Dim dbCmdB As System.Data.OleDb.OleDbCommand
        Try
            ' The shared connection is opened only when closed, so one left open by a caller is
            ' reused.
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
            dbCmdB = New System.Data.OleDb.OleDbCommand(SQLsetn, oConnOleDb)
            dbCmdB.Parameters.AddWithValue("?", mPasID)
            LabSvar = dbCmdB.ExecuteReader()

        Catch ex As Exception

            ' On failure the error is shown and the sub returns early, leaving recTmp unchanged
            ' and skipping the closing steps at the end.
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Sub

        End Try
        LoggStatus("Bearbeider prøve-data")

        Dim tmpArray() As String
        Dim strLen As Integer
        Dim tmpPlass As Integer

        While LabSvar.Read()
            ' Reset for every row so a missing date from the previous row cannot carry over.
            ProveDato = tilDatoD6
            If Not IsDBNull(LabSvar.Item("HendDatetm")) Then
                ProveDato = LabSvar.Item("HendDatetm")
            End If

            j = 0
            k = 0
            i = 1
            Do
                ' Each LabID entry is a comma-separated list of search terms, and blank terms are
                ' skipped. A note can produce several rows: one for each term of any of the 13
                ' entries that it contains.
                tmpArray = LabID(i).Split(",")
                For strLen = 0 To tmpArray.Length - 1
                    If Not Trim(tmpArray(strLen)) = "" Then
                        tmpPlass = 0
                        ' The match ignores case and uses only the first occurrence of the term.
                        ' That position is handed to HentInfodocVerdiFraStreng to pull the value
                        ' text that follows.
                        tmpPlass = LabSvar.Item("Tekst").ToString.ToLower().IndexOf((tmpArray(strLen)).ToLower())
                        If tmpPlass > -1 Then
                            j = i
                            DBans = ""
                            DBans = HentInfodocVerdiFraStreng(LabSvar.Item("Tekst").ToString.ToLower(), tmpPlass, tmpArray(strLen).ToLower())
                            VerdiTmp = TrekkTall(DBans)
                            ' For index 5, text containing "neg" in any case is stored as 0.
                            ' Because the next test accepts >= 0, negative results are kept as
                            ' zero-valued rows.
                            If i = 5 And InStr(1, DBans, "neg", CompareMethod.Text) > 0 Then VerdiTmp = 0
                            If VerdiTmp >= 0 And ProveDato > tilDatoD6 Then
                                recTmp.AddNew()
                                recTmp.Fields("labtype").Value = j
                                recTmp.Fields("LabDato").Value = ProveDato
                                ' Only the first 50 characters of the raw value text are kept;
                                ' LabRes holds the parsed number.
                                recTmp.Fields("LabResTxt").Value = VB.Left(DBans, 50)
                                recTmp.Fields("LabRes").Value = VerdiTmp
                                recTmp.Update()
                            End If
                        End If
                    End If

                Next
                i += 1
            Loop Until i > 13  'Ta med hele tallene BMI

        End While
        ' The reader is closed before the same variable and connection are used for the second
        ' query.
        LabSvar.Close()
        '============= PATCH 22.04.2008
        SQLsetn = "SELECT sus.Signature, krt.RegKontaktID, jnt.NotatDateTm, hnd.HendDatetm, " & _
          "jtx.tekst, jnc.ChainType " & _
          "FROM IDSYS.JOUTEXT jtx " & _
          "INNER JOIN IDSYS.JouChaptersInDefinition jid ON jtx.JouChaptersInDefinition_Id=jid.JouChaptersInDefinitionId " & _
          "INNER JOIN IDSYS.JouChapterDefinition jcd ON jid.JouChapterDefinition_Id=jcd.JouChapterDefinitionID " & _
          "INNER JOIN IDSYS.JOUNOTAT jnt ON jtx.JouNotat_Id=jnt.JouNotatId " & _
          "INNER JOIN IDSYS.JOUHEND hnd ON jnt.JouHend_Id=hnd.JouHendID " & _
          "INNER JOIN IDSYS.JOUKART krt ON hnd.Jou_Id=krt.JourID " & _
          "INNER JOIN IDSYS.SYSEVENTLINK sel ON jnt.Local_Id=sel.EventLocal_Id " & _
          "INNER JOIN IDSYS.SYSEVENT sev ON sel.SysEvent_ID=sev.SysEventID " & _
          "INNER JOIN IDSYS.SYSSESSION sss ON sev.SysSession_Id=sss.SysSessionId " & _
          "INNER JOIN IDSYS.SYSUSER sus ON sss.User_Id=sus.SysUserID " & _
          "LEFT OUTER JOIN IDSYS.JouNoteChain jnc ON jnt.JouNotatId=jnc.ParentNote_ID " & _
          "WHERE (jcd.Name like 'funn') AND SysEventType=64 AND krt.RegKontaktID=?"
        LoggStatus("Henter data for pasienten fra 'Funn' i Plenario for å tolke blodtrykk")
        Dim dbCmdC As System.Data.OleDb.OleDbCommand
        Try
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
            dbCmdC = New System.Data.OleDb.OleDbCommand(SQLsetn, oConnOleDb)
            dbCmdC.Parameters.AddWithValue("?", mPasID)

            LabSvar = dbCmdC.ExecuteReader()

        Catch ex As Exception

            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Sub

        End Try
        LoggStatus("Bearbeider blodtrykk, høyde og vekt fra 'Funn'")
        Dim tmpBT, SkjemaTekst As String
        Dim tmpBT_array() As String
        Dim blkPosJ As Short
        Dim HoydeVerdi, VektVerdi As Double
        Dim HoydeTmp, VektTmp As Object

        While LabSvar.Read
            ProveDato = tilDatoD6
            If Not IsDBNull(LabSvar.Item("HendDatetm")) Then
                If IsDate(LabSvar.Item("HendDatetm")) Then
                    ProveDato = LabSvar.Item("HendDatetm")
                End If
            End If
            If ProveDato > tilDatoM10 Then
                blkPosJ = 1
                ' The leading space makes the 1-based InStr position usable as a 0-based Substring
                ' start. For " Vekt 82", InStr finds "vekt" at 2, Substring(2) gives "ekt 82", and
                ' TrekkTall reads 82.
                SkjemaTekst = " " & LabSvar.Item("tekst")
                ' A blood pressure is looked for only when the note contains a slash.
                dCounter = InStr(blkPosJ, SkjemaTekst, "/")  'utgangspunkt = pos j
                If dCounter > 0 Then
                    ' These module-level values are reset for each note so a reading from an
                    ' earlier note cannot be stored again.
                    NumSystBT = 0
                    NumDiasBT = 0
                    tmpBT = strWashBP(SkjemaTekst, "/")
                    tmpBT_array = tmpBT.Split("/")
                    ' The cleaned text must split into exactly two parts. "130/80" gives 130 and
                    ' 80 and is stored, while "80/130" is rejected because systolic must exceed
                    ' diastolic.
                    If tmpBT_array.Length = 2 Then
                        If IsNumeric(tmpBT_array(0)) Then NumSystBT = tmpBT_array(0)
                        If IsNumeric(tmpBT_array(1)) Then NumDiasBT = tmpBT_array(1)
                    End If

                    If NumSystBT > 0 And NumDiasBT > 0 And NumSystBT > NumDiasBT Then
                        recTmp.AddNew()
                        recTmp.Fields("labtype").Value = 101
                        recTmp.Fields("LabDato").Value = ProveDato
                        ' LabRes is only a marker of 1 here; the reading itself is kept as text.
                        recTmp.Fields("LabRes").Value = 1
                        recTmp.Fields("LabResTxt").Value = NumSystBT.ToString() & "/" & NumDiasBT.ToString()
                        recTmp.Update()
                    End If
                End If
                dCounter = 0
                ' The search tries "lengd", then "høyd", then "høgd", and the first hit wins.
                ' Since blkPosJ is 1, the later searches start at the same place.
                dCounter = InStr(blkPosJ, SkjemaTekst, "lengd", CompareMethod.Text)
                If dCounter = 0 Then dCounter = InStr(SkjemaTekst, "høyd", CompareMethod.Text)
                If dCounter = 0 Then dCounter = InStr(SkjemaTekst, "høgd", CompareMethod.Text)
                If dCounter > 0 Then
                    HoydeTmp = SkjemaTekst.Substring(dCounter)  'pos j er søkt fra
                    HoydeVerdi = TrekkTall(HoydeTmp)
                    If HoydeVerdi > 0 Then
                        ' Values under 5 are taken as metres, so 1.78 becomes 178. A value of 5 or
                        ' more is stored as given.
                        If HoydeVerdi < 5 Then HoydeVerdi = HoydeVerdi * 100
                        recTmp.AddNew()
                        recTmp.Fields("labtype").Value = 9
                        recTmp.Fields("LabDato").Value = ProveDato
                        recTmp.Fields("LabRes").Value = HoydeVerdi
                        ' The text is rounded to whole units, while LabRes keeps the full value.
                        recTmp.Fields("LabResTxt").Value = HoydeVerdi.ToString("##0")
                        recTmp.Update()
                    End If
                End If

                dCounter = 0
                dCounter = InStr(blkPosJ, SkjemaTekst, "vekt", CompareMethod.Text)
                If dCounter > 0 Then
                    VektTmp = SkjemaTekst.Substring(dCounter)  'pos j er søkt fra
                    VektVerdi = TrekkTall(VektTmp)

                    If VektVerdi > 0 Then
                        recTmp.AddNew()
                        recTmp.Fields("labtype").Value = 8
                        recTmp.Fields("LabDato").Value = ProveDato
                        recTmp.Fields("LabRes").Value = VektVerdi
                        ' Weight text keeps one decimal, so 82.46 shows as 82.5 and LabRes keeps
                        ' 82.46.
                        recTmp.Fields("LabResTxt").Value = VektVerdi.ToString("##0.0")
                        recTmp.Update()
                    End If
                End If

            End If
        End While
        LabSvar.Close()
        LabSvar = Nothing
        ' The shared OleDb connection is closed here whether or not the caller had it open.
        If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
        frmMelding.DefInstance.lblMelding.Text = "Henter blodtrykk og vekt fra skjema ..."
        frmMelding.DefInstance.Refresh()

        System.Windows.Forms.Application.DoEvents()

        Dim rPeldevio As DAO.Recordset

        '=========================================
        '=====   Tidligere diagsskjemaer   =======
        '=========================================

        LoggStatus("Henter blodtrykk og vekt fra tidligere diabetesskjema")
        ' The DAO PARAMETERS clause binds PasID as Long, and the rows come back in SkjemaID order.
        SQLsetn = "PARAMETERS pPasID Long; SELECT * FROM tblPeldevioDiab WHERE PasID=[pPasID] ORDER BY SkjemaID ;"
        Try
            Dim qdPeldevio As DAO.QueryDef = dbNOKL2skj.CreateQueryDef("", SQLsetn)
            qdPeldevio.Parameters("pPasID").Value = mPasID
            rPeldevio = qdPeldevio.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Catch ex As Exception
            ' A failure here ends the whole application. The error is shown, the form is disposed
            ' with any disposal error ignored, and then Application.Exit and End run.
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Try
                PeldevioDiab.DefInstance.Dispose()
            Catch
            End Try
            Application.DoEvents()
            Application.Exit()
            End
        End Try
        With rPeldevio

            Do Until .EOF
                If Not IsDBNull(.Fields("KtrBT").Value) Then 'Blodtrykk
                    ' KtrBT must be non-null and non-empty. Only the first two slash-separated
                    ' parts are used, and both must be numeric. LabRes is not set on these rows,
                    ' and the date comes from SkjemaEndret.
                    If .Fields("KtrBT").Value.length > 0 Then
                        Dim bTrykkster As String() = Split(.Fields("KtrBT").Value, "/")
                        If bTrykkster.Length > 1 AndAlso IsNumeric(bTrykkster(0)) AndAlso IsNumeric(bTrykkster(1)) Then
                            recTmp.AddNew()
                            recTmp.Fields("labtype").Value = 101
                            recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret").Value
                            recTmp.Fields("LabResTxt").Value = bTrykkster(0) & "/" & bTrykkster(1)
                            recTmp.Update()
                        End If
                    End If
                End If
                If Not IsDBNull(.Fields("KtrVekt").Value) Then  'Vekt
                    If .Fields("KtrVekt").Value.Length > 0 Then
                        Dim vektUtfraSkjema As String = .Fields("KtrVekt").Value
                        ' IsNumeric and CDbl both use the current culture, so the decimal
                        ' separator in KtrVekt must match it.
                        If IsNumeric(vektUtfraSkjema) Then
                            recTmp.AddNew()
                            recTmp.Fields("labtype").Value = 8
                            recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret").Value
                            recTmp.Fields("LabResTxt").Value = vektUtfraSkjema
                            recTmp.Fields("LabRes").Value = CDbl(vektUtfraSkjema)
                            recTmp.Update()
                        End If
                    End If
                End If
                .MoveNext()
            Loop
        End With
        LoggStatus("Ferdig med bearbeiding av prøvedata")
        rPeldevio.Close()

        Application.DoEvents()
        rPeldevio = Nothing
        Application.DoEvents()
        ' LukkDB runs only on this path, after the form recordset has been closed.
        LukkDB()

    End Sub

End Module
