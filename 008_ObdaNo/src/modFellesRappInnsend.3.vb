' Gathers practice details, prescribed-drug data and user-ID lookups from three sources: the IP
' database through ConnIP, the W3 database through ConnW3, and Vision through ODBC. Each method
' opens its connection only if it is closed, reads the rows, and then closes the connection again.
' IPHentMedInfo hands each prescription row to BrukMed_stringRefPkt through module-level fields,
' chiefly XFast1M, the shortened drug name. BrukMed_stringRefPkt builds up diagnosis flags and the
' FastMNavn/FastMPrio list from those calls. The SQL text for the IP and W3 queries goes through
' the shared SQLsetn field.
Imports System.Management
Imports WinSCP
Imports Microsoft.Win32

Partial Module modFellesRappInnsend



    ''' <summary>
    ''' Looks up the display name for the customer number held in the ini file. The Adresse column
    ''' is a literal single space, so the result is the name followed by ",  , ".
    ''' </summary>
    Public Function IPHentKontorInfo() As String
        SkrivStatus("Overfører kontor-data")

        Dim uNavn As String
        Dim uAdresse As String
        Dim uPostNr As String

        Dim UtStreng As String

        Dim strCR As String
        Dim strLF As String

        Dim HNavn As String

        Dim lagOverfOK As Boolean
        Dim TolketIkkeOEE99999 As Boolean

        Dim strX As String

        strCR = Chr(13)
        strLF = Chr(10)

        uNavn = ""
        uAdresse = ""
        uPostNr = ""

        lagOverfOK = False
        TolketIkkeOEE99999 = False
        HNavn = LesIniFile(DormelixIniPath, "IDserver", "DatabaseName")

        ' Drops every leading non-digit and every leading zero, stopping at the first digit from 1
        ' to 9. For example, "DB00412" becomes "412". A value with no such digit ends up empty.
        Do While HNavn.Length > 0
            strX = HNavn.Substring(0, 1)
            If IsNumeric(strX) Then
                If strX = "0" Then
                    HNavn = HNavn.Substring(1)
                Else
                    Exit Do
                End If
            Else
                HNavn = HNavn.Substring(1)
            End If
        Loop


        ' HNavn is placed unquoted into the query as a number.
        SQLsetn = "select InstallationValue as Navn, ' ' as Adresse from IDSYS.SysInstallationSettings SIS " _
                & "inner join IDSYS.SysInstallation SI on SI.SysInstallationID = SIS.SysInstallation_Id " _
                & "where InstallationKey = 'DisplayName' and CustomerNr = " & HNavn


        Dim RGDr As System.Data.OleDb.OleDbDataReader

        Try
            If ConnIP.State = ConnectionState.Closed Then ConnIP.Open()
            Dim Cmd As New System.Data.OleDb.OleDbCommand(SQLsetn, ConnIP)
            RGDr = Cmd.ExecuteReader()

            If Not IsDBNull(RGDr) Then
                Do While RGDr.Read()
                    If Not IsDBNull(RGDr("NAVN")) Then uNavn = RGDr("NAVN")
                    If Not IsDBNull(RGDr("ADRESSE")) Then uAdresse = RGDr("ADRESSE")

                    ' Only the first row is used. If there is no row or a column is NULL, the
                    ' empty defaults stay in place.
                    Exit Do

                Loop
            End If
        Catch ex As Exception
            ' Errors are only shown to the user. Execution carries on with the empty defaults.
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "IP_HentKontorInfo")
        End Try

        ' If ExecuteReader failed, RGDr is Nothing and Close throws. The empty Catch swallows
        ' that, so the connection below still gets closed.
        Try
            RGDr.Close()
        Catch ex As Exception
        End Try

        RGDr = Nothing
        If ConnIP.State = ConnectionState.Open Then ConnIP.Close()

        ' Carriage returns and line feeds become spaces, so a multi-line value stays on one line
        ' of the result.
        uNavn = uNavn.Replace(strCR, " ").Replace(strLF, " ")
        uAdresse = uAdresse.Replace(strCR, " ").Replace(strLF, " ")

        UtStreng = uNavn & ", "
        UtStreng = UtStreng & uAdresse & ", "

        Return UtStreng

    End Function


    ''' <summary>
    ''' Reads the practice record from W3 and returns "name, address, postalno postalname".
    ''' </summary>
    Public Function W3HentKontorInfo() As String
        SkrivStatus("Overfører kontor-data")

        Dim uNavn As String
        Dim uAdresse As String
        Dim uPostNr As String
        Dim uPostadrese As String

        Dim UtStreng As String

        Dim strCR As String
        Dim strLF As String

        Dim lagOverfOK As Boolean
        Dim TolketIkkeOEE99999 As Boolean

        strCR = Chr(13)
        strLF = Chr(10)

        uNavn = ""
        uAdresse = ""
        uPostNr = ""

        lagOverfOK = False
        TolketIkkeOEE99999 = False


        SQLsetn = "select NAME, ADDRESS, POSTALNO, POSTALNAME from PRACTICE "

        Dim RGDr As System.Data.OleDb.OleDbDataReader


        Try
            If ConnW3.State = ConnectionState.Closed Then ConnW3.Open()
            Dim Cmd As New System.Data.OleDb.OleDbCommand(SQLsetn, ConnW3)

            RGDr = Cmd.ExecuteReader()

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "W3_HentKontorInfo")
            ' Shows the error, then calls Application.ExitThread to end the current thread's
            ' message loop.
            Application.ExitThread()
        End Try

        If Not IsDBNull(RGDr) Then
            Do While RGDr.Read()
                If Not IsDBNull(RGDr("NAME")) Then uNavn = RGDr("NAME")
                If Not IsDBNull(RGDr("ADDRESS")) Then uAdresse = RGDr("ADDRESS")
                If Not IsDBNull(RGDr("POSTALNO")) Then uPostNr = RGDr("POSTALNO")
                If Not IsDBNull(RGDr("POSTALNAME")) Then uPostadrese = RGDr("POSTALNAME")

                ' Only the first PRACTICE row is read.
                Exit Do

            Loop
        End If

        Try
            RGDr.Close()
        Catch ex As Exception
            Application.ExitThread()
        End Try

        RGDr = Nothing
        If ConnW3.State = ConnectionState.Open Then ConnW3.Close()

        uNavn = uNavn.Replace(strCR, " ").Replace(strLF, " ")
        uAdresse = uAdresse.Replace(strCR, " ").Replace(strLF, " ")

        ' For example, NAME "Senter", ADDRESS "Gate 1", POSTALNO "1234" and POSTALNAME "By" give
        ' "Senter, Gate 1, 1234 By".
        UtStreng = uNavn & ", "
        UtStreng = UtStreng & uAdresse & ", "
        UtStreng = UtStreng & uPostNr & " "
        UtStreng = UtStreng & uPostadrese

        Return UtStreng


    End Function

    ''' <summary>
    ''' Reads every RpType 1 prescription for patient XPasID by joining prescriptions to notes,
    ''' events and record cards. It passes each row to BrukMed_stringRefPkt.
    ''' </summary>
    Public Sub IPHentMedInfo()

        SQLsetn = "SELECT jr.ATC,jr.Name, jr.Paragraph, jk.RegKontaktId " _
          & "FROM IDSYS.JouRp jr " _
          & "JOIN IDSYS.JouNotat jn ON jn.jouNotatId=jr.JouNotat_Id " _
          & "JOIN IDSYS.JouHend jh ON jh.JouHendId=jn.JouHend_Id " _
          & "JOIN IDSYS.JouKart jk ON jk.JourId=jh.Jou_Id " _
          & "WHERE jr.RpType=1 AND jk.RegKontaktId = " & XPasID

        Dim RGDr As System.Data.OleDb.OleDbDataReader


        Try
            If ConnIP.State = ConnectionState.Closed Then ConnIP.Open()
            Dim Cmd As New System.Data.OleDb.OleDbCommand(SQLsetn, ConnIP)
            RGDr = Cmd.ExecuteReader()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "IP_HentMedInfo")
            Application.ExitThread()
        End Try

        Do While RGDr.Read()

            XFast1M = SjkTxt(RGDr("Name")).ToString.Trim

            ' Keeps at most the first two words of the name. For "Paracet tab 500 mg", kPos1 is 8
            ' and kPos2 is 12, so Left$ keeps 11 characters: "Paracet tab". A single-word name
            ' stays whole.
            kPos2 = 0
            kPos1 = InStr(1, XFast1M, " ")
            If kPos1 > 0 And kPos1 < Len(XFast1M) Then kPos2 = InStr(kPos1 + 1, XFast1M, " ")
            If kPos2 > 0 Then XFast1M = Left$(XFast1M, kPos2 - 1)

            XATCNr = SjkTxt(RGDr("ATC"))
            strRefPkt = SjkTxt(RGDr("Paragraph"))

            ' Passes the module fields XATCNr and XRefPkt. BrukMed_stringRefPkt also reads
            ' XFast1M, which was set just above.
            BrukMed_stringRefPkt(XATCNr, XRefPkt)

        Loop

        RGDr.Close()
        RGDr = Nothing

        If ConnIP.State = ConnectionState.Open Then ConnIP.Close()

    End Sub
    ''' <summary>
    ''' Classifies one drug by its ATC code, sets the matching flags and appends XFast1M with a
    ''' priority. Flags are only ever set to True here, so they accumulate across calls.
    ''' </summary>
    Public Sub BrukMed_stringRefPkt(ByVal IATC As String, ByVal strRefPkt As String)

        ' Priority 7 is the default for codes not matched below. IATC is a ByVal copy, so
        ' resetting XATCNr does not affect the checks.
        XMPrio = 7
        XATCNr = "0"
        XATC14 = "0"

        If Len(IATC) > 0 Then XATC14 = Left$(IATC, 4)

        If XATC14 = "C10A" Then blnDyslipidaemia = True
        ' The first three characters decide this: C02, C03, C07, C08 or C09 set blnMedP12.
        If Left$(XATC14, 3) = "C02" Or Left$(XATC14, 3) = "C03" Or Left$(XATC14, 3) = "C07" Or Left$(XATC14, 3) = "C08" Or Left$(XATC14, 3) = "C09" Then blnMedP12 = True
        If XATC14 = "A10A" Then
            blnInsulin = True
            XMPrio = 1
        End If

        ' The fifth character picks the subgroup. For "A10BA02" it is "A", so blnBiguan is set and
        ' the priority becomes 2. The length guard makes sure Mid$ has a fifth character to read.
        If XATC14 = "A10B" And Len(IATC) > 4 Then
            XATC5 = Mid$(IATC, 5, 1)
            If XATC5 = "A" Then blnBiguan = True
            If XATC5 = "B" Then blnSU = True
            If XATC5 = "F" Then blnGlucosidase = True
            If XATC5 <> "A" And XATC5 <> "B" And XATC5 <> "F" Then blnAndreDiabTabl = True

            XMPrio = 2
        End If

        ' These four-character prefixes exclude each other, so at most one priority assignment
        ' below the default applies.
        If XATC14 = "B01A" And Len(IATC) > 4 Then
            XATC5 = Mid$(IATC, 5, 1)
            If XATC5 = "C" Then XMPrio = 5 'Koagulasjonshemmende (platehemmere og antitrombotika)
        End If

        If XATC14 = "N02B" And Len(IATC) > 4 Then
            XATC5 = Mid$(IATC, 5, 1)
            If XATC5 = "A" Then XMPrio = 6
        End If

        ' FastMAnt is incremented before it is used, so entries fill indexes 1 to 30. Entries
        ' beyond 30 are dropped, and an empty name is skipped.
        If Len(XFast1M) > 0 And FastMAnt < 30 Then
            FastMAnt = FastMAnt + 1
            FastMNavn(FastMAnt) = XFast1M
            FastMPrio(FastMAnt) = XMPrio
        End If

    End Sub

    ''' <summary>
    ''' Returns a SQL comparison fragment that matches every Vision user ID whose initials equal
    ''' IBrSign.
    ''' </summary>
    Public Function PV_BrukerNR_SQL(ByVal IBrSign As String) As String

        Dim SQLUsr As String
        Dim SQLOK As Integer

        Dim strBrSign2 As String

        Dim bnrListe As String

        Dim SQLResultat As String

        SQLUsr = "select USER_ID, USER_INITIALS from SYS_USER "

        AapneVisionODBC()

        If ODBCVisionConn1.State = ConnectionState.Closed Then ODBCVisionConn1.Open()

        Dim dataAdapter As New Odbc.OdbcDataAdapter(SQLUsr, ODBCVisionConn1)
        Dim commandBuilder As New Odbc.OdbcCommandBuilder(dataAdapter)

        Dim dataset As New DataSet()
        Dim table As New DataTable()

        Try
            Dim rowsAffected As Integer
            Dim tableMapping As String = "Brukere"

            rowsAffected = dataAdapter.Fill(dataset, tableMapping)
            table = dataset.Tables(tableMapping)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Feil i PV_BrukerNR_SQL")
            ' A fill failure returns " ", the same as no match. Finally still closes the
            ' connection.
            Return " "
        Finally
            If ODBCVisionConn1.State = ConnectionState.Open Then ODBCVisionConn1.Close()
        End Try

        Dim row As DataRow

        bnrListe = ""
        Try
            For Each row In table.Rows
                ' Only the stored initials are uppercased, so a match needs IBrSign to be
                ' uppercase already.
                strBrSign2 = UCase(SjkTxt(row("USER_INITIALS")))
                SQLOK = 0
                If strBrSign2 = IBrSign Then
                    SQLOK = SjkNum(row("USER_ID"))
                End If
                ' A USER_ID that SjkNum turns into 0 is skipped.
                If SQLOK <> 0 Then
                    If bnrListe <> "" Then bnrListe = bnrListe & ", "
                    bnrListe = bnrListe & SQLOK
                End If
            Next
            If bnrListe = "" Then
                SQLResultat = " "
            Else
                ' IDs 4 and 9 give "IN (4, 9)", a single ID 4 gives "= 4", and no IDs give " ".
                If InStr(1, bnrListe, ",") > 0 Then SQLResultat = "IN (" & bnrListe & ")" Else SQLResultat = "= " & bnrListe
            End If
        Catch
            SQLResultat = " "
        End Try

        Return SQLResultat

    End Function
    ''' <summary>
    ''' Does the same lookup on ODBCVisionConn but returns a comma-delimited list such as ",4,9,",
    ''' or " " when nothing matches.
    ''' </summary>
    Public Function PV_BrukerNR(ByVal IBrSign As String) As String

        Dim SQLUsr As String
        Dim SQLOK As Integer

        SQLUsr = "select USER_ID, USER_INITIALS from SYS_USER "

        If ODBCVisionConn.State = ConnectionState.Closed Then ODBCVisionConn.Open()

        Dim dataAdapter As New Odbc.OdbcDataAdapter(SQLUsr, ODBCVisionConn)
        Dim commandBuilder As New Odbc.OdbcCommandBuilder(dataAdapter)

        Dim dataset As New DataSet()
        Dim table As New DataTable()

        Try
            Dim rowsAffected As Integer
            Dim tableMapping As String = "Brukere"

            rowsAffected = dataAdapter.Fill(dataset, tableMapping)
            table = dataset.Tables(tableMapping)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Feil i PV_BrukerNR")
            ' Exit Function returns Nothing here, not " ".
            Exit Function
        Finally
            If ODBCVisionConn.State = ConnectionState.Open Then ODBCVisionConn.Close()
        End Try

        Dim row As DataRow

        Dim bnrListe As String
        Dim strBrSign2 As String

        ' The list starts and ends with a comma, so every ID is enclosed by commas. A search for
        ' ",4," therefore cannot match ",14,".
        bnrListe = ","
        For Each row In table.Rows
            strBrSign2 = UCase(SjkTxt(row("USER_INITIALS")))
            SQLOK = 0
            If strBrSign2 = IBrSign Then
                SQLOK = SjkNum(row("USER_ID"))
            End If
            If SQLOK <> 0 Then
                bnrListe = bnrListe & SQLOK & ","
            End If
        Next
        If bnrListe = "," Then
            Return " "
        Else
            Return bnrListe
        End If

    End Function


End Module
