' Keeps program-wide state for the diabetes form in Public module members, so any code in the
' project reads and writes the same values without passing them around. The state covers DAO,
' ODBC, ADO and OLE DB data handles, the current patient's identity, the latest measured values
' with their dates, target values, editing flags and fixed-size string work arrays. It also
' declares user32 and gdi32 entry points for finding, raising, focusing and positioning windows
' and for copying pixels, with the SetWindowPos flag constants. The module has no methods, so the
' connection and recordset handles stay Nothing until code elsewhere assigns them.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Data.Odbc
Imports System.Data.SqlClient

Partial Public Module modSkjSjekk
    '  Dette programmet leser allerede innlagte parametere fra den
    '  aktuelle journal/dormelixbase's Params tabell, samt EDB-tabellen,
    'og legger dette i aktuelt skjema...


    Public Const Logging = True 'Settes til True for å starte Loggfunksjon

    ''' <summary>
    ''' The window-name parameter is typed Integer, so callers can pass 0 as a null pointer and
    ''' match on class name alone; the handle comes back as Integer.
    ''' </summary>
    Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassname As String, ByVal lpWindowName As Integer) As Integer
    ''' <summary>
    ''' Both this and SetFocus take IntPtr, so an Integer handle from FindWindow must be converted
    ''' to IntPtr before it is passed here.
    ''' </summary>
    Declare Function BringWindowToTop Lib "user32" (ByVal hwnd As IntPtr) As Boolean
    Declare Function SetFocus Lib "user32" (ByVal hwnd As IntPtr) As Integer

    ''' <summary>
    ''' Copies a rectangle of pixels from the source device context to the destination; dwRop
    ''' chooses the raster operation applied while copying.
    ''' </summary>
    Declare Function BitBlt Lib "gdi32.dll" (ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Long

    Public memoryImage As Bitmap
    ''' <summary>
    ''' These DAO objects are Nothing until assigned, so reading them before a database is opened
    ''' raises a NullReferenceException.
    ''' </summary>
    Public dbNOKL2skj As DAO.Database
    Public wrk As DAO.Workspace
    Public recPeldevioDiab As DAO.Recordset
    Public rstPas As DAO.Recordset

    ''' <summary>
    ''' Declared without a type, these three are Object and take whatever is assigned to them.
    ''' </summary>
    Public Sjekknavn
    Public LabelNavn
    Public Pre
    Public Ark As AxFPSpread.AxvaSpread
    Public InfodocParam As String


    ''' <summary>
    ''' In VB.NET the trailing As String applies to every name in the list, so all three are String.
    ''' The same holds for the other comma lists here.
    ''' </summary>
    Dim INInnFil, FilFraInfodoc, INExten As String
    Public INPasID As String
    Public FrameParam As String

    Dim DataBaseOmr As String
    Public DataBaseFil As String
    ''' <summary>
    ''' DormelixIniPath is a bare file name with no folder, so file access with it depends on the
    ''' process's current directory unless a folder is joined to it first.
    ''' </summary>
    Public JournalOmrUNC As String = "", DormelixIniPath As String = "Dormelix.ini", JournalOmr As String, DormelixOmr As String
    Dim LoggOmr As String


    Public pos As String
    Public TastNede As Short
    Public SystNum, DiasNum As Integer
    Public KtrSystBT, KtrDiasBT, MaalSystBT, MaalDiasBT As Short
    Public BokMerke, SisteSkjema, AapentSkjemaID, AapentSkjemaID_RoSa As Integer
    Public Editering, Historikk, RecTom, LagreAvslutt, EndreAvslutt, RecTemp As Boolean
    Public mPasID, mPasNavn, mPasKjonn, mHPR As String
    Public mFDato As Date
    Public SQLsetn As String, ValgText As String, FeilTeller As Short
    Dim Msg As String, NumSystBT, NumDiasBT As Integer
    Dim Klokketxt As String
    Dim blnPrintLogg As Boolean
    Public PrintNr As Short

    Public AppDocID As Integer  'Skal ikke være visible

    'Framework_sentral parametre skal hente info fra ehelse forretningsobjekt
    Public OperatorSign As String
    Public LegeSign As String

    Public blnStoppSkjema As Boolean

    Public blnRoykBr As Boolean

    Dim LtblNavn As String   'Navnet på L-tabellen

    Public recTmp As DAO.Recordset

    Public dblBackColor As Double
    Dim frxx As Short
    ' Sist målte parametre

    Public ctrControl As AxMBActiveLink.AxActiveLink

    Public CurrentControl As AxMBActiveLink.AxActiveLink
    Public ctrFrame As Control
    Public ctrPicture As Control
    Public AllowKillList As Boolean

    Public GmlDato As Date

    Public SistBT As String
    Public SistSyst As Integer
    Public SistKol As Single
    Public SistHdl As Single
    Public SistLdl As Single
    Public SistTrig As Single
    Public SistHbA1c As Single
    Public SistKreat As Short
    Public SistHoyde As Single
    Public SistVekt As Single
    Public SistAlbu As Single
    Public SistACR As Single
    Public SistAlbuTekst As String
    Public SistKolDato As Date
    Public SistHdlDato As Date
    Public SistLdlDato As Date
    Public SistTrigDato As Date
    Public SistHbA1cDato As Date
    Public SistKreatDato As Date
    Public SistBTdato As Date

    Dim XSkrevetDato As Date
    Dim tdfWMtab As DAO.TableDef

    Dim InterBaseAdr As String

    Public MaalHbA1c2, MaalVekt2, MaalTrigl2, MaalLDL2, MaalRatio2 As Double
    Public MaalSystBT2, MaalDiasBT2 As Integer

    Public HistorikkDatoer() As String
    Dim SkjemaValg As String
    Public Skjemaskifte As Boolean

    Public xblnEndret, TestMode, Testmode2 As Boolean   'Boolean variabel for å ta vare på om det er noen endringer eller ikke
    Public blnSkrivRappMelding, blnSkalLagre As Boolean
    Public DagensDato As Date

    Public Tekstnavn As TextBox    '< Standard textboks-kontrollelement (f.eks InnTekstBoks)
    Public SkjemaLege As String   '< Lege PSIS-kode
    Public SkjemaLegeHPR As String   '< Lege HPR-nummer
    Public SisteVektDato As Date  'Siste vektdato
    Public SisteHoydeDato As Date  'Siste høydedato
    Public SistACRDato As Date     'Siste ACR-dato
    Public InfodocStreng As String

    'ARBEIDSTABELLER
    Public xML0(72) As String
    ''' <summary>
    ''' The bound 72 is the upper index, so each of these arrays holds 73 strings, indexed 0 to 72.
    ''' </summary>
    Public xML1(72) As String

    Public xMLhistorikk(72) As String
    Public Avbryt As Boolean = False
    Public AutoTrigget As Boolean
    Public trd As Threading.Thread
    Private ThreadArguments As String

#Region "Diverse methods"
#End Region


    ''' <summary>
    ''' The hWndInsertAfter values are 0 (top), 1 (bottom), -1 (topmost) and -2 (not topmost). Flags
    ''' combine with Or, so SWP_NOMOVE Or SWP_NOSIZE gives &amp;H3 and changes only the z-order.
    ''' </summary>
    Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Public Const HWND_TOP As Short = 0
    Public Const HWND_BOTTOM As Short = 1
    Public Const HWND_NOTOPMOST As Short = -2
    Public Const HWND_TOPMOST As Short = -1
    Public Const SWP_FRAMECHANGED As Short = &H20S
    ''' <summary>
    ''' Same value as SWP_FRAMECHANGED. Win32 defines these two as aliases, as it does
    ''' SWP_NOREPOSITION and SWP_NOOWNERZORDER.
    ''' </summary>
    Public Const SWP_DRAWFRAME As Short = &H20S
    Public Const SWP_HIDEWINDOW As Short = &H80S
    Public Const SWP_NOACTIVATE As Short = &H10S
    Public Const SWP_NOCOPYBITS As Short = &H100S
    Public Const SWP_NOMOVE As Short = &H2S
    Public Const SWP_NOOWNERZORDER As Short = &H200S
    Public Const SWP_NOREDRAW As Short = &H8S
    Public Const SWP_NOREPOSITION As Short = &H200S
    Public Const SWP_NOSIZE As Short = &H1S
    Public Const SWP_NOZORDER As Short = &H4S
    Public Const SWP_SHOWWINDOW As Short = &H40S

    ''' <summary>
    ''' Chr(13) &amp; Chr(10) insert CR LF line breaks, and the trailing pair lets further text be
    ''' appended on a new line.
    ''' </summary>
    Private Const FeilM1 As String = "Journalsystemet må først være startet og vise" & Chr(13) & Chr(10) & "aktuell pasient, for at  diabetes-skjemaet skal virke!" & Chr(13) & Chr(10)

    ''' <summary>
    ''' VB date literals are always read month first, whatever the culture.
    ''' </summary>
    Private Const DummyDato As Date = #1/1/2050#

    Public dblDelay As Double = 50
    Public JaSvar As Boolean = False

    Public Avtale As String = ""
    Public Medarbeider As Boolean = False

    Public ProgramOmr As String
    Dim proc As Process
    Dim RunningProc As Process

    Public ODBCVisionConn As Odbc.OdbcConnection
    Public connSX As ADODB.Connection
    Public SkjemaDato As Date

    Public NyttSkjema As Boolean = False
    Public NyAarsKontroll As Boolean = False
    Public BekreftetS As Integer = 0
    Public BekreftetO As Integer = 0
    Public AktivtDagensBilde As String = "O"
    Public PreviousMessage As String = ""

    Public SQLserverName As String, DatabaseName As String


    Dim oConnOleDb As OleDb.OleDbConnection

    Public blnRosaModus As Boolean = False
    ''' <summary>
    ''' The New initializer runs when the module is first touched, so one shared frmRoSa exists from
    ''' then on. arRoSa2014 has 12 slots, indexed 0 to 11.
    ''' </summary>
    Public frmRosaInstance As New frmRoSa
    Public arRoSa2014(11) As String


    ''' <summary>
    ''' Passing False ignores the user's regional overrides, so these formats stay fixed on any
    ''' machine. The en-US one is Private, and the nb-NO one is Public.
    ''' </summary>
    Dim nfe As Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo( _
            "en-US", False).DateTimeFormat
    Public nfno As Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo( _
             "nb-NO", False).DateTimeFormat


    Public LoadedForms As Integer = 0

    Public RepeatCounter As Integer = 0


End Module
