Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports FPSpread

Partial Friend Class PeldevioDiab
    Inherits System.Windows.Forms.Form

    '----------------------------------
    'Spread

    Private Sub SetGridBMI()
        '----------------------------------------------
        'Regner ut BMI - Kroppsmasseindex
        'Bruker høyde, vekt eller vekt som pasientene
        'hadde ved fødsel
        'Resultatene settes i Spread
        '26.04.2001
        '----------------------------------------------
        Dim i As Short
        Dim dblKMI As Single
        Dim dblHoyde As Double = 0
        Dim strKMI As String

        'Henter høyden så en kan beregne BMI
        If txtHoyde.Text.Trim.Length > 0 Then
            If IsNumeric(txtHoyde.Text.Trim) Then
                dblHoyde = CDbl(txtHoyde.Text.Trim)
            End If
        End If

        'Beregner BMI for hele Spread
        If dblHoyde > 0 Then
            ' With no positive height, neither the grid nor the text box is changed, and the
            ' divisor is never zero.
            With AxvaSpread1
                For i = 0 To 14
                    dblKMI = 0
                    If Not IsDBNull(arrVekt(i)) Then
                        If IsNumeric(arrVekt(i)) Then
                            ' Height is taken as centimetres and divided by 100 to get metres, so
                            ' BMI = kg / m². For example, 80 kg at 180 cm gives 80 / 3.24 = 24.7.
                            dblKMI = CDbl(arrVekt(i)) / (dblHoyde / 100 * (dblHoyde / 100))
                            ' Array index i goes to grid row i + 1, column 7. Rows whose weight is
                            ' not numeric keep their previous text.
                            .SetText(i + 1, 7, Format(dblKMI, "##0.0"))
                        End If
                    End If
                Next i
            End With
        End If

        'Kroppsmasseindex fra oppgitt vekt - sattes i forbindelse med at grensnitt ble laget på nytt
        If dblHoyde > 0 Then
            ' The box is cleared first so a blank or non-numeric weight leaves it empty rather
            ' than showing an old value.
            txtKMI.Text = ""
            strKMI = txtVekt.Text.Trim
            If strKMI <> "" Then
                If IsNumeric(strKMI) Then
                    dblKMI = CDbl(strKMI) / (dblHoyde / 100 * (dblHoyde / 100))
                    txtKMI.Text = Format(dblKMI, "##0.0")
                End If
            End If
        End If

    End Sub

    Private Sub SetSpread()
        'Spread settes opp 
        '----------------------------------------------------
        'OBS!!
        'Tallet på kolonner og rader blir satt her!
        '---------------------------------------------------
        Dim i As Short = 0

        'Setter Spread til ark
        Ark = AxvaSpread1

        With Ark

            ' The block below repeats these 10 rows and 16 columns, so change both together.
            .MaxRows = 10
            .MaxCols = 16

            For i = 0 To 15
            Next

            For i = 0 To 10
            Next

            'Setter Bakgrunnsfarge - Skygge
            .ShadowColor = System.Drawing.ColorTranslator.FromOle(dblBackColor)

            .GridColor = System.Drawing.ColorTranslator.FromOle(11184810)

            'Setter markert øvre celle og føste celle til bein til Fikset grid
            .Col = 1
            .Col2 = 16
            .Row = 1
            .Row2 = 10
            ' BlockMode 1 applies alignment and cell type to the whole block of columns 1–16 and
            ' rows 1–10. Setting it back to 0 returns to single-cell addressing.
            .BlockMode = 1
            .TypeHAlign = TypeHAlignConstants.TypeHAlignRight
            .CellType = CellTypeConstants.CellTypeStaticText
            .BlockMode = 0

        End With
    End Sub
End Class
