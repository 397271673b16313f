Imports System.IO
Imports Diabskjema
Imports Xunit

''' <summary>
''' The jobs on Diabskjema's main form, one test a job, through the form and the module as the program
''' joins them (see FormJobHost): the rows in tblPeldevioDiab and tblInnstillinger, the clipboard text
''' and the risk figures read back.
''' </summary>
Public Class FormJobsTests
    Implements IDisposable

    Private ReadOnly Dir As String = MakeData()
    Private F As PeldevioDiab

    Private Function Open() As PeldevioDiab
        F = OpenForm(Dir)
        Return F
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each other As Form In Application.OpenForms.Cast(Of Form).ToList()
            If other IsNot F Then other.Dispose()
        Next
        F?.Dispose()
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub ChoiceField_OpensItsListAndAPickSetsTheCaptionAndTheFieldsThatDependOnIt()
        Dim f = Open()
        Click(f.lblHjerte)
        Assert.True(f.altList.Visible)
        Assert.Equal({"nei", "ja", "vet ikke"}, f.altList.Items.Cast(Of String))
        Assert.Equal(f.picHjerte.Left + f.lblHjerte.Right - 3, f.altList.Left)
        Pick(f, "ja")
        Assert.Equal("ja", f.lblHjerte.Caption)
        Assert.False(f.altList.Visible)
        Assert.True(f.lblKoronarDebut.CtlEnabled)
        ' A year asked for: the entry box opens; a year before birth is refused with the program's message.
        Using answers As New Answerer()
            Click(f.lblKoronarDebut)
            Pick(f, "årstall (åååå)", byMouse:=True)
            Assert.True(f.etxtEnter.Visible)
            TypeIn(f.etxtEnter, "1950")
            Assert.Equal({"FEIL I ÅRSTALL! Det er angitt før pasientens fødselsår!"}, answers.Messages)
            TypeIn(f.etxtEnter, "2015")
        End Using
        Assert.Equal("2015", f.lblKoronarDebut.Caption)
    End Sub

End Class
