' Collects report data from tables read through the Visual FoxPro OLE DB provider, mostly by
' writing module-level variables rather than returning values. WMHentDiabetesDiagnose1Aar finds
' the patients with a diagnosis matching strDiagBet in the period. It fills parallel arrays
' indexed by patient, calling WMHentKartotekInfo for each one and reading the globals that call
' sets. WMHentKontorInfo builds the office address line. WMHentLabInfo_SB sends lab results either
' into an XML StringBuilder or into LabSamling. WMHentBTVekt puts the latest blood pressure,
' height and weight for the global XPasID into recRapp.
Imports System.Data.OleDb
Imports System.Text
Imports RaltaZa
Imports ObdaNo.modDiabRapp

Partial Module modFellesRappInnsend

    ''' <summary>
    ''' Fills DPasid with the patients found in TBL00004 and sets DAntPas. It then fills DFDato,
    ''' DKjonn, DFastLege and DSkjema at the same index for each patient, and finally turns doctor
    ''' signs into numbers.
    ''' </summary>
    Public Sub WMHentDiabetesDiagnose1Aar()

        dictHPRcreate(Enumerations.EPRtypes.Winmed2)

        ' GROUP BY returns each patient once, however many matching diagnosis rows they have. The
        ' filter and both date bounds are spliced into the SQL text as already formatted strings.
        SQLsetn = "SELECT PASIENTID FROM TBL00004 WHERE " & strDiagBet & " AND (DATO >= " & ByggFraDato & ") AND (DATO <= " & ByggTilDato & ") GROUP BY PASIENTID ;"

        Dim re1 As OleDbDataReader
        Const strOleProtocoll As String = "Provider=VFPOLEDB.1;Data Source="
        Dim strOLConnetionStr As String
        Dim DbOleConnection As OleDbConnection

        Try
            ' Read mode with Share Deny None opens the data files for reading without locking them
            ' against other users.
            strOLConnetionStr = strOleProtocoll & strDataPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
            DbOleConnection = New OleDbConnection(strOLConnetionStr)
            If DbOleConnection.State = ConnectionState.Closed Then
                DbOleConnection.Open()
            End If
            Dim DbOleCommand As New OleDbCommand

            DbOleCommand = New OleDbCommand(SQLsetn, DbOleConnection)
            re1 = DbOleCommand.ExecuteReader()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK: FinnesSign")
            Application.ExitThread()
        End Try

        Dim i, t As Integer
        i = 0 : DAntPas = 0

        Dim str1, ProsessertSign As String

        If Not IsDBNull(re1) Then

            While re1.Read()
                XPasID = SjkNum(re1("PASIENTID"))
                ' IDs that SjkNum returns as zero or negative are skipped, so i counts only the
                ' patients that are kept.
                If XPasID > 0 Then
                    DPasid(i) = XPasID
                    i = i + 1
                    ' The array grows before it fills up: once fewer than five slots are left past
                    ' i, it is extended to i + 100. For example, with an upper bound of 104 and i
                    ' reaching 100, 104 - 100 = 4 triggers ReDim Preserve to 200.
                    If UBound(DPasid) - i < 5 Then ReDim Preserve DPasid(i + 100)
                End If

            End While

        End If
        re1.Close()
        re1 = Nothing

        If DbOleConnection.State = ConnectionState.Open Then DbOleConnection.Close()

        Application.DoEvents()
        DAntPas = i

        ' The per-patient arrays are resized only when more than 100 patients were found. ReDim
        ' without Preserve also clears them, which does no harm because the loop below writes
        ' every slot up to DAntPas - 1.
        If i > 100 Then
            ReDim DFDato(i), DKjonn(i), DFastLege(i), DSkjema(i), DPasIDstr(i)
        End If
        i = 0

        While i < DAntPas
            ' When no register row is found, WMHentKartotekInfo leaves the previous patient's
            ' globals in place. That is why the 2050-01-01 no-date value, a blank sex and a blank
            ' sign are forced here.
            WMHentKartotekInfo(DPasid(i))
            If Not blnFantPas Then XFDato = #1/1/2050# : XKjonn = " " : XSign = " " : blnListePas = False
            DFDato(i) = " "
            If Not IsDBNull(XFDato) Then
                If Not XFDato = #1/1/2050# Then
                    ' The date is formatted like "1956-03". With no birth date the slot stays " ".
                    DFDato(i) = XFDato.ToString("yyyy-MM")
                End If
            End If

            ' Maps the M/K letters set by WMHentKartotekInfo back to the codes 1 and 2; any other
            ' value stays a blank.
            If XKjonn = "M" Then XKjonn = "1"
            If XKjonn = "K" Then XKjonn = "2"
            DKjonn(i) = XKjonn
            ' "0" means no regular doctor. A sign is kept only when it is non-blank and ERRTVFAST
            ' marked the patient as on the doctor's list.
            DFastLege(i) = "0"
            If Trim(XSign) <> "" And blnListePas Then DFastLege(i) = XSign
            DSkjema(i) = "false"

            i = i + 1
        End While

        i = 0

        ' Looks up each distinct non-numeric sign once. The inner loop starts at i, so it rewrites
        ' the current slot and every later slot holding the same sign, compared trimmed and
        ' case-insensitively. If the result is numeric, those slots are skipped on later passes.
        ' The "0" entries are numeric and never looked up.
        While i < DAntPas
            ProsessertSign = DFastLege(i)
            If Not IsNumeric(ProsessertSign) Then
                str1 = GetHPRfromSign(ProsessertSign)
                t = i
                While t < DAntPas
                    If DFastLege(t).ToUpper.Trim = ProsessertSign.ToUpper.Trim Then DFastLege(t) = str1
                    t = t + 1
                End While
            End If

            i = i + 1
        End While

    End Sub

    ''' <summary>
    ''' Loads one patient's TBL00015 row into globals: sign, list flag, initials, name, birth date,
    ''' age in months, personal number and sex. blnFantPas tells the caller whether any row was
    ''' read; the other globals are not touched when none was.
    ''' </summary>
    Public Sub WMHentKartotekInfo(ByRef IPasID As Integer)

        SQLsetn = "select ETTERNAVN, FORNAVN, FDATO, PERSNR,  KJØNN, FASTLEGE, ERRTVFAST from TBL00015 where ID = " & IPasID & " ; "

        Dim re1 As OleDbDataReader
        Const strOleProtocoll As String = "Provider=VFPOLEDB.1;Data Source="
        Dim strOLConnetionStr As String
        Dim DbOleConnection As OleDbConnection

        Try
            strOLConnetionStr = strOleProtocoll & strDataPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
            DbOleConnection = New OleDbConnection(strOLConnetionStr)
            If DbOleConnection.State = ConnectionState.Closed Then
                DbOleConnection.Open()
            End If
            Dim DbOleCommand As New OleDbCommand

            DbOleCommand = New OleDbCommand(SQLsetn, DbOleConnection)
            re1 = DbOleCommand.ExecuteReader()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK: Kartotek")
            Application.ExitThread()
        End Try

        blnFantPas = False

        While re1.Read()
            blnFantPas = True
            ' An empty FASTLEGE becomes a single space, so callers' Trim checks see no doctor.
            XSign = Trim$(SjkTxt(re1("FASTLEGE")))
            If XSign = "" Then XSign = " "
            blnListePas = SjkBool(re1("ERRTVFAST"))
            XNavn = Trim$(SjkTxt(re1("FORNAVN")))

            ' Initials are FinnInit of the first name followed by FinnInit of the surname, set to
            ' a single space when both names are blank.
            XPasInit = ""
            If Len(XNavn) > 0 Then XPasInit = FinnInit(XNavn)

            XNavn = Trim$(SjkTxt(re1("ETTERNAVN")))
            If Len(XNavn) > 0 Then XPasInit = XPasInit & FinnInit(XNavn)
            If Len(XPasInit) = 0 Then XPasInit = " "

            ' The name is built as "Surname, First name" and cut to 40 characters. The comma is
            ' added only when a surname exists.
            XNavn = Trim$(SjkTxt(re1("ETTERNAVN")))
            If Len(XNavn) > 0 Then XNavn = XNavn & ", "
            XNavn = XNavn & Trim$(SjkTxt(re1("FORNAVN")))
            If Len(XNavn) > 40 Then XNavn = Left$(XNavn, 40)
            If Len(XNavn) = 0 Then XNavn = " "
            XFDato = SjkDato(re1("FDATO"))

            ' AldMnd counts whole months from birth to XEndrDato, or to XRegDato when XEndrDato
            ' holds 2050-01-01. A negative result gets 1200 added, so -300 becomes 900. It stays 0
            ' when the birth date is unknown.
            AldMnd = 0
            If Not XFDato = #1/1/2050# Then
                If Not XEndrDato = #1/1/2050# Then
                    AldMnd = HeleMaaneder(XFDato, XEndrDato)
                Else
                    AldMnd = HeleMaaneder(XFDato, XRegDato)
                End If
                If AldMnd < 0 Then AldMnd = AldMnd + 1200
            End If

            ' strFnr is the birth date as ddMMyy followed by the trimmed PERSNR. For example, a
            ' birth date of 7 March 1956 gives "070356" and then PERSNR. It stays empty without a
            ' birth date.
            strFnr = ""
            If Not XFDato = #1/1/2050# Then
                strFnr = XFDato.ToString("ddMMyy")
                strFnr = strFnr & Trim$(SjkTxt(re1("PERSNR")))
            End If
            ' KJØNN 1 becomes M and 2 becomes K; any other value leaves a blank.
            XKjonnNum = SjkNum(re1("KJØNN"))
            XKjonn = " "
            If XKjonnNum = 1 Then XKjonn = "M"
            If XKjonnNum = 2 Then XKjonn = "K"

        End While

        re1.Close()
        re1 = Nothing

        If DbOleConnection.State = ConnectionState.Open Then DbOleConnection.Close()

    End Sub

    ''' <summary>
    ''' Returns "name, address, postcode place". It returns " " when the TBL00063 row gives no name
    ''' and Lsenter.mem cannot be opened, jumping straight to TaUt.
    ''' </summary>
    Public Function WMHentKontorInfo() As String
        SkrivStatus("Overfører kontor-data")
        Dim returStr, Skrivnavn As String

        Dim filNr As Integer
        Dim linje As String
        Dim kontorA, kontorS, kontorN As String
        kontorA = "" : kontorS = "" : kontorN = ""

        Dim StartPos As Integer
        Dim Datasettfunnet As Boolean = False
        Dim Stedfunnet As Boolean = False
        Dim re3 As OleDbDataReader
        ' Only the first TBL00063 row is used, because the loop exits after one read. Any error in
        ' this block is swallowed, so the file fallback below still gets its chance.
        SQLsetn = "SELECT STEDNAVN, STEDADR, STEDPNR FROM TBL00063 ;"

        Const strOleProtocoll As String = "Provider=VFPOLEDB.1;Data Source="
        Dim strOLConnetionStr As String
        Dim DbOleConnection As OleDbConnection

        Try
            strOLConnetionStr = strOleProtocoll & strDataPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
            DbOleConnection = New OleDbConnection(strOLConnetionStr)
            If DbOleConnection.State = ConnectionState.Closed Then
                DbOleConnection.Open()
            End If
            Dim DbOleCommand As New OleDbCommand

            DbOleCommand = New OleDbCommand(SQLsetn, DbOleConnection)
            re3 = DbOleCommand.ExecuteReader()

            If Not IsDBNull(re3) Then
                While re3.Read
                    If Not IsDBNull(re3("STEDNAVN")) Then kontorA = re3("STEDNAVN")
                    If Not IsDBNull(re3("STEDADR")) Then kontorS = re3("STEDADR")
                    If Not IsDBNull(re3("STEDPNR")) Then kontorN = re3("STEDPNR")
                    Exit While
                End While
            End If
        Catch ex As Exception
        End Try

        Try
            re3.Close()
        Catch ex As Exception
        End Try
        re3 = Nothing
        If DbOleConnection.State = ConnectionState.Open Then DbOleConnection.Close()
        DbOleConnection = Nothing

        If kontorA.Length > 0 Then Stedfunnet = True


        ' Fallback path: Lsenter.mem is read from the JournalOmr folder, with "\Data" and every
        ' semicolon removed from the path.
        If Not Stedfunnet Then

            filNr = FreeFile()

            Try
                FileOpen(filNr, JournalOmr.Replace("\Data", "").Replace(";", "") & "\Lsenter.mem", OpenMode.Input, OpenAccess.Default, OpenShare.Shared)
                Datasettfunnet = True
            Catch ex As Exception
                returStr = " "
                GoTo TaUt
            End Try
            ' Each line is searched for the keywords, and the value starts 31 characters after the
            ' keyword's position. For a keyword at position 1 it is read from character 32: 25
            ' characters wide for name and address, 4 for the postcode. It is read only when the
            ' line is longer than that start point, and a later matching line overwrites an
            ' earlier value.
            Do While Not EOF(filNr)
                linje = LineInput(filNr)
                StartPos = 0
                If Not IsDBNull(linje) Then
                    If Len(linje) > 0 Then StartPos = InStr(1, linje, "STEDNAVN")
                End If

                If StartPos > 0 And Len(linje) > StartPos + 31 Then kontorA = Trim$(Mid$(linje, StartPos + 31, 25))

                ' Removes only the first apostrophe from kontorA, so "a'b'c" becomes "ab'c". This
                ' runs on every line, including when kontorA came from the database or an earlier
                ' line.
                StartPos = InStr(kontorA, "'", CompareMethod.Text)
                If StartPos > 0 Then kontorA = Left(kontorA, StartPos - 1) + Mid(kontorA, StartPos + 1)


                StartPos = 0
                If Not IsDBNull(linje) Then
                    If Len(linje) > 0 Then StartPos = InStr(1, linje, "STEDADR")
                End If
                If StartPos > 0 And Len(linje) > StartPos + 31 Then kontorS = Trim$(Mid$(linje, StartPos + 31, 25))
                StartPos = 0
                If Not IsDBNull(linje) Then
                    If Len(linje) > 0 Then StartPos = InStr(1, linje, "STEDPNR")
                End If
                If StartPos > 0 And Len(linje) > StartPos + 31 Then kontorN = Mid$(linje, StartPos + 31, 4)
            Loop

            FileClose(filNr)
        End If


        ' Builds "name, address, postcode " with a trailing space, so the place name from TBL00017
        ' can be appended directly.
        kontorA = kontorA & ", "
        kontorA = kontorA & kontorS & ", "
        kontorA = kontorA & kontorN & " "


        ' OLE DB binds the ? placeholder by position, so the parameter name used below plays no
        ' part in matching.
        SQLsetn = "SELECT POSTSTED FROM TBL00017 WHERE POSTNR = ? ;"

        Try
            strOLConnetionStr = strOleProtocoll & strDataPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
            DbOleConnection = New OleDbConnection(strOLConnetionStr)
            If DbOleConnection.State = ConnectionState.Closed Then
                DbOleConnection.Open()
            End If
            Dim DbOleCommand As New OleDbCommand

            DbOleCommand = New OleDbCommand(SQLsetn, DbOleConnection)
            DbOleCommand.Parameters.AddWithValue("@POSTNR", kontorN)
            re3 = DbOleCommand.ExecuteReader()
        Catch ex As Exception
            Application.ExitThread()
        End Try
        Try
            Skrivnavn = ""
            If Not IsDBNull(re3) Then
                ' If several rows match the postcode, the last POSTSTED read is kept.
                While re3.Read
                    If Not IsDBNull(re3("POSTSTED")) Then
                        Skrivnavn = re3("POSTSTED").ToString.Trim
                    End If
                End While
            End If
        Catch ex As Exception
            Application.ExitThread()
        End Try
        Try
            re3.Close()
        Catch ex As Exception
            Application.ExitThread()
        End Try
        re3 = Nothing
        If DbOleConnection.State = ConnectionState.Open Then DbOleConnection.Close()
        DbOleConnection = Nothing

        kontorA = kontorA & Trim$(Skrivnavn)
        returStr = kontorA
TaUt:
        Return returStr
    End Function

    ''' <summary>
    ''' Reads the patient's lab rows from TBL00023 and then the unsigned ones from TBL00076,
    ''' handling both the same way. Rows dated from DatoFraBygg to DatoTilBygg go to SB for
    ''' "Uttrekk" or to LabSamling for "Rapp"; any other KallesFra value passes nothing on. It
    ''' returns SB as last returned by PrintXMLLabFelt_SB.
    ''' </summary>
    Public Function WMHentLabInfo_SB(ByRef IPasID As Integer, ByVal KallesFra As String, SB As StringBuilder) As System.Text.StringBuilder
        SQLsetn = "select DATOSVAR, SIGNATUR, PRØVEID, SVAR, BENEVNING from TBL00023 where PASIENTID = " & IPasID & " order by SIGNATUR ; "

        Dim re4a, re4b As OleDbDataReader
        Const strOleProtocoll As String = "Provider=VFPOLEDB.1;Data Source="
        Dim strOLConnetionStr As String
        Dim DbOleConnection As OleDbConnection

        Try
            strOLConnetionStr = strOleProtocoll & strDataPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
            DbOleConnection = New OleDbConnection(strOLConnetionStr)
            If DbOleConnection.State = ConnectionState.Closed Then
                DbOleConnection.Open()
            End If
            Dim DbOleCommand As New OleDbCommand

            DbOleCommand = New OleDbCommand(SQLsetn, DbOleConnection)
            re4a = DbOleCommand.ExecuteReader()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK: FinnesSign")
            Application.ExitThread()
        End Try

        While re4a.Read()
            PDato = SjkDato(re4a("DatoSvar"))
            If PDato >= DatoFraBygg And PDato <= DatoTilBygg Then
                Xind = 0
                XProveSvar = ""
                XProveID = SjkNum(re4a("PRØVEID"))
                If XProveID > 0 Then
                    ' Wrapping the ID in commas lets it match only a whole entry in the
                    ' comma-separated lists, so ",12," is not found in ",112,".
                    XProveTxt = "," & XProveID & ","

                    ' Only slots 1, 3, 4, 6, 7, 10 and 13 are checked, lowest first. The first
                    ' list containing the ID sets Xind and ends the search.
                    Lind = 1
                    While Lind <= 13
                        If Lind = 1 Or Lind = 3 Or Lind = 4 Or Lind = 6 Or Lind = 7 Or Lind = 10 Or Lind = 13 Then
                            If InStr(1, LabID(Lind), XProveTxt, CompareMethod.Text) > 0 Then
                                Xind = Lind
                                XProveSvar = (SjkTxt(re4a("SVAR")))
                                Dim strSign As String = SjkTxt(re4a("SIGNATUR"))
                                Dim strAnalyse As String = AnalyseNavnSamling.HentAnalyseNavn(XProveID)
                                If KallesFra = "Uttrekk" Then SB = PrintXMLLabFelt_SB(Xind, XProveSvar, PDato, strSign, strAnalyse, SB)

                                If KallesFra = "Rapp" Then LabSamling.OppdaterLab(IPasID.ToString(), Xind, XProveSvar, PDato)
                                Exit While
                            End If
                        End If
                        Lind = Lind + 1
                    End While

                    ' An ID found in none of those lists is checked against strAlbumin. If it
                    ' matches, it goes to slot 5 with the unit appended to the answer, e.g. "12
                    ' mg/l".
                    If Xind = 0 Then
                        If InStr(1, strAlbumin, XProveTxt, CompareMethod.Text) > 0 Then
                            XProveSvar = (SjkTxt(re4a("SVAR"))) & " " & (SjkTxt(re4a("BENEVNING")))
                            Dim strSign As String = SjkTxt(re4a("SIGNATUR"))
                            Dim strAnalyse As String = AnalyseNavnSamling.HentAnalyseNavn(XProveID)
                            If KallesFra = "Uttrekk" Then SB = PrintXMLLabFelt_SB(5, XProveSvar, PDato, strSign, strAnalyse, SB)
                            If KallesFra = "Rapp" Then LabSamling.OppdaterLab(IPasID.ToString(), 5, XProveSvar, PDato)
                        End If
                    End If
                End If
            End If

        End While

        re4a.Close()
        re4a = Nothing
        If DbOleConnection.State = ConnectionState.Open Then DbOleConnection.Close()

        ' The second pass takes TBL00076 rows not yet signed. A test present in both tables is
        ' passed on once from each pass.
        SQLsetn = "select DATOSVAR, SIGNATUR, PRØVEID, SVAR, BENEVNING from TBL00076 where PASIENTID = " & IPasID & " AND NOT SIGNERT order by SIGNATUR ; "

        Try
            strOLConnetionStr = strOleProtocoll & strDataPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
            DbOleConnection = New OleDbConnection(strOLConnetionStr)
            If DbOleConnection.State = ConnectionState.Closed Then
                DbOleConnection.Open()
            End If
            Dim DbOleCommand As New OleDbCommand

            DbOleCommand = New OleDbCommand(SQLsetn, DbOleConnection)
            re4b = DbOleCommand.ExecuteReader()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK: FinnesSign")
            Application.ExitThread()
        End Try

        While re4b.Read()
            PDato = SjkDato(re4b("DatoSvar"))
            If PDato >= DatoFraBygg And PDato <= DatoTilBygg Then
                Xind = 0
                XProveSvar = ""
                XProveID = SjkNum(re4b("PRØVEID"))
                If XProveID > 0 Then
                    XProveTxt = "," & XProveID & ","

                    Lind = 1
                    While Lind <= 13
                        If Lind = 1 Or Lind = 3 Or Lind = 4 Or Lind = 6 Or Lind = 7 Or Lind = 10 Or Lind = 13 Then
                            If InStr(1, LabID(Lind), XProveTxt, CompareMethod.Text) > 0 Then
                                Xind = Lind
                                XProveSvar = (SjkTxt(re4b("SVAR")))
                                Dim strSign As String = SjkTxt(re4b("SIGNATUR"))
                                Dim strAnalyse As String = AnalyseNavnSamling.HentAnalyseNavn(XProveID)

                                If KallesFra = "Uttrekk" Then SB = PrintXMLLabFelt_SB(Xind, XProveSvar, PDato, strSign, strAnalyse, SB)
                                If KallesFra = "Rapp" Then LabSamling.OppdaterLab(IPasID.ToString(), Xind, XProveSvar, PDato)
                                Exit While
                            End If
                        End If
                        Lind = Lind + 1
                    End While

                    If Xind = 0 Then
                        If InStr(1, strAlbumin, XProveTxt, CompareMethod.Text) > 0 Then
                            XProveSvar = (SjkTxt(re4b("SVAR"))) & " " & (SjkTxt(re4b("BENEVNING")))
                            Dim strSign As String = SjkTxt(re4b("SIGNATUR"))
                            Dim strAnalyse As String = AnalyseNavnSamling.HentAnalyseNavn(XProveID)
                            If KallesFra = "Uttrekk" Then SB = PrintXMLLabFelt_SB(5, XProveSvar, PDato, strSign, strAnalyse, SB)
                            If KallesFra = "Rapp" Then LabSamling.OppdaterLab(IPasID.ToString(), 5, XProveSvar, PDato)
                        End If
                    End If
                End If
            End If

        End While

        re4b.Close()
        re4b = Nothing

        If DbOleConnection.State = ConnectionState.Open Then DbOleConnection.Close()

        Return SB
    End Function

    ''' <summary>
    ''' Dates start at GmlDato, so the first dated row carrying a usable value is accepted. Each
    ''' result stays 0 when no qualifying row exists.
    ''' </summary>
    Public Sub WMHentBTVekt()
        Dim XSystol, XDiastol As Integer
        Dim YSystol, YDiastol As Integer
        YSystol = 0 : YDiastol = 0


        XHoyde = 0
        XVekt = 0
        Dim XHoydenow As Single
        Dim XVektnow As Single

        Dim XBTDato As Date = GmlDato
        Dim XHoydeDato As Date = GmlDato
        Dim XVektDato As Date = GmlDato

        SQLsetn = "select PRØVEDATO, HØYDE, VEKT, SYSTOLISK, DIASTOLISK from TBL00060 where PASIENTID = " & XPasID & " ; "

        Dim re2 As OleDbDataReader
        Const strOleProtocoll As String = "Provider=VFPOLEDB.1;Data Source="
        Dim strOLConnetionStr As String
        Dim DbOleConnection As OleDbConnection

        Try
            strOLConnetionStr = strOleProtocoll & strDataPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
            DbOleConnection = New OleDbConnection(strOLConnetionStr)
            If DbOleConnection.State = ConnectionState.Closed Then
                DbOleConnection.Open()
            End If
            Dim DbOleCommand As New OleDbCommand

            DbOleCommand = New OleDbCommand(SQLsetn, DbOleConnection)
            re2 = DbOleCommand.ExecuteReader()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK: FinnesSign")
            Application.ExitThread()
        End Try

        While re2.Read()
            PDato = SjkDato(re2("PRØVEDATO"))

            ' Height comes from the newest row with a height above 0.1, whatever its date. Blood
            ' pressure and weight use only rows from DatoFraBygg onward, with no upper date limit.
            ' The strict > keeps the first row read when dates tie.
            If Not PDato = #1/1/2050# Then
                If PDato > XHoydeDato Then
                    XHoydenow = SjkNum(re2("HØYDE"))
                    If XHoydenow > 0.1 Then
                        XHoyde = XHoydenow
                        XHoydeDato = PDato
                    End If
                End If

                If PDato >= DatoFraBygg Then

                    If PDato > XBTDato Then
                        ' A row counts for blood pressure only if its systolic value is positive.
                        ' The diastolic value is copied from the same row even when it is zero.
                        XSystol = SjkNum(re2("SYSTOLISK"))
                        If XSystol > 0 Then
                            YSystol = XSystol
                            YDiastol = SjkNum(re2("DIASTOLISK"))
                            XBTDato = PDato
                        End If
                    End If

                    If PDato > XVektDato Then
                        XVektnow = SjkNum(re2("VEKT"))
                        If XVektnow > 0.1 Then
                            XVekt = XVektnow
                            XVektDato = PDato
                        End If
                    End If
                End If
            End If

        End While
        ' Height is divided by ten until it is at most 2.5, so 1780 becomes 178, then 17.8, then
        ' 1.78. Weight above 300 is divided by 1000, so 75000 becomes 75.
        While XHoyde > 2.5
            XHoyde = XHoyde / 10
        End While

        If XVekt > 300 Then XVekt = XVekt / 1000

        re2.Close()
        re2 = Nothing

        If DbOleConnection.State = ConnectionState.Open Then DbOleConnection.Close()

        recRapp.Fields("KtrSystBT").Value = YSystol
        recRapp.Fields("KtrDiasBT").Value = YDiastol

        recRapp.Fields("LabHoyde").Value = XHoyde
        recRapp.Fields("LabVekt").Value = XVekt


    End Sub


End Module
