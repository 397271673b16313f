' Builds the report database, formats dates as SQL literals for each target system, loads
' lab-analysis names and groupings, and reads one patient's master data from either of two source
' systems into shared module-level variables. ByggBase copies a template .mdb onto strRappDBNavn,
' opens it through AApneDB (which sets dbDRapp) and adds three columns. ByggVelgLabData creates
' AnalyseNavnSamling before calling IPFinnAlbumin, which fills it and strAlbumin, and then groups
' test IDs by lab group into LabID. The two HentKartotekInfo routines reset and then fill the
' X-prefixed fields, strFnr, AldMnd, blnFantPas and blnListePas, and compute age from XEndrDato or
' XRegDato, so those dates must be set before either is called.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.IO
Partial Module modFellesRappInnsend
    'Kontroll av oppsett som skal være mest mulig ens i begge innsendingene

    Public Sub ByggBase(ByVal xTest As Boolean)
        Try


            ' The template MDiabRpt.mdb is read from the DormelixOmr folder and copied to the path
            ' held in strRappDBNavn.
            Dim fs As IO.FileInfo = New IO.FileInfo(DormelixOmr & "\MDiabRpt.mdb")
            Dim fs2 As IO.FileInfo = New IO.FileInfo(strRappDBNavn)
            ' The old target is deleted first because File.Copy without the overwrite flag throws
            ' when the target exists; a failed delete, such as a missing file, is ignored and any
            ' real problem surfaces in the copy.
            Try
                File.Delete(fs2.FullName)
            Catch ex As Exception

            End Try
            Try
                ' When the copy fails, the message is shown and the build stops.
                IO.File.Copy(fs.FullName, fs2.FullName)
            Catch ex As Exception
                MsgBox("Klarer ikke å kopiere " & fs.FullName & vbCrLf & "til " & fs2.FullName & vbCrLf & vbCrLf & _
                    "Teknisk feilmelding: " & vbCrLf & ex.ToString, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Valnevik rapport")
                blnByggAvbrutt = True
                Exit Sub
            End Try
            'Med tom base
            Try
                ' xTest only adds progress message boxes and does not change what is built.
                If xTest Then MsgBox("Åpner Noklusdatabasen")
                AApneDB()
                ' Each ALTER TABLE has its own Try, so a column that already exists, or any other
                ' failure, skips only that column and the remaining columns are still attempted.
                SQLsetn = "Alter Table tblDiabDiagRPT Add Samtykke Text(10);"
                dbDRapp.Execute(SQLsetn)
            Catch ex As Exception

            End Try
            Try
                SQLsetn = "Alter Table tblDiabDiagRPT Add DiabType Text(10);"
                dbDRapp.Execute(SQLsetn)
            Catch ex As Exception

            End Try
            Try
                SQLsetn = "Alter Table tblDiabDiagRPT Add Fastlege Text(10);"
                dbDRapp.Execute(SQLsetn)
            Catch ex As Exception

            End Try
            Dim xLukk As Boolean = False
            Try
                If xTest Then MsgBox("Lukker Noklusdatabasen")
                ' Close failures are swallowed, so the status message below is written whenever
                ' the copy succeeded.
                LukkDB()
            Catch ex As Exception

            End Try


            SkrivStatus("Tom rapport-base bygget")
        Catch
            ' Any error not caught by the inner blocks is shown with its Err number and
            ' description, and End then terminates the whole application.
            Msg = "Feil nr. " & Str(Err.Number) & " oppsto: "
            Msg = Msg & Err.Description
            Msg = Msg & vbCrLf & vbCrLf
            Msg = Msg & "Prøv å starte på nytt! "

            MsgBox(Msg, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Feil ved bygging")
            End
        End Try

    End Sub

    ''' <summary>
    ''' Parses text of the form day.month.year by splitting at the first two dots, with no zero
    ''' padding: "5.3.2021" gives '5-3-2021' for PV, #3/5/2021# for ACC and {3/5/2021} for WM. If
    ''' IJSys matches no branch the result is never assigned and Nothing is returned.
    ''' </summary>
    Public Function ByggSQLDato_gml(ByVal DatoText As Object, ByVal IJSys As String) As String
        Dim FraPos As Integer
        Dim TilPos As Integer
        Dim Dato As String
        Dim Mnd As String
        Dim År As String

        If IJSys = "PV" Then

            FraPos = 1
            ' When there is no dot, InStr returns 0, the length given to Mid becomes negative and
            ' Mid raises an ArgumentException.
            TilPos = InStr(FraPos, DatoText, ".")
            Dato = Mid(DatoText, FraPos, TilPos - FraPos)
            FraPos = TilPos + 1
            TilPos = InStr(FraPos, DatoText, ".")
            Mnd = Mid(DatoText, FraPos, TilPos - FraPos)
            År = Mid(DatoText, TilPos + 1, Len(DatoText) - TilPos)
            ByggSQLDato_gml = "'" & Dato & "-" & Mnd & "-" & År & "'"
        End If
        Dim xFunnet As Boolean = False
        If IJSys = "WM" Or IJSys = "ACC" Then

            FraPos = 1
            TilPos = InStr(FraPos, DatoText, ".")
            Dato = Mid(DatoText, FraPos, TilPos - FraPos)
            FraPos = TilPos + 1
            TilPos = InStr(FraPos, DatoText, ".")
            Mnd = Mid(DatoText, FraPos, TilPos - FraPos)
            År = Mid(DatoText, TilPos + 1, Len(DatoText) - TilPos)
            If IJSys = "ACC" Then
                ByggSQLDato_gml = "#" & Mnd & "/" & Dato & "/" & År & "#"
            End If
            If IJSys = "WM" Then
                ByggSQLDato_gml = "{" & Mnd & "/" & Dato & "/" & År & "}"
            End If
        End If
        ' This branch is checked last, so when JSys equals PV, WM or ACC, its month-first quoted
        ' form replaces the earlier result.
        If IJSys = JSys Or IJSys = "W3" Then

            FraPos = 1
            TilPos = InStr(FraPos, DatoText, ".")
            Dato = Mid(DatoText, FraPos, TilPos - FraPos)
            FraPos = TilPos + 1
            TilPos = InStr(FraPos, DatoText, ".")
            Mnd = Mid(DatoText, FraPos, TilPos - FraPos)
            År = Mid(DatoText, TilPos + 1, Len(DatoText) - TilPos)
            ByggSQLDato_gml = "'" & Mnd & "/" & Dato & "/" & År & "'"
        End If
    End Function
    ''' <summary>
    ''' Day and month are padded to two digits, so 5 March 2021 gives {03/05/2021} for WM,
    ''' '05-03-2021' for PV, '05.03.2021' for SX, '03/05/2021' for JSys and W3, and #03/05/2021# for
    ''' ACC. An unknown system returns an empty string.
    ''' </summary>
    Public Function ByggSQLDato(ByVal DatoInn As Date, ByVal IJSys As String) As String
        Dim Dato As String
        Dim Mnd As String
        Dim År As String

        ByggSQLDato = ""

        Dato = DatoInn.Day.ToString
        Mnd = DatoInn.Month.ToString
        År = DatoInn.Year.ToString

        If Dato.Length = 1 Then Dato = "0" & Dato
        If Mnd.Length = 1 Then Mnd = "0" & Mnd
        If IJSys = "WM" Then
            ByggSQLDato = "{" & Mnd & "/" & Dato & "/" & År & "}"
        End If
        If IJSys = "PV" Then
            ByggSQLDato = "'" & Dato & "-" & Mnd & "-" & År & "'"
        End If
        If IJSys = "SX" Then
            ByggSQLDato = "'" & Dato & "." & Mnd & "." & År & "'"
        End If

        ' The checks are not exclusive; when JSys equals one of the fixed codes, whichever
        ' matching branch comes later decides the result.
        If IJSys = JSys Then
            ByggSQLDato = "'" & Mnd & "/" & Dato & "/" & År & "'"
        End If

        If IJSys = "W3" Then  'W3 OleDB
            ByggSQLDato = "'" & Mnd & "/" & Dato & "/" & År & "'"
        End If
        If IJSys = "ACC" Then
            ByggSQLDato = "#" & Mnd & "/" & Dato & "/" & År & "#"
        End If

    End Function


    Public Sub AApneDB()
        ' Retries the open up to ten times, waiting Vent(0.2), Vent(0.4) and so on up to Vent(1.8)
        ' between attempts. After the tenth failure it shows the error, resets the counter and
        ' returns, leaving dbDRapp as it was.
        FeilTeller = 0
        While True
            ' Each attempt creates a new DBEngine and uses its first workspace; passing False
            ' opens the database non-exclusively.
            Dim dbe As New DAO.DBEngine
            wrk = dbe.Workspaces(0)

            Try
                dbDRapp = wrk.OpenDatabase(strRappDBNavn, False)
            Catch Excpt As Exception
                Msg = "AApneDB " & FeilTeller & ": " & Err.Number & " "
                SkrivStatus(Msg & Err.Description)
                FeilTeller = FeilTeller + 1
                If FeilTeller < 10 Then
                    Vent(0.2 * FeilTeller)
                    Continue While
                Else
                    MsgBox("Feil ved åpning av VALNEVIK-databasen!" & vbCrLf & Excpt.ToString, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "VALNEVIK rapport")
                    FeilTeller = 0
                End If
            End Try

            ' Reached both after a successful open and after the tenth failure; retries skip it
            ' through Continue While.
            Exit While
        End While
    End Sub

    Public Sub ByggVelgLabData()
        ' All 14 slots start as "," so that every later entry is comma-delimited on both sides;
        ' only groups 1 to 13 are filled below, so slot 0 and IDLabNavn stay ",".
        For Lind = 0 To 13
            LabID(Lind) = ","
            IDLabNavn(Lind) = ","
        Next


        ' The collection must exist before IPFinnAlbumin, which adds every analysis to it through
        ' OppdaterAnalyser.
        AnalyseNavnSamling = New clsAnalyseNavn()

        Dim xEndr As Boolean = False
        Dim xData As Boolean = False
        Dim xFinnes As Boolean = False
        Dim xLabGruppe As Boolean = True

        Dim i As Integer

        IPFinnAlbumin()
        Dim xAlb As Boolean = False

        'slå opp i tblValgGruppeLab
        '0 = Ikke brukt,1=Biokjemi, 2=Hematologi, 3=Blodtransfusjon, 4=Mikrobiologi
        AApneSkjemaDB()

        Dim recValgGruppeLab As DAO.Recordset
        recValgGruppeLab = dbNOKL2skj.OpenRecordset("tblValgGruppeLab", DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Dim rec As DAO.Recordset = recValgGruppeLab
        ' MoveFirst is only called when there are rows, because DAO raises an error on MoveFirst
        ' over an empty recordset.
        If rec.RecordCount > 0 Then rec.MoveFirst()
        Do While Not rec.EOF
            If Not IsDBNull(rec.Fields("LabGruppe").Value) Then
                If IsNumeric(rec.Fields("LabGruppe").Value) Then
                    ' Rows whose LabGruppe is null, non-numeric or outside 1 to 13 are skipped.
                    ' ProveIDs are appended as text, so group 2 with ProveIDs 15 and 27 ends as
                    ' ",15,27,".
                    If (rec.Fields("LabGruppe").Value > 0) And (rec.Fields("LabGruppe").Value < 14) Then
                        If Not IsDBNull(rec.Fields("ProveID").Value) Then
                            If IsNumeric(rec.Fields("ProveID").Value) Then
                                LabID(rec.Fields("LabGruppe").Value) = LabID(rec.Fields("LabGruppe").Value) & CStr(rec.Fields("ProveID").Value) & ","
                            Else
                                LabID(rec.Fields("LabGruppe").Value) = LabID(rec.Fields("LabGruppe").Value) & rec.Fields("ProveID").Value & ","
                            End If
                        End If
                        ' The group is logged even when its ProveID was null and nothing was
                        ' appended.
                        LoggStatus("LabGruppe: " & rec.Fields("LabGruppe").Value & "LabID: " & LabID(rec.Fields("LabGruppe").Value))

                    End If
                End If
            End If
            rec.MoveNext()
        Loop
        rec.Close()
        rec = Nothing
        recValgGruppeLab = Nothing

        LukkSkjemaDB()
    End Sub
    ''' <summary>
    ''' Reads every ProveID and Navn from tblLabtxt, trims both and uppercases the name, and
    ''' replaces blanks with a single space before registering the pair. strAlbumin is reset to ","
    ''' and collects the names, not the IDs, that SjekkAlbumin accepts.
    ''' </summary>
    Public Sub IPFinnAlbumin()
        AApneSkjemaDB()

        ' The repeated DoEvents calls let the UI process messages while the recordset is opened,
        ' read and closed.
        System.Windows.Forms.Application.DoEvents()
        Dim Nr As String
        Dim Navn As String
        ' This local SQLsetn hides the module-level one, so the shared SQL text is left unchanged.
        Dim SQLsetn As String
        SQLsetn = "select ProveID, Navn from tblLabtxt; "

        recLabTxt = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        System.Windows.Forms.Application.DoEvents()

        strAlbumin = ","
        Dim rec As DAO.Recordset = recLabTxt
        If rec.RecordCount > 0 Then rec.MoveFirst()
        System.Windows.Forms.Application.DoEvents()
        Do While Not rec.EOF
            Navn = " "
            Nr = " "
            If Not IsDBNull(rec.Fields("ProveID").Value) Then Nr = CType(rec.Fields("ProveID").Value.ToString().Trim(), String)
            If Not IsDBNull(rec.Fields("Navn").Value) Then Navn = CType(rec.Fields("Navn").Value.ToString().Trim().ToUpper(), String)
            If Navn = "" Then Navn = " "
            If Nr = "" Then Nr = " "
            AnalyseNavnSamling.OppdaterAnalyser(Nr, Navn)
            If SjekkAlbumin(Navn) Then strAlbumin = strAlbumin & Navn & ","
            rec.MoveNext()
            System.Windows.Forms.Application.DoEvents()
        Loop
        rec = Nothing
        System.Windows.Forms.Application.DoEvents()
        recLabTxt.Close()
        System.Windows.Forms.Application.DoEvents()
        recLabTxt = Nothing
        System.Windows.Forms.Application.DoEvents()
        LukkSkjemaDB()
    End Sub

    ''' <summary>
    ''' Groups ANALYSES by ANALYSISID and takes MAX(ANALYSISNAME), so each ID appears once. Only
    ''' codes longer than two characters after SjkGuid are used. It appends codes, not names, to
    ''' strAlbumin without resetting it, and it relies on AnalyseNavnSamling already existing.
    ''' </summary>
    Public Sub W3FinnAlbumin()
        SQLsetn = "SELECT ANALYSISID, max(ANALYSISNAME) as MNavn FROM ANALYSES GROUP BY ANALYSISID ;"

        Dim Nr As Integer
        Dim Kode As String
        Dim Navn As String
        Dim DR As OleDbDataReader = Nothing

        Try

            ' The shared connection is opened only when closed and is closed again at the end of
            ' the sub.
            If ConnW3.State = ConnectionState.Closed Then ConnW3.Open()

            Dim kmd As New OleDbCommand(SQLsetn, ConnW3)
            DR = kmd.ExecuteReader()

        Catch ex As Exception
            ' On a query failure the error is shown, Application.ExitThread is called, the
            ' connection is closed and the sub returns before any rows are read.
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "W3_FinnAlbumin")
            Application.ExitThread()
            If ConnW3.State = ConnectionState.Open Then ConnW3.Close()
            Exit Sub
        End Try

        If Not IsDBNull(DR) Then
            While DR.Read()
                Nr = 0
                Kode = SjkGuid(DR("ANALYSISID"))
                Navn = " "
                If Kode.Length > 2 Then
                    If Not IsDBNull(DR("MNavn")) Then Navn = CType(DR("MNavn").ToString().Trim().ToUpper(), String)
                    If Navn = "" Then Navn = " "
                    AnalyseNavnSamling.OppdaterAnalyser(Kode, Navn)
                    If SjekkAlbumin(Navn) Then strAlbumin = strAlbumin & Kode & ","
                End If
            End While

        End If

        DR.Close()
        DR = Nothing

        If ConnW3.State = ConnectionState.Open Then ConnW3.Close()

        System.Windows.Forms.Application.DoEvents()

    End Sub
    ''' <summary>
    ''' Joins the contact, record and record-detail tables on their ID columns for the given contact
    ''' ID, which is concatenated into the SQL as a number. PAL supplies XSign.
    ''' </summary>
    Public Sub IPHentKartotekInfo(ByRef IPasID As Integer)
        SQLsetn = "SELECT rk.EtterNavn, rk.ForNavn, rk.FodtDato, rk.PersonNummer, rk.Kjonn, " & _
            "fl.PAL FROM IDSYS.REGKONTAKT rk, IDSYS.JOUKART k,IDSYS.JOUKARTA fl " & _
            "WHERE (fl.JouKartID=k.JouKartID) AND (rk.RegKontaktID = k.RegKontaktID) " & _
            "AND k.RegKontaktId=" & IPasID

        Dim Nr As Integer
        Dim Kode As String
        Dim DR As OleDbDataReader = Nothing

        Try
            ' On failure the error is shown and ExitThread is called, but execution continues with
            ' DR still Nothing.
            If ConnIP.State = ConnectionState.Closed Then ConnIP.Open()

            Dim kmd As New OleDbCommand(SQLsetn, ConnIP)
            DR = kmd.ExecuteReader()

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "IP_HentKartotekInfo")
            Application.ExitThread()
            If ConnIP.State = ConnectionState.Open Then ConnIP.Close()
        End Try

        blnFantPas = False
        blnListePas = False

        XSign = ""
        XNavn = ""
        XPasInit = ""
        ' #1/1/2050# marks an unknown birth date; the age and strFnr steps below are skipped while
        ' XFDato still holds it.
        XFDato = #1/1/2050#
        XKjonn = " "
        ' When no row matches, or the query failed, blnFantPas stays False and the defaults set
        ' above remain. When several rows match, the values from the last row are kept.
        Do While DR IsNot Nothing AndAlso DR.Read()
            blnFantPas = True
            Kode = ""

            Nr = 0

            XSign = ""
            XSign = CType(SjkTxt(DR("PAL")).ToString(), String)
            ' The patient counts as listed when PAL is not blank.
            If XSign.Trim.Length > 0 Then blnListePas = True


            '<--ett felt splittes til to felt
            XNavn = SjkTxt(DR("FORNAVN")).Trim
            If Len(XNavn) > 0 Then
                ' Initials come from FinnInit on the first name followed by FinnInit on the last
                ' name; a single space is used when both are empty.
                XPasInit = FinnInit(XNavn)
            End If
            XNavn = SjkTxt(DR("ETTERNAVN")).Trim
            If Len(XNavn) > 0 Then XPasInit = XPasInit & FinnInit(XNavn)
            If Len(XPasInit) = 0 Then XPasInit = " "

            ' The display name is "Last, First", cut to 40 characters: last name "Ab" and first
            ' name "Cd" give "Ab, Cd", and an empty last name gives just "Cd".
            XNavn = SjkTxt(DR("ETTERNAVN")).Trim
            If Len(XNavn) > 0 Then XNavn = XNavn & ", "
            XNavn = XNavn & SjkTxt(DR("FORNAVN")).Trim
            If Len(XNavn) > 40 Then
                XNavn = Left(XNavn, 40)
            End If
            If Len(XNavn) = 0 Then XNavn = " "

            XFDato = SjkDato(DR("FODTDATO"))

            AldMnd = 0
            If XFDato <> #1/1/2050# Then
                If XEndrDato <> #1/1/2050# Then
                    ' Age is counted in whole months up to XEndrDato, or to XRegDato when
                    ' XEndrDato holds the unknown marker.
                    AldMnd = HeleMaaneder(XFDato, XEndrDato)
                Else
                    AldMnd = HeleMaaneder(XFDato, XRegDato)
                End If
                ' A negative month count has 1200 months, that is 100 years, added to it.
                If AldMnd < 0 Then AldMnd = AldMnd + 1200
            End If
            strFnr = ""
            If (XFDato <> #1/1/2050#) Then
                ' strFnr is the birth date as ddMMyy followed by PersonNummer; a birth on 5 March
                ' 1990 gives "050390" followed by that number.
                strFnr = (XFDato.ToString("ddMMyy"))
                strFnr = strFnr & SjkTxt(DR("PersonNummer")).Trim
            End If
            '<--ett felt splittes til to felt

            XKjonn = SjkTxt(DR("KJONN")).Trim
            ' Only the first character of the gender text is kept, and a single space is used when
            ' it is empty.
            If XKjonn.Length > 1 Then XKjonn = XKjonn.Substring(0, 1)
            If XKjonn.Length = 0 Then XKjonn = " "

        Loop

        If DR IsNot Nothing Then DR.Close()
        DR = Nothing

        If ConnIP.State = ConnectionState.Open Then ConnIP.Close()

    End Sub


    Public Sub W3HentKartotekInfo(ByRef strPasID As String)

        ' strPasID is ByRef, so trimming here also trims the caller's variable.
        strPasID = strPasID.Trim()
        SQLsetn = "select LASTNAME, FIRSTNAME, BIRTHDATE, GENDER, " _
            & "PERSONALID, LISTEDDOC, LISTEDPATIENT from PATIENTS where PATIENTID = ? "


        Dim Nr As Integer
        Dim Kode As String
        Dim DR As OleDbDataReader = Nothing

        Try

            If ConnW3.State = ConnectionState.Closed Then ConnW3.Open()

            Dim kmd As New OleDbCommand(SQLsetn, ConnW3)
            ' OleDb binds the "?" placeholder by position, so this single parameter supplies
            ' PATIENTID.
            kmd.Parameters.AddWithValue("PATIENTID", strPasID)
            DR = kmd.ExecuteReader()

        Catch ex As Exception
            ' Only a message is shown; DR stays Nothing, the reading block is skipped and the
            ' defaults below remain.
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "W3_HentKartotekInfo")
        End Try

        blnFantPas = False
        blnListePas = False

        XKjonn = " "
        ' These defaults differ slightly from the other source: strFnr starts as a space rather
        ' than an empty string.
        strFnr = " "
        AldMnd = 0
        XFDato = #1/1/2050#
        XPasInit = " "
        XNavn = " "
        XSign = " "
        Kode = " "
        Nr = 0
        If Not IsDBNull(DR) Then
            If Not DR Is Nothing Then

                Do While DR.Read()
                    blnFantPas = True

                    XSign = ""
                    XSign = CType(SjkTxt(DR("LISTEDDOC").ToString()), String)
                    If XSign.Trim.Length > 0 Then
                        ' Here the patient is listed only when LISTEDDOC is not blank and SjkBool
                        ' reads LISTEDPATIENT as true.
                        If SjkBool(DR("LISTEDPATIENT")) Then blnListePas = True
                    End If


                    '<--ett felt splittes til to felt
                    XNavn = SjkTxt(DR("FIRSTNAME")).ToString.Trim
                    If Len(XNavn) > 0 Then
                        XPasInit = FinnInit(XNavn)
                    End If
                    ' The last name is uppercased for its initial, while the display name below
                    ' keeps the original case.
                    XNavn = SjkTxt(DR("LASTNAME")).ToString.ToUpper.Trim
                    If Len(XNavn) > 0 Then XPasInit = XPasInit & FinnInit(XNavn)
                    If Len(XPasInit) = 0 Then XPasInit = " "

                    XNavn = SjkTxt(DR("LASTNAME")).Trim
                    If Len(XNavn) > 0 Then XNavn = XNavn & ", "
                    XNavn = XNavn & SjkTxt(DR("FIRSTNAME")).ToString.Trim
                    If Len(XNavn) > 40 Then
                        XNavn = Left(XNavn, 40)
                    End If
                    If Len(XNavn) = 0 Then XNavn = " "

                    XFDato = SjkDato(DR("BIRTHDATE"))

                    AldMnd = 0
                    If XFDato <> #1/1/2050# Then
                        If XEndrDato <> #1/1/2050# Then
                            AldMnd = HeleMaaneder(XFDato, XEndrDato)
                        Else
                            AldMnd = HeleMaaneder(XFDato, XRegDato)
                        End If
                        If AldMnd < 0 Then AldMnd = AldMnd + 1200
                    End If
                    strFnr = ""
                    If (XFDato <> #1/1/2050#) Then
                        strFnr = (XFDato.ToString("ddMMyy"))
                        strFnr = strFnr & SjkTxt(DR("PERSONALID"))
                    End If
                    '<--ett felt splittes til to felt

                    XKjonn = Trim(CType((SjkNum(DR("GENDER"))).ToString(), String))
                    If XKjonn.Length > 1 Then XKjonn = XKjonn.Substring(0, 1)
                    If XKjonn.Length = 0 Then XKjonn = " "

                Loop

            End If
        End If

        ' Close is wrapped in a Try because DR is still Nothing when the query failed.
        Try
            DR.Close()
            DR = Nothing
        Catch ex As Exception

        End Try
        If ConnW3.State = ConnectionState.Open Then ConnW3.Close()

    End Sub

End Module
