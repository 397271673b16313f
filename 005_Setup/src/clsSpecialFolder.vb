' Turns a CSIDL shell folder identifier into a path string by calling the ANSI
' SHGetSpecialFolderPath export of shell32 with a fixed-size buffer. The enum gives names to the
' CSIDL values, and GetSpecialFolderLocation passes the chosen value straight to the shell.
' clsConfigFunctions uses it to find the all-users desktop and start menu.
Imports System.Text
Imports System.Runtime.InteropServices
Public Class clsSpecialFolder

    'Den funktion der skaber API skabeløn til at hente special lokationer.
    Private Declare Function SHGetSpecialFolderPath Lib "SHELL32.DLL" Alias "SHGetSpecialFolderPathA" _
    (ByVal hWndOwner As IntPtr, ByVal lpszPath As System.Text.StringBuilder, _
    ByVal nFolder As Integer, ByVal fCreate As Boolean) As Integer


    ''' <summary>
    ''' FLAG_ members are high-byte option bits rather than folders; FLAG_MASK (&amp;HFF00) covers
    ''' them, so every folder value fits in the low byte.
    ''' </summary>
    Public Enum CSIDL As Integer

        ADMINTOOLS = &H30
        ALTSTARTUP = &H1D
        APPDATA = &H1A
        BITBUCKET = &HA
        CDBURN_AREA = &H3B
        COMMON_ADMINTOOLS = &H2F
        COMMON_ALTSTARTUP = &H1E
        COMMON_APPDATA = &H23
        COMMON_DESKTOPDIRECTORY = &H19
        COMMON_DOCUMENTS = &H2E
        COMMON_FAVORITES = &H1F
        COMMON_MUSIC = 53 ' 35 hex
        COMMON_OEM_LINKS = 58
        COMMON_PICTURES = 54  ' 36 hex
        COMMON_PROGRAMS = 23
        COMMON_STARTMENU = &H16
        COMMON_STARTUP = &H18
        COMMON_TEMPLATES = &H2D
        COMMON_VIDEO = 55 ' 37 hex
        COMPUTERSNEARME = 61
        CONNECTIONS = &H31
        CONTROLS = 3
        COOKIES = 33
        DESKTOP = 0
        DESKTOPDIRECTORY = &H10
        DRIVES = 17
        FAVORITES = 6
        FLAG_CREATE = &H8000
        FLAG_DONT_VERIFY = &H4000
        FLAG_MASK = &HFF00
        FLAG_NO_ALIAS = &H1000
        FLAG_PER_USER_INIT = &H800
        FONTS = &H14
        HISTORY = 34
        INTERNET = 1
        INTERNET_CACHE = 32
        LOCAL_APPDATA = 28
        MYDOCUMENTS = 12
        MYMUSIC = 13
        MYPICTURES = 39
        MYVIDEO = 14
        NETHOOD = 19
        NETWORK = &H12
        PERSONAL = 5
        PRINTERS = 4
        PRINTHOOD = 27
        PROFILE = 40
        PROGRAM_FILES = 38
        PROGRAM_FILES_COMMON = 43
        PROGRAM_FILES_COMMONX86 = 44
        PROGRAM_FILESX86 = 42
        PROGRAMS = 2
        RECENT = 8
        RESOURCES = 56
        RESOURCES_LOCALIZED = 57
        SENDTO = 9
        STARTMENU = 11
        STARTUP = 7
        SYSTEM = 37
        SYSTEMX86 = 41
        TEMPLATES = 21
        WINDOWS = 36
    End Enum


    Public Function GetSpecialFolderLocation(ByVal cID As CSIDL) As String
        ' Denne funktion returnere en specialfolders lokation som en string.
        Dim sPath As StringBuilder
        ' Capacity 500 leaves the shell room to write the path; the single space is what remains
        ' if nothing is written.
        sPath = New StringBuilder(" ", 500)


        Dim ret As Integer
        ' A zero owner handle means no window is shown, and fCreate False means a missing folder
        ' is not created.
        ret = SHGetSpecialFolderPath(IntPtr.Zero, sPath, cID, False)
        ' Failure is only logged to debug output, and the caller still gets the buffer text.
        If ret = 0 Then
            System.Diagnostics.Debug.WriteLine(Marshal.GetLastWin32Error())
        End If
        Return sPath.ToString()
    End Function
End Class
