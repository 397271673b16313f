' Stand-in for the ActiveLink ActiveX control (AxMBActiveLink.AxActiveLink): a link-like choice field.
' A focusable control that shows its Caption (ActiveCaption and ActiveBackColor while the mouse is
' over it), greys out and raises no ClickEvent while CtlEnabled is False, and raises ClickEvent on a
' click and MouseLeaveEvent when the mouse leaves it, besides the usual Control events.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Public Class AxActiveLink
    Inherits Control

    Public Event ClickEvent As EventHandler
    Public Event MouseLeaveEvent As EventHandler

    Private m_Caption As String = ""
    Private m_ActiveCaption As String = ""
    Private m_CtlEnabled As Boolean = True
    Private m_CtlBackColor As Color = SystemColors.Control
    Private m_ActiveBackColor As Color = SystemColors.Control
    Private m_Hot As Boolean

    Public Sub New()
        SetStyle(ControlStyles.Selectable Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        TabStop = True
        Cursor = Cursors.Hand
        ForeColor = Color.Blue
        Size = New Size(69, 17)
    End Sub

    <DefaultValue("")>
    Public Property Caption As String
        Get
            Return m_Caption
        End Get
        Set(value As String)
            m_Caption = If(value, "")
            Invalidate()
        End Set
    End Property

    <DefaultValue("")>
    Public Property ActiveCaption As String
        Get
            Return m_ActiveCaption
        End Get
        Set(value As String)
            m_ActiveCaption = If(value, "")
            Invalidate()
        End Set
    End Property

    <DefaultValue(True)>
    Public Property CtlEnabled As Boolean
        Get
            Return m_CtlEnabled
        End Get
        Set(value As Boolean)
            m_CtlEnabled = value
            Cursor = If(value, Cursors.Hand, Cursors.Default)
            Invalidate()
        End Set
    End Property

    Public Property CtlBackColor As Color
        Get
            Return m_CtlBackColor
        End Get
        Set(value As Color)
            m_CtlBackColor = value
            Invalidate()
        End Set
    End Property

    Public Property ActiveBackColor As Color
        Get
            Return m_ActiveBackColor
        End Get
        Set(value As Color)
            m_ActiveBackColor = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        If m_CtlEnabled Then m_Hot = True : Invalidate()
    End Sub

    ' Like the control's own hover tracking, MouseLeaveEvent comes a moment after the pointer has left
    ' (checked every 50 ms), so the window it moved into, such as the form's choice list, has seen it
    ' first; not while the pointer is back over the link.
    Private WithEvents LeaveTimer As New Timer With {.Interval = 50}

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        m_Hot = False
        Invalidate()
        LeaveTimer.Start()
    End Sub

    Private Sub LeaveTimer_Tick(sender As Object, e As EventArgs) Handles LeaveTimer.Tick
        If Not IsDisposed AndAlso ClientRectangle.Contains(PointToClient(MousePosition)) Then Return
        LeaveTimer.Stop()
        If Not IsDisposed Then RaiseEvent MouseLeaveEvent(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' The form's handlers pump messages (DoEvents) while the press moves the focus, so the release
        ' can come before this: then the mouse is not held for the link.
        If MouseButtons = MouseButtons.None Then Capture = False
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        If m_CtlEnabled Then RaiseEvent ClickEvent(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim hot As Boolean = m_Hot AndAlso m_CtlEnabled
        Using b As New SolidBrush(If(hot, m_ActiveBackColor, m_CtlBackColor))
            e.Graphics.FillRectangle(b, ClientRectangle)
        End Using
        Dim txt As String = If(hot AndAlso m_ActiveCaption <> "", m_ActiveCaption, m_Caption)
        Dim style As FontStyle = If(m_CtlEnabled, FontStyle.Underline, FontStyle.Regular)
        Using f As New Font(Font, style)
            TextRenderer.DrawText(e.Graphics, txt, f, ClientRectangle,
                                  If(m_CtlEnabled, ForeColor, SystemColors.GrayText),
                                  TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        End Using
        If Focused AndAlso ShowFocusCues Then ControlPaint.DrawFocusRectangle(e.Graphics, ClientRectangle)
    End Sub

End Class
