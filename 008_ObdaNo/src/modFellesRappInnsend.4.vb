' Fills the local report table tblDiabDiagRpt in three passes, using module-level state: the
' signature BrSign, the flag Stjerne, the filter strDiagBetIP, the date bounds and the connections
' ConnIP, dbDRapp and dbNOKL2skj. The first pass adds one row per patient with a matching
' diagnosis in the period, carrying the latest diagnosis date. The second pass adds patients who
' filled in a tblPeldevioDiab form in the period but had no diagnosis row, subject to the
' signature rules. The third pass walks every report row, copying data from the patient's latest
' form in range plus name, birth date, age and sex from RegKontakt. The report and form databases
' must be opened first, and are closed at the end.
Imports System.Data.OleDb

Partial Module modFellesRappInnsend

    Public Sub IPHentDiagnose()
        Dim strFLSQL As String 'SQL intern
        Dim strFLDiagDato As Date
        ' Default query: for each patient, the latest diagnosis event in [ByggFraDato,
        ' ByggTilDato), limited to records whose JouKartA PAL equals BrSign. Quotes in BrSign are
        ' doubled so the literal stays intact.
        SQLsetn = "SELECT jk.RegKontaktId, max(jh.HendDateTm) as DDATO FROM IDSYS.JouDiagnose jd " &
            "JOIN IDSYS.JouNotat jn ON jn.jouNotatId=jd.JouNotat_Id " &
            "JOIN IDSYS.JouHend jh ON jh.JouHendId=jn.JouHend_Id " &
            "JOIN IDSYS.JouKart jk ON jk.JourId=jh.Jou_Id " &
            "JOIN IDSYS.JouKartA fl ON (fl.JouKartID=jk.JouKartID) " &
            "WHERE(" & strDiagBetIP & " And (jh.HendDateTm >=" & ByggFraDato & ") And (jh.HendDateTm <" & ByggTilDato & ") And (fl.PAL = '" & Replace(BrSign, "'", "''") & "')) GROUP BY jk.RegKontaktId"

        ' Same query, but the signature is matched against the invoice signatur in OekFaktura
        ' instead of PAL.
        Dim SQLsetBet_vikar_uten As String = "SELECT jk.RegKontaktId, max(jh.HendDateTm) as DDATO FROM IDSYS.JouDiagnose jd " &
            "JOIN IDSYS.JouNotat jn on jn.jouNotatId=jd.JouNotat_Id " &
            "JOIN IDSYS.JouHend jh on jh.JouHendId=jn.JouHend_Id " &
            "JOIN IDSYS.JouKart jk on jk.JourId=jh.Jou_Id " &
            "JOIN IDSYS.OekFaktura f on f.JourKartID=jk.JouKartID " &
            "WHERE " & strDiagBetIP & " AND (jh.HendDateTm>=" & ByggFraDato & ") And (jh.HendDateTm <" & ByggTilDato & ") AND f.signatur = '" & Replace(BrSign, "'", "''") & "' GROUP BY jk.RegKontaktId"

        ' Same query with no signature filter at all.
        Dim SQLsetBet_uten_vikar As String = "SELECT jk.RegKontaktId, max(jh.HendDateTm) as DDATO FROM IDSYS.JouDiagnose jd " &
            "JOIN IDSYS.JouNotat jn on jn.jouNotatId=jd.JouNotat_Id " &
            "JOIN IDSYS.JouHend jh on jh.JouHendId=jn.JouHend_Id " &
            "JOIN IDSYS.JouKart jk on jk.JourId=jh.Jou_Id WHERE " & strDiagBetIP & " " &
            "AND (jh.HendDateTm>=" & ByggFraDato & ") And (jh.HendDateTm <" & ByggTilDato & ") GROUP BY jk.RegKontaktId"

        ' PAL filter unless Stjerne is "*". With "*" the invoice filter is used, or no filter when
        ' BrSign is empty.
        If Stjerne = "*" Then
            SQLsetn = SQLsetBet_vikar_uten
            If BrSign = "" Then SQLsetn = SQLsetBet_uten_vikar
        End If

        ' AApneDB must run first so that dbDRapp is open; recRapp is a table-type recordset, which
        ' the later Index and Seek calls need.
        AApneDB()
        recRapp = dbDRapp.OpenRecordset("tblDiabDiagRpt", DAO.RecordsetTypeEnum.dbOpenTable)

        Dim rs As OleDbDataReader
        ' If opening or executing fails, a message is shown and ExitThread is requested. Execution
        ' still continues here with rs left Nothing, so the read loop below is skipped.
        Try
            If ConnIP.State = ConnectionState.Closed Then ConnIP.Open()
            Dim myCmd As New OleDbCommand(SQLsetn, ConnIP)
            rs = myCmd.ExecuteReader
        Catch myerror As Exception
            MsgBox(myerror.ToString, MsgBoxStyle.Critical, "IP_LesDiagnoser")
            System.Windows.Forms.Application.ExitThread()
        End Try

        If rs IsNot Nothing Then
            While rs.Read()
                XPasID = SjkNum(rs("RegKontaktID"))

                strFLDiagDato = SjkDato(rs("DDATO"))
                ' Rows whose id does not give a positive number are dropped. One row is added per
                ' patient, because the query groups by RegKontaktId.
                If XPasID > 0 Then
                    recRapp.AddNew()
                    recRapp.Fields("PasID").Value = XPasID
                    ' 1 Jan 1900 is treated throughout as "no date", so DiagDato is left empty
                    ' rather than stored as that value.
                    If strFLDiagDato <> #1/1/1900# Then recRapp.Fields("DiagDato").Value = strFLDiagDato
                    recRapp.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                End If
            End While
        End If
        If rs IsNot Nothing Then rs.Close()
        rs = Nothing
        If ConnIP.State = ConnectionState.Open Then ConnIP.Close()


        'Finner pasienter som har fylt skjema
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        ' The PasID index must be set before the Seek calls below; it also makes the third pass
        ' visit rows in PasID order.
        recRapp.Index = "PasID"
        ' Unlike the diagnosis query, this date range includes its upper bound.
        SQLsetn = "select PASID from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " group by PASID ;"
        ' With "*" and a signature, only forms signed by BrSign or BrSign & "_m" count. Without
        ' "*" the signature is checked per patient against PAL further down.
        If (BrSign <> "") And (Stjerne = "*") Then
            SQLsetn = "select PASID from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " and (LEGESIGN = '" & Replace(BrSign, "'", "''") & "' or LEGESIGN = '" & Replace(BrSign, "'", "''") & "_m') group by PASID ;"
        End If

        AApneSkjemaDB()
        ' A snapshot over the grouped query gives one record per patient id.
        recSkjema = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Dim intAldNy As Integer = -5000
        With recSkjema
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                XPasID = SjkNum(.Fields("PasID").Value)
                Dim inSkjemaBetegnelse As Boolean
                If XPasID > 0 Then
                    ' Patients already added from a diagnosis are skipped. Only form-only patients
                    ' can be added in this pass.
                    recRapp.Seek("=", XPasID)
                    'hvis ikke pas.id funnet, add pasid med første register fra diagnosen
                    If recRapp.NoMatch = True Then
                        'Legger til skjema
                        inSkjemaBetegnelse = False
                        ' With "*", every form-only patient is accepted, since any signature
                        ' filtering was already done in the form query.
                        If Stjerne = "*" Then
                            inSkjemaBetegnelse = True
                        End If

                        ' Without "*", the patient is accepted when any of their JouKartA rows has
                        ' PAL equal to BrSign. Null PAL values are skipped before the comparison.
                        If Stjerne <> "*" Then

                            strFLSQL = "SELECT fl.PAL FROM IDSYS.JOUKARTA fl, IDSYS.JOUKART k WHERE (fl.JouKartID=k.JouKartID) AND ( k.RegKontaktID = " & XPasID & ")"

                            Dim rsopsett As OleDbDataReader
                            Try
                                If ConnIP.State = ConnectionState.Closed Then ConnIP.Open()
                                Dim myCmd As New OleDbCommand(strFLSQL, ConnIP)
                                rsopsett = myCmd.ExecuteReader
                            Catch myerror As Exception
                                MsgBox(myerror.ToString, MsgBoxStyle.Critical, "VALNEVIK: HentDiagnose")
                                System.Windows.Forms.Application.ExitThread()
                            End Try
                            System.Windows.Forms.Application.DoEvents()
                            If Not rsopsett Is Nothing Then
                                While rsopsett.Read()
                                    If Not IsDBNull(rsopsett("PAL")) Then
                                        If rsopsett("PAL") = BrSign Then
                                            inSkjemaBetegnelse = True
                                        End If
                                    End If
                                End While
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If rsopsett IsNot Nothing Then rsopsett.Close()
                            System.Windows.Forms.Application.DoEvents()
                            rsopsett = Nothing
                            If ConnIP.State = ConnectionState.Open Then ConnIP.Close()
                        End If

                        'med label eller * label er sendt inn
                        If inSkjemaBetegnelse = True Then
                            ' Rows added here have no DiagDato, so age later falls back to the
                            ' form dates.
                            recRapp.AddNew()
                            recRapp.Fields("PasID").Value = XPasID
                            recRapp.Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                        End If
                    End If
                End If
                .MoveNext()
            Loop
            .Close()
        End With
        Application.DoEvents()
        recSkjema = Nothing
        Application.DoEvents()
        ' Reopened as a table on the PasID index, so that Seek finds a patient's first form and
        ' that patient's forms follow each other.
        recSkjema = dbNOKL2skj.OpenRecordset("tblPeldevioDiab", DAO.RecordsetTypeEnum.dbOpenTable)
        recSkjema.Index = "PasID"
        With recRapp
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                XPasID = .Fields("PasID").Value
                ' Every report row is put in edit mode and saved at the end of the loop, even when
                ' no form or contact data is found.
                .Edit()
                XRegDato = #1/1/1900#
                XEndrDato = #1/1/1900#
                ' XPreDato starts 50 years back and is raised to each accepted form date. A form
                ' is therefore accepted only if it is newer than the last one accepted, so the
                ' loop ends holding the latest form in range.
                Dim XPreDato As Date = DateAdd(DateInterval.Year, -50, Now) 'Lar oss ikke ta hensyn til 2ic Fostermor, Dxnn m.m.
                recSkjema.Seek("=", XPasID)
                If recSkjema.NoMatch = False Then
                    XEkstern = False
                    ' The loop runs until the PasID changes or the table ends. The EOF check after
                    ' MoveNext keeps Fields from being read past the last record.
                    Do While recSkjema.Fields("PasID").Value = XPasID
                        XRegDato = SjkDato(recSkjema.Fields("SkjemaLaget").Value)
                        ' Forms are kept only if dated, newer than XPreDato and within
                        ' DatoFraBygg..DatoTilBygg inclusive. For example, forms dated 3 Feb and
                        ' 10 May in range leave XPreDato at 10 May.
                        If XRegDato <> #1/1/1900# And XRegDato > XPreDato And XRegDato >= DatoFraBygg And XRegDato <= DatoTilBygg Then
                            XEndrDato = SjkDato(recSkjema.Fields("skjemaendret").Value)
                            XAvsluttDato = SjkDato(recSkjema.Fields("SkjemaAvsluttet").Value)
                            If Not (IsDBNull(recSkjema.Fields("Ekstern").Value)) Then XEkstern = CBool(recSkjema.Fields("Ekstern").Value) Else XEkstern = False
                            If Not (IsDBNull(recSkjema.Fields("Samtykke").Value)) Then strSamtykke = CStr(recSkjema.Fields("Samtykke").Value) Else strSamtykke = Nothing
                            If Not (IsDBNull(recSkjema.Fields("DiabType").Value)) Then strDiabType = CStr(recSkjema.Fields("DiabType").Value) Else strDiabType = Nothing
                            XPreDato = XRegDato
                        End If
                        recSkjema.MoveNext()
                        If recSkjema.EOF = True Then Exit Do
                    Loop
                    ' XPreDato falls in range only if some form was accepted; otherwise it is
                    ' still 50 years back and the form fields are left alone.
                    If (XPreDato >= DatoFraBygg And XPreDato <= DatoTilBygg) Then
                        .Fields("SkjemaLaget").Value = XPreDato
                        If Not XEndrDato = #1/1/1900# Then .Fields("skjemaendret").Value = XEndrDato
                        If Not XAvsluttDato = #1/1/1900# Then .Fields("SkjemaAvsluttet").Value = XAvsluttDato
                        .Fields("Samtykke").Value = strSamtykke
                        .Fields("DiabType").Value = strDiabType
                    End If
                    ' XEkstern is reset for each patient and set from each accepted form, so this
                    ' stores the value from the form whose date was chosen.
                    .Fields("Ekstern").Value = XEkstern
                End If
                'Legger til pasientens navn og fødsledato
                SQLsetn = "SELECT EtterNavn, ForNavn, FodtDato, Kjonn FROM IDSYS.RegKontakt WHERE RegKontaktId = " & XPasID

                Dim rsKontakt As OleDbDataReader
                Try
                    If ConnIP.State = ConnectionState.Closed Then ConnIP.Open()
                    Dim myCmd As New OleDbCommand(SQLsetn, ConnIP)
                    rsKontakt = myCmd.ExecuteReader
                Catch myerror As Exception
                    MsgBox(myerror.ToString, MsgBoxStyle.Critical, "VALNEVIK: Hent Kartotek")
                    System.Windows.Forms.Application.ExitThread()
                End Try

                ' If several contact rows come back, each one overwrites the same fields, so the
                ' last row wins.
                If rsKontakt IsNot Nothing Then
                    While rsKontakt.Read()
                        ' The name is built as "Etternavn, Fornavn" and cut to 40 characters. An
                        ' empty result becomes a single space.
                        XNavn = SjkTxt(rsKontakt("ETTERNAVN")).ToString.Trim
                        If Len(XNavn) > 0 Then XNavn = XNavn & ", "
                        XNavn = XNavn & SjkTxt(rsKontakt("FORNAVN")).ToString.Trim
                        If Len(XNavn) > 40 Then XNavn = Left(XNavn, 40)
                        If Len(XNavn) = 0 Then XNavn = " "
                        'Forsøker å beregne alder
                        AldMnd = 0
                        XFDato = SjkDato(rsKontakt("FODTDATO"))
                        XEndrDato = SjkDato(.Fields("skjemaendret").Value)
                        XRegDato = SjkDato(.Fields("SkjemaLaget").Value)
                        Dim XDiagDato As Date = SjkDato(.Fields("DiagDato").Value)
                        ' With no form creation date, the diagnosis date is used as the last
                        ' fallback for the age calculation.
                        If XRegDato = #1/1/1900# Then XRegDato = SjkDato(.Fields("DiagDato").Value)
                        If XFDato <> #1/1/1900# Then 'Vi har allerede en fødsledato
                            If XDiagDato <> #1/1/1900# Then
                                ' Age is measured at the diagnosis date, then the form change
                                ' date, then the form creation date, in whole months. For
                                ' example, born 15 Mar 1960 and diagnosed 10 Feb 2020 gives 718
                                ' months.
                                AldMnd = HeleMaaneder(XFDato, XDiagDato)
                            ElseIf XEndrDato <> #1/1/1900# Then
                                'Skjema er endret, da bruker vi denne datoen
                                AldMnd = HeleMaaneder(XFDato, XEndrDato)
                            Else
                                AldMnd = HeleMaaneder(XFDato, XRegDato)
                            End If
                            ' A negative month count gets 100 years added. For example, -5 becomes
                            ' 1195, which is stored as age 99.
                            If AldMnd < 0 Then AldMnd = AldMnd + 1200
                        End If
                        'Setter kjønn
                        XKjonn = rsKontakt("KJONN")
                        If XKjonn.Length > 1 Then XKjonn = Left(XKjonn, 1)
                        .Fields("PasNavn").Value = XNavn
                        If XFDato <> #1/1/1900# Then
                            .Fields("PasFdato").Value = XFDato
                            ' Whole years come from integer division of the month count, e.g. 718
                            ' \ 12 = 59. Age and birth date are written only when a birth date is
                            ' known.
                            .Fields("PasAlder").Value = AldMnd \ 12
                        End If
                        .Fields("PasKjonn").Value = Left(XKjonn, 1)
                    End While
                End If
                If rsKontakt IsNot Nothing Then rsKontakt.Close()
                rsKontakt = Nothing
                If ConnIP.State = ConnectionState.Open Then ConnIP.Close()
                ' OperatorID is stamped only when a signature was given; otherwise the existing
                ' value is kept.
                If Len(BrSign) > 0 Then .Fields("OperatorID").Value = BrSign
                .Update(DAO.UpdateTypeEnum.dbUpdateRegular, False)
                .MoveNext()
            Loop
            .Close()
        End With
        recRapp = Nothing
        ' Teardown runs in order: form table and form database first, then FjernLinkJournal, then
        ' the report database that AApneDB opened.
        recSkjema.Close()
        recSkjema = Nothing
        LukkSkjemaDB()
        FjernLinkJournal()
        LukkDB()
    End Sub

End Module
