' Loads one patient's medications from an InterBase database into shared module state and builds
' XML fragments for general fields, prescriptions and lab results. SXHentMedInfo reads each
' medication row, shortens its name and passes the ATC code and point value to BrukMed, which sets
' category flags and records up to 30 names with a priority. WMFinnAlbumin reads analysis names
' from a Visual FoxPro table, registers them and gathers albumin IDs into a comma-delimited
' string. The Print routines share last-patient and last-signer variables, so a pasient or labtest
' element is opened only when these change, after the previous one is closed; the last element
' opened is left open.
Imports System.Text

Partial Module modFellesRappInnsend

    ''' <summary>
    ''' Opens a connection and runs the query with one login; on any failure, the whole
    ''' open-and-query is retried with a second login. If that also fails, the error is shown and
    ''' the application thread exits.
    ''' </summary>
    Public Sub SXHentMedInfo()
        Dim MConn As OleDb.OleDbConnection
        Dim MDR As OleDb.OleDbDataReader
        Dim strConn As String

        ' Joins MEDFASTE to MEDLEXT on MEDLNUMB for the current patient. XPasID is concatenated
        ' without quotes, so it has to be numeric text. The loop below reads the columns MED,
        ' ATCCODE and PUNKT.
        SQLsetn = "select ID, MED, ATCCODE, PUNKT " & _
           "from MEDFASTE, MEDLEXT " & _
           "where ID = " & XPasID & " and MEDFASTE.MEDLNUMB = MEDLEXT.MEDLNUMB "
        Try
            strConn = "Provider=Lcpi.IBPROVIDER;Password=PASSWORD_PLACEHOLDER;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
            MConn = New OleDb.OleDbConnection(strConn)
            If MConn.State = ConnectionState.Closed Then
                MConn.Open()
            End If
            Dim MCmd As New OleDb.OleDbCommand(SQLsetn, MConn)
            MDR = MCmd.ExecuteReader
        Catch ex As Exception
            Try
                ' The second attempt repeats the same query with a different user, replacing the
                ' connection object from the first attempt.
                strConn = "Provider=Lcpi.IBPROVIDER;Password=PASSWORD_PLACEHOLDER;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                MConn = New OleDb.OleDbConnection(strConn)
                If MConn.State = ConnectionState.Closed Then
                    MConn.Open()
                End If
                Dim MCmd2 As New OleDb.OleDbCommand(SQLsetn, MConn)
                MDR = MCmd2.ExecuteReader
            Catch ex2 As Exception
                MsgBox(ex2.ToString, MsgBoxStyle.Critical, "SXHentMedInfo")
                ' Exit Sub follows ExitThread so that the read loop below never runs with MDR
                ' unassigned.
                Application.ExitThread()
                Exit Sub
            End Try
        End Try

        ' Each name is trimmed and then cut just before its second space, so only the first two
        ' words remain. For "abc def ghi", kPos1 is 4, kPos2 is 8 and Left(...,7) gives "abc def".
        ' A one-word name has kPos1 = 0 and is kept whole.
        Do While MDR.Read
            XFast1M = Trim(SjkTxt(MDR.Item("MED")))
            kPos2 = 0
            kPos1 = InStr(1, XFast1M, " ")
            If kPos1 > 0 And kPos1 < Len(XFast1M) Then
                kPos2 = InStr(kPos1 + 1, XFast1M, " ")
            End If
            If kPos2 > 0 Then
                XFast1M = Left(XFast1M, kPos2 - 1)
            End If
            XATCNr = SjkTxt(MDR.Item("ATCCODE"))
            XRefPkt = SjkNum(MDR.Item("PUNKT"))
            ' BrukMed takes the stored name from XFast1M and the point value from XRefPkt, both
            ' shared, so both must be set before this call, as they are just above.
            Call BrukMed(XATCNr, XRefPkt)
        Loop
        MDR.Close()
        MDR = Nothing

        If MConn.State = ConnectionState.Open Then
            MConn.Close()
        End If

    End Sub
    ''' <summary>
    ''' Classifies one medication by the first four characters of its ATC code. It sets category
    ''' flags and a priority in XMPrio, which starts at 7 and is lowered by specific codes. The
    ''' flags are only ever set to True here, so they accumulate across every row of a patient.
    ''' </summary>
    Public Sub BrukMed(ByVal IATC As String, ByVal IRefPkt As Integer)
        XMPrio = 7
        ' XATCNr is reset in shared state. IATC was passed ByVal, so it still holds the code used
        ' below.
        XATCNr = "0"
        ' The default of "0" means an empty code matches none of the prefix tests that follow.
        XATC14 = "0"
        If Len(IATC) > 0 Then
            XATC14 = Left(IATC, 4)
        End If

        If XATC14 = "C10A" Then
            blnDyslipidaemia = True
        End If

        ' Any of these five three-character prefixes sets blnMedP12. This test is independent of
        ' the priority rules.
        If Left(XATC14, 3) = "C02" Or Left(XATC14, 3) = "C03" Or Left(XATC14, 3) = "C07" _
            Or Left(XATC14, 3) = "C08" Or Left(XATC14, 3) = "C09" Then
            blnMedP12 = True
        End If

        If XATC14 = "A10A" Then
            blnInsulin = True
            XMPrio = 1
        End If

        ' For A10B, the fifth character selects one of three flags, and any other fifth character
        ' sets blnAndreDiabTabl. The priority becomes 2 in all these cases. A bare four-character
        ' "A10B" skips this block entirely.
        If XATC14 = "A10B" And Len(IATC) > 4 Then
            XATC5 = Mid(IATC, 5, 1)
            If XATC5 = "A" Then
                blnBiguan = True
            End If
            If XATC5 = "B" Then
                blnSU = True
            End If
            If XATC5 = "F" Then
                blnGlucosidase = True
            End If
            If XATC5 <> "A" And XATC5 <> "B" And XATC5 <> "F" Then
                blnAndreDiabTabl = True
            End If
            XMPrio = 2
        End If

        ' Only a fifth character of "C" changes the priority here, to 5. Other B01A codes keep the
        ' default of 7.
        If XATC14 = "B01A" And Len(IATC) > 4 Then
            XATC5 = Mid(IATC, 5, 1)
            If XATC5 = "C" Then
                XMPrio = 5
            End If
        End If

        If XATC14 = "N02B" And Len(IATC) > 4 Then
            XATC5 = Mid(IATC, 5, 1)
            If XATC5 = "A" Then
                XMPrio = 6
            End If
        End If

        ' The point value overrides the priority only when it is still above 4, meaning 5, 6 or
        ' the default 7. For example, a B01AC code with PUNKT 12 goes from 5 to 4. Priorities 1
        ' and 2 are never overridden.
        If XMPrio > 4 Then
            If XRefPkt = 5 Then
                XMPrio = 3
            End If
            If XRefPkt = 12 Then
                XMPrio = 4
            End If
        End If

        ' Entries are stored at indexes 1 to 30, because the counter is incremented before it is
        ' used. Rows with an empty name, or rows after the thirtieth, are not stored, but their
        ' flags are still set above. FastMAnt is not reset here.
        If Len(XFast1M) > 0 And FastMAnt < 30 Then
            FastMAnt = FastMAnt + 1
            FastMNavn(FastMAnt) = XFast1M
            FastMPrio(FastMAnt) = XMPrio

        End If

    End Sub

    ''' <summary>
    ''' Reads, through the Visual FoxPro OLE DB provider, the column selected by JSys and the
    ''' highest NAVN for each ID in Tbl00020. If the connection fails, the routine returns with
    ''' strAlbumin left as a single comma.
    ''' </summary>
    Sub WMFinnAlbumin()
        Dim MConn As OleDb.OleDbConnection
        Dim MDR As OleDb.OleDbDataReader
        Dim strNavn As String
        Dim strVerdi As String
        Dim strConn As String

        SQLsetn = "SELECT ID, max(NAVN) as MNavn " & _
                  "FROM Tbl00020 " & _
                  "GROUP BY ID ;"
        ' Starting with a comma means every appended value is enclosed in commas, for example
        ' ",12,45,". A lookup can then search for ",12," without matching 112.
        strAlbumin = ","
        Try
            strConn = "Provider=VFPOLEDB.1;Data Source=" & strDataPath & ";Mode=Read|Share Deny None;Collating Sequence=general"
            MConn = New OleDb.OleDbConnection(strConn)
            If MConn.State = ConnectionState.Closed Then
                MConn.Open()
            End If
            Dim MCmd As New OleDb.OleDbCommand(SQLsetn, MConn)
            MDR = MCmd.ExecuteReader
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Exit Sub
        End Try
        Do While MDR.Read
            ' strNavn is reset to a blank for each row, so rows that skip the JSys test reach
            ' SjekkAlbumin with a blank name.
            strNavn = " "
            If IsDBNull(MDR.Item(JSys)) = False Then
                If MDR.Item(JSys) > 0 Then
                    strVerdi = MDR.Item(JSys)
                    strNavn = " "
                    If IsDBNull(MDR.Item("MNAVN")) = False Then
                        strNavn = UCase(Trim(MDR.Item("MNAVN")))
                    End If
                    ' An empty trimmed name is replaced by a single space, so OppdaterAnalyser is
                    ' never given an empty string.
                    If strNavn = "" Then
                        strNavn = " "
                    End If
                    Call AnalyseNavnSamling.OppdaterAnalyser(strVerdi, strNavn)
                End If
            End If
            If SjekkAlbumin(strNavn) = True Then
                strAlbumin = strAlbumin & strVerdi & ","
            End If
        Loop
        MDR.Close()
        MDR = Nothing
        If MConn.State = ConnectionState.Open Then
            MConn.Close()
        End If
    End Sub


    ''' <summary>
    ''' Formats one value according to a type code: T is text with XML escaping, D is a date in
    ''' year-month-day form, and H is a numeric value unchanged. D and H give "FEIL" when parsing
    ''' fails. An unknown type code leaves the value empty, so nothing is written. The result goes
    ''' to file fn1 as a three-line variabel element.
    ''' </summary>
    Sub PrintXMLFelt(ByRef INavn As String, ByRef IVerdi As Object, ByRef IType As String)
        Dim strVerdi As String
        Dim intPosisjon As Int16

        strVerdi = ""
        If IType = "T" Then 'Tekstvariabel
            If IsDBNull(IVerdi) = False Then
                If Len(Trim(IVerdi)) > 0 Then
                    strVerdi = IVerdi
                    ' The loop treats a result of zero or less from SjekkSpesTegn as meaning no
                    ' special character remains at or after the given position.
                    intPosisjon = SjekkSpesTegn(strVerdi, 1)
                    Do Until intPosisjon <= 0
                        Dim strTegn As String
                        strTegn = Mid(strVerdi, intPosisjon, 1)
                        If strTegn = "<" Then
                            ' Each replacement keeps the text before the character, inserts the
                            ' entity and appends the text after it. For "a<b" at position 2, Left
                            ' gives "a" and Right(...,1) gives "b".
                            strVerdi = Left(strVerdi, intPosisjon - 1) & "&lt;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                        End If
                        If strTegn = ">" Then
                            strVerdi = Left(strVerdi, intPosisjon - 1) & "&gt;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                        End If
                        If strTegn = "&" Then
                            strVerdi = Left(strVerdi, intPosisjon - 1) & "&amp;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                        End If
                        If strTegn = """" Then
                            strVerdi = Left(strVerdi, intPosisjon - 1) & "&quot;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                        End If
                        ' The search restarts just past the replaced character, which lies inside
                        ' the new entity, so the "&" just inserted is not escaped again. For
                        ' "a<b", the "<" at 2 becomes "&lt;" and the scan resumes at 3.
                        intPosisjon = SjekkSpesTegn(strVerdi, intPosisjon + 1)
                    Loop
                End If
            End If
        End If

        If IType = "D" Then 'Datovariabel
            If IsDBNull(IVerdi) = False Then
                If Len(IVerdi) > 0 Then
                    If IsDate(IVerdi) = True Then
                        Dim strtmp As Date
                        strtmp = CDate(IVerdi)
                        ' A value that IsDate accepts is rewritten in four-digit year, month, day
                        ' order regardless of its input format.
                        strVerdi = strtmp.ToString("yyyy-MM-dd")
                    Else
                        strVerdi = "FEIL"
                    End If
                End If
            End If
        End If

        If IType = "H" Then 'Heltallsvariabel
            If IsDBNull(IVerdi) = False Then
                If IsNumeric(IVerdi) = True Then
                    ' Any value that IsNumeric accepts, decimals included, is written as its plain
                    ' string conversion.
                    strVerdi = IVerdi
                Else
                    strVerdi = "FEIL"
                End If
            End If
        End If

        strVerdi = Trim(strVerdi)
        'Tomme verdier tas ikke med
        If strVerdi <> "" And strVerdi <> "?" Then
            Dim strTekst As String
            ' INavn is inserted into the attribute without escaping, unlike text values.
            strTekst = "      <variabel navn=""" & INavn & """>"
            PrintLine(fn1, strTekst)
            strTekst = "         <verdi>" & strVerdi & "</verdi>"
            PrintLine(fn1, strTekst)
            PrintLine(fn1, "      </variabel>")
        End If
    End Sub

    ''' <summary>
    ''' Writes one prescription to file fn5 inside a pasient element for strFnr. The ATC code and
    ''' name are kept only if they are longer than one character. The date is expected as eight
    ''' digits, year then month then day, and hyphens are inserted after characters 4 and 6. Shorter
    ''' dates are written empty.
    ''' </summary>
    Sub PrintXMLMedFelt(ByVal strSign As String, ByVal strLNavn As String, ByVal strIATC As String, ByVal strIDato As String)
        Dim strTekst As String
        Dim strAtc As String = ""
        Dim strNavn As String = ""
        Dim strDato As String = ""
        Dim strGruppeNavn As String = "Reseptmedisiner"
        If strIATC.Length > 1 Then strAtc = strIATC
        If strLNavn.Length > 1 Then strNavn = strLNavn
        If strIDato.Length > 7 Then strDato = strIDato.Substring(0, 4) & "-" & strIDato.Substring(4, 2) & "-" & strIDato.Substring(6, 2)
        ' Without an ATC code, nothing is written and the patient and signer state stay unchanged.
        If strAtc.Length > 0 Then

            ' A previous patient counts as open when strSisteMedFnr is longer than one character,
            ' so this state must start empty or one character long. The previous element is closed
            ' before a different patient is opened.
            If strSisteMedFnr.Length > 1 Then
                If strSisteMedFnr <> strFnr Then
                    PrintLine(fn5, "  </pasient>")
                End If
            End If

            ' The HPR lookup runs only when the signer changes, and its result is cached in
            ' strSisteMedHPR.
            If strSign <> strSisteMedSign Then
                strSisteMedHPR = GetHPRfromSign(strSign)
                strSisteMedSign = strSign
            End If

            ' Because the close above comes first, at most one pasient element is open at a time.
            ' Consecutive rows for the same patient are written into it.
            If strFnr <> strSisteMedFnr Then
                strTekst = "  <pasient pasientid=""" & strFnr & """>"
                PrintLine(fn5, strTekst)
                strSisteMedFnr = strFnr
            End If

            strTekst = "      <variabel navn=""" & strGruppeNavn & """>"
            PrintLine(fn5, strTekst)
            strTekst = "         <verdi>" & strAtc & "</verdi>"
            PrintLine(fn5, strTekst)
            strTekst = "         <medikamentnavn>" & strNavn & "</medikamentnavn>"
            PrintLine(fn5, strTekst)
            strTekst = "         <forskrdato>" & strDato & "</forskrdato>"
            PrintLine(fn5, strTekst)
            PrintLine(fn5, "      </variabel>")
        End If
    End Sub

    ''' <summary>
    ''' Does the same as PrintXMLMedFelt but appends to SB and returns that same builder. Both
    ''' routines share strSisteMedFnr and strSisteMedSign, so a pasient element opened by one is
    ''' closed by whichever one runs next.
    ''' </summary>
    Function PrintXMLMedFelt_SB(ByVal strSign As String, ByVal strLNavn As String, ByVal strIATC As String, ByVal strIDato As String, ByVal SB As System.Text.StringBuilder) As System.Text.StringBuilder
        Dim strTekst As String
        Dim strAtc As String = ""
        Dim strNavn As String = ""
        Dim strDato As String = ""
        Dim strGruppeNavn As String = "Reseptmedisiner"
        If strIATC.Length > 1 Then strAtc = strIATC
        If strLNavn.Length > 1 Then strNavn = strLNavn
        If strIDato.Length > 7 Then strDato = strIDato.Substring(0, 4) & "-" & strIDato.Substring(4, 2) & "-" & strIDato.Substring(6, 2)
        If strAtc.Length > 0 Then

            If strSisteMedFnr.Length > 1 Then
                If strSisteMedFnr <> strFnr Then
                    SB.AppendLine("  </pasient>")
                End If
            End If

            If strSign <> strSisteMedSign Then
                strSisteMedHPR = GetHPRfromSign(strSign)
                strSisteMedSign = strSign
            End If

            If strFnr <> strSisteMedFnr Then
                strTekst = "  <pasient pasientid=""" & strFnr & """>"
                SB.AppendLine(strTekst)
                strSisteMedFnr = strFnr
            End If

            strTekst = "      <variabel navn=""" & strGruppeNavn & """>"
            SB.AppendLine(strTekst)
            strTekst = "         <verdi>" & strAtc & "</verdi>"
            SB.AppendLine(strTekst)
            strTekst = "         <medikamentnavn>" & strNavn & "</medikamentnavn>"
            SB.AppendLine(strTekst)
            strTekst = "         <forskrdato>" & strDato & "</forskrdato>"
            SB.AppendLine(strTekst)
            SB.AppendLine("      </variabel>")
        End If
        Return SB
    End Function

    ''' <summary>
    ''' Writes one lab result to file fn2. The group number selects the variabel name, and any
    ''' unmapped number gives an empty name. The value is XML-escaped in the same way as text in
    ''' PrintXMLFelt.
    ''' </summary>
    Sub PrintXMLLabFelt(ByRef IProveGr As Integer, ByRef IVerdi As Object, ByRef IDato As DateTime, ByVal ISign As String, ByVal IAnalyseNavn As String)

        Dim strReseptGruppenavn As String
        strReseptGruppenavn = ""
        If IProveGr = 1 Then strReseptGruppenavn = "HBA1C"
        If IProveGr = 3 Then strReseptGruppenavn = "HDL"
        If IProveGr = 4 Then strReseptGruppenavn = "KOLESTEROL"
        If IProveGr = 6 Then strReseptGruppenavn = "KREATININ"
        If IProveGr = 7 Then strReseptGruppenavn = "TRIGLYC"
        If IProveGr = 10 Then strReseptGruppenavn = "LDL"
        If IProveGr = 13 Then strReseptGruppenavn = "ACR"
        If IProveGr = 5 Then strReseptGruppenavn = "U_ALBUMIN"

        Dim strVerdi As String
        Dim intPosisjon As Int16

        strVerdi = ""
        If IsDBNull(IVerdi) = False Then
            If Len(Trim(IVerdi)) > 0 Then
                strVerdi = IVerdi
                intPosisjon = SjekkSpesTegn(strVerdi, 1)
                Do Until intPosisjon <= 0
                    Dim strTegn As String
                    strTegn = Mid(strVerdi, intPosisjon, 1)
                    If strTegn = "<" Then
                        strVerdi = Left(strVerdi, intPosisjon - 1) & "&lt;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                    End If
                    If strTegn = ">" Then
                        strVerdi = Left(strVerdi, intPosisjon - 1) & "&gt;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                    End If
                    If strTegn = "&" Then
                        strVerdi = Left(strVerdi, intPosisjon - 1) & "&amp;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                    End If
                    If strTegn = """" Then
                        strVerdi = Left(strVerdi, intPosisjon - 1) & "&quot;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                    End If
                    intPosisjon = SjekkSpesTegn(strVerdi, intPosisjon + 1)
                Loop
            End If
        End If

        'Prøvedato
        Dim strDato As String
        strDato = ""
        If IsDBNull(IDato) = False Then
            If Len(IDato) > 0 Then
                If IsDate(IDato) = True Then
                    ' The test date is written as four-digit year, month and day.
                    strDato = IDato.ToString("yyyy-MM-dd")
                Else
                    strDato = "FEIL"
                End If
            End If
        End If

        'Analysenavn
        Dim strAnalyseNavn As String
        strAnalyseNavn = ""
        If IsDBNull(IAnalyseNavn) = False Then
            If Len(IAnalyseNavn) > 0 Then
                strAnalyseNavn = IAnalyseNavn
            End If
        End If

        strVerdi = Trim(strVerdi)
        'Tomme verdier tas ikke med
        If strVerdi <> "" Then
            ' A labtest element is keyed by both signer and patient. For example, the same patient
            ' with a different signer closes the element and reopens it with the new helsepnr.
            If ISign <> strSisteLabSign Or strFnr <> strSisteLabFnr Then
                ' A strSisteLabFnr longer than one character marks a labtest element as open.
                ' Until a first block has been written, nothing is closed.
                If strSisteLabFnr.Length > 1 Then
                    PrintLine(fn2, "  </labtest>")
                End If

                If ISign <> strSisteLabSign Then
                    ' When only the patient changes, the cached HPR is reused, because the signer
                    ' it was looked up for is the same.
                    strSisteLabHPR = GetHPRfromSign(ISign)
                End If
                Dim strTekst As String
                strTekst = "  <labtest helsepnr=""" & strSisteLabHPR & """ pasientid=""" & strFnr & """>"
                PrintLine(fn2, strTekst)
                strSisteLabSign = ISign
                strSisteLabFnr = strFnr
            End If
            Dim strTekst2 As String
            strTekst2 = "      <variabel navn=""" & strReseptGruppenavn & """>"
            PrintLine(fn2, strTekst2)
            strTekst2 = "         <analysenavn>" & strAnalyseNavn & "</analysenavn>"
            PrintLine(fn2, strTekst2)
            strTekst2 = "         <verdi>" & strVerdi & "</verdi>"
            PrintLine(fn2, strTekst2)
            strTekst2 = "         <analysedato>" & strDato & "</analysedato>"
            PrintLine(fn2, strTekst2)
            PrintLine(fn2, "      </variabel>")
        End If
    End Sub

    ''' <summary>
    ''' Does the same as PrintXMLLabFelt but appends to SB2. On any exception it shows the error and
    ''' returns Nothing instead of the builder. Lines already appended stay in SB2, and the shared
    ''' lab state may already be updated.
    ''' </summary>
    Function PrintXMLLabFelt_SB(ByRef IProveGr As Integer, ByRef IVerdi As Object, ByRef IDato As DateTime, ByVal ISign As String, ByVal IAnalyseNavn As String, ByVal SB2 As StringBuilder) As System.Text.StringBuilder
        Dim strReseptGruppenavn As String
        strReseptGruppenavn = ""
        Dim strAnalyseNavn As String
        Dim strVerdi As String
        Dim intPosisjon As Int16
        Dim strDato As String

        If IProveGr = 1 Then strReseptGruppenavn = "HBA1C"
        If IProveGr = 3 Then strReseptGruppenavn = "HDL"
        If IProveGr = 4 Then strReseptGruppenavn = "KOLESTEROL"
        If IProveGr = 6 Then strReseptGruppenavn = "KREATININ"
        If IProveGr = 7 Then strReseptGruppenavn = "TRIGLYC"
        If IProveGr = 10 Then strReseptGruppenavn = "LDL"
        If IProveGr = 13 Then strReseptGruppenavn = "ACR"
        If IProveGr = 5 Then strReseptGruppenavn = "U_ALBUMIN"

        Try
            strVerdi = ""
            If IsDBNull(IVerdi) = False Then
                If Len(Trim(IVerdi)) > 0 Then
                    strVerdi = IVerdi
                    intPosisjon = SjekkSpesTegn(strVerdi, 1)
                    Do Until intPosisjon <= 0
                        Dim strTegn As String
                        strTegn = Mid(strVerdi, intPosisjon, 1)
                        If strTegn = "<" Then
                            strVerdi = Left(strVerdi, intPosisjon - 1) & "&lt;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                        End If
                        If strTegn = ">" Then
                            strVerdi = Left(strVerdi, intPosisjon - 1) & "&gt;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                        End If
                        If strTegn = "&" Then
                            strVerdi = Left(strVerdi, intPosisjon - 1) & "&amp;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                        End If
                        If strTegn = """" Then
                            strVerdi = Left(strVerdi, intPosisjon - 1) & "&quot;" & Right(strVerdi, Len(strVerdi) - intPosisjon)
                        End If
                        intPosisjon = SjekkSpesTegn(strVerdi, intPosisjon + 1)
                    Loop
                End If
            End If

            'Prøvedato
            strDato = ""
            If IsDBNull(IDato) = False Then
                If Len(IDato) > 0 Then
                    If IsDate(IDato) = True Then
                        strDato = IDato.ToString("yyyy-MM-dd")
                    Else
                        strDato = "FEIL"
                    End If
                End If
            End If


            'Analysenavn
            strAnalyseNavn = ""
            If IsDBNull(IAnalyseNavn) = False Then
                If Len(IAnalyseNavn) > 0 Then
                    strAnalyseNavn = IAnalyseNavn
                End If
            End If

            strVerdi = Trim(strVerdi)
            'Tomme verdier tas ikke med
            If strVerdi <> "" Then
                If ISign <> strSisteLabSign Or strFnr <> strSisteLabFnr Then
                    If strSisteLabFnr.Length > 1 Then
                        SB2.AppendLine("  </labtest>")
                    End If

                    If ISign <> strSisteLabSign Then
                        strSisteLabHPR = GetHPRfromSign(ISign)
                    End If
                    Dim strTekst As String
                    strTekst = "  <labtest helsepnr=""" & strSisteLabHPR & """ pasientid=""" & strFnr & """>"
                    SB2.AppendLine(strTekst)
                    strSisteLabSign = ISign
                    strSisteLabFnr = strFnr
                End If
                Dim strTekst2 As String
                strTekst2 = "      <variabel navn=""" & strReseptGruppenavn & """>"
                SB2.AppendLine(strTekst2)
                strTekst2 = "         <analysenavn>" & strAnalyseNavn & "</analysenavn>"
                SB2.AppendLine(strTekst2)
                strTekst2 = "         <verdi>" & strVerdi & "</verdi>"
                SB2.AppendLine(strTekst2)
                strTekst2 = "         <analysedato>" & strDato & "</analysedato>"
                SB2.AppendLine(strTekst2)
                SB2.AppendLine("      </variabel>")
            End If
            ' On success, the same builder that was passed in is returned, so a caller can chain
            ' calls on it.
            Return SB2
        Catch ex As Exception
            MsgBox("FEIL i PrintXMLLabFelt_SB: " & ex.ToString)
        End Try
        Return Nothing
    End Function

End Module
