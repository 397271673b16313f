' Runs a small setup dialog where the user picks one of five journal-system buttons and a client
' or server mode, then hands that mode to the matching configure routine. The chosen system is
' never stored in a field: each system button's click handler makes its own font bold and the
' other four regular, and Button1 later finds the choice by checking which button is bold. Option2
' decides the mode, and its Checked value goes as a Boolean to the ConfigureXX routine. Caption
' and Header come from StartUp, so that module must be set before the form loads.
Imports Setup.StartUp
Public Class SetupMenu
    ''' <summary>
    ''' Centres the form and applies the caption and header from StartUp, then sets the default mode
    ''' before the user can act.
    ''' </summary>
    Private Sub SetupMenu_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Application.EnableVisualStyles()
        Application.DoEvents()

        Me.CenterToScreen()
        ' The unqualified Caption resolves through the Imports of StartUp, so it is the same value
        ' tested below; with an empty caption the designer's title and Label1 text stay unchanged.
        If Caption <> "" Then
            Me.Text = Caption
            Label1.Text = StartUp.Header
        End If

        'Hvis praksisprofil, så stopp
        If StartUp.Caption.ToLower.Contains("praksisprofil") Then
            Option1.Visible = False
            Option2.Visible = False
        End If

        ' Option1 is the default, so Option2.Checked stays False and client mode applies unless
        ' the user picks Option2.
        Option1.Checked = True

    End Sub

    ''' <summary>
    ''' Continues setup with the selected system, or keeps the form open if no system button has
    ''' been chosen.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim s As String = "Client"
        If Option2.Checked = True Then s = "Server"

        Dim OK As Boolean = True

        ' The ElseIf order decides which routine runs if more than one button were bold. The click
        ' handlers below keep exactly one bold, so normally only one branch matches. Note that
        ' btnWM leads to ConfigureW2.
        If btnWM.Font.Bold Then
            ConfigureW2(Option2.Checked)
        ElseIf btnID.Font.Bold Then
            ConfigureID(Option2.Checked)
        ElseIf btnPV.Font.Bold Then
            ConfigurePV(Option2.Checked)
        ElseIf btnSX.Font.Bold Then
            ConfigureSX(Option2.Checked)
        ElseIf btnW3.Font.Bold Then
            ConfigureW3(Option2.Checked)
        Else
            ' No button is bold, so nothing has been chosen. The user is told to choose a journal
            ' system first, and OK = False keeps the dialog open for another try.
            MsgBox("Du må velge journalsystem før du fortsetter", MsgBoxStyle.Information)
            OK = False
        End If
        ' The form closes only after a configure routine has returned.
        If OK Then Me.Close()

    End Sub

    ''' <summary>
    ''' Each system button handler follows the same pattern: rebuild every button's font with the
    ''' same family and size, making only the clicked one bold. This bold state is the selection
    ''' that Button1 reads.
    ''' </summary>
    Private Sub btnID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnID.Click
        With Me.btnID
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
            Me.btnID.Font = f
        End With

        With Me.btnW3
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnW3.Font = f
        End With

        With Me.btnSX
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnSX.Font = f
        End With

        With Me.btnWM
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnWM.Font = f
        End With
        With Me.btnPV
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnPV.Font = f
        End With
        With Me.Label2
            ' Shows "<button text> er valgt" and then "Trykk på Fortsett" on separate lines, in
            ' bold, so the current choice is visible.
            Me.Label2.Text = vbCrLf & btnID.Text & " er valgt" & vbCrLf & vbCrLf & "Trykk på Fortsett"
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
            Me.Label2.Font = f
        End With
        ' Moves focus to Button1 so pressing Enter continues at once.
        Button1.Focus()

    End Sub

    ''' <summary>
    ''' Same pattern as btnID_Click, with btnW3 as the bold selection.
    ''' </summary>
    Private Sub btnW3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnW3.Click
        With Me.btnID
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnID.Font = f
        End With

        With Me.btnW3
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
            Me.btnW3.Font = f
        End With

        With Me.btnSX
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnSX.Font = f
        End With

        With Me.btnWM
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnWM.Font = f
        End With
        With Me.btnPV
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnPV.Font = f
        End With
        With Me.Label2
            Me.Label2.Text = vbCrLf & btnW3.Text & " er valgt" & vbCrLf & vbCrLf & "Trykk på Fortsett"
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
            Me.Label2.Font = f
        End With
        Button1.Focus()

    End Sub

    ''' <summary>
    ''' Same pattern as btnID_Click, with btnSX as the bold selection.
    ''' </summary>
    Private Sub btnSX_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSX.Click
        With Me.btnID
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnID.Font = f
        End With

        With Me.btnW3
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnW3.Font = f
        End With

        With Me.btnSX
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
            Me.btnSX.Font = f
        End With

        With Me.btnWM
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnWM.Font = f
        End With
        With Me.btnPV
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnPV.Font = f
        End With
        With Me.Label2
            Me.Label2.Text = vbCrLf & btnSX.Text & " er valgt" & vbCrLf & vbCrLf & "Trykk på Fortsett"
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
            Me.Label2.Font = f
        End With
        Button1.Focus()

    End Sub

    ''' <summary>
    ''' Same pattern as btnID_Click, with btnWM as the bold selection, which Button1 maps to
    ''' ConfigureW2.
    ''' </summary>
    Private Sub btnWM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWM.Click
        With Me.btnID
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnID.Font = f
        End With

        With Me.btnW3
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnW3.Font = f
        End With

        With Me.btnSX
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnSX.Font = f
        End With

        With Me.btnWM
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
            Me.btnWM.Font = f
        End With
        With Me.btnPV
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnPV.Font = f
        End With
        With Me.Label2
            Me.Label2.Text = vbCrLf & btnWM.Text & " er valgt" & vbCrLf & vbCrLf & "Trykk på Fortsett"
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
            Me.Label2.Font = f
        End With
        Button1.Focus()

    End Sub

    ''' <summary>
    ''' Same pattern as btnID_Click, with btnPV as the bold selection.
    ''' </summary>
    Private Sub btnPV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPV.Click
        With Me.btnID
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnID.Font = f
        End With

        With Me.btnW3
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnW3.Font = f
        End With

        With Me.btnSX
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnSX.Font = f
        End With

        With Me.btnWM
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Regular)
            Me.btnWM.Font = f
        End With
        With Me.btnPV
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
            Me.btnPV.Font = f
        End With
        With Me.Label2
            Me.Label2.Text = vbCrLf & btnPV.Text & " er valgt" & vbCrLf & vbCrLf & "Trykk på Fortsett"
            Dim f As System.Drawing.Font = New System.Drawing.Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
            Me.Label2.Font = f
        End With
        Button1.Focus()
    End Sub

    ''' <summary>
    ''' Warns the user when server mode is chosen, because that choice changes the flag every
    ''' configure routine receives.
    ''' </summary>
    Private Sub Option2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Option2.CheckedChanged
        ' sender is typed as Object, so Checked is resolved late-bound at run time. The event
        ' fires both when Option2 becomes checked and when it is cleared, and the warning that
        ' server mode is not for an ordinary workstation appears only on the first case.
        If sender.Checked Then
            MsgBox("Du angir nå installasjon på server. Dette alternativet skal ikke brukes" & vbCrLf & "når du setter opp VALNEVIK-programmene på en vanlig arbeidsstasjon.", MsgBoxStyle.Information, "VALNEVIK installasjon")
        End If

    End Sub

    ''' <summary>
    ''' End stops the whole process at once instead of just closing this form, so no configure
    ''' routine runs and the setup sequence ends here.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        End
    End Sub

End Class
