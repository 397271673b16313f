' Identifies the patient whose journal is open in an external SQL Server database and decides
' whether the diabetes form may open. HentW3Pas does all the work: it reads the stored contact ID
' and looks the patient up by contact, then parses the open journal's caption from
' HentCaptionTxtW3. When triggered manually and the two disagree, it searches by name and may show
' a picker. It then fetches the HPR number for the caption's signature, checks age and diabetes
' diagnoses, and fills the PeldevioDiab header. Results go to module-level fields (mPasID,
' mPasNavn, mFDato, mPasKjonn, mHPR, LegeSign, Medarbeider, FrameParam, blnStoppSkjema), and every
' stage shares one connection, oConnOleDb, reopening it when it is closed.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.OleDb

Partial Public Module modSkjSjekk
    ''' <summary>
    ''' Path of the ini file that LesIniFile reads for the MediataApp entries I2 and I3 and the
    ''' W3server entry, so it must be set before HentW3Pas runs.
    ''' </summary>
    Public MediataIniPath As String

    ''' <summary>
    ''' Needs SQLserverName, DatabaseName, AutoTrigget and MediataIniPath set beforehand. With
    ''' AutoTrigget False, errors and refusals are shown to the user; otherwise they are only logged
    ''' or silent.
    ''' </summary>
    Private Sub HentW3Pas()
        Dim dob As Date
        Dim fno As String = ""
        ' Patient fields are reset so values from an earlier call cannot survive a failed lookup;
        ' mFDato starts at the current time.
        mPasID = ""
        mPasNavn = ""
        mFDato = Now
        mPasKjonn = ""
        Dim pasID As Object = ""
        Dim W3Aktiv As Boolean = False
        'Check if Winmed3 is active
        Dim CurrentProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
        Dim prc As System.Diagnostics.Process
        For Each prc In System.Diagnostics.Process.GetProcesses
            If prc.ProcessName = "WinMed.exe Then" Then W3Aktiv = True
        Next
        If W3Aktiv = False Then
        End If

        'Try ContactID from MediataApp settings
        Dim ContactID As String = GetSetting("MediataApp", "Contact", "I1", "")
        Dim DBserver As String
        LoggStatus("KontaktID: " & ContactID)
        ' A blank setting becomes the nil GUID; a stored one is decoded with IniFile.DeHex and
        ' then passed through IniFile.Crypt before use.
        If ContactID.Trim = "" Then
            ContactID = "00000000-0000-0000-0000-000000000000"
        Else
            DBserver = LesIniFile(MediataIniPath, "W3server", "msg")
            ContactID = IniFile.DeHex(ContactID)
            Dim W3PW As String = "<CRYPT_KEY>"
            ContactID = IniFile.Crypt(ContactID, W3PW)
        End If
        Dim W3User As String = LesIniFile(MediataIniPath, "MediataApp", "I2")
        W3User = IniFile.DeHex(W3User)
        Dim W3PassWord As String = "<CRYPT_KEY>"
        W3User = IniFile.Crypt(W3User, W3PassWord)

        Dim W3Server As String = LesIniFile(MediataIniPath, "MediataApp", "I3")
        W3Server = IniFile.DeHex(W3Server)
        W3PassWord = "<CRYPT_KEY>"
        W3Server = IniFile.Crypt(W3Server, W3PassWord)

        ' On a manual start the stored contact is not used for the lookup, so identification then
        ' depends on the caption check and name search further down.
        If AutoTrigget = False Then ContactID = "00000000-0000-0000-0000-000000000000"


        ' OLE DB parameters are positional, so the single ? is filled by the one parameter added
        ' below and its name is not used for binding.
        SQLsetn = "SELECT distinct c.signature, c.usersign, p.id, p.dob, p.personalno, p.sex, " &
                  "p.Firstname, p.Lastname FROM Contacts c INNER JOIN Patient p ON c.patientId = p.Id " &
                  "where c.contactId=?"
        LoggStatus("Første spørring mot Winmed3 databasen.")

        Dim DataReader As OleDb.OleDbDataReader
        ' Connects first with a SQL login. On any failure the Catch retries with Windows
        ' integrated security, and only if that also fails does the method leave, before
        ' blnStoppSkjema is touched.
        Try
            Dim Tilkobling As String = "Provider=SQLOLEDB;Data Source=" &
                SQLserverName & ";Initial Catalog=" & DatabaseName & ";Connect Timeout=30;User Id=valnevik_user;Password=<DB_PASSWORD>;"
            oConnOleDb = New OleDb.OleDbConnection(Tilkobling)
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
            Dim oCmdOleDb As New OleDb.OleDbCommand(SQLsetn, oConnOleDb)
            oCmdOleDb.Parameters.AddWithValue("@contactId", ContactID)
            DataReader = oCmdOleDb.ExecuteReader()

        Catch ex As Exception
            Try
                Dim Tilkobling As String = "Provider=SQLOLEDB;Data Source=" & SQLserverName &
                ";Initial Catalog=" & DatabaseName & ";Connect Timeout=30;Integrated Security=SSPI;"
                oConnOleDb = New OleDb.OleDbConnection(Tilkobling)
                If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
                Dim oCmdOleDb As New OleDb.OleDbCommand(SQLsetn, oConnOleDb)
                oCmdOleDb.Parameters.AddWithValue("@contactId", ContactID)
                DataReader = oCmdOleDb.ExecuteReader()
            Catch ex2 As Exception
                If AutoTrigget = False Then MsgBox(ex2.ToString & vbCrLf & "Failing query: " & vbCrLf & SQLsetn,
                           MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                Exit Sub
            End Try
        End Try
        LoggStatus("Fullført første spørring mot WinMed3 databasen")
        'Read the result table
        FrameParam = ""
        ' Counts rows read for the log line after the loop; because the loop leaves after its
        ' first row, the count is 0 or 1.
        Dim n As Object = 0
        Do While DataReader.Read
            n = n + 1
            If Not IsDBNull(DataReader("Id")) Then
                ' pasID holds the Id wrapped in single quotes; it is tested against "" for the
                ' manual branch and copied to mPasID on the automatic path.
                pasID = "'" & Trim(DataReader("Id").ToString) & "'"
                FrameParam = mPasID

                If Not IsDBNull(DataReader("signature")) Then FrameParam = FrameParam & "#" & Trim(
                    CStr(DataReader("signature")))
                If Not IsDBNull(DataReader("usersign")) Then
                    If Trim(CStr(DataReader("usersign"))) <> Trim(DataReader("signature").ToString) Then _
                        FrameParam = FrameParam & "#" & Trim(CStr(DataReader("usersign")))
                End If
            End If
            If Not IsDBNull(DataReader("LastName")) Then mPasNavn = Trim(CStr(DataReader("LastName")))
            ' Builds "first last" with one space, the same shape as IniFullName built from the
            ' caption, so the two can be compared as strings.
            If Not IsDBNull(DataReader("FirstName")) Then mPasNavn = Trim(CStr(DataReader("FirstName"))) & " " & _
                                                                     mPasNavn
            If Not IsDBNull(DataReader("DOB")) Then dob = CDate(DataReader("DOB"))
            fno = ""
            If Not IsDBNull(DataReader("PersonalNo")) Then fno = CStr(DataReader("PersonalNo"))
            If Not IsDBNull(DataReader("Sex")) Then mPasKjonn = CStr(DataReader("Sex"))
            ' Sex code 1 maps to M, 2 to K, and anything else, including a missing value, to an
            ' empty string.
            If mPasKjonn = "1" Then
                mPasKjonn = "M"
            ElseIf mPasKjonn = "2" Then
                mPasKjonn = "K"
            Else
                mPasKjonn = ""
            End If
            mFDato = dob
            LoggStatus("Har hentet pasientens personalia ved hjelp av kontaktID")
            Exit Do

        Loop
        DataReader.Close()
        LoggStatus("Antall pasientrader lest: " & n.ToString)

        ' Raised here and cleared only after the diagnosis check passes, so every exit from this
        ' point on leaves the form stopped.
        blnStoppSkjema = True
        Dim blnOverenstemmerCaptionMedIni As Boolean = False

        'Check agreement between caption and ini_file
        'Get info from caption
        FrameParam = "##"
        ' The caption text is '#'-separated: first name, last name, then one or two signatures. At
        ' least two parts are needed, or Str(1) below fails; with no open journal it is "##",
        ' which splits into three empty parts.
        FrameParam = HentCaptionTxtW3()
        Dim Str() As String
        Str = FrameParam.Split("#")
        Dim IniFullName As String = Str(0).Trim & " " & Str(1).Trim
        ' Exact, case-sensitive comparison; any difference in spacing or spelling counts as a
        ' mismatch and sends a manual start to the name search.
        If IniFullName = mPasNavn Then blnOverenstemmerCaptionMedIni = True
        'Check automatic or manual triggering
        If AutoTrigget = False Then
            ' The name search runs only on manual starts, and only when the contact lookup gave no
            ' Id or its name differs from the caption.
            If pasID = "" Or blnOverenstemmerCaptionMedIni = False Then
                'Handles manual triggering by selecting from a list of patients
                If FrameParam.Trim <> "##" Then
                    Str = FrameParam.Split("#")
                    ' The names are passed without wildcards, so LIKE matches them as given unless
                    ' the caption itself contains % or _.
                    SQLsetn = "SELECT * FROM Patient WHERE firstname like ? and lastname like ?"
                    If AutoTrigget = False Then
                        LoggStatus("Manuelt trigget")
                    End If
                    Try
                        If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
                        Dim oCmdOleDb As New OleDb.OleDbCommand(SQLsetn, oConnOleDb)
                        oCmdOleDb.Parameters.AddWithValue("@firstname", Str(0))
                        oCmdOleDb.Parameters.AddWithValue("@lastname", Str(1))
                        DataReader = oCmdOleDb.ExecuteReader()

                    Catch ex As Exception
                        If AutoTrigget = False Then MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
                        Exit Sub
                    End Try
                    ' Column order matters, because the picker reads the chosen row back by index
                    ' 1 to 5.
                    Dim dataTable As New DataTable()
                    dataTable.Columns.Add("PatientNameDOB", GetType(String))
                    dataTable.Columns.Add("Id", GetType(String))
                    dataTable.Columns.Add("PasNavn", GetType(String))
                    dataTable.Columns.Add("Fdato", GetType(Date))
                    dataTable.Columns.Add("Fnr", GetType(String))
                    dataTable.Columns.Add("PasKjonn", GetType(String))
                    Dim PasNum As Integer = 0
                    Do While DataReader.Read
                        If Not IsDBNull(DataReader("Id")) Then _
                            mPasID = DataReader("Id").ToString
                        ' The quotes match the pasID format, and the diagnosis query strips them
                        ' again.
                        mPasID = "'" & mPasID & "'"
                        If Not IsDBNull(DataReader("lastname")) Then mPasNavn = Trim(CStr(DataReader("lastname")))
                        ' Each row overwrites the module fields, so with exactly one match those
                        ' fields already hold that patient when the loop ends.
                        If Not IsDBNull(DataReader("firstname")) Then mPasNavn = Trim(CStr(DataReader("firstname"))) _
                                                                                 & " " & mPasNavn
                        If Not IsDBNull(DataReader("DOB")) Then dob = CDate(DataReader("DOB"))
                        fno = ""
                        If Not IsDBNull(DataReader("personalNo")) Then fno = CStr(DataReader("personalNo"))
                        If Not IsDBNull(DataReader("sex")) Then mPasKjonn = CStr(DataReader("sex"))
                        If mPasKjonn = "1" Then
                            mPasKjonn = "M"
                        ElseIf mPasKjonn = "2" Then
                            mPasKjonn = "K"
                        Else
                            mPasKjonn = ""
                        End If
                        mFDato = dob
                        ' Display text is the name, "født" and the birth date as dd.MM.yyyy.
                        Dim pasnav As String = mPasNavn & " f" & "ø" & "dt " & dob.ToString("dd.MM.yyyy")
                        Dim Arad As DataRow = dataTable.NewRow()
                        Arad(0) = pasnav
                        Arad(1) = mPasID.ToString
                        Arad(2) = mPasNavn.ToString
                        Arad(3) = dob
                        Arad(4) = fno.ToString
                        Arad(5) = mPasKjonn.ToString
                        dataTable.Rows.Add(Arad)
                        PasNum += 1
                    Loop
                    DataReader.Close()
                    ' With several matches the user chooses one, and the chosen row overwrites the
                    ' fields the loop left behind; with zero matches nothing here changes them.
                    If PasNum > 1 Then
                        LoggStatus("Diabetesskjema hentes manuelt basert på brukerens valg blandt " &
                                   PasNum.ToString & ".")
                        Dim frmPV As New frmPasientvalg() ' Create a new instance of the patient selection form
                        frmPV.ListBox1.DataSource = dataTable ' Assign the DataTable as the list's DataSource
                        frmPV.ListBox1.DisplayMember = "PatientNameDOB" ' The column that displays
                        frmPV.ListBox1.ValueMember = "Id" ' The column that provides the value
                        ' ShowDialog blocks until the picker closes, so SelectedItem is read only
                        ' after the user has chosen.
                        frmPV.ShowDialog()
                        ' SelectedItem is a row of dataTable, so indexes 1–5 follow the column
                        ' order they are added to dataTable above.
                        mPasID = frmPV.ListBox1.SelectedItem(1).ToString
                        mPasNavn = frmPV.ListBox1.SelectedItem(2).ToString
                        dob = frmPV.ListBox1.SelectedItem(3)
                        fno = frmPV.ListBox1.SelectedItem(4).ToString
                        mPasKjonn = frmPV.ListBox1.SelectedItem(5).ToString
                        Dim M As String = ""
                    ElseIf PasNum = 1 Then
                        LoggStatus(
                            "Diabetesskjema hentes manuelt basert bare på navn. Pasienten er entydig identifisert")
                    End If
                End If
            Else
            End If
        Else
            ' On an automatic start the contact-lookup Id is used even if the caption name
            ' differs.
            mPasID = CStr(pasID)
        End If
        'Get HPR nummer from Winmed3
        Dim SPL() As String = FrameParam.Split("#")
        ' Four parts means a second signature follows. For example, "Ann#Lee#AB" gives LegeSign
        ' "AB" with Medarbeider False, while "Ann#Lee#AB#C.D" gives Medarbeider True and LegeSign
        ' "CD".
        If SPL.Length = 4 Then
            Medarbeider = True
            LegeSign = SPL(3).Replace(".", "")
        Else
            Medarbeider = False
            ' Dots are removed before matching Operator.Signature; "##" yields an empty third
            ' part, so this runs safely before the exit check.
            LegeSign = SPL(2).Replace(".", "")
        End If

        ' A caption of "##" means no open journal; the connection is closed before leaving, and
        ' blnStoppSkjema stays True.
        If FrameParam = "##" Then
            If AutoTrigget = False Then MsgBox("Diabetesskjema finner ingen åpen pasientjournal i WinMed3.",
                       MsgBoxStyle.Information, "VALNEVIK diabetesskjema")
            If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
            Exit Sub
        End If

        SQLsetn = "SELECT HealthNO FROM Operator WHERE Signature=?"
        Try
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
            Dim oCmdOleDb As New OleDb.OleDbCommand(SQLsetn, oConnOleDb)
            oCmdOleDb.Parameters.AddWithValue("@signature", LegeSign)
            DataReader = oCmdOleDb.ExecuteReader()
        Catch ex As Exception
            If AutoTrigget = False Then MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            Exit Sub
        End Try
        ' If no operator matches, mHPR keeps its earlier value; if several match, the last row
        ' read wins.
        While DataReader.Read
            If Not IsDBNull(DataReader("HealthNO")) Then mHPR = CStr(DataReader("HealthNO"))
        End While
        DataReader.Close()
        ' Each stage closes the connection, and the next one reopens it through its State check.
        If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
        LoggStatus("Hentet HPR nummer fra WinMed3 databasen")

        'Check age
        If dob.AddYears(18) > Now Then
            If AutoTrigget = False Then
                Dim frmOK As New frmOK
                frmOK.Label1.Text = "Pasienten er yngre enn 18 år." & vbCrLf & "VALNEVIK diabetesskjema blir derfor ikke åpnet."
                frmOK.TopMost = True
                frmOK.StartPosition = FormStartPosition.CenterScreen
                frmOK.Refresh()
                frmOK.ShowDialog()
            End If
            ' End after the log terminates the whole application, not just this method.
            LoggStatus("Avsluttet normalt fordi pasienten er yngre enn 18 år")
            End
        End If
        LoggStatus("Starter diagnosekontroll")
        ' Each diagnosis row is read until the first diabetes code, and the loop then exits.
        SQLsetn = "SELECT DiagnoseCode, DiagnoseType FROM Diagnoses WHERE patientId=?"
        Try
            If oConnOleDb.State = ConnectionState.Closed Then oConnOleDb.Open()
            Dim oCmdOleDb As New OleDb.OleDbCommand(SQLsetn, oConnOleDb)
            ' Removes the quotes put around mPasID above so the parameter holds the bare ID.
            oCmdOleDb.Parameters.AddWithValue("@patientId", mPasID.Trim("'"c))
            DataReader = oCmdOleDb.ExecuteReader()
        Catch ex As Exception
            If AutoTrigget = False Then MsgBox(ex.ToString, MsgBoxStyle.Critical, "VALNEVIK diabetesskjema")
            LoggStatus("Diagnosekontroll feiler: " & SQLsetn & vbCrLf & ex.ToString)
            Exit Sub
        End Try
        LoggStatus("Hentet diagnoser")
        Dim DiabetesDiagnoseFunnet As Boolean = False
        Do While DataReader.Read
            If Not IsDBNull(DataReader("DiagnoseCode")) Then
                ' Codes are compared with spaces removed and upper-cased, so "e 11.9" becomes
                ' "E11.9" and matches the E11 prefix.
                Dim Kode As String = DataReader("DiagnoseCode").ToString.Replace(" ", "").ToUpper
                If Not IsDBNull(DataReader("DiagnoseType")) Then
                    ' Types starting with ICD are checked for the ICD-10 diabetes prefixes E10 to
                    ' E14; any other non-null type is checked for T89 or T90, and rows with a null
                    ' type are skipped.
                    If Left(CStr(DataReader("DiagnoseType")), 3).ToUpper = "ICD" Then
                        If Kode.StartsWith("E10") Or Kode.StartsWith("E11") Or Kode.StartsWith("E12") _
                        Or Kode.StartsWith("E13") Or Kode.StartsWith("E14") Then
                            DiabetesDiagnoseFunnet = True
                            Exit Do
                        End If
                    Else
                        If Kode.StartsWith("T90") Or Kode.StartsWith("T89") Then
                            DiabetesDiagnoseFunnet = True
                            Exit Do
                        End If
                    End If
                End If
            End If
        Loop
        DataReader.Close()
        DataReader = Nothing
        If oConnOleDb.State = ConnectionState.Open Then oConnOleDb.Close()
        ' Without a matching diagnosis the form stays stopped, and only a manual start shows the
        ' reason.
        If Not DiabetesDiagnoseFunnet Then
            If AutoTrigget = False Then
                Dim frmOK As New frmOK
                frmOK.Label1.Text = "Pasienten har ingen diabetesdiagnose." & vbCrLf &
                                    "VALNEVIK diabetesskjema blir derfor ikke åpnet."
                frmOK.TopMost = True
                frmOK.StartPosition = FormStartPosition.CenterScreen
                frmOK.Refresh()
                frmOK.ShowDialog()
            End If
            LoggStatus("Avsluttes normalt fordi pasienten ikke har diabetesdiagnose")
        Else
            Dim dobS As String = dob.ToString("dd.MM.yyyy")
            ' The displayed age uses a year-boundary count.
            PeldevioDiab.DefInstance.tlblFodt.Text = dobS & "  (" & CStr(DateDiff(DateInterval.Year, dob, Now)) & " år)"
            PeldevioDiab.DefInstance.tlblNavn.Text = mPasNavn
            'Check if the fee has already been sent this year
            Dim Takstdato As Date = HentW3Takst()
            Dim Str1 As String = ""
            Try
                If Takstdato.Year = Now.Year Then
                    PeldevioDiab.DefInstance.lblTakst.Text = "Takst 109 er sendt inn i år"
                    PeldevioDiab.DefInstance.lblTakst.ForeColor = Color.DarkGreen
                Else
                End If
            Catch ex As Exception
            End Try

            'Everything is OK, no logic is there to stop starting
            blnStoppSkjema = False
        End If
    End Sub

End Module
