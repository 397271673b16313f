' Shared state and helpers for the diabetes report and submission run. The module reads settings
' from an INI file, works out the journal, data and program folders, and checks that the forms
' database and the journal system's SQL Server can be reached. It also prepares the ODBC and OLE
' DB connections and keeps a timestamped log file. FinnOmr must run before FinnesSign and
' ForberedLesJournalsystem, because it fills SQLserverName, DatabaseName and InterbaseAdr and
' assigns ConnIP, which both of those use. The log helpers share LoggFilNr and must be called in
' the order StartLoggFil, LoggStatus, LukkLoggFil.
Option Strict Off
Option Explicit On

Imports DAO
Imports System.Data.OleDb
Imports RaltaZa
Imports System.Data.Odbc
Imports System.Runtime.InteropServices
Imports System.Net.NetworkInformation
Imports System.Collections.Generic
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports Microsoft.Win32
Imports System.Reflection

Partial Module modFellesRappInnsend

    Public Const JSys As String = "ID"

    ''' <summary>
    ''' ANSI entry point of the Win32 INI reader; LesIniFile passes it a preallocated String buffer
    ''' for the API to fill.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal lSize As Integer, ByVal lpFilename As String) As Integer
    Public ODBCVisionConn, ODBCVisionConn1 As OdbcConnection
    Dim wrk As DAO.Workspace
    Private FeilTeller As Short
    Public intRappNr As Integer
    Private dbDiab As DAO.Database
    Public dbDRapp As DAO.Database
    Private recRapp, recAarsRapp, recGjeldendeAAr, recLabTxt As DAO.Recordset
    Private connOleDb As OleDbConnection
    Private connOdbc As OdbcConnection
    Private EPRtype As RaltaZa.Enumerations.EPRtypes
    Private dbWM As DAO.Database, tdfWMtab As TableDef
    Private recWMDiab, recWMDiag, recWM00015 As DAO.Recordset
    Private recWM00023, recWM00060, recWM00092 As DAO.Recordset
    Private tdfIDtab As TableDef
    Private recIDDiab, recIDKart, recIDDiag, recIDLab, recIDMed As DAO.Recordset
    Public dbNOKL2skj As DAO.Database, SkjemaFil As String
    Private recSkjema As DAO.Recordset
    Private strDBDiabNavn As String
    Public strRappDBNavn As String
    Public dictHPR As New Dictionary(Of String, String)
    Private MinPrFil As String
    Public IantLoops As Integer
    Public rapp3dictionary As New Dictionary(Of String, Double)
    Public strOverskriftFraDato As String, strOverskriftTilDato As String
    Public AnalyseNavnSamling As clsAnalyseNavn
    Public LabSamling As clsLabPerson
    Public BrukerSamling As clsBrukere

    Public JournalOmr As String, strDataPath As String
    Public JournalOmr1 As String, JournalOmrX As String
    Public InfodocOmr As String, DataBaseAlias As String
    Private WMOmr As String
    Public DormelixOmr As String, ProgramOmr As String
    Private LogoOmr As String
    Public DataBaseOmr As String, BinOmr As String, TempOmr As String, PeldevioDatOmr As String
    Public InterbaseAdr As String, AktueltVindu As Object
    Dim Msg As String
    Public SQLsetn As String
    Public DatoFraBygg, DatoTilBygg As Date
    Public ByggFraDatoAcc, ByggTilDatoAcc As String
    Public ByggFraDato, ByggTilDato, GruppeID As String
    Public BrSign, BrID As String, BrukerNrStr As String, Stjerne As String
    Public ByggDatoID, FantDato As Date, blnByggAvbrutt As Boolean
    Private dbDormelix As DAO.Database, XPasID As Integer, XPasIDstr As String
    Private strLoggOmr, strLoggFil As String, LoggFilNr As Integer
    Private GmlDato As Date
    Private blnAvsluttet As Boolean, XRegDato As Date
    Public XEndrDato As Date
    Private XAvsluttDato As Date, XEkstern As Boolean
    Private XDiabType, XDAar, XAarNaa, XVarighet As Integer
    Public XSign As String, XNavn As String
    Private XPasInit As String
    Public XFDato As Date

    Public AldMnd As Integer
    Private XKjonnNum As Integer
    Public XKjonn As String
    Private strVersjon As String
    Public blnPapir As Boolean, blnPasListe As Boolean
    Public blnPasTabell As Boolean, blnSammendrag As Boolean, blnHelsenett As Boolean
    Public blnMinnePinne As Boolean

    Public ConnectionInfo As String
    Private ConnSetn As String
    Private ConnIP As OleDbConnection, recIPBrukere As OleDbDataReader
    Private ConnW3, ConnW3A As OleDbConnection, recW3Brukere As OleDbDataReader
    Public dbUsername As String 'kan være brukt, må legges til ved start

    Private cmdOleDB As OleDbCommand
    Private PDato As Date, XProveID As Integer, XProveTxt, XProveSvar As String
    Private sinXverdi As Single, XHdl As Single

    Public Lind As Short
    Private Xind As Short, strAlbumin As String
    Private XHoyde, XVekt, XBMI As Single, XFastM, XFast1M As String
    Private XMPrio As Short, PrioInd, FastMInd, FastMAnt As Short
    Private XATCNr, XATC14, XATC5 As String, XRefPkt As Integer, strRefPkt As String
    Private blnFastMed, blnInsulin, blnBiguan, blnSU As Boolean
    Private blnGlucosidase, blnDyslipidaemia, blnAndreDiabTabl As Boolean, blnMedP12 As Boolean
    Private XPasDiag, XPasDiab As Integer, kPos1, kPos2 As Short
    Private Const ManglerKontorID As String = "VALNEVIK' KontorID er ikke registrert for kontoret." & vbCrLf &
    "Den trengs når diabetesrapport skal sendes inn." & vbCrLf &
    "Kjøringen må derfor avbrytes." & vbCrLf & vbCrLf &
    "Før du prøver igjen, finn kontorID'en, et nummer med" & vbCrLf &
    "inntil 4 sifre som kontoret har fått fra VALNEVIK." & vbCrLf &
    "Trykk så 'START' i nedre venstre hjørne av skjermen, og velg 'Alle programmer'." & vbCrLf &
    "Velg så 'VALNEVIK Klinikk for xxx (ditt journalsystem)'." & vbCrLf &
    "Velg deretter 'VALNEVIK laboratorienummer'." & vbCrLf &
    "I vinduet du får opp, tast inn nummeret, og avslutt." & vbCrLf & vbCrLf &
    "Så kan du starte dette programmet (diabetes-innsending) på nytt." & vbCrLf

    ''' <summary>
    ''' MM1 to MM4 are fragments of one error text about writing to the memory stick, meant to be
    ''' joined in order: MM1 starts the list of possible causes, MM2 continues it, MM3 asks the user
    ''' to retry and MM4 explains Cancel.
    ''' </summary>
    Private Const MM1 As String = "En feil har oppstått ved skriving til minnepinnen." & vbCrLf &
             "Mulige årsaker:" & vbCrLf & vbCrLf &
             " * Minnepinnen er ikke satt på plass" & vbCrLf
    Private Const MM2 As String = " * Minnepinnen er skrivebeskyttet" & vbCrLf &
            " * Minnepinnen er ikke en VALNEVIK-pinne for dette formålet" & vbCrLf &
            " * Minnepinnen er ødelagt (fysisk feil)" & vbCrLf & vbCrLf
    Private Const MM3 As String = "Sjekk om noe av dette kan være tilfelle, og prøv" & vbCrLf &
            "eventuelt en annen minnepinne. Trykk så OK for nytt forsøk." & vbCrLf & vbCrLf
    Private Const MM4 As String = "Trykker du Avbryt/CANCEL avbrytes kjøringen," & vbCrLf &
                "og data skrives ikke til minnepinnen."


    ''' <summary>
    ''' Ends with "PAT_ID = ", so a patient id must be appended before the statement can run.
    ''' </summary>
    Private Const SQL1 As String = "SELECT PAT_DOB, PAT_LASTNAME, PAT_FIRSTNAME, PAT_SEX, USER_ID FROM PATIENT WHERE PAT_ID = "

    Private Const SQL_ListePas As String = "SELECT PAT_ID, MARK_ID FROM PAT_MARK WHERE MARK_ID = 7 AND PAT_ID = "

    Public SQLserverName, DatabaseName As String

    ''' <summary>
    ''' Comma-separated ATC code lists with a comma at both ends, so a search for a code wrapped in
    ''' commas matches whole entries only and not a prefix of a longer code.
    ''' </summary>
    Private Const AlleATC3 As String = ",C10,C02,C03,C07,C08,C09,"
    Private Const AlleATC4 As String = ",A10A,"
    Private Const AlleATC5 As String = ",A10BB,A10BG,A10BH,"
    Private Const AlleATCX1 As String = ",A10BX02,A10BX03,A10BF01,A10BA02,A10BD02,A10BD03,A10BD05,A10BD07,A10BD07,A10BD08,A10BD10,A10BD11,A10BD15,A10BD04,A10BD06,"
    Private Const AlleATCX2 As String = ",A10BD09,A10BX04,A10BX07,A10BX10,A10BX09,A10BX12,B01AC04,B01AC05,B01AC06,B01AC07,B01AC22,B01AC24,B01AC30,B01AE07,"

    ''' <summary>
    ''' Parallel per-patient arrays with 101 slots each (indexes 0 to 100); the same index refers to
    ''' the same patient across DPasid, DPasIDstr, DFDato, DKjonn, DFastLege and DSkjema.
    ''' </summary>
    Private DPasid(100) As Integer
    Private DPasIDstr(100), DFDato(100), DKjonn(100), DFastLege(100) As String, DSkjema(100) As String
    ''' <summary>
    ''' WHERE-clause fragment selecting diagnosis T89 or T90, or any code starting with E10 to E14,
    ''' against a column named ICPCNR.
    ''' </summary>
    Private strSamtykke As String = " ", strDiagBet As String = "(ICPCNR = 'T89' OR ICPCNR = 'T90' OR ICPCNR LIKE 'E10%' OR ICPCNR LIKE 'E11%' OR ICPCNR LIKE 'E12%' OR ICPCNR LIKE 'E13%' OR ICPCNR LIKE 'E14%')"
    Private strDiabType As String = " "
    ''' <summary>
    ''' The same diagnosis filter as strDiagBet, rewritten for each source's column name: DIAG_CODE,
    ''' jd.VALUE and D.diagnoseCode.
    ''' </summary>
    Private strDiagBetPV As String = "(DIAG_CODE = 'T89' OR DIAG_CODE = 'T90' OR DIAG_CODE LIKE 'E10%' OR DIAG_CODE LIKE 'E11%' OR DIAG_CODE LIKE 'E12%' OR DIAG_CODE LIKE 'E13%' OR DIAG_CODE LIKE 'E14%')"
    Private strDiagBetIP As String = "(jd.VALUE = 'T89' OR jd.VALUE = 'T90' OR jd.VALUE LIKE 'E10%' OR jd.VALUE LIKE 'E11%' OR jd.VALUE LIKE 'E12%' OR jd.VALUE LIKE 'E13%' OR jd.VALUE LIKE 'E14%')"
    Private strDiagBetW3 As String = "(D.diagnoseCode = 'T89' OR D.diagnoseCode = 'T90' OR D.diagnoseCode LIKE 'E10%' OR D.diagnoseCode LIKE 'E11%' OR D.diagnoseCode LIKE 'E12%' OR D.diagnoseCode LIKE 'E13%' OR D.diagnoseCode LIKE 'E14%')"
    Public Const ForceDisconnect As Integer = &H1
    Public Const RESOURCETYPE_DISK = &H1&
    Private Const ERROR_BAD_NETPATH As Long = 53
    Private Const ERROR_NETWORK_ACCESS_DENIED As Long = 65
    Private Const ERROR_INVALID_PASSWORD = 86&
    Private Const ERROR_NETWORK_BUSY As Long = 54

    Public blnRoSaModus As Boolean = False
    Public blnTest As Boolean = False
    ''' <summary>
    ''' A bare file name: GetPrivateProfileString looks for a file without a path in the Windows
    ''' directory, not in the current directory.
    ''' </summary>
    Public DormelixIniPath As String = "Dormelix.ini"
    Public I3 As String = ""

    ''' <summary>
    ''' Returns "" when the key is missing or empty, because the API then copies zero characters.
    ''' Values longer than 254 characters come back cut short, since the 255-character buffer also
    ''' has to hold the terminating null.
    ''' </summary>
    Public Function LesIniFile(ByVal strIniFile As String, ByVal strSECTION As String,
                                      ByVal strKey As String) As String

        ' Read a value from strSection and strKey in strIniFile and return it.
        Dim sRet As String
        Dim pos As Short
        Dim s As String

        Dim lSize As Integer, sDef As String
        Dim sWork As String

        ' The API writes into this existing string, so it must already be 255 characters long to
        ' match lSize.
        sWork = Space(255)
        lSize = 255
        sDef = ""


        ' The return value is the number of characters copied, excluding the null.
        If GetPrivateProfileString(strSECTION, strKey, sDef, sWork,
                             lSize, strIniFile) > 0 Then
            s = sWork
            sRet = s
            ' Everything from the first null onward is left over from the space-filled buffer and
            ' is dropped; RTrim then removes trailing spaces from the value itself.
            pos = CShort(InStr(sRet, vbNullChar))
            If pos > 0 Then sRet = Strings.Left(sRet, pos - 1)
            sRet = RTrim(sRet)
        Else
            sRet = ""
        End If

        LesIniFile = sRet

    End Function

    ''' <summary>
    ''' Writes through the IniFile class; any exception is shown in a critical message box and not
    ''' passed to the caller.
    ''' </summary>
    Public Sub SkrivIniFile(ByVal strIniFile As String, ByVal strSection As String,
                                          ByVal strKey As String, ByVal strValue As String)
        Try


            Dim objIniFile As IniFile = New IniFile(strIniFile)
            objIniFile.WriteString(strSection, strKey, strValue)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Win32 calls from mpr.dll that connect and disconnect a network resource. The password, user
    ''' name and resource name are marshalled as by-reference VB strings.
    ''' </summary>
    Public Declare Function WNetAddConnection2 Lib "mpr.dll" Alias "WNetAddConnection2A" (ByRef lpNetResource As NETRESOURCE,
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpPassword As String,
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpUserName As String,
    ByVal dwFlags As Integer) As Integer

    Public Declare Function WNetCancelConnection2 Lib "mpr" Alias "WNetCancelConnection2A" (
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpName As String,
    ByVal dwFlags As Integer,
    ByVal fForce As Integer) As Integer


    ''' <summary>
    ''' Returns True at once when no signature is set and Stjerne is "*". In any other case the
    ''' result is a lookup of BrSign among the configured users.
    ''' </summary>
    Public Function FinnesSign() As Boolean
        If BrSign = "" And Stjerne = "*" Then
            FinnesSign = True
            Exit Function
        End If
        ' When an InterbaseAdr was read, the answer comes from SX_BrukerNR and counts as found if
        ' that call returns anything other than a single space.
        If InterbaseAdr <> "" Then Return SX_BrukerNR(BrSign, True) <> " "
        Dim Msg As String
        Dim EndreDatabasenavn, OKknapp, Tomdatabase, FinnesFilen As Boolean
        Dim Params As String, recParams As DAO.Recordset, tdfParams As DAO.TableDef

        Dim SQLAvD As String
        Dim DiabRappOK As Boolean
        Dim recLabInfoLes, recOLRapp As System.Data.OleDb.OleDbDataReader

        DiabRappOK = False

        EndreDatabasenavn = False : Tomdatabase = False
        Dim tmp As String = " "

        OKknapp = False
        FinnesFilen = False

        FinnesSign = False

        Dim recIP As System.Data.OleDb.OleDbDataReader
        Dim recLUS As System.Data.OleDb.OleDbDataReader
        Dim ConnLUS As OleDbConnection
        Dim blnFant As Boolean
        Dim redSign As System.Data.OleDb.OleDbDataReader

        Dim dbFunnet As Boolean

        Dim i As Integer

        dbFunnet = False


        SQLsetn = "select b.SIGNATURE, a.IDENTIFIKASJON from IDSYS.REGKONTAKT a, IDSYS.SYSUSER b where a.RegKontaktID = b.RegContact_ID "
        ' Needs ConnIP to have been assigned by FinnOmr; FinnOmr leaves it closed, so it is opened
        ' here when needed.
        If ConnIP.State = ConnectionState.Closed Then ConnIP.Open()
        cmdOleDB = New OleDbCommand(SQLsetn, ConnIP)
        recIPBrukere = cmdOleDB.ExecuteReader
        blnFant = False
        Do While recIPBrukere.Read
            If Not IsDBNull(recIPBrukere!Signature) Then
                ' The stored signature is trimmed and upper-cased but BrSign is not, so BrSign
                ' must already be upper case and unpadded to match. The loop stops at the first
                ' match.
                If Trim(UCase(recIPBrukere!Signature)) = BrSign Then
                    blnFant = True
                    Exit Do
                End If
            End If
        Loop
        ' Reader and connection are closed on both the found and not-found paths, so the next
        ' caller again finds ConnIP closed.
        recIPBrukere.Close()
        recIPBrukere = Nothing
        If ConnIP.State = ConnectionState.Open Then ConnIP.Close()
        Return blnFant


    End Function

    ''' <summary>
    ''' Fills the folder fields from DormelixIniPath, checks that the forms database opens, and for
    ''' non-SXserver installs assigns ConnIP and checks that the user query runs. Every folder field
    ''' is reset first, so a repeated call does not keep values from an earlier configuration.
    ''' </summary>
    Public Sub FinnOmr()

        Dim sOmr As String, I As Short, k As Integer
        Dim FilOmr As String
        Dim Msg As String
        Dim Ok As Boolean
        Dim FinnesUaOgSzFil, FinnesAaOgAzFil As Boolean
        Dim FinnesUbOgSzFil, FinnesBaOgAzFil As Boolean
        Dim DiaglisteNavn As String

        JournalOmr = "" : DormelixOmr = "" : PeldevioDatOmr = "" : InfodocOmr = "" : ProgramOmr = ""
        InterbaseAdr = "" : DataBaseAlias = ""

        Dim hKeySubKey As RegistryKey

        Ok = False
        Dim EPRMedDB As Boolean = False

        Dim NODB As Boolean = False


        Ok = True

        ' [IDserver] values are read first; when [SXserver] has a DBFil, ServerDir and
        ' LocalNOKLUSdir are read again from that section and replace them.
        JournalOmr = LesIniFile(DormelixIniPath, "IDserver", "ServerDir")
        ProgramOmr = LesIniFile(DormelixIniPath, "IDserver", "LocalNOKLUSdir")
        SQLserverName = LesIniFile(DormelixIniPath, "IDserver", "SQLserverName")
        DatabaseName = LesIniFile(DormelixIniPath, "IDserver", "DatabaseName")
        I3 = LesIniFile(DormelixIniPath, "IDserver", "I3")
        ' A System X install has [SXserver] instead, with its Interbase database in DBFil.
        InterbaseAdr = LesIniFile(DormelixIniPath, "SXserver", "DBFil")
        If InterbaseAdr <> "" Then
            JournalOmr = LesIniFile(DormelixIniPath, "SXserver", "ServerDir")
            ProgramOmr = LesIniFile(DormelixIniPath, "SXserver", "LocalNOKLUSdir")
        End If

        If JournalOmr = "" Then
            JournalOmr = System.IO.Directory.GetCurrentDirectory
            ' Falls back to the current directory up to "\Dormelix", matched case-insensitively;
            ' e.g. "C:\Prog\Dormelix\Bin" gives "C:\Prog".
            I = CShort(InStr(1, JournalOmr, "\Dormelix", CompareMethod.Text))
            If I > 0 Then JournalOmr = Strings.Left(JournalOmr, I - 1)
        End If
        JournalOmr = JournalOmr.Trim
        If Len(JournalOmr) > 0 Then
            ' A trailing backslash is removed so the "\Data" and "\Dormelix" added later don't
            ' produce a double backslash.
            If Right$(JournalOmr, 1) = "\" Then
                JournalOmr = Strings.Left(JournalOmr, Len(JournalOmr) - 1)
            End If
        End If

        DormelixOmr = ""
        ' DormelixOmr is taken from JournalOmr before the "\Data;" suffix is added further down;
        ' that later step changes JournalOmr's meaning and would spoil this value.
        If Not JournalOmr = "" Then DormelixOmr = JournalOmr

        ' Longer paths always get "\Dormelix" unless they already end with it. A short value such
        ' as "D:" keeps its form only if "D:\Data\Nokl2Skj.mdb" exists; otherwise it becomes
        ' "D:\Dormelix".
        If DormelixOmr.Length > 3 Then
            If Right$(LCase(DormelixOmr), 9) <> "\dormelix" Then
                DormelixOmr = DormelixOmr + "\Dormelix"
            End If
        Else
            If System.IO.File.Exists(DormelixOmr + "\Data\Nokl2Skj.mdb") Then
            Else
                If Right$(LCase(DormelixOmr), 9) <> "\dormelix" Then
                    DormelixOmr = DormelixOmr + "\Dormelix"
                End If
            End If
        End If

        FilOmr = ""
        DataBaseOmr = ""
        ' Example: DormelixOmr "C:\Prog\Dormelix" gives DataBaseOmr "C:\Prog\Dormelix\Data" and
        ' FilOmr "C:\Prog\Dormelix\Data\NOKL2skj.mdb", which is also stored in SkjemaFil.
        If Not DormelixOmr = "" Then DataBaseOmr = DormelixOmr + "\"
        DataBaseOmr = DataBaseOmr + "Data"
        FilOmr = DataBaseOmr + "\NOKL2skj.mdb"

        If Not JournalOmr = "" Then
            ' JournalOmr "C:\Prog" gives strDataPath "C:\Prog\Data", and JournalOmr itself becomes
            ' "C:\Prog\Data;" with a trailing semicolon.
            strDataPath = JournalOmr + "\" + "Data"
            JournalOmr += "\Data;"
        End If

        ' If no program folder was read, LogoOmr and BinOmr are not reset here and keep their
        ' previous values.
        If Not ProgramOmr = "" Then
            LogoOmr = ProgramOmr + "\Bilder"
            BinOmr = ProgramOmr + "\Bin"
        End If

        SkjemaFil = FilOmr

        '------------------------------------------------------------------------------------------------
        '   Sjekke om NOKL2SKJ.MDB finnes, og åpne den
        '------------------------------------------------------------------------------------------------

        Try
            ' Acts only as a check that the database can be opened. Failures are swallowed, the
            ' Finally block closes it again, and only wrk stays set afterwards.
            Dim dbEngine As New DAO.DBEngine
            wrk = dbEngine.Workspaces(0)
            dbNOKL2skj = wrk.OpenDatabase(FilOmr, False, Missing.Value, Missing.Value)
        Catch exDBNOKL2SKJ As Exception
            Dim xx As String = ""
        Finally
            ' This inner Try absorbs the error raised when Close is called on a database that
            ' never opened.
            Try
                dbNOKL2skj.Close()
                dbNOKL2skj = Nothing
            Catch exFinally As Exception

            End Try
        End Try

        Dim BrukeIP As Boolean = True
        ' System X has no Infodoc users to look up: FinnesSign reads its BRUKERE.
        If InterbaseAdr <> "" Then Exit Sub

        ' ConnIP is assigned only past the SXserver exit, so on those installs it keeps whatever
        ' it held before.
        ConnIP = GetInfodocConnection()

        SQLsetn = "SELECT b.Signature, a.Identifikasjon FROM IDSYS.REGKONTAKT a " &
                    "INNER JOIN IDSYS.SYSUSER b ON a.RegKontaktID = b.RegContact_Id "
        Dim recBrukereID As System.Data.OleDb.OleDbDataReader
        ' A connection or query error is reported together with the SQL text, and the method ends
        ' there, leaving the connection in whatever state the failure left it.
        Try
            If ConnIP.State = ConnectionState.Closed Then ConnIP.Open()
            Dim CmdOleDB1 As OleDbCommand = New OleDbCommand(SQLsetn, ConnIP)
            recBrukereID = CmdOleDB1.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString + vbCrLf + "Failing query: " + vbCrLf + SQLsetn, vbOKOnly + vbCritical, "VALNEVIK rapport/innsending")
            Exit Sub
        End Try
        ' No rows are read; a successful ExecuteReader is the whole test, and the connection is
        ' closed again for later callers.
        recBrukereID.Close()
        recBrukereID = Nothing
        If ConnIP.State = ConnectionState.Open Then ConnIP.Close()

        Dim blnFant As Boolean = False


    End Sub

    ''' <summary>
    ''' The connection to Infodoc Plenario's SQL Server that FinnOmr has read from [IDserver]
    ''' (SQLserverName, DatabaseName), with the Windows logon. It is not opened here: the callers open it.
    ''' </summary>
    Public Function GetInfodocConnection() As OleDbConnection
        ' Each call builds a new connection object. FinnOmr, FinnesSign and
        ' ForberedLesJournalsystem share one connection only because it is stored in ConnIP.
        Return New OleDbConnection("Provider=SQLOLEDB;Data Source=" & SQLserverName & ";Initial Catalog=" & DatabaseName & ";Integrated Security=SSPI;")
    End Function


    ''' <summary>
    ''' Sets EPRtype, builds connOdbc from the server and database names that FinnOmr read, and
    ''' points connOleDb at the same object as ConnIP, so FinnOmr must have run first.
    ''' </summary>
    Public Sub ForberedLesJournalsystem()

        Dim SQLAnalyse As String
        Dim ODBCcallStr As String
        Dim recAnalyseNavn As DAO.Recordset

        Dim recLabInfo, recPRINorm, rec00015 As DAO.Recordset

        Dim recAnalyseTxt1 As System.Data.OleDb.OleDbDataReader

        Dim recOLRapp As DAO.Recordset

        Dim recIDGruppeDef As DAO.Recordset
        Dim blnOK As Boolean = False
        Dim blnQueryOK As Boolean = False

        Dim blnQueryFeilet As Boolean = False, ODBCcallLab As String = ""

        Dim LabinfoMld As Boolean = False

        Dim blnAvluttet As Boolean = False
        Dim ODBC_ON_Rapp As Boolean = False

        Dim MDBExists As Boolean = False
        Dim MDBNoExists As Boolean = False

        EPRtype = RaltaZa.Enumerations.EPRtypes.Infodoc

        Dim usernameIDsys As String = ""

        Dim blnIPopen As Boolean = False

        Dim blnW3Dbopen As Boolean = False

        'configure ODBC connection to Infodoc Plus
        Dim blnODBCEprOpen As Boolean = False

        Dim hostID As String = SQLserverName
        Dim dbName As String = DatabaseName
        Dim username As String
        Dim pass As String

        Dim recNOKDBase As DAO.Recordset = Nothing

        Dim RecWM00015 As DAO.Recordset
        Dim CmdOlesql As OleDbCommand
        Dim recIPOLE As OleDbDataReader
        Dim LabID As String

        Dim blnIDsys As Boolean = False

        Dim blnIPopen1 As Boolean = False

        Dim Errorenr As Short

        Dim Msg As String
        Dim blnFunnet As Boolean = False

        Try
        Catch exODBCEPR As Exception
        Finally

        End Try

        '--------------------------------------------------------------------
        'configure ODBC connection to Infodoc Plus
        '--------------------------------------------------------------------
        connOdbc = Functions.EPRDatabaseRelated.Generic.SetOdbcConnection(EPRtype, hostID, dbName, username, pass)

        'configure OleDb connection to Infodoc Plus
        connOleDb = ConnIP

        Exit Sub

    End Sub


    ''' <summary>
    ''' 31 slots each (indexes 0 to 30); a name and its priority share the same index.
    ''' </summary>
    Private FastMNavn(30) As String, FastMPrio(30) As Short
    Public strSenterID As String
    Private DAntPas As Integer
    Private strPraksisNavn, strSisteLabSign, strSisteLabHPR, strSisteLabFnr As String
    Private strSisteMedFnr As String, strSisteMedSign, strSisteMedHPR As String
    ''' <summary>
    ''' LabID, IDLabNavn, LabDato and LabSvar are parallel arrays of 14 entries (indexes 0 to 13),
    ''' matched by index.
    ''' </summary>
    Public LabID(13), IDLabNavn(13) As String
    Private LabDato(13) As Date, LabSvar(13) As String

    Private strFnr As String
    Public strAarSistSkrevet As String, strDatoSistSkrevet As String
    Dim varXDato As Object
    Private blnFantPas As Boolean
    Public blnListePas As Boolean

    Public XKartUserID As String
    Public blnXML As Boolean
    Public XMLFilNavn, XMLFilNavn1, XMLFilNavn2, XMLFilNavn3, XMLFilNavn4, XMLFilNavn5, XMLFilNavn6 As String
    Public fn As Short
    Private fn1, fn2, fn3, fn4, fn5, fn6 As Short


    ''' <summary>
    ''' Creates the log folder under the common application data folder, deletes old logs, then
    ''' opens a new file named with the current timestamp. Any failure only shows a message box, so
    ''' logging can be missing while the run goes on.
    ''' </summary>
    Public Sub StartLoggFil()
        Try
            Dim NNavn As String
            ' A name down to the second, such as "DiabRappLogg" followed by 14 digits, so runs
            ' started in different seconds never share a file.
            NNavn = Now.ToString("yyyyMMddHHmmss")
            strLoggOmr = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Dormelix\DiabRappLogg"

            System.IO.Directory.CreateDirectory(strLoggOmr)
            ' Old logs are removed before the new file exists, so the new file is never checked.
            SlettLoggFiler()

            strLoggFil = strLoggOmr & "\DiabRappLogg" & NNavn & ".txt"
            ' The number is kept in LoggFilNr so that LoggStatus and LukkLoggFil write to and
            ' close this same file.
            LoggFilNr = FreeFile + 25
            FileOpen(LoggFilNr, strLoggFil, OpenMode.Output)
            LoggStatus("Loggfil åpnet")

        Catch ex As Exception
            MsgBox("Feilet ved åpning av loggfil")
        End Try
    End Sub


    ''' <summary>
    ''' Deletes files in strLoggOmr whose name date is 14 or more days before today. StartLoggFil
    ''' sets strLoggOmr and creates the folder before calling this.
    ''' </summary>
    Public Sub SlettLoggFiler()
        'Slett gamle loggfiler som er mer enn to uker gamle
        Dim LFiler() As String = System.IO.Directory.GetFiles(strLoggOmr)
        Dim FilNavn As String
        Dim XFNavn As String
        Dim LoggDato As Date

        Try
            For Each FilNavn In LFiler
                Try
                    ' Takes the 8 characters after "\DiabRappLogg" (13 characters long), which is
                    ' the yyyyMMdd part of the timestamp.
                    XFNavn = FilNavn.Substring(FilNavn.LastIndexOf("\DiabRappLogg") + 13, 8)
                    ' Rearranges yyyyMMdd into MM/dd/yyyy so the en-US format in nfe can parse it.
                    ' A name that is too short or does not parse throws, and that file is skipped.
                    XFNavn = XFNavn.Substring(4, 2) & "/" & XFNavn.Substring(6, 2) & "/" & XFNavn.Substring(0, 4)
                    LoggDato = Date.Parse(XFNavn, nfe)
                    ' DateDiff from now to the file date is negative for past dates; -14 or lower
                    ' means two weeks or older, while a file from 13 days ago gives -13 and is
                    ' kept.
                    If DateDiff(DateInterval.Day, Now, LoggDato) < -13 Then
                        Kill(FilNavn)
                    End If
                Catch ex As Exception

                End Try

            Next
        Catch ex As Exception

        End Try

    End Sub


    Public Logging As Boolean = False

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Sub LoggStatus(ByVal Message As String)
        If Logging Then
            Try
                ' Print adds no line break, so vbCrLf ends each entry. Write errors, for example
                ' when the file never opened, are swallowed.
                Print(LoggFilNr, Now.ToString("dd.MM.yyyy HH:mm:ss") & "  " & Message & (vbCrLf))
            Catch ex As Exception

            End Try
        End If
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Sub LukkLoggFil()
        Try
            FileClose(LoggFilNr)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' en-US with user overrides turned off, so the month/day/year parse in SlettLoggFiler does not
    ''' depend on the machine's regional settings.
    ''' </summary>
    Dim nfe As System.Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo("en-US", False).DateTimeFormat

    Public Avbryt As Boolean = False
    Public Const DummyDato As Date = #1/1/2050#
    Public TestMode As Boolean = False
#Region "Data for samleverdier"
    ''' <summary>
    ''' Parallel arrays of 16 entries (indexes 0 to 15) holding a count, a sum and a table name for
    ''' each position.
    ''' </summary>
    Public SamleAntall(15) As Integer
    Public SamleSumVerdi(15) As Single
    Public SamleTabNavn(15) As String
#End Region

End Module 'modFellesRappInnsend
