' Builds diabetes reports in a spreadsheet grid window and prints or exports that grid. LagListe
' lists patients from tblDiabDiagRpt; LagTabell writes one row per tblPeldevioDiab form, with
' columns defined by ByggArraysForTabeller and lab values from LabSamling; LagSamleTabell feeds
' the same forms into LabSamling and writes counts, percentages and averages. Each builder
' replaces or reuses the shared form frmSpreadPeker and writes a heading that the print routines
' later split at its line breaks, so a grid must be built before printing. The lab fields
' strLabVerdi, strLabDato, sngLabVerdi and datLabDato are overwritten by every FinnLabFraSamling
' or SplittLabVerdi call and read right after.
Imports DAO
Imports FPSpread

Module modValnevikRpt

    ''' <summary>
    ''' Last grid row holding data after a build: LagListe sets it to the last patient row, the
    ''' table builders to the row before their next free row, so a LagTabell build with no accepted
    ''' forms leaves 1.
    ''' </summary>
    Public MaxTabRadNr As Integer
    ''' <summary>
    ''' Path of the report database that LagListe reads; it is copied from strRappDBNavn on every
    ''' LagListe call.
    ''' </summary>
    Private DataFilNavn As String
    ''' <summary>
    ''' Width per grid column, set to the widest text plus one whenever a table is built;
    ''' SkrivTabell adds these up to decide how many columns fit on one printed page.
    ''' </summary>
    Private KolonneBredde(100) As Integer
    Private frmRappVinduPeker As frmObdaNo
    ''' <summary>
    ''' Grid form currently shown. LagListe, LagTabell and LagSamleTabell close an existing one with
    ''' AvsluttGrid and create a new one, while LagTabell_FoersteVariant and LagTabell_Dao reuse it.
    ''' The print routines read the heading from its Overskrift1 box.
    ''' </summary>
    Public frmSpreadPeker As frmSpread
    ''' <summary>
    ''' DAO snapshot used by LagTabell_Dao while it fills the grid; it is set to Nothing when the
    ''' grid is done.
    ''' </summary>
    Private recSkjema As DAO.Recordset
    ''' <summary>
    ''' Late-bound reference to the print dialog on the main form, set by SkrivListe, SkrivTabell
    ''' and SkrivSamleTabell before each print.
    ''' </summary>
    Private Printerdialog As Object
    ''' <summary>
    ''' Number of grid columns the table builders and SkrivTabell loop over: 71 after
    ''' ByggArraysForTabeller, or the field count of the query in LagTabell_FoersteVariant and
    ''' LagTabell_Dao.
    ''' </summary>
    Private AntKolonner As Short
    ''' <summary>
    ''' Both arrays hold 76 entries, but ByggArraysForTabeller fills indices 1 to 71 and every loop
    ''' over them starts at index 1.
    ''' </summary>
    Private SpreadNavn(75) As String
    Private OpprNavn(75) As String
    ''' <summary>
    ''' When True, LagTabell keeps only the first accepted form of each patient, which the query's
    ''' SKJEMALAGET DESC order makes the newest; when False every accepted form gets its own row.
    ''' </summary>
    Public blnKunNyestePrPas As Boolean = True
    Public ResFil As String
    Public strKnappeText As String = "Vis Alle"
    Public strExcelPath As String  'katalog for skriving
    Public strExcelNavn As String  'filnavn for skriving Excelfil
    ''' <summary>
    ''' Scratch results of the last FinnLabFraSamling or SplittLabVerdi call, shared with the table
    ''' builders; each call overwrites them, so a caller must read them before the next call.
    ''' </summary>
    Private strLabVerdi As String
    ''' <summary>
    ''' Numeric form of strLabVerdi set by FinnLabFraSamling, 0 when the text does not parse;
    ''' LagTabell copies it for the cholesterol/HDL ratio.
    ''' </summary>
    Private sngLabVerdi As Single
    Private strLabDato As String
    ''' <summary>
    ''' Date parsed by SplittLabVerdi, or 1/1/1900 when no date could be parsed; LagSamleTabell
    ''' compares against that value to decide whether to fall back to the form date.
    ''' </summary>
    Private datLabDato As Date

    'Skriv status ut til statusboksen
    Dim StatusTxt(8) As String

    ''' <summary>
    ''' Converts a value to Short without failing on DBNull, non-numeric text or values outside
    ''' -32768 to 32767, all of which give 0. CInt rounds first, so the number 12.6 gives 13, while
    ''' 40000 gives 0.
    ''' </summary>
    Public Function CXInt(ByVal InnVar) As Short
        Dim IVar As Integer = 0
        If Not IsDBNull(InnVar) Then
            If IsNumeric(InnVar) Then IVar = CInt(InnVar)
        End If
        If IVar < -32768 Then IVar = 0
        If IVar > 32767 Then IVar = 0
        CXInt = CShort(IVar)
    End Function

    ''' <summary>
    ''' Converts the value to text, with DBNull giving an empty string.
    ''' </summary>
    Public Sub FyllTekst(ByVal Kol As Integer, ByVal Rad As Integer, ByVal Tekst As Object, ByVal Innhold As String)
        Dim Var_Tekst As String
        If IsDBNull(Tekst) Then
            Var_Tekst = ""
        Else
            Var_Tekst = CStr(Tekst)
        End If
    End Sub

    ''' <summary>
    ''' Converts the value to Double, with DBNull giving 0; text that CDbl cannot convert raises an
    ''' InvalidCastException.
    ''' </summary>
    Public Sub FyllDesTall(ByVal Kol As Integer, ByVal Rad As Integer, ByVal DesTall As Object, ByVal Innhold As String)
        Dim Var_DesTall As Double
        If IsDBNull(DesTall) Then
            Var_DesTall = 0
        Else
            Var_DesTall = CDbl(DesTall)
        End If
    End Sub

    ''' <summary>
    ''' Converts the value to Short, with DBNull giving 0; CShort raises an exception for values
    ''' outside the Short range or text it cannot convert.
    ''' </summary>
    Public Sub FyllHelTall(ByVal Kol As Integer, ByVal Rad As Integer, ByVal HelTall As Object, ByVal Innhold As String)
        Dim Var_HelTall As Short
        If IsDBNull(HelTall) Then
            Var_HelTall = 0
        Else
            Var_HelTall = CShort(HelTall)
        End If
    End Sub

    Public Sub LagListe_Dao()

    End Sub

    ''' <summary>
    ''' Entry point for the patient list: it stops at once if an earlier build was aborted, calls
    ''' SXHentDiagnose between two status lines and then builds the grid with LagListe, which reads
    ''' tblDiabDiagRpt from the report database.
    ''' </summary>
    Public Sub ByggListeDatabase()


        ' LagListe sets blnByggAvbrutt when it finds no patients, and nothing in this module sets
        ' it back to False, so after such a run this entry point returns without doing anything.
        If blnByggAvbrutt Then Exit Sub
        SkrivStatus("Finner diabetes-pasientene...")

        'nye variable for rapporten
        Dim blnTMP1 As Boolean = False
        Dim blnTMP2 As Boolean = False
        Dim blnTMP3 As Boolean = True
        SXHentDiagnose()
        Dim blnTMP4 As Boolean = False
        Dim blnTMP5 As Boolean = False

        SkrivStatus("Hentet diabetes-pasientene.")
        LagListe()

    End Sub


    ''' <summary>
    ''' Reads every named patient from tblDiabDiagRpt and fills a new grid form with one row per
    ''' patient: running number, name, birth date, sex, age, consent, diabetes type, last diagnosis
    ''' date, last form date with its state, and regular doctor. With no rows it shows a message and
    ''' sets blnByggAvbrutt instead of creating a form.
    ''' </summary>
    Public Sub LagListe()

        Dim ArkPek As AxFPSpread.AxvaSpread
        FinnOmr()

        ' The doctor name in the heading is BrSign, or ALLE when no sign is given and Stjerne is
        ' "*". The three filter cases used throughout this module are: a sign and no star, a sign
        ' with a star, and no sign with a star.
        Dim strLegeNavn As String = BrSign
        If BrSign = "" And Stjerne = "*" Then strLegeNavn = "ALLE"


        DataFilNavn = strRappDBNavn
        ' Rows with an empty or NULL Pasnavn are left out, since a NULL never satisfies the <>
        ' test, and the descending birth date order puts the youngest patients first.
        SQLsetn = "SELECT * FROM tblDiabDiagRpt WHERE Pasnavn <> '' ORDER BY PasFdato DESC ; "

        Dim dbs1p As OleDb.OleDbConnection
        Dim cmd1p As OleDb.OleDbCommand
        Dim rde1p As OleDb.OleDbDataReader
        Dim strDBNavn As String
        ' A failure to open the database or run the query shows the whole exception text and calls
        ' Application.ExitThread, which ends the message loop of the current thread.
        Try
            strDBNavn = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
              "Data Source=" & DataFilNavn & ";"
            dbs1p = New OleDb.OleDbConnection(strDBNavn)
            If dbs1p.State = ConnectionState.Closed Then dbs1p.Open()
            cmd1p = New OleDb.OleDbCommand(SQLsetn, dbs1p)
            rde1p = cmd1p.ExecuteReader()
        Catch Ex As Exception
            MsgBox(Ex.ToString, MsgBoxStyle.Critical, "Lag Liste: DiabData")
            Application.ExitThread()
        End Try

        ' With no rows, the message text depends on the filter case; the reader and connection are
        ' closed and blnByggAvbrutt is set, so ByggListeDatabase will not build again.
        If rde1p.HasRows = False Then ' ingen pasienter ble funnet
            Dim retur As Object
            Dim Meldingen As Object
            Dim Vtype As Object
            Dim Tittelen As Object
            Dim strTmp As String
            If BrSign <> "" And Stjerne = "" Then strTmp = "For lege " & BrSign & " er det ikke funnet ICPC-2 diagnose T89/T90 eller" & vbNewLine & "utfylt diabetes-skjema på LISTEPASIENTER i angitt periode."
            If BrSign <> "" And Stjerne = "*" Then strTmp = "For lege " & BrSign & " er det ikke funnet ICPC-2 diagnose T89/T90 eller" & vbNewLine & "utfylt diabetes-skjema i angitt periode."
            If BrSign = "" And Stjerne = "*" Then strTmp = "Det ikke funnet noen ICPC-2 diagnoser T89/T90 eller" & vbNewLine & "utfylte diabetes-skjemaer i angitt periode."
            Meldingen = strTmp
            Vtype = 49
            Tittelen = "Valnevik Diabetes"
            retur = MsgBox(Meldingen, Vtype, Tittelen)

            rde1p.Close()
            rde1p = Nothing
            If dbs1p.State = ConnectionState.Open Then dbs1p.Close()

            blnByggAvbrutt = True
            Exit Sub
        Else
            ' Only one report grid is kept: an existing form is closed with AvsluttGrid before a
            ' fresh frmSpread replaces it.
            If frmSpreadPeker IsNot Nothing Then frmSpreadPeker.AvsluttGrid()
            frmSpreadPeker = New frmSpread
            With frmSpreadPeker
                ArkPek = .SpreadArk
            End With

            Dim strOverskrift As String
            strOverskrift = " "
            If BrSign <> "" And Stjerne = "" Then strOverskrift = "Listepasienter som har fått diagnosen diabetes mellitus eller fått utfylt"
            If BrSign <> "" And Stjerne = "*" Then strOverskrift = "Pasienter som har fått diagnosen diabetes mellitus eller fått utfylt"
            If BrSign = "" And Stjerne = "*" Then strOverskrift = "Pasienter som har fått diagnosen diabetes mellitus eller fått utfylt"
            ' The heading gets three lines: the filter text, the period, and the print date with
            ' the doctor. SkrivListe splits it at its two line breaks into three print header
            ' parts, so both line breaks must stay.
            strOverskrift = strOverskrift & vbNewLine & " diabetesskjema i perioden " & strOverskriftFraDato & " - " & strOverskriftTilDato & "." & vbNewLine & "(Utskrift " & Today & " Lege: " & strLegeNavn & ")"
            frmSpreadPeker.Overskrift1.Text = strOverskrift

            With ArkPek
                ' With BlockMode on, a property or Action applies to the whole range from Col, Row
                ' to Col2, Row2; here every cell in columns 0 to 20 and rows 0 to 1500 is cleared
                ' before writing.
                .Col = 0 : .Row = 0 : .Col2 = 20 : .Row2 = 1500
                .BlockMode = True : .Action = FPSpread.ActionConstants.ActionClear : .BlockMode = False
                .AllowCellOverflow = True : .TypeMaxEditLen = 100
                .AllowCellOverflow = True : .TypeMaxEditLen = 100

                ' Column 0 and row 0 are the control's own header column and row; hiding them
                ' leaves row 1 of the sheet as the only heading.
                .Col = 0
                .ColHidden = True
                .Row = 0
                .RowHidden = True
                ' Columns 1 to 11 of rows 1 to 15 get font size 11, but rows 2 onward are set to
                ' size 7 further down, so only the heading row keeps size 11.
                .Col = 1
                .Col2 = 11
                .Row = 1
                .Row2 = 15
                .BlockMode = True
                .FontSize = 11
                .BlockMode = False
                .ColWidth(1) = 4
                ' Row 1 holds the headings; each ColWidth call sets the width of the column whose
                ' heading is written right after it.
                .SetText(1, 1, "Nr.")
                .ColWidth(2) = 25
                .SetText(2, 1, "Pasientnavn")
                .ColWidth(3) = 9
                .SetText(3, 1, "Født")
                .ColWidth(4) = 6
                .SetText(4, 1, "Kjønn")
                .ColWidth(5) = 5
                .SetText(5, 1, "Alder")
                .ColWidth(6) = 8
                .SetText(6, 1, "Samtykke")
                .ColWidth(7) = 8
                .SetText(7, 1, "DiabType")
                .ColWidth(8) = 9
                .SetText(8, 1, "Siste diagn")
                .ColWidth(9) = 15
                .SetText(9, 1, "Siste skjema")
                .ColWidth(10) = 11
                .SetText(10, 1, "Fastlege")

                Dim intTellerRad As Integer = 1
                Dim intTellerKol As Object = 0
                Dim intTellerNr As Object = 0
                Dim strPasID As Object = 0
                ' intTellerKol is 0, so Col becomes 1; Row -1 addresses the whole column, so every
                ' cell in column 1 becomes an edit cell allowing 255 characters.
                .Col = intTellerKol + 1 : .Row = -1
                'row -1 er bakgrunden
                .CellType = FPSpread.CellTypeConstants.CellTypeEdit
                .TypeMaxEditLen = 255
                .CellType = FPSpread.CellTypeConstants.CellTypeEdit : .Text = " "
                ' Data rows 2 to 1500 of columns 1 to 10 use the smaller font size 7.
                .Col = 1
                .Col2 = 10
                .Row = intTellerRad + 1
                .Row2 = 1500
                .BlockMode = True
                .FontSize = 7
                .BlockMode = False
                .Col = intTellerKol + 1

                Dim intDimen As Short = 0
                Dim strTmp1 As Object = False
                ' Each reader row becomes the next grid row from row 2 on, with its running number
                ' in column 1; intTellerNr and intTellerRad therefore always differ by one.
                While rde1p.Read()

                    intTellerRad = intTellerRad + 1 : intTellerNr = intTellerNr + 1
                    .SetText(1, intTellerRad, intTellerNr)

                    ' Rows flagged Ekstern get the prefix "*** " before the upper-cased name so
                    ' they stand out in the list.
                    If rde1p!Ekstern Then
                        .SetText(2, intTellerRad, "*** " & UCase(rde1p!PasNavn))
                    Else
                        .SetText(2, intTellerRad, UCase(rde1p!PasNavn))
                    End If


                    ' The birth date is shown as year.month.day; the dots in the format are
                    ' literal, so 7 March 1950 always gives 1950.03.07. A NULL or non-date value
                    ' leaves the cell empty.
                    If Not IsDBNull(rde1p!PasFdato) Then
                        If IsDate(rde1p!PasFdato) Then
                            Dim datFDato As Date = rde1p!PasFdato
                            Dim strFDato As String = datFDato.ToString("yyyy.MM.dd")
                            .SetText(3, intTellerRad, strFDato)
                        End If
                    End If 'IsDBNull
                    If Not IsDBNull(rde1p!PasKjonn) Then
                        Dim strKjonn As Object
                        ' Sex "F" is shown as "K"; any other stored value, such as "M", is shown
                        ' unchanged.
                        If rde1p!PasKjonn = "F" Then
                            strKjonn = "K"
                        Else
                            strKjonn = rde1p!PasKjonn
                        End If
                        .SetText(4, intTellerRad, strKjonn)
                    End If 'IsDBNull

                    .SetText(5, intTellerRad, rde1p!PasAlder & " år")


                    ' A stored "?" in Samtykke or DiabType is written as an empty cell, and a NULL
                    ' leaves the cell untouched.
                    If Not IsDBNull(rde1p!Samtykke) Then
                        Dim strSamtykke As String
                        strSamtykke = CStr(rde1p!Samtykke)
                        If strSamtykke = "?" Then strSamtykke = ""
                        .SetText(6, intTellerRad, strSamtykke)
                    End If ' IsDBNull
                    If Not IsDBNull(rde1p!DiabType) Then
                        Dim strDiabType As String
                        strDiabType = CStr(rde1p!DiabType)
                        If strDiabType = "?" Then strDiabType = ""
                        .SetText(7, intTellerRad, strDiabType)
                    End If ' IsDBNull

                    Dim strSisteDiag As String = " "
                    If Not IsDBNull(rde1p!DiagDato) Then
                        If IsDate(rde1p!DiagDato) Then
                            Dim datSisteDiag As Date = rde1p!DiagDato
                            strSisteDiag = datSisteDiag.ToString("yyyy.MM.dd")
                            .SetText(8, intTellerRad, strSisteDiag)
                        End If
                    End If ' IsDBNull
                    ' Column 9 first gets the last change date marked Åpent; when SkjemaAvsluttet
                    ' also holds a date it overwrites the cell with that date marked Låst. For
                    ' changed 2020.01.05 and closed 2020.02.01 the cell reads 2020.02.01. Låst.
                    If Not IsDBNull(rde1p!skjemaendret) Then
                        If IsDate(rde1p!skjemaendret) Then
                            Dim datSisteSkjema As Date = rde1p!skjemaendret
                            Dim strSisteSkjema As String = datSisteSkjema.ToString("yyyy.MM.dd")
                            .SetText(9, intTellerRad, strSisteSkjema & ". Åpent")
                        End If
                    End If ' IsDBNull
                    If Not IsDBNull(rde1p!SkjemaAvsluttet) Then
                        If IsDate(rde1p!SkjemaAvsluttet) Then
                            Dim datSisteSkjema As Date = rde1p!SkjemaAvsluttet
                            Dim strSisteSkjema As String = datSisteSkjema.ToString("yyyy.MM.dd")
                            .SetText(9, intTellerRad, strSisteSkjema & ". Låst")
                        End If
                    End If ' IsDBNull
                    If Not IsDBNull(rde1p!Fastlege) Then
                        Dim strFastlege As String
                        strFastlege = CStr(rde1p!Fastlege)
                        .SetText(10, intTellerRad, strFastlege)
                    End If ' IsDBNull


                    .BlockMode = False
                End While
                ' After n patients intTellerRad is n + 1, the last written grid row, since row 1
                ' holds the headings.
                MaxTabRadNr = intTellerRad

                .VisibleRows = .DataRowCnt
                .VisibleCols = 9
                .ScrollBarShowMax = False

                ' Columns 1 to 5 of all rows holding data are locked, and Protect makes the lock
                ' take effect; columns 6 to 10 stay editable.
                .Col = 1 : .Col2 = 5 : .Row = 1 : .Row2 = .DataRowCnt
                .BlockMode = True : .Lock = True : .Protect = True : .BlockMode = False
                ' DoEvents lets the window process pending messages, such as repaints, before the
                ' reader is closed and the form is shown.
                System.Windows.Forms.Application.DoEvents()
            End With 'arkPek

            rde1p.Close()
            rde1p = Nothing
            If dbs1p.State = ConnectionState.Open Then dbs1p.Close()

            frmSpreadPeker.Show()
        End If

    End Sub

    ''' <summary>
    ''' Prints the list built by LagListe in pages of 40 data rows, each with the three heading
    ''' lines and a page number footer. Choosing Cancel in the print dialog jumps to the end without
    ''' printing.
    ''' </summary>
    Public Sub SkrivListe(ByRef ArkPrint As AxFPSpread.AxvaSpread)

        ' The heading from LagListe is split into its three lines. InStr is 1-based, so
        ' Substring(0, intPeker - 1) takes the text before the line break and Substring(intPeker +
        ' 1) starts after both of its characters. For "A" & vbNewLine & "B", intPeker is 2, giving
        ' "A" and "B".
        Dim ARad1 As String = frmSpreadPeker.Overskrift1.Text
        Dim intPeker As Short
        intPeker = InStr(ARad1, vbNewLine)
        Dim ARad1_1 As String = ARad1.Substring(0, intPeker - 1)
        ARad1 = ARad1.Substring(intPeker + 1)
        intPeker = InStr(ARad1, vbNewLine)
        Dim ARad2_1 As String = ARad1.Substring(0, intPeker - 1)
        Dim ARad2_2 As String = ARad1.Substring(intPeker + 1)

        With ArkPrint

            ' CancelError makes the dialog raise an error when the user cancels, and On Error
            ' sends that error to PrintNei, so nothing is printed.
            Printerdialog = frmObdaNo.DefInstance.cdiPrDialog
            Printerdialog.Flags = 1048836
            Printerdialog.CancelError = True
            On Error GoTo PrintNei
            Printerdialog.ShowPrinter

            Dim Vant As Short

            Vant = Printerdialog.Copies
            Dim ArkPrint1 As Short


            Dim RadPrSide As Short
            Dim AntSider As Short
            Dim LRad As Short
            ' 40 data rows go on each printed page; row 1 holds the headings and is not counted.
            RadPrSide = 40
            .PrintMarginTop = 900
            .PrintMarginLeft = 400
            .PrintGrid = False
            .PrintBorder = False
            ' PrintTypeCellRange prints only the block given by Col, Col2, Row and Row2, which the
            ' loop below moves from page to page over columns 1 to 9.
            .PrintType = FPSpread.PrintTypeConstants.PrintTypeCellRange
            ' The header holds the three heading lines, separated by /n, with the third line in a
            ' smaller font size than the first two.
            .PrintHeader = "/fn""Times""/fz""14""/fb1" & ARad1_1 & "/n" & ARad2_1 & "/fz""12""/n" & ARad2_2
            .RowsFrozen = 1
            .Col = 1
            .Col2 = 9
            LRad = .DataRowCnt     'antall linjer i spread

            ' The data rows are rows 2 to LRad.
            AntSider = (LRad - 1) \ RadPrSide
            ' The page count rounds up: with DataRowCnt 95 there are 94 data rows, 94 \ 40 is 2,
            ' and since 80 is below 94 a third page is added.
            If RadPrSide * AntSider < LRad - 1 Then AntSider = AntSider + 1

            ArkPrint1 = 1
            .Row = 2
            .Row2 = .Row + RadPrSide - 1
            ' Each pass prints one page from Row to Row2, with Row2 cut back to the last data row
            ' on the final page; with 95 rows the pages cover rows 2-41, 42-81 and 82-95.
            While .Row <= LRad
                If .Row2 > LRad Then .Row2 = LRad
                .PrintFooter = "/cVALNEVIK Diabetesrapport/rSide " & ArkPrint1 & " av " & AntSider

                .PrintSheet()

                .Row = .Row + RadPrSide
                .Row2 = .Row + RadPrSide - 1
                ArkPrint1 = ArkPrint1 + 1
            End While
            GoTo PrintNei

        End With

PrintNei:

    End Sub
    ''' <summary>
    ''' Defines the detailed table's layout: for each grid column its heading and source field, with
    ''' AntKolonner set to 71, plus the row captions SamleTabNavn for the summary. LagTabell relies
    ''' on the order: every heading it fills from the lab collection or by splitting a form field
    ''' must be directly followed by its date column, and Kolesterol/HDL must come after Kolesterol
    ''' and HDL.
    ''' </summary>
    Public Sub ByggArraysForTabeller()

        ' Index = grid column. SpreadNavn is the heading, and LagTabell picks special handling by
        ' this exact text. OpprNavn is the tblPeldevioDiab field read for ordinary columns. Entries
        ' whose value comes from the lab collection or is computed have no field of their own.
        SpreadNavn(1) = "Navn" : OpprNavn(1) = "XNavn"
        SpreadNavn(2) = "Fødselsdato" : OpprNavn(2) = "XFDato"
        SpreadNavn(3) = "Fastlege" : OpprNavn(3) = "XFastlege"
        SpreadNavn(4) = "Dato" : OpprNavn(4) = "SkjemaEndret"
        SpreadNavn(5) = "Samtykke" : OpprNavn(5) = "Samtykke"
        SpreadNavn(6) = "Diabetestype" : OpprNavn(6) = "DiabType"
        SpreadNavn(7) = "Diagnoseår" : OpprNavn(7) = "DiagAar"
        SpreadNavn(8) = "Høyde" : OpprNavn(8) = "Hoyde"
        SpreadNavn(9) = "Vekt" : OpprNavn(9) = "ktrVekt"
        SpreadNavn(10) = "Vekt-dato" : OpprNavn(10) = ""
        SpreadNavn(11) = "KMI" : OpprNavn(11) = "ktrBMI"
        SpreadNavn(12) = "KMI-dato" : OpprNavn(12) = ""

        SpreadNavn(13) = "HbA1c" : OpprNavn(13) = "XHbA1c"
        SpreadNavn(14) = "HbA1c-dato" : OpprNavn(14) = "XHbA1c-dato"
        SpreadNavn(15) = "Kolesterol" : OpprNavn(15) = "XKolesterol"
        SpreadNavn(16) = "Kol-dato" : OpprNavn(16) = "XKol-dato"
        SpreadNavn(17) = "HDL" : OpprNavn(17) = "XHDL"
        SpreadNavn(18) = "HDL-dato" : OpprNavn(18) = "XHDL-dato"
        SpreadNavn(19) = "Kolesterol/HDL" : OpprNavn(19) = "XKolRatio"
        SpreadNavn(20) = "LDL" : OpprNavn(20) = "XLDL"
        SpreadNavn(21) = "LDL-dato" : OpprNavn(21) = "XLDL-dato"
        SpreadNavn(22) = "Triglycerider" : OpprNavn(22) = "XTriglycerider"
        SpreadNavn(23) = "Trigl-dato" : OpprNavn(23) = "XTriglycerider-dato"
        SpreadNavn(24) = "ACR" : OpprNavn(24) = "XACR"
        SpreadNavn(25) = "ACR-dato" : OpprNavn(25) = "XACR-dato"

        SpreadNavn(26) = "Blodtrykk" : OpprNavn(26) = "ktrBT"
        SpreadNavn(27) = "Blodtrykk-dato" : OpprNavn(27) = ""
        SpreadNavn(28) = "Røykestatus" : OpprNavn(28) = "ktrRoyk"
        SpreadNavn(29) = "Fotpuls" : OpprNavn(29) = "ktrFotPuls"
        SpreadNavn(30) = "Vibrasjon/monofilament" : OpprNavn(30) = "ktrVibra"
        SpreadNavn(31) = "Egenktr blodsukker" : OpprNavn(31) = "ktrEgenktr"
        SpreadNavn(32) = "Mosjon (dager/uke)" : OpprNavn(32) = "ktrMosjon"
        SpreadNavn(33) = "Øyeundersøkelse" : OpprNavn(33) = "ktrOye"
        SpreadNavn(34) = "Ktr. hos indremed." : OpprNavn(34) = "ktrIndremed"
        SpreadNavn(35) = "Diabeteskurs" : OpprNavn(35) = "Kurs"
        SpreadNavn(36) = "Kun kost/mosjon" : OpprNavn(36) = "behKost"
        SpreadNavn(37) = "Metformin" : OpprNavn(37) = "behMet"
        SpreadNavn(38) = "Sulfonylurea" : OpprNavn(38) = "behSU"
        SpreadNavn(39) = "Glitazon" : OpprNavn(39) = "behGlit"
        SpreadNavn(40) = "Andre antidiabetika" : OpprNavn(40) = "behAndreD"
        SpreadNavn(41) = "Insulin" : OpprNavn(41) = "behIns"
        SpreadNavn(42) = "Albyl-E/andre platehemmere" : OpprNavn(42) = "behTromb"
        SpreadNavn(43) = "Antikoagulasjonsbeh." : OpprNavn(43) = "behWarfarin"
        SpreadNavn(44) = "Lipidsenkende" : OpprNavn(44) = "behLipid"
        SpreadNavn(45) = "ACE-hemmer/All-blokker" : OpprNavn(45) = "behACE"
        SpreadNavn(46) = "Antall blodtrykksmed." : OpprNavn(46) = "behAntallBT"
        SpreadNavn(47) = "Koronar hjertesykdom" : OpprNavn(47) = "kplHjerte"
        SpreadNavn(48) = "Hjertesykdom (årstall)" : OpprNavn(48) = "kplKoronarDebut"
        SpreadNavn(49) = "Atrieflimmer" : OpprNavn(49) = "kplAtrieflimmer"
        SpreadNavn(50) = "Hjerneslag" : OpprNavn(50) = "kplHjerne"
        SpreadNavn(51) = "Hjerneslag (årstall)" : OpprNavn(51) = "kplHjerneslagDebut"
        SpreadNavn(52) = "Retinopati" : OpprNavn(52) = "kplRetinopati"
        SpreadNavn(53) = "Laserbeh(årstall)" : OpprNavn(53) = "kplLaser"
        SpreadNavn(54) = "Nedsatt syn" : OpprNavn(54) = "kplSyn"
        SpreadNavn(55) = "Albuminuri/nefropati" : OpprNavn(55) = "kplNyrepat"
        SpreadNavn(56) = "Karkirurgi" : OpprNavn(56) = "kplSirkulasjon"
        SpreadNavn(57) = "Amputasjon" : OpprNavn(57) = "kplAmputasjon"
        SpreadNavn(58) = "AmputasjonDebut" : OpprNavn(58) = "AmputasjonDebut"
        SpreadNavn(59) = "Diabetessår" : OpprNavn(59) = "kplSaar"
        SpreadNavn(60) = "Hypoglykemi" : OpprNavn(60) = "kplHypoglyk"
        SpreadNavn(61) = "Diabetes i fam" : OpprNavn(61) = "arvForeldreBarn"
        SpreadNavn(62) = "Tidlig koronarsyk. i fam" : OpprNavn(62) = "arvHjerteslekt"
        SpreadNavn(63) = "Etnisitet" : OpprNavn(63) = "arvEtnisk"
        SpreadNavn(64) = "Fedmekirurgi" : OpprNavn(64) = "FedmeKirurgi"
        SpreadNavn(65) = "10 års risiko" : OpprNavn(65) = "Risiko"
        SpreadNavn(66) = "eGFR" : OpprNavn(66) = ""
        SpreadNavn(67) = "Førerkort" : OpprNavn(67) = "Fkort"
        SpreadNavn(68) = "GLP1" : OpprNavn(68) = "GLP1"
        SpreadNavn(69) = "DPP4" : OpprNavn(69) = "DPP4"
        SpreadNavn(70) = "SGLT2" : OpprNavn(70) = "SGLT2"
        SpreadNavn(71) = "InsulinAdm" : OpprNavn(71) = "InsulinAdm"
        AntKolonner = 71
        ' Captions for the summary rows; LagSamleTabell shows entries 1 to 6 in grid rows 2 to 7
        ' and entries 8 to 14 in rows 8 to 14, and picks the decimal format of an average by
        ' searching these captions for text such as "blod" or "mi".
        SamleTabNavn(1) = "Måling av HbA1c"
        SamleTabNavn(2) = "Måling av systolisk blodtrykk"
        SamleTabNavn(3) = "Måling av diastolisk blodtrykk"
        SamleTabNavn(4) = "Måling av total-kolesterol"
        SamleTabNavn(5) = "Måling av HDL-kolesterol"
        SamleTabNavn(6) = "Måling av LDL-kolesterol"
        SamleTabNavn(7) = "Måling av triglycerider"
        SamleTabNavn(8) = "Vekt angitt"
        SamleTabNavn(9) = "KMI"
        SamleTabNavn(10) = "Høyde angitt"
        SamleTabNavn(11) = "Røykevaner angitt"
        SamleTabNavn(12) = "Undersøkelse av fotpuls"
        SamleTabNavn(13) = "Undersøkelse med monofilament og/eller stemmegaffel"
        SamleTabNavn(14) = "Undersøkelse av øyebunn"
        SamleTabNavn(15) = ""

    End Sub

    ''' <summary>
    ''' Fetches text of the form value(date) from LabSamling.HentPasSisteLab for the patient and lab
    ''' number and splits it: strLabVerdi gets the text before the first "(", strLabDato the text
    ''' between it and the next ")", and sngLabVerdi the value as a number. For "6,8(2021.03.04)"
    ''' the results are "6,8", "2021.03.04" and 6.8. Text without "(" is all value with an empty
    ''' date.
    ''' </summary>
    Public Sub FinnLabFraSamling(ByVal InnPasID As String, ByVal InnNr As Integer)

        Dim strTmp As String
        strTmp = LabSamling.HentPasSisteLab(InnPasID, InnNr)
        LoggStatus("Henter ut: " & strTmp)
        ' All three results are reset first so a value from the previous lookup cannot remain.
        strLabVerdi = ""
        sngLabVerdi = 0
        strLabDato = ""
        strLabVerdi = strTmp
        Dim intPos As Integer
        If strTmp.IndexOf("(") <> -1 Then
            intPos = strTmp.IndexOf("(")
            strLabVerdi = strTmp.Remove(intPos)
            strLabDato = strTmp.Substring(intPos + 1)
            If strLabDato.IndexOf(")") <> -1 Then
                strLabDato = strLabDato.Remove(strLabDato.IndexOf(")"))
            End If
        End If
        ' A comma is turned into a point and parsed with en-US rules, so both "6,8" and "6.8" give
        ' 6.8 whatever the machine's culture; text that still fails to parse gives 0.
        Dim ci1 As System.Globalization.CultureInfo
        ci1 = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        Try
            sngLabVerdi = Single.Parse(strLabVerdi.Replace(",", "."), ci1)
        Catch Ex As Exception
            sngLabVerdi = 0
        End Try
    End Sub

    ''' <summary>
    ''' Returns an estimated GFR rounded to a whole number as text, or "0" when an input is
    ''' unusable: age below 1, creatinine that is not numeric or below 1 after CInt rounding, or sex
    ''' other than "M" or "K". Women's results are multiplied by 0.742. For age 60 and creatinine 88
    ''' the formula gives about 76.6, returned as "77"; for a woman about 56.8, returned as "57".
    ''' </summary>
    Function EGFR(ByVal intAlder As Integer, _
        ByVal strKreat As String, ByVal strinnKjonn As String) As String

        Dim strTmp As String = "0"
        'sjekker om vi har oppgitt alder
        If IsDBNull(intAlder) Then Return strTmp
        If IsNumeric(intAlder) = False Then Return strTmp
        If intAlder < 1 Then Return strTmp
        'sjekker om vi har oppgitt kreatinin
        If IsDBNull(strKreat) Then Return strTmp
        If IsNumeric(strKreat) = False Then Return strTmp
        Dim intKreat As Integer = 0
        Try
            intKreat = CInt(strKreat)
        Catch ex As Exception
            intKreat = 0
        End Try
        If intKreat < 1 Then Return strTmp
        'sjekker om vi har oppgitt kjønn
        If IsDBNull(strinnKjonn) Then Return strTmp
        If strinnKjonn <> "M" And strinnKjonn <> "K" Then Return strTmp
        Dim dblestimertGFR As Double
        If strinnKjonn = "K" Then dblestimertGFR = 175 * (((intKreat) / 88.4) ^ -1.154) * (intAlder ^ -0.203) * 0.742
        If strinnKjonn = "M" Then dblestimertGFR = 175 * (((intKreat) / 88.4) ^ -1.154) * (intAlder ^ -0.203)
        ' Format with ##0 rounds to a whole number without grouping, so an estimate below 0.5 also
        ' returns "0", which LagTabell treats like a missing result.
        strTmp = Format(dblestimertGFR, "##0")
        Return strTmp
    End Function

    ''' <summary>
    ''' Builds the detailed table: one grid row per accepted form created in the period, with name,
    ''' birth date and regular doctor in columns 1 to 3 and columns 4 to 71 filled according to the
    ''' headings from ByggArraysForTabeller. Lab values come from LabSamling, weight, KMI and blood
    ''' pressure from the form's own value#date fields, eGFR and the cholesterol/HDL ratio are
    ''' computed, and all other columns read the field named in OpprNavn.
    ''' </summary>
    Public Sub LagTabell()

        ' Hente alle våre arrays klare
        Dim ArkPek As AxFPSpread.AxvaSpread
        Dim KolKort(50) As Short

        ByggArraysForTabeller()

        'Lage overskrift
        Dim strLegeNavn As String = BrSign
        If BrSign = "" And Stjerne = "*" Then strLegeNavn = "ALLE"

        ByggVelgLabData()
        ' Sorting by PASID and then newest SKJEMALAGET first keeps each patient's forms together
        ' with the newest on top; the loop relies on this to detect a new patient by comparing
        ' with the previous ID and, with blnKunNyestePrPas, to keep just the newest form.
        SQLsetn = "select * from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " order by PASID, SKJEMALAGET DESC ;"

        'Åpne røret
        Dim dbs1p As OleDb.OleDbConnection
        Dim cmd1p As OleDb.OleDbCommand
        Dim rde1p As OleDb.OleDbDataReader
        Dim strDBNavn As String
        ' As in LagListe, a failure shows the exception text and calls Application.ExitThread.
        Try
            strDBNavn = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
              "Data Source=" & SkjemaFil & ";"
            dbs1p = New OleDb.OleDbConnection(strDBNavn)
            If dbs1p.State = ConnectionState.Closed Then dbs1p.Open()
            cmd1p = New OleDb.OleDbCommand(SQLsetn, dbs1p)
            rde1p = cmd1p.ExecuteReader()
        Catch Ex As Exception
            MsgBox(Ex.ToString, MsgBoxStyle.Critical, "Lag Liste: DiabData")
            Application.ExitThread()
        End Try

        'Lage et objekt for å holde alle lab-data for en pasient
        LabSamling = New clsLabPerson()

        ' An existing grid form is closed before a new one is made, as in LagListe; the fresh
        ' LabSamling created just before is emptied for each patient and released when the grid is
        ' filled.
        If frmSpreadPeker IsNot Nothing Then frmSpreadPeker.AvsluttGrid()
        frmSpreadPeker = New frmSpread
        With frmSpreadPeker
            ArkPek = .SpreadArk
        End With

        Dim strOverskrift As String
        strOverskrift = " "
        ' This heading starts with a line break, so its first line is empty; SkrivTabell and
        ' SkrivSamleTabell drop those two characters before splitting the rest into two header
        ' lines.
        If BrSign <> "" And Stjerne = "" Then strOverskrift = vbNewLine & "Listepasienter som har fått utfylt diabetesskjema i perioden "
        If BrSign <> "" And Stjerne = "*" Then strOverskrift = vbNewLine & "Pasienter som har fått utfylt diabetesskjema i perioden "
        If BrSign = "" And Stjerne = "*" Then strOverskrift = vbNewLine & "Pasienter som har fått utfylt diabetesskjema i perioden "
        strOverskrift = strOverskrift & vbNewLine & strOverskriftFraDato & " - " & strOverskriftTilDato & ". (Utskrift " & Today & " Lege: " & strLegeNavn & ")"
        frmSpreadPeker.Overskrift1.Text = strOverskrift


        ' A sentinel that no numeric PasID string can equal, so the first accepted form always
        ' counts as a new patient.
        Dim strPasIDForrige As String = "ABC"

        With ArkPek
            .AllowCellOverflow = True
            .TypeMaxEditLen = 100
            .Col = 0
            .ColHidden = True
            .Row = 0
            .RowHidden = True

            ' Columns 1 and 2, which hold name and birth date, and heading row 1 stay in view
            ' while scrolling.
            .ColsFrozen = 2 ' fryser første kolonne, som inneholder nr.
            .RowsFrozen = 1

            'skriver overskriften på første rad
            Dim i1 As Short = 0
            While i1 < AntKolonner
                i1 = i1 + 1
                .SetText(i1, 1, SpreadNavn(i1))
            End While

            ' Next free grid row; data starts at row 2 under the headings and only accepted forms
            ' advance it.
            Dim intTeller As Short = 2 'for å holde rede på hvor vi er henne ... starter et sted nede
            Dim intOpprPasID As Integer
            Dim strOpprPasID As String
            Dim strOpprPasNavn As String
            Dim strOpprPasFDato As String
            Dim datOpprPasEndret As Date
            Dim blnLoggetInnOK As Boolean
            Dim blnRappInnOK As Boolean
            Dim blnLabInnOK As Boolean
            Dim blnFyllAlleFelt As Boolean
            Dim blnRappakseptert As Boolean
            While rde1p.Read()
                Dim blnSkriveRad As Boolean = False

                ' HentPasNavnFdato looks up the patient and leaves name, birth date and sign in
                ' XNavn, XFDato and XSign, which are read right after; the birth date is written
                ' as year.month.day with zero padding, such as 1950.03.07.
                intOpprPasID = rde1p!PasID
                strOpprPasID = intOpprPasID.ToString
                HentPasNavnFdato(strOpprPasID)
                strOpprPasNavn = XNavn

                Dim strTmp As String = XFDato.Month.ToString
                Dim strTmp1 As String = XFDato.Day.ToString
                If strTmp.Length < 2 Then strTmp = "0" & strTmp
                If strTmp1.Length < 2 Then strTmp1 = "0" & strTmp1
                strOpprPasFDato = XFDato.Year.ToString & "." & strTmp & "." & strTmp1

                Dim strFastlege As String = ""
                ' The regular doctor's sign is filled only when blnListePas is True; otherwise the
                ' cell stays empty and the first filter case cannot match.
                If blnListePas Then
                    strFastlege = XSign.ToUpper().Trim()
                End If

                Dim blnFastlegeOK As Boolean = False

                ' Filter cases: with a sign and no star, the patient's regular doctor must equal
                ' BrSign; with a sign and a star, the form's LegeSign, trimmed, without a trailing
                ' "_m" and upper-cased, must equal it, so "abc_m" matches ABC; with no sign and a
                ' star every form passes. The "_m" is removed only when the sign is longer than
                ' two characters.
                If BrSign <> "" And Stjerne = "" Then If strFastlege = BrSign Then blnFastlegeOK = True
                If BrSign <> "" And Stjerne = "*" Then
                    Dim strBrukerID1 As String
                    strBrukerID1 = Trim(CStr(rde1p("LegeSign")))
                    If strBrukerID1.Length > 2 Then
                        If strBrukerID1.Substring(strBrukerID1.Length - 2, 2) = "_m" Then
                            strBrukerID1 = strBrukerID1.Remove(strBrukerID1.Length - 2)
                        End If
                    End If
                    strBrukerID1 = strBrukerID1.ToUpper
                    If strBrukerID1 = BrSign Then blnFastlegeOK = True
                End If
                If BrSign = "" And Stjerne = "*" Then blnFastlegeOK = True

                'Vi holder bare med den nyeste for hver pasient og velger den til slutt i labsamlingen
                If blnKunNyestePrPas = True Then
                    ' With blnKunNyestePrPas, a form for the same patient as the last accepted one
                    ' is dropped, which by the sort order leaves only the newest. strPasIDForrige
                    ' changes only on accepted forms, so a rejected form does not affect this
                    ' check.
                    If blnFastlegeOK = True Then
                        If strOpprPasID = strPasIDForrige Then blnFastlegeOK = False
                    End If
                End If

                If blnFastlegeOK Then
                    .SetText(1, intTeller, strOpprPasNavn)
                    .SetText(2, intTeller, strOpprPasFDato)
                    .SetText(3, intTeller, strFastlege)

                    ' Lab data are reset only when the patient changes, so several shown forms of
                    ' one patient share the same LabSamling contents. FjernAlle runs before
                    ' SXHentLabInfo_SB so the previous patient's values cannot be read for this
                    ' one.
                    Dim sbPlsInfo_SB As New System.Text.StringBuilder
                    If strOpprPasID <> strPasIDForrige Then

                        LabSamling.FjernAlle()

                        blnLoggetInnOK = False
                        blnRappInnOK = True
                        SXHentLabInfo_SB(intOpprPasID, "Rapp", sbPlsInfo_SB)
                        blnLabInnOK = False
                        blnFyllAlleFelt = False
                        blnRappakseptert = False

                        strPasIDForrige = strOpprPasID

                    End If 'hvis ulik strPasId = strPasIDForrige

                    ' Filled by the Kolesterol and HDL columns earlier in the same row and read by
                    ' the Kolesterol/HDL column.
                    Dim singTotalKolesterol, sngHDL_Kolesterol As Single

                    Dim strVerdi As String
                    ' Columns 1 to 3 are already written, and the loop increments before use, so
                    ' the first column handled is 4.
                    Dim i As Short = 3

                    While i < AntKolonner
                        i = i + 1
                        Dim blnLabVerdi As Boolean = False
                        Dim blnLabDato As Boolean = False

                        ' Cleared for every column, so a column that sets nothing writes an empty
                        ' cell instead of the previous column's value.
                        strVerdi = ""
                        strLabDato = ""
                        strLabVerdi = ""

                        ' The Dato column formats SkjemaEndret as year.month.day; a NULL or
                        ' unconvertible value raises an exception that is caught and leaves the
                        ' cell empty. blnLabDato keeps the generic field read below from
                        ' overwriting it.
                        If SpreadNavn(i) = "Dato" Then
                            Dim datTmp3 As Date
                            Try
                                datTmp3 = rde1p(OpprNavn(i))
                                strTmp = datTmp3.Month.ToString
                                strTmp1 = datTmp3.Day.ToString
                                If strTmp.Length < 2 Then strTmp = "0" & strTmp
                                If strTmp1.Length < 2 Then strTmp1 = "0" & strTmp1
                                strVerdi = datTmp3.Year.ToString & "." & strTmp & "." & strTmp1
                                blnLabDato = True
                            Catch ex As Exception
                            End Try
                        End If


                        ' Lab columns ask LabSamling for the lab number given with each heading,
                        ' and blnLabVerdi makes the writer below put the value in this column and
                        ' the date in the next one, which is then skipped.
                        If SpreadNavn(i) = "HbA1c" Then
                            FinnLabFraSamling(strOpprPasID, 1)
                            blnLabVerdi = True
                        End If
                        If SpreadNavn(i) = "Kolesterol" Then
                            FinnLabFraSamling(strOpprPasID, 4)
                            singTotalKolesterol = sngLabVerdi
                            blnLabVerdi = True
                        End If
                        If SpreadNavn(i) = "HDL" Then
                            FinnLabFraSamling(strOpprPasID, 3)
                            sngHDL_Kolesterol = sngLabVerdi
                            blnLabVerdi = True
                        End If
                        ' The ratio is written only when both values exceed 0.01, with one decimal
                        ' and a leading digit; total 5.2 and HDL 1.3 give 4.0. blnLabDato makes
                        ' this a single-column value.
                        If SpreadNavn(i) = "Kolesterol/HDL" Then
                            strVerdi = ""
                            Dim singKolHDLRatio As Single = 0
                            If sngHDL_Kolesterol > 0.01 And singTotalKolesterol > 0.01 Then
                                singKolHDLRatio = singTotalKolesterol / sngHDL_Kolesterol
                                strVerdi = FormatNumber(singKolHDLRatio, 1, TriState.True).ToString
                            End If
                            blnLabDato = True
                        End If
                        If SpreadNavn(i) = "LDL" Then
                            FinnLabFraSamling(strOpprPasID, 10)
                            blnLabVerdi = True
                        End If
                        If SpreadNavn(i) = "Triglycerider" Then
                            FinnLabFraSamling(strOpprPasID, 7)
                            blnLabVerdi = True
                        End If
                        If SpreadNavn(i) = "ACR" Then
                            FinnLabFraSamling(strOpprPasID, 13)
                            blnLabVerdi = True
                        End If



                        'code for å lese ut vekt fra resultatfilen
                        If SpreadNavn(i) = "Vekt" Then
                            ' Weight, KMI and blood pressure are stored in the form as value#date
                            ' text that SplittLabVerdi splits into strLabVerdi and strLabDato; for
                            ' "82#2021.05.03" the weight column gets 82 and its date column
                            ' 2021.05.03. When SjkTxt returns a single space the split is skipped
                            ' and the cleared lab fields give two empty cells.
                            strVerdi = SjkTxt(rde1p(OpprNavn(i).ToString))
                            If strVerdi <> " " Then SplittLabVerdi(strVerdi)

                            blnLabVerdi = True
                        End If
                        'code for å lese ut KMI fra resultatfilen
                        If SpreadNavn(i) = "KMI" Then
                            strVerdi = SjkTxt(rde1p(OpprNavn(i).ToString))
                            If strVerdi <> " " Then SplittLabVerdi(strVerdi)

                            blnLabVerdi = True
                        End If
                        'code for å lese ut BT fra resultatfilen
                        If SpreadNavn(i) = "Blodtrykk" Then
                            strVerdi = SjkTxt(rde1p(OpprNavn(i).ToString))
                            If strVerdi <> " " Then SplittLabVerdi(strVerdi)

                            blnLabVerdi = True
                        End If

                        ' eGFR passes the lab value for number 6 to EGFR as creatinine, with the
                        ' age from XFDato and the sex from XKjonn. Only this column is written,
                        ' because the next heading is not a date column; a "0" result or an empty
                        ' lab value gives a blank cell.
                        If SpreadNavn(i) = "eGFR" Then
                            FinnLabFraSamling(strOpprPasID, 6)
                            If strLabVerdi.Trim <> "" Then
                                AldMnd = 0
                                ' No age is computed when XFDato equals 1/1/2050, so AldMnd stays
                                ' 0 and EGFR returns "0".
                                If XFDato <> #1/1/2050# Then
                                    AldMnd = DateDiff(DateInterval.Month, XFDato, Today)
                                    ' A birth date after today gives negative months; adding 1200
                                    ' months shifts it by 100 years, so 24 months ahead becomes
                                    ' 1176 months, or 98 years, and anything still negative
                                    ' becomes 0.
                                    If AldMnd < 0 Then AldMnd = AldMnd + 1200
                                    If AldMnd < 0 Then AldMnd = 0
                                End If
                                Dim strTmp6 As String
                                ' Age is given in whole years, for example 730 months \ 12 = 60.
                                ' The patient card gives women as "2".
                                strTmp6 = EGFR(AldMnd \ 12, strLabVerdi, If(XKjonn = "2", "K", XKjonn))
                                strVerdi = strTmp6
                                If strVerdi = "0" Then strVerdi = " "
                            Else
                                strVerdi = " "
                            End If
                            blnLabDato = True
                        End If

                        ' Every other column reads the form field named in OpprNavn; NULL gives an
                        ' empty cell, a missing field raises an exception that leaves it empty,
                        ' and a stored "?" is blanked. Entries with an empty OpprNavn never reach
                        ' this read, since the column before them or the eGFR branch consumes
                        ' their index.
                        If blnLabVerdi = False And blnLabDato = False Then

                            strVerdi = ""
                            Try
                                If Not IsDBNull(rde1p(OpprNavn(i).ToString)) Then _
                                        strVerdi = CStr(rde1p(OpprNavn(i).ToString))
                            Catch ex As Exception
                            End Try
                            If strVerdi = "?" Then strVerdi = ""
                        End If

                        ' A lab value and its date fill two adjacent columns and i moves past the
                        ' date column; any other value fills one column.
                        If blnLabVerdi = True Then
                            .SetText(i, intTeller, strLabVerdi)
                            i = i + 1
                            .SetText(i, intTeller, strLabDato)
                        Else
                            .SetText(i, intTeller, strVerdi)
                        End If

                    End While '( i <= antKolonner)


                    intTeller = intTeller + 1

                End If

            End While
            ' With no accepted forms intTeller is still 2, so MaxTabRadNr is 1 and row 2 shows a
            ' message instead.
            MaxTabRadNr = intTeller - 1
            If intTeller = 2 Then .SetText(1, 2, "Fant ingen pasienter!")


            ' Widths are fitted to the longest text plus one and stored in KolonneBredde, which
            ' SkrivTabell uses to split columns across pages.
            For i1 = 1 To AntKolonner
                Dim intColWidth As Integer = CInt(.MaxTextColWidth(i1))
                KolonneBredde(i1) = intColWidth + 1
                .ColWidth(i1) = intColWidth + 1
            Next

        End With

        ' The collection is emptied and released before the reader is closed and the form shown.
        LabSamling.FjernAlle()
        LabSamling = Nothing

        rde1p.Close()
        rde1p = Nothing

        frmSpreadPeker.Show()

    End Sub

    ''' <summary>
    ''' Splits form text of the form value#date into strLabVerdi and strLabDato and parses the date
    ''' into datLabDato. Both text results start as a single space, so an empty input leaves " " in
    ''' each; without "#" the whole text is the value. For "140/85#2021.05.03" the value is "140/85"
    ''' and the date "2021.05.03". Parts after a second "#" are ignored.
    ''' </summary>
    Public Sub SplittLabVerdi(ByVal strInnVerdi As String)
        strLabVerdi = " "
        strLabDato = " "
        If IsDBNull(strInnVerdi) = True Then Exit Sub
        If strInnVerdi.Length < 1 Then Exit Sub
        If strInnVerdi.IndexOf("#") > -1 Then
            Dim sArray() As String
            sArray = strInnVerdi.Split("#")
            strLabVerdi = sArray(0)
            strLabDato = sArray(1)
        Else
            strLabVerdi = strInnVerdi
        End If
        ' datLabDato starts at 1/1/1900 and keeps it when CDate fails, as it does for the single
        ' space left when there was no "#"; callers test for that date.
        datLabDato = #1/1/1900#
        'Lage et passende format dato
        Try
            If strLabDato.Length > 0 Then datLabDato = CDate(strLabDato)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Generic table of every field in tblPeldevioDiab for forms in the period: each field goes to
    ''' the grid column of its position, the three form dates are written as year.month.day, and the
    ''' PASID field instead puts the patient's name and birth date into columns 1 and 2. Data starts
    ''' at row 3 under two frozen rows.
    ''' </summary>
    Public Sub LagTabell_FoersteVariant()

        'Denne kunne støtte visning av vilkårlige tabeller, men nå setter
        'vi opp detaljerte krav om hvordan rapportene skal bygges opp,
        'hvilke data som skal være med .... m.m

        ' Hente alle våre arrays klare
        Dim ArkPek As AxFPSpread.AxvaSpread
        Dim Kol(100) As String
        Dim kolLAV As Short
        Dim KolPas As Short
        Dim KolKort(50) As Short

        ByggArraysForTabeller()

        'Lage overskrift
        Dim strLegeNavn As String = BrSign
        If BrSign = "" And Stjerne = "*" Then strLegeNavn = "ALLE"

        SQLsetn = "select * from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " order by PASID ;"

        Dim dbs1p As OleDb.OleDbConnection
        Dim cmd1p As OleDb.OleDbCommand
        Dim rde1p As OleDb.OleDbDataReader
        Dim strDBNavn As String
        Try
            strDBNavn = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
               "Data Source=" & SkjemaFil & ";"
            dbs1p = New OleDb.OleDbConnection(strDBNavn)
            If dbs1p.State = ConnectionState.Closed Then dbs1p.Open()
            cmd1p = New OleDb.OleDbCommand(SQLsetn, dbs1p)
            rde1p = cmd1p.ExecuteReader()
        Catch Ex As Exception
            MsgBox(Ex.ToString, MsgBoxStyle.Critical, "Lag Liste: DiabData")
            Application.ExitThread()
        End Try


        ' With rows, the column count becomes the query's field count, replacing the 71 set by
        ' ByggArraysForTabeller.
        If rde1p.HasRows Then AntKolonner = rde1p.FieldCount

        Dim i1 As Short = 0
        While i1 < AntKolonner
            i1 = i1 + 1
            ' Field names are stored upper-cased, so the PASID and date-field checks below compare
            ' against upper-case text.
            Kol(i1) = rde1p.GetName(i1 - 1).ToUpper
            'finne hvilken kolonne som har PASID
            If Kol(i1) = "PASID" Then KolPas = i1
        End While

        ' An existing grid form is reused here rather than closed and replaced.
        If frmSpreadPeker Is Nothing Then frmSpreadPeker = New frmSpread

        Dim strOverskrift As String
        strOverskrift = " "
        If BrSign <> "" And Stjerne = "" Then strOverskrift = vbNewLine & "Listepasienter som har fått utfylt diabetesskjema i perioden "
        If BrSign <> "" And Stjerne = "*" Then strOverskrift = vbNewLine & "Pasienter som har fått utfylt diabetesskjema i perioden "
        If BrSign = "" And Stjerne = "*" Then strOverskrift = vbNewLine & "Pasienter som har fått utfylt diabetesskjema i perioden "
        strOverskrift = strOverskrift & vbNewLine & DatoFraBygg & " - " & DatoTilBygg & ". (Utskrift " & Today & " Lege: " & strLegeNavn & ")"

        frmSpreadPeker.Overskrift1.Text = strOverskrift


        With frmSpreadPeker
            ArkPek = .SpreadArk
        End With


        With ArkPek
            .AllowCellOverflow = True
            .TypeMaxEditLen = 100
            .Col = 0
            .ColHidden = True
            .Row = 0
            .RowHidden = True

            .ColsFrozen = 2 ' fryser første kolonne, som inneholder nr.
            .RowsFrozen = 2

            'skriver overskriften på første rad
            .SetText(1, 1, "NAVN")
            .SetText(2, 1, "FØDSELSDATO")

            i1 = 2
            While i1 < AntKolonner
                i1 = i1 + 1
            End While

            Dim intTeller As Short = 3
            While rde1p.Read()

                i1 = 0
                Dim strVerdi As String
                Dim strTmp As String
                While i1 < AntKolonner
                    i1 = i1 + 1
                    strVerdi = ""
                    ' The three form date fields are formatted as year.month.day; a NULL raises an
                    ' exception in the conversion that is caught and leaves the cell empty.
                    If Kol(i1) = "SKJEMALAGET" Or _
                       Kol(i1) = "SKJEMAENDRET" Or _
                       Kol(i1) = "SKJEMAAVSLUTTET" _
                     Then
                        Dim datTmp As Date
                        Dim strTmp2 As String
                        Dim strTmp1 As String
                        Try
                            datTmp = rde1p(Kol(i1))
                            strTmp2 = datTmp.Month.ToString
                            strTmp1 = datTmp.Day.ToString
                            If strTmp2.Length < 2 Then strTmp2 = "0" & strTmp2
                            If strTmp1.Length < 2 Then strTmp1 = "0" & strTmp1
                            strVerdi = datTmp.Year.ToString & "." & strTmp2 & "." & strTmp1
                        Catch ex As Exception
                        End Try

                    Else
                        ' Other fields use ToString, so a NULL gives an empty cell.
                        strVerdi = rde1p(Kol(i1)).ToString
                    End If
                    ' The PASID field is not written as such; HentPasNavnFdato turns it into name
                    ' and birth date for columns 1 and 2.
                    If i1 = KolPas Then

                        HentPasNavnFdato(strVerdi)

                        strTmp = XNavn
                        Dim strTmp1 As String = XFDato.Month.ToString
                        Dim strTmp2 As String = XFDato.Day.ToString
                        If strTmp1.Length < 2 Then strTmp1 = "0" & strTmp1
                        If strTmp2.Length < 2 Then strTmp2 = "0" & strTmp2
                        .SetText(1, intTeller, strTmp)
                        .SetText(2, intTeller, XFDato.Year.ToString & "." & strTmp1 & "." & strTmp2)

                    Else
                        .SetText(i1, intTeller, strVerdi)
                    End If

                End While

                intTeller = intTeller + 1

            End While
            MaxTabRadNr = intTeller - 1


            Dim intColWidth As Integer
            For i1 = 1 To AntKolonner
                intColWidth = CInt(.MaxTextColWidth(i1))
                KolonneBredde(i1) = intColWidth + 1
                .ColWidth(i1) = intColWidth + 1
            Next

        End With


        rde1p.Close()
        rde1p = Nothing

        frmSpreadPeker.Show()

    End Sub


    ''' <summary>
    ''' Same generic table as LagTabell_FoersteVariant, read through a DAO snapshot of the form
    ''' database instead of OLE DB, with the heading row leaving out fields that match the skip
    ''' text.
    ''' </summary>
    Public Sub LagTabell_Dao()

        Dim ArkPek As AxFPSpread.AxvaSpread
        Dim Kol(100) As String
        Dim KolPas As Short

        'Lage overskrift
        Dim strLegeNavn As String = BrSign
        If BrSign = "" And Stjerne = "*" Then strLegeNavn = "ALLE"

        SQLsetn = "select * from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " order by PASID ;"

        ' AApneSkjemaDB is called before dbNOKL2skj is used, and LukkSkjemaDB once the recordset
        ' is released.
        AApneSkjemaDB()
        recSkjema = dbNOKL2skj.OpenRecordset(SQLsetn, RecordsetTypeEnum.dbOpenSnapshot)

        ' MoveFirst is skipped on an empty snapshot, where DAO would raise an error; the row loop
        ' then does not run.
        If Not recSkjema.EOF Then recSkjema.MoveFirst()

        Dim varKolonneverdier As String
        ' A field whose name, wrapped in commas, contains this text gets no heading; the search
        ' ignores case, and with the single entry here only a field named SKJEMAID matches.
        varKolonneverdier = ",SKJEMAID," 'denne kolonnen skal ikke være med 
        Dim i1 As Short
        AntKolonner = recSkjema.Fields.Count
        Dim intTelKolKort As Short = 0
        i1 = 0
        Dim KolKort(50) As Short
        While i1 < AntKolonner
            i1 = i1 + 1
            Kol(i1) = recSkjema.Fields(i1 - 1).Name.ToUpper
            'finne hvilken kolonne som har PASID
            If Kol(i1) = "PASID" Then KolPas = i1
        End While

        If frmSpreadPeker Is Nothing Then frmSpreadPeker = New frmSpread

        Dim strOverskrift As String
        strOverskrift = " "
        If BrSign <> "" And Stjerne = "" Then strOverskrift = vbNewLine & "Listepasienter som har fått utfylt diabetesskjema i perioden"
        If BrSign <> "" And Stjerne = "*" Then strOverskrift = vbNewLine & "Pasienter som har fått utfylt diabetesskjema i perioden"
        If BrSign = "" And Stjerne = "*" Then strOverskrift = vbNewLine & "Pasienter som har fått utfylt diabetesskjema i perioden"
        strOverskrift = strOverskrift & vbNewLine & DatoFraBygg & " - " & DatoTilBygg & ". (Utskrift " & Today & " Lege: " & strLegeNavn & ")"

        frmSpreadPeker.Overskrift1.Text = strOverskrift

        With frmSpreadPeker
            ArkPek = .SpreadArk
        End With

        With ArkPek
            .AllowCellOverflow = True
            .TypeMaxEditLen = 100
            .Col = 0
            .ColHidden = True
            .Row = 0
            .RowHidden = True

            .ColsFrozen = 2 ' fryser første kolonne, som inneholder nr.
            .RowsFrozen = 2

            'skriver overskriften på første rad
            .SetText(1, 1, "NAVN")
            .SetText(2, 1, "FØDSELSDATO")

            i1 = 2
            While i1 < AntKolonner
                i1 = i1 + 1
                ' Her utelater vi de kolonnene vi ikke vil ha med....'
                If InStr(1, "," & Kol(i1) & ",", varKolonneverdier, CompareMethod.Text) > 0 Then
                    ' Skipped column numbers are recorded in KolKort in the order found.
                    KolKort(intTelKolKort) = i1
                    intTelKolKort = intTelKolKort + 1
                Else
                    .SetText(i1, 1, Kol(i1))
                End If
            End While

            Dim intTeller As Short = 3
            ' Rows are walked until EOF with MoveNext at the end of each pass; data rows start at
            ' 3 as in LagTabell_FoersteVariant.
            While Not recSkjema.EOF

                i1 = 0
                Dim strVerdi As String
                Dim strTmp As String
                While i1 < AntKolonner
                    i1 = i1 + 1

                    strVerdi = ""
                    If Kol(i1) = "SKJEMALAGET" Or _
                       Kol(i1) = "SKJEMAENDRET" Or _
                       Kol(i1) = "SKJEMAAVSLUTTET" _
                     Then
                        Dim datTmp As Date
                        Dim strTmp1 As String
                        Dim strTmp2 As String
                        Try
                            datTmp = recSkjema.Fields(Kol(i1)).Value
                            strTmp1 = datTmp.Month.ToString
                            strTmp2 = datTmp.Day.ToString
                            If strTmp1.Length < 2 Then strTmp1 = "0" & strTmp1
                            If strTmp2.Length < 2 Then strTmp2 = "0" & strTmp2
                            strVerdi = datTmp.Year.ToString & "." & strTmp1 & "." & strTmp2
                        Catch ex As Exception
                        End Try

                    Else
                        strVerdi = recSkjema.Fields(Kol(i1)).Value.ToString
                    End If
                    If i1 = KolPas Then

                        HentPasNavnFdato(strVerdi)

                        strTmp = XNavn
                        Dim strTmp1 As String = XFDato.Month.ToString
                        Dim strTmp2 As String = XFDato.Day.ToString
                        If strTmp1.Length < 2 Then strTmp1 = "0" & strTmp1
                        If strTmp2.Length < 2 Then strTmp2 = "0" & strTmp2
                        .SetText(1, intTeller, strTmp)
                        .SetText(2, intTeller, XFDato.Year.ToString & "." & strTmp1 & "." & strTmp2)

                    Else
                        .SetText(i1, intTeller, strVerdi)
                    End If

                End While

                intTeller = intTeller + 1
                recSkjema.MoveNext()
            End While
            MaxTabRadNr = intTeller - 1


            Dim intColWidth As Integer

            For i1 = 1 To AntKolonner
                intColWidth = CInt(.MaxTextColWidth(i1))
                KolonneBredde(i1) = intColWidth + 1
                .ColWidth(i1) = intColWidth + 1
            Next

        End With

        recSkjema = Nothing


        LukkSkjemaDB()

        frmSpreadPeker.Show()

    End Sub

    ''' <summary>
    ''' Prints the detailed table in landscape, 30 data rows per page, splitting the columns after
    ''' the first two into groups whose KolonneBredde sum, including columns 1 and 2, stays within
    ''' 125. Every row block is printed once per column group, so the page count is groups times row
    ''' pages. Any exception, including a cancelled print dialog, ends printing, and the borders
    ''' added for printing are set again afterwards.
    ''' </summary>
    Public Sub SkrivTabell(ByRef ArkPrint As AxFPSpread.AxvaSpread)

        Dim ARad1 As String
        Dim intPeker As Short

        Dim ARad_1 As String
        Dim ARad_2 As String
        ARad1 = frmSpreadPeker.Overskrift1.Text
        ' The heading from LagTabell begins with a line break; skipping its two characters leaves
        ' two lines, split here as in SkrivListe.
        ARad1 = ARad1.Substring(2)
        intPeker = InStr(ARad1, vbNewLine)
        ARad_1 = ARad1.Substring(0, intPeker - 1)
        ARad_2 = ARad1.Substring(intPeker + 1)

        With ArkPrint
            Dim Vant As Short
            Dim ArkPrint1 As Short
            Dim RadPrSide As Integer
            Dim AntSider As Integer
            Dim LRad As Short
            Dim ColMaks As Integer
            Dim ColDiv(20) As Integer 'maks 20 her gitt .....
            Dim StartBredde As Integer
            Dim ArkPrint2 As Integer
            Dim ArkPrint3 As Short
            Try
                Printerdialog = frmObdaNo.DefInstance.cdiPrDialog

                Printerdialog.Flags = 1048836
                Printerdialog.CancelError = True
                Printerdialog.ShowPrinter
                Vant = Printerdialog.Copies
                ' 30 data rows per page, and ColMaks is the limit for the summed KolonneBredde of
                ' one page's columns.
                RadPrSide = 30
                ColMaks = 125


                '---SETT SIDEMARGER
                .PrintOrientation = FPSpread.PrintOrientationConstants.PrintOrientationLandscape
                .PrintMarginTop = 900
                .PrintMarginLeft = 400
                .PrintGrid = False
                .PrintBorder = False
                .PrintType = FPSpread.PrintTypeConstants.PrintTypeCellRange
                .PrintHeader = "/fn""Times""/fz""14""/fb1" & ARad_1 & "/n" & ARad_2
                .RowsFrozen = 1
                .ColsFrozen = 2

                ' Each column group starts with the width of columns 1 and 2.
                StartBredde = KolonneBredde(1) + KolonneBredde(2)
                ArkPrint2 = KolonneBredde(1) + KolonneBredde(2)

                ArkPrint1 = 2
                ArkPrint3 = 0

                'Markerer kolonneverdier for å skrive ut
                While ArkPrint1 < AntKolonner
                    ArkPrint1 = ArkPrint1 + 1
                    ' A column that would push the running width above ColMaks ends the current
                    ' group at the column before it. With columns 1 and 2 at 20 and 11 and columns
                    ' 3 to 6 at 30, 30, 30 and 10, the width reaches 121 at column 5, column 6
                    ' would make 131, so the first group ends at column 5 and the next starts at
                    ' 31 + 10 = 41.
                    If (ArkPrint2 + KolonneBredde(ArkPrint1)) > ColMaks Then
                        ArkPrint3 = ArkPrint3 + 1
                        ColDiv(ArkPrint3) = ArkPrint1 - 1
                        ArkPrint2 = KolonneBredde(1) + KolonneBredde(2)
                    End If
                    ArkPrint2 = ArkPrint2 + KolonneBredde(ArkPrint1)
                End While

                ' The last group always ends at AntKolonner, and a 0 after it marks the end of the
                ' list for the print loop.
                ArkPrint3 = ArkPrint3 + 1
                ColDiv(ArkPrint3) = AntKolonner
                ColDiv(ArkPrint3 + 1) = 0

                LRad = .DataRowCnt     'antall linjer i spread
                ' Row pages round up as in SkrivListe; 64 data rows give 3 row pages, and with 3
                ' column groups AntSider is 9.
                AntSider = (LRad - 1) \ RadPrSide

                If RadPrSide * AntSider < LRad - 1 Then AntSider = AntSider + 1
                AntSider = ArkPrint3 * AntSider

                ' Borders are put on the whole used range for printing; the SetCellBorder after
                ' the Try block sets them again with 0 instead of 8 in the fifth argument, whether
                ' printing succeeded or not.
                .SetCellBorder(1, 1, AntKolonner, LRad, 8, 1, FPSpread.CellBorderStyleConstants.CellBorderStyleSolid) 'legger på farge

                ArkPrint1 = 1
                .Row = 2 'første linje med data
                .Row2 = .Row + RadPrSide - 1
                .Col = 3 'bare for det skal være noe forskjellig fra sist
                ' For each block of 30 rows, Col restarts at 3 and each group from ColDiv prints
                ' Col to Col2, then Col moves past it; the page counter runs over all blocks and
                ' groups, so a block's column groups get consecutive page numbers.
                While .Row <= LRad
                    If LRad < .Row2 Then .Row2 = LRad
                    .Col = 3 : .Col2 = 3
                    ArkPrint3 = 1

                    While .Col2 <> 0
                        .Col2 = ColDiv(ArkPrint3)
                        If .Col2 = 0 Then Exit While
                        .PrintFooter = "/cVALNEVIK Diabetesrapport/rSide " & ArkPrint1 & " av " & AntSider
                        .PrintSheet()
                        .Col = .Col2 + 1 'neste colgruppe
                        ArkPrint3 = ArkPrint3 + 1
                        ArkPrint1 = ArkPrint1 + 1
                    End While
                    .Row = .Row + RadPrSide
                    .Row2 = .Row + RadPrSide - 1


                End While
            Catch Ex As Exception
            End Try
            .SetCellBorder(1, 1, AntKolonner, LRad, 0, 1, FPSpread.CellBorderStyleConstants.CellBorderStyleSolid) 'legger på farge

        End With


    End Sub

    ''' <summary>
    ''' Prints the summary grid on one page: rows 1 to 45 and columns 1 to 5, in colour, with the
    ''' two heading lines split as in SkrivTabell. Any exception, including a cancelled dialog, ends
    ''' it without printing.
    ''' </summary>
    Public Sub SkrivSamleTabell(ByRef ArkPrint As AxFPSpread.AxvaSpread)
        Dim ARad1 As String = frmSpreadPeker.Overskrift1.Text
        ARad1 = ARad1.Substring(2)
        Dim intPeker As Short
        intPeker = InStr(ARad1, vbNewLine)
        Dim ARad_1 As String = ARad1.Substring(0, intPeker - 1)
        Dim ARad_2 As String = ARad1.Substring(intPeker + 1)

        With ArkPrint

            Dim Vant As Short
            Try
                Printerdialog = frmObdaNo.DefInstance.cdiPrDialog
                Printerdialog.Flags = 1048836
                Printerdialog.CancelError = True
                Printerdialog.ShowPrinter

                Vant = Printerdialog.Copies
                '---SETT SIDEMARGER
                .PrintMarginTop = 900
                .PrintMarginLeft = 400
                .PrintGrid = False
                .PrintBorder = False
                .PrintColor = True
                .PrintType = FPSpread.PrintTypeConstants.PrintTypeCellRange
                .PrintHeader = "/fn""Times""/fz""14""/fb1" & ARad_1 & "/n" & ARad_2
                .Row = 1
                .Row2 = 45
                .Col = 1
                .Col2 = 5

                .PrintFooter = "/cVALNEVIK Diabetesrapport/rSide 1 av 1"
                .PrintSheet()
            Catch Ex As Exception
            End Try
        End With

    End Sub

    ''' <summary>
    ''' Looks up a patient by ID and leaves the results in XNavn, XFDato and XSign for the caller.
    ''' The name is cleared and the birth date given a default first, so the previous patient's
    ''' values do not remain if the lookup leaves them unset.
    ''' </summary>
    Public Sub HentPasNavnFdato(ByVal strInnPasID As String)

        XNavn = ""
        XFDato = "01.01.1900"
        Dim intPasID As Integer
        Dim blnLoggetInnOK As Boolean = False
        Dim blnRappInnOK As Boolean = False
        Dim blnLabInnOK As Boolean = True

        ' CInt raises an exception for an ID text that is not a number.
        intPasID = CInt(strInnPasID)
        SXHentKartotekInfo(intPasID)

        ' As SXHentDiagnose, the signature is compared without the "$" that INIT may hold.
        XSign = SXHentSign(XSign).Replace("$", "")

        Dim blnFyllAlleFelt As Boolean = False
        Dim blnRappakseptert As Boolean = False

    End Sub

    ''' <summary>
    ''' Prints columns 1 to 8 of rows 1 to DataRowCnt straight to the printer device context from
    ''' the dialog. It changes the grid itself, inserting rows at 3 and 5 and copying the hidden row
    ''' 0 into row 6. It uses its own local dialog variable, so the module's Printerdialog is left
    ''' unchanged; Cancel jumps to PrintNei.
    ''' </summary>
    Public Sub SkrivListe_gml(ByRef ArkPrint As AxFPSpread.AxvaSpread)

        With ArkPrint
            Dim Printerdialog As Object
            Printerdialog = frmObdaNo.DefInstance.cdiPrDialog
            Printerdialog.Flags = 1048836

            Printerdialog.CancelError = True
            On Error GoTo PrintNei
            Printerdialog.ShowPrinter
            Dim Vant As Short
            Dim ArkPrint1 As Short
            Dim LRad As Short

            Vant = Printerdialog.Copies
            ArkPrint1 = 1

            .PrintBorder = False
            .PrintGrid = False
            .PrintShadows = True
            .PrintColor = True
            .PrintColHeaders = False
            .PrintRowHeaders = False
            .PrintMarginTop = 900
            .PrintMarginLeft = 700
            .PrintMarginRight = 700
            .PrintMarginBottom = 900
            .PrintJobName = "VALNEVIK Diabetesrapport"
            .PrintFooter = "/cVALNEVIK Diabetesrapport/rSide /p av /pc"

            .Row = 1 : .RowHidden = False
            .Row = 2 : .RowHidden = False
            .Row = 3 : .RowHidden = False
            .Row = 3 : .Action = FPSpread.ActionConstants.ActionInsertRow


            .Row = 5 : .Action = FPSpread.ActionConstants.ActionInsertRow

            .Row = 0 : .Col = 1
            .Row2 = 0 : .Col2 = 10

            .DestCol = 1 : .DestRow = 6
            .Action = FPSpread.ActionConstants.ActionCopyRange 'copy the hidden area

            .RowHeight(5) = 12

            LRad = .DataRowCnt     'antall linjer i spread

            .Col = 1 : .Col2 = 8
            .Row = 1 : .Row2 = LRad
            .PrintType = FPSpread.PrintTypeConstants.PrintTypeCellRange

            .hDCPrinter = Printerdialog.hDC            ' Action to print the block.
            .Action = FPSpread.ActionConstants.ActionPrint

        End With


        System.Windows.Forms.Application.DoEvents()

PrintNei:

    End Sub

    ''' <summary>
    ''' Builds the summary: for each patient with an accepted form in the period it registers the
    ''' patient in LabSamling once and feeds the measurements and checks of every accepted form into
    ''' it under numeric codes, then calls HentSamleData before reading the SamleAntall and
    ''' SamleSumVerdi arrays. The grid shows, per procedure, the number of patients, their share of
    ''' all counted patients and, for rows 2 to 9, an average, followed by fixed guideline text.
    ''' </summary>
    Public Sub LagSamleTabell()

        Dim ArkPek As AxFPSpread.AxvaSpread
        Dim KolKort(50) As Short
        Dim strStjerne As String = "*"
        ByggArraysForTabeller()

        Dim strLegeNavn As String = BrSign
        If BrSign = "" And Stjerne = "*" Then strLegeNavn = "ALLE"

        ByggVelgLabData()
        ' Unlike LagTabell, forms are sorted only by PASID; that still keeps each patient's forms
        ' together, which the new-patient check needs.
        SQLsetn = "select * from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " order by PASID ;"


        'Åpne røret
        Dim dbs1p As OleDb.OleDbConnection
        Dim cmd1p As OleDb.OleDbCommand
        Dim rde1p As OleDb.OleDbDataReader
        Dim strDBNavn As String
        Try
            strDBNavn = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
              "Data Source=" & SkjemaFil & ";"
            dbs1p = New OleDb.OleDbConnection(strDBNavn)
            If dbs1p.State = ConnectionState.Closed Then dbs1p.Open()
            cmd1p = New OleDb.OleDbCommand(SQLsetn, dbs1p)
            rde1p = cmd1p.ExecuteReader()
        Catch Ex As Exception
            MsgBox(Ex.ToString, MsgBoxStyle.Critical, "Lag Liste: DiabData")
            Application.ExitThread()
        End Try

        'Lage et objekt for å holde alle lab-data for en pasient
        LabSamling = New clsLabPerson()

        Dim strOpprPasID As String
        Dim datOpprPasEndret As Date
        Dim blnLoggetInnOK As Boolean
        Dim blnRappInnOK As Boolean
        Dim blnLabInnOK As Boolean
        Dim blnFyllAlleFelt As Boolean
        Dim blnRappakseptert As Boolean
        Dim strPasIDForrige As String = "ABC"

        Dim i1 As Integer

        'Telle opp nyeste skjema for hver pasient
        Dim intTeller As Integer = 0

        Dim blnTmp1 As Boolean
        Dim strPasIDNyeste As String
        Dim blnNyestePasOK As Boolean
        Dim strSamleVelgSkjult As String = ",?,nei,vet ikke,ikke us,aldri us,ikke us.,aldri us.,"
        Dim strSiffre As String = ",?,vet ikke,ikke us,aldri us,ikke us.,aldri us.,"
        Dim strTmpDato() As String
        Dim s3 As String
        Dim datVerdi As Date

        While rde1p.Read()

            Dim blnSkriveRad As Boolean = False
            Dim intPasID As Integer
            intPasID = rde1p("PasID")
            strOpprPasID = intPasID.ToString
            If strOpprPasID = "1057" Then strOpprPasID = "1057"
            HentPasNavnFdato(strOpprPasID)
            ' strPasIDNyeste holds the regular doctor's sign here and is used like strFastlege in
            ' LagTabell for the same three filter cases.
            strPasIDNyeste = ""
            If blnListePas Then
                strPasIDNyeste = XSign.ToUpper().Trim()
            End If
            blnNyestePasOK = False

            If BrSign <> "" And Stjerne = "" Then If strPasIDNyeste = BrSign Then blnNyestePasOK = True
            If BrSign <> "" And Stjerne = "*" Then
                Dim strBrukerID1 As String
                strBrukerID1 = Trim(CStr(rde1p("LegeSign")))
                If strBrukerID1.Length > 2 Then
                    If strBrukerID1.Substring(strBrukerID1.Length - 2, 2) = "_m" Then
                        strBrukerID1 = strBrukerID1.Remove(strBrukerID1.Length - 2)
                    End If
                End If
                strBrukerID1 = strBrukerID1.ToUpper
                If strBrukerID1 = BrSign Then blnNyestePasOK = True
            End If
            If BrSign = "" And Stjerne = "*" Then blnNyestePasOK = True

            ' Every accepted form contributes, not only the newest; SkjemaEndret is the fallback
            ' date for measurements that carry no date of their own.
            If blnNyestePasOK = True Then
                datOpprPasEndret = CDate(rde1p("SkjemaEndret"))

                Dim sbPlsInfo_SB As New System.Text.StringBuilder

                ' The first accepted form of a patient registers the patient and adds one to
                ' intTeller, which becomes n in the percentage heading.
                If strOpprPasID <> strPasIDForrige Then

                    'MENY : Setter inn en ny pasient nå !!!
                    LabSamling.OppdaterPas(strOpprPasID)
                    intTeller = intTeller + 1

                    blnLoggetInnOK = False
                    blnRappInnOK = True
                    SXHentLabInfo_SB(intPasID, "Rapp", sbPlsInfo_SB)
                    blnLabInnOK = False
                    blnFyllAlleFelt = False
                    blnRappakseptert = False

                    strPasIDForrige = strOpprPasID

                End If 'hvis ulik strPasId = strPasIDForrige


                'nullstille plassholderene etter hver pasient !!!!!!!
                strLabVerdi = ""
                ' Both fields are reset before each measurement so a value from the previous one
                ' cannot carry over.
                datLabDato = #1/1/1900#
                Dim strT1 As String = ""

                'SBT
                Dim strTb As String = ""
                ' Blood pressure text such as "140/85#2021.05.03" gives 140 under code 501 and 85
                ' under 502, dated 2021.05.03; without a parsable date the form date is used. A
                ' part that is not numeric is skipped, and text without "/" adds neither.
                If IsDBNull(rde1p("ktrBT")) = False Then strTb = CStr(rde1p("ktrBT"))
                If strTb.Length > 0 Then SplittLabVerdi(strTb)
                Dim LabDato As Date
                LabDato = datOpprPasEndret
                If datLabDato <> "1/1/1900" Then LabDato = datLabDato
                Dim Pos5 As Integer
                Pos5 = InStr(strLabVerdi, "/")
                If Pos5 > 0 Then strT1 = strLabVerdi.Substring(0, (Pos5 - 1)) Else strT1 = ""
                If IsNumeric(strT1) = False Then strT1 = ""
                If strT1 <> "" Then LabSamling.OppdaterLab(strOpprPasID, 501, strT1, LabDato)

                'DBT
                If Pos5 > 0 Then strT1 = strLabVerdi.Substring(Pos5) Else strT1 = ""
                If IsNumeric(strT1) = False Then strT1 = ""
                If strT1 <> "" Then LabSamling.OppdaterLab(strOpprPasID, 502, strT1, LabDato)

                'VEKT
                strT1 = ""
                strLabVerdi = ""
                datLabDato = #1/1/1900#
                ' Weight and KMI are split the same way and added under 601 and 602 only when the
                ' value is numeric.
                If IsDBNull(rde1p("ktrVekt")) = False Then strT1 = CStr(rde1p("ktrVekt"))
                If strT1.Length > 0 Then SplittLabVerdi(strT1)
                LabDato = datOpprPasEndret
                If datLabDato <> "1/1/1900" Then LabDato = datLabDato
                If IsNumeric(strLabVerdi) = False Then strLabVerdi = ""
                If strLabVerdi <> "" Then LabSamling.OppdaterLab(strOpprPasID, 601, strLabVerdi, LabDato)

                'KMI
                strT1 = ""
                strLabVerdi = ""
                datLabDato = #1/1/1900#
                If IsDBNull(rde1p("ktrBMI")) = False Then strT1 = CStr(rde1p("ktrBMI"))
                If strT1.Length > 0 Then SplittLabVerdi(strT1)
                LabDato = datOpprPasEndret
                If datLabDato <> "1/1/1900" Then LabDato = datLabDato
                If IsNumeric(strLabVerdi) = False Then strLabVerdi = ""
                If strLabVerdi <> "" Then LabSamling.OppdaterLab(strOpprPasID, 602, strLabVerdi, LabDato)

                'HØYDE
                strT1 = ""
                ' Height has no date part and always uses the form date.
                If IsDBNull(rde1p("Hoyde")) = False Then strT1 = CStr(rde1p("Hoyde"))
                If IsNumeric(strT1) = False Then strT1 = ""
                If strT1 <> "" Then LabSamling.OppdaterLab(strOpprPasID, 1001, strT1, datOpprPasEndret)

                'Røyk
                strT1 = ""
                ' Smoking counts as recorded ("J" under 1002) for any non-empty answer not in
                ' strSamleVelgSkjult. Answers are trimmed, lower-cased and compared wrapped in
                ' commas, so only whole answers match: "Nei" is not counted, "nei, sluttet" is.
                If IsDBNull(rde1p("ktrRoyk")) = False Then strT1 = CStr(rde1p("ktrRoyk"))
                strT1 = strT1.Trim.ToLower()
                If strT1 <> "" And InStr(strSamleVelgSkjult, "," & strT1 & ",") = 0 Then LabSamling.OppdaterLab(strOpprPasID, 1002, "J", datOpprPasEndret)

                'Fotpuls
                strT1 = ""
                ' Foot pulse and vibration use strSiffre, which lacks "nei", so an answer of "nei"
                ' still counts the examination as done, while "?", "vet ikke" and the ikke
                ' us./aldri us. answers do not.
                If IsDBNull(rde1p("ktrFotPuls")) = False Then strT1 = CStr(rde1p("ktrFotPuls"))
                strT1 = strT1.Trim.ToLower()
                If strT1 <> "" And strT1 <> "?" And InStr(strSiffre, "," & strT1 & ",") = 0 _
                    Then LabSamling.OppdaterLab(strOpprPasID, 1003, "J", datOpprPasEndret)

                'Vibrasjon
                strT1 = ""
                If IsDBNull(rde1p("ktrVibra")) = False Then strT1 = CStr(rde1p("ktrVibra"))
                strT1 = strT1.Trim.ToLower()
                If strT1 <> "" And InStr(strSiffre, "," & strT1 & ",") = 0 Then LabSamling.OppdaterLab(strOpprPasID, 1004, "J", datOpprPasEndret)

                'Øyesjekk
                strT1 = ""
                If IsDBNull(rde1p("ktrOye")) = False Then strT1 = CStr(rde1p("ktrOye"))
                strT1 = strT1.Trim.ToLower()
                ' An eye check counts when the answer is "ja", or when it holds month/year text
                ' with a two-digit year whose first day of that month lies from DatoFraBygg to
                ' DatoTilBygg: "05/21" gives 2021.05.01. Text that fails to convert leaves
                ' datVerdi at 1/1/1900.
                If strT1 <> "" And InStr(strSamleVelgSkjult, "," & strT1 & ",") = 0 Then
                    If strT1 = "ja" Then LabSamling.OppdaterLab(strOpprPasID, 1005, "J", datOpprPasEndret)
                    If strT1.IndexOf("/") > 0 Then 'sjekker sesongkontroll
                        datVerdi = #1/1/1900#
                        strTmpDato = strT1.Split("/")
                        Try
                            s3 = "20" & strTmpDato(1) & "." & strTmpDato(0) & ".01"
                            datVerdi = CDate(s3)
                        Catch ex As Exception
                        End Try
                        If datVerdi >= DatoFraBygg And datVerdi <= DatoTilBygg Then LabSamling.OppdaterLab(strOpprPasID, 1005, "J", datOpprPasEndret)
                    End If
                End If

            End If

        End While 'rde1p.Read()
        rde1p.Close()
        rde1p = Nothing

        ' HentSamleData is called after all forms are added, and the collection is then emptied
        ' and released; SamleAntall and SamleSumVerdi are read further down.
        LabSamling.HentSamleData()
        LabSamling.FjernAlle()
        LabSamling = Nothing


        If frmSpreadPeker IsNot Nothing Then frmSpreadPeker.AvsluttGrid()
        frmSpreadPeker = New frmSpread


        Dim strOverskrift As String
        strOverskrift = " "
        If BrSign <> "" And Stjerne = "" Then strOverskrift = vbNewLine & "Listepasienter som har fått utfylt diabetesskjema i perioden"
        If BrSign <> "" And Stjerne = "*" Then strOverskrift = vbNewLine & "Pasienter som har fått utfylt diabetesskjema i perioden"
        If BrSign = "" And Stjerne = "*" Then strOverskrift = vbNewLine & "Pasienter som har fått utfylt diabetesskjema i perioden"
        strOverskrift = strOverskrift & vbNewLine & strOverskriftFraDato & " - " & strOverskriftTilDato & ". (Utskrift " & Today & " Lege: " & strLegeNavn & ")"
        frmSpreadPeker.Overskrift1.Text = strOverskrift


        Dim strTittel As String
        Dim strGradTegn As String
        ' The degree sign serves as the bullet for the second-level lines of the guideline text.
        strGradTegn = Chr(176)

        With frmSpreadPeker
            ArkPek = .SpreadArk
        End With

        Dim dectallet, decsum, decsum2 As Single
        Dim strSum As String
        Dim intHsum As Integer
        Dim intK As Integer
        Dim boolDesimalOK As Boolean


        'Søylene : Prosedyrer, Utført hos, Prosentandel, Gjennomsnittsverdi

        With ArkPek

            .AllowCellOverflow = True : .TypeMaxEditLen = 120
            .Col = 0 : .ColHidden = True : .Row = 0 : .RowHidden = True

            ' Heading cells in row 1 get a light blue background, as do columns 1 to 3 of every
            ' procedure row and column 4 of the rows that show an average.
            .Col = 1 : .Col2 = 4 : .Row = 5 : .Row2 = 7 : .BackColor = System.Drawing.Color.LightBlue
            .Row = 1 : .Col = 1 : .BackColor = System.Drawing.Color.LightBlue
            .Col = 2 : .BackColor = System.Drawing.Color.LightBlue
            .Col = 3 : .BackColor = System.Drawing.Color.LightBlue
            .Col = 4 : .BackColor = System.Drawing.Color.LightBlue
            .SetText(1, 1, "Prosedyrer")
            .SetText(2, 1, "Utført hos")
            ' n is the number of patients registered above, not the number of forms.
            strTittel = "Prosentandel" & " (n=" & intTeller.ToString & ")*"
            .SetText(3, 1, strTittel)
            .SetText(4, 1, "Gjennomsnittsverdi")
            Dim ir As Short

            ' Rows 2 to 7 show summary entries 1 to 6 and rows 8 to 14 show entries 8 to 14, so
            ' row 2 is HbA1c and row 8 weight.
            For ir = 2 To 14

                intK = ir
                If ir < 8 Then intK = ir - 1

                ' Share in whole percent: 37 of 50 patients gives 74. With no patients the
                ' division has no usable result, so column 3 is written only when intTeller is
                ' above 0.
                dectallet = SamleAntall(intK) / intTeller
                dectallet = dectallet * 100
                strSum = dectallet.ToString("##0")
                While intHsum > 0
                    strSum = " " & strSum
                    intHsum = intHsum - 1
                End While

                strSum = "    " & strSum
                decsum = 0
                .Row = ir
                .Col = 1 : .BackColor = System.Drawing.Color.LightBlue
                .Col = 2 : .BackColor = System.Drawing.Color.LightBlue
                .Col = 3 : .BackColor = System.Drawing.Color.LightBlue

                Dim strUnderTxt As String

                strUnderTxt = SamleTabNavn(intK)
                .SetText(1, ir, strUnderTxt)
                Dim strSum3 As String
                ' Counts are padded to line up on the right: 7 gets nine leading spaces, 37 seven
                ' and 123 five.
                strSum3 = "     "
                If SamleAntall(intK) < 100 Then strSum3 = strSum3 & "  "
                If SamleAntall(intK) < 10 Then strSum3 = strSum3 & "  "
                strSum3 = strSum3 & SamleAntall(intK).ToString

                .SetText(2, ir, strSum3)
                ' The share already starts with four spaces; one- and two-digit shares get four or
                ' two more, so 74 ends up with six spaces and 100 keeps four.
                If strSum.Trim.Length = 1 Then strSum = "    " & strSum
                If strSum.Trim.Length = 2 Then strSum = "  " & strSum

                If intTeller > 0 Then .SetText(3, ir, strSum)
                ' Only rows 2 to 9, the measured values, get an average; it starts as 0 and is
                ' replaced when at least one patient has the value.
                If ir < 10 Then
                    .Col = 4 : .BackColor = System.Drawing.Color.LightBlue
                    .SetText(4, ir, "0")
                    If SamleAntall(intK) > 0 Then
                        ' The average is the entry's summed values divided by its patient count.
                        decsum = (SamleSumVerdi(intK) / SamleAntall(intK))

                        boolDesimalOK = False
                        ' Rows whose caption contains hba1c, blod, ekt or mi, ignoring case, show
                        ' a whole number: HbA1c, both blood pressures, weight and KMI. The
                        ' cholesterol rows get one decimal with the culture's separator, so an LDL
                        ' average of 2.64 gives "00002.6" before the zeros are stripped.
                        If InStr(strUnderTxt, "hba1c", CompareMethod.Text) > 0 Then boolDesimalOK = True
                        If InStr(strUnderTxt, "blod", CompareMethod.Text) > 0 Then boolDesimalOK = True
                        If InStr(strUnderTxt, "ekt", CompareMethod.Text) > 0 Then boolDesimalOK = True
                        If InStr(strUnderTxt, "mi", CompareMethod.Text) > 0 Then boolDesimalOK = True
                        If boolDesimalOK Then
                            strSum3 = decsum.ToString("00000")
                        Else
                            strSum3 = decsum.ToString("00000.0")
                        End If
                        ' Strips leading zeros from the fixed-width format. For example, an
                        ' average of 148.4 formatted "00000" gives "00148", which becomes "148". A
                        ' zero directly before the decimal separator ("." or ",") is kept.
                        While strSum3.Length > 1 AndAlso strSum3.Substring(0, 1) = "0"
                            If strSum3.Substring(1, 1) <> "." And strSum3.Substring(1, 1) <> "," Then
                                strSum3 = strSum3.Substring(1)
                            Else
                                Exit While
                            End If
                        End While

                        ' Short results get extra leading spaces, as in the share column.
                        If strSum3.Trim.Length = 1 Then strSum3 = "    " & strSum3
                        If strSum3.Trim.Length = 2 Then strSum3 = "  " & strSum3

                        .SetText(4, ir, "    " & strSum3)
                    Else
                        .SetText(4, ir, "        " & "0")
                    End If
                End If

            Next


            ' Columns are fitted to their longest text, with column 1 given three units more than
            ' the others.
            For i1 = 1 To 4
                Dim intColWidth As Integer = CInt(.MaxTextColWidth(i1))
                KolonneBredde(i1) = intColWidth + 1
                .ColWidth(i1) = intColWidth + 1
                If i1 = 1 Then .ColWidth(i1) = intColWidth + 4
            Next

            ' Borders cover columns 1 to 4 for rows 1 to 9 and only columns 1 to 3 for rows 10 to
            ' 14, which have no average; each range is set twice with different values in the
            ' fifth argument.
            .SetCellBorder(1, 1, 4, 9, 9, 1, FPSpread.CellBorderStyleConstants.CellBorderStyleSolid) 'legger på farge
            .SetCellBorder(1, 10, 3, 14, 9, 1, FPSpread.CellBorderStyleConstants.CellBorderStyleSolid) 'legger på farge
            .SetCellBorder(1, 1, 4, 9, 16, 1, FPSpread.CellBorderStyleConstants.CellBorderStyleSolid) 'legger på farge
            .SetCellBorder(1, 10, 3, 14, 16, 1, FPSpread.CellBorderStyleConstants.CellBorderStyleSolid) 'legger på farge

            ' After the For loop ir is 15, so the footnote goes on row 15 and the guideline text
            ' starts at row 17.
            .SetText(1, ir, "*n=antall pasienter der diabetesskjemaet er utfylt ")
            ir = ir + 2

            .SetText(1, ir, "Behandlingsmål ")
            ' Bold applies only to the cell in column 1 of the heading row just written.
            .Col = 1 : .Row = ir : .FontBold = True
            ir = ir + 1
            .SetText(1, ir, "Nasjonale retningslinjer anbefaler at personer med diabetes bør ha: ")
            ir = ir + 1
            .SetText(1, ir, "      " & strStjerne & "  Normal kroppsvekt. Det tilstrebes en vektreduksjon på minst 5-10% ved overvekt ")
            ir = ir + 1
            .SetText(1, ir, "         (KMI >= 25 kg/m2) eller fedme (KMI > 30 kg/m2) ")
            ir = ir + 1
            .SetText(1, ir, "      " & strStjerne & "  HbA1c på <= 53 mmol/mol ")
            ir = ir + 1
            .SetText(1, ir, "      " & strStjerne & "  Systolisk blodtrykk (SBT) <= 135 mmHg ")
            ir = ir + 1
            .SetText(1, ir, "      " & strStjerne & "  Diastolisk blodtrykk (DBT) <= 85 mmHg ")
            ir = ir + 1
            .SetText(1, ir, "      " & strStjerne & "  LDL-kolesterol som er: ")
            ir = ir + 1
            .SetText(1, ir, "            " & strGradTegn & "  <= 2,5 mmol/L hos pasienter uten kjent hjerte- og karsykdom ")
            ir = ir + 1
            .SetText(1, ir, "            " & strGradTegn & "  <= 1,8 mmol/L hos pasienter med kjent hjerte- og karsykdom ")
            ir = ir + 2
            .SetText(1, ir, "Retningslinjene gir imidlertid rom for individuelle behandlingsmål, spesielt hos eldre. ")
            ir = ir + 2
            .SetText(1, ir, "Retningslinjene anbefaler at måling av HbA1c, blodtrykk og vekt vanligvis gjøres ved hver rutinekontroll. ")
            ir = ir + 1
            .SetText(1, ir, "En gang årlig bør det dessuten måles lipider og mikroalbumin i urin, gjøres kartlegging av røykevaner, undersøkelse ")
            ir = ir + 1
            .SetText(1, ir, "av føtter og undersøkelse av øyebunn hos øyelege (ev. annethvert år hos velregulerte uten retinopati). ")
            ir = ir + 1
            .SetText(1, ir, "Høyde og risiko for prematur koronarsykdom bør også være dokumentert i journalen. ")

        End With


        frmSpreadPeker.Show()

    End Sub

    ''' <summary>
    ''' Exports the given grid to an Excel file named strExcelNavn in strExcelPath and reports the
    ''' Boolean result of ExportToExcel in a message box. Any dot in the name counts as an
    ''' extension, so "rapport" becomes rapport.xls while "rapport.2021" is kept as it is.
    ''' </summary>
    Public Sub SendTilExcel(ByRef Ark As AxFPSpread.AxvaSpread)

        Dim strKomplettFil As String
        Dim blnResultat As Boolean

        ' Kombinere katalog og filnavn 
        strKomplettFil = strExcelPath & "\" & strExcelNavn
        ' Appends ".xls" when the file name has no extension.
        If InStr(strExcelNavn, ".") = 0 Then strKomplettFil = strKomplettFil & ".xls"

        With Ark
            .ColHeadersShow = True 'lagde ikke radoverskrift (kolonne A,B,C,D...)
            .ColHidden = False

            blnResultat = .ExportToExcel(strKomplettFil, " ", " ")
            If blnResultat = True Then
                MsgBox("Eksport til " & strKomplettFil & " gikk bra.")
            Else
                MsgBox("Feilet ved eksport til " & strKomplettFil & "!")
            End If

        End With


    End Sub

    Public Sub SkrivRapport()

    End Sub

    ''' <summary>
    ''' Shows a message in the main form's status box, prefixed with the time as hh:mm:ss, and keeps
    ''' a history of recent messages. Each time part is padded by putting "00" in front and keeping
    ''' the last two characters, so 7 becomes 07.
    ''' </summary>
    Sub SkrivStatus(ByVal Tekst As String)

        'Prefiks med gjeldende klokkeslett og visualiser i statusboksen
        Dim s As String
        Dim s1 As String
        Dim intTellerStatLinjer As Short

        Dim Klokkeslett As Date
        Klokkeslett = Now
        s = "00" & Klokkeslett.Hour.ToString : s1 = s.Substring(s.Length - 2) & ":"
        s = "00" & Klokkeslett.Minute.ToString : s1 = s1 & s.Substring(s.Length - 2) & ":"
        s = "00" & Klokkeslett.Second.ToString : s1 = s1 & s.Substring(s.Length - 2) & ": "

        ' Entries move one place up to make room at index 0; the entry in 8 is dropped and
        ' replaced by the one from 7.
        intTellerStatLinjer = 8
        While intTellerStatLinjer >= 1
            StatusTxt(intTellerStatLinjer) = StatusTxt(intTellerStatLinjer - 1)
            intTellerStatLinjer = intTellerStatLinjer - 1
        End While

        StatusTxt(0) = s1 & Tekst

        ' The box shows only the six newest entries, oldest first and the new message last;
        ' entries 6 to 8 are kept but not shown.
        Dim S3 As String = StatusTxt(5) & vbNewLine & StatusTxt(4) & vbNewLine & _
                  StatusTxt(3) & vbNewLine & StatusTxt(2) & vbNewLine & _
                  StatusTxt(1) & vbNewLine & StatusTxt(0) & vbNewLine

        frmObdaNo.DefInstance.txtStatus.Text = S3
        frmObdaNo.DefInstance.txtStatus.Refresh()


    End Sub 'end sub skriv status

End Module
