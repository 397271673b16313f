' A small dialog with a close button and one checkbox that keeps a per-operator row in
' tblSkjulDialog in step with the box. The constructor hooks Application.ThreadException to
' modSkjSjekk.OnThreadException before building the controls. The checkbox handler opens the
' database, finds out whether the operator already has a row, adds or removes it as needed, and
' then closes the database.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Public Class frmLimInn
	
    Public Sub New()
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf Diabskjema.modSkjSjekk.OnThreadException
        InitializeComponent()
        System.Windows.Forms.Application.EnableVisualStyles()

        System.Windows.Forms.Application.DoEvents()
    End Sub

	Private Sub Form1_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		
		
		
	End Sub

	Private Sub Button1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Button1.Click
		Me.Close()
	End Sub

    ''' <summary>
    ''' Adds a tblSkjulDialog row for this user when checked, only if none exists yet, so toggling the box
    ''' repeatedly never creates a duplicate BrukerID; removes the row when unchecked.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CheckBox1.CheckedChanged
        Dim blnFinnesFrs As Boolean = False
        AApneDB()
        ' Single quotes in the sign are doubled so that an apostrophe cannot end the SQL string
        ' literal early.
        SQLsetn = "select BrukerID from tblSkjulDialog Where BrukerID='" & Replace(OperatorSign, "'", "''") & "' ;"
        recTmp = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        With recTmp
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                ' Each returned row is compared with OperatorSign in code, so the flag is set only
                ' on an exact match.
                If .Fields("BrukerID").Value = OperatorSign Then blnFinnesFrs = True
                .MoveNext()
            Loop
        End With
        If CheckBox1.Checked And blnFinnesFrs = False Then
            SQLsetn = "INSERT INTO tblSkjulDialog (BrukerID) VALUES('" & Replace(OperatorSign, "'", "''") & "') ;"
            dbNOKL2skj.Execute(SQLsetn)
        ElseIf Not CheckBox1.Checked And blnFinnesFrs Then
            ' The delete passes the sign as a query parameter, so it needs no quote escaping.
            SQLsetn = "PARAMETERS pBrukerID Text ( 255 ); DELETE FROM tblSkjulDialog Where BrukerID=[pBrukerID] ;"
            Dim qdfSkjul As DAO.QueryDef = dbNOKL2skj.CreateQueryDef("", SQLsetn)
            qdfSkjul.Parameters("pBrukerID").Value = OperatorSign
            qdfSkjul.Execute()
        End If
        LukkDB()
    End Sub
End Class
