' Builds the report base for a period. Form rows created between the build dates are filtered by
' doctor signature, and their patient IDs are appended to the report table. On the first report
' only, diagnoses are then read from the record system in use. SXSjekkFastLege tells whether a
' doctor's signature matches a patient's doctor ID in the record system's patient register, which
' it queries over OLE DB. Both procedures depend on module state set elsewhere: the open
' databases, the date bounds, BrSign, Stjerne, JSys and intRappNr.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb

Partial Module modFellesRappInnsend

    Public Sub LagRappDataGrunnlag()

        '++++++++++++++++++++++++++++++++++++
        'Rapportdatabase
        AApneDB()

        ' The report table is opened as a table-type recordset so that rows can be appended with
        ' AddNew and Update in the loop.
        recRapp = dbDRapp.OpenRecordset("tblDiabDiagRpt", DAO.RecordsetTypeEnum.dbOpenTable)

        'åpne skjemadatabasen
        SQLsetn = "select PASID, LEGESIGN from tblPeldevioDiab where SKJEMALAGET >= " & ByggFraDatoAcc & " and SKJEMALAGET <= " & ByggTilDatoAcc & " ;"

        ' The date bounds are pasted into the SQL unquoted, so they must already be valid date
        ' literals for the form database's query engine.
        AApneSkjemaDB()

        'hent fra skjemainnlegg
        recSkjema = dbNOKL2skj.OpenRecordset(SQLsetn, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        Dim iAntall As Integer = -5000
        Dim ValgtDiagnose As String = "aa"

        Dim XRtgSign As String
        Dim InnLegeSign As String

        With recSkjema
            ' MoveFirst runs only when rows exist. On an empty result EOF is already true and the
            ' loop body never runs.
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF

                XRtgSign = ""

                XPasID = 0
                Dim sjekkLikhet As Boolean

                sjekkLikhet = False

                XPasID = SjkNum(.Fields("PasID").Value)

                InnLegeSign = ""
                InnLegeSign = Trim(.Fields("LEGESIGN").Value)

                'legesignatur
                If InnLegeSign.Length > 2 Then
                    ' The two-character suffix is removed, so "abc_m" becomes "abc" and then
                    ' "ABC" after the upper-casing below.
                    If InnLegeSign.Substring(InnLegeSign.Length - 2, 2) = "_m" Then InnLegeSign = InnLegeSign.Remove(InnLegeSign.Length - 2)
                End If
                ' Upper-casing normalises the stored signature before it is compared with BrSign
                ' below.
                InnLegeSign = InnLegeSign.ToUpper

                ' XRtgSign is reset to empty for every row, so in practice only a positive patient
                ' ID lets a row through.
                If XPasID > 0 Or XRtgSign <> "" Then

                    Dim sendData As Boolean
                    ' With Stjerne "*" and an empty BrSign every row is written. With Stjerne "*"
                    ' and a BrSign, only rows signed by that doctor are written; for example,
                    ' BrSign "ABC" accepts LEGESIGN "abc_m". Any other combination leaves sendData
                    ' False.
                    sendData = False

                    'Vil vi ha alle
                    If BrSign = "" And Stjerne = "*" Then sendData = True

                    'Er vi tatt med av egen legekode
                    If BrSign <> "" And Stjerne = "*" Then
                        If InnLegeSign = BrSign Then sendData = True
                    End If

                    If BrSign <> "" And Stjerne = "" Then
                        Dim x As Boolean = False
                    End If

                    If sendData = True Then
                        Dim abc As Boolean
                        'send data til accessdatabase
                        recRapp.AddNew()
                        abc = False
                        ' Only the patient ID is set; the new row's other fields keep whatever
                        ' AddNew gives them.
                        recRapp.Fields("PasID").Value = XPasID

                        recRapp.Update()
                    End If

                End If

                .MoveNext()
            Loop

            ' Only the form snapshot is closed here; recRapp stays open.
            .Close()
        End With

        'Dette skal bare gjøres en gang per rapport, dette kan skje hver dag hvis rapport genereres hver dag.
        If intRappNr = 1 Then
            LesDiagnoserFraJournal()
        End If
    End Sub

    ''' <summary>
    ''' Reads the period's diagnoses into the report base from the record system that JSys names.
    ''' </summary>
    Public Sub LesDiagnoserFraJournal()
        ' A JSys value not listed falls through silently, and no diagnoses are read.
        Select Case JSys
            Case "ID" : IPHentDiagnose()
            Case "W3" : W3HentDiagnose()
            Case "WM" : WMHentDiagnose()
            Case "PV" : PVHentDiagnose()
            Case "SX" : SXHentDiagnose()
        End Select
    End Sub

#Region "1. LES DIAGNOSER"

    ''' <summary>
    ''' Returns True as soon as one KARTOTEK row for the patient has a DOC_ID equal to SX_BrukerNR
    ''' of the signature. It returns False when no row matches or the query returns nothing.
    ''' </summary>
    Public Function SXSjekkFastLege(ByVal InnPasID As Integer, ByVal InnLegeSign As String) As Boolean
        Dim SQLsetnSX As String
        Dim L3PasIDnummer As Integer

        Dim DBiKS As String

        Dim DOC_ID As Integer

        Dim nk6DBrec As OleDbDataReader
        Dim NK6sorgDb As OleDbConnection

        SXSjekkFastLege = False

        L3PasIDnummer = 0

        ' InnPasID is an Integer, so both checks pass and L3PasIDnummer simply takes its value.
        If Not IsDBNull(InnPasID) Then
            If IsNumeric(InnPasID) Then L3PasIDnummer = InnPasID
        End If

        SQLsetnSX = "select DOC_ID, FLEGE from KARTOTEK where ID = " & L3PasIDnummer & " ;"

        ' The first attempt uses one user ID. If opening or querying fails, the connection is
        ' closed and the same query is retried under a second user ID.
        Try
            DBiKS = "Provider=Lcpi.IBPROVIDER;Password=<PASSWORD>;User ID=READIT;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
            NK6sorgDb = New OleDbConnection(DBiKS)
            If NK6sorgDb.State = ConnectionState.Closed Then NK6sorgDb.Open()

            Dim fastlegekodetabell As OleDbCommand = New OleDbCommand(SQLsetnSX, NK6sorgDb)

            nk6DBrec = fastlegekodetabell.ExecuteReader

        Catch ex As Exception
            If NK6sorgDb IsNot Nothing Then NK6sorgDb.Close()
            Try
                DBiKS = "Provider=Lcpi.IBPROVIDER;Password=<PASSWORD>;User ID=DBREAD;Data Source=" & InterbaseAdr & ";Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252"
                NK6sorgDb = New OleDbConnection(DBiKS)
                If NK6sorgDb.State = ConnectionState.Closed Then NK6sorgDb.Open()

                Dim fastlegekodetabell As OleDbCommand = New OleDbCommand(SQLsetnSX, NK6sorgDb)

                nk6DBrec = fastlegekodetabell.ExecuteReader
            Catch ex6 As Exception
                ' If the retry also fails, the error is shown and Application.ExitThread is
                ' called.
                MsgBox(ex6.ToString, MsgBoxStyle.Critical, "SXHentDiagnose2")
                Application.ExitThread()
            End Try
        End Try

        Application.DoEvents()

        DOC_ID = 0

        ' This check covers the path where neither attempt produced a reader.
        If Not nk6DBrec Is Nothing Then
            Do While nk6DBrec.Read

                SXSjekkFastLege = False

                If Not IsDBNull(nk6DBrec("DOC_ID")) Then
                    If IsNumeric(nk6DBrec("DOC_ID")) Then DOC_ID = nk6DBrec("DOC_ID")
                End If

                'sjekke om lege er riktig 
                If Not IsDBNull(InnLegeSign) Then
                    If SX_BrukerNR(InnLegeSign) = DOC_ID Then
                        SXSjekkFastLege = True
                        Exit Do
                    End If

                End If

            Loop

        End If

        Application.DoEvents()

        If nk6DBrec IsNot Nothing Then nk6DBrec.Close()
        Application.DoEvents()
        nk6DBrec = Nothing
        ' The reader is closed before the connection, and the connection is closed only if it is
        ' still open.
        If NK6sorgDb IsNot Nothing AndAlso NK6sorgDb.State = ConnectionState.Open Then NK6sorgDb.Close()

    End Function

#End Region

End Module
