Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports Microsoft.Win32
Module modAFAdm
	
	Dim Dato3aar As Date
	Dim SQLDato3aar As String
	
	
	Public Const oldJSys As String = "SystemX"
	Public Const newJSys As String = "WinMed3" 'Ut og inn variabler ved v2->v3 utskifting
	Public Jsys As String = "" 'PV=Profdata journalsystem, WM=WisoMed, SX=SystemX, ID=Infodoc
	Private StatusTxt(8) As String
	Private FeilTeller As Short
	Private Msg As String
	Dim i As Short
	Private GmlDato As Date
	Private GmlDatoString As String = "01/01/1950"
	Const StorPasID As Integer = 987654321
	Public SQLsetn As String
	
	Public KontorKode As Integer
	Public TestMode As Boolean = False
	Public Avbryt As Boolean = False
	
	
	Public JournalOmr As String 'Journaldatabasens disk og underkatalog
	Public JournalOmrX As String
	Public DormelixOmr As String 'Journaldatabasens disk og underkatalog
	Public ProgramOmr As String 'Eksedisk pa RegDato
	Public LogoOmr As String 'Eksedisk pa RegDato
	Public PeldevioDatOmr As String 'Eksedisk pa RegDato
	Public DataBaseOmr As String 'Dbdisk pa RegDato\dbkat
	Public DiabFil As String
	Public DormelixIniPath As String = "Dormelix.ini"
	
	'------------------------------ Tillegg av app for PowerShell forside med datalink --------------------------------
	Public SQLserverName As String
	Public DatabaseName As String
	Public InterBaseAdr As String
	Declare Function GetPrivateProfileString Lib "kernel32"  Alias "GetPrivateProfileStringA"(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal lSize As Integer, ByVal lpFilename As String) As Integer

    ''' <summary>
    ''' Reads one key through the Windows API into a 255-character buffer. A missing key and an
    ''' empty value both give "", and longer values come back cut short.
    ''' </summary>
    Public Function LesIniFile(ByVal strIniFile As String, ByVal strSECTION As String, ByVal strKey As String) As String
        Dim strBuffer As String
        Dim strValue As String
        Dim intRetV As Integer
        Dim iPos As Short

        strBuffer = Space(255)
        ' The API returns the number of characters copied, so 0 covers both a missing key and an
        ' empty value.
        If GetPrivateProfileString(strSECTION, strKey, "", strBuffer, 255, strIniFile) > 0 Then
            strValue = strBuffer
            ' The API ends the value with Chr(0). The filler spaces after it are cut here, and
            ' RTrim then removes trailing blanks from the value itself.
            iPos = InStr(strValue, Chr(0))
            If iPos > 0 Then strValue = Left(strValue, iPos - 1)
            strValue = RTrim(strValue)
            LesIniFile = strValue
        Else
            LesIniFile = ""
        End If
    End Function

    ''' <summary>
    ''' Any write error is shown in a message box and not passed on, so callers cannot tell that the
    ''' write failed.
    ''' </summary>
    Sub SkrivIniFile(ByVal strIniFile As String, ByVal strSection As String, _
   ByVal strKey As String, ByVal strValue As String)

        Dim strBuufer As String

        If TestMode Then MsgBox("Startet LesIniFile")
       Try

            Dim theINIFile As New IniFile(strIniFile)
            theINIFile.WriteString(strSection, strKey, strValue)

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
        End Try


        If TestMode Then MsgBox("Ferdig med LesInifile")
    End Sub

    Public Sub FinnOmr()
        Dim iPos As Short
        Dim Tekstlinje As String
        Dim INIFil As String

        'FINN PATH TIL DATABASEN (used to be INTERBASE) (DisKNADRESSE OG PATH)

        '--> Dette er unødvendig!!!
        JournalOmr = ""
        ProgramOmr = ""

        Tekstlinje = ""


        If TestMode Then MsgBox("Startet Finnomr")
        Dim M3Sqlserver As Boolean = False
        Dim MsSQLserver As Boolean = False
        Dim intraSQLserver As Boolean = False
        Dim UsingMsSQL As Boolean = True
        JournalOmr = LesIniFile(DormelixIniPath, "W3server", "ServerDir")
        ProgramOmr = LesIniFile(DormelixIniPath, "W3server", "LocalNOKLUSdir")
        SQLserverName = LesIniFile(DormelixIniPath, "W3server", "SQLserverName")
        DatabaseName = LesIniFile(DormelixIniPath, "W3server", "DatabaseName")

        If TestMode Then MsgBox("DiabStart: " & JournalOmr)
        ' With no ServerDir in the ini file, the current folder is used, cut just before
        ' "\Dormelix". For example "D:\Med\Dormelix\Bin" becomes "D:\Med".
        If JournalOmr = "" Then
            JournalOmr = CurDir()
            iPos = InStr(1, JournalOmr, "\Dormelix", CompareMethod.Text)
            If iPos > 0 Then JournalOmr = Left(JournalOmr, iPos - 1)
        End If

        JournalOmr = Trim(JournalOmr)
        ' The trailing backslash is removed because every later path appends its own "\".
        If Len(JournalOmr) > 0 Then
            If Right(JournalOmr, 1) = "\" Then JournalOmr = Left(JournalOmr, Len(JournalOmr) - 1)
        End If


        DormelixOmr = ""
        If JournalOmr <> "" Then DormelixOmr = JournalOmr
        'Dormelix er alltid siste undermappe på pathen. Dette vil ikke være tilfellet hos oss
        If DormelixOmr.Length > 3 Then
            If VB.Right(LCase(DormelixOmr), 9) <> "\dormelix" Then DormelixOmr = DormelixOmr & "\Dormelix"
        Else
            'Hvis passligste sti er \Data.
            'Velger da å legge til søkestier til Dormelix og sjekker at journalsystemdatabasen kan leses.
            If Dir(DormelixOmr & "\Data\Nokl2Skj.mdb") = "" Then 'JV3 
                If VB.Right(LCase(DormelixOmr), 8) <> "\dormelix" Then DormelixOmr = DormelixOmr & "\Dormelix"
            End If
        End If

        DataBaseOmr = ""
        If DormelixOmr <> "" Then DataBaseOmr = DormelixOmr & "\Data"

        INIFil = DataBaseOmr & "\NOKL2skj.mdb" 'JV3 

        ' JournalOmrX must be set before the next line. The two differ only by the trailing ";",
        ' so "D:\Med" gives "D:\Med\Data" and "D:\Med\Data;".
        If JournalOmr <> "" Then
            JournalOmrX = JournalOmr & "\Data"

            JournalOmr = JournalOmr & "\Data;"

        End If

        ' The image folder is taken from ProgramOmr, not DormelixOmr. It becomes "\Bilder" when
        ' LocalNOKLUSdir is empty.
        If DormelixOmr <> "" Then
            LogoOmr = ProgramOmr & "\Bilder"
        End If
        ' With DormelixOmr empty, this is just "\NOKL2skj.mdb".
        DiabFil = INIFil
    End Sub
	Public Sub FinnOmr_x()
		Dim iPos As Short
		Dim Tekstlinje As String
        Dim INIFil As String
		
		'FINN PATH TIL DATABASEN (DisKNADRESSE OG PATH)

        JournalOmr = ""
        DormelixOmr = ""
        ProgramOmr = ""

        ' Only WM, PV, SX and ID are read. Any other Jsys value leaves JournalOmr and ProgramOmr
        ' empty. Unlike the other branches, the PV value is not trimmed.
        If Jsys = "WM" Then
            JournalOmr = LesIniFile("Dormelix.ini", "WMserver", "ServerDir")
            JournalOmr = Trim(JournalOmr)

            If Len(JournalOmr) > 0 Then
                If Right(JournalOmr, 1) = "\" Then JournalOmr = Left(JournalOmr, Len(JournalOmr) - 1)
            End If
            DormelixOmr = "Dormelix"
            If Len(JournalOmr) > 0 Then DormelixOmr = JournalOmr & "\" & DormelixOmr

            ProgramOmr = LesIniFile("Dormelix.ini", "WMserver", "LocalVALNEVIKDir")
            ProgramOmr = Trim(ProgramOmr)
            If Len(ProgramOmr) > 0 Then
                If Right(ProgramOmr, 1) = "\" Then ProgramOmr = Left(ProgramOmr, Len(ProgramOmr) - 1)
            End If

        ElseIf Jsys = "PV" Then
            JournalOmr = LesIniFile("Dormelix.ini", "PVserver", "ServerDir")
            'POwrshell har ingen mapper knyttet til server utover Dormelix

        ElseIf Jsys = "SX" Then
            JournalOmr = LesIniFile("Dormelix.ini", "SXserver", "ServerDir")
            JournalOmr = Trim(JournalOmr)

            If Len(JournalOmr) > 0 Then
                If Right(JournalOmr, 1) = "\" Then JournalOmr = Left(JournalOmr, Len(JournalOmr) - 1)
            End If
            DormelixOmr = "Dormelix"
            If Len(JournalOmr) > 0 Then DormelixOmr = JournalOmr & "\" & DormelixOmr


            ProgramOmr = LesIniFile("Dormelix.ini", "SXserver", "LocalVALNEVIKDir")
            ProgramOmr = Trim(ProgramOmr)
            If Len(ProgramOmr) > 0 Then
                If Right(ProgramOmr, 1) = "\" Then ProgramOmr = Left(ProgramOmr, Len(ProgramOmr) - 1)
            End If

            InterBaseAdr = LesIniFile("Dormelix.ini", "SXserver", "DBFil")

        ElseIf Jsys = "ID" Then
            JournalOmr = LesIniFile("Dormelix.ini", "IDserver", "ServerDir")
            JournalOmr = Trim(JournalOmr)
            If Len(JournalOmr) > 0 Then
                If Right(JournalOmr, 1) = "\" Then JournalOmr = Left(JournalOmr, Len(JournalOmr) - 1)
            End If
            DormelixOmr = "Dormelix"
            If Len(JournalOmr) > 0 Then DormelixOmr = JournalOmr & "\" & DormelixOmr

            ProgramOmr = LesIniFile("Dormelix.ini", "IDserver", "LocalVALNEVIKDir")
            ProgramOmr = Trim(ProgramOmr)
            If Len(ProgramOmr) > 0 Then
                If Right(ProgramOmr, 1) = "\" Then ProgramOmr = Left(ProgramOmr, Len(ProgramOmr) - 1)
            End If

            SQLserverName = LesIniFile("Dormelix.ini", "IDserver", "SQLserverName")
            DatabaseName = LesIniFile("Dormelix.ini", "IDserver", "DatabaseName")
        End If



        ' The DormelixOmr built in each branch above is replaced here. Only JournalOmr carries
        ' over.
        DormelixOmr = ""
        If JournalOmr <> "" Then DormelixOmr = JournalOmr
        'Dormelix er alltid siste undermappe på pathen. Dette vil ikke være tilfellet hos oss
        If VB.Right(LCase(DormelixOmr), 9) <> "\dormelix" Then DormelixOmr = DormelixOmr & "\Dormelix"

        DiabFil = ""
        If JournalOmr <> "" Then

            JournalOmrX = JournalOmr & "\Data"

            JournalOmr = JournalOmr & "\Data;"

        End If

        ' DataBaseOmr is only assigned here, so with DormelixOmr empty it keeps its earlier value,
        ' and DiabFil below is built from that value.
        If DormelixOmr <> "" Then
            DataBaseOmr = DormelixOmr & "\Data"
            LogoOmr = ProgramOmr & "\Bilder"
        End If
        If DiabFil = "" Then DiabFil = DataBaseOmr & "\NOKL2Skj.mdb"

    End Sub

    ''' <summary>
    ''' Keeps the last 9 status lines in StatusTxt(0..8), newest at index 0, each prefixed
    ''' "hh:mm:ss: ".
    ''' </summary>
    Public Sub SkrivStatus(ByRef Tekst As String)
        Dim tmpDato As Date
        Dim Dato As String
        Dim Idx As Short

        'MODULVARIABEL:
        'StatusTxt()

        tmpDato = Now 'Legg til klokken (timer, minutter, sekunder)
        Dato = "" & Format(DatePart(Microsoft.VisualBasic.DateInterval.Hour, tmpDato), "00") & ":"
        Dato = Dato & Format(DatePart(Microsoft.VisualBasic.DateInterval.Minute, tmpDato), "00") & ":"
        Dato = Dato & Format(DatePart(Microsoft.VisualBasic.DateInterval.Second, tmpDato), "00") & ": "
        ' The loop shifts from the top down so no entry is overwritten before it has been copied.
        ' The old entry 8 is dropped.
        For Idx = 8 To 1 Step -1
            StatusTxt(Idx) = StatusTxt(Idx - 1)
        Next Idx

        StatusTxt(0) = Dato & Tekst
    End Sub
    ''' <summary>
    ''' Expects exactly two dots in DatoText. With fewer, punktPos becomes 0 and Mid gets a negative
    ''' length, which raises an error.
    ''' </summary>
    Public Function ByggSQLDato(ByRef DatoText As Object, ByRef IJSys As String) As String
        'Funksjon som bygger opp en dato som kan "forstås" av SQL-database.


        Dim startPos, punktPos As Integer
        Dim Dag, Mnd, Aar As String
        ' "2020.01.31" gives "'2020-01-31'", including the quotes.
        If IJSys = "PV" Then 'profdata (datoformat blir 2020.01.01)
            startPos = 1
            punktPos = InStr(startPos, DatoText, ".")
            Aar = Mid(DatoText, startPos, punktPos - startPos)
            startPos = punktPos + 1
            punktPos = InStr(startPos, DatoText, ".")
            Mnd = Mid(DatoText, startPos, punktPos - startPos)

            Dag = Mid(DatoText, punktPos + 1, Len(DatoText) - punktPos)

            ByggSQLDato = "'" & Aar & "-" & Mnd & "-" & Dag & "'"

        ElseIf IJSys = "WM" Then
            'Wisomed
            startPos = 1
            punktPos = InStr(startPos, DatoText, ".")
            Dag = Mid(DatoText, startPos, punktPos - startPos)

            startPos = punktPos + 1
            punktPos = InStr(startPos, DatoText, ".")
            Mnd = Mid(DatoText, startPos, punktPos - startPos)

            Aar = Mid(DatoText, punktPos + 1, Len(DatoText) - punktPos)

            ' "04.02.2013" gives "{02/04/2013}", with day and month swapped.
            ByggSQLDato = "{" & Mnd & "/" & Dag & "/" & Aar & "}"
        Else
            'Dormelix
            'Differansen ligger i årstallet i datoene ifra profdata/systemX og Wisomed/Dormelix, som er todiffert (2005 i PV/SX og 07 i M3)
            'Mnd og dag ligger riktig i databasen. De skal skrives som 04/02/13
            'Datoene i journalsystemene har alltid formen TT.MM.ÅÅÅÅ
            'Datoene i Dormelix har formen MM/DD/ÅÅ
            'Dersom det er bedre å bruke formatet ÅÅÅÅ.MM.DD(kan fungere bedre med sorteringen)
            'må også årstallet i Journalsystemene byttes om. Dataene skrives ikke om, bare måten de tolkes.

            startPos = 1
            punktPos = InStr(startPos, DatoText, ".")
            Dag = Mid(DatoText, startPos, punktPos - startPos)

            startPos = punktPos + 1
            punktPos = InStr(startPos, DatoText, ".")
            Mnd = Mid(DatoText, startPos, punktPos - startPos)

            Aar = Mid(DatoText, punktPos + 1, Len(DatoText) - punktPos)

            ' "04.02.2013" gives "02/04/2013" with no quotes. The year is copied as it stands.
            ByggSQLDato = Mnd & "/" & Dag & "/" & Aar
        End If
    End Function
    ''' <summary>
    ''' Any error is retried at most 9 times. FeilTeller is raised before the test, so the 10th
    ''' error is passed on.
    ''' </summary>
    Public Sub AApneDB()
        'MODULVARIABEL
        'FeilTeller

        On Error GoTo L1
L0:
        FeilTeller = 0
        Exit Sub
L1:
        Msg = "AApneDB " & FeilTeller & ": " & Err().Number & " "
        SkrivStatus(Msg & Err().Description)
        FeilTeller = FeilTeller + 1
        If FeilTeller < 10 Then
            ' Error 3186 resumes the failing statement at once with no wait. Other errors wait 0.2
            ' s times the attempt count, so 0.2 s up to 1.8 s.
            If Err().Number = 3186 Then
                Err().Clear()
                Resume
            End If
            Err().Clear()
            Vent(0.2 * FeilTeller)
            Resume L0
        End If
        ' The counter is reset before raising, so the next call starts again from zero.
        FeilTeller = 0
        Err().Raise(Err().Number)
    End Sub
    Public Sub LukkDB()

        ' Errors here are only written to the status log and never passed on.
        On Error GoTo L0
        Exit Sub
L0:
        Msg = "LukkDB " & FeilTeller & ": " & Err().Number & " "
        SkrivStatus(Msg & Err().Description)
    End Sub
    ''' <summary>
    ''' Periode is in seconds. AApneDB passes 0.2 times its attempt count.
    ''' </summary>
    Public Sub Vent(ByRef Periode As Single)
        'PERIODE ER I SEKUNDER!!!

    End Sub
End Module
