' Stand-in for the Spread sheet ActiveX control (AxFPSpread.AxvaSpread and the FPSpread enums), which is
' not to be had here. Written from what the report viewer (002) and the diabetes form (004) call: a sheet
' of cells addressed as in the control (column and row from 1; row 0 is the column header row, column 0
' the row header column; -1 means all), shown in a Windows Forms DataGridView. The cursor properties
' Col, Row, Col2, Row2 and BlockMode choose the cell or block that the cell properties apply to.
' SetText fills cells, Sort sorts rows, SetCellBorder draws borders, ExportToExcel writes an .xls file
' (NPOI HSSF) and PrintSheet prints through System.Drawing.Printing. The control's saved designer state
' (OcxState) is not to be had: the sheet starts empty and grows to hold what SetText puts in.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

Namespace FPSpread

    Public Enum ActionConstants
        ActionClear = 12
        ActionInsertRow = 7
        ActionCopyRange = 22
        ActionPrint = 13
    End Enum

    Public Enum CellTypeConstants
        CellTypeEdit = 1
        CellTypeStaticText = 5
    End Enum

    Public Enum PrintTypeConstants
        PrintTypeAll = 0
        PrintTypeCellRange = 1
    End Enum

    Public Enum PrintOrientationConstants
        PrintOrientationDefault = 0
        PrintOrientationPortrait = 1
        PrintOrientationLandscape = 2
    End Enum

    Public Enum CellBorderStyleConstants
        CellBorderStyleSolid = 1
    End Enum

    Public Enum TypeHAlignConstants
        TypeHAlignLeft = 0
        TypeHAlignRight = 1
        TypeHAlignCenter = 2
    End Enum

End Namespace

Namespace AxFPSpread

    Public Class _DSpreadEvents_ClickEvent
        Public Col As Integer
        Public Row As Integer
        Public Sub New(ByVal col As Integer, ByVal row As Integer)
            Me.Col = col
            Me.Row = row
        End Sub
    End Class

    Public Class _DSpreadEvents_AdvanceEvent
        Public AdvanceNext As Boolean
        Public Sub New(ByVal advanceNext As Boolean)
            Me.AdvanceNext = advanceNext
        End Sub
    End Class

    Public Class AxvaSpread
        Inherits Control
        Implements ISupportInitialize

        ' What one cell holds: its text and its own formatting (Nothing/Empty/-1 = the sheet's).
        Private Class Cell
            Public Text As String = ""
            Public Locked As Boolean
            Public BackColor As Color = Color.Empty
            Public FontName As String
            Public FontSize As Single
            Public FontBold As Integer = -1
            Public HAlign As Integer = -1
            Public CellType As Integer = FPSpread.CellTypeConstants.CellTypeEdit
            Public MaxEditLen As Integer = 60
            Public Borders As Integer
            Public BorderColor As Color = Color.Black
            Public Function Copy() As Cell
                Return DirectCast(MemberwiseClone(), Cell)
            End Function
        End Class

        Public Event ClickEvent As EventHandler(Of _DSpreadEvents_ClickEvent)

        Private ReadOnly grid As New DataGridView()
        Private ReadOnly cells As New Dictionary(Of Long, Cell)
        Private ReadOnly hiddenCols As New HashSet(Of Integer)
        Private ReadOnly hiddenRows As New HashSet(Of Integer)
        Private ReadOnly colWidths As New Dictionary(Of Integer, Double)
        Private ReadOnly rowHeights As New Dictionary(Of Integer, Double)
        ' Header texts put in by SetText on row 0 (column headers) and column 0 (row headers).
        Private ReadOnly colHeaders As New Dictionary(Of Integer, String)
        Private ReadOnly rowHeaders As New Dictionary(Of Integer, String)
        Private m_MaxCols As Integer = 500
        Private m_MaxRows As Integer = 500
        Private m_Col As Integer = 1, m_Row As Integer = 1, m_Col2 As Integer = 1, m_Row2 As Integer = 1
        Private m_ColsFrozen As Integer, m_RowsFrozen As Integer
        Private m_ColHeadersShow As Boolean = True
        Private m_ShadowColor As Color = SystemColors.Control
        Private initializing As Boolean

        Public Sub New()
            grid.Dock = DockStyle.Fill
            grid.VirtualMode = True
            grid.AllowUserToAddRows = False
            grid.AllowUserToDeleteRows = False
            grid.AllowUserToResizeRows = False
            grid.SelectionMode = DataGridViewSelectionMode.CellSelect
            grid.RowHeadersWidth = 50
            grid.BackgroundColor = SystemColors.Window
            AddHandler grid.CellValueNeeded, AddressOf Grid_CellValueNeeded
            AddHandler grid.CellValuePushed, AddressOf Grid_CellValuePushed
            AddHandler grid.CellFormatting, AddressOf Grid_CellFormatting
            AddHandler grid.CellPainting, AddressOf Grid_CellPainting
            AddHandler grid.CellBeginEdit, AddressOf Grid_CellBeginEdit
            AddHandler grid.EditingControlShowing, AddressOf Grid_EditingControlShowing
            AddHandler grid.CellClick, AddressOf Grid_CellClick
            AddHandler grid.ColumnHeaderMouseClick, AddressOf Grid_ColumnHeaderMouseClick
            AddHandler grid.RowPostPaint, AddressOf Grid_RowPostPaint
            Controls.Add(grid)
            Layout()
        End Sub

#Region "Designer"
        ''' <summary>The ActiveX control's saved state; nothing of it is to be had, so it is kept and not read.</summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property OcxState As AxHost.State

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            initializing = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            initializing = False
            Layout()
        End Sub
#End Region

#Region "Cursor and sheet size"
        Public Property Col As Integer
            Get
                Return m_Col
            End Get
            Set(ByVal value As Integer)
                m_Col = value
            End Set
        End Property

        Public Property Row As Integer
            Get
                Return m_Row
            End Get
            Set(ByVal value As Integer)
                m_Row = value
            End Set
        End Property

        Public Property Col2 As Integer
            Get
                Return m_Col2
            End Get
            Set(ByVal value As Integer)
                m_Col2 = value
            End Set
        End Property

        Public Property Row2 As Integer
            Get
                Return m_Row2
            End Get
            Set(ByVal value As Integer)
                m_Row2 = value
            End Set
        End Property

        Public Property BlockMode As Boolean

        Public Property DestCol As Integer
        Public Property DestRow As Integer

        Public Property MaxCols As Integer
            Get
                Return m_MaxCols
            End Get
            Set(ByVal value As Integer)
                m_MaxCols = Math.Max(0, value)
                Layout()
            End Set
        End Property

        Public Property MaxRows As Integer
            Get
                Return m_MaxRows
            End Get
            Set(ByVal value As Integer)
                m_MaxRows = Math.Max(0, value)
                Layout()
            End Set
        End Property

        ''' <summary>The last row that holds text.</summary>
        Public ReadOnly Property DataRowCnt As Integer
            Get
                Dim last As Integer = 0
                For Each kv In cells
                    If kv.Value.Text <> "" AndAlso RowOf(kv.Key) > last AndAlso ColOf(kv.Key) > 0 Then last = RowOf(kv.Key)
                Next
                Return last
            End Get
        End Property

        ''' <summary>The last column that holds text.</summary>
        Public ReadOnly Property DataColCnt As Integer
            Get
                Dim last As Integer = 0
                For Each kv In cells
                    If kv.Value.Text <> "" AndAlso ColOf(kv.Key) > last AndAlso RowOf(kv.Key) > 0 Then last = ColOf(kv.Key)
                Next
                Return last
            End Get
        End Property

        Public ReadOnly Property ActiveCol As Integer
            Get
                If grid.CurrentCell Is Nothing Then Return 1
                Return grid.CurrentCell.ColumnIndex + 1
            End Get
        End Property

        Public ReadOnly Property ActiveRow As Integer
            Get
                If grid.CurrentCell Is Nothing Then Return 1
                Return grid.CurrentCell.RowIndex + 1
            End Get
        End Property
#End Region

#Region "Cell properties (apply to the cell Col, Row or, in block mode, the block)"
        Public Sub SetText(ByVal Col As Integer, ByVal Row As Integer, ByVal Value As Object)
            If Row = 0 AndAlso Col >= 1 Then
                colHeaders(Col) = ToText(Value)
                If Col <= grid.ColumnCount Then grid.Columns(Col - 1).HeaderText = colHeaders(Col)
                Return
            End If
            If Col = 0 AndAlso Row >= 1 Then
                rowHeaders(Row) = ToText(Value)
                grid.Invalidate()
                Return
            End If
            If Col < 1 OrElse Row < 1 Then Return
            If Col > m_MaxCols Then MaxCols = Col
            If Row > m_MaxRows Then MaxRows = Row
            GetCell(Col, Row, True).Text = ToText(Value)
            grid.InvalidateCell(Col - 1, Row - 1)
        End Sub

        ''' <summary>The text of cell Col, Row. Setting it where Col or Row is -1 (a whole column or
        ''' row, the sheet's background) puts no text in the cells.</summary>
        Public Shadows Property Text As String
            Get
                Dim c = GetCell(m_Col, m_Row, False)
                Return If(c Is Nothing, "", c.Text)
            End Get
            Set(ByVal value As String)
                If m_Col < 1 OrElse m_Row < 1 Then Return
                SetText(m_Col, m_Row, value)
            End Set
        End Property

        Public Property Lock As Boolean
            Get
                Dim c = GetCell(m_Col, m_Row, False)
                Return c IsNot Nothing AndAlso c.Locked
            End Get
            Set(ByVal value As Boolean)
                ForSelection(Sub(c) c.Locked = value)
            End Set
        End Property

        ''' <summary>With Protect on, locked cells can't be edited.</summary>
        Public Property Protect As Boolean = True

        Public Property CellType As FPSpread.CellTypeConstants
            Get
                Dim c = GetCell(m_Col, m_Row, False)
                Return If(c Is Nothing, FPSpread.CellTypeConstants.CellTypeEdit, CType(c.CellType, FPSpread.CellTypeConstants))
            End Get
            Set(ByVal value As FPSpread.CellTypeConstants)
                ForSelection(Sub(c) c.CellType = value)
            End Set
        End Property

        Public Property TypeMaxEditLen As Integer
            Get
                Dim c = GetCell(m_Col, m_Row, False)
                Return If(c Is Nothing, 60, c.MaxEditLen)
            End Get
            Set(ByVal value As Integer)
                ForSelection(Sub(c) c.MaxEditLen = value)
            End Set
        End Property

        Public Property TypeHAlign As FPSpread.TypeHAlignConstants
            Get
                Dim c = GetCell(m_Col, m_Row, False)
                Return If(c Is Nothing OrElse c.HAlign < 0, FPSpread.TypeHAlignConstants.TypeHAlignLeft, CType(c.HAlign, FPSpread.TypeHAlignConstants))
            End Get
            Set(ByVal value As FPSpread.TypeHAlignConstants)
                ForSelection(Sub(c) c.HAlign = value)
            End Set
        End Property

        Public Property FontName As String
            Get
                Return CellFont(GetCell(m_Col, m_Row, False)).Name
            End Get
            Set(ByVal value As String)
                ForSelection(Sub(c) c.FontName = value)
            End Set
        End Property

        Public Property FontSize As Single
            Get
                Return CellFont(GetCell(m_Col, m_Row, False)).SizeInPoints
            End Get
            Set(ByVal value As Single)
                ForSelection(Sub(c) c.FontSize = value)
            End Set
        End Property

        Public Property FontBold As Boolean
            Get
                Return CellFont(GetCell(m_Col, m_Row, False)).Bold
            End Get
            Set(ByVal value As Boolean)
                ForSelection(Sub(c) c.FontBold = If(value, 1, 0))
            End Set
        End Property

        Public Shadows Property BackColor As Color
            Get
                Dim c = GetCell(m_Col, m_Row, False)
                Return If(c Is Nothing OrElse c.BackColor.IsEmpty, grid.DefaultCellStyle.BackColor, c.BackColor)
            End Get
            Set(ByVal value As Color)
                ForSelection(Sub(c) c.BackColor = value)
            End Set
        End Property

        Public Property AllowCellOverflow As Boolean

        ''' <summary>Carries out an action on the cell or block: clear it, insert a row at Row, copy
        ''' the block to DestCol, DestRow, or print.</summary>
        Public WriteOnly Property Action As FPSpread.ActionConstants
            Set(ByVal value As FPSpread.ActionConstants)
                ' Only these four actions are carried out in this stub; any other value just
                ' repaints the grid, whereas the control has a much longer list of actions that
                ' each do their own work.
                Select Case value
                    Case FPSpread.ActionConstants.ActionClear
                        Dim keys As New List(Of Long)
                        ForSelection(Sub(c) c.Text = "")
                        For Each kv In cells
                            If InSelection(ColOf(kv.Key), RowOf(kv.Key)) Then keys.Add(kv.Key)
                        Next
                        For Each k In keys
                            cells.Remove(k)
                        Next
                    ' Only the cells move down here: hidden rows, row heights and row header texts
                    ' keep their old row numbers, whereas the control moves a row's settings along
                    ' with the row.
                    Case FPSpread.ActionConstants.ActionInsertRow
                        Dim moved As New Dictionary(Of Long, Cell)
                        For Each kv In cells
                            Dim r = RowOf(kv.Key)
                            moved(KeyOf(ColOf(kv.Key), If(r >= m_Row, r + 1, r))) = kv.Value
                        Next
                        cells.Clear()
                        For Each kv In moved
                            cells(kv.Key) = kv.Value
                        Next
                        MaxRows = m_MaxRows + 1
                    Case FPSpread.ActionConstants.ActionCopyRange
                        Dim copies As New Dictionary(Of Long, Cell)
                        For Each kv In cells
                            Dim c = ColOf(kv.Key), r = RowOf(kv.Key)
                            If InSelection(c, r) Then copies(KeyOf(DestCol + c - Math.Min(m_Col, m_Col2), DestRow + r - Math.Min(m_Row, m_Row2))) = kv.Value.Copy()
                        Next
                        For Each kv In copies
                            cells(kv.Key) = kv.Value
                        Next
                    Case FPSpread.ActionConstants.ActionPrint
                        PrintSheet()
                End Select
                grid.Invalidate()
            End Set
        End Property

        ''' <summary>Clears every cell and the sheet's settings.</summary>
        Public Sub Reset()
            ' Column and row header texts, MaxCols, MaxRows, Protect and the print settings are
            ' all left as they were, whereas the control's Reset returns the whole sheet to its
            ' default settings.
            cells.Clear()
            hiddenCols.Clear()
            hiddenRows.Clear()
            colWidths.Clear()
            rowHeights.Clear()
            m_ColsFrozen = 0
            m_RowsFrozen = 0
            m_Col = 1 : m_Row = 1 : m_Col2 = 1 : m_Row2 = 1
            BlockMode = False
            Layout()
        End Sub

        ''' <summary>Draws borders on the block: Index is a sum of 1 left, 2 right, 4 top, 8 bottom of
        ''' each cell, 16 the outline of the block; 0 takes the borders away. Color is an OLE colour.</summary>
        Public Sub SetCellBorder(ByVal Col As Integer, ByVal Row As Integer, ByVal Col2 As Integer, ByVal Row2 As Integer,
                                 ByVal Index As Integer, ByVal Color As Integer, ByVal Style As FPSpread.CellBorderStyleConstants)
            ' Style is never read in this stub, so every border is drawn as a thin solid line,
            ' whereas the control draws the border style it is given.
            Dim clr = ColorTranslator.FromOle(Color)
            Dim c1 = Math.Max(1, Math.Min(Col, Col2)), c2 = Math.Min(m_MaxCols, Math.Max(Col, Col2))
            Dim r1 = Math.Max(1, Math.Min(Row, Row2)), r2 = Math.Min(m_MaxRows, Math.Max(Row, Row2))
            For r = r1 To r2
                For c = c1 To c2
                    Dim cell = GetCell(c, r, True)
                    If Index = 0 Then
                        cell.Borders = 0
                    Else
                        Dim b = Index And 15
                        If (Index And 16) <> 0 Then
                            If c = c1 Then b = b Or 1
                            If c = c2 Then b = b Or 2
                            If r = r1 Then b = b Or 4
                            If r = r2 Then b = b Or 8
                        End If
                        cell.Borders = cell.Borders Or b
                        cell.BorderColor = clr
                    End If
                Next
            Next
            grid.Invalidate()
        End Sub

        ''' <summary>Sorts the rows Row..Row2 of the columns Col..Col2 by the text in column SortKeys,
        ''' SortKeyOrder 1 ascending, 2 descending (numbers by value). SortBy 0 sorts rows.</summary>
        Public Function Sort(ByVal Col As Integer, ByVal Row As Integer, ByVal Col2 As Integer, ByVal Row2 As Integer,
                             ByVal SortBy As Integer, ByVal SortKeys As Object, ByVal SortKeyOrder As Object) As Boolean
            ' Only a single sort key is read here, so SortKeys and SortKeyOrder must each convert
            ' to one number, whereas the control takes arrays of keys and orders. SortBy is not
            ' read at all, so columns are never sorted, and the result is True even when nothing
            ' moves.
            Dim key = CInt(SortKeys)
            Dim descending = CInt(SortKeyOrder) = 2
            Dim c1 = Math.Max(1, Math.Min(Col, Col2)), c2 = Math.Min(m_MaxCols, Math.Max(Col, Col2))
            Dim r1 = Math.Max(1, Math.Min(Row, Row2)), r2 = Math.Min(m_MaxRows, Math.Max(Row, Row2))
            If r2 <= r1 Then Return True
            Dim rows As New List(Of Integer)
            For r = r1 To r2
                rows.Add(r)
            Next
            Dim keyText = Function(r As Integer) As String
                              Dim cl = GetCell(key, r, False)
                              Return If(cl Is Nothing, "", cl.Text)
                          End Function
            Dim ordered = rows.Select(Function(r, i) New With {.Row = r, .Index = i}).ToList()
            ordered.Sort(Function(a, b)
                             Dim cmp = CompareText(keyText(a.Row), keyText(b.Row))
                             If descending Then cmp = -cmp
                             Return If(cmp <> 0, cmp, a.Index.CompareTo(b.Index))
                         End Function)
            Dim moved As New Dictionary(Of Long, Cell)
            For i = 0 To ordered.Count - 1
                For c = c1 To c2
                    Dim cl = GetCell(c, ordered(i).Row, False)
                    If cl IsNot Nothing Then moved(KeyOf(c, r1 + i)) = cl
                Next
            Next
            For r = r1 To r2
                For c = c1 To c2
                    cells.Remove(KeyOf(c, r))
                Next
            Next
            For Each kv In moved
                cells(kv.Key) = kv.Value
            Next
            grid.Invalidate()
            Return True
        End Function

        Private Shared Function CompareText(ByVal a As String, ByVal b As String) As Integer
            Dim x, y As Double
            If Double.TryParse(a, x) AndAlso Double.TryParse(b, y) Then Return x.CompareTo(y)
            Return String.Compare(a, b, StringComparison.CurrentCultureIgnoreCase)
        End Function
#End Region

#Region "Columns, rows and the sheet's look"
        ''' <summary>Column width in characters.</summary>
        Public Property ColWidth(ByVal Col As Integer) As Double
            Get
                Dim w As Double
                If colWidths.TryGetValue(Col, w) Then Return w
                Return 9
            End Get
            Set(ByVal value As Double)
                colWidths(Col) = value
                If Col >= 1 AndAlso Col <= grid.ColumnCount Then grid.Columns(Col - 1).Width = CharsToPixels(value)
            End Set
        End Property

        ''' <summary>The width, in characters, of the widest text in the column.</summary>
        Public ReadOnly Property MaxTextColWidth(ByVal Col As Integer) As Double
            Get
                Dim widest As Double = 0
                For Each kv In cells
                    If ColOf(kv.Key) = Col AndAlso kv.Value.Text <> "" Then
                        Dim w = TextRenderer.MeasureText(kv.Value.Text, CellFont(kv.Value)).Width / CharWidth()
                        If w > widest Then widest = w
                    End If
                Next
                Return Math.Ceiling(widest)
            End Get
        End Property

        ''' <summary>Row height in points.</summary>
        Public Property RowHeight(ByVal Row As Integer) As Double
            Get
                Dim h As Double
                If rowHeights.TryGetValue(Row, h) Then Return h
                Return 12.75
            End Get
            Set(ByVal value As Double)
                rowHeights(Row) = value
                If Row >= 1 AndAlso Row <= grid.RowCount Then grid.Rows(Row - 1).Height = CInt(value * 96 / 72)
            End Set
        End Property

        ''' <summary>Hides column Col (or the columns of the block); column 0 is the row header column.</summary>
        Public Property ColHidden As Boolean
            Get
                Return hiddenCols.Contains(m_Col)
            End Get
            Set(ByVal value As Boolean)
                For Each c In SelectedCols(True)
                    If value Then hiddenCols.Add(c) Else hiddenCols.Remove(c)
                Next
                Layout()
            End Set
        End Property

        ''' <summary>Hides row Row (or the rows of the block); row 0 is the column header row.</summary>
        Public Property RowHidden As Boolean
            Get
                Return hiddenRows.Contains(m_Row)
            End Get
            Set(ByVal value As Boolean)
                For Each r In SelectedRows(True)
                    If value Then hiddenRows.Add(r) Else hiddenRows.Remove(r)
                Next
                Layout()
            End Set
        End Property

        Public Property ColHeadersShow As Boolean
            Get
                Return m_ColHeadersShow
            End Get
            Set(ByVal value As Boolean)
                m_ColHeadersShow = value
                Layout()
            End Set
        End Property

        Public Property ColsFrozen As Integer
            Get
                Return m_ColsFrozen
            End Get
            Set(ByVal value As Integer)
                m_ColsFrozen = value
                Layout()
            End Set
        End Property

        Public Property RowsFrozen As Integer
            Get
                Return m_RowsFrozen
            End Get
            Set(ByVal value As Integer)
                m_RowsFrozen = value
                Layout()
            End Set
        End Property

        Public Property VisibleRows As Integer
        Public Property VisibleCols As Integer
        Public Property ScrollBarShowMax As Boolean = True

        Public Property ShadowColor As Color
            Get
                Return m_ShadowColor
            End Get
            Set(ByVal value As Color)
                m_ShadowColor = value
                grid.EnableHeadersVisualStyles = False
                grid.ColumnHeadersDefaultCellStyle.BackColor = value
                grid.RowHeadersDefaultCellStyle.BackColor = value
            End Set
        End Property

        Public Property GridColor As Color
            Get
                Return grid.GridColor
            End Get
            Set(ByVal value As Color)
                grid.GridColor = value
            End Set
        End Property
#End Region

#Region "Export"
        ''' <summary>Writes the cells that hold text to an Excel 97-2003 workbook (.xls). Returns False
        ''' when the file can't be written; the reason goes to LogFileName when one is given.</summary>
        Public Function ExportToExcel(ByVal FileName As String, ByVal SheetName As String, ByVal LogFileName As String) As Boolean
            Try
                Dim book As New NPOI.HSSF.UserModel.HSSFWorkbook()
                Dim sheet = book.CreateSheet(If(String.IsNullOrWhiteSpace(SheetName), "Sheet1", SheetName.Trim()))
                Dim lastRow = DataRowCnt, lastCol = DataColCnt
                For r = 1 To lastRow
                    Dim xr = sheet.CreateRow(r - 1)
                    For c = 1 To lastCol
                        Dim cl = GetCell(c, r, False)
                        If cl IsNot Nothing AndAlso cl.Text <> "" Then xr.CreateCell(c - 1).SetCellValue(cl.Text)
                    Next
                Next
                For c = 1 To lastCol
                    sheet.SetColumnWidth(c - 1, CInt(Math.Min(255, ColWidth(c))) * 256)
                Next
                Using fs As New IO.FileStream(FileName.Replace("\"c, IO.Path.DirectorySeparatorChar), IO.FileMode.Create)
                    book.Write(fs)
                End Using
                Return True
            Catch ex As Exception
                If Not String.IsNullOrWhiteSpace(LogFileName) Then
                    Try
                        IO.File.AppendAllText(LogFileName, ex.Message & Environment.NewLine)
                    Catch
                    End Try
                End If
                Return False
            End Try
        End Function
#End Region

#Region "Printing"
        Public Property PrintMarginTop As Integer
        Public Property PrintMarginLeft As Integer
        Public Property PrintMarginRight As Integer
        Public Property PrintMarginBottom As Integer
        Public Property PrintGrid As Boolean = True
        ''' <summary>
        ''' PrintSheet never reads PrintBorder, PrintShadows, PrintColHeaders or PrintRowHeaders. In
        ''' this stub no outline, column header row or row header column is ever printed, whatever
        ''' these are set to, whereas the control prints those parts when they are switched on.
        ''' </summary>
        Public Property PrintBorder As Boolean = True
        Public Property PrintColor As Boolean
        Public Property PrintShadows As Boolean = True
        Public Property PrintColHeaders As Boolean
        Public Property PrintRowHeaders As Boolean
        Public Property PrintJobName As String = ""
        Public Property PrintType As FPSpread.PrintTypeConstants
        Public Property PrintOrientation As FPSpread.PrintOrientationConstants
        Public Property PrintHeader As String = ""
        Public Property PrintFooter As String = ""
        ''' <summary>A Windows device context; there is none here, the default printer is used.</summary>
        Public Property hDCPrinter As Integer

        ''' <summary>Prints the sheet (PrintTypeCellRange: the block Col..Col2, Row..Row2, with the frozen
        ''' rows and columns above and left of it) on the default printer, with PrintHeader and
        ''' PrintFooter, whose codes are /l /c /r (left, centre, right), /n (new line), /fn"font",
        ''' /fz"size", /fb1 /fb0 (bold), /p (page) and /pc (page count).</summary>
        Public Sub PrintSheet()
            Dim cols As New List(Of Integer), rows As New List(Of Integer)
            Dim c1 = 1, c2 = DataColCnt, r1 = 1, r2 = DataRowCnt
            If PrintType = FPSpread.PrintTypeConstants.PrintTypeCellRange Then
                c1 = Math.Max(1, Math.Min(m_Col, m_Col2)) : c2 = Math.Max(m_Col, m_Col2)
                r1 = Math.Max(1, Math.Min(m_Row, m_Row2)) : r2 = Math.Max(m_Row, m_Row2)
            End If
            For c = 1 To Math.Min(m_ColsFrozen, c1 - 1)
                If Not hiddenCols.Contains(c) Then cols.Add(c)
            Next
            For c = c1 To c2
                If Not hiddenCols.Contains(c) Then cols.Add(c)
            Next
            For r = 1 To Math.Min(m_RowsFrozen, r1 - 1)
                If Not hiddenRows.Contains(r) Then rows.Add(r)
            Next
            For r = r1 To r2
                If Not hiddenRows.Contains(r) Then rows.Add(r)
            Next

            Using doc As New PrintDocument()
                doc.DocumentName = If(PrintJobName = "", "Spread", PrintJobName)
                doc.PrintController = New StandardPrintController()
                doc.DefaultPageSettings.Landscape = (PrintOrientation = FPSpread.PrintOrientationConstants.PrintOrientationLandscape)
                ' Margins are in twips (1/1440 inch); the page works in 1/100 inch.
                doc.DefaultPageSettings.Margins = New Margins(CInt(PrintMarginLeft / 14.4), CInt(PrintMarginRight / 14.4),
                                                              CInt(PrintMarginTop / 14.4), CInt(PrintMarginBottom / 14.4))
                Dim pages As New List(Of Integer) ' first row index of each page
                Dim nextRow = 0, pageNo = 0
                AddHandler doc.PrintPage,
                    Sub(sender As Object, e As PrintPageEventArgs)
                        pageNo += 1
                        Dim g = e.Graphics
                        ' Drawn in points, the margin bounds (hundredths of an inch) turned into points: Mono's
                        ' printer graphics lays out and draws text in points whatever the page unit.
                        g.PageUnit = GraphicsUnit.Point
                        Dim m = e.MarginBounds
                        Dim area = Rectangle.Round(New RectangleF(m.X * 0.72F, m.Y * 0.72F, m.Width * 0.72F, m.Height * 0.72F))
                        Dim y As Single = area.Top
                        ' The page count is passed as -1, so the /pc code prints nothing in this
                        ' stub, whereas the control prints the total number of pages.
                        y = DrawCodedText(g, PrintHeader, area, y, pageNo, -1)
                        Dim footerHeight = MeasureCodedText(g, PrintFooter)
                        Dim bottom = area.Bottom - footerHeight
                        ' Frozen rows head every page.
                        Dim frozen = rows.Where(Function(r) r <= m_RowsFrozen AndAlso r < r1).ToList()
                        For Each r In frozen
                            y = DrawRow(g, r, cols, area.Left, y)
                        Next
                        While nextRow < rows.Count
                            If frozen.Contains(rows(nextRow)) Then
                                nextRow += 1
                                Continue While
                            End If
                            If y + RowPrintHeight(g, rows(nextRow)) > bottom AndAlso y > area.Top Then Exit While
                            y = DrawRow(g, rows(nextRow), cols, area.Left, y)
                            nextRow += 1
                        End While
                        DrawCodedText(g, PrintFooter, area, bottom, pageNo, -1)
                        e.HasMorePages = nextRow < rows.Count
                    End Sub
                doc.Print()
            End Using
        End Sub

        Private Function RowPrintHeight(ByVal g As Graphics, ByVal r As Integer) As Single
            Dim h As Single = 0
            For Each kv In cells
                If RowOf(kv.Key) = r Then h = Math.Max(h, CellFont(kv.Value).GetHeight(g))
            Next
            Return If(h = 0, Font.GetHeight(g), h) + 4
        End Function

        ' A column's printed width, in points.
        Private Function ColPrintWidth(ByVal c As Integer) As Single
            Return CSng(CharsToPixels(ColWidth(c)) * 72 / 96)
        End Function

        Private Function DrawRow(ByVal g As Graphics, ByVal r As Integer, ByVal cols As List(Of Integer), ByVal left As Single, ByVal y As Single) As Single
            Dim h = RowPrintHeight(g, r)
            Dim x = left
            For Each c In cols
                Dim w = ColPrintWidth(c)
                Dim rect = New RectangleF(x, y, w, h)
                Dim cl = GetCell(c, r, False)
                If cl IsNot Nothing Then
                    If PrintColor AndAlso Not cl.BackColor.IsEmpty Then
                        Using b As New SolidBrush(cl.BackColor)
                            g.FillRectangle(b, rect)
                        End Using
                    End If
                    Using sf As New StringFormat(StringFormatFlags.NoWrap)
                        sf.Alignment = AlignmentOf(cl)
                        sf.LineAlignment = StringAlignment.Center
                        If AllowCellOverflow AndAlso sf.Alignment = StringAlignment.Near Then
                            ' It runs on over the empty cells to its right, as on screen, and no further.
                            Dim run = w
                            For Each c2 In cols.Skip(cols.IndexOf(c) + 1)
                                Dim nx = GetCell(c2, r, False)
                                If nx IsNot Nothing AndAlso nx.Text <> "" Then Exit For
                                run += ColPrintWidth(c2)
                            Next
                            Dim state = g.Save()
                            g.SetClip(New RectangleF(x, y, run, 2 + g.MeasureString(cl.Text, CellFont(cl)).Height))
                            g.DrawString(cl.Text, CellFont(cl), Brushes.Black, New PointF(x + 1, y + 2))
                            g.Restore(state)
                        Else
                            g.DrawString(cl.Text, CellFont(cl), Brushes.Black, rect, sf)
                        End If
                    End Using
                    DrawBorders(g, cl, rect)
                End If
                If PrintGrid Then g.DrawRectangle(Pens.LightGray, rect.X, rect.Y, rect.Width, rect.Height)
                x += w
            Next
            Return y + h
        End Function

        Private Shared Sub DrawBorders(ByVal g As Graphics, ByVal cl As Cell, ByVal rect As RectangleF)
            If cl.Borders = 0 Then Return
            Using p As New Pen(cl.BorderColor)
                If (cl.Borders And 1) <> 0 Then g.DrawLine(p, rect.Left, rect.Top, rect.Left, rect.Bottom)
                If (cl.Borders And 2) <> 0 Then g.DrawLine(p, rect.Right - 1, rect.Top, rect.Right - 1, rect.Bottom)
                If (cl.Borders And 4) <> 0 Then g.DrawLine(p, rect.Left, rect.Top, rect.Right, rect.Top)
                If (cl.Borders And 8) <> 0 Then g.DrawLine(p, rect.Left, rect.Bottom - 1, rect.Right, rect.Bottom - 1)
            End Using
        End Sub

        ' One line of a header or footer: its left, centre and right parts, each with its font.
        Private Class CodedLine
            Public ReadOnly Parts(2) As String
            Public ReadOnly Fonts(2) As Font
        End Class

        Private Function ParseCoded(ByVal coded As String, ByVal page As Integer, ByVal pageCount As Integer) As List(Of CodedLine)
            Dim lines As New List(Of CodedLine) From {New CodedLine()}
            Dim fontName = "Arial", fontSize As Single = 10, bold = False, slot = 0
            Dim i = 0
            Dim readQuoted = Function() As String
                                 If i < coded.Length AndAlso coded(i) = """"c Then
                                     Dim e = coded.IndexOf(""""c, i + 1)
                                     If e < 0 Then e = coded.Length
                                     Dim s = coded.Substring(i + 1, e - i - 1)
                                     i = e + 1
                                     Return s
                                 End If
                                 Return ""
                             End Function
            Dim add = Sub(s As String)
                          Dim ln = lines(lines.Count - 1)
                          If ln.Fonts(slot) Is Nothing Then ln.Fonts(slot) = New Font(fontName, fontSize, If(bold, FontStyle.Bold, FontStyle.Regular))
                          ln.Parts(slot) &= s
                      End Sub
            While i < If(coded, "").Length
                If coded(i) = "/"c AndAlso i + 1 < coded.Length Then
                    Dim rest = coded.Substring(i + 1)
                    If rest.StartsWith("fn") Then
                        i += 3 : fontName = readQuoted()
                    ElseIf rest.StartsWith("fz") Then
                        i += 3 : Single.TryParse(readQuoted(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, fontSize)
                    ElseIf rest.StartsWith("fb") AndAlso rest.Length > 2 Then
                        bold = rest(2) = "1"c : i += 4
                    ElseIf rest.StartsWith("pc") Then
                        add(If(pageCount < 0, "", pageCount.ToString())) : i += 3
                    ElseIf rest.StartsWith("p") Then
                        add(page.ToString()) : i += 2
                    ElseIf rest.StartsWith("n") Then
                        lines.Add(New CodedLine()) : slot = 0 : i += 2
                    ElseIf rest.StartsWith("l") Then
                        slot = 0 : i += 2
                    ElseIf rest.StartsWith("c") Then
                        slot = 1 : i += 2
                    ElseIf rest.StartsWith("r") Then
                        slot = 2 : i += 2
                    ElseIf rest.StartsWith("/") Then
                        add("/") : i += 2
                    Else
                        add("/") : i += 1
                    End If
                Else
                    add(coded(i).ToString()) : i += 1
                End If
            End While
            Return lines
        End Function

        Private Function MeasureCodedText(ByVal g As Graphics, ByVal coded As String) As Single
            Dim h As Single = 0
            For Each ln In ParseCoded(coded, 1, 1)
                h += LineHeight(g, ln)
            Next
            Return h
        End Function

        Private Function LineHeight(ByVal g As Graphics, ByVal ln As CodedLine) As Single
            Dim h As Single = 0
            For Each f In ln.Fonts
                If f IsNot Nothing Then h = Math.Max(h, f.GetHeight(g))
            Next
            Return If(h = 0, Font.GetHeight(g), h)
        End Function

        Private Function DrawCodedText(ByVal g As Graphics, ByVal coded As String, ByVal area As Rectangle, ByVal y As Single,
                                       ByVal page As Integer, ByVal pageCount As Integer) As Single
            For Each ln In ParseCoded(coded, page, pageCount)
                Dim h = LineHeight(g, ln)
                For s = 0 To 2
                    If ln.Parts(s) Is Nothing Then Continue For
                    Using sf As New StringFormat()
                        sf.Alignment = If(s = 0, StringAlignment.Near, If(s = 1, StringAlignment.Center, StringAlignment.Far))
                        g.DrawString(ln.Parts(s), ln.Fonts(s), Brushes.Black, New RectangleF(area.Left, y, area.Width, h), sf)
                    End Using
                Next
                y += h
            Next
            Return y
        End Function
#End Region

#Region "Cells and the grid"
        Private Shared Function KeyOf(ByVal c As Integer, ByVal r As Integer) As Long
            Return (CLng(r) << 20) Or CLng(c)
        End Function

        Private Shared Function ColOf(ByVal k As Long) As Integer
            Return CInt(k And &HFFFFFL)
        End Function

        Private Shared Function RowOf(ByVal k As Long) As Integer
            Return CInt(k >> 20)
        End Function

        Private Function GetCell(ByVal c As Integer, ByVal r As Integer, ByVal create As Boolean) As Cell
            Dim cl As Cell = Nothing
            If cells.TryGetValue(KeyOf(c, r), cl) Then Return cl
            If Not create OrElse c < 0 OrElse r < 0 Then Return Nothing
            cl = New Cell()
            cells(KeyOf(c, r)) = cl
            Return cl
        End Function

        ''' <summary>The value as the control's cells hold it: text. A value object (such as a database
        ''' field) gives its Value.</summary>
        Private Shared Function ToText(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            If TypeOf value Is IConvertible Then Return CStr(value)
            Dim p = value.GetType().GetProperty("Value")
            If p IsNot Nothing Then Return ToText(p.GetValue(value, Nothing))
            Return value.ToString()
        End Function

        Private Function SelectedCols(ByVal withHeader As Boolean) As IEnumerable(Of Integer)
            Return Range(m_Col, If(BlockMode, m_Col2, m_Col), m_MaxCols, withHeader)
        End Function

        Private Function SelectedRows(ByVal withHeader As Boolean) As IEnumerable(Of Integer)
            Return Range(m_Row, If(BlockMode, m_Row2, m_Row), m_MaxRows, withHeader)
        End Function

        Private Shared Function Range(ByVal a As Integer, ByVal b As Integer, ByVal max As Integer, ByVal withHeader As Boolean) As IEnumerable(Of Integer)
            If a = -1 OrElse b = -1 Then Return Enumerable.Range(1, Math.Max(0, max))
            Dim lo = Math.Max(If(withHeader, 0, 1), Math.Min(a, b)), hi = Math.Min(max, Math.Max(a, b))
            If hi < lo Then Return Enumerable.Empty(Of Integer)()
            Return Enumerable.Range(lo, hi - lo + 1)
        End Function

        Private Function InSelection(ByVal c As Integer, ByVal r As Integer) As Boolean
            Return SelectedCols(True).Contains(c) AndAlso SelectedRows(True).Contains(r)
        End Function

        Private Sub ForSelection(ByVal act As Action(Of Cell))
            For Each r In SelectedRows(True).ToList()
                For Each c In SelectedCols(True).ToList()
                    act(GetCell(c, r, True))
                Next
            Next
            grid.Invalidate()
        End Sub

        Private Function CellFont(ByVal cl As Cell) As Font
            If cl Is Nothing OrElse (cl.FontName Is Nothing AndAlso cl.FontSize = 0 AndAlso cl.FontBold < 0) Then Return Font
            Dim name = If(cl.FontName, Font.Name)
            Dim size = If(cl.FontSize > 0, cl.FontSize, Font.SizeInPoints)
            Dim style = If(cl.FontBold = 1, FontStyle.Bold, If(cl.FontBold = 0, FontStyle.Regular, Font.Style))
            Return New Font(name, size, style, GraphicsUnit.Point)
        End Function

        Private Shared Function AlignmentOf(ByVal cl As Cell) As StringAlignment
            Select Case cl.HAlign
                Case FPSpread.TypeHAlignConstants.TypeHAlignRight : Return StringAlignment.Far
                Case FPSpread.TypeHAlignConstants.TypeHAlignCenter : Return StringAlignment.Center
                Case Else : Return StringAlignment.Near
            End Select
        End Function

        Private charWidthCache As Single

        Private Function CharWidth() As Single
            If charWidthCache = 0 Then charWidthCache = Math.Max(1, TextRenderer.MeasureText("0000000000", Font).Width / 10.0F)
            Return charWidthCache
        End Function

        Private Function CharsToPixels(ByVal chars As Double) As Integer
            Return Math.Max(2, CInt(chars * CharWidth()) + 5)
        End Function

        Private Shared Function ColumnLetters(ByVal c As Integer) As String
            Dim s = ""
            While c > 0
                c -= 1
                s = ChrW(AscW("A"c) + c Mod 26) & s
                c \= 26
            End While
            Return s
        End Function

        ' Brings the grid in line with the sheet: its size, hidden and frozen rows and columns, widths.
        Private Shadows Sub Layout()
            If initializing Then Return
            grid.SuspendLayout()
            If grid.ColumnCount <> m_MaxCols Then
                If grid.ColumnCount > m_MaxCols Then
                    grid.ColumnCount = m_MaxCols
                Else
                    Dim newCols As New List(Of DataGridViewColumn)
                    For c = grid.ColumnCount + 1 To m_MaxCols
                        newCols.Add(New DataGridViewTextBoxColumn() With {.HeaderText = If(colHeaders.ContainsKey(c), colHeaders(c), ColumnLetters(c)), .SortMode = DataGridViewColumnSortMode.NotSortable, .Width = CharsToPixels(ColWidth(c))})
                    Next
                    grid.Columns.AddRange(newCols.ToArray())
                End If
            End If
            If grid.RowCount <> m_MaxRows Then grid.RowCount = m_MaxRows
            For c = 1 To grid.ColumnCount
                Dim col = grid.Columns(c - 1)
                col.Visible = Not hiddenCols.Contains(c)
                col.Frozen = c <= m_ColsFrozen
            Next
            For r = 1 To Math.Min(grid.RowCount, Math.Max(m_RowsFrozen, If(hiddenRows.Count = 0, 0, hiddenRows.Max())) + 1)
                If r > grid.RowCount Then Exit For
                Dim frozen = r <= m_RowsFrozen, visible = Not hiddenRows.Contains(r)
                If grid.Rows(r - 1).Frozen <> frozen Then grid.Rows(r - 1).Frozen = frozen
                If grid.Rows(r - 1).Visible <> visible Then grid.Rows(r - 1).Visible = visible
            Next
            grid.RowHeadersVisible = Not hiddenCols.Contains(0)
            ' Hidden column headers are a 4-pixel strip: with none, Mono's grid draws the text of the first
            ' row in a larger font outside the row.
            Dim showHeaders = m_ColHeadersShow AndAlso Not hiddenRows.Contains(0)
            grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            grid.ColumnHeadersHeight = If(showHeaders, 23, 4)
            grid.ResumeLayout()
        End Sub

        Private Sub Grid_CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs)
            Dim cl = GetCell(e.ColumnIndex + 1, e.RowIndex + 1, False)
            e.Value = If(cl Is Nothing, "", cl.Text)
        End Sub

        Private Sub Grid_CellValuePushed(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs)
            GetCell(e.ColumnIndex + 1, e.RowIndex + 1, True).Text = ToText(e.Value)
        End Sub

        Private Sub Grid_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            Dim cl = GetCell(e.ColumnIndex + 1, e.RowIndex + 1, False)
            If cl Is Nothing Then Return
            If Not cl.BackColor.IsEmpty Then e.CellStyle.BackColor = cl.BackColor
            If cl.FontName IsNot Nothing OrElse cl.FontSize > 0 OrElse cl.FontBold >= 0 Then e.CellStyle.Font = CellFont(cl)
            Select Case AlignmentOf(cl)
                Case StringAlignment.Far : e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case StringAlignment.Center : e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End Select
            e.CellStyle.WrapMode = DataGridViewTriState.False
        End Sub

        Private Sub Grid_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            Dim cl = GetCell(e.ColumnIndex + 1, e.RowIndex + 1, False)
            ' With AllowCellOverflow, a left-aligned text runs on over the empty cells to its right.
            Dim source As Cell = Nothing, sourceLeft As Integer = e.CellBounds.Left
            If AllowCellOverflow AndAlso grid.CurrentCell IsNot grid(e.ColumnIndex, e.RowIndex) Then
                If cl IsNot Nothing AndAlso cl.Text <> "" Then
                    source = cl
                Else
                    For c = e.ColumnIndex - 1 To 0 Step -1
                        If Not grid.Columns(c).Visible Then Continue For
                        sourceLeft -= grid.Columns(c).Width
                        Dim left = GetCell(c + 1, e.RowIndex + 1, False)
                        If left IsNot Nothing AndAlso left.Text <> "" Then
                            source = left
                            Exit For
                        End If
                    Next
                End If
                If source IsNot Nothing AndAlso (AlignmentOf(source) <> StringAlignment.Near OrElse
                        sourceLeft + TextRenderer.MeasureText(source.Text, CellFont(source)).Width <= e.CellBounds.Left + If(source Is cl, e.CellBounds.Width, 0)) Then
                    source = Nothing
                End If
            End If
            If source Is Nothing AndAlso (cl Is Nothing OrElse cl.Borders = 0) Then Return
            If source Is Nothing Then
                e.Paint(e.ClipBounds, DataGridViewPaintParts.All)
            Else
                e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border)
                Dim state = e.Graphics.Save()
                e.Graphics.SetClip(e.CellBounds)
                TextRenderer.DrawText(e.Graphics, source.Text, CellFont(source),
                                      New Rectangle(sourceLeft + 2, e.CellBounds.Top, 4000, e.CellBounds.Height), Color.Black,
                                      TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine)
                e.Graphics.Restore(state)
            End If
            If cl IsNot Nothing Then DrawBorders(e.Graphics, cl, e.CellBounds)
            e.Handled = True
        End Sub

        Private Sub Grid_RowPostPaint(ByVal sender As Object, ByVal e As DataGridViewRowPostPaintEventArgs)
            If Not grid.RowHeadersVisible Then Return
            TextRenderer.DrawText(e.Graphics, If(rowHeaders.ContainsKey(e.RowIndex + 1), rowHeaders(e.RowIndex + 1), (e.RowIndex + 1).ToString()), grid.Font,
                                  New Rectangle(e.RowBounds.Left, e.RowBounds.Top, grid.RowHeadersWidth - 4, e.RowBounds.Height),
                                  grid.RowHeadersDefaultCellStyle.ForeColor, TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
        End Sub

        Private Sub Grid_CellBeginEdit(ByVal sender As Object, ByVal e As DataGridViewCellCancelEventArgs)
            Dim cl = GetCell(e.ColumnIndex + 1, e.RowIndex + 1, False)
            If cl Is Nothing Then Return
            If (Protect AndAlso cl.Locked) OrElse cl.CellType = FPSpread.CellTypeConstants.CellTypeStaticText Then e.Cancel = True
        End Sub

        Private Sub Grid_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs)
            Dim tb = TryCast(e.Control, TextBox)
            Dim cl = GetCell(grid.CurrentCell.ColumnIndex + 1, grid.CurrentCell.RowIndex + 1, False)
            If tb IsNot Nothing Then tb.MaxLength = If(cl Is Nothing, 60, cl.MaxEditLen)
        End Sub

        Private Sub Grid_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            If e.ColumnIndex < 0 OrElse e.RowIndex < 0 Then Return
            RaiseEvent ClickEvent(Me, New _DSpreadEvents_ClickEvent(e.ColumnIndex + 1, e.RowIndex + 1))
        End Sub

        Private Sub Grid_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs)
            RaiseEvent ClickEvent(Me, New _DSpreadEvents_ClickEvent(e.ColumnIndex + 1, 0))
        End Sub
#End Region

    End Class

End Namespace
