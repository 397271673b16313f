' Builds a diagnosis report in the local table tblDiabDiagRpt from two sources: diagnosis and
' patient data read from an InterBase database over OLE DB, and form rows in the table
' tblPeldevioDiab. SXHentDiagnose first maps the user sign BrSign to a USERID. It then fills the
' report with patients who have a matching diagnosis in the period and adds patients who only have
' a form in the period. A last pass walks every report row to copy the latest form data and the
' patient's name, birth date, age, sex and regular doctor. It relies on module-level state set
' before the call (BrSign, Stjerne, strDiagBet, the period bounds, InterbaseAdr) and opens and
' closes both local databases itself.
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices.Marshal
Imports System.Data.OleDb

Partial Module modFellesRappInnsend

    ''' <summary>
    ''' Runs in three stages over the shared recordsets recRapp and recSkjema: collect patient IDs
    ''' from diagnoses, add patients found only through forms, then enrich every collected row. Each
    ''' InterBase read opens its own connection and closes it before the next one.
    ''' </summary>
    Public Sub SXHentDiagnose()
        ' Reads every user so the sign BrSign can be turned into the numeric USERID that the
        ' diagnosis queries filter on.
        SQLsetn = "SELECT USERID, INIT FROM BRUKERE"
        Dim rsetn2 As OleDb.OleDbDataReader
        Dim rsetn As OleDb.OleDbDataReader
        Dim strconnetn As String
        Dim conetn As OleDb.OleDbConnection
        Dim XInit As String
        Dim XDia As Date
        Dim SQLsetKart As String
        Dim SQLsetPas As String
        Try
            ' Each InterBase read first tries the READIT account. Any exception while opening or
            ' querying closes the connection and retries with the DBREAD account. If that also
            ' fails, the error is shown, ExitThread ends the thread's message loop, and here the
            ' sub returns.
            strconnetn = "Provider=Lcpi.IBPROVIDER;Password=READIT_PASSWORD;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;unicode_mode=true;ctype=NONE;ctype_none=WIN1252"
            conetn = New OleDbConnection(strconnetn)
            If conetn.State = ConnectionState.Closed Then
                conetn.Open()
            End If
            Dim cmdetn As OleDbCommand = New OleDbCommand(SQLsetn, conetn)
            rsetn = cmdetn.ExecuteReader
        Catch ex As Exception
            If conetn IsNot Nothing AndAlso conetn.State = ConnectionState.Open Then conetn.Close()
            Try
                strconnetn = "Provider=Lcpi.IBPROVIDER;Password=DBREAD_PASSWORD;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;unicode_mode=true;ctype=NONE;ctype_none=WIN1252"
                conetn = New OleDbConnection(strconnetn)
                If conetn.State = ConnectionState.Closed Then
                    conetn.Open()
                End If
                Dim cmdetn As OleDbCommand = New OleDbCommand(SQLsetn, conetn)
                rsetn = cmdetn.ExecuteReader
            Catch ex1 As Exception
                MsgBox(ex1.ToString, MsgBoxStyle.Critical, "SXHentDiagnose1")
                Application.ExitThread()
                Exit Sub
            End Try
           
        End Try
        ' XUserID stays 0 when no user matches, so the DOC_ID filters below then compare against
        ' 0.
        Dim XUserID As Int32 = 0
        Dim Tkt As Int32 = 1
        While rsetn.Read
            Try
                ' INIT is compared after removing every "$" and trimming, against the upper-cased
                ' sign. The first match ends the loop, and an exception on one row only skips that
                ' row.
                If IsDBNull(rsetn("INIT")) = False Then
                    XInit = rsetn("INIT").ToString.Replace("$", "").Trim
                    Try
                        If XInit = UCase(BrSign) Then
                            XUserID = rsetn("USERID")
                            Exit While
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
            Tkt += 1
        End While
        Try
            ' Closing errors are ignored so the connection below is still closed.
            rsetn.Close()
        Catch ex As Exception
        End Try
        If conetn.State = ConnectionState.Open Then
            conetn.Close()
        End If
        conetn = Nothing
        ' Three candidate queries, each giving one row per patient with the latest diagnosis date
        ' in the period. strDiagBet is spliced in as a ready SQL condition, and
        ' ByggFraDato/ByggTilDato as date literals. SQLsetKart picks patients whose
        ' KARTOTEK.DOC_ID is the user.
        SQLsetKart = "select KARTOTEK.ID, max(DIAGNOSE.DATO) DDATO from DIAGNOSE, KARTOTEK where " & strDiagBet & " and " & _
        "DIAGNOSE.DATO >= " & ByggFraDato & " and DIAGNOSE.DATO <= " & ByggTilDato & " and DIAGNOSE.ID = KARTOTEK.ID and " & _
        "KARTOTEK.DOC_ID=" & XUserID & " group by KARTOTEK.ID "
        Dim SQLsetBr As String = "select ID, max(DATO) DDATO from DIAGNOSE where " & strDiagBet & " and DOC_ID=" & XUserID & " and " & _
        "DATO >= " & ByggFraDato & " and DATO <= " & ByggTilDato & " group by ID "
        Dim SQLsetAlle As String = "select ID, max(DATO) DDATO from DIAGNOSE where " & strDiagBet & " and " & _
        "DATO >= " & ByggFraDato & " and DATO <= " & ByggTilDato & " group by ID "
        ' Stjerne "*" with a sign picks diagnoses recorded by the user (DIAGNOSE.DOC_ID), and "*"
        ' with an empty sign picks all diagnoses. Any other Stjerne value picks the user's own
        ' patients through KARTOTEK.
        If Stjerne = "*" Then
            SQLsetn = SQLsetBr
            If BrSign = "" Then SQLsetn = SQLsetAlle
        Else
            SQLsetn = SQLsetKart
        End If
        ' AApneDB must run first, since it provides dbDRapp for the report table.
        AApneDB()
        recRapp = dbDRapp.OpenRecordset("tblDiabDiagRpt", DAO.RecordsetTypeEnum.dbOpenTable)
        Try
            strconnetn = "Provider=Lcpi.IBPROVIDER;Password=READIT_PASSWORD;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;unicode_mode=true;ctype=NONE;ctype_none=WIN1252"
            conetn = New OleDbConnection(strconnetn)
            If conetn.State = ConnectionState.Closed Then
                conetn.Open()
            End If
            Dim cmdpas As OleDbCommand = New OleDbCommand(SQLsetn, conetn)
            rsetn = cmdpas.ExecuteReader
        Catch ex As Exception
            If conetn IsNot Nothing AndAlso conetn.State = ConnectionState.Open Then conetn.Close()
            Try
                strconnetn = "Provider=Lcpi.IBPROVIDER;Password=DBREAD_PASSWORD;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                conetn = New OleDbConnection(strconnetn)
                If conetn.State = ConnectionState.Closed Then
                    conetn.Open()
                End If
                Dim cmdpas As OleDbCommand = New OleDbCommand(SQLsetn, conetn)
                rsetn = cmdpas.ExecuteReader
            Catch ex1 As Exception
                MsgBox(ex1.ToString, MsgBoxStyle.Critical, "SXHentDiagnose1")
                Application.ExitThread()
                Exit Sub
            End Try
           
        End Try
        If IsDBNull(rsetn) = False Then
            While rsetn.Read
                ' The patient ID comes from the column named by JSys, and rows with an ID of 0 or
                ' less are skipped. DiagDato is left empty when SjkDato returns #1/1/2050#, the
                ' value the code uses throughout as "no date".
                XPasID = SjkNum(rsetn(JSys))
                XDia = SjkDato(rsetn("DDATO"))
                If XPasID > 0 Then
                    recRapp.AddNew()
                    recRapp.Fields("PasID").Value = XPasID
                    If XDia <> #1/1/2050# Then
                        recRapp.Fields("DiagDato").Value = XDia
                    End If
                    recRapp.Update()
                End If
            End While
        End If
        rsetn.Close()
        rsetn = Nothing
        If conetn.State = ConnectionState.Open Then
            conetn.Close()
        End If
        ' Lets the UI process pending messages between the long database steps.
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        ' The PasID index is needed by the Seek calls that follow.
        recRapp.Index = "PasID"
        ' Second source: patients with a form created in the period, using the Access-style date
        ' literals ByggFraDatoAcc/ByggTilDatoAcc.
        SQLsetn = "select PASID from tblPeldevioDiab where " & _
        "SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " group by PASID ;"
        ' With a sign and "*", only forms signed by the user count, either plain or with the
        ' suffix "_m". Quotes in the sign are doubled so they stay inside the SQL literal.
        If BrSign <> "" And Stjerne = "*" Then
            SQLsetn = "select PASID from tblPeldevioDiab where " & _
            "SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " and (LEGESIGN = '" & Replace(BrSign, "'", "''") & "' or LEGESIGN = '" & Replace(BrSign, "'", "''") & "_m') ;"
        End If
        ' AApneSkjemaDB provides dbNOKL2skj for the form table.
        AApneSkjemaDB()
        recSkjema = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Dim XBrgr As Boolean

        Dim SNO As Int32 = -5000
        With recSkjema
            ' A snapshot with no rows is already at EOF, so MoveFirst is only called when rows
            ' exist.
            If .RecordCount > 0 Then
                .MoveFirst()
            End If
            While .EOF = False
                XPasID = SjkNum(.Fields("PasID").Value)
                If XPasID > 0 Then
                    ' Patients already in the report table are skipped, so a form patient is only
                    ' added if the diagnosis stage did not find them.
                    recRapp.Seek("=", XPasID)
                    If recRapp.NoMatch Then
                        XBrgr = False
                        ' With "*" every form patient is taken. Otherwise the patient's DOC_ID in
                        ' KARTOTEK must be one of the user's numbers.
                        If Stjerne = "*" Then XBrgr = True

                        If Stjerne <> "*" Then
                            SQLsetPas = "select DOC_ID, FLEGE from KARTOTEK where ID = " & XPasID & " ;"
                            Try
                                strconnetn = "Provider=Lcpi.IBPROVIDER;Password=READIT_PASSWORD;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                                conetn = New OleDbConnection(strconnetn)
                                If conetn.State = ConnectionState.Closed Then
                                    conetn.Open()
                                End If
                                Dim cmdetn As OleDbCommand = New OleDbCommand(SQLsetPas, conetn)
                                rsetn2 = cmdetn.ExecuteReader
                            Catch ex As Exception
                                If conetn IsNot Nothing AndAlso conetn.State = ConnectionState.Open Then conetn.Close()
                                Try
                                    strconnetn = "Provider=Lcpi.IBPROVIDER;Password=DBREAD_PASSWORD;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                                    conetn = New OleDbConnection(strconnetn)
                                    If conetn.State = ConnectionState.Closed Then
                                        conetn.Open()
                                    End If
                                    Dim cmdetn As OleDbCommand = New OleDbCommand(SQLsetPas, conetn)
                                    rsetn2 = cmdetn.ExecuteReader
                                Catch ex1 As Exception
                                    MsgBox(ex1.ToString, MsgBoxStyle.Critical, "SXHentDiagnose2")
                                    Application.ExitThread()
                                End Try
                               
                            End Try
                       
                            Application.DoEvents()
                            ' rsetn2 is cleared after each use, so it is Nothing when both
                            ' connection attempts failed. XBrgr then stays False and the patient
                            ' is not added.
                            If rsetn2 IsNot Nothing Then
                                While rsetn2.Read
                                    If IsDBNull(rsetn2("DOC_ID")) = False Then
                                        ' SX_BrukerNR gives ",n,m,", so DOC_ID is looked up with its commas.
                                        If InStr(SX_BrukerNR(BrSign), "," & CStr(rsetn2("DOC_ID")) & ",", CompareMethod.Text) > 0 Then
                                            XBrgr = True
                                        End If
                                    End If
                                End While
                            End If
                          
                            Application.DoEvents()
                            If rsetn2 IsNot Nothing Then rsetn2.Close()
                            Application.DoEvents()
                            rsetn2 = Nothing
                            If conetn.State = ConnectionState.Open Then
                                conetn.Close()
                            End If
                        End If
                        ' Rows added here carry only PasID and no DiagDato, so the age later falls
                        ' back to form dates.
                        If XBrgr Then
                            recRapp.AddNew()
                            recRapp.Fields("PasID").Value = XPasID
                            recRapp.Update()
                        End If
                    End If
                End If
                .MoveNext()
            End While
            .Close()
        End With
        Application.DoEvents()
        recSkjema = Nothing
        Application.DoEvents()
        ' Reopened as a table recordset on the PasID index. Seek then lands on a patient's first
        ' form, and MoveNext walks the rest, because equal keys are adjacent in index order.
        recSkjema = dbNOKL2skj.OpenRecordset("tblPeldevioDiab", DAO.RecordsetTypeEnum.dbOpenTable)
        recSkjema.Index = "PasID"
        With recRapp
            If .RecordCount > 0 Then
                .MoveFirst()
            End If
            ' Final pass over every report row, whichever stage added it.
            While .EOF = False
                XPasID = .Fields("PasID").Value
                .Edit()
                ' Per-patient reset. DAaar starts 50 years before today and becomes the date of
                ' the last form taken.
                XRegDato = #1/1/2050#
                XEndrDato = #1/1/2050#
                Dim DAaar As Date = DateAdd(DateInterval.Year, -50, Today)
                strSamtykke = "-"
                strDiabType = "-"
                recSkjema.Seek("=", XPasID)
                If recSkjema.NoMatch = False Then
                    XEkstern = False
                    ' A form is taken when its date is valid, later than DAaar and inside the
                    ' period, so the values kept come from the latest form date, and a tie keeps
                    ' the first. For forms dated 1 Mar and 10 Jun in a period covering both, 1 Mar
                    ' is taken, DAaar becomes 1 Mar, then 10 Jun replaces it.
                    While recSkjema.Fields("PasID").Value = XPasID
                        XRegDato = SjkDato(recSkjema.Fields("SkjemaLaget").Value)
                        If XRegDato <> #1/1/2050# And XRegDato > DAaar And XRegDato >= DatoFraBygg And XRegDato <= DatoTilBygg Then
                            XEkstern = False

                            XEndrDato = SjkDato(recSkjema.Fields("skjemaendret").Value)
                            XAvsluttDato = SjkDato(recSkjema.Fields("SkjemaAvsluttet").Value)
                            If IsDBNull(recSkjema.Fields("Ekstern").Value) = False Then
                                XEkstern = recSkjema.Fields("Ekstern").Value
                            End If
                            If IsDBNull(recSkjema.Fields("Samtykke").Value) = False Then
                                strSamtykke = recSkjema.Fields("Samtykke").Value
                            End If
                            If IsDBNull(recSkjema.Fields("DiabType").Value) = False Then
                                strDiabType = recSkjema.Fields("DiabType").Value
                            End If
                            DAaar = XRegDato
                        End If
                        recSkjema.MoveNext()
                        If recSkjema.EOF Then Exit While
                    End While
                    ' Form fields are written only when DAaar lies in the period, which holds once
                    ' a form was taken. Ekstern is written whenever the patient has any form row
                    ' and is False when none was taken.
                    If DAaar >= DatoFraBygg And DAaar <= DatoTilBygg Then
                        .Fields("SkjemaLaget").Value = DAaar
                        If XEndrDato <> #1/1/2050# Then
                            .Fields("skjemaendret").Value = XEndrDato
                        End If
                        If XAvsluttDato <> #1/1/2050# Then
                            .Fields("SkjemaAvsluttet").Value = XAvsluttDato
                        End If
                        .Fields("Samtykke").Value = strSamtykke
                        .Fields("DiabType").Value = strDiabType
                    End If
                    .Fields("Ekstern").Value = XEkstern
                End If
                ' Patient details are read per report row over a fresh connection.
                SQLsetn = "select ENAVN, FNAVN, FDATO, KJOENN, FLEGE, DOC_ID from KARTOTEK where ID = " & XPasID
                Try
                    strconnetn = "Provider=Lcpi.IBPROVIDER;Password=READIT_PASSWORD;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                    conetn = New OleDbConnection(strconnetn)
                    If conetn.State = ConnectionState.Closed Then
                        conetn.Open()
                    End If
                    Dim cmdetn As OleDbCommand = New OleDbCommand(SQLsetn, conetn)
                    rsetn2 = cmdetn.ExecuteReader
                Catch ex As Exception
                    If conetn IsNot Nothing AndAlso conetn.State = ConnectionState.Open Then conetn.Close()
                    Try
                        strconnetn = "Provider=Lcpi.IBPROVIDER;Password=DBREAD_PASSWORD;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                        conetn = New OleDbConnection(strconnetn)
                        If conetn.State = ConnectionState.Closed Then
                            conetn.Open()
                        End If
                        Dim cmdetn As OleDbCommand = New OleDbCommand(SQLsetn, conetn)
                        rsetn2 = cmdetn.ExecuteReader
                    Catch ex1 As Exception
                        MsgBox(ex1.ToString, MsgBoxStyle.Critical, "SXHentDiagnose3")
                        Application.ExitThread()
                    End Try
                   
                End Try
                If rsetn2 IsNot Nothing Then
                    While rsetn2.Read
                        ' The name is "surname, first name", or only the first name when the
                        ' surname is blank. It is cut to 40 characters, and an empty result is
                        ' stored as a single space.
                        XNavn = Trim(SjkTxt(rsetn2("ENAVN")))
                        If Len(XNavn) > 0 Then XNavn += ", "
                        XNavn += Trim(SjkTxt(rsetn2("FNAVN")))

                        If Len(XNavn) > 40 Then XNavn = Left(XNavn, 40)
                        If Len(XNavn) = 0 Then XNavn = " "
                        AldMnd = 0
                        XFDato = SjkDato(rsetn2("FDATO"))
                        ' These dates are read back from the row being edited, so they include
                        ' what the form step and the diagnosis step wrote. With no SkjemaLaget,
                        ' DiagDato serves as the registration date.
                        XEndrDato = SjkDato(.Fields("skjemaendret").Value)
                        XRegDato = SjkDato(.Fields("SkjemaLaget").Value)
                        XDia = SjkDato(.Fields("DiagDato").Value)
                        If XRegDato = #1/1/2050# Then XRegDato = SjkDato(.Fields("DiagDato").Value)
                        If XFDato <> #1/1/2050# Then

                            If XDia <> #1/1/2050# Then
                                ' Age in months at the diagnosis date, else the change date, else
                                ' the registration date, in whole months. A month is taken off
                                ' when the day is before the birth day: born 15 Mar 1950 and
                                ' diagnosed 10 Mar 2020 gives 839, which is age 69.
                                AldMnd = HeleMaaneder(XFDato, XDia)
                            Else
                                If XEndrDato <> #1/1/2050# Then
                                    AldMnd = HeleMaaneder(XFDato, XEndrDato)
                                Else
                                    AldMnd = HeleMaaneder(XFDato, XRegDato)
                                End If
                            End If
                            ' A negative month count is raised by 1200 months (100 years).
                            If AldMnd < 0 Then
                                AldMnd += 1200
                            End If
                        End If
                        ' Only the first character of the sex is kept, and "F" is stored as "K".
                        XKjonn = SjkTxt(rsetn2("KJOENN"))
                        If XKjonn.Length > 1 Then
                            XKjonn = Microsoft.VisualBasic.Left(XKjonn, 1)
                        End If
                        If XKjonn = "F" Then XKjonn = "K"
                        .Fields("PasNavn").Value = XNavn
                        ' Birth date and age in whole years (months divided by 12, rounded down)
                        ' are written only when the birth date is known.
                        If XFDato <> #1/1/2050# Then
                            .Fields("PasFdato").Value = XFDato
                            .Fields("PasAlder").Value = AldMnd \ 12
                        End If
                        .Fields("PasKjonn").Value = Microsoft.VisualBasic.Left(XKjonn, 1)
                        ' Fastlege is blanked first so a NULL FLEGE leaves an empty string.
                        .Fields("Fastlege").Value = ""
                        If IsDBNull(rsetn2("FLEGE")) = False Then
                            .Fields("Fastlege").Value = rsetn2("FLEGE").ToString.Trim
                        End If
                    End While
                End If
                If rsetn2 IsNot Nothing Then rsetn2.Close()
                rsetn2 = Nothing
                If conetn.State = ConnectionState.Open Then
                    conetn.Close()
                End If
                If Len(BrSign) > 0 Then
                    .Fields("OperatorID").Value = BrSign
                End If
                ' Update commits the Edit started for this row and must come before MoveNext, or
                ' DAO drops the changes.
                .Update()
                .MoveNext()
            End While
        End With
        ' Recordsets are closed before their databases. The report database is closed last, after
        ' LukkSkjemaDB and FjernLinkJournal.
        recRapp.Close()
        recRapp = Nothing
        recSkjema.Close()
        recSkjema = Nothing
        LukkSkjemaDB()
        FjernLinkJournal()
        LukkDB()
    End Sub

End Module
