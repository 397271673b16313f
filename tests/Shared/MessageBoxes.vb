Imports System.Reflection

''' <summary>
''' Answers the message boxes a program shows while a test runs: each box's text is kept in Messages
''' and the box is closed with Answer. With allDialogs, every other modal dialog is answered the same
''' way and kept by its type name. Linked into the Visual Basic test projects, whose sandboxes build on it.
''' </summary>
Public Class MessageBoxes
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.Cancel
    Private ReadOnly m_AllDialogs As Boolean
    Private WithEvents m_Timer As New Timer With {.Interval = 50}

    Public Sub New(Optional ByVal allDialogs As Boolean = False)
        m_AllDialogs = allDialogs
        m_Timer.Start()
    End Sub

    Private Sub m_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Visible Then Continue For
            If f.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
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
