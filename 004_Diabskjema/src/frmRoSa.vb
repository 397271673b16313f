''' <summary>
''' Collects the RoSa answers for a diabetes check and moves prepared values into the main
''' PeldevioDiab form. On load, the setup runs only while blnRosaModus is False. It fills the combo
''' lists, tries to add the RoSa columns to tblPeldevioDiab and restores earlier answers from xML0
''' entries 64–72. Button1 then copies arRoSa2014 into PeldevioDiab fields and calls its
''' SjekkInnhold. The state it shares through globals is blnRosaModus, arRoSa2014, xML0,
''' AapentSkjemaID_RoSa and PeldevioDiab.DefInstance.
''' </summary>
Public Class frmRoSa
    Private Sub frmRoSa_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.CenterToParent()
        Me.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
        ' Button1 sets blnRosaModus to True, so a later load skips this block. The combo items are
        ' therefore not added a second time, and the schema changes and xML0 restore are not
        ' repeated.
        If blnRosaModus = False Then
            ' Runs before any list is filled or any xML0 value is read.
            OppstartDiab_RoSa()
            ' ComboBox0 offers only "ja" and "nei". ComboBox1, 2 and 4–7 also offer "vet ikke".
            ComboBox0.Items.Add("ja")
            ComboBox0.Items.Add("nei")

            ComboBox1.Items.Add("ja")
            ComboBox1.Items.Add("nei")
            ComboBox1.Items.Add("vet ikke")

            ComboBox2.Items.Add("ja")
            ComboBox2.Items.Add("nei")
            ComboBox2.Items.Add("vet ikke")

            ComboBox3.Items.Add("død")
            ComboBox3.Items.Add("flyttet")
            ComboBox3.Items.Add("sykehjem")
            ComboBox3.Items.Add("nylig diagnose")
            ComboBox3.Items.Add("ny pasient")
            ComboBox3.Items.Add("hovedoppfølging sykehus/praktiserende spesialist")
            ComboBox3.Items.Add("innkalt men ikke møtt")
            ComboBox3.Items.Add("vet ikke")

            ComboBox4.Items.Add("ja")
            ComboBox4.Items.Add("nei")
            ComboBox4.Items.Add("vet ikke")

            ComboBox5.Items.Add("ja")
            ComboBox5.Items.Add("nei")
            ComboBox5.Items.Add("vet ikke")

            ComboBox6.Items.Add("ja")
            ComboBox6.Items.Add("nei")
            ComboBox6.Items.Add("vet ikke")

            ComboBox7.Items.Add("ja")
            ComboBox7.Items.Add("nei")
            ComboBox7.Items.Add("vet ikke")

            ' Each ALTER TABLE runs in its own Try with an empty Catch. A failing statement, such
            ' as adding a column that already exists, is ignored and does not stop the ones after
            ' it. Finally closes the database after every attempt, so each block opens its own
            ' connection.
            Try
                AApneDB()
                SQLsetn = "ALTER TABLE tblPeldevioDiab " & _
                    "ADD NDV_HENV_ENDO Text(10), NDV_HENV_OYE Text(10), NDV_MANGEL_AARSAK Text(60), NDV_KOMMENTAR Text(250);"
                dbNOKL2skj.Execute(SQLsetn)
            Catch ex As Exception
            Finally
                LukkDB()
            End Try

            Try
                AApneDB()
                SQLsetn = "ALTER TABLE tblPeldevioDiab " & _
                     "ADD EPI_ENDO Text(10), EPI_OYE Text(10);"
                dbNOKL2skj.Execute(SQLsetn)
            Catch ex As Exception
            Finally
                LukkDB()
            End Try

            Try
                AApneDB()
                SQLsetn = "ALTER TABLE tblPeldevioDiab " & _
                     "ADD SKJEMA_BRUKT Text(10);"
                dbNOKL2skj.Execute(SQLsetn)
            Catch ex As Exception
            Finally
                LukkDB()
            End Try

            Try
                AApneDB()
                SQLsetn = "ALTER TABLE tblPeldevioDiab " & _
                 "ADD NDV_HENV_INDR Text(10);"
                dbNOKL2skj.Execute(SQLsetn)
            Catch ex As Exception
            Finally
                LukkDB()
            End Try

            Try
                AApneDB()
                SQLsetn = "ALTER TABLE tblPeldevioDiab " & _
                     "ADD EPI_INDR Text(10);"
                dbNOKL2skj.Execute(SQLsetn)
            Catch ex As Exception
            Finally
                LukkDB()
            End Try

            ' xML0 entries 64–72 map to the controls in this order. Entry 70 goes to ComboBox0,
            ' out of sequence with the rest.
            ComboBox1.SelectedText = xML0(64)
            ComboBox2.SelectedText = xML0(65)
            ComboBox3.SelectedText = xML0(66)
            TextBox1.Text = xML0(67)
            ComboBox4.SelectedText = xML0(68)
            ComboBox5.SelectedText = xML0(69)
            ComboBox0.SelectedText = xML0(70)
            ComboBox6.SelectedText = xML0(71)
            ComboBox7.SelectedText = xML0(72)


            ' Shows the RoSa label and hides the history combo on the main form while RoSa mode is
            ' active.
            PeldevioDiab.DefInstance.lblRoSa.Visible = True
            PeldevioDiab.DefInstance.cmbHistorikk.Visible = False
            PeldevioDiab.DefInstance.lblRoSa.Visible = True
        End If
        ' Runs on every load, including loads that skip the setup above.
        SjekkSkjema()
    End Sub
    ''' <summary>
    ''' blnRosaModus is set first, so only the first click copies values into PeldevioDiab. Later clicks
    ''' only show the message and hide the form.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If blnRosaModus = False Then
            blnRosaModus = True
            ' The array is copied only when AapentSkjemaID_RoSa is 0. Otherwise the first click
            ' only runs SjekkInnhold.
            If AapentSkjemaID_RoSa = 0 Then
                Dim i As Integer
                i = 0
                'tur fra fil til skjema:
                If Not arRoSa2014(i) = Nothing Then
                    Dim BT() As String = arRoSa2014(i).Split("#")
                    PeldevioDiab.DefInstance.txtBT.Text = BT(0)
                    If BT.Length > 1 Then PeldevioDiab.DefInstance.tlblBTdato.Text = BT(1)
                Else
                    PeldevioDiab.DefInstance.txtBT.Text = arRoSa2014(i)
                End If
                i += 1
                If Not arRoSa2014(i) = Nothing Then
                    Dim Vekt() = arRoSa2014(i).Split("#")
                    PeldevioDiab.DefInstance.txtVekt.Text = Vekt(0)
                    If Vekt.Length > 1 Then PeldevioDiab.DefInstance.tlblVektDato.Text = Vekt(1)
                Else
                    PeldevioDiab.DefInstance.txtVekt.Text = arRoSa2014(i)
                End If
                i += 1
                If Not arRoSa2014(i) = Nothing Then
                    ' The KMI entry is split, but only the part before # is used. It has no date
                    ' label.
                    Dim KMI() = arRoSa2014(i).Split("#")
                    PeldevioDiab.DefInstance.txtKMI.Text = KMI(0)
                Else
                    PeldevioDiab.DefInstance.txtKMI.Text = arRoSa2014(i)
                End If
                i += 1
                ' Entry 3 is copied as it stands: no split and no placeholder.
                PeldevioDiab.DefInstance.txtMidje.Text = arRoSa2014(i)
                i += 1
                ' Entries 4–11 get the same handling. An empty value becomes "?" in both the
                ' caption and arRoSa2014 itself, so the array stays changed afterwards. The array
                ' must hold at least 12 entries, indices 0–11.
                If arRoSa2014(i) = "" Then arRoSa2014(i) = "?"
                PeldevioDiab.DefInstance.lblFotpuls.Caption = arRoSa2014(i)
                i += 1
                If arRoSa2014(i) = "" Then arRoSa2014(i) = "?"
                PeldevioDiab.DefInstance.lblVibra.Caption = arRoSa2014(i)
                i += 1
                If arRoSa2014(i) = "" Then arRoSa2014(i) = "?"
                PeldevioDiab.DefInstance.lblEgenktr.Caption = arRoSa2014(i)
                i += 1
                If arRoSa2014(i) = "" Then arRoSa2014(i) = "?"
                PeldevioDiab.DefInstance.lblRoyk.Caption = arRoSa2014(i)
                i += 1
                If arRoSa2014(i) = "" Then arRoSa2014(i) = "?"
                PeldevioDiab.DefInstance.lblMosjon.Caption = arRoSa2014(i)
                i += 1
                If arRoSa2014(i) = "" Then arRoSa2014(i) = "?"
                PeldevioDiab.DefInstance.lblOye.Caption = arRoSa2014(i)
                i += 1
                If arRoSa2014(i) = "" Then arRoSa2014(i) = "?"
                PeldevioDiab.DefInstance.lblIndremed.Caption = arRoSa2014(i)
                i += 1
                If arRoSa2014(i) = "" Then arRoSa2014(i) = "?"
                PeldevioDiab.DefInstance.lblHypoglyk.Caption = arRoSa2014(i)
            End If
            ' Runs once on the first click, whether or not the array was copied.
            PeldevioDiab.DefInstance.SjekkInnhold(0)
        End If
        ' The reminder appears on every click, including clicks after RoSa mode has been set.
        Dim sMsg As String
        sMsg = "Sjekk at årskontrolldata er registrert"
        MsgBox(sMsg, MsgBoxStyle.Information, "RoSa skjema")
        ' Closing a modal form ends the dialog and hides it without disposing it, so the instance
        ' keeps its entered values.
        Me.Close()
    End Sub

    Private Sub SjekkSkjema()
    End Sub

    ''' <summary>
    ''' Only ComboBox1 and ComboBox2 re-run SjekkSkjema on a change of selection. The other combos
    ''' and TextBox1 do not.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        SjekkSkjema()
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
        SjekkSkjema()
    End Sub
End Class
