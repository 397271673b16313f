Imports System.IO
Imports System.Reflection

''' <summary>
''' Answers the message boxes a program shows while a test runs: each box's text is kept in Messages (as
''' "title: text" with WithTitles, and added to LogFile as it comes, since a child process may end at any time)
''' and the box is answered with the next button text queued in Buttons, else closed with Answer. With
''' allDialogs, every other modal dialog is answered the same way and kept by its type name; OnDialog instead
''' gets each other modal dialog once. Linked into the Visual Basic test projects, whose sandboxes build on it.
''' </summary>
Public Class MessageBoxes
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.Cancel
    Public ReadOnly Buttons As New Queue(Of String)
    Public OnDialog As Action(Of Form)
    Public LogFile As String
    Public WithTitles As Boolean
    Private ReadOnly m_AllDialogs As Boolean
    Private ReadOnly m_Dialogs As New HashSet(Of Form)
    Private WithEvents m_Timer As New Timer With {.Interval = 50}

    Public Sub New(Optional ByVal allDialogs As Boolean = False)
        m_AllDialogs = allDialogs
        m_Timer.Start()
    End Sub

    Private Sub m_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Visible Then Continue For
            If f.GetType().Name = "MessageBoxForm" Then
                Dim text As String = CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                Messages.Add(If(WithTitles, f.Text & ": " & text, text))
                If LogFile IsNot Nothing Then File.AppendAllLines(LogFile, {text.Replace(vbCr, "").Replace(vbLf, " ")})
                Dim want As String = If(Buttons.Count > 0, Buttons.Dequeue(), "")
                Dim button As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) String.Equals(b.Text.Replace("&", ""), want, StringComparison.OrdinalIgnoreCase))
                If button IsNot Nothing Then
                    button.PerformClick()
                    Continue For
                End If
            ElseIf OnDialog IsNot Nothing AndAlso f.Modal Then
                ' Answered after this tick, so that what the answer opens in turn is answered too.
                If m_Dialogs.Add(f) Then f.BeginInvoke(OnDialog, f)
                Continue For
            ElseIf m_AllDialogs AndAlso f.Modal Then
                Messages.Add(f.GetType().Name)
            Else
                Continue For
            End If
            f.DialogResult = Answer
            f.Close()
        Next
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        m_Timer.Stop()
    End Sub
End Class
