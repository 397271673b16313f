' Reads patients, lab results, office details and user signs from the practice database over OLE
' DB, and puts them in module-level arrays, fields and a caller's StringBuilder for report and
' extract building. SXHentDiabetesDiagnose1Aar collects patient IDs. For each one it calls
' SXHentKartotekInfo, which writes shared fields and the flags blnFantPas and blnListePas, and the
' caller reads them at once. Doctor IDs are then turned into initials by SXHentSign and into HPR
' values by GetHPRfromSign. SXFinnAlbumin fills AnalyseNavnSamling and strAlbumin, which
' SXHentLabInfo_SB later reads. Every query opens its own connection with a first login and falls
' back to a second; if both fail it shows the error and calls Application.ExitThread.
Imports System.Data.Odbc
Imports System.Data.OleDb

Partial Module modFellesRappInnsend

    'Diverse parametre

    'Pasientopplysninger


    'Lab variabler

    'Diverse test variabler

    Public Sub SXHentDiabetesDiagnose1Aar()
        ' Called with the SystemX value before any patient is read; the query text goes into the
        ' shared SQLsetn, which the calls below overwrite.
        dictHPRcreate(RaltaZa.Enumerations.EPRtypes.SystemX)
        'Test for diabetes diagnose
        SQLsetn = "SELECT ID FROM DIAGNOSE WHERE " & strDiagBet & " AND (DATO >= " & ByggFraDato & ") AND (DATO <= " & ByggTilDato & ") GROUP BY ID ;"
        ' Doubles as the write index into DPasid and, once reading ends, the number of patient IDs
        ' collected.
        Dim ITaktPas As Integer
        Dim MyReader As OleDbDataReader
        Dim MyConnStr As String
        Dim MyConnection As OleDbConnection
        Try
            MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_PASSWORD>;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
            MyConnection = New OleDbConnection(MyConnStr)
            If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
            Dim MyCommand As New OleDbCommand(SQLsetn, MyConnection)
            MyReader = MyCommand.ExecuteReader()
        Catch ex As Exception
            ' The failed first connection is closed before the same query is retried with the
            ' second login.
            If MyConnection IsNot Nothing Then MyConnection.Close()
            Try
                MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_FALLBACK_PASSWORD>;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                MyConnection = New OleDbConnection(MyConnStr)
                If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
                Dim MyCommand As New OleDbCommand(SQLsetn, MyConnection)
                MyReader = MyCommand.ExecuteReader()
            Catch ex2 As Exception
                ' Both logins failed: the full exception is shown with the method name as title,
                ' the thread is asked to end and the sub is left, so no arrays are touched.
                MsgBox(ex2.ToString, MsgBoxStyle.Critical, "SX_HentDiabetesDiagnose1Aar")
                Application.ExitThread()
                Exit Sub
            End Try
        End Try

        ' DAntPas is zeroed first so the count is 0 while the array is being filled.
        ITaktPas = 0
        DAntPas = 0

        If IsDBNull(MyReader) Then
        Else
            While MyReader.Read
                ' The ID is read from the column that JSys points at; zero or negative IDs are
                ' skipped.
                XPasID = SjkNum(MyReader.Item(JSys))
                If XPasID > 0 Then
                    ' DPasid must already have at least one slot. It grows by 100 whenever fewer
                    ' than 5 free slots remain: with UBound 100, storing the 96th ID leaves 100 -
                    ' 96 = 4, so it is resized with Preserve to 196.
                    DPasid(ITaktPas) = XPasID
                    ITaktPas = ITaktPas + 1
                    'Storrelse pa DiabetesPasient dim
                    If UBound(DPasid) - ITaktPas < 5 Then ReDim Preserve DPasid(ITaktPas + 100)
                End If
            End While
        End If

        MyReader.Close()
        MyReader = Nothing
        If MyConnection.State = ConnectionState.Open Then MyConnection.Close()
        Application.DoEvents()

        ' From here on DAntPas is the number of valid patient IDs, and every loop below runs over
        ' indices 0 to DAntPas - 1.
        DAntPas = ITaktPas
        ' The parallel arrays are reallocated only when there are more than 100 patients, and
        ' ReDim without Preserve clears them. With 100 or fewer, the existing allocations are
        ' reused, so they must already hold at least DAntPas elements.
        If ITaktPas > 100 Then
            ReDim DFDato(ITaktPas)
            ReDim DKjonn(ITaktPas)
            ReDim DFastLege(ITaktPas)
            ReDim DSkjema(ITaktPas)
            ReDim DPasIDstr(ITaktPas)
        End If

        ITaktPas = 0

        ' SXHentKartotekInfo overwrites XFDato, XKjonn, XSign and the two flags for each patient,
        ' so they must be copied into the arrays before the next call.
        While ITaktPas < DAntPas
            SXHentKartotekInfo(DPasid(ITaktPas))
            DFDato(ITaktPas) = Nothing
            ' When the patient was not found, the X fields still hold the previous patient's
            ' values, which is why blnFantPas gates every copy.
            If IsDBNull(XFDato) = False AndAlso blnFantPas Then
                ' The date 2050-01-01 is treated as "no birth date". Otherwise only year and month
                ' are kept, e.g. 1960-03-15 becomes "1960-03".
                If XFDato <> #2050-01-01# Then DFDato(ITaktPas) = XFDato.ToString("yyyy-MM")
            End If
            ' SXHentKartotekInfo has already mapped F to "2"; here M becomes "1" and K becomes
            ' "2", and any other letter is stored unchanged.
            If XKjonn = "M" Then XKjonn = "1"
            If XKjonn = "K" Then XKjonn = "2"
            If blnFantPas Then DKjonn(ITaktPas) = XKjonn Else DKjonn(ITaktPas) = Nothing
            ' The default "0" means no regular doctor. It is replaced by the DOC_ID value only
            ' when that ID was positive.
            DFastLege(ITaktPas) = "0"
            If Trim(XSign) <> "" And blnListePas = True Then DFastLege(ITaktPas) = XSign
            DSkjema(ITaktPas) = "false"
            ITaktPas = ITaktPas + 1
        End While

        Dim XHelsePers As String
        Dim IVerdi As String
        Dim IHPR As String

        ' Second pass: each numeric doctor ID is replaced by the user's initials from SXHentSign,
        ' which returns "0" when no initials are found. Non-numeric entries are set to "0".
        ITaktPas = 0
        While ITaktPas < DAntPas
            XHelsePers = DFastLege(ITaktPas).Trim
            DFastLege(ITaktPas) = "0"
            If XHelsePers <> "0" Then
                If IsNumeric(XHelsePers) Then
                    IVerdi = SXHentSign(XHelsePers)
                    DFastLege(ITaktPas) = IVerdi
                End If
            End If
            ITaktPas = ITaktPas + 1
        End While

        Dim I As Integer
        ITaktPas = 0

        ' Third pass: each non-numeric entry (initials) is looked up once with GetHPRfromSign, and
        ' that result is written to this entry and to every later entry with the same initials,
        ' compared trimmed and case-insensitively. For {"AB","0","ab"}, the lookup for "AB" fills
        ' indices 0 and 2.
        While ITaktPas < DAntPas
            IVerdi = DFastLege(ITaktPas)
            If IsNumeric(IVerdi) Then
            Else
                IHPR = GetHPRfromSign(IVerdi)
                I = ITaktPas
                While I < DAntPas
                    If DFastLege(I).ToUpper.Trim = IVerdi.ToUpper.Trim Then
                        DFastLege(I) = IHPR
                    End If
                    I = I + 1
                End While
            End If
            ITaktPas = ITaktPas + 1
        End While

    End Sub

    ''' <summary>
    ''' Builds the analysis-number-to-name catalogue and the list of analysis numbers that
    ''' SjekkAlbumin accepts. This must run before SXHentLabInfo_SB, which reads both.
    ''' </summary>
    Public Sub SXFinnAlbumin()
        ' MAX picks one name per analysis number, so each ANANR gives exactly one row.
        SQLsetn = "SELECT ANANR, MAX(ANALYSIS) AS MNAVN FROM ANALISTE GROUP BY ANANR "
        Dim ILabID As String
        Dim ILabAnavn As String
        Dim MyReader As OleDbDataReader
        Dim MyConnStr As String
        Dim MyConnection As OleDbConnection
        Try
            MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_PASSWORD>;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
            MyConnection = New OleDbConnection(MyConnStr)
            If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
            Dim MyCommand As New OleDbCommand(SQLsetn, MyConnection)
            MyReader = MyCommand.ExecuteReader()
        Catch ex As Exception
            If MyConnection IsNot Nothing Then MyConnection.Close()
            Try
                MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_FALLBACK_PASSWORD>;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                MyConnection = New OleDbConnection(MyConnStr)
                If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
                Dim MyCommand As New OleDbCommand(SQLsetn, MyConnection)
                MyReader = MyCommand.ExecuteReader()
            Catch ex2 As Exception
                MsgBox(ex2.ToString, MsgBoxStyle.Critical, "SXFinnAlbumin")
                Application.ExitThread()
                Exit Sub
            End Try
        End Try

        While MyReader.Read
            ' The name resets to a single space for each row; an empty trimmed name is also stored
            ' as a space, never as "".
            ILabAnavn = " "

            If IsDBNull(MyReader.Item("ANANR")) = False Then
                If MyReader.Item("ANANR") > 0 Then
                    ILabID = MyReader.Item("ANANR")
                    ILabAnavn = " "
                    If IsDBNull(MyReader.Item("MNAVN")) = False Then ILabAnavn = UCase(Trim(MyReader.Item("MNAVN")))
                    If ILabAnavn = "" Then ILabAnavn = " "
                    ' Registers the upper-cased name under its number so that HentAnalyseNavn can
                    ' return it during lab extraction.
                    AnalyseNavnSamling.OppdaterAnalyser(ILabID, ILabAnavn)
                End If
            End If

            ' Each accepted number is appended followed by a comma, e.g. "12," then "12,40,".
            ' strAlbumin is only appended to here, so repeated calls add to the list.
            If SjekkAlbumin(ILabAnavn) Then strAlbumin = strAlbumin & ILabID & ","

        End While

        MyReader.Close()
        MyReader = Nothing
        If MyConnection.State = ConnectionState.Open Then MyConnection.Close()

    End Sub


    ''' <summary>
    ''' Returns the office as "name, address, postcode country", e.g. A, B, 1234 and C give "A, B,
    ''' 1234 C". Null columns add empty text.
    ''' </summary>
    Public Function SXHentKontorInfo() As String
        '______________________________________________________
        ' Henter Kontor informasjonen fra Databasen
        '______________________________________________________

        SkrivStatus("Overfører kontor-data")

        Dim strKontor As String = ""
        Dim strAddress As String = ""
        Dim strPostNr As String = ""
        Dim strLand As String

        SQLsetn = "SELECT OFFICENAME, OFFADDRESS, OFPOSTALNO, OFFPADDR FROM MYOFFICE "

        Dim MyReader As OleDbDataReader
        Dim MyConnStr As String
        Dim MyConnection As OleDbConnection
        Try
            MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_PASSWORD>;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
            MyConnection = New OleDbConnection(MyConnStr)
            If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
            Dim MyCommand As New OleDbCommand(SQLsetn, MyConnection)
            MyReader = MyCommand.ExecuteReader()
        Catch ex As Exception
            If MyConnection IsNot Nothing Then MyConnection.Close()
            Try
                MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_FALLBACK_PASSWORD>;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                MyConnection = New OleDbConnection(MyConnStr)
                If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
                Dim MyCommand As New OleDbCommand(SQLsetn, MyConnection)
                MyReader = MyCommand.ExecuteReader()
            Catch ex2 As Exception
                MsgBox(ex2.ToString, MsgBoxStyle.Critical, "SXHentKontorInfo")
                Application.ExitThread()
            End Try
        End Try

        ' Checks for the case where neither login produced a reader; the fields then stay empty
        ' and the result is ", , ".
        If MyReader IsNot Nothing Then
            While MyReader.Read
                If IsDBNull(MyReader.Item("OFFICENAME")) = False Then
                    strKontor = MyReader.Item("OFFICENAME")
                End If
                If IsDBNull(MyReader.Item("OFFADDRESS")) = False Then
                    strAddress = MyReader.Item("OFFADDRESS")
                End If
                If IsDBNull(MyReader.Item("OFPOSTALNO")) = False Then
                    strPostNr = MyReader.Item("OFPOSTALNO")
                End If
                If IsDBNull(MyReader.Item("OFFPADDR")) = False Then
                    strLand = MyReader.Item("OFFPADDR")
                End If

                ' Only the first MYOFFICE row is used.
                Exit While
            End While
        End If

        ' A failure while closing the reader makes the thread end.
        Try
            MyReader.Close()
        Catch ex As Exception
            Application.ExitThread()
        End Try
        MyReader = Nothing
        If MyConnection.State = ConnectionState.Open Then MyConnection.Close()
        MyConnection = Nothing

        SXHentKontorInfo = strKontor & ", "
        SXHentKontorInfo = SXHentKontorInfo & strAddress & ", "
        SXHentKontorInfo = SXHentKontorInfo & strPostNr & " "
        ' strLand has no initial value, so a null OFFPADDR leaves it Nothing, and & treats that as
        ' empty text.
        SXHentKontorInfo &= strLand

    End Function

    ''' <summary>
    ''' Reads one KARTOTEK row by ID into shared fields for the caller to read right after the call.
    ''' IPasID is passed ByRef but never changed.
    ''' </summary>
    Public Sub SXHentKartotekInfo(ByRef IPasID As Integer)
        SQLsetn = "select KJOENN, FDATO, PERSNR, ENAVN, FNAVN, FLEGE, DOC_ID from KARTOTEK where ID = " & IPasID

        Dim IDokID As Integer
        Dim MyReader As OleDbDataReader
        Dim MyConnStr As String
        Dim MyConnection As OleDbConnection
        Try
            MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_PASSWORD>;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
            MyConnection = New OleDbConnection(MyConnStr)
            If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
            Dim MyCommand As New OleDbCommand(SQLsetn, MyConnection)
            MyReader = MyCommand.ExecuteReader()
        Catch ex As Exception
            If MyConnection IsNot Nothing Then MyConnection.Close()
            Try
                MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_FALLBACK_PASSWORD>;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                MyConnection = New OleDbConnection(MyConnStr)
                If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
                Dim MyCommand As New OleDbCommand(SQLsetn, MyConnection)
                MyReader = MyCommand.ExecuteReader()
            Catch ex2 As Exception
                MsgBox(ex2.ToString, MsgBoxStyle.Critical, "SXHentKartotekInfo")
                Application.ExitThread()
            End Try
        End Try

        ' Both flags are cleared before reading, so a missing row leaves them False while the
        ' other X fields keep their earlier values.
        blnFantPas = False
        blnListePas = False

        While MyReader IsNot Nothing AndAlso MyReader.Read
            IDokID = 0

            blnFantPas = True
            IDokID = SjkNum(MyReader.Item("DOC_ID"))

            ' XSign takes the numeric DOC_ID (0 when absent). blnListePas is set only when that ID
            ' is positive.
            XSign = IDokID
            If IDokID > 0 Then blnListePas = True

            ' Initials come from FinnInit of the first name, then of the surname; when both are
            ' empty they become a single space.
            XPasInit = ""
            XNavn = Trim(SjkTxt(MyReader.Item("FNAVN")))
            If Len(XNavn) > 0 Then XPasInit = FinnInit(XNavn)
            XNavn = Trim(SjkTxt(MyReader.Item("ENAVN")))
            If Len(XNavn) > 0 Then XPasInit = XPasInit & FinnInit(XNavn)
            If Len(XPasInit) = 0 Then XPasInit = " "

            ' The display name is "surname, first name", cut to 40 characters, or a single space
            ' when both are empty.
            XNavn = Trim(SjkTxt(MyReader.Item("ENAVN")))

            If Len(XNavn) > 0 Then XNavn = XNavn & ", "
            XNavn = XNavn & Trim(SjkTxt(MyReader.Item("FNAVN")))
            If Len(XNavn) > 40 Then XNavn = Left(XNavn, 40)
            If Len(XNavn) = 0 Then XNavn = " "
            XFDato = SjkDato(MyReader.Item("FDATO"))
            ' Age in whole months is taken against XEndrDato if set, otherwise XRegDato. A
            ' negative result gets 1200 added, e.g. -300 becomes 900. If the result is still
            ' outside 0..1200 it is recomputed against Now. With no birth date AldMnd stays 0.
            AldMnd = 0
            If XFDato <> #2050-01-01# Then
                If XEndrDato <> #2050-01-01# Then
                    AldMnd = HeleMaaneder(XFDato, XEndrDato)
                Else
                    AldMnd = HeleMaaneder(XFDato, XRegDato)
                End If
                If AldMnd < 0 Then AldMnd = AldMnd + 1200
            End If
            If AldMnd < 0 Or AldMnd > 1200 Then
                AldMnd = HeleMaaneder(XFDato, Now)
                If AldMnd < 0 Then AldMnd = AldMnd + 1200
            End If

            strFnr = ""
            If XFDato <> #2050-01-01# Then
                ' strFnr is the birth date as ddMMyy followed by the trimmed PERSNR, e.g.
                ' 1960-03-15 gives "150360" plus PERSNR; with no birth date it stays "".
                strFnr = XFDato.ToString("ddMMyy")

                strFnr = strFnr & Trim(SjkTxt(MyReader.Item("PERSNR")))

            End If
            ' Only the first character of KJOENN is kept, and F is mapped to "2".
            XKjonn = SjkTxt(MyReader.Item("KJOENN"))
            If XKjonn.Length > 1 Then XKjonn = Left(XKjonn, 1)
            If XKjonn = "F" Then XKjonn = "2"
        End While

        If MyReader IsNot Nothing Then MyReader.Close()
        MyReader = Nothing
        If MyConnection.State = ConnectionState.Open Then MyConnection.Close()

    End Sub

    ''' <summary>
    ''' Maps a user ID to that user's initials. Non-numeric input queries USERID 0.
    ''' </summary>
    Public Function SXHentSign(strUID As String) As String
        ' Finn svar for å oversette brukerens DI til Sign
        strUID = strUID.Trim
        Dim IUID As Integer = 0
        If IsDBNull(strUID) = False Then
            If IsNumeric(strUID) Then IUID = CInt(strUID)
        End If
        Dim strSQL As String = "select INIT from BRUKERE where USERID = " & IUID & " "
        Dim MyReader As OleDbDataReader
        Dim MyConnStr As String
        Dim MyConnection As OleDbConnection
        Try
            MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_PASSWORD>;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
            MyConnection = New OleDbConnection(MyConnStr)
            If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
            Dim MyCommand As New OleDbCommand(strSQL, MyConnection)
            MyReader = MyCommand.ExecuteReader()
        Catch ex As Exception
            If MyConnection IsNot Nothing Then MyConnection.Close()
            Try
                MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_FALLBACK_PASSWORD>;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                MyConnection = New OleDbConnection(MyConnStr)
                If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
                Dim MyCommand As New OleDbCommand(strSQL, MyConnection)
                MyReader = MyCommand.ExecuteReader()
            Catch ex2 As Exception
                MsgBox(ex2.ToString, MsgBoxStyle.Critical, "SXHentSign")
                Application.ExitThread()
            End Try
        End Try
        SXHentSign = ""
        ' Only the first row is read; read errors are swallowed, leaving "".
        Try
            If MyReader IsNot Nothing Then
                While MyReader.Read
                    If Not IsDBNull(MyReader.Item("INIT")) Then SXHentSign = MyReader.Item("INIT")
                    Exit While
                End While
                MyReader.Close()
            End If
        Catch ex As Exception

        End Try
        MyReader = Nothing
        If MyConnection.State = ConnectionState.Open Then MyConnection.Close()
        MyConnection = Nothing
        ' A missing row, a null INIT or an empty INIT all give "0". Callers treat "0" as "no
        ' doctor".
        If SXHentSign = "" Then SXHentSign = "0"
        Return SXHentSign
    End Function

    ''' <summary>
    ''' For one patient, sends each lab result dated between DatoFraBygg and DatoTilBygg either to
    ''' the XML builder ("Uttrekk") or to LabSamling ("Rapp"). Any other KallesFra value reads the
    ''' rows but records nothing.
    ''' </summary>
    Public Function SXHentLabInfo_SB(ByRef IPasID As Integer, ByVal KallesFra As String, ByVal SB As Text.StringBuilder) As Text.StringBuilder
        '______________________________________________________
        ' Henter Lab informasjonen fra Databasen
        '______________________________________________________

        Dim ILabID As String
        Dim IPeId As String = "0"
        If IsDBNull(IPasID) = False Then
            If IsNumeric(IPasID) Then IPeId = IPasID
        End If

        ' The join on REKNR links each analysis to its requisition, which carries DATO, INIT and
        ' DOC_ID.
        SQLsetn = "SELECT DATO, INIT, DOC_ID, ANANR, ANARESULT FROM LABANA, LABREQ WHERE LABANA.ID = " & IPeId & " AND LABANA.REKNR = LABREQ.REKNR ORDER BY INIT "
        Dim MyReader As OleDbDataReader
        Dim MyConnStr As String
        Dim MyConnection As OleDbConnection
        Try
            MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_PASSWORD>;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
            MyConnection = New OleDbConnection(MyConnStr)
            If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
            Dim MyCommand As New OleDbCommand(SQLsetn, MyConnection)
            MyReader = MyCommand.ExecuteReader()
        Catch ex As Exception
            If MyConnection IsNot Nothing Then MyConnection.Close()
            Try
                MyConnStr = "Provider=Lcpi.IBPROVIDER;Password=<DB_FALLBACK_PASSWORD>;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                MyConnection = New OleDbConnection(MyConnStr)
                If MyConnection.State = ConnectionState.Closed Then MyConnection.Open()
                Dim MyCommand As New OleDbCommand(SQLsetn, MyConnection)
                MyReader = MyCommand.ExecuteReader()
            Catch ex2 As Exception
                MsgBox(ex2.ToString, MsgBoxStyle.Critical, "SXHentLabInfo")
                Application.ExitThread()
                ' If both logins fail, the StringBuilder is returned unchanged.
                Return SB
            End Try
        End Try

        While MyReader.Read

            ' An error on one row skips only that row; the loop goes on with the next.
            Try

                PDato = SjkDato(MyReader.Item("DATO"))
                If PDato >= DatoFraBygg And PDato <= DatoTilBygg Then
                    Xind = 0
                    XProveSvar = ""
                    XProveID = SjkNum(MyReader.Item("ANANR"))
                    If XProveID > 0 Then
                        ' Wrapping the ID in commas, e.g. ",12,", means that searching the
                        ' comma-separated lists cannot match 12 inside 112 or 120.
                        XProveTxt = "," & XProveID & ","
                        Lind = 1
                        Do

                            ' Only slots 1, 3, 4, 6, 7, 10 and 13 of LabID are searched. The first
                            ' slot whose list contains the ID wins, and Exit Do stops the search.
                            If Lind = 1 Or Lind = 3 Or Lind = 4 Or Lind = 6 Or Lind = 7 Or Lind = 10 Or Lind = 13 Then
                                If InStr(1, LabID(Lind), XProveTxt, CompareMethod.Text) > 0 Then
                                    Xind = Lind
                                    XProveSvar = SjkTxt(MyReader.Item("ANARESULT"))
                                    If Lind = 1 Then
                                        ' Decimal commas become points before Val. A value above 0
                                        ' and below 20 is converted as (x - 2.152) / 0.09148 and
                                        ' rounded to a whole number, e.g. 6.0 gives 3.848 /
                                        ' 0.09148 = 42.06, stored as "42". Other values keep their
                                        ' text.
                                        Dim strKreat As String = XProveSvar.Replace(",", ".").Replace("%", " ").Replace("/", "#")
                                        Dim XProveDt As Double = Val(strKreat)
                                        If XProveDt > 0 And XProveDt < 20 Then
                                            XProveDt = (XProveDt - 2.152) / 0.09148
                                            XProveSvar = XProveDt.ToString("##0")
                                        End If
                                    End If
                                    ' A numeric DOC_ID is turned into initials by SXHentSign,
                                    ' which means one more query per matched row.
                                    ILabID = Trim(SjkTxt(MyReader.Item("DOC_ID")))
                                    If ILabID.Length > 0 Then
                                        If IsNumeric(ILabID) Then ILabID = SXHentSign(ILabID)
                                    End If
                                    Dim IProveNavn As String = AnalyseNavnSamling.HentAnalyseNavn(XProveID)
                                    If KallesFra = "Uttrekk" Then SB = PrintXMLLabFelt_SB(Xind, XProveSvar, PDato, ILabID, IProveNavn, SB)
                                    If KallesFra = "Rapp" Then LabSamling.OppdaterLab(IPeId, Xind, XProveSvar, PDato)
                                    Exit Do
                                End If
                            End If
                            Lind += 1
                        Loop While Lind <= 13

                        ' When no LabID slot matched, the ID is checked against the list built by
                        ' SXFinnAlbumin. A match is recorded under slot 5; InStr's nonzero
                        ' position counts as True.
                        If Xind = 0 Then
                            If InStr(1, strAlbumin, XProveTxt, CompareMethod.Text) Then
                                XProveSvar = SjkTxt(MyReader.Item("ANARESULT"))
                                ILabID = Trim(SjkTxt(MyReader.Item("DOC_ID")))
                                If ILabID.Length > 0 Then
                                    If IsNumeric(ILabID) Then ILabID = SXHentSign(ILabID)
                                End If
                                Dim IProveNavn As String = AnalyseNavnSamling.HentAnalyseNavn(XProveID)
                                If KallesFra = "Uttrekk" Then SB = PrintXMLLabFelt_SB(5, XProveSvar, PDato, ILabID, IProveNavn, SB)
                                If KallesFra = "Rapp" Then LabSamling.OppdaterLab(IPeId, 5, XProveSvar, PDato)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try

        End While

        ' The reader and connection are closed only after every row has been processed, and SB is
        ' returned with any fields added.
        MyReader.Close()
        MyReader = Nothing
        If MyConnection.State = ConnectionState.Open Then MyConnection.Close()

        Return SB

    End Function
End Module
