' Shows a report in a spreadsheet grid, which can be printed or exported to Excel. The report kind
' comes from the shared value intRappNr (1, 2 or 3), and it picks the print routine, the extra
' toggle button and whether header clicks sort. Load and Resize use the same layout, anchoring the
' buttons under the grid's right edge. Sorting state lives in two form fields, which AvsluttGrid
' resets before closing.
Option Explicit On
Public Partial Class frmSpread

    ''' <summary>
    ''' Sort order passed to the grid sort, toggled between 1 and 2; starting at 2 makes the first
    ''' click on a column sort with 1.
    ''' </summary>
    Dim intSortRekkef As Integer = 2
    ''' <summary>
    ''' Column last sorted; 0 means none, so the first header click always starts a fresh toggle.
    ''' </summary>
    Dim intSisteSortCol As Integer = 0

    Private Sub frmSpread_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim intBreddeSkjerm As Integer
        Dim intHoydeSkjerm As Integer
        Dim intNyBredde As Integer
        Dim intNyHoyde As Integer

        If intRappNr = 1 Then
        End If

        Try
            ' Any load failure, such as a missing file, is swallowed so the form still opens
            ' without a logo.
            imaLogo.Image = Image.FromFile((ProgramOmr & "\Bilder\" & "Valnevik.gif").Replace("\", "/"))
        Catch ex As Exception
        End Try

        ' The toggle button appears only for report 2, and its caption comes from strKnappeText so
        ' it matches what KunSiste_Click last set.
        KunSiste.Hide()
        If intRappNr = 2 Then
            KunSiste.Text = strKnappeText
            KunSiste.Show()
        End If


        If intRappNr = 2 Then
            intBreddeSkjerm = My.Computer.Screen.Bounds.Width
            intHoydeSkjerm = My.Computer.Screen.Bounds.Height
            ' Enlarges only small forms, e.g. a 1920x1080 screen with a 1000-wide form gives 1.92
            ' > 1.2, so the form becomes 1728x972 at (50,50).
            If intBreddeSkjerm / Me.Width > 1.2 Then
                intNyBredde = intBreddeSkjerm * 0.9
                intNyHoyde = intHoydeSkjerm * 0.9
                Me.SetBounds(50, 50, intNyBredde, intNyHoyde)
                SpreadArk.Width = Me.Width * 0.95
                imaLogo.SetBounds(intNyBredde - 300, imaLogo.Location.Y, imaLogo.Width, imaLogo.Height)
                KunSiste.SetBounds(KunSiste.Location.X, intNyHoyde - 80, KunSiste.Width, KunSiste.Height)
                cmdPrint.SetBounds(cmdPrint.Location.X, intNyHoyde - 80, cmdPrint.Width, cmdPrint.Height)
                cmdExcel.SetBounds(cmdExcel.Location.X, intNyHoyde - 80, cmdExcel.Width, cmdExcel.Height)
                cmdAvslutt.SetBounds(cmdAvslutt.Location.X, intNyHoyde - 80, cmdAvslutt.Width, cmdAvslutt.Height)
                SpreadArk.Height = Me.Height - 200
                SpreadArk.Width = Me.Width - 60
            End If
        End If

        ' This block overrides the grid sizes set above, so every report ends with the same layout
        ' as the Resize handler.
        SpreadArk.Height = Me.Height - 200
        SpreadArk.Width = Me.Width - 36
        cmdAvslutt.SetBounds(SpreadArk.Location.X + SpreadArk.Width - cmdAvslutt.Width, SpreadArk.Location.Y + SpreadArk.Height + 24, 85, 31)
        cmdExcel.SetBounds(cmdAvslutt.Location.X - 110, cmdAvslutt.Location.Y, 85, 31)
        cmdPrint.SetBounds(cmdExcel.Location.X - 110, cmdAvslutt.Location.Y, 85, 31)
        KunSiste.SetBounds(cmdPrint.Location.X - 220, cmdAvslutt.Location.Y, 85, 31)
        imaLogo.SetBounds(SpreadArk.Location.X + SpreadArk.Width - imaLogo.Width, imaLogo.Location.Y, imaLogo.Width, imaLogo.Height)

        ' Locks rows 2 to MaxRows in every column; row 1 stays out of this block and is the row
        ' that clicks sort by.
        SpreadArk.Col = 1
        SpreadArk.Col2 = SpreadArk.MaxCols
        SpreadArk.Row = 2
        SpreadArk.Row2 = SpreadArk.MaxRows
        SpreadArk.BlockMode = True
        SpreadArk.Lock = True
        SpreadArk.BlockMode = False

    End Sub

    ''' <summary>
    ''' A report number other than 1, 2 or 3 prints nothing.
    ''' </summary>
    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click

        If intRappNr = 1 Then
            SkrivListe(SpreadArk)
        End If

        If intRappNr = 2 Then
            SkrivTabell(SpreadArk)
        End If

        If intRappNr = 3 Then
            SkrivSamleTabell(SpreadArk)
        End If

    End Sub

    Private Sub cmdExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExcel.Click
        Dim folderDlg As New FolderBrowserDialog

        Try
            folderDlg.Description = "Velg mappe hvor Excel-filen skal legges."
            ' ShowDialog returns a DialogResult, and storing it in a string gives its number, so
            ' "2" is Cancel.
            strExcelPath = folderDlg.ShowDialog
            If strExcelPath = "2" Then 'Avbryt
                Exit Sub
            End If
            strExcelPath = folderDlg.SelectedPath
            If strExcelPath = "" Then
                Exit Sub
            End If

            '----------Lagre rapport i Excel..------
            strExcelNavn = InputBox("Gi navn til Excel-filen: ")
            If strExcelNavn = "" Then
                Exit Sub
            End If
        Catch ex As Exception
            ' Any error while choosing the folder or name ends the export silently.
            Exit Sub
        Finally
            folderDlg.Dispose()
        End Try

        ' Protection is off only during the export and is turned back on afterwards, even when no
        ' branch matches.
        SpreadArk.Protect = False

        If intRappNr = 1 Then
            SendTilExcel(SpreadArk)
        End If

        If intRappNr = 2 Then
            SendTilExcel(SpreadArk)
        End If

        If intRappNr = 3 Then
            SendTilExcel(SpreadArk)
        End If

        SpreadArk.Protect = True

    End Sub

    ''' <summary>
    ''' Header clicks sort the grid for reports 1 and 2, alternating the order on repeated clicks of
    ''' the same column.
    ''' </summary>
    Private Sub SpreadArk_ClickEvent(ByVal sender As System.Object, ByVal e As AxFPSpread._DSpreadEvents_ClickEvent) Handles SpreadArk.ClickEvent

        If intRappNr = 3 Then
            Exit Sub
        End If

        If SpreadArk.ActiveRow <> 1 Then
            Exit Sub
        End If

        Cursor = Cursors.WaitCursor

        SpreadArk.Col = 1
        SpreadArk.Col2 = SpreadArk.MaxCols
        SpreadArk.Row = 1
        SpreadArk.Row2 = 1
        SpreadArk.BlockMode = True
        SpreadArk.Lock = True

        ' Example: first click on column 3 (last 0) resets to 2, then flips to 1; a second click
        ' on column 3 gives 2; clicking column 5 next starts again at 1.
        If SpreadArk.ActiveCol <> intSisteSortCol Then
            intSortRekkef = 2
        End If
        If intSortRekkef = 2 Then
            intSortRekkef = 1
        Else
            intSortRekkef = 2
        End If
        intSisteSortCol = SpreadArk.ActiveCol

        SpreadArk.BlockMode = True
        ' Sorts columns 1 to 90, rows 2 to MaxTabRadNr, so row 1 stays in place, keyed on the
        ' clicked column.
        SpreadArk.Sort(1, 2, 90, MaxTabRadNr, 0, _
        SpreadArk.ActiveCol, intSortRekkef)
        SpreadArk.BlockMode = False
        SpreadArk.Show()
        Cursor = Cursors.Default
        SpreadArk.Lock = False
        SpreadArk.BlockMode = False

    End Sub

    Private Sub cmdAvslutt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAvslutt.Click
        AvsluttGrid()
    End Sub

    ''' <summary>
    ''' Public so other code can close the grid; clearing frmSpreadPeker drops the shared reference
    ''' to this form.
    ''' </summary>
    Public Sub AvsluttGrid()
        intSortRekkef = 2
        intSisteSortCol = 0
        frmSpreadPeker = Nothing
        Me.Close()
    End Sub

    Private Sub KunSiste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles KunSiste.Click
        Cursor = Cursors.WaitCursor

        ' Flips the shared flag and stores the new caption, then the grid is cleared and rebuilt
        ' by LagTabell with the new setting.
        If blnKunNyestePrPas = True Then
            blnKunNyestePrPas = False
            KunSiste.Text = "Vis Siste"
            strKnappeText = "Vis Siste"
        Else
            blnKunNyestePrPas = True
            KunSiste.Text = "Vis Alle"
            strKnappeText = "Vis Alle"
        End If

        SpreadArk.Reset()
        LagTabell()

        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Same layout as the end of Load, so the buttons and logo follow the grid's bottom-right
    ''' corner as the window changes size.
    ''' </summary>
    Private Sub frmSpread_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        SpreadArk.Height = Me.Height - 200
        SpreadArk.Width = Me.Width - 36
        cmdAvslutt.SetBounds(SpreadArk.Location.X + SpreadArk.Width - cmdAvslutt.Width, SpreadArk.Location.Y + SpreadArk.Height + 24, 85, 31)
        cmdExcel.SetBounds(cmdAvslutt.Location.X - 110, cmdAvslutt.Location.Y, 85, 31)
        cmdPrint.SetBounds(cmdExcel.Location.X - 110, cmdAvslutt.Location.Y, 85, 31)
        KunSiste.SetBounds(cmdPrint.Location.X - 220, cmdAvslutt.Location.Y, 85, 31)
        imaLogo.SetBounds(SpreadArk.Location.X + SpreadArk.Width - imaLogo.Width, imaLogo.Location.Y, imaLogo.Width, imaLogo.Height)
    End Sub
End Class
