' Collects one patient's lab results, blood pressures and weights into a temporary Access table
' named tmpLab_ plus AppDocID. HentVisionLabBT first maps Vision analysis IDs to lab groups 1–13
' from tblValgGruppeLab. It then reads the patient's sex and all lab results from the Vision
' Oracle database over ODBC, and finally reads blood pressure and weight entries from the
' patient's forms in tblPeldevioDiab. It calls AApneDB at the start and LukkDB at the end, and
' recTmp stays open for writing through all three stages. Shared module state such as mPasID,
' mPasKjonn, recTmp, SQLsetn and AutoTrigget links it with the rest of modSkjSjekk, and when
' AutoTrigget is True the error message boxes are suppressed.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc

Partial Public Module modSkjSjekk

    ''' <summary>
    ''' Writes tmpLab_ rows with LabType 1–13 for Vision lab results, 101 for blood pressure and 8
    ''' for weight. A failed Vision read or a failed open of the tblPeldevioDiab query ends the
    ''' whole application, while other failures only show a message and let the routine go on.
    ''' </summary>
    Public Sub HentVisionLabBT()

        ' TestNr(1) to TestNr(13) hold comma-wrapped lists of Vision analysis IDs per lab group,
        ' such as ",101,205,"; index 0 is never filled or searched.
        Dim TestNr(13), TestNrString As String

        Dim i As Short
        Dim IntTestNr As Integer

        Dim rs_Lab As DAO.Recordset

        Dim TestDato As Date
        Dim ItemN As Short
        Dim ItemNTxt As Object
        Dim SkritONavn As String
        Dim ItemR As Single
        Dim MinDato As Date
        Dim TiAarSiden As Date
        Dim eMsg As String = "Feil i HentVisionLabBT Linje: "
        Dim exFeil As New System.Exception

        Dim time As Double = 0

        Try

        Catch ex As Exception

        End Try

        ' Results sampled on or before this date, fifty years before now, are not stored (see the
        ' TestDato check further down).
        MinDato = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -50, Now)
        TiAarSiden = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -10, Now)


        Dim ViserM As String
        Dim BTekst As String

        ' Each list starts with a comma, so every ID appended with a trailing comma ends up
        ' enclosed by commas on both sides.
        For i = 0 To 13

            TestNr(i) = ","

        Next

        ' ##############################################################


        '#### Bygger opp ID strengen ###########################

        frmMelding.DefInstance.lblMelding.Text = "Tolker prøvenavn ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()

        Cursor.Current = Cursors.WaitCursor

        AApneDB()

        Try

            ' A snapshot is enough because the table is only read, from the first row to EOF.
            rs_Lab = dbNOKL2skj.OpenRecordset("tblValgGruppeLab", DAO.RecordsetTypeEnum.dbOpenSnapshot)

            With rs_Lab

                If .RecordCount > 0 Then

                    .MoveFirst()

                End If

                Do Until .EOF

                    If IsDBNull(.Fields("LabGruppe").Value) = False Then

                        If IsNumeric(.Fields("LabGruppe").Value) Then

                            If IsDBNull(.Fields("ProveID").Value) = False Then

                                If IsNumeric(.Fields("ProveID").Value) Then

                                    ' Only groups 1 to 13 fit the array; rows with other or
                                    ' non-numeric LabGruppe or ProveID values are ignored, and a
                                    ' ProveID listed under several groups ends up in each list.
                                    If .Fields("LabGruppe").Value > 0 And .Fields("LabGruppe").Value < 14 Then

                                        ' Example: LabGruppe 3 rows with ProveID 101 and then 205
                                        ' turn TestNr(3) from "," into ",101," and then
                                        ' ",101,205,".
                                        TestNr(.Fields("LabGruppe").Value) = TestNr(.Fields("LabGruppe").Value) & .Fields("ProveID").Value & ","

                                    End If

                                End If

                            End If

                        End If

                    End If

                    .MoveNext()

                Loop

                .Close()

            End With

            rs_Lab = Nothing

        Catch ex As Exception

            ' A read failure keeps the lists as far as they were built and processing goes on, so
            ' Vision results will then match fewer or no groups.
            If AutoTrigget = False Then

                MsgBox("Det har oppstått en feil ved lesing av VALNEVIK databasens tblVelgGruppeLab tabell. Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")

            End If

        End Try

        ' laster ut navnene på prøvene, og testnrene:

        frmMelding.DefInstance.lblMelding.Text = ("Lagrer navn på prøver ...")
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()

        ' The name includes AppDocID, so each document has its own table; any earlier copy is
        ' dropped and recreated, so every run starts from an empty table.
        LtblNavn = "tmpLab_" & AppDocID

        DroppTabell(LtblNavn)

        ' LabType holds the group 1–13, 101 or 8; LabDato the sample or entry date; LabResTxt the
        ' raw text cut to 50 characters; LabRes the numeric value.
        SQLsetn = "create table " & LtblNavn & " (LabType Integer, LabDato Date,  LabResTxt Text(50), LabRes Single) ;"

        Try

            dbNOKL2skj.Execute(SQLsetn)

            recTmp = dbNOKL2skj.OpenRecordset(LtblNavn, DAO.RecordsetTypeEnum.dbOpenTable)

        Catch ex As Exception

            If AutoTrigget = False Then

                MsgBox("Det har oppstått en feil ved lesing av VALNEVIK databasens tmpLab_ tabell. Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")

            End If

        End Try


        '----------------------------------------

        frmMelding.DefInstance.lblMelding.Text = "Åpner Oracle for lesing ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()

        ' The shared ODBCVisionConn is opened here and closed again in the Finally after the sex
        ' query.
        AapneVisionODBC()

        If ODBCVisionConn.State = ConnectionState.Closed Then

            ODBCVisionConn.Open()

        End If

        '###################################################
        ' PASIENTENS KJØNN

        SQLsetn = "SELECT PAT_SEX from PATIENT where PAT_ID = ?"

        frmMelding.DefInstance.lblMelding.Text = "Henter kjønn ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()

        ' The ? placeholder is filled positionally by the single parameter, so mPasID is passed as
        ' a value and not spliced into the SQL text.
        Dim DataAdapter As New OdbcDataAdapter(SQLsetn, ODBCVisionConn)
        DataAdapter.SelectCommand.Parameters.AddWithValue("PAT_ID", mPasID)
        Dim CmdBuilder As New OdbcCommandBuilder(DataAdapter)
        Dim dsVision As New DataSet
        Dim dtVision As New DataTable
        Dim drVision As DataRow
        Dim NoRow As Integer
        Dim DTNavn As String

        Try
            Try

                DTNavn = "Kjonn"
                NoRow = DataAdapter.Fill(dsVision, DTNavn)
                dtVision = dsVision.Tables(DTNavn)
                ' Rows(0) throws when Vision returns no row for this patient ID, so an unknown
                ' patient reaches the Catch below and ends the application.
                drVision = dtVision.Rows(0)

            Catch ex As Exception

                If AutoTrigget = False Then

                    MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")

                End If

                Try

                    PeldevioDiab.DefInstance.Dispose()

                Catch

                End Try

                System.Windows.Forms.Application.DoEvents()
                ' Disposing the form and exiting make a failed Vision read fatal; End then stops
                ' the process instead of returning to the caller.
                System.Windows.Forms.Application.Exit()
                End

            End Try
        Finally

            Try
                If ODBCVisionConn.State = ConnectionState.Open Then

                    ODBCVisionConn.Close()

                End If
            Catch

            End Try

        End Try

        mPasKjonn = ""
        Try

            ' The sex code is trimmed and upper-cased; a null or blank value becomes a single
            ' space and "F" becomes "K", while other codes are kept as read.
            If IsDBNull(drVision.Item("PAT_SEX")) = False Then mPasKjonn = drVision.Item("PAT_SEX").ToString.Trim.ToUpper

            If mPasKjonn = "" Then mPasKjonn = " "
            If UCase(mPasKjonn) = "F" Then mPasKjonn = "K"

        Catch ex As Exception

            If AutoTrigget = False Then

                MsgBox("Problem med å finne pasientens kjønn i Vision databasen. Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")

            End If

        End Try

        ' Each result is joined through its lab order to the contact that holds the patient ID;
        ' only samples taken from 1950 onward are returned, and RES_TXT is the result text given
        ' by F_AA_LONG_TO_VARCHAR2.
        SQLsetn = "SELECT RESULT_ID, F_AA_LONG_TO_VARCHAR2(RESULT_ID) RES_TXT, C.PAT_ID PATID, ANALYSIS_ID, SPECIMEN_TAKEN_TS FROM ANALYSIS_RESULT A, LAB_ORDER L, CONTACT C " &
            "WHERE C.PAT_ID = ? AND SPECIMEN_TAKEN_TS >= TO_DATE('01-01-1950', 'DD-MM-YYYY') " &
            "AND A.ORDER_ID = L.ORDER_ID " & " AND C.CONTACT_ID = L.CONTACT_ID "

        frmMelding.DefInstance.lblMelding.Text = "Henter prøvesvar ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()

        ' The connection was closed after the sex query; Fill opens a closed connection for its
        ' own use and closes it again, so no explicit Open is needed here.
        DataAdapter = New OdbcDataAdapter(SQLsetn, ODBCVisionConn)
        DataAdapter.SelectCommand.Parameters.AddWithValue("PAT_ID", mPasID)
        CmdBuilder = New OdbcCommandBuilder(DataAdapter)
        dsVision = New DataSet
        dtVision = New DataTable

        Try

            Try

                DTNavn = "Lab"
                NoRow = DataAdapter.Fill(dsVision, DTNavn)
                dtVision = dsVision.Tables(DTNavn)

            Catch ex As Exception

                If AutoTrigget = False Then

                    MsgBox("Problem med å lese Visions prøvesvar. Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")

                End If

                Try

                    PeldevioDiab.DefInstance.Dispose()

                Catch

                End Try

                System.Windows.Forms.Application.DoEvents()
                System.Windows.Forms.Application.Exit()
                End

            End Try
        Finally

            Try
                If ODBCVisionConn.State = ConnectionState.Open Then

                    ODBCVisionConn.Close()

                End If
            Catch

            End Try

        End Try

        frmMelding.DefInstance.lblMelding.Text = "Bearbeider prøvesvar ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()

        Try

            ' Any exception in this loop, for example from SjkDato or TrekkTall, stops the
            ' processing of all remaining rows, whereas a failed insert of one row is skipped
            ' quietly.
            For Each drVision In dtVision.Rows

                TestDato = SjkDato(drVision.Item("SPECIMEN_TAKEN_TS"))

                ItemN = 0
                ItemNTxt = ""
                IntTestNr = CInt(SjkNum(drVision.Item("ANALYSIS_ID")))

                If IntTestNr > 0 Then

                    ' Commas on both sides make the search exact: analysis 12 gives ",12,", which
                    ' does not match inside ",112,".
                    TestNrString = "," & IntTestNr & ","

                    For i = 1 To 13

                        ' Every group whose list holds the ID gets its own row, so an analysis
                        ' mapped to two groups is stored twice. Example: with TestNr(3) =
                        ' ",101,205," and ANALYSIS_ID 205, ItemN becomes 3.
                        If InStr(1, TestNr(i), TestNrString, CompareMethod.Text) > 0 Then

                            ItemN = i

                            If IsDBNull(drVision.Item("RES_TXT")) = False Then

                                ItemNTxt = drVision.Item("RES_TXT")

                            End If


                            ' A null result text is passed here as the empty string set at the
                            ' start of the row; results whose TrekkTall value is negative are not
                            ' stored.
                            ItemR = TrekkTall(ItemNTxt)

                            If ItemR >= 0 Then

                                If ItemNTxt = "" Then ItemNTxt = " "

                                If i = 5 And InStr(1, ItemNTxt, "neg", CompareMethod.Text) > 0 Then

                                    ' Rutinene har funnet et negativt UAlb resultat og bruker 0 som verdi.

                                    ItemR = 0

                                End If


                                ' Only results sampled after MinDato are written, and the text is
                                ' cut to 50 characters to fit LabResTxt.
                                If ItemR > -0.5 And TestDato > MinDato Then

                                    Try

                                        recTmp.AddNew()
                                        recTmp.Fields("labtype").Value = ItemN
                                        recTmp.Fields("LabDato").Value = TestDato
                                        recTmp.Fields("LabResTxt").Value = Left(ItemNTxt, 50)
                                        recTmp.Fields("LabRes").Value = ItemR
                                        recTmp.Update()

                                    Catch ex As Exception

                                    End Try

                                End If


                            End If

                        End If

                    Next

                End If


            Next

        Catch ex As Exception

            If AutoTrigget = False Then

                MsgBox("Problem med å bearbeide Visions prøvesvar. Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")

            End If

        End Try

        ' ################## BLODTRYKK ########################################################################################33

        frmMelding.DefInstance.lblMelding.Text = "Henter blodtrykk fra skjema ..."
        frmMelding.DefInstance.Refresh()
        System.Windows.Forms.Application.DoEvents()

        ' Every form of the patient is read from the local database in SkjemaID order, with mPasID
        ' bound as a typed Long parameter.
        SQLsetn = "PARAMETERS pPasID Long; SELECT * FROM tblPeldevioDiab WHERE PasID=[pPasID] ORDER BY SkjemaID ;"

        Try

            Dim qdfBT As DAO.QueryDef = dbNOKL2skj.CreateQueryDef("", SQLsetn)
            qdfBT.Parameters("pPasID").Value = mPasID
            rs_Lab = qdfBT.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)

        Catch ex As Exception

            If AutoTrigget = False Then

                MsgBox("Problem med å åpne VALNEVIK databasen. Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")

            End If

            Try

                PeldevioDiab.DefInstance.Dispose()

            Catch

            End Try

            System.Windows.Forms.Application.DoEvents()
            ' Failing to open this query ends the application in the same way as a failed Vision
            ' read.
            System.Windows.Forms.Application.Exit()
            End

        End Try

        Dim BT() As String
        Dim BTparts() As String
        Dim BTdato As Date

        Try

            With rs_Lab

                ' One exception inside this loop ends it for all remaining forms; rows already
                ' written to tmpLab_ stay there.
                Do Until .EOF

                    If IsDBNull(.Fields("KtrBT").Value) = False Then

                        If .Fields("KtrBT").Value.length > 0 Then

                            ' KtrBT is expected as "systolic/diastolic", with "#date" after it as
                            ' an option, for example "140/85#dd.mm.yyyy". A value with no "/"
                            ' is skipped.
                            BT = Split(.Fields("KtrBT").Value, "/")
                            If BT.Length < 2 Then BT = New String() {BT(0), ""}

                            BTparts = BT(1).Split("#")

                            BT(1) = BTparts(0)

                            ' Both halves must be numeric: "140/85" stores LabResTxt "140/85",
                            ' while "140/" or "abc/85" writes nothing.
                            If IsNumeric(BT(0)) = True And IsNumeric(BT(1)) = True Then

                                recTmp.AddNew()
                                recTmp.Fields("labtype").Value = 101

                                If BTparts.Length > 1 Then

                                    If BTparts(1).Trim <> "" Then

                                        ' The date after "#" is parsed with nfno. If "#" is
                                        ' followed by blanks or by no valid date, LabDato stays empty.
                                        If Date.TryParse(BTparts(1), nfno, Globalization.DateTimeStyles.None, BTdato) Then recTmp.Fields("LabDato").Value = BTdato

                                    End If

                                Else

                                    ' Without a "#" part, the date falls back to the form's
                                    ' SkjemaEndret value when that is a date, and otherwise
                                    ' LabDato stays empty.
                                    If IsDate(.Fields("SkjemaEndret").Value) = True Then
                                        recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret").Value
                                    End If
                                End If

                                recTmp.Fields("LabResTxt").Value = BT(0) & "/" & BT(1)
                                ' LabRes is always 2 for blood pressure rows, so the readings
                                ' themselves are kept only in LabResTxt.
                                recTmp.Fields("LabRes").Value = 2
                                recTmp.Update()

                            End If

                        End If

                    End If

                    If IsDBNull(.Fields("KtrVekt").Value) = False Then

                        ' Weight is stored as LabType 8, with the text before "#" as the value and
                        ' the text after it as an optional date; for example "82" followed by "#"
                        ' and a date gives LabResTxt "82" and LabRes 82.
                        If .Fields("KtrVekt").Value.length > 0 Then

                            BTekst = .Fields("KtrVekt").Value

                            BTparts = BTekst.Split("#")
                            BTekst = BTparts(0)

                            If IsNumeric(BTekst) = True Then

                                recTmp.AddNew()
                                recTmp.Fields("labtype").Value = 8

                                If BTparts.Length > 1 Then

                                    If BTparts(1).Trim <> "" Then

                                        Dim tsv As System.Globalization.DateTimeFormatInfo
                                        ' Unlike blood pressure, which uses nfno, the weight date
                                        ' is parsed with a new nb-NO DateTimeFormatInfo built
                                        ' without user overrides.
                                        tsv = New System.Globalization.CultureInfo("nb-NO", False).DateTimeFormat

                                        If Date.TryParse(BTparts(1), tsv, Globalization.DateTimeStyles.None, BTdato) Then recTmp.Fields("LabDato").Value = BTdato

                                    End If

                                Else

                                    If IsDate(.Fields("SkjemaEndret").Value) = True Then

                                        recTmp.Fields("LabDato").Value = .Fields("SkjemaEndret")

                                    End If

                                End If

                                recTmp.Fields("LabResTxt").Value = BTekst
                                ' Unlike blood pressure rows, weight rows keep the measured value
                                ' itself as a number in LabRes.
                                recTmp.Fields("LabRes").Value = CDbl(BTekst)
                                recTmp.Update()

                            End If

                        End If

                    End If

                    .MoveNext()

                Loop

            End With

        Catch ex As Exception

            If AutoTrigget = False Then

                MsgBox("Problem med å lese et blodtrykk eller en vekt fra VALNEVIK databasen. " &
                       "Teknisk feilmelding: " & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Exclamation, "VALNEVIK diabetesskjema")

            End If

        End Try

        ' Both recordsets are closed with errors ignored, since recTmp may never have been opened
        ' if creating tmpLab_ failed.
        Try

            rs_Lab.Close()

        Catch ex As Exception

        End Try

        System.Windows.Forms.Application.DoEvents()

        Try

            recTmp.Close()

        Catch ex As Exception

        End Try

        System.Windows.Forms.Application.DoEvents()

        rs_Lab = Nothing
        System.Windows.Forms.Application.DoEvents()
        recTmp = Nothing
        System.Windows.Forms.Application.DoEvents()

        ' LukkDB pairs with the AApneDB call at the start; tmpLab_ stays in the database with the
        ' rows written here.
        LukkDB()

    End Sub

End Module
