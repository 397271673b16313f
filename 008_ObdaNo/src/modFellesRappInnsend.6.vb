' Gathers one patient's prescriptions and lab results and, depending on KallesFra, either appends
' them as XML fields to a StringBuilder ("Uttrekk") or hands lab values to LabSamling.OppdaterLab
' ("Rapp"). Prescriptions arrive as a DataSet from EPRDatabaseRelated.Prescription, while lab rows
' are read through OleDb readers on ConnIP or ConnW3 and kept only inside the date bounds
' DatoFraBygg and DatoTilBygg. The _SB lab methods match each row's analysis name or id against
' the comma-delimited lists LabID(1, 3, 4, 6, 7, 10, 13), take the first hit, and otherwise fall
' back to strAlbumin with the fixed index 5. The _SB methods take the builder and return it, so
' callers must use the returned reference. They also write variables declared outside them
' (SQLsetn, PDato, Xind, XProveSvar, XProveTxt, Lind), which keep their last values after a call.
Imports ObdaNo.Connector
Imports ObdaNo.LocalFunctions
Imports ObdaNo.LabKobling
Imports ObdaNo.modPubliserteFunksjoner
Imports RaltaZa.Enumerations
Imports RaltaZa.Functions

Partial Module modFellesRappInnsend

    ''' <summary>
    ''' Appends one XML entry for each selected prescription row and returns the same builder; if
    ''' KallesFra is anything other than "Uttrekk", rows are only counted and SB comes back
    ''' unchanged.
    ''' </summary>
    Public Function HentForskrInfo_SB(ByRef strPasID As String, ByVal KallesFra As String, ByVal SB As Text.StringBuilder) As Text.StringBuilder

        ' A row starts as not selected (False) and is switched to True by the consumables test or
        ' by any of the ATC list lookups below.
        Const NotW3OK = False
        Dim QuerySetn As String
        Dim funnetRader As Integer
        Dim radNr As Integer
        Dim Rant As String
        Dim ATCkode As String
        Dim SigUse As String
        Dim refKode As String
        Dim ForskrNavn As String
        Dim ReptDato As String
        Dim ok As Boolean
        Dim ATCX2 As String
        Dim ATCX3 As String
        Dim ATCX4 As String
        Dim Medikamenter As Integer = 0
        Dim MedikamenterTotalt As Integer = 0

        ' The patient filter is passed as text, and the date bounds go to GetPrescriptionData as
        ' separate arguments.
        QuerySetn = "PatientID = " & strPasID
        Dim myEPRtables As New DataSet("EPRtables")
        ' The DataSet returned by the call replaces the empty one created above, and only its
        ' first table is read.
        myEPRtables = EPRDatabaseRelated.Prescription.GetPrescriptionData(EPRtype, QuerySetn, "",
                                                                          DatoFraBygg, DatoTilBygg, "", connOleDb,
                                                                          connOdbc, myEPRtables)
        ' With zero rows the loop below does not run, and SB is returned untouched.
        funnetRader = myEPRtables.Tables(0).Rows.Count

        ' When the program's command line contains "/M", progress is shown in message boxes at the
        ' start and the end.
        If Command.ToString.Contains("/M") Then MsgBox("Henter legemidler fra W3 på pasient: " & strPasID)

        ' Each column falls back to an empty string on DBNull, so the string operations below
        ' never see a null value.
        For radNr = 0 To (funnetRader - 1)
            ATCkode = ""
            If Not IsDBNull(myEPRtables.Tables(0).Rows(radNr).Item("ATC")) Then _
                ATCkode = myEPRtables.Tables(0).Rows(radNr).Item("ATC")

            SigUse = ""
            If Not IsDBNull(myEPRtables.Tables(0).Rows(radNr).Item("Signature")) Then _
                SigUse = myEPRtables.Tables(0).Rows(radNr).Item("Signature")

            ReptDato = ""
            If Not IsDBNull(myEPRtables.Tables(0).Rows(radNr).Item("Date")) Then _
                ReptDato = myEPRtables.Tables(0).Rows(radNr).Item("Date")

            ForskrNavn = ""
            If Not IsDBNull(myEPRtables.Tables(0).Rows(radNr).Item("MedText")) Then _
                ForskrNavn = myEPRtables.Tables(0).Rows(radNr).Item("MedText")


            refKode = ""
            If Not IsDBNull(myEPRtables.Tables(0).Rows(radNr).Item("RefCode")) Then _
                refKode = myEPRtables.Tables(0).Rows(radNr).Item("RefCode")

            Rant = ""
            If Not IsDBNull(myEPRtables.Tables(0).Rows(radNr).Item("DSSNshort")) Then _
                    Rant = myEPRtables.Tables(0).Rows(radNr).Item("DSSNshort")


            ' Only "Uttrekk" filters and appends rows; every other caller just reaches the total
            ' counter.
            If KallesFra = "Uttrekk" Then
                ok = NotW3OK

                'Sjekk om det er forbruksmateriell!
                If refKode.Length > 0 Then
                    ' Dots and commas become dashes and spaces are removed, e.g. "5.11" and "5, 4"
                    ' become "5-11" and "5-4". The tests are substring tests, so any code that
                    ' contains "5-4" or "5-11" anywhere also matches.
                    refKode = refKode.Replace(".", "-").Replace(",", "-").Replace(" ", "")
                    If refKode.IndexOf("5-4") > -1 Then ok = True
                    If refKode.IndexOf("5-11") > -1 Then ok = True
                End If


                ' Selected consumables are written with the literal "forbruksmateriell" in place
                ' of their ATC code.
                If ok = True Then ATCkode = "forbruksmateriell"

                If ok = NotW3OK Then
                    ATCX2 = ""
                    ATCX3 = ""
                    ATCX4 = ""
                    ' The code is cut to 7 characters, and its 3-, 4- and 5-character prefixes are
                    ' wrapped in commas for whole-entry lookup, e.g. "A10BA02XY" gives "A10BA02",
                    ' ",A10,", ",A10B," and ",A10BA,". A code of 2 characters or fewer produces no
                    ' prefixes.
                    If ATCkode.Length > 7 Then ATCkode = ATCkode.Substring(0, 7)
                    If ATCkode.Length > 2 Then ATCX2 = "," & ATCkode.Substring(0, 3) & ","
                    If ATCkode.Length > 3 Then ATCX3 = "," & ATCkode.Substring(0, 4) & ","
                    If ATCkode.Length > 4 Then ATCX4 = "," & ATCkode.Substring(0, 5) & ","

                    ' The 3-character prefix is checked against AlleATC3, the 4-character one
                    ' against AlleATC4 and the 5-character one against AlleATC5. The code
                    ' "C07AA07" is not selected through the 3-character list, but it can still be
                    ' selected through the other lists.
                    If ATCX2 <> "" And AlleATC3.IndexOf(ATCX2) > -1 And ATCkode <> "C07AA07" Then ok = True
                    If ATCX3 <> "" And AlleATC4.IndexOf(ATCX3) > -1 Then ok = True
                    If ATCX4 <> "" And AlleATC5.IndexOf(ATCX4) > -1 Then ok = True
                    ' The full code is searched in AlleATCX1 and AlleATCX2 without comma
                    ' delimiters, so it matches anywhere it occurs as a substring.
                    If ATCkode <> "" And AlleATCX1.IndexOf(ATCkode) > -1 Then ok = True
                    If ATCkode <> "" And AlleATCX2.IndexOf(ATCkode) > -1 Then ok = True

                End If

                ' Only selected rows reach the XML writer and add to the selected count shown with
                ' "/M".
                If ok = True Then
                    SB = PrintXMLMedFelt_SB(SigUse, ForskrNavn, ATCkode, ReptDato, SB)
                    Medikamenter += 1
                End If

            End If
            ' Counts every row read, selected or not and for any KallesFra.
            MedikamenterTotalt += 1

        Next

        If Command.ToString.Contains("/M") Then MsgBox("Valgt ut " & Medikamenter.ToString & " medikamenter av totalt " & MedikamenterTotalt.ToString & " fra W3 på pasient: " & strPasID)

        Return SB

    End Function

    ''' <summary>
    ''' Reads every lab sample for the patient from ConnIP, keeps those inside the date bounds, maps
    ''' each to a LabID index and either appends it to SB or stores it through LabSamling. The
    ''' connection is always closed at the end, whatever state it was in before.
    ''' </summary>
    Public Function IPHentLabInfo_SB(ByRef IPasID As Integer, ByVal KallesFra As String, ByVal SB As Text.StringBuilder) As Text.StringBuilder

        Dim SigUse As String
        Dim tempPDato As Date = Now

        Dim SettNavn As String = "ABC"
        Dim SettLinje As String = "XYZ"
        Dim DefNavn As String = ""

        Dim IPasIDDok As String
        IPasIDDok = "0"
        ' IPasID is an Integer, so both checks succeed and IPasIDDok always holds its digits; the
        ' "0" default is never kept.
        If Not IsDBNull(IPasID) Then If IsNumeric(IPasID) Then IPasIDDok = IPasID

        ' Only events with SysEventType 64 are joined for the patient's RegKontaktID, and rows
        ' come back in HendDateTm order.
        SQLsetn = "SELECT sus.Signature, krt.RegKontaktID, jnt.NotatDateTm, hnd.HendDatetm, jtx.SampleName, jtx.DisplayName, jtx.Result " _
                         & "FROM IDSYS.JOULABSAMPLE jtx INNER JOIN IDSYS.JOUNOTAT jnt ON jtx.JouNotat_Id=jnt.JouNotatId " _
                         & "INNER JOIN IDSYS.JOUHEND hnd ON jnt.JouHend_Id=hnd.JouHendID " _
                         & "INNER JOIN IDSYS.JOUKART krt ON hnd.Jou_Id=krt.JourID " _
                         & "INNER JOIN IDSYS.SYSEVENTLINK sel ON jnt.Local_Id=sel.EventLocal_Id " _
                         & "INNER JOIN IDSYS.SYSEVENT sev ON sel.SysEvent_ID=sev.SysEventID " _
                         & "INNER JOIN IDSYS.SYSSESSION sss ON sev.SysSession_Id=sss.SysSessionId " _
                         & "INNER JOIN IDSYS.SYSUSER sus ON sss.User_Id=sus.SysUserID " _
                         & "WHERE SysEventType=64 AND krt.RegKontaktID=" & IPasIDDok & " " _
                         & "ORDER BY hnd.HendDateTm"

        ' The connection is opened only if it is closed, and it is closed again after the reader
        ' loop.
        If ConnIP.State = ConnectionState.Closed Then ConnIP.Open()
        cmdOleDB = New OleDb.OleDbCommand(SQLsetn, ConnIP)

        Dim drOleDB As System.Data.OleDb.OleDbDataReader = cmdOleDB.ExecuteReader

        Dim analyseNavn As String = ""
        While drOleDB.Read()
            ' Any exception while handling a row is caught and ignored, so that row is skipped and
            ' reading goes on with the next one.
            Try
                PDato = SjkDato(drOleDB("HendDateTm"))
                ' The query returns all of the patient's samples; the date range is applied here,
                ' with the whole end day included.
                If (PDato >= DatoFraBygg) And (PDato < DatoTilBygg.AddDays(1)) Then
                    Xind = 0
                    XProveSvar = ""
                    analyseNavn = ""
                    ' DisplayName is used first and SampleName only when DisplayName is empty or
                    ' null; rows that have neither are skipped.
                    If Not IsDBNull(drOleDB("DisplayName")) Then analyseNavn = drOleDB("DisplayName")
                    If analyseNavn = "" Then If Not IsDBNull(drOleDB("SampleName")) Then analyseNavn = drOleDB("SampleName")
                    If analyseNavn <> "" Then
                        ' The surrounding commas give a whole-entry, case-insensitive match. For
                        ' example, ",Hb," is found in ",Hb,Na," but not in ",HbA1c,".
                        XProveTxt = "," & analyseNavn & ","
                        Lind = 1
                        Do
                            ' Only these seven indices are tested, in increasing order; the first
                            ' list that contains the name sets Xind, and Exit Do stops the search.
                            If Lind = 1 Or Lind = 3 Or Lind = 4 Or Lind = 6 Or Lind = 7 Or Lind = 10 Or Lind = 13 Then
                                If InStr(1, LabID(Lind), XProveTxt, vbTextCompare) > 0 Then
                                    Xind = Lind
                                    XProveSvar = SjkTxt(drOleDB("Result"))
                                    SigUse = SjkTxt(drOleDB("Signature"))
                                    If Lind = 1 Then
                                        Dim snr As String
                                        ' For index 1, a result strictly between 0 and 20 is
                                        ' rescaled and rounded. For example, "7,0" becomes 7.0,
                                        ' then (7.0 - 2.152) / 0.09148 is about 52.995, which is
                                        ' written as "53". Values of 0 or less, 20 or more, or
                                        ' text that Val reads as 0 stay as they are.
                                        snr = XProveSvar.Replace(",", ".").Replace("%", " ").Replace("/", "#")
                                        Dim verdi As Double = Val(snr)

                                        If verdi > 0 And verdi < 20 Then
                                            verdi = (verdi - 2.152) / 0.09148
                                            XProveSvar = verdi.ToString("##0")
                                        End If
                                    End If

                                    ' DefNavn takes the current row's name, so the name passed on
                                    ' is always the one that was just matched.
                                    DefNavn = analyseNavn 'Returnerer sist IP-navn..

                                    ' "Uttrekk" appends to SB and "Rapp" stores the value through
                                    ' LabSamling; any other KallesFra value does neither.
                                    If KallesFra = "Uttrekk" Then SB = PrintXMLLabFelt_SB(Xind, XProveSvar, PDato, SigUse, DefNavn, SB)
                                    If KallesFra = "Rapp" Then LabSamling.OppdaterLab(IPasID.ToString, Xind, XProveSvar, PDato)
                                    Exit Do
                                End If
                            End If
                            Lind += 1
                        Loop While Lind <= 13

                        ' Only names that matched no LabID list are checked against strAlbumin,
                        ' and a hit there is always filed under index 5.
                        If Xind = 0 Then
                            ' InStr returns a position, and any nonzero position counts as True
                            ' here.
                            If InStr(1, strAlbumin, XProveTxt, vbTextCompare) Then
                                XProveSvar = SjkTxt(drOleDB("Result"))
                                SigUse = SjkTxt(drOleDB("Signature"))

                                DefNavn = analyseNavn 'Returnerer siste IP navn

                                If KallesFra = "Uttrekk" Then SB = PrintXMLLabFelt_SB(5, XProveSvar, PDato, SigUse, DefNavn, SB)
                                If KallesFra = "Rapp" Then LabSamling.OppdaterLab(IPasID.ToString, 5, XProveSvar, PDato)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End While

        ' The connection is closed only after the whole reader has been consumed.
        drOleDB = Nothing
        If ConnIP.State = ConnectionState.Open Then ConnIP.Close()

        Return SB

    End Function

    ''' <summary>
    ''' Parses lab values out of free-text journal notes in the "Lab" chapter instead of separate
    ''' sample rows. Each matching label found in the text is written with PrintXMLLabFelt or stored
    ''' through LabSamling, so one note can produce several values.
    ''' </summary>
    Sub IPHentLabInfo_OLD(ByRef IPasID As Integer, ByVal KallesFra As String)

        Dim SigUse As String
        Dim Tekst As String
        Dim tempPDato As Date = Now

        Dim SettNavn As String = "ABC"
        Dim SettLinje As String = "XYZ"

        Dim IPasIDDok As String
        IPasIDDok = "0"
        ' As in IPHentLabInfo_SB, IPasIDDok always ends up holding IPasID as text; here it is
        ' quoted as a string literal in the SQL.
        If Not IsDBNull(IPasID) Then If IsNumeric(IPasID) Then IPasIDDok = IPasID

        SQLsetn = "SELECT sus.Signature, krt.RegKontaktID, jnt.NotatDateTm, hnd.HendDatetm, jtx.tekst, jnc.ChainType " _
                         & "FROM IDSYS.JOUTEXT jtx INNER JOIN IDSYS.JouChaptersInDefinition jid ON jtx.JouChaptersInDefinition_Id=jid.JouChaptersInDefinitionId " _
                         & "INNER JOIN IDSYS.JouChapterDefinition jcd ON jid.JouChapterDefinition_Id=jcd.JouChapterDefinitionID " _
                         & "INNER JOIN IDSYS.JOUNOTAT jnt ON jtx.JouNotat_Id=jnt.JouNotatId INNER JOIN IDSYS.JOUHEND hnd ON jnt.JouHend_Id=hnd.JouHendID " _
                         & "INNER JOIN IDSYS.JOUKART krt ON hnd.Jou_Id=krt.JourID INNER JOIN IDSYS.SYSEVENTLINK sel ON jnt.Local_Id=sel.EventLocal_Id " _
                         & "INNER JOIN IDSYS.SYSEVENT sev ON sel.SysEvent_ID=sev.SysEventID INNER JOIN IDSYS.SYSSESSION sss ON sev.SysSession_Id=sss.SysSessionId " _
                         & "INNER JOIN IDSYS.SYSUSER sus ON sss.User_Id=sus.SysUserID LEFT OUTER JOIN IDSYS.JouNoteChain jnc ON jnt.JouNotatId=jnc.ParentNote_ID " _
                         & "WHERE (jcd.Name LIKE 'Lab') AND SysEventType=64 AND krt.RegKontaktID='" & IPasIDDok & "' " _
                         & "ORDER BY hnd.HendDatetm "


        Dim rstHPR As System.Data.OleDb.OleDbDataReader

        Dim cmd2 As New OleDb.OleDbCommand

        ' If opening the connection or running the query fails, the error is shown, the thread's
        ' message loop is asked to exit, and the method returns without reading.
        Try
            If ConnIP.State = ConnectionState.Closed Then ConnIP.Open()

            cmd2 = New OleDb.OleDbCommand(SQLsetn, ConnIP)
            rstHPR = cmd2.ExecuteReader

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "IPHentLabInfo")
            Application.ExitThread()
            Exit Sub
        End Try

        ' Unlike the _SB version, this loop has no per-row exception handler, so an error outside
        ' the inner Try blocks ends the method.
        While rstHPR.Read()
            PDato = SjkDato(rstHPR("HendDatetm"))
            Tekst = Trim(SjkTxt(rstHPR("Tekst")))
            SigUse = Trim(SjkTxt(rstHPR("Signature")))

            ' An empty signature is replaced by a single space, and the comparison below uses that
            ' value.
            If SigUse = "" Then SigUse = " "
            LoggStatus("pasientID: " & IPasID.ToString & " Dato: " & PDato.ToString("yyyy.MM.dd"))

            ' Both ends of the range are compared inclusively against PDato as it stands.
            If PDato >= DatoFraBygg And PDato <= DatoTilBygg Then
                ' A row whose date, text and signature all equal those of the previous handled row
                ' is skipped, so repeated rows from the joins are handled only once. The initial
                ' values "ABC", "XYZ" and Now make the first row count as new.
                If tempPDato <> PDato Or SettNavn <> Tekst Or SettLinje <> SigUse Then
                    LoggStatus("Dato OK")
                    tempPDato = PDato
                    SettNavn = Tekst
                    SettLinje = SigUse
                    Xind = 0
                    XProveSvar = ""
                    Lind = 1

                    Do
                        ' Indices run only to 10 here, and every label in every listed index is
                        ' tried, so several values can come from one note.
                        If Lind = 1 Or Lind = 3 Or Lind = 4 Or Lind = 6 Or Lind = 7 Or Lind = 10 Then
                            Dim LabIDListe As String() = LabID(Lind).Split(",")
                            LoggStatus("LabID: " & LabID(Lind))
                            For IntfK As Integer = 0 To (LabIDListe.Length - 1)
                                If Trim(LabIDListe(IntfK)) <> "" Then
                                    Dim FPos As Integer = 0
                                    Dim FernTegn As String = ":"
                                    Try
                                        LoggStatus("Tekst: " & rstHPR("Tekst").ToString)
                                        ' The label is searched lowercase, first followed by ":"
                                        ' and then, if not found, followed by a space.
                                        FPos = rstHPR("Tekst").ToString.ToLower.IndexOf(LabIDListe(IntfK).ToLower & FernTegn)
                                        FernTegn = " "

                                        If FPos = -1 Then FPos = rstHPR("Tekst").ToString.ToLower.IndexOf(LabIDListe(IntfK).ToLower & FernTegn)

                                    Catch ex As Exception
                                        Err.Clear()
                                        ' -2 marks a failed search, so the extraction step below
                                        ' is skipped for that label.
                                        FPos = -2
                                    End Try

                                    If FPos > -1 Then
                                        XProveSvar = ""
                                        Try
                                            XProveSvar = HentInfodocVerdiFraStreng(rstHPR("Tekst").ToString.ToLower, FPos,
                                                                                   LabIDListe(IntfK).ToLower & FernTegn)

                                        Catch ex As Exception
                                            Err.Clear()
                                            XProveSvar = ""

                                        End Try

                                        ' The numeric part goes into sinXverdi, which is declared
                                        ' outside this method.
                                        sinXverdi = TrekkTall(XProveSvar)

                                        ' Values dated on or before GmlDato are neither written
                                        ' nor stored, even when they fall inside the date range.
                                        If PDato > GmlDato Then
                                            If KallesFra = "Uttrekk" Then PrintXMLLabFelt(Lind, XProveSvar, PDato, SigUse, LabIDListe(IntfK))
                                            If KallesFra = "Rapp" Then
                                                LabSamling.OppdaterLab(IPasIDDok, Lind, XProveSvar, PDato)
                                                LoggStatus("Lagrer2.17: PasID:" & IPasIDDok & ", Dato:" & PDato.ToString("yyyy.MM.dd") & ", Lind:" & Lind & ", Svar:" & XProveSvar)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        Lind = Lind + 1
                    Loop While Lind <= 10
                    ' Each non-blank entry of strAlbumin is searched as a plain substring, with no
                    ' colon or space after it, and a hit is always filed under index 5.
                    Dim FargeKodeListe As String() = strAlbumin.Split(",")
                    For IntfK As Integer = 0 To (FargeKodeListe.Length - 1)
                        If Trim(FargeKodeListe(IntfK)) <> "" Then

                            Dim FPos As Integer = 0

                            Try
                                FPos = rstHPR("Tekst").ToString.ToLower.IndexOf(FargeKodeListe(IntfK).ToLower)

                            Catch ex As Exception
                                Err.Clear()
                                FPos = -2
                            End Try

                            If FPos > -1 Then
                                XProveSvar = ""
                                Try
                                    XProveSvar = HentInfodocVerdiFraStreng(rstHPR("Tekst").ToString.ToLower, FPos,
                                                                           FargeKodeListe(IntfK).ToLower)

                                Catch ex As Exception
                                    Err.Clear()
                                    XProveSvar = ""

                                End Try

                                sinXverdi = TrekkTall(XProveSvar)

                                If PDato > GmlDato Then
                                    If KallesFra = "Uttrekk" Then PrintXMLLabFelt(5, XProveSvar, PDato, SigUse, FargeKodeListe(IntfK))
                                    If KallesFra = "Rapp" Then LabSamling.OppdaterLab(IPasIDDok, 5, XProveSvar, PDato)

                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End While
        ' The reader is closed before the connection is closed.
        rstHPR.Close()
        rstHPR = Nothing
        If ConnIP.State = ConnectionState.Open Then ConnIP.Close()
    End Sub

    ''' <summary>
    ''' Same flow as IPHentLabInfo_SB, but for rows from ConnW3's ANALYSES table. Rows are matched
    ''' by analysis id instead of name, display names come from AnalyseNavnSamling, and row counts
    ''' are reported when "/M" is given.
    ''' </summary>
    Public Function W3HentLabInfo_SB(ByRef InnstrPasID As String, ByVal KallesFra As String, ByVal SB As Text.StringBuilder) As Text.StringBuilder

        Dim SigUse As String
        Dim InnstrPasIDDok As String
        InnstrPasIDDok = "0"
        ' A String is never DBNull, so IPasIDDok always takes the argument; if the argument is
        ' Nothing, an empty string is sent as the parameter.
        If Not IsDBNull(InnstrPasID) Then InnstrPasIDDok = InnstrPasID
        If Command.ToString.Contains("/M") Then MsgBox("Henter labdata fra W3 på pasient: " & InnstrPasIDDok)
        ' The ? placeholder is positional in OleDb, so the single parameter added below fills it
        ' whatever its name.
        SQLsetn = "SELECT DATE, SIGNATURE, ANALYSISID, RESULT FROM ANALYSES WHERE PATIENTID = ? ORDER BY SIGNATURE "

        Dim drW3 As System.Data.OleDb.OleDbDataReader
        Dim cmd2 As New OleDb.OleDbCommand

        Try
            If ConnW3.State = ConnectionState.Closed Then ConnW3.Open()
            cmd2 = New OleDb.OleDbCommand(SQLsetn, ConnW3)
            ' If(…, "") sends an empty string instead of a null reference when the id is Nothing.
            cmd2.Parameters.AddWithValue("@PATIENTID", If(InnstrPasIDDok, ""))
            drW3 = cmd2.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "W3HentLabInfo")
            Application.ExitThread()
            Return SB
        End Try

        ' On this one machine name, the shared end bound DatoTilBygg is replaced by a fixed date
        ' before filtering, and the new value stays in place for any code that reads it
        ' afterwards.
        If Environment.MachineName = "DEV-LAPTOP.example" Then
            DatoTilBygg = New Date(2017, 1, 1)
        End If

        Dim Funnet As Integer = 0
        Dim Koblet As Integer = 0

        While drW3.Read()

            PDato = SjkDato(drW3("DATE"))

            If PDato >= DatoFraBygg And PDato <= DatoTilBygg Then

                Xind = 0
                XProveSvar = ""
                ' The analysis id is converted through SjkGuid, and ids of 2 characters or fewer
                ' are skipped.
                Dim SisOp As String = SjkGuid(drW3("ANALYSISID"))
                If SisOp.Length > 2 Then
                    XProveTxt = "," & SisOp & ","
                    Lind = 1
                    Do
                        ' The same seven indices and first-match rule as in IPHentLabInfo_SB apply
                        ' here, matched on the comma-wrapped id.
                        If Lind = 1 Or Lind = 3 Or Lind = 4 Or Lind = 6 Or Lind = 7 Or Lind = 10 Or Lind = 13 Then
                            If InStr(1, LabID(Lind), XProveTxt, vbTextCompare) > 0 Then
                                Xind = Lind
                                XProveSvar = SjkTxt(drW3("RESULT"))
                                ' Every matched result loses its "%" signs before the index-1
                                ' rescaling (same formula and example as above), and then before
                                ' it is written or stored.
                                XProveSvar = XProveSvar.Replace("%", "")
                                If Xind = 1 Then

                                    Dim snr As String
                                    snr = XProveSvar.Replace(",", ".").Replace("%", " ").Replace("/", "#")
                                    Dim verdi As Double = Val(snr)

                                    If verdi > 0 And verdi < 20 Then
                                        verdi = (verdi - 2.152) / 0.09148
                                        XProveSvar = verdi.ToString("##0")

                                    End If
                                End If

                                SigUse = SjkTxt(drW3("SIGNATURE"))
                                ' The display name is looked up by analysis id, so it can differ
                                ' from anything stored in the row itself.
                                Dim DefNavn As String = AnalyseNavnSamling.HentAnalyseNavn(SisOp)

                                ' Koblet counts only rows appended in "Uttrekk" mode, so it stays
                                ' 0 for "Rapp".
                                If KallesFra = "Uttrekk" Then
                                    Koblet += 1
                                    SB = PrintXMLLabFelt_SB(Xind, XProveSvar, PDato, SigUse, DefNavn, SB)
                                End If
                                If KallesFra = "Rapp" Then LabSamling.OppdaterLab(InnstrPasIDDok, Xind, XProveSvar, PDato)
                                Exit Do
                            End If
                        End If
                        Lind += 1
                    Loop While Lind <= 13

                    ' A hit in strAlbumin stores the raw result under index 5, without removing
                    ' "%" and without rescaling.
                    If Xind = 0 Then
                        If InStr(1, strAlbumin, XProveTxt, vbTextCompare) Then
                            XProveSvar = SjkTxt(drW3("RESULT"))
                            SigUse = SjkTxt(drW3("SIGNATURE"))
                            Dim DefNavn As String = AnalyseNavnSamling.HentAnalyseNavn(SisOp)

                            If KallesFra = "Uttrekk" Then
                                Koblet += 1
                                SB = PrintXMLLabFelt_SB(5, XProveSvar, PDato, SigUse, DefNavn, SB)

                            End If
                            If KallesFra = "Rapp" Then LabSamling.OppdaterLab(InnstrPasIDDok, 5, XProveSvar, PDato)
                        End If
                    End If
                End If
            End If
            ' Funnet counts every row read, including rows outside the date range and rows with no
            ' match, which is why it can be larger than Koblet.
            Funnet += 1
        End While
        ' Reports how many rows were read and how many were linked, again only when "/M" is on the
        ' command line.
        If Command.ToString.Contains("/M") Then MsgBox("Funnet " & Funnet.ToString & " analyser, hvorav " & Koblet.ToString & " er koblet, fra W3 på pasient: " & InnstrPasIDDok)
        drW3.Close()
        drW3 = Nothing
        If ConnW3.State = ConnectionState.Open Then ConnW3.Close()

        Return SB

    End Function

End Module
