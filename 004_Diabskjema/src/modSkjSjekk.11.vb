Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Management

Partial Public Module modSkjSjekk

    ''' <summary>
    ''' Reads the caption of the active journal window (`FrameParam`) and splits it into the
    ''' doctor's signature, an optional personal-number suffix, a birth date and a "Surname, Given"
    ''' name. It finds the patient in the FoxPro journal tables over OLE DB, checks for a diabetes
    ''' diagnosis, fills the labels on `PeldevioDiab` and looks up the doctor's `Helsenr`.
    ''' `blnStoppSkjema` stays True unless `HentWinMedPas` runs to its end. The `Takst` functions
    ''' return the newest date of fee code '109' from different back ends, keyed on `mPasID`, so
    ''' `HentWinMedPas` must set `mPasID` before they are called. All these methods write their
    ''' query into the shared `SQLsetn`.
    ''' </summary>
    Public Const JSyS As String = "ID"



    Private Sub HentWinMedPas()
        Dim iStart As Short
        Dim strTmp As String

        ' Resets the patient fields first, so an early `Exit Sub` leaves them empty and `mFDato`
        ' at the current time rather than values from an earlier patient.
        mPasID = ""
        mPasNavn = ""
        mFDato = Now
        mPasKjonn = ""

        Call HentCaptionTxtWM() 'Get Names of Windows in current Workplace
        ' Set before any parsing, so every early exit below leaves the form flagged to stop.
        blnStoppSkjema = True

        If TestMode = True Then
            FrameParam = "VALNEVIK, NILS 24/12/98- [AH] FL:AH Adr: (osv)"
        End If


        If FrameParam = "" Then
            Exit Sub
        End If

        ' `GmlDato` is a module-level value set to 100 years before now; nothing else in this
        ' method reads it.
        GmlDato = DateAdd(Microsoft.VisualBasic.DateInterval.Year, -100, Now)

        'Drøvel bort FocusLabel fra FrameParam:
        'Husk at navnedelen kan inneholde strengen FL:
        'Men det vil legen være klar over
        iStart = InStr(1, FrameParam, "FL:", CompareMethod.Text)
        ' Everything from the first "FL:" (case-insensitive) onward is cut off. A name that itself
        ' contains "FL:" would be cut there as well.
        If iStart > 0 Then
            FrameParam = Microsoft.VisualBasic.Left(FrameParam, iStart - 1)
        End If

        'Sjekk om ev. legesignatur:
        Do While Right(FrameParam, 1) = " "
            ' Strips trailing spaces one at a time, but stops once the text is shorter than 10
            ' characters.
            FrameParam = Microsoft.VisualBasic.Left(FrameParam, Len(FrameParam) - 1)
            If Len(FrameParam) < 10 Then Exit Do
        Loop

        ' The signature is the text after the first "[" up to "]". For example, "SURNAME, GIVEN
        ' 24/12/98- [AH]" gives `LegeSign` "AH" and leaves "SURNAME, GIVEN 24/12/98- " in
        ' `FrameParam`.
        iStart = InStr(FrameParam, "[")

        LegeSign = ""
        If iStart > 0 Then
            LegeSign = Mid(FrameParam, iStart + 1)
            FrameParam = Microsoft.VisualBasic.Left(FrameParam, iStart - 1)
            'Sjekk om bruker er medarbeider og ikke vanlig lege
            If InStr(LegeSign, "]") > 0 Then
                iStart = InStr(LegeSign, "]")
                LegeSign = Microsoft.VisualBasic.Left(LegeSign, iStart - 1)
                ' A trailing "!" inside the brackets marks the user as a staff member. The "!" is
                ' removed, so "[AH!]" gives `LegeSign` "AH" and `Medarbeider` True.
                If Right(LegeSign, 1) = "!" Then
                    Medarbeider = True
                    LegeSign = Microsoft.VisualBasic.Left(LegeSign, LegeSign.Length - 1)
                End If
            End If
        End If


        'Sjekk om ev. sluttid etter bindestrek:
        Dim wSlTid As String
        Dim wNavn As String, wBirthD As String

        wSlTid = ""
        ' Only a dash in the last nine characters counts, so a hyphen inside the name is not taken
        ' for the suffix. For "... 24/12/98- " the dash is found, `wSlTid` is "" after `Trim`, and
        ' `FrameParam` ends at "98". A dash in the last position is ignored.
        iStart = InStr(Math.Max(1, Len(FrameParam) - 8), FrameParam, "-")
        If (iStart > 0) And (iStart < Len(FrameParam)) Then
            wSlTid = Mid(FrameParam, iStart + 1).Trim
            FrameParam = Microsoft.VisualBasic.Left(FrameParam, iStart - 1)
        End If

        'Sjekk om ev. pas.nr for suffix
        'Sjekk de siste 8 siffer te se om en dato:

        wBirthD = ""
        ' The birth date must be the last 8 characters, in dd/mm/yy form with "/" at positions 3
        ' and 6. Otherwise the method exits with `blnStoppSkjema` still True.
        If Len(FrameParam) > 8 Then
            wBirthD = Microsoft.VisualBasic.Right(FrameParam, 8)
        End If

        If wBirthD = "" Then Exit Sub
        If VB.Mid(wBirthD, 3, 1) <> "/" Or VB.Mid(wBirthD, 6, 1) <> "/" Then Exit Sub


        Dim wDate As String, wAAMMDD As Date

        ' Rearranges dd/mm/yy into mm/dd/19yy and parses it with en-US rules, so "24/12/98"
        ' becomes month 12, day 24, year 1998. The century is always taken as 19 here.
        wDate = VB.Mid(wBirthD, 4, 2) & "/" & Microsoft.VisualBasic.Left(wBirthD, 2) & "/19" & VB.Mid(wBirthD, 7, 2)

        Dim ci As New System.Globalization.CultureInfo("en-US", False)
        Try
            wAAMMDD = Date.Parse(wDate, ci)
        Catch ex As Exception
            ' On a parse failure in automatic mode the method stops silently. Otherwise it carries
            ' on with whatever `wAAMMDD` holds.
            If AutoTrigget Then Exit Sub
        End Try

        ' A 19yy year that lies more than 100 calendar years back is moved forward a century,
        ' which is how children born after 1999 get the right year. `DateDiff` with `Year` counts
        ' year boundaries, not whole years.
        If DateDiff(Microsoft.VisualBasic.DateInterval.Year, wAAMMDD, Now) > 100 Then
            wAAMMDD = DateAdd(Microsoft.VisualBasic.DateInterval.Year, 100, wAAMMDD)
        End If

        ' Patients under 18 get a message (unless automatically triggered), and then the whole
        ' program is ended with `End`, not just this method.
        If DateAdd(Microsoft.VisualBasic.DateInterval.Year, 18, wAAMMDD) > Now Then

            If Not AutoTrigget Then

                Dim wOK As New frmOK

                wOK.Label1.Text = "Pasienten er yngre enn 18 år." + vbCrLf + "VALNEVIK diabetesskjema blir derfor ikke åpnet."
                wOK.TopMost = True
                wOK.StartPosition = FormStartPosition.CenterScreen
                wOK.Refresh()
                wOK.ShowDialog()

            End If


            End
        End If

        Dim wWinFD As String
        ' Invariant-culture MM/dd/yyyy is the form the FoxPro date literal {…} in the query below
        ' needs, whatever the Windows regional settings are.
        wWinFD = wAAMMDD.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)

        ' SQL Date string MUST be on format: mdy={mm/dd/yyyy}!!! (US format) ---

        FrameParam = Microsoft.VisualBasic.Left(FrameParam, Len(FrameParam) - 8)

        ' The name is split at the first comma into surname (before it) and given names (after
        ' it), both trimmed. `mPasNavn` shows them as "Given Surname".
        wNavn = FrameParam.Trim
        Dim wEtterN As String
        Dim wForN As String

        iStart = InStr(1, wNavn, ",")
        If iStart > 0 Then
            wEtterN = Microsoft.VisualBasic.Left(wNavn, iStart - 1).Trim
            wForN = Mid(wNavn, iStart + 1).Trim
        End If


        mPasNavn = wForN & " " & wEtterN


        mFDato = wAAMMDD

        'Finnes pasient med samme navn og Fdato ?

        Dim wServerL As String, wPath As String
        Dim rs As System.Data.OleDb.OleDbDataReader

        ' Every FoxPro query in this module reads from the Data folder under `JournalOmr`, opened
        ' read-only with shared access.
        wPath = JournalOmr + "\Data"

        ' Selects every patient with this birth date. Picking between them by suffix or by name is
        ' done in the loop below.
        SQLsetn = "SELECT * FROM TBL00015 WHERE Fdato={" & wWinFD & "}"

        wServerL = "Provider=VFPOLEDB.1;Data Source=" & wPath & ";Mode=Read|Share Deny None;Collating Sequence=general"

        Dim ptOleDB As System.Data.OleDb.OleDbConnection

        Try
            ptOleDB = New System.Data.OleDb.OleDbConnection(wServerL)

            If ptOleDB.State = ConnectionState.Closed Then ptOleDB.Open()
            Dim cmd As New System.Data.OleDb.OleDbCommand(SQLsetn, ptOleDB)
            rs = cmd.ExecuteReader
        Catch ex As Exception
            If Not AutoTrigget Then MsgBox(ex.ToString & vbCrLf & "Failing query: " & vbCrLf & SQLsetn & vbCrLf & vbCrLf & "VFPOleDB Connection string: " & wServerL, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Sub
        End Try

        ' With a suffix from the caption, the row whose trimmed `Persnr` equals it exactly wins.
        ' Without one, the first row whose surname and given names contain the caption parts
        ' (case-insensitive) wins. Rows with a null `Persnr` are skipped in both cases, and
        ' `mPasID` stays "" when nothing matches.
        Do While rs.Read

            If Not IsDBNull(rs("Persnr")) Then

                If wSlTid <> "" Then
                    If wSlTid = rs("Persnr").ToString.Trim Then
                        mPasID = rs(JSyS).ToString
                        mPasKjonn = rs("Kjønn")

                        ' The journal stores sex as "1" or "2". These become "M" and "K", and any
                        ' other value is kept as it is.
                        If mPasKjonn = "1" Then mPasKjonn = "M"
                        If mPasKjonn = "2" Then mPasKjonn = "K"

                        Exit Do
                    End If
                Else

                    If mPasID = "" Then
                        'Sjekk om etternavn ok ?
                        If InStr(UCase(rs("Etternavn").ToString.Trim.ToUpper), wEtterN.ToUpper) > 0 And InStr(UCase(rs("Fornavn").ToString.Trim.ToUpper), wForN.ToUpper) > 0 Then
                            mPasID = rs(JSyS).ToString
                            mPasKjonn = rs("Kjønn")

                            If mPasKjonn = "1" Then mPasKjonn = "M"
                            If mPasKjonn = "2" Then mPasKjonn = "K"

                            Exit Do
                        End If
                    End If

                End If

            End If
        Loop

        rs.Close()
        rs = Nothing
        If ptOleDB.State = ConnectionState.Open Then ptOleDB.Close()

        'Check if patient is of Type 2
        SQLsetn = "SELECT Icpcnr, Kodeverk FROM TBL00004 WHERE PasientID=" & mPasID

        ' The diagnosis query uses `mPasID` directly in the text, so it depends on the patient
        ' lookup above having produced an ID.
        Dim rsICPC As System.Data.OleDb.OleDbDataReader


        Try
            wServerL = "Provider=VFPOLEDB.1;Data Source=" & wPath & ";Mode=Read|Share Deny None;Collating Sequence=general"

            ptOleDB = New System.Data.OleDb.OleDbConnection(wServerL)

            If ptOleDB.State = ConnectionState.Closed Then ptOleDB.Open()
            Dim cmd As New System.Data.OleDb.OleDbCommand(SQLsetn, ptOleDB)
            rsICPC = cmd.ExecuteReader

        Catch ex As Exception
            If Not AutoTrigget Then MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Sub
        End Try

        Dim wT2OK As Boolean

        wT2OK = False

        ' Stops at the first qualifying diagnosis. For `Kodeverk` 3 the code must start with
        ' ICD-10 E10–E14; for any other code set it must start with ICPC T89 or T90. Spaces are
        ' removed before comparing, so "E 11.9" matches "E11". Rows with a null code or null
        ' `Kodeverk` are skipped.
        Do While rsICPC.Read
            If Not IsDBNull(rsICPC("Icpcnr")) Then
                Dim wIcpc As String

                wIcpc = rsICPC("Icpcnr").ToString.Replace(" ", "").ToUpper.Trim

                If Not IsDBNull(rsICPC("Kodeverk")) Then

                    If rsICPC("Kodeverk") = 3 Then
                        If wIcpc.StartsWith("E10") Or wIcpc.StartsWith("E11") Or wIcpc.StartsWith("E12") Or wIcpc.StartsWith("E13") Or wIcpc.StartsWith("E14") Then
                            wT2OK = True
                            Exit Do
                        End If
                    Else
                        If wIcpc.StartsWith("T90") Or wIcpc.StartsWith("T89") Then
                            wT2OK = True
                            Exit Do
                        End If
                    End If
                End If
            End If
        Loop
        rsICPC.Close()

        rsICPC = Nothing

        If ptOleDB.State = ConnectionState.Open Then ptOleDB.Close()

        If wT2OK = False Then
            If Not AutoTrigget Then
                Dim wOK As New frmOK

                wOK.Label1.Text = "Pasienten har ingen diabetesdiagnose." + vbCrLf + "VALNEVIK diabetesskjema blir derfor ikke åpnet."
                wOK.TopMost = True
                wOK.StartPosition = FormStartPosition.CenterScreen
                wOK.Refresh()
                wOK.ShowDialog()

            End If

            Exit Sub
        End If

        '=============================================================================================

        With PeldevioDiab.DefInstance
            ' The age shown is the `DateDiff` year count, so it can be one higher than the exact
            ' age before the birthday in the current year.
            .tlblFodt.Text = mFDato & "  (" & DateDiff(Microsoft.VisualBasic.DateInterval.Year, wAAMMDD, Now) & " år)"
            .tlblNavn.Text = mPasNavn
        End With

        Dim rsHcOleDB As System.Data.OleDb.OleDbDataReader


        ' `LegeSign` is passed as a positional OLE DB parameter, bound by order to the "?".
        SQLsetn = "SELECT Helsenr FROM TBL00002 WHERE Signatur=? ;"

        Try
            wServerL = "Provider=VFPOLEDB.1;Data Source=" & wPath & ";Mode=Read|Share Deny None;Collating Sequence=general"

            ptOleDB = New System.Data.OleDb.OleDbConnection(wServerL)

            If ptOleDB.State = ConnectionState.Closed Then ptOleDB.Open()
            Dim cmd As New System.Data.OleDb.OleDbCommand(SQLsetn, ptOleDB)
            cmd.Parameters.AddWithValue("Signatur", LegeSign)
            rsHcOleDB = cmd.ExecuteReader

        Catch ex As Exception
            If Not AutoTrigget Then MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Sub
        End Try


        ' Every row is read, so the last non-null `Helsenr` wins. A value shorter than 7
        ' characters is blanked, and `mHPR` keeps its earlier value when no row has a `Helsenr`.
        Do While rsHcOleDB.Read

            If Not IsDBNull(rsHcOleDB("Helsenr")) Then
                mHPR = Trim(rsHcOleDB("Helsenr"))
                If mHPR.Length < 7 Then mHPR = ""
            End If
        Loop
        rsHcOleDB.Close()

        rsHcOleDB = Nothing

        If ptOleDB.State = ConnectionState.Open Then ptOleDB.Close()

        ' `HentWinmedTakst` returns the default `Date` when it finds nothing or fails. Its year
        ' never equals the current year, so the label is changed only for a fee 109 dated this
        ' year.
        Dim y As Date = HentWinmedTakst()

        Dim wStr As String = ""
        Try
            If y.Year = Now.Year Then
                PeldevioDiab.DefInstance.lblTakst.Text = "Takst 109 er sendt inn i år"
                PeldevioDiab.DefInstance.lblTakst.ForeColor = System.Drawing.Color.DarkGreen
            Else
            End If
        Catch ex As Exception
        End Try

        ' Reached only when the patient was found with a diabetes diagnosis and the labels were
        ' filled; this is what lets the form open.
        blnStoppSkjema = False
    End Sub

    ''' <summary>
    ''' Returns the order date of the newest invoice line with item '109' for the patient, or the
    ''' default `Date` if the query fails or no row has a date. It uses the shared `oConnOleDb` and
    ''' closes it afterwards, and shows no message on error.
    ''' </summary>
    Private Function HentInfodocTakst() As Date

        ' The grouped subquery keeps one `SysUserID` per `Signature` (the lowest), so a signature
        ' shared by several users does not duplicate invoice rows. Only postings with `Sumbelop`=1
        ' are joined.
        SQLsetn = "SELECT IDSYS.OEKFAKTURA.FakturaNr as RKORTNR, MinUserID.SysUserID AS Signatur," & _
                    " ISNULL(IDSYS.JOUKART.RegKontaktID, VaremottakerID) as PASIENTID, IDSYS.OEKFAKTURA.Ordredato as xDate, IDSYS.OEKFAKTLINJE.Varenr as TAKSTID," & _
                    " IDSYS.OEKFAKTLINJE.Antall, IDSYS.OEKFAKTLINJE.Pris as RATE, pst.Belop as TOTALSUM" & _
                    " FROM IDSYS.OEKFAKTURA" & _
                    " INNER JOIN (SELECT * FROM IDSYS.OEKPOSTER WHERE Sumbelop=1) pst ON pst.FakturaNR = IDSYS.OEKFAKTURA.FakturaNr" & _
                    " INNER JOIN (SELECT Signature, MIN(SysUserID) AS SysUserID FROM IDSYS.SYSUSER GROUP BY Signature) MinUserID ON MinUserID.Signature = IDSYS.OEKFAKTURA.Signatur" & _
                    " INNER JOIN IDSYS.OEKFAKTLINJE ON IDSYS.OEKFAKTLINJE.FakturaID = IDSYS.OEKFAKTURA.ID" & _
                    " LEFT OUTER JOIN IDSYS.JOUKART ON IDSYS.JOUKART.JouKartID = IDSYS.OEKFAKTURA.JourKartId" & _
                    " WHERE (IDSYS.JOUKART.RegKontaktID=" & mPasID & ") AND (IDSYS.OEKFAKTLINJE.Varenr='109')" & _
                    " ORDER BY IDSYS.OEKFAKTURA.OrdreDato DESC"

        Dim xrs As System.Data.OleDb.OleDbDataReader

        Try
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
            Dim cmd As New System.Data.OleDb.OleDbCommand(SQLsetn, oConnOleDb)
            xrs = cmd.ExecuteReader
        Catch ex As Exception
            Exit Function
        End Try

        Dim wInfDoc As Date = Nothing

        ' The query is ordered newest first, so the first row with a non-null date is the latest
        ' one.
        Do While xrs.Read
            If Not IsDBNull(xrs("xDate")) Then
                wInfDoc = xrs("xDate")
                Exit Do
            End If
        Loop

        xrs.Close()
        If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()

        Return wInfDoc


    End Function


    ''' <summary>
    ''' Returns the newest `DATO` from `TBL00008` for rows joined to a `TBL00041` entry with
    ''' `TAKSTID` '109' for `mPasID`. It returns the default `Date` when there is no such row or the
    ''' connection or query fails, and shows the error only when not automatically triggered.
    ''' </summary>
    Public Function HentWinmedTakst() As Date

        Dim rs As System.Data.OleDb.OleDbDataReader

        Dim wPath As String = JournalOmr + "\Data"
        Dim ptOleDB As New System.Data.OleDb.OleDbConnection
        Dim pString As String

        SQLsetn = "SELECT b.PASIENTID as PatientID, b.DATO as xDate " & _
                  "FROM TBL00041 a INNER JOIN TBL00008 b ON a.REGNRESDNT=b.REGNKORTID " & _
                  "Where (b.PASIENTID=" & mPasID & ") AND (a.TAKSTID='109') ORDER BY b.Dato DESC;"


        Try
            pString = "Provider=VFPOLEDB.1;Data Source=" & wPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
            ptOleDB = New System.Data.OleDb.OleDbConnection(pString)

            If ptOleDB.State = ConnectionState.Closed Then ptOleDB.Open()
            Dim cmd As New System.Data.OleDb.OleDbCommand(SQLsetn, ptOleDB)
            rs = cmd.ExecuteReader
        Catch ex As Exception
            If Not AutoTrigget Then MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Function
        End Try

        Dim wWinMed As Date = Nothing

        Do While rs.Read()
            If Not IsDBNull(rs("xDate")) Then
                wWinMed = rs("xDate")
                Exit Do
            End If
        Loop

        rs.Close()
        If ptOleDB.State = ConnectionState.Open Then ptOleDB.Close()


        HentWinmedTakst = wWinMed

    End Function

    ''' <summary>
    ''' Reads the newest fee-109 date from an InterBase database at `InterBaseAdr`, counting only
    ''' registrations whose `MAKULERT` is 'N'. Returns the default `Date` on failure or no match.
    ''' </summary>
    Public Function HentSystemXTakst() As Date

        Dim rs As System.Data.OleDb.OleDbDataReader

        Dim wPath As String = JournalOmr + "\Data"
        Dim ptOleDB As New System.Data.OleDb.OleDbConnection
        Dim pString As String

        SQLsetn = "SELECT r.ID as PatientID, r.DATO as xDate, r.KL AS xHour, r.KL AS xMinute, " & _
                 " r.INIT as CareProviderID, r.INIT AS Signature, t.EGAND + t.TILLEGG + t.FORBRUK as ProductPrice, t.TAKSTNR as ProductCode, '' as ContactID " & _
                 "FROM REGNTAXT t JOIN REGNKORT r ON t.RKORTNR=r.RKORTNR " & _
                 "Where (r.ID=" & mPasID & ") AND (t.TAKSTNR='109') and (r.MAKULERT='N') ORDER BY r.DATO DESC"



        Try
            pString = "Provider=Lcpi.IBPROVIDER;Password=<READIT_PASSWORD>;User ID=READIT;Data Source=" & InterBaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
            ptOleDB = New System.Data.OleDb.OleDbConnection(pString)

            If ptOleDB.State = ConnectionState.Closed Then ptOleDB.Open()
            Dim cmd As New System.Data.OleDb.OleDbCommand(SQLsetn, ptOleDB)
            rs = cmd.ExecuteReader
        Catch ex As Exception
            ' If the first login fails, a second user is tried. If both fail, the message shows
            ' the first exception, not the second.
            Try
                pString = "Provider=Lcpi.IBPROVIDER;Password=<DBREAD_PASSWORD>;User ID=DBREAD;Data Source=" & InterBaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                ptOleDB = New System.Data.OleDb.OleDbConnection(pString)

                If ptOleDB.State = ConnectionState.Closed Then ptOleDB.Open()
                Dim cmd As New System.Data.OleDb.OleDbCommand(SQLsetn, ptOleDB)
                rs = cmd.ExecuteReader
            Catch ex2 As Exception
                If Not AutoTrigget Then MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                Exit Function
            End Try
        End Try


        Dim wTakstDato As Date = Nothing

        Do While rs.Read()

            If Not IsDBNull(rs("xDate")) Then
                wTakstDato = rs("xDate")
                Exit Do
            End If
        Loop

        rs.Close()
        If ptOleDB.State = ConnectionState.Open Then ptOleDB.Close()


        HentSystemXTakst = wTakstDato

    End Function


    ''' <summary>
    ''' Fills a `DataTable` named "Takst" over the shared `ODBCVisionConn` and takes the first
    ''' non-null `CONT_TS`, which is the newest because of the descending sort. It closes the
    ''' connection in `Finally` even on failure, and shows errors without checking `AutoTrigget`.
    ''' </summary>
    Public Function HentVisionTakst() As Date

        SQLsetn = "SELECT r.PB_ID, c.PAT_ID as PatientID, c.CONT_TS as xDate, t.RUS_RATE as ProductCode " & _
                  "FROM PATIENT_BILL r, CONTACT c, RATE_USAGE t, SHARE_USAGE t1 " & _
                  "WHERE t.RUS_RATE='109' AND c.PAT_ID=" & mPasID & " ORDER BY c.CONT_TS DESC"

        Dim xDA As New System.Data.Odbc.OdbcDataAdapter(SQLsetn, ODBCVisionConn)
        Dim xCB As New System.Data.Odbc.OdbcCommandBuilder(xDA)
        Dim xds As New System.Data.DataSet
        Dim xDT As New System.Data.DataTable

        Dim xResNoOfRecs As Integer

        Try
            Dim xcTable As String = "Takst"
            xResNoOfRecs = xDA.Fill(xds, xcTable)
            xDT = xds.Tables(xcTable)


        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Function
        Finally
            If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
        End Try

        Dim xRow As DataRow
        Dim wTakstDato As Date = Nothing

        For Each xRow In xDT.Rows
            If Not IsDBNull(xRow("xDate")) Then
                wTakstDato = xRow("xDate")
                Exit For
            End If
        Next


        HentVisionTakst = wTakstDato

    End Function

    ''' <summary>
    ''' Returns the newest `ContactDate` of an order with product code '109' for `mPasID`, using the
    ''' shared `oConnOleDb`, which it closes afterwards. Errors always show a message box and return
    ''' the default `Date`.
    ''' </summary>
    Public Function HentW3Takst() As Date

        SQLsetn = "SELECT b.PatientID, b.ContactDate as xDate, '' as xHour, '' as xMinute, c.initials as CareProviderID, c.initials as [Signature], s.TotalSum as ProductPrice, a.code as ProductCode, a.NumOrdered, '' as ContactID " &
            "FROM NAVBillDetail b INNER JOIN NumOrderedPrProudctPrOrder a ON a.OrderId = b.OrderId INNER JOIN SumSaleAccountPrOrder s ON s.OrderId = b.OrderId INNER JOIN UserPosition c ON b.responsiblePositionId=c.positionId " &
            "Where (b.PatientID=" & mPasID & ") AND (a.code='109') ORDER BY b.ContactDate DESC"


        Dim xrs As System.Data.OleDb.OleDbDataReader

        Try
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
            Dim cmd As New System.Data.OleDb.OleDbCommand(SQLsetn, oConnOleDb)
            xrs = cmd.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Function
        End Try

        Dim wWin3 As Date = Nothing

        ' Rows come newest first, so the first non-null `xDate` is the result and the loop stops
        ' there.
        Do While xrs.Read()
            If Not IsDBNull(xrs("xDate")) Then
                wWin3 = xrs("xDate")
                Exit Do
            End If
        Loop

        xrs.Close()
        If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()


        HentW3Takst = wWin3

    End Function

End Module
