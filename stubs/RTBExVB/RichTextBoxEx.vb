' Stand-in for RTBExVB.RichTextBoxEx: a RichTextBox that prints itself page by page.
' FormatRange lays the text from charFrom to charTo out in the page's margin bounds (word-wrapped,
' in the box's font) and draws as much as fits onto the printer's graphics; it returns the first
' character that did not fit, so the caller prints the next page from there. The Windows original
' formats through the rich edit control's own renderer; here the text is drawn with GDI+.
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

Public Class RichTextBoxEx
    Inherits RichTextBox

    Private m_Format As StringFormat

    Public Function FormatRange(ByVal measureOnly As Boolean, ByVal e As PrintPageEventArgs,
                                ByVal charFrom As Integer, ByVal charTo As Integer) As Integer
        Dim txt As String = Text
        If charTo > txt.Length Then charTo = txt.Length
        If charFrom >= charTo Then Return charTo
        If m_Format Is Nothing Then
            m_Format = New StringFormat(StringFormat.GenericTypographic)
            m_Format.FormatFlags = StringFormatFlags.LineLimit
            m_Format.Trimming = StringTrimming.Word
        End If
        ' Laid out in points, the margin bounds (hundredths of an inch) turned into points: Mono's
        ' printer graphics lays out and draws text in points whatever the page unit.
        Dim g As Graphics = e.Graphics
        Dim unit As GraphicsUnit = g.PageUnit
        g.PageUnit = GraphicsUnit.Point
        Dim m As Rectangle = e.MarginBounds
        Dim area As New RectangleF(m.X * 0.72F, m.Y * 0.72F, m.Width * 0.72F, m.Height * 0.72F)
        Dim part As String = txt.Substring(charFrom, charTo - charFrom)
        Dim fitted, lines As Integer
        g.MeasureString(part, Font, area.Size, m_Format, fitted, lines)
        If fitted <= 0 Then fitted = part.Length
        If Not measureOnly Then
            Using b As New SolidBrush(ForeColor)
                g.DrawString(part.Substring(0, fitted), Font, b, area, m_Format)
            End Using
        End If
        g.PageUnit = unit
        Return charFrom + fitted
    End Function

    Public Sub FormatRangeDone()
        If m_Format IsNot Nothing Then
            m_Format.Dispose()
            m_Format = Nothing
        End If
    End Sub

End Class
