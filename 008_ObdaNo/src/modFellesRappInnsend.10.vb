' Collects patient data for a joint submission from an ODBC database and keeps it in module-level
' variables and arrays. PVHentDiabetesDiagnose1Aar gathers the patients with a matching diagnosis
' in the date window and calls PVHentKartotekInfo once per patient; that routine passes its
' results back only through shared globals such as XFDato, XKjonn, XKartUserID and blnListePas,
' which the caller reads right after each call. PVHentLabInfo_SB classifies lab results using
' LabID and the strAlbumin list and analysis names that PVFinnAlbumin builds. Each query fills a
' DataSet through an adapter, and the connection is closed in a Finally block. SX_BrukerNR instead
' reads user codes through OleDb.
Option Strict Off
Option Explicit On

Imports ObdaNo.clsDiabetesGenerelt
Imports System.Data.Odbc
Imports RaltaZa.Enumerations

Partial Module modFellesRappInnsend

    'Disse brukes samlet for innsending


    Public Sub PVHentDiabetesDiagnose1Aar()

        Call dictHPRcreate(RaltaZa.Enumerations.EPRtypes.Vision)

        ' GROUP BY PAT_ID yields one row per patient however many matching contacts there are.
        ' ByggFraDato and ByggTilDato are pasted straight into TO_DATE, so they must already be
        ' quoted DD-MM-YYYY literals.
        SQLsetn = "SELECT PAT_ID FROM CONTACT C, DIAGCONT DC, DIAGNOSIS D WHERE " & strDiagBetPV & _
                     " AND (DCONT_TS >= TO_DATE(" & ByggFraDato & ", 'DD-MM-YYYY')) AND (DCONT_TS <= TO_DATE(" & ByggTilDato & ", 'DD-MM-YYYY'))" & _
                       " AND (D.DIAG_ID = DC.DIAG_ID) AND (C.CONTACT_ID = DC.CONTACT_ID) GROUP BY PAT_ID "

        'Ut kommer pasientid
        If ODBCVisionConn.State = ConnectionState.Closed Then ODBCVisionConn.Open()

        Dim Cmd As New OdbcDataAdapter(SQLsetn, ODBCVisionConn)
        Dim CB As New OdbcCommandBuilder(Cmd)

        Dim VisionDS As New DataSet
        Dim VisionDT As New DataTable

        Try
            Dim Ant As Integer
            Dim NTNavn As String = "Pat_med_diagnose"
            Ant = Cmd.Fill(VisionDS, NTNavn)
            VisionDT = VisionDS.Tables(NTNavn)

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Feil i PV_HentDiabetesDiagnose1Aar")
            Exit Sub
        Finally
            ' Exit Sub in the Catch still runs this Finally, so the connection is closed on both
            ' success and failure.
            If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
        End Try

        Dim ind1 As Integer
        ind1 = 0
        DAntPas = 0

        ' DPasid must already be allocated, because UBound is read on it. It grows by 100 whenever
        ' fewer than 5 free slots remain: with UBound 104, reaching ind1 = 100 leaves 4 slots, so
        ' it is resized to 200 with contents kept.
        For Each rad As DataRow In VisionDT.Rows
            XPasID = SjkNum(rad("PAT_ID"))
            ' IDs of zero or below are skipped, so DAntPas counts only positive IDs.
            If XPasID > 0 Then
                DPasid(ind1) = XPasID
                ind1 += 1
                If (UBound(DPasid) - ind1) < 5 Then ReDim Preserve DPasid(ind1 + 100)
            End If
        Next

        Application.DoEvents()

        DAntPas = ind1

        ' With 100 or fewer patients the existing arrays are reused, so they must already hold at
        ' least DAntPas elements. ReDim without Preserve clears any earlier values.
        If ind1 > 100 Then
            ReDim DFDato(ind1)
            ReDim DKjonn(ind1)
            ReDim DFastLege(ind1)
            ReDim DSkjema(ind1)
            ReDim DPasIDstr(ind1)
        End If

        ind1 = 0

        Do While ind1 < DAntPas
            ' The results come back only through globals. If a query inside fails, the routine
            ' returns early and these globals keep their values from the previous patient.
            Call PVHentKartotekInfo(DPasid(ind1))


            If IsDBNull(XFDato) = False Then
                ' 1/1/2050 is treated as "no date", and DFDato then keeps its existing value. A
                ' birth date of 31 Mar 1950 is stored as "1950-03".
                If XFDato <> #1/1/2050# Then DFDato(ind1) = XFDato.ToString("yyyy-MM")
            End If
            ' PVHentKartotekInfo has already turned F into K. M becomes code 1, K or F become code
            ' 2, and any other value is stored unchanged.
            If XKjonn = "M" Then XKjonn = "1"
            If XKjonn = "K" Or XKjonn = "F" Then XKjonn = "2"
            DKjonn(ind1) = XKjonn

            DFastLege(ind1) = "0"
            ' XKartUserID is "" when USER_ID was not numeric, and "" differs from "0", so
            ' DFastLege can hold "". Patients without the mark checked by blnListePas always get
            ' "0".
            If XKartUserID <> "0" Then DFastLege(ind1) = XKartUserID
            If blnListePas = False Then DFastLege(ind1) = "0"
            DSkjema(ind1) = "false"

            ind1 = ind1 + 1

        Loop

        ind1 = 0

        ' A second pass replaces user IDs in DFastLege with the value GetHPRfromSign returns for
        ' that user's initials. This runs only when PVHentSign gives a non-numeric result, so its
        ' "0" for a missing user leaves the entry unchanged.
        Do While ind1 < DAntPas

            XKartUserID = DFastLege(ind1)
            Dim vSign = PVHentSign(XKartUserID).Trim
            If Not IsNumeric(vSign) Then
                Dim vHpr = GetHPRfromSign(vSign)
                'Gå gjennom ALLE oppslag på leger, og endre her
                Dim indb As Integer = ind1
                ' Every later entry with the same ID is replaced in one sweep, compared trimmed
                ' and case-insensitively. Entries before ind1 were already handled on earlier
                ' passes.
                Do While indb < DAntPas
                    If DFastLege(indb).ToUpper.Trim = XKartUserID.ToUpper.Trim Then
                        DFastLege(indb) = vHpr
                    End If
                    indb = indb + 1
                Loop
            End If

            ind1 = ind1 + 1

        Loop

    End Sub

    ' En pasient er valgt.  Denne rutinen hale relevante data for kartoteket
    Public Sub PVHentKartotekInfo(ByRef IPasID As Integer)

        ' Any row for this patient with MARK_ID 7 sets blnListePas. Only whether a row exists
        ' matters, not its content.
        SQLsetn = "SELECT MARK_ID FROM PAT_MARK WHERE MARK_ID = 7 AND PAT_ID =" & IPasID & " "

        'Ut kommer fullstendig info omkring valgt pasient
        If ODBCVisionConn1.State = ConnectionState.Closed Then ODBCVisionConn1.Open()

        Dim Cmd As New OdbcDataAdapter(SQLsetn, ODBCVisionConn1)
        Dim CB As New OdbcCommandBuilder(Cmd)

        Dim VisionDS As New DataSet
        Dim VisionDT As New DataTable

        Try
            Dim Ant As Integer
            Dim NTNavn As String = "Listepas"
            Ant = Cmd.Fill(VisionDS, NTNavn)
            VisionDT = VisionDS.Tables(NTNavn)

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Feil i PVHentKartotekInfo")
            Exit Sub
        Finally
            If ODBCVisionConn1.State = ConnectionState.Open Then ODBCVisionConn1.Close()
        End Try

        blnListePas = False

        For Each rad As DataRow In VisionDT.Rows
            blnListePas = True
            Exit For
        Next


        ' The same connection is reused. It was closed in the Finally above, and the adapter's
        ' Fill opens it again itself.
        SQLsetn = "select PAT_DOB, PAT_LASTNAME, PAT_FIRSTNAME, PAT_SEX, PAT_PERSONAL_NO, USER_ID from PATIENT where PAT_ID = " & IPasID & " "

        'Ut kommer fullstendig info omkring valgt pasient
        Cmd = New OdbcDataAdapter(SQLsetn, ODBCVisionConn1)
        CB = New OdbcCommandBuilder(Cmd)

        VisionDS = New DataSet
        VisionDT = New DataTable

        Try
            Dim Ant As Integer
            Dim NTNavn As String = "Kartotek"
            Ant = Cmd.Fill(VisionDS, NTNavn)
            VisionDT = VisionDS.Tables(NTNavn)

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Feil i PVHentKartotekInfo")
            Exit Sub
        Finally
            If ODBCVisionConn1.State = ConnectionState.Open Then ODBCVisionConn1.Close()
        End Try

        ' When no PATIENT row is found, blnFantPas stays False and every X global keeps its value
        ' from the previous patient.
        blnFantPas = False

        For Each rad As DataRow In VisionDT.Rows

            blnFantPas = True

            ' Only a numeric USER_ID is kept. Any other value, including null, leaves XKartUserID
            ' as "".
            XKartUserID = ""
            If IsDBNull(rad("USER_ID")) = False Then
                If IsNumeric(rad("USER_ID")) Then
                    XKartUserID = rad("USER_ID")
                End If
            End If

            ' Initials come from FinnInit on the first name, then the last name. The result is " "
            ' when both names are empty.
            XNavn = Trim(SjkTxt(rad("PAT_FIRSTNAME")))
            XPasInit = ""
            If Len(XNavn) > 0 Then XPasInit = FinnInit(XNavn)
            XNavn = Trim(SjkTxt(rad("PAT_LASTNAME")))
            If Len(XNavn) > 0 Then XPasInit = XPasInit & FinnInit(XNavn)
            If Len(XPasInit) = 0 Then XPasInit = " "

            ' Builds "Last, First" and cuts it to 40 characters. The comma is added only when
            ' there is a last name, and an empty result becomes " ".
            XNavn = Trim(SjkTxt(rad("PAT_LASTNAME")))
            If Len(XNavn) > 0 Then XNavn = XNavn & ", "
            XNavn = XNavn & Trim(SjkTxt(rad("PAT_FIRSTNAME")))
            If Len(XNavn) > 40 Then XNavn = Left(XNavn, 40)
            If Len(XNavn) = 0 Then XNavn = " "

            XFDato = SjkDato(rad("PAT_DOB"))
            AldMnd = 0
            If XFDato <> #1/1/2050# Then
                If XEndrDato <> #1/1/2050# Then
                    ' Age is counted to XEndrDato, or to XRegDato when XEndrDato is 1/1/2050.
                    ' Whole months are counted, so 31 Mar 1950 to 1 Apr 2020 gives 840.
                    AldMnd = HeleMaaneder(XFDato, XEndrDato)
                Else
                    AldMnd = HeleMaaneder(XFDato, XRegDato)
                End If
                ' A negative month count is shifted by 1200, so -6 becomes 1194.
                If AldMnd < 0 Then AldMnd = AldMnd + 1200
            End If

            strFnr = ""
            If XFDato <> #1/1/2050# Then
                ' The birth date as ddMMyy followed by the trimmed PAT_PERSONAL_NO: 31 Mar 1950
                ' gives "310350" plus that suffix. The value stays "" when there is no date.
                strFnr = XFDato.ToString("ddMMyy")
                strFnr = strFnr & Trim(SjkTxt(rad("PAT_PERSONAL_NO")))
            End If

            XKjonn = " "
            ' F is stored as K, matching the K/F handling in PVHentDiabetesDiagnose1Aar.
            XKjonn = SjkTxt(rad("PAT_SEX"))
            If XKjonn = "F" Then XKjonn = "K"

        Next


    End Sub

    ''' <summary>
    ''' Returns the trimmed USER_INITIALS for a numeric user ID. Non-numeric input queries USER_ID
    ''' 0. The result is "0" when no row or empty initials come back, and also when the query fails.
    ''' </summary>
    Public Function PVHentSign(strUID As String) As String

        Dim UID As Integer = 0
        If Not IsDBNull(strUID) Then
            If IsNumeric(strUID) Then UID = CInt(strUID)
        End If

        strUID = strUID.Trim

        Dim auth As String = "select USER_INITIALS from SYS_USER where USER_ID = " & UID & " "

        If ODBCVisionConn1.State = ConnectionState.Closed Then ODBCVisionConn1.Open()

        Dim Cmd As New OdbcDataAdapter(auth, ODBCVisionConn1)
        Dim CB As New OdbcCommandBuilder(Cmd)

        Dim VisionDS As New DataSet
        Dim VisionDT As New DataTable

        Try
            Dim Ant As Integer
            Dim NTNavn As String = "HPRnr"
            Ant = Cmd.Fill(VisionDS, NTNavn)
            VisionDT = VisionDS.Tables(NTNavn)

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Feil i PVHentHPRnr")
            PVHentSign = "0"
            Exit Function
        Finally
            If ODBCVisionConn1.State = ConnectionState.Open Then ODBCVisionConn1.Close()
        End Try

        Dim hprnr As String = ""
        For Each Rad As DataRow In VisionDT.Rows
            hprnr = Trim(SjkTxt(Rad("USER_INITIALS")))
            Exit For
        Next

        If hprnr = "" Then hprnr = "0"

        PVHentSign = hprnr

    End Function

    ''' <summary>
    ''' Uses the global XPasID, so the caller must set it first. Each matching prescription row is
    ''' passed on to BrukMed.
    ''' </summary>
    Public Sub PVHentMedInfo()
        SQLsetn = "SELECT PAT_ID, ATC_CODE, M.DESCR MNAVN, PRES_POINT FROM PRESCRIPT P, MED_PACK MP, MED M WHERE PAT_ID = " & _
                        XPasID & " AND PRES_STAT = '-' AND PRES_ACTIVE = 1 AND PRES_TYPE = 0 AND P.PACK_ID = MP.PACK_ID AND MP.MED_ID = M.MED_ID "

        If ODBCVisionConn.State = ConnectionState.Closed Then ODBCVisionConn.Open()

        Dim Cmd As New OdbcDataAdapter(SQLsetn, ODBCVisionConn)
        Dim CB As New OdbcCommandBuilder(Cmd)

        Dim VisionDS As New DataSet
        Dim VisionDT As New DataTable

        Try
            Dim Ant As Integer
            Dim NTNavn As String = "MedInfo"
            Ant = Cmd.Fill(VisionDS, NTNavn)
            VisionDT = VisionDS.Tables(NTNavn)

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Feil i PVHentMedInfo")
            Exit Sub
        Finally
            If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
        End Try

        For Each rad As DataRow In VisionDT.Rows
            XFast1M = Trim(SjkTxt(rad("MNAVN")))
            kPos2 = 0
            ' Shortens the medication name to its first two words, so "Metformin Tablet 500 mg"
            ' becomes "Metformin Tablet". The kPos1 < Len check stops the second search from
            ' starting past the end. XFast1M stays a module-level value, and BrukMed gets only the
            ' ATC code and PRES_POINT.
            kPos1 = InStr(1, XFast1M, " ")
            If kPos1 > 0 And kPos1 < Len(XFast1M) Then kPos2 = InStr(kPos1 + 1, XFast1M, " ")
            If kPos2 > 0 Then XFast1M = Left(XFast1M, kPos2 - 1)
            XATCNr = SjkTxt(rad("ATC_CODE"))
            XRefPkt = SjkNum(rad("PRES_POINT"))
            BrukMed(XATCNr, XRefPkt)
        Next

    End Sub

    Public Sub PVFinnAlbumin()
        SQLsetn = "SELECT ANALYSIS_ID, max(NAME_LONG) MNavn FROM ANALYSIS GROUP BY ANALYSIS_ID "
        ' strAlbumin starts as "," and each ID is added followed by ",". A lookup of ",45," then
        ' matches only whole IDs: ",12,45," contains it, but ",145," does not.
        strAlbumin = ","
        Call AapneVisionODBC()

        'Ut kommer alle analyser
        If ODBCVisionConn.State = ConnectionState.Closed Then ODBCVisionConn.Open()

        Dim Cmd As New OdbcDataAdapter(SQLsetn, ODBCVisionConn)
        Dim CB As New OdbcCommandBuilder(Cmd)

        Dim VisionDS As New DataSet
        Dim VisionDT As New DataTable
        Dim strID As String
        Dim XNavn As String

        Try
            Dim Ant As Integer
            Dim NTNavn As String = "PVFinnAlbumin"
            Ant = Cmd.Fill(VisionDS, NTNavn)
            VisionDT = VisionDS.Tables(NTNavn)

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Feil i PVFinnAlbumin")
            Exit Sub
        Finally
            If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
        End Try

        For Each rad As DataRow In VisionDT.Rows
            XNavn = " "
            If IsDBNull(rad("ANALYSIS_ID")) = False Then
                If rad("ANALYSIS_ID") > 0 Then
                    strID = CStr(rad("ANALYSIS_ID"))
                    XNavn = " "
                    If IsDBNull(rad("MNAVN")) = False Then XNavn = UCase(Trim(rad("MNAVN")))
                    If XNavn = "" Then XNavn = " "
                    ' Each positive analysis ID is registered with its upper-cased, trimmed name.
                    ' PVHentLabInfo_SB reads these names back with HentAnalyseNavn.
                    AnalyseNavnSamling.OppdaterAnalyser(strID, XNavn)
                End If
            End If
            If SjekkAlbumin(XNavn) Then strAlbumin = strAlbumin & strID & ","
        Next
    End Sub

    Public Function PVHentKontorInfo() As String

        ' Always returns this fixed text.
        PVHentKontorInfo = "Navn på lktr ikke kjent (Vision)"

    End Function


    Public Function PVHentLabInfo_SB(ByRef IPasID As Integer, KallesFra As String, SB As Text.StringBuilder) As Text.StringBuilder

        ' The SQL limits results only by the start date. The end of the window is checked in code
        ' against DatoFraBygg and DatoTilBygg for each row.
        SQLsetn = "SELECT RESULT_ID, L.OWNER_ID LID, F_AA_LONG_TO_VARCHAR2(RESULT_ID) RES_TXT, C.PAT_ID PATID, ANALYSIS_ID, SPECIMEN_TAKEN_TS FROM " & _
                  "ANALYSIS_RESULT A, LAB_ORDER L, CONTACT C WHERE C.PAT_ID = " & IPasID & _
                  " AND SPECIMEN_TAKEN_TS >= TO_DATE(" & ByggFraDato & ", 'DD-MM-YYYY') " & _
                  " AND A.ORDER_ID = L.ORDER_ID  AND C.CONTACT_ID = L.CONTACT_ID ORDER BY L.OWNER_ID "

        'Ut kommer fullstendig info omkring valgt pasient
        If ODBCVisionConn1.State = ConnectionState.Closed Then ODBCVisionConn1.Open()

        Dim Cmd As New OdbcDataAdapter(SQLsetn, ODBCVisionConn1)
        Dim CB As New OdbcCommandBuilder(Cmd)

        Dim VisionDS As New DataSet
        Dim VisionDT As New DataTable

        Dim LIDNr As String
        Dim LID As Integer
        Dim XProveNavn As String


        Try
            Dim Ant As Integer
            Dim NTNavn As String = "PVLabInfo"
            Ant = Cmd.Fill(VisionDS, NTNavn)
            VisionDT = VisionDS.Tables(NTNavn)

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Feil i PVLabInfo")
            ' Returning here without setting the function value gives the caller Nothing, not the
            ' StringBuilder it passed in.
            Exit Function
        Finally
            If ODBCVisionConn1.State = ConnectionState.Open Then ODBCVisionConn1.Close()
        End Try

        For Each rad As DataRow In VisionDT.Rows
            'Vision
            'laboratorieprøvens dato og tid (yyyy:mm:dd hh:mm:ss)
            'Omregning til datevariabel
            PDato = SjkDato(rad("SPECIMEN_TAKEN_TS"))
            If PDato >= DatoFraBygg And PDato <= DatoTilBygg Then
                Xind = 0
                XProveSvar = ""
                XProveID = SjkNum(rad("ANALYSIS_ID"))
                If XProveID > 0 Then
                    XProveTxt = "," & XProveID & ","
                    Lind = 1
                    ' Only LabID slots 1, 3, 4, 6, 7, 10 and 13 are searched, in that order. The
                    ' first slot whose list contains ",ID," becomes Xind, and Exit Do stops the
                    ' search.
                    Do While Lind <= 13
                        If Lind = 1 Or Lind = 3 Or Lind = 4 Or Lind = 6 Or Lind = 7 Or Lind = 10 Or Lind = 13 Then
                            If InStr(1, LabID(Lind), XProveTxt, vbTextCompare) > 0 Then
                                'Copy/pasta fra den gamle InterBase rutinen
                                Xind = Lind
                                XProveSvar = SjkTxt(rad("RES_TXT"))
                                LID = SjkNum(rad("LID"))
                                LIDNr = CStr(LID)
                                XProveNavn = AnalyseNavnSamling.HentAnalyseNavn(CStr(XProveID))
                                ' "Uttrekk" appends an XML field to SB, and "Rapp" stores the
                                ' result in LabSamling. Any other KallesFra value processes the
                                ' row but records nothing.
                                If KallesFra = "Uttrekk" Then SB = PrintXMLLabFelt_SB(Xind, XProveSvar, PDato, LIDNr, XProveNavn, SB)
                                If KallesFra = "Rapp" Then LabSamling.OppdaterLab(IPasID.ToString, Xind, XProveSvar, PDato)

                                Exit Do
                            End If
                        End If
                        Lind = Lind + 1
                    Loop
                    ' An analysis that no slot matched is checked against strAlbumin and reported
                    ' with index 5. This depends on PVFinnAlbumin having run first.
                    If Xind = 0 Then
                        If InStr(1, strAlbumin, XProveTxt, vbTextCompare) <> 0 Then
                            'Albumin
                            XProveSvar = SjkTxt(rad("RES_TXT"))

                            LID = SjkNum(rad("LID"))
                            LIDNr = CStr(LID)
                            XProveNavn = AnalyseNavnSamling.HentAnalyseNavn(CStr(XProveID))
                            If KallesFra = "Uttrekk" Then SB = PrintXMLLabFelt_SB(5, XProveSvar, PDato, LIDNr, XProveNavn, SB)
                            If KallesFra = "Rapp" Then LabSamling.OppdaterLab(IPasID.ToString, 5, XProveSvar, PDato)

                        End If

                    End If
                End If
            End If
        Next

        PVHentLabInfo_SB = SB

    End Function

    ''' <summary>
    ''' Returns ",n,m," listing every USERID whose INIT equals IBrSign, or " " when none match.
    ''' </summary>
    Public Function SX_BrukerNR(ByVal IBrSign As String, Optional ByVal UtenDollar As Boolean = False) As String
        'IB returnerer textstreng av type ",kode,kode,"

        'Denne er like som i SQLServerRapp.  Finner brukerkoden basert på initialene.
        SQLsetn = "select USERID, INIT from BRUKERE"

        Dim IBkomm As OleDb.OleDbDataReader = Nothing
        Dim IBConnection As OleDb.OleDbConnection = Nothing
        Try
            ' Connects with a first user ID. Any failure while connecting or reading falls into
            ' the Catch, which retries with a second user ID.
            Dim ibtxt As String = "Provider=Lcpi.IBPROVIDER;Password=PASSWORD_PLACEHOLDER;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
            IBConnection = New OleDb.OleDbConnection(ibtxt)
            If IBConnection.State = ConnectionState.Closed Then IBConnection.Open()
            Dim IBkommD As New OleDb.OleDbCommand(SQLsetn, IBConnection)
            IBkomm = IBkommD.ExecuteReader()

        Catch ex As Exception
            If IBConnection IsNot Nothing Then IBConnection.Close()
            Try
                Dim ibtxt As String = "Provider=Lcpi.IBPROVIDER;Password=PASSWORD_PLACEHOLDER;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                IBConnection = New OleDb.OleDbConnection(ibtxt)
                If IBConnection.State = ConnectionState.Closed Then IBConnection.Open()
                Dim IBkommD As New OleDb.OleDbCommand(SQLsetn, IBConnection)
                IBkomm = IBkommD.ExecuteReader()

            Catch ex2 As Exception
                MsgBox(ex2.ToString, MsgBoxStyle.Critical, "SX_BrukerNR")
                ' When both attempts fail, the message is shown and the thread's message loop is
                ' ended.
                Application.ExitThread()
            End Try
        End Try

        Dim strKoder As String = ","
        If IBkomm IsNot Nothing Then
            Dim Nr As Integer
            Dim Init As String
            Do While IBkomm.Read()
                Try
                    Init = UCase(SjkTxt(IBkomm("INIT")))
                    Nr = 0
                    ' IBrSign is compared exactly to the upper-cased INIT, so it must be given in
                    ' upper case. With UtenDollar, INIT is compared with "$" removed and trimmed, as
                    ' SXHentDiagnose and HentPasNavnFdato do.
                    If If(UtenDollar, Init.Replace("$", "").Trim, Init) = IBrSign Then Nr = SjkNum(IBkomm("USERID"))
                    ' A USERID of 0 is never added. Several users with the same initials all
                    ' appear, for example ",3,17,".
                    If Nr <> 0 Then strKoder = strKoder & Nr & ","
                Catch
                    'Gjør ingenting.  Hopper bare over rader med uforståelige verdier i de aktuelle feltene.
                End Try
            Loop
        End If

        If strKoder = "," Then
            SX_BrukerNR = " "
        Else
            SX_BrukerNR = strKoder
        End If

        ' Only the connection is closed here. The reader is left as it is.
        If IBConnection.State = ConnectionState.Open Then IBConnection.Close()


    End Function

End Module
