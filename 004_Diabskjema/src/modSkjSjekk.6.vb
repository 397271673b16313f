' Turns a captured screen text into a patient identity and a signer, checks the patient against
' the journal database, and prepares the diabetes form header. FrameParam is split on '#' into a
' patient part and a signer part. The patient part yields the name, the birth date and an optional
' five-digit personal number. These feed a chain of OleDb queries that all share oConnOleDb and
' the SQLsetn text: register ID and gender, then diagnosis codes, then either a fallback signer or
' a signer found by card name, and then the HPR identifier. Results go into module fields, and
' blnStoppSkjema goes False only when every step has passed.
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization 'Trengs for å sette norsk datoformat

Partial Public Module modSkjSjekk

    ''' <summary>
    ''' Reads patient name, birth date and personal number from FrameParam and finds the patient's
    ''' RegkontaktID. Refuses patients under 18 or without a diabetes code, then fills the PeldevioDiab
    ''' header and finds LegeSign and mHPR. Results are left in the module fields. With AutoTrigget
    ''' True no message boxes are shown.
    ''' </summary>
    Private Sub HentInfodocPas()
        'Pasientinformasjon - hentes fra innlest bilde av skjermbildet

        mPasID = ""
        mPasNavn = ""
        mFDato = Now()
        mPasKjonn = ""

        Dim mPasDate As String = ""
        Dim FodtDato As DateTime

        LoggStatus("Henter tekststreng fra skjermbilde...")
        ' FrameParam is read only after this call. On the machine names checked next it is then
        ' overwritten with a fixed sample string, so all the parsing below runs on that text
        ' instead.
        HentCaptionTxtID()

        If Environment.MachineName = "dev-laptop.example" Or Environment.MachineName = "2003SERVER" Or Environment.MachineName = "test-laptop.example" Then
            FrameParam = "Per Pasient (24.01.1945)#Infodoc  Plenario Test Bruker"
        End If

        ' The stop flag is raised before any check, so every Exit Sub and every refusal below
        ' leaves it True. Only the last step of the successful path lowers it.
        blnStoppSkjema = True

        ' A text such as "##" counts as empty here, because the check trims it and removes every
        ' '#' first.
        If FrameParam.Trim.Replace("#", "") = "" Then
            LoggStatus("Tom tekststreng fra skjermbilde")
            Exit Sub
        End If

        ' When True, the signer must later be found from the database, because the screen text
        ' gave no user part.
        Dim NoLogonInfo As Boolean = False 'Tilstand satt for å varsle om manglende bruker-info (s.k. fallback)

        ' "patient#x#signer" gives three parts with the signer taken from the third, and
        ' "patient#signer" gives two. Any other count leaves Medarbeider and LegeSign as they were
        ' and NoLogonInfo False, so the card-name lookup later uses whatever LegeSign already
        ' held.
        Dim ArrayFame As String() = FrameParam.Split(CChar("#"))

        If ArrayFame.Length = 3 Then
            'Fullstendig info om pasient og bruker.
            Medarbeider = True
            LegeSign = ArrayFame(2)
            ' One pass turns each pair of spaces into one space, so three spaces in a row still
            ' end up as two.
            LegeSign = LegeSign.Replace("  ", " ") 'Ev. dobbel blank som følge av RFID-kortets innhold.
        ElseIf ArrayFame.Length = 2 Then
            Medarbeider = False
            ' A blank signer part after the '#' is handled like missing logon info and leads to
            ' the fallback lookups further down.
            If Not ArrayFame(1).Trim = "" Then
                LegeSign = ArrayFame(1)
                LegeSign = LegeSign.Replace("  ", " ") 'Ev. dobbel blank som følge av ev. RFID-kortets innhold.
            Else
                LoggStatus("Funnet pasientID fra skjermbilde, men brukerinfo mangler.")
                NoLogonInfo = True
            End If
        End If

        ' One connection object serves every query in this method. Each query opens it only if it
        ' is closed.
        oConnOleDb = GetInfodocConnection()

        'Analyserer strengen:
        Dim tString As String = ""

        tString = ArrayFame(0)

        Dim ElementNr As Integer = 0

        ' InStr is 1-based and returns 0 when there is no "(". With 0, the Mid below reads from
        ' the start of the string.
        ElementNr = InStr(tString, "(") 'Finner plassen til startparentesen før fødselsdatoen

        Try
            ' For "A (x) (dd.mm.yyyy)" the first "(" is at position 3, and "x) (dd.mm." does not
            ' parse as a date, so the Catch tries the next "(".
            Dim testcap As DateTime = DateTime.Parse(Mid(tString, ElementNr + 1, 10), nfno) 'Sjekker datoformatet etter første parentes.
        Catch ex As Exception

            'Første parentes inneholdt ikke fødselsdatoen, vi ser etter neste startparentes:
            Dim NesteSt As String = Mid(tString, ElementNr + 1)
            ' InStr on the remainder "x) (dd.mm.yyyy)" returns 4, and adding that to 3 gives 7,
            ' the absolute position of the second "(". The date then starts at position 8.
            ElementNr += InStr(NesteSt, "(") 'Nå sitter vi med posisjonen til startparentesen for fødselsdato

            Try
                Dim testcap As DateTime = DateTime.Parse(Mid(tString, ElementNr + 1, 10), nfno)
            Catch exc As Exception
                'Ugyldig dato, varsler og faller ut.
                If AutoTrigget = False Then MsgBox("Finner ikke gyldig fødselsdato på pasienten.", MsgBoxStyle.Critical, "VALNEVIK Diabetesskjema")
                ' Leaving here happens before any database query, so the form stays stopped.
                Exit Sub 'Main
            End Try

        End Try

        Try 'Finner pasientnavn
            ' The name is everything in front of the parenthesis that holds the date, trimmed.
            ' When ElementNr is 0, Left gets -1 and throws, and mPasNavn stays empty.
            mPasNavn = Trim(Left(tString, ElementNr - 1))
        Catch ex As Exception
            'Error
            If AutoTrigget = False Then MsgBox("Finner ikke pasientens navn på forventet sted i strenger: " & tString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
        End Try

        Try 'Finner fødselsdato
            ' Takes the ten characters after "(" and drops spaces and hyphens. A date already
            ' written as dd.mm.yyyy passes through unchanged.
            mPasDate = Left(Mid(tString, ElementNr + 1), 10).Replace(" ", "").Replace("-", "")
        Catch ex As Exception
            'Error
            If AutoTrigget = False Then MsgBox("Finner ikke pasientens fødselsdato på forventet sted i strengen: " & tString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
        End Try

        Try
            'Den interne datoen skal være mm/dd/åååå
            FodtDato = DateTime.Parse(mPasDate.Substring(3, 2) + "/" + mPasDate.Substring(0, 2) + "/" + mPasDate.Substring(6, 4), nfe)
        Catch ex As Exception
            If AutoTrigget = False Then MsgBox("Fødselsdato avviker fra formatet dd.mm.åååå: " & mPasDate, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
        End Try

        Dim tCustomerNr As String = ""

        Try 'Finner personnummeret (5 siffer) etter fødselsdatoen.
            ' With "(dd.mm.yyyy 12345)", "(" sits at ElementNr, the date fills the next ten
            ' places, a space follows, and the five digits start at ElementNr+12. With
            ' "(dd.mm.yyyy)" alone, Mid starts past the ")" and yields "", since Mid returns an
            ' empty string rather than failing beyond the end.
            tCustomerNr = Trim(Mid(tString, ElementNr + 12, 5)).Replace(")", "")
        Catch ex As Exception
        End Try

        ' Only a result of exactly five characters selects the personal-number query. Anything
        ' shorter falls back to matching on the parsed name.
        If tCustomerNr.Length = 5 Then

            LoggStatus("Pasienten identifiseres med fødselsdato og personnummer.")
            SQLsetn = "SELECT Kjonn, RegkontaktID FROM IDSYS.REGKONTAKT " & _
                    "WHERE FodtDato=? AND PersonNummer=? and InftypeID=401"

        Else

            LoggStatus("Pasienten identifiseres med fødselsdato og navn.")
            SQLsetn = "SELECT Kjonn, RegkontaktID FROM IDSYS.REGKONTAKT " & _
                "WHERE FodtDato=? AND Navn=? AND InfTypeID=401"

        End If

        Dim dbCmd As OleDbCommand
        Dim dbread As OleDbDataReader

        Try
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()

            dbCmd = New OleDbCommand(SQLsetn, oConnOleDb)
            ' OleDb binds "?" parameters by position, so the birth date must be added before the
            ' number or the name. The date goes in as a yyyyMMdd string.
            dbCmd.Parameters.AddWithValue("?", FodtDato.ToString("yyyyMMdd"))
            If tCustomerNr.Length = 5 Then
                dbCmd.Parameters.AddWithValue("?", tCustomerNr)
            Else
                dbCmd.Parameters.AddWithValue("?", mPasNavn)
            End If

            dbread = dbCmd.ExecuteReader

        Catch ex As Exception
            'OleDbCommand eller Datareader ble ikke etablerte korrekt
            If AutoTrigget = False Then MsgBox(ex.ToString & vbNewLine & "Failing query: " & vbNewLine & SQLsetn, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")

            If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
            Exit Sub 'Main
        End Try


        ' If several rows match, the loop keeps the gender and ID from the last row read.
        While dbread.Read
            If Not IsDBNull(dbread("Kjonn")) Then mPasKjonn = dbread("Kjonn")
            If Not IsDBNull(dbread("RegkontaktID")) Then mPasID = dbread("RegkontaktID").ToString
        End While

        LoggStatus("Pasientens databaseidentitet: " & mPasID)

        ' With AutoTrigget True, an empty mPasID does not stop here, and the later queries run
        ' with an empty ID.
        If AutoTrigget = False Then
            If mPasID.Trim = "" Then
                If AutoTrigget = False Then MsgBox("Klarte ikke å finne database ID-nummer på pasient. Spørringen som ble kjørt mot arkivet: " & vbNewLine & SQLsetn, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                dbread.Close()
                If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
                Exit Sub 'MAIN
            End If
        End If

        dbread.Close()
        dbread = Nothing
        If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()

        ' The gender code is upper-cased and "F" is mapped to "K". Any other value passes through
        ' unchanged.
        mPasKjonn = UCase(mPasKjonn)
        If mPasKjonn = "F" Then mPasKjonn = "K"

        ' The parsed birth date is published to the module only after the register lookup has run.
        mFDato = FodtDato

        ' The 18th birthday is compared with today, so a patient counts as 18 from that day on.
        ' The End below stops the whole application, also when AutoTrigget is True, so nothing
        ' after it runs for a younger patient.
        If FodtDato.AddYears(18) > Now Then
            'Skjemaet skal bare brukes for pasienter over 18 år.
            If AutoTrigget = False Then
                ' The notice is modal, on top and centred, so the End below runs only after the
                ' user closes it.
                Dim frmOK As New frmOK
                frmOK.Label1.Text = "Pasienten er yngre enn 18 år." & vbNewLine & "VALNEVIK diabetesskjema blir derfor ikke åpnet."
                frmOK.TopMost = True
                frmOK.StartPosition = FormStartPosition.CenterScreen
                frmOK.Refresh()
                frmOK.ShowDialog()
            End If
            End
        End If

        '2. Sjekk om Pasientjournal inneholder koder relevante for diabetes.
        SQLsetn = "Select ContactType.JouNotatId As ContactID, IDSYS.JOUKART.RegKontaktID As PatientID, IDSYS.SYSUSER.SysUserID As Signature, " & _
                "CONVERT(datetime,CONVERT(varchar, IDSYS.JouHend.HendDatetm, 112),0) As HendDatetm, IDSYS.JouDiagnose.Value As ICPCNR, IDSYS.JouDiagnose.ValueText, Classification_JouInfType_Id As VER  " & _
                "FROM IDSYS.JouDiagnose INNER Join IDSYS.JOUNOTAT on IDSYS.JOUNOTAT.JouNotatID = IDSYS.JouDiagnose.JouNotat_Id " & _
                    "INNER Join IDSYS.JouHend On IDSYS.JouHend.JouHendID = IDSYS.JOUNOTAT.JouHend_Id " & _
                    "INNER Join IDSYS.JOUKART on IDSYS.JOUKART.JourID = IDSYS.JouHend.Jou_Id " & _
                    "INNER Join IDSYS.SYSEVENTLINK On IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id And IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id " & _
                    "INNER Join IDSYS.SYSEVENT On IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID " & _
                    "INNER Join" & _
                        "(SELECT IDSYS.JouNotat.JouNotatId, MIN(IDSYS.SYSEVENT.SySEventID) AS SysEventID FROM IDSYS.JouNotat " & _
                            "INNER Join IDSYS.JouHend On IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID " & _
                            "INNER Join IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id And IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id " & _
                            "INNER Join IDSYS.SYSEVENT On IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID " & _
                                "WHERE SysEventType = 64 " & _
                                    "GROUP BY IDSYS.JouNotat.JouNotatId " & _
                        ") AS minEvent ON IDSYS.SYSEVENT.SysEventID=minEvent.SysEventID And IDSYS.JouNotat.JouNotatId = minEvent.JouNotatId " & _
                    "INNER Join IDSYS.SYSSESSION On IDSYS.SYSEVENT.SysSession_Id = IDSYS.SYSSESSION.SysSessionID " & _
                    "INNER JOIN IDSYS.SYSUSER On IDSYS.SYSSESSION.User_Id = IDSYS.SYSUSER.SysUserID " & _
                    "Left OUTER JOIN " & _
                    "(Select DISTINCT IDSYS.JouNotat.JouNotatId, IDSYS.InfContact.Name FROM IDSYS.InfContact " & _
                    "INNER JOIN IDSYS.JouHend ON IDSYS.InfContact.InfContactID = IDSYS.JouHend.ConsType_InfContact_Id " & _
                    "INNER JOIN IDSYS.JouNotat ON IDSYS.JouHend.JouHendID = IDSYS.JouNotat.JouHend_Id " & _
                    ") AS ContactType ON ContactType.JouNotatId = IDSYS.JouNotat.JouNotatId " & _
                    "Inner Join IDSYS.REGKONTAKT ON IDSYS.JOUKART.RegKontaktID=IDSYS.REGKONTAKT.RegKontaktID " & _
                "WHERE INFTypeID = '401' and IDSYS.JOUKART.RegKontaktID = ?"


        ' The diagnosis query returns one row per diagnosis on the patient's journal notes. Each
        ' note is joined only to its lowest-numbered event of type 64 through the minEvent
        ' subquery. The only parameter is mPasID.
        Try
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()

            dbCmd = New OleDbCommand(SQLsetn, oConnOleDb)
            dbCmd.Parameters.AddWithValue("?", mPasID)

            dbread = dbCmd.ExecuteReader

        Catch ex As Exception
            'OleDbCommand eller Datareader ble ikke etablerte korrekt
            If AutoTrigget = False Then MsgBox(ex.ToString & vbNewLine & "Failing query: " & vbNewLine & SQLsetn, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
            Exit Sub 'Main
        End Try

        Dim jaDiabetikk As Boolean = False 'TRUE indikerer at pasienten har en eller flere koder indikerende diabetes
        LoggStatus("Henter diagnoser: " & SQLsetn)
        LoggStatus("Prosesserer diagnosekoder")
        ' The loop stops at the first diabetes code. Rows with a null code or a null VER are
        ' skipped.
        While dbread.Read
            If Not IsDBNull(dbread("ICPCNR")) Then
                LoggStatus("Diagnoseversjon: " & dbread("VER") & ", Kode: " & dbread("ICPCNR"))

                If Not IsDBNull(dbread("VER")) Then
                    If dbread("VER") = 2 Then 'ICD-10 koder.
                        ' Codes are compared after ToString, upper-casing and removing spaces, so
                        ' "e 11.9" becomes "E11.9" and matches the E11 prefix.
                        If dbread("ICPCNR").ToString.ToUpper.Replace(" ", "").StartsWith("E10") Or dbread("ICPCNR").ToString.ToUpper.Replace(" ", "").StartsWith("E11") Or dbread("ICPCNR").ToString.ToUpper.Replace(" ", "").StartsWith("E12") Or dbread("ICPCNR").ToString.ToUpper.Replace(" ", "").StartsWith("E13") Or dbread("ICPCNR").ToString.ToUpper.Replace(" ", "").StartsWith("E14") Then
                            jaDiabetikk = True
                            Exit While 'Vi har diagnose, gå ut og starte skjema.
                        End If
                    Else 'ICPC-koder
                        ' Any VER other than 2 is checked against the ICPC prefixes T90 and T89,
                        ' using the same normalisation.
                        If dbread("ICPCNR").ToString.ToUpper.Replace(" ", "").StartsWith("T90") Or dbread("ICPCNR").ToString.ToUpper.Replace(" ", "").StartsWith("T89") Then
                            jaDiabetikk = True
                            Exit While 'Vi har diagnose, gå ut og starte skjema.
                        End If
                    End If
                End If
            End If
        End While

        ' The reader and the connection are closed before any form controls are touched.
        dbread.Close()
        dbread = Nothing
        If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()

        ' Without a matching code, the header is not filled and blnStoppSkjema stays True.
        If jaDiabetikk = False Then
            LoggStatus("Ingen diabeteskode funnet på denne pasienten.")

            If AutoTrigget = False Then
                Dim frmOK As New frmOK
                frmOK.Label1.Text = "Pasienten har ingen diabetesdiagnose." & vbNewLine & "VALNEVIK diabetesskjema blir derfor ikke åpnet."
                frmOK.TopMost = True
                frmOK.StartPosition = FormStartPosition.CenterScreen
                frmOK.Refresh()
                frmOK.ShowDialog()
            End If

        Else

            ' The date is rebuilt from FodtDato, so the header shows dd.MM.yyyy whatever
            ' separators the screen text used.
            mPasDate = FodtDato.ToString("dd.MM.yyyy")

            ' DateDiff by year subtracts calendar years only. The age shown therefore goes up on 1
            ' January, not on the birthday.
            PeldevioDiab.DefInstance.tlblFodt.Text = mPasDate & "  (" & DateDiff(DateInterval.Year, FodtDato, Now) & " år)"

            PeldevioDiab.DefInstance.tlblNavn.Text = mPasNavn.Trim

            ' The fallback tries the patient's primary doctor (PAL) first and then the signer of
            ' the newest journal note. Whichever of these yields a signature is then used to look
            ' up mHPR.
            If NoLogonInfo Then 'Denne tilstanden ble satt over, dette er fallbackrutine.
                'Brukerinfo mangler. Vi sjekker først hvem som er registrert som pasientens primærlege.
                SQLsetn = "SELECT IDSYS.REGKONTAKT.RegKontaktID as PatientID, IDSYS.REGKONTAKT.EtterNavn as LastName, " & _
                "IDsys.RegKontakt.ForNavn + ' ' + IDsys.RegKontakt.MellomNavn as FirstName, " & _
                "IDSYS.REGKONTAKT.FodtDato as DOB, IDSYS.REGKONTAKT.PersonNummer as PersonalID, " & _
                "ADR.Adresse as Address, ADR.Post as PostalCode, " & _
                "IDSYS.REGKONTAKT.Kjonn as Gender, IDSYS.JOUKARTA.PAL as CareProviderID, IDSYS.JOUKART.Lege, '' as Listed, '' as Status  " & _
                "FROM IDSYS.REGKONTAKT INNER JOIN IDSYS.INFTYPE ON IDSYS.REGKONTAKT.InfTypeID = IDSYS.INFTYPE.InfTypeID " & _
                "Left Outer Join (SELECT MAX(RegKontaktID) as RegKontaktID, MAX(Adresse) as Adresse, MAX(Post)as Post, MAX(EndretDato) as EndretDato " & _
                "FROM IDSYS.REGKONTAKTADR group by RegKontaktID) as ADR  ON IDSYS.REGKONTAKT.RegKontaktID = ADR.RegKontaktID " & _
                "Left outer join IDSYS.JOUKART ON IDSYS.REGKONTAKT.RegKontaktID = IDSYS.JOUKART.RegKontaktID " & _
                "LEFT OUTER JOIN IDSYS.JOUKARTA ON IDSYS.JOUKARTA.JouKartID=IDSYS.JOUKART.JouKartID " & _
                "LEFT OUTER JOIN IDSYS.SYSUSER ON IDSYS.SYSUSER.Signature = IDSYS.JOUKARTA.PAL " & _
                "WHERE IDSYS.Inftype.Beskrivelse like 'Pasient' AND IDSYS.REGKONTAKT.RegKontaktID=?"

                ' The primary-doctor query uses the same single mPasID parameter as the diagnosis
                ' query.
                Try
                    If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()

                    dbCmd = New OleDbCommand(SQLsetn, oConnOleDb)
                    dbCmd.Parameters.AddWithValue("?", mPasID)

                    dbread = dbCmd.ExecuteReader

                Catch ex As Exception
                    'OleDbCommand eller Datareader ble ikke etablerte korrekt
                    If AutoTrigget = False Then MsgBox(ex.ToString & vbNewLine & "Failing query: " & vbNewLine & SQLsetn, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                    If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
                    Exit Sub 'Main
                End Try

                While dbread.Read

                    ' A "!" in the signature is turned into "x" before LegeSign is used. The loop
                    ' ends at the first row that leaves LegeSign non-empty.
                    If Not IsDBNull(dbread("CareProviderID")) Then LegeSign = dbread("CareProviderID").ToString.Trim.Replace("!", "x")

                    If Not LegeSign = "" Then
                        NoLogonInfo = False 'Vi har nå brukerinformasjon.
                        Exit While 'Stopper løkke hvis LegeSign er fyllt ut fra primærlege.
                    End If

                End While

                ' Only the reader is closed here. The connection stays open and is reused by the
                ' next query, which opens it only if closed.
                dbread.Close() 'Lukker forrige søkning.

                'Ingen primærlege funnet: vi bruker signaturen på pasientens siste journalnotat.
                If NoLogonInfo Then

                    ' The note query is sorted by event time, newest first. The first non-empty
                    ' signature read is therefore the one from the latest note.
                    SQLsetn = "SELECT IDSYS.JouKart.RegKontaktID AS PatientID, IDSYS.JouHend.HendDatetm AS xDate, " &
                                "SUBSTRING(CONVERT(VARCHAR(5),IDSYS.JouHend.HendDatetm,114), 1, 2) AS xHour, " &
                                "SUBSTRING(CONVERT(VARCHAR(5),IDSYS.JouHend.HendDatetm,114), 4, 2) AS xMinute, " &
                                "IDSYS.JouNotat.JouNotatId AS ContactID, IDSYS.SYSUSER.Signature, " &
                                "IDSYS.SYSUSER.Signature as CareProviderID, ISNULL(ContactType.Name, '') AS ContactType " &
                                    "FROM IDSYS.JouNotat " &
                                        "INNER JOIN IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID " &
                                        "INNER JOIN IDSYS.JouKart ON IDSYS.JouKart.Jourid = IDSYS.JouNotat.Jou_Id " &
                                        "INNER JOIN IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id " &
                                        "AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id " &
                                        "INNER JOIN IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID " &
                                        "INNER JOIN " &
                                            "( SELECT IDSYS.JouNotat.JouNotatId, MIN(IDSYS.SYSEVENT.SySEventID) AS SysEventID " &
                                                "FROM IDSYS.JouNotat " &
                                                "INNER JOIN IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID " &
                                                "INNER JOIN IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id " &
                                                "AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id " &
                                                "INNER JOIN IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID " &
                                                    "WHERE(SysEventType = 64) " &
                                                    "GROUP BY IDSYS.JouNotat.JouNotatId " &
                                        ") AS minEvent ON IDSYS.SYSEVENT.SysEventID=minEvent.SysEventID AND IDSYS.JouNotat.JouNotatId = minEvent.JouNotatId " &
                                        "INNER JOIN  " &
                                        "IDSYS.SYSSESSION ON IDSYS.SYSEVENT.SysSession_Id = IDSYS.SYSSESSION.SysSessionID " &
                                        "INNER JOIN IDSYS.SYSUSER ON IDSYS.SYSSESSION.User_Id = IDSYS.SYSUSER.SysUserID " &
                                        "LEFT OUTER JOIN  " &
                                            "( SELECT DISTINCT IDSYS.JouNotat.JouNotatId, IDSYS.InfContact.Name " &
                                                "FROM IDSYS.InfContact " &
                                                "INNER JOIN IDSYS.JouHend ON IDSYS.InfContact.InfContactID = IDSYS.JouHend.ConsType_InfContact_Id " &
                                                "INNER JOIN  " &
                                                "IDSYS.JouNotat ON IDSYS.JouHend.JouHendID = IDSYS.JouNotat.JouHend_Id " &
                                            ") AS ContactType ON ContactType.JouNotatId = IDSYS.JouNotat.JouNotatId " &
                                                "WHERE IDSYS.JouKart.RegKontaktID=? AND (IDSYS.SYSEVENT.SysEventType = 64) " &
                                                "ORDER BY IDSYS.JouHend.HendDatetm DESC"

                    Try
                        If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()

                        dbCmd = New OleDbCommand(SQLsetn, oConnOleDb)
                        dbCmd.Parameters.AddWithValue("?", mPasID)

                        dbread = dbCmd.ExecuteReader

                    Catch ex As Exception
                        'OleDbCommand eller Datareader ble ikke etablerte korrekt
                        If AutoTrigget = False Then MsgBox(ex.ToString & vbNewLine & "Failing query: " & vbNewLine & SQLsetn, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                        If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
                        Exit Sub 'Main
                    End Try

                    While dbread.Read

                        ' The same "!"-to-"x" replacement as for the primary doctor applies here.
                        If Not IsDBNull(dbread("Signature")) Then LegeSign = dbread("Signature").ToString.Trim.Replace("!", "x")

                        If Not LegeSign = "" Then
                            Exit While 'Stopper løkke hvis LegeSign er fyllt ut.
                        End If

                    End While

                    dbread.Close()

                End If
                '============================================================================================================================================================
                'Vi henter inn HPR-nummeret for gitt signatur for bruk i skjemaet.

                SQLsetn = "SELECT b.Signature, a.Identifikasjon FROM IDSYS.REGKONTAKT a " &
                    "INNER JOIN IDSYS.SYSUSER b ON a.RegKontaktID = b.RegContact_Id " &
                    "WHERE b.Signature like ? or b.Signature like ?"

                ' The identifier lookup tries the signature both as it is and with a trailing "!",
                ' through two positional LIKE parameters in that order.
                Try
                    If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()

                    dbCmd = New OleDbCommand(SQLsetn, oConnOleDb)
                    dbCmd.Parameters.AddWithValue("?", LegeSign.Trim)
                    dbCmd.Parameters.AddWithValue("?", LegeSign.Trim & "!")

                    dbread = dbCmd.ExecuteReader

                Catch ex As Exception
                    'OleDbCommand eller Datareader ble ikke etablerte korrekt
                    If AutoTrigget = False Then MsgBox(ex.ToString & vbNewLine & "Failing query: " & vbNewLine & SQLsetn, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                    If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
                    Exit Sub 'Main
                End Try

                While dbread.Read

                    ' If several rows match, the last one read sets mHPR. If no row matches, mHPR
                    ' keeps whatever value it held before.
                    If Not IsDBNull(dbread("Identifikasjon")) Then mHPR = dbread("Identifikasjon")

                End While

                dbread.Close()

            Else 'NoLogonInfo = False. Brukerinfo ble lest fra skjermbildet.
                'Vi søker å se om navn fra sign-kort gir treff.

                SQLsetn = "SELECT b.Signature, a.Identifikasjon FROM IDSYS.REGKONTAKT a " &
                    "INNER JOIN IDSYS.SYSUSER b ON a.RegKontaktID = b.RegContact_Id " &
                    "WHERE Replace(a.Navn, ' ','') like ?"

                ' The card name is matched against register names with spaces removed on both
                ' sides. "A  B" from the card therefore matches a stored "A B".
                Try
                    If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()

                    dbCmd = New OleDbCommand(SQLsetn, oConnOleDb)
                    dbCmd.Parameters.AddWithValue("?", LegeSign.Trim.Replace(" ", ""))

                    dbread = dbCmd.ExecuteReader

                Catch ex As Exception
                    'OleDbCommand eller Datareader ble ikke etablerte korrekt
                    If AutoTrigget = False Then MsgBox(ex.ToString & vbNewLine & "Failing query: " & vbNewLine & SQLsetn, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                    If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
                    Exit Sub 'Main
                End Try

                While dbread.Read

                    ' On a match, LegeSign is replaced by the database signature, so later code
                    ' sees a signature rather than the card name.
                    If Not IsDBNull(dbread("Signature")) Then LegeSign = dbread("Signature")
                    If Not IsDBNull(dbread("Identifikasjon")) Then mHPR = dbread("Identifikasjon")

                End While

                dbread.Close()
            End If

            '3. Sjekker takst
            Dim Takst109nb As DateTime = HentInfodocTakst() 'Velger nyeste takst.

            Dim SistTakst As String = ""

            Try
                ' The label is changed only when the newest fee date falls in the current year.
                ' Otherwise it keeps the form's existing text and colour.
                If Takst109nb.Year = Now().Year Then
                    PeldevioDiab.DefInstance.lblTakst.Text = "Takst 109 er sendt inn i år"
                    PeldevioDiab.DefInstance.lblTakst.ForeColor = Color.DarkGreen
                End If
            Catch ex As Exception
            End Try

            ' Reached only after the age check, the diagnosis check and the signer lookups have
            ' all completed without exiting.
            blnStoppSkjema = False 'Oppstartskjerm er preparert og klar for utfylling av data fra EHR.
        End If

    End Sub

    ''' <summary>
    ''' The connection to Infodoc's SQL Server database named by [IDserver] SQLserverName and
    ''' DatabaseName in Dormelix.ini (read by FinnOmr), with the Windows login of the machine; the
    ''' callers open it.
    ''' </summary>
    Private Function GetInfodocConnection() As OleDbConnection
        ' Each call returns a new, unopened connection object. The only caller stores it in
        ' oConnOleDb and opens it per query.
        Return New OleDbConnection("Provider=SQLOLEDB;Data Source=" & SQLserverName & ";Initial Catalog=" &
                                   DatabaseName & ";Integrated Security=SSPI;")
    End Function
End Module
