''' <summary>
''' Asks for the office's centre number when tblSenterInfo holds none (NyVersjon) and stores it as
''' tblSenterInfo.SenterID in NOKL2skj.mdb. Only a whole number above 0 is taken.
''' </summary>
Public Class frmNOKLUSnr

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Dim nr As Integer
        If Not Integer.TryParse(TextBox1.Text.Trim, nr) OrElse nr <= 0 Then
            MsgBox("VALNEVIK-ID må være et helt tall.", MsgBoxStyle.Exclamation, "VALNEVIK diabetesskjema")
            TextBox1.Focus()
            Exit Sub
        End If
        Try
            AApneDB()
            Dim rs As DAO.Recordset = dbNOKL2skj.OpenRecordset("tblSenterInfo", DAO.RecordsetTypeEnum.dbOpenDynaset)
            If rs.EOF Then rs.AddNew() Else rs.Edit()
            rs.Fields("SenterID").Value = CStr(nr)
            rs.Update()
            rs.Close()
        Catch ex As Exception
            MsgBox("Klarte ikke å lagre VALNEVIK-ID: " & ex.Message, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Sub
        Finally
            LukkDB()
        End Try
        Close()
    End Sub

End Class
