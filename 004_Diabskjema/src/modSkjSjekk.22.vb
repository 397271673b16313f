' Restores a saved form from the string array xML1 into the controls of PeldevioDiab.DefInstance,
' reading each value from a fixed slot, then locks the controls and copies every link's Caption
' into its ActiveCaption. Four helpers read, write and delete rows of tblInnstillinger keyed by
' user, patient and function; each opens the database with AApneDB and closes it with LukkDB in a
' Finally block. SkrivDbInnstilling calls HentDbInnstilling to choose between UPDATE and INSERT,
' so it closes its own connection before that call and reopens afterwards. The last two subs
' switch the same fourteen medication links between disabled and enabled.
Option Strict Off
Option Explicit On
Partial Module modSkjSjekk
    ''' <summary>
    ''' Slot layout, traced through the increments: 0 to 5 are the header fields, 6 to 9 the
    ''' measurements, 10 to 23 and 25 to 41 the links, 43 to 46 the remaining links, 47 to 52 the
    ''' targets, 53 and 54 the confirmation flags, 55 to 61 newer links and 62 and 63 the two date
    ''' labels. xML1 must therefore hold indices 0 through 63.
    ''' </summary>
    Public Sub GjenopprettDagensSkjema()
        Dim b As Integer
        ' An array assignment copies only the reference, so the "?" substitutions made below also
        ' show through xMLhistorikk.
        xMLhistorikk = xML1
        b = 0
        ' An empty slot shown on a link becomes "?", and the change is written back into xML1
        ' itself. Slots shown in text boxes, such as 2, 4 and 5, are passed on as they are, empty
        ' or not.
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblSamtykke.Caption = xML1(b)
        b = b + 1
        PeldevioDiab.DefInstance.lblDiabType.Caption = xML1(b)
        b = b + 1
        PeldevioDiab.DefInstance.txtDiagAar.Text = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblKurs.Caption = xML1(b)
        b = b + 1
        PeldevioDiab.DefInstance.txtHoyde.Text = xML1(b)
        b = b + 1
        PeldevioDiab.DefInstance.txtRisiko.Text = xML1(b) 'Dette er ikke risiko, men familiær disposisjon
        ' The absolute resets at 6, 17, 20, 33, 47 and 53 equal the running count at that point,
        ' so they anchor the layout without skipping anything.
        b = 6
        PeldevioDiab.DefInstance.txtBT.Text = xML1(b)
        b = b + 1   'BT og dato
        PeldevioDiab.DefInstance.txtVekt.Text = xML1(b)
        b = b + 1
        PeldevioDiab.DefInstance.txtKMI.Text = xML1(b)
        b = b + 1
        PeldevioDiab.DefInstance.txtMidje.Text = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblFotpuls.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblVibra.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblEgenktr.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblRoyk.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblMosjon.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblOye.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblIndremed.Caption = xML1(b)
        b = 17
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblForeldreBarn.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblHjerteslekt.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblEtnisk.Caption = xML1(b)
        b = 20
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblKost.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblMet.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblSU.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblGlit.Caption = xML1(b)
        ' Two increments in a row move from 23 to 25, so slot 24 is neither shown nor given "?".
        b = b + 1
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblAndreD.Caption = xML1(b)
        b = b + 1
        ' Slot 26 gets the "?" substitution but is not put on any control.
        If xML1(b) = "" Then xML1(b) = "?"
        b = b + 1   'Andre disposisjoner
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblIns.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblTromb.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblWarfarin.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblLipid.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblACE.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblAntallBT.Caption = xML1(b)
        b = 33
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblHjerte.Caption = xML1(b)
        b = b + 1
        ' For the onset fields in slots 34, 37 and 39, an empty value is shown as empty rather
        ' than as "?".
        If xML1(b) = "" Then xML1(b) = ""
        PeldevioDiab.DefInstance.lblKoronarDebut.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblAtrieflimmer.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblHjerne.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = ""
        PeldevioDiab.DefInstance.lblHjerneslagDebut.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblRetinopati.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = ""
        PeldevioDiab.DefInstance.lblLaser.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblSyn.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblNyrepat.Caption = xML1(b)
        ' After slot 41, the next two increments step over slot 42 to land on 43.
        b = b + 1
        b = b + 1   'nyrepat dato
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblSirkulasjon.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblAmputasjon.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblSaar.Caption = xML1(b)
        b = b + 1
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblHypoglyk.Caption = xML1(b)
        b = 47
        ' Each target is trimmed into its box through the shared Tekstnavn reference before
        ' JusterTekst is called. SjkNum then parses the box's text as it stands after JusterTekst,
        ' not xML1 directly, so whatever JusterTekst leaves in the box is what the Maal variable
        ' holds.
        Tekstnavn = PeldevioDiab.DefInstance.txtM_HbA1c
        Tekstnavn.Text = Trim(xML1(b))
		JusterTekst()
		MaalHbA1c2 = SjkNum(PeldevioDiab.DefInstance.txtM_HbA1c.Text)
        b = b + 1
        Tekstnavn = PeldevioDiab.DefInstance.txtM_KolRatio
        Tekstnavn.Text = Trim(xML1(b))
		JusterTekst()
		MaalRatio2 = SjkNum(PeldevioDiab.DefInstance.txtM_KolRatio.Text)
        b = b + 1
        Tekstnavn = PeldevioDiab.DefInstance.txtM_LDL
        Tekstnavn.Text = Trim(xML1(b))
		JusterTekst()
		MaalLDL2 = SjkNum(PeldevioDiab.DefInstance.txtM_LDL.Text)
        b = b + 1
        Tekstnavn = PeldevioDiab.DefInstance.txtM_Trigl
        Tekstnavn.Text = Trim(xML1(b))
		JusterTekst()
		MaalTrigl2 = SjkNum(PeldevioDiab.DefInstance.txtM_Trigl.Text)
		
		b = b + 1
		
		' The BT target is "systolic/diastolic", split at the first slash. Example: "140/85" gives
		' aa = 4, Left takes "140" and Mid from position 5 takes "85". With no slash, or when
		' empty, the box is cleared and MaalSystBT2 and MaalDiasBT2 are 0.
		MaalSystBT2 = 0
		MaalDiasBT2 = 0
		If Trim(xML1(b)).Length > 0 Then
            Dim aa As Integer = InStr(Trim(xML1(b)), "/")
            If aa > 0 Then
                Tekstnavn = PeldevioDiab.DefInstance.txtM_BT
                ' Only when a slash is present is the box filled. It gets the untrimmed slot text,
                ' while both halves are parsed from the trimmed text.
                Tekstnavn.Text = xML1(b)
                JusterTekst()
                MaalSystBT2 = CInt(SjkNum(Left(Trim(xML1(b)), aa - 1)))
                MaalDiasBT2 = CInt(SjkNum(Mid(Trim(xML1(b)), aa + 1)))
            Else
                PeldevioDiab.DefInstance.txtM_BT.Text = ""
            End If
        Else
            PeldevioDiab.DefInstance.txtM_BT.Text = ""
        End If
        b = b + 1
        Tekstnavn = PeldevioDiab.DefInstance.txtM_Vekt
        Tekstnavn.Text = Trim(xML1(b))
		JusterTekst()
		MaalVekt2 = SjkNum(PeldevioDiab.DefInstance.txtM_Vekt.Text)
		
        ' Slots 53 and 54 get no "?" substitution. CInt throws on text such as "" or "?", and the
        ' empty Catch then leaves the flag at 0; "1" gives 1.
        b = 53
        BekreftetS = 0
        Try
            BekreftetS = CInt(xML1(b))
        Catch
        End Try
        b = 54
        BekreftetO = 0
        Try
            BekreftetO = CInt(xML1(b))
        Catch
        End Try
        ' Only a value of exactly 1 hides the confirm label and button. Nothing here makes them
        ' visible again, so any other value leaves their visibility as it was.
        If BekreftetO = 1 Then
            PeldevioDiab.DefInstance.lblBekreft.Visible = False
            PeldevioDiab.DefInstance.btnBekreft.Visible = False
        End If
        b = 55
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblFkort.Caption = xML1(b)
        b = 56
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblGLP1.Caption = xML1(b)
        b = 57
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblDPP4.Caption = xML1(b)
        b = 58
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblSGLT2.Caption = xML1(b)
        b = 59
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblInsulinAdm.Caption = xML1(b)
        b = 60
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblAmputasjonDebut.Caption = xML1(b)
        b = 61
        If xML1(b) = "" Then xML1(b) = "?"
        PeldevioDiab.DefInstance.lblFedme.Caption = xML1(b)
        b = 62
        ' The two date fields take the raw slot text, with no "?" fallback.
        PeldevioDiab.DefInstance.tlblBTdato.Text = xML1(b)
        b = 63
        PeldevioDiab.DefInstance.tlblVektDato.Text = xML1(b)
        PeldevioDiab.DefInstance.chkFastMed.Visible = True
        ' These steps run only after every control has been filled. OppdaterActiveCaption in
        ' particular must follow the caption assignments, because it copies whatever Caption holds
        ' at that moment.
        ControlLockStatus(True)
		Historikk = False
		OppdaterActiveCaption()
		PeldevioDiab.DefInstance.SjekkInnhold(10)
    End Sub
    ''' <summary>
    ''' Sets ActiveCaption equal to Caption on 43 link controls. Adding a link means raising the
    ''' ReDim bound and filling the new slot. An unfilled slot is Nothing and would make the loop
    ''' throw.
    ''' </summary>
    Public Sub OppdaterActiveCaption()
        Dim b As Integer
        Dim myLinks() As AxMBActiveLink.AxActiveLink
        'Taket i antallet indekser tilsvarer antallet links
        ReDim myLinks(42)
        myLinks(0) = PeldevioDiab.DefInstance.lblACE
        myLinks(1) = PeldevioDiab.DefInstance.lblAmputasjon
        myLinks(2) = PeldevioDiab.DefInstance.lblAmputasjonDebut
        myLinks(3) = PeldevioDiab.DefInstance.lblAndreD
        myLinks(4) = PeldevioDiab.DefInstance.lblAntallBT
        myLinks(5) = PeldevioDiab.DefInstance.lblAtrieflimmer
        myLinks(6) = PeldevioDiab.DefInstance.lblDiabType
        myLinks(7) = PeldevioDiab.DefInstance.lblEgenktr
        myLinks(8) = PeldevioDiab.DefInstance.lblEtnisk
        myLinks(9) = PeldevioDiab.DefInstance.lblForeldreBarn
        myLinks(10) = PeldevioDiab.DefInstance.lblFotpuls
        myLinks(11) = PeldevioDiab.DefInstance.lblGlit
        myLinks(12) = PeldevioDiab.DefInstance.lblHjerne
        myLinks(13) = PeldevioDiab.DefInstance.lblHjerneslagDebut
        myLinks(14) = PeldevioDiab.DefInstance.lblHjerte
        myLinks(15) = PeldevioDiab.DefInstance.lblHjerteslekt
        myLinks(16) = PeldevioDiab.DefInstance.lblHypoglyk
        myLinks(17) = PeldevioDiab.DefInstance.lblIndremed
        myLinks(18) = PeldevioDiab.DefInstance.lblGLP1
        myLinks(19) = PeldevioDiab.DefInstance.lblDPP4
        myLinks(20) = PeldevioDiab.DefInstance.lblSGLT2
        myLinks(21) = PeldevioDiab.DefInstance.lblIns
        myLinks(22) = PeldevioDiab.DefInstance.lblInsulinAdm
        myLinks(23) = PeldevioDiab.DefInstance.lblKoronarDebut
        myLinks(24) = PeldevioDiab.DefInstance.lblKost
        myLinks(25) = PeldevioDiab.DefInstance.lblKurs
        myLinks(26) = PeldevioDiab.DefInstance.lblLaser
        myLinks(27) = PeldevioDiab.DefInstance.lblLipid
        myLinks(28) = PeldevioDiab.DefInstance.lblMet
        myLinks(29) = PeldevioDiab.DefInstance.lblMosjon
        myLinks(30) = PeldevioDiab.DefInstance.lblNyrepat
        myLinks(31) = PeldevioDiab.DefInstance.lblOye
        myLinks(32) = PeldevioDiab.DefInstance.lblRetinopati
        myLinks(33) = PeldevioDiab.DefInstance.lblRoyk
        myLinks(34) = PeldevioDiab.DefInstance.lblSaar
        myLinks(35) = PeldevioDiab.DefInstance.lblSamtykke
        myLinks(36) = PeldevioDiab.DefInstance.lblSirkulasjon
        myLinks(37) = PeldevioDiab.DefInstance.lblSU
        myLinks(38) = PeldevioDiab.DefInstance.lblSyn
        myLinks(39) = PeldevioDiab.DefInstance.lblTromb
        myLinks(40) = PeldevioDiab.DefInstance.lblVibra
        myLinks(41) = PeldevioDiab.DefInstance.lblWarfarin
        myLinks(42) = PeldevioDiab.DefInstance.lblFkort 'Farmako forkortet SU og ins
        For b = 0 To myLinks.Length - 1
            myLinks(b).ActiveCaption = myLinks(b).Caption
        Next b
        myLinks = Nothing
    End Sub
    ''' <summary>
    ''' Returns the Status of the first row matching user, patient and function. It returns "" when
    ''' no row matches or any exception occurs, so a row whose Status is empty also yields "".
    ''' </summary>
    Public Function HentDbInnstilling(ByVal BrukerID As String, ByVal PasientID As String, ByVal Funksjon As String, ByVal Aar As Integer) As String
        AApneDB()
        ' Apostrophes are removed from PasientID rather than doubled, so the ID written into the
        ' SQL text can differ from the one passed in. BrukerID and Funksjon have their apostrophes
        ' doubled instead.
        PasientID = PasientID.Replace("'", "") 'En feil eller urovekkende skjer i oracle ved apostrof i pasientID. FiD 101789.
        ' A BrukerID of "*", once apostrophes are stripped, drops the user filter, so any user's
        ' row for the patient can match. SkrivDbInnstilling relies on this by passing "'*'"-style
        ' quoted values back through here.
        If BrukerID.Replace("'", "") = "*" Then
            SQLsetn = "SELECT Status FROM tblInnstillinger WHERE PasientID LIKE '" & PasientID & "' AND Funksjon='" & Funksjon.Replace("'", "''") & "';"
        Else
            SQLsetn = "SELECT Status FROM tblInnstillinger WHERE BrukerID LIKE '" & BrukerID.Replace("'", "''") & "' AND PasientID LIKE '" & PasientID & "' AND Funksjon='" & Funksjon.Replace("'", "''") & "';"
        End If
        Try
            Dim DennePasDB As DAO.Recordset = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenDynaset)
            ' The loop body returns on its first pass, so it acts as an If: when several rows
            ' match, the first row in recordset order wins. LukkDB in Finally still runs before
            ' the value leaves the function.
            While Not DennePasDB.EOF
                Return CStr(DennePasDB.Fields("Status").Value)
            End While
        Catch ex As Exception
        Finally
            LukkDB()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Works like HentDbInnstilling but returns the Dato column. It returns Date.MinValue when no
    ''' row matches or the read fails.
    ''' </summary>
    Public Function HentDbInnstillingDato(ByVal BrukerID As String, ByVal PasientID As String, ByVal Funksjon As String) As Date
        AApneDB()
        PasientID = PasientID.Replace("'", "") 'En feil eller urovekkende skjer i oracle ved apostrof i pasientID. FiD 101789.
        ' Unlike HentDbInnstilling, BrukerID is compared to "*" as it stands, so only the bare
        ' string "*" drops the user filter.
        If BrukerID = "*" Then
            SQLsetn = "SELECT Dato FROM tblInnstillinger WHERE PasientID LIKE '" & PasientID & "' AND Funksjon='" & Funksjon.Replace("'", "''") & "';"
        Else
            SQLsetn = "SELECT Dato FROM tblInnstillinger WHERE BrukerID LIKE '" & BrukerID.Replace("'", "''") & "' AND PasientID LIKE '" & PasientID & "' AND Funksjon='" & Funksjon.Replace("'", "''") & "';"
        End If
        Try
            Dim DennePasDB As DAO.Recordset = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenDynaset)
            While Not DennePasDB.EOF
                Return CDate(DennePasDB.Fields("Dato").Value)
            End While
        Catch ex As Exception
        Finally
            LukkDB()
        End Try
        Return Date.MinValue
    End Function
    ''' <summary>
    ''' Writes a setting by updating an existing row or inserting a new one. Passing the literal
    ''' "NULL" for BrukerID or Dato writes SQL NULL. Any other value is quoted with doubled
    ''' apostrophes; for example BrukerID ab becomes 'ab'.
    ''' </summary>
    Public Sub SkrivDbInnstilling(ByVal BrukerID As String, ByVal PasientID As String, ByVal Funksjon As String, ByVal AAr As Integer, ByVal Status As String, ByVal Dato As String)
        PasientID = PasientID.Replace("'", "") 'En feil eller urovekkende skjer i oracle ved apostrof i pasientID. FiD 101789.
        If Dato <> "NULL" Then Dato = "'" & Dato.Replace("'", "''") & "'"
        If BrukerID <> "NULL" Then BrukerID = "'" & BrukerID.Replace("'", "''") & "'"
        ' For "AutoFastMed", every row for the patient and function is deleted first, whatever the
        ' user. The existence check below then normally finds nothing, and a fresh INSERT follows.
        If Funksjon = "AutoFastMed" Then
            AApneDB()
            Try
                SQLsetn = "DELETE FROM tblInnstillinger WHERE (PasientID='" & PasientID & "') AND (Funksjon='" & Funksjon.Replace("'", "''") & "');"
                dbNOKL2skj.Execute(SQLsetn)
            Catch ex As Exception
            Finally
                LukkDB()
            End Try
        End If
        ' BrukerID was quoted above, so it is turned back for the lookup. For example "'ab'"
        ' becomes "ab", while "NULL" becomes "*", which means any user.
        If HentDbInnstilling(BrukerID.Replace("NULL", "*").Replace("'", ""), PasientID, Funksjon, AAr) <> "" Then
            AApneDB()
            Try
                ' With a NULL user, the UPDATE touches every row for the patient and function,
                ' whatever BrukerID they carry. Otherwise it touches only that user's row.
                If BrukerID = "NULL" Then
                    SQLsetn = "UPDATE tblInnstillinger SET Status='" & Status.Replace("'", "''") & "', Dato=" & Dato & " WHERE PasientID='" & PasientID & "' AND Funksjon='" & Funksjon.Replace("'", "''") & "';"
                Else
                    SQLsetn = "UPDATE tblInnstillinger SET Status='" & Status.Replace("'", "''") & "', Dato=" & Dato & " WHERE BrukerID=" & BrukerID & " AND PasientID='" & PasientID & "' AND Funksjon='" & Funksjon.Replace("'", "''") & "';"
                End If
                dbNOKL2skj.Execute(SQLsetn)
            Catch ex As Exception
            Finally
                LukkDB()
            End Try
        Else
            AApneDB()
            Try
                ' AAr is written as a quoted text literal. This is the only branch that reports an
                ' exception in a MsgBox; the other database calls in this module swallow errors
                ' silently.
                SQLsetn = "INSERT INTO tblInnstillinger (BrukerID, PasientID, Funksjon, Aar, Status, Dato) VALUES(" & BrukerID & ", '" & PasientID & "', '" & Funksjon.Replace("'", "''") & "', '" & AAr & "', '" & Status.Replace("'", "''") & "', " & Dato & ");"
                dbNOKL2skj.Execute(SQLsetn)
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                LukkDB()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Deletes setting rows for a patient and function. BrukerID is quoted first, so the check
    ''' below strips apostrophes again: either "NULL" or "*" removes the rows of every user.
    ''' </summary>
    Public Sub SlettDbInnstilling(ByVal BrukerID As String, ByVal PasientID As String, ByVal Funksjon As String)
        PasientID = PasientID.Replace("'", "") 'En feil eller urovekkende skjer i oracle ved apostrof i pasientID. FiD 101789.
        If BrukerID <> "NULL" Then BrukerID = "'" & BrukerID.Replace("'", "''") & "'"
        AApneDB()
        Try
            If BrukerID = "NULL" Or BrukerID.Replace("'", "") = "*" Then
                SQLsetn = "DELETE FROM tblInnstillinger WHERE (PasientID='" & PasientID & "') AND (Funksjon='" & Funksjon.Replace("'", "''") & "');"
            Else
                SQLsetn = "DELETE FROM tblInnstillinger WHERE (BrukerID=" & BrukerID & ") AND (PasientID='" & PasientID & "') AND (Funksjon='" & Funksjon.Replace("'", "''") & "');"
            End If
            dbNOKL2skj.Execute(SQLsetn)
        Catch ex As Exception
        Finally
            LukkDB()
        End Try
    End Sub
    ''' <summary>
    ''' HentInfodocFastMed(True) runs first. The fourteen medication links are then disabled and
    ''' taken out of the tab order, so they cannot be edited by mouse or keyboard.
    ''' </summary>
    Public Sub AutoFasteMedisiner()
        HentInfodocFastMed(True)
        PeldevioDiab.DefInstance.lblKost.CtlEnabled = False
        PeldevioDiab.DefInstance.lblMet.CtlEnabled = False
        PeldevioDiab.DefInstance.lblSU.CtlEnabled = False
        PeldevioDiab.DefInstance.lblIns.CtlEnabled = False
        PeldevioDiab.DefInstance.lblGlit.CtlEnabled = False
        PeldevioDiab.DefInstance.lblGLP1.CtlEnabled = False
        PeldevioDiab.DefInstance.lblDPP4.CtlEnabled = False
        PeldevioDiab.DefInstance.lblSGLT2.CtlEnabled = False
        PeldevioDiab.DefInstance.lblAndreD.CtlEnabled = False
        PeldevioDiab.DefInstance.lblTromb.CtlEnabled = False
        PeldevioDiab.DefInstance.lblWarfarin.CtlEnabled = False
        PeldevioDiab.DefInstance.lblLipid.CtlEnabled = False
        PeldevioDiab.DefInstance.lblACE.CtlEnabled = False
        PeldevioDiab.DefInstance.lblAntallBT.CtlEnabled = False
        PeldevioDiab.DefInstance.lblKost.TabStop = False
        PeldevioDiab.DefInstance.lblMet.TabStop = False
        PeldevioDiab.DefInstance.lblSU.TabStop = False
        PeldevioDiab.DefInstance.lblIns.TabStop = False
        PeldevioDiab.DefInstance.lblGlit.TabStop = False
        PeldevioDiab.DefInstance.lblGLP1.TabStop = False
        PeldevioDiab.DefInstance.lblDPP4.TabStop = False
        PeldevioDiab.DefInstance.lblSGLT2.TabStop = False
        PeldevioDiab.DefInstance.lblAndreD.TabStop = False
        PeldevioDiab.DefInstance.lblTromb.TabStop = False
        PeldevioDiab.DefInstance.lblWarfarin.TabStop = False
        PeldevioDiab.DefInstance.lblLipid.TabStop = False
        PeldevioDiab.DefInstance.lblACE.TabStop = False
        PeldevioDiab.DefInstance.lblAntallBT.TabStop = False
    End Sub
    ''' <summary>
    ''' Re-enables the same fourteen links and returns them to the tab order, reversing
    ''' AutoFasteMedisiner. It does not reload or reset their captions.
    ''' </summary>
    Public Sub GjenopprettMedisiner()
        PeldevioDiab.DefInstance.lblKost.CtlEnabled = True
        PeldevioDiab.DefInstance.lblMet.CtlEnabled = True
        PeldevioDiab.DefInstance.lblSU.CtlEnabled = True
        PeldevioDiab.DefInstance.lblIns.CtlEnabled = True
        PeldevioDiab.DefInstance.lblGlit.CtlEnabled = True
        PeldevioDiab.DefInstance.lblGLP1.CtlEnabled = True
        PeldevioDiab.DefInstance.lblDPP4.CtlEnabled = True
        PeldevioDiab.DefInstance.lblSGLT2.CtlEnabled = True
        PeldevioDiab.DefInstance.lblAndreD.CtlEnabled = True
        PeldevioDiab.DefInstance.lblTromb.CtlEnabled = True
        PeldevioDiab.DefInstance.lblWarfarin.CtlEnabled = True
        PeldevioDiab.DefInstance.lblLipid.CtlEnabled = True
        PeldevioDiab.DefInstance.lblACE.CtlEnabled = True
        PeldevioDiab.DefInstance.lblAntallBT.CtlEnabled = True
        PeldevioDiab.DefInstance.lblKost.TabStop = True
        PeldevioDiab.DefInstance.lblMet.TabStop = True
        PeldevioDiab.DefInstance.lblSU.TabStop = True
        PeldevioDiab.DefInstance.lblIns.TabStop = True
        PeldevioDiab.DefInstance.lblGlit.TabStop = True
        PeldevioDiab.DefInstance.lblGLP1.TabStop = True
        PeldevioDiab.DefInstance.lblDPP4.TabStop = True
        PeldevioDiab.DefInstance.lblSGLT2.TabStop = True
        PeldevioDiab.DefInstance.lblAndreD.TabStop = True
        PeldevioDiab.DefInstance.lblTromb.TabStop = True
        PeldevioDiab.DefInstance.lblWarfarin.TabStop = True
        PeldevioDiab.DefInstance.lblLipid.TabStop = True
        PeldevioDiab.DefInstance.lblACE.TabStop = True
        PeldevioDiab.DefInstance.lblAntallBT.TabStop = True
    End Sub
End Module
