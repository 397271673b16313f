' Searches the titles of top-level windows for one written by the host application and turns it
' into a parameter string. The HentCaptionTxt routines start from the first top-level window,
' which FindWindow returns when given no class and no title. They then step through the other
' windows with GetWindow and GW_HWNDNEXT, reading each title into a 256-character buffer. The walk
' stops when it wraps back to the start, when the handle is zero, or after 1000 steps. The
' variants differ only in which title pattern they accept and how they split it. Results are left
' in the shared FrameParam, and in LegeSign and Medarbeider for the W3 routines, so callers read
' these after the call; the W3 routines also return "patient#card#sign" with an optional name.
Imports System.Text
Module modLesCaptionPaaBilde

    Private CaptionNavn As String
    Private AntCaptions As Integer
    ' A DllImport, not a Declare: Declare hands its String arguments over by reference, and Mono's
    ' marshaller throws on the Nothing that asks for the first window.
    <Runtime.InteropServices.DllImport("user32", EntryPoint:="FindWindowA", CharSet:=Runtime.InteropServices.CharSet.Ansi)>
    Public Function FindWindow(ByVal lpClassname As String, ByVal lpWindowName As String) As IntPtr
    End Function
    ''' <summary>
    ''' Passed to GetWindow, this value asks for the window below the given one in Z order, which is
    ''' how the title scans step from window to window.
    ''' </summary>
    Public Const GW_HWNDNEXT As Integer = 2
    Declare Function TerminateProcess Lib "kernel32" (ByVal hProcess As Long, ByVal uExitCode As Long) As IntPtr
    Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Long) As IntPtr
    Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Long, ByVal dwMilliseconds As Long) As IntPtr
    Public Const WM_QUIT = 18
    Public Const WM_CLOSE = 16
    Public Const SYNCHRONIZE = &H100000
    Public Const NORMAL_PRIORITY_CLASS As Long = 32
    Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As Long, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As Long) As IntPtr
    Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Long, ByVal wMsg As Long, ByVal wParam As Long, ByVal lParam As Long) As IntPtr
    Declare Function GetNextWindow Lib "user32" Alias "GetWindow" (ByVal hWnd As IntPtr, ByVal wFlag As Integer) As IntPtr
    Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As Long, ByVal lpdwProcessID As Long) As Long
    Declare Function GetActiveWindow Lib "user32" () As IntPtr
    ''' <summary>
    ''' The Auto charset picks the ANSI or Unicode export at run time. GetWindowText copies at most
    ''' cch - 1 characters plus a terminator, so with the 256-capacity buffers used here any title
    ''' longer than 255 characters is cut short.
    ''' </summary>
    Public Declare Auto Function GetWindowText Lib "user32" Alias "GetWindowText" (ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal cch As Int32) As Int32
    Private hWnd(100) As String
    Private CaptionTxt(100) As String
    Public pInfo As PROCESS_INFORMATION
    Public Structure PROCESS_INFORMATION
        Dim hProcess As Long
        Dim hThread As Long
        Dim dwProcessId As Long
        Dim dwThreadId As Long
    End Structure
    Public sInfo As STARTUPINFO
    Public Structure STARTUPINFO
        Dim cb As Long
        Dim lpReserved As String
        Dim lpDesktop As String
        Dim lpTitle As String
        Dim dwX As Long
        Dim dwY As Long
        Dim dwXSize As Long
        Dim dwYSize As Long
        Dim dwXCountChars As Long
        Dim dwYCountChars As Long
        Dim dwFillAttribute As Long
        Dim dwFlags As Long
        Dim wShowWindow As Integer
        Dim cbReserved2 As Integer
        Dim lpReserved2 As Byte
        Dim hStdInput As Long
        Dim hStdOutput As Long
        Dim hStdError As Long
    End Structure
    Public sNull As String
    Private lngProcess As Long
    Private lngThread As Long
    Private lngProcessID As Long
    Private lngThreadID As Long
    Private lngReply As Long
    Public capNavn As String
    Public capFdato As String
    Public capPnr As String
    Public capBruker As String

    ''' <summary>
    ''' Reads the title of the active window attached to the calling thread, using the same
    ''' 256-character buffer scheme as the scanners.
    ''' </summary>
    Public Sub GetCaption()
        Dim hWnd As IntPtr
        Dim strControlText As String
        Dim str As StringBuilder

        str = New StringBuilder(256)
        hWnd = GetActiveWindow()
        GetWindowText(hWnd, str, str.Capacity)
        strControlText = str.ToString
    End Sub
    ''' <summary>
    ''' Takes the first title that contains both "[" and "]", contains "FL:", and does not contain
    ''' "winmed". The last two tests ignore case. The whole title is copied into FrameParam. If no
    ''' title matches, FrameParam stays "".
    ''' </summary>
    Public Sub HentCaptionTxtWM()
        Dim hWnd As IntPtr
        Dim RootWnd As IntPtr
        Dim start As Integer
        Dim GetWnd As Integer
        Dim GetCaptionTxt As String
        Dim FLpos As Integer
        Dim EndPos As Integer
        ' ** Blanker variabel som står for tittellinjen til objektet
        Dim ClassName As String = Nothing
        Dim capTxt As String = Nothing
        ' ** Returnerer og setter i variabel hWnd(1) hWnd'en til søkt objekt
        hWnd = FindWindow(ClassName, capTxt)

        ' Keeps the starting handle so that the loop can tell when GetWindow has walked all the
        ' way round back to it.
        RootWnd = hWnd
        start = 0
        GetWnd = 0
        ' Cleared before the walk so that a caller sees an empty FrameParam, and not a value from
        ' an earlier call, when nothing matches.
        FrameParam = ""
        Dim capText As StringBuilder
        Do
            ' ** Leser tittel (caption)'
            capText = New StringBuilder(256)
            GetWindowText(hWnd, capText, capText.Capacity)
            GetCaptionTxt = capText.ToString
            ' InStr only tests that each bracket is present, not their order. For example,
            ' "Journal ]x[ FL:3" passes, while "Journal [FL:3]" with the excluded word anywhere in
            ' it does not.
            FLpos = InStr(1, GetCaptionTxt, "[")
            If FLpos > 0 Then
                EndPos = InStr(1, GetCaptionTxt, "]")
                If EndPos > 0 Then
                    If InStr(1, GetCaptionTxt, "winmed", CompareMethod.Text) = 0 Then
                        If InStr(1, GetCaptionTxt, "FL:", CompareMethod.Text) > 0 Then
                            FrameParam = GetCaptionTxt
                            Exit Sub
                        End If
                    End If
                End If
            End If

            ' ** Skaffer hWnd til neste vindu etter exFunnet objekt'
            hWnd = GetNextWindow(hWnd, GW_HWNDNEXT)
            ' The step count caps the walk at 1000 windows, which also ends the loop if the window
            ' list changes while it is being read and never returns to RootWnd.
            GetWnd = GetWnd + 1
        Loop Until (hWnd.Equals(RootWnd)) Or (hWnd.Equals(IntPtr.Zero) Or GetWnd >= 1000)

        AntCaptions = start

    End Sub
    ''' <summary>
    ''' Builds "patientid#doctorid" and adds "#name" when one is found. The patient id comes from a
    ''' title holding "pasientid:". The doctor id and name come from a title holding "hovedmeny.",
    ''' with the id in parentheses and the name in the following brackets. The walk stops as soon as
    ''' both ids are known.
    ''' </summary>
    Public Sub HentCaptionTxtSX()
        Dim _Debug As Boolean = False
        If AutoTrigget Then _Debug = False
        Dim hWnd As IntPtr
        Dim RootWnd As IntPtr
        Dim start As Integer
        Dim GetWnd As Integer
        Dim GetCaptionTxt As String
        ' ** Blanker variabel som står for tittellinjen til objektet
        Dim ClassName As String = Nothing
        Dim capTxt As String = Nothing
        ' ** Returnerer og setter i variabel hWnd(1) hWnd'en til søkt objekt
        hWnd = FindWindow(ClassName, capTxt)

        RootWnd = hWnd
        start = 0
        GetWnd = 0
        FrameParam = ""
        Dim Pasientid As String = ""
        Dim LegeId As String = ""
        Dim tempstr As String = ""
        Dim LegeNavn As String = ""
        Dim GefunnetPID As Boolean = False
        Dim Pos1 As Integer
        Dim Pos2 As Integer
        ' On one named machine, a fixed FrameParam is returned without scanning any windows.
        If System.Environment.MachineName = "TESTPC-LAPTOP" Then
            FrameParam = "100004#AH"
            Exit Sub
        End If
        Dim capText As StringBuilder
        Do
            ' ** Leser tittel (caption)'
            capText = New StringBuilder(256)
            GetWindowText(hWnd, capText, capText.Capacity)
            ' The title is lowercased before any search, so the ids and names are taken from
            ' lowercase text. LegeId and LegeNavn are uppercased again afterwards, while the
            ' patient id is kept in lowercase.
            GetCaptionTxt = LCase(capText.ToString)
            ' Only the first title carrying the patient marker is used; later ones are ignored.
            If GefunnetPID = False Then
                Pos1 = InStr(1, GetCaptionTxt, "pasientid:", CompareMethod.Text)
                If Pos1 > 0 Then
                    If _Debug Then MsgBox("Linje med pasientID: " & GetCaptionTxt)
                    ' Adding 10 skips the ten characters of "pasientid:". For "pasientid: 12345",
                    ' Pos1 = 1, so Mid starts at 11 and gives " 12345", which trims to "12345".
                    Pasientid = Trim(Mid(GetCaptionTxt, Pos1 + 10))
                    If _Debug Then MsgBox("Funet pasientID: " & Pasientid)
                    GefunnetPID = True
                End If
            End If
            Pos1 = InStr(1, GetCaptionTxt, "hovedmeny.", CompareMethod.Text)
            If Pos1 > 0 Then
                If _Debug Then MsgBox("Hovedmenylinje: " & GetCaptionTxt)
                ' Funn navn og kardimitetsID:
                Pos1 = InStr(1, GetCaptionTxt, "(")
                If Pos1 > 0 Then
                    Pos2 = InStr(1, GetCaptionTxt, ")")
                    If Pos2 > 0 Then
                        ' Empty parentheses, where Pos2 - Pos1 = 1, leave LegeId unset.
                        If Pos2 - Pos1 > 1 Then
                            ' For "hovedmeny. (ab) [cd ef]", "(" is at 12 and ")" at 15, so Mid(…,
                            ' 13, 2) gives "ab", which becomes "AB".
                            LegeId = UCase(Trim(Mid(GetCaptionTxt, Pos1 + 1, Pos2 - Pos1 - 1)))
                            If _Debug Then MsgBox("LegeID: " & LegeId)
                        End If
                        ' The brackets are searched only in the text after ")", so in the example
                        ' tempstr is " [cd ef]" and LegeNavn becomes "CD EF".
                        tempstr = Mid(GetCaptionTxt, Pos2 + 1)
                        Pos1 = InStr(1, tempstr, "[")
                        If Pos1 > 0 Then
                            Pos2 = InStr(1, tempstr, "]")
                            If Pos2 > 0 Then
                                LegeNavn = UCase(Trim(Mid(tempstr, Pos1 + 1, Pos2 - Pos1 - 1)))
                                ' Her er ikke legenavn en nøkkel
                            End If
                        End If
                    End If
                End If
            End If
            ' One title can supply both ids. With the examples above, FrameParam becomes
            ' "12345#AB#CD EF". Leaving the loop here stops any later title from overwriting the
            ' result.
            If Pasientid <> "" And LegeId <> "" Then
                FrameParam = Pasientid & "#" & LegeId
                If LegeNavn <> "" Then FrameParam = FrameParam & "#" & LegeNavn
                If _Debug Then MsgBox("FrameParameter (PasientID#LegeID): " & FrameParam)
                Exit Do
            End If
            ' ** Skaffer hWnd til neste vindu etter exFunnet objekt'
            hWnd = GetNextWindow(hWnd, GW_HWNDNEXT)
            GetWnd = GetWnd + 1
        Loop Until (hWnd.Equals(RootWnd)) Or (hWnd.Equals(IntPtr.Zero) Or GetWnd >= 1000)

        AntCaptions = start

    End Sub
    ''' <summary>
    ''' Takes the patient id from the text before one product marker and the doctor id from the text
    ''' after the first "-" in a title holding a second marker. The walk runs to its end, so a later
    ''' matching title replaces LegeId.
    ''' </summary>
    Public Sub HentCaptionTxtID()
        Dim hWnd As IntPtr
        Dim RootWnd As IntPtr
        Dim start As Integer
        Dim GetWnd As Integer
        Dim GetCaptionTxt As String
        ' ** Blanker variabel som står for tittellinjen til objektet
        Dim ClassName As String = Nothing
        Dim capTxt As String = Nothing
        ' ** Returnerer og setter i variabel hWnd(1) hWnd'en til søkt objekt
        hWnd = FindWindow(ClassName, capTxt)

        RootWnd = hWnd
        start = 0
        GetWnd = 0
        FrameParam = ""
        Dim Pasientid As String = ""
        Dim LegeId As String = ""
        Dim LegeNavn As String = ""
        Dim GefunnetPID As Boolean = False
        Dim Pos1 As Integer
        Dim capText As StringBuilder
        Do
            ' ** Leser tittel (caption)'
            capText = New StringBuilder(256)
            GetWindowText(hWnd, capText, capText.Capacity)
            GetCaptionTxt = capText.ToString
            If GefunnetPID = False Then
                ' IndexOf is zero-based, so Pos1 equals the number of characters before the
                ' marker. For "12345 <marker>", Pos1 = 6, and Left gives "12345 ", which trims to
                ' "12345".
                Pos1 = GetCaptionTxt.ToLower.IndexOf("infodoc plenario journal")
                If Pos1 > 0 Then

                    Pasientid = Trim(Left(GetCaptionTxt, Pos1))
                    GefunnetPID = True
                End If
            End If
            Pos1 = InStr(1, GetCaptionTxt, "Infodoc Plenario [", CompareMethod.Text)
            If Pos1 > 0 Then
                Dim tempStr As String = ""
                ' The hyphen search is case-sensitive and uses the first "-" in the whole title.
                Pos1 = InStr(1, GetCaptionTxt, "-", CompareMethod.Binary)
                If Pos1 > 0 Then
                    LegeId = Trim(Mid(GetCaptionTxt, Pos1 + 1))
                End If
            End If
            ' ** Skaffer hWnd til neste vindu etter exFunnet objekt'
            hWnd = GetNextWindow(hWnd, GW_HWNDNEXT)
            GetWnd = GetWnd + 1
        Loop Until (hWnd.Equals(RootWnd)) Or (hWnd.Equals(IntPtr.Zero) Or GetWnd >= 1000)

        ' FrameParam is always built, even from empty parts, so it is "#" when neither id was
        ' found.
        If Pasientid <> "" And LegeId <> "" Then
            FrameParam = Pasientid & "#" & LegeId
            If LegeNavn <> "" Then FrameParam = FrameParam & "#" & LegeNavn
        Else
            FrameParam = Pasientid & "#" & LegeId
            If LegeNavn <> "" Then FrameParam = FrameParam & "#" & LegeNavn
        End If
        AntCaptions = start

    End Sub
    ''' <summary>
    ''' Walks a text buffer looking for a marker that ends in the registered-trademark sign,
    ''' Chr(174). It reports True only for text longer than 13 characters that contains the marker.
    ''' </summary>
    Public Function FinnesPVCap() As Boolean
        Dim lngGetFocus As Long
        Dim CurrentWnd As Long
        Dim start As Integer
        Dim GetWnd As Integer
        Dim strWindowText As String
        Dim lngTextLen As Long
        Dim CheckString As String = "ProfdocVision" & Chr(174)
        Dim ReturFunnet As Boolean = False

        CurrentWnd = lngGetFocus
        start = 0
        GetWnd = 0


        Do
            ' ** Leser tittel (caption)'
            strWindowText = Space(256)
            strWindowText = Left(strWindowText, lngTextLen)
            If Len(strWindowText) > 13 Then
                If InStr(1, strWindowText, CheckString) > 0 Then
                    ReturFunnet = True
                    Exit Do
                End If
            End If

            GetWnd = GetWnd + 1
        Loop Until (lngGetFocus = CurrentWnd) Or (GetWnd >= 1000 Or lngGetFocus <= 0)

        Return ReturFunnet
    End Function

    ''' <summary>
    ''' Accepts the first title whose "[" is not its first character and which also has a "]" and a
    ''' product marker after the "[". The second marker is tried only when the first is absent. The
    ''' text before the first comma becomes the card id, and the text between the comma and "["
    ''' becomes the patient id. The bracket part gives name/sign.
    ''' </summary>
    Public Function HentCaptionTxtW3() As String
        Dim hWnd As IntPtr
        Dim RootWnd As IntPtr
        Dim start As Integer
        Dim GetWnd As Integer
        Dim GetCaptionTxt As String
        Try
            ' ** Blanker variabel som står for tittellinjen til objektet
            Dim ClassName As String = Nothing
            Dim capTxt As String = Nothing
            ' ** Returnerer og setter i variabel hWnd(1) hWnd'en til søkt objekt
            hWnd = FindWindow(ClassName, capTxt)

            RootWnd = hWnd
            start = 0
            GetWnd = 0

            Dim capText As StringBuilder
            Dim pwPos As Integer
            Do
                ' ** Leser tittel (caption)'
                capText = New StringBuilder(256)
                GetWindowText(hWnd, capText, capText.Capacity)
                GetCaptionTxt = capText.ToString
                ' IndexOf is zero-based and returns -1 when the text is absent, so "> 0" skips
                ' titles that start with "[" as well as titles that have none.
                pwPos = GetCaptionTxt.IndexOf("[")
                If pwPos > 0 Then
                    Dim endPos1 As Integer = GetCaptionTxt.IndexOf("]")
                    If endPos1 > 0 Then
                        Dim pos As Integer = 0
                        pos = GetCaptionTxt.IndexOf("CGM")
                        If pos = -1 Then pos = GetCaptionTxt.IndexOf("WinMed")
                        If pos > 0 And pos > pwPos Then
                            FrameParam = GetCaptionTxt
                            Exit Do
                        End If
                    End If

                End If

                ' ** Skaffer hWnd til neste vindu etter exFunnet objekt'
                hWnd = GetNextWindow(hWnd, GW_HWNDNEXT)
                GetWnd = GetWnd + 1
            Loop Until (hWnd.Equals(RootWnd)) Or (hWnd.Equals(IntPtr.Zero) Or GetWnd >= 1000)

            AntCaptions = start
            Dim start2 As Integer = 0
            Dim KortID As String = ""
            Dim LegeStatus As String = ""
            Dim pasientId As String = ""
            Dim LegeNavn As String = ""


            ' No matching title makes the function return "".
            If FrameParam.Trim = "" Then
                Return ""
            End If
            Try
                ' For "77, 12345 [AB/CD x] M", sp(0) is "77", so KortID = "77", and sp(1) is "
                ' 12345 [AB/CD x] M", so pasientId = "12345".
                Dim sp() As String = FrameParam.Split(","c)
                KortID = sp(0).Trim
                pasientId = sp(1).Substring(0, sp(1).IndexOf("[")).Trim
            Catch ex As Exception
                ' Without a comma, sp(1) throws. The message is shown only when AutoTrigget is
                ' False, and the ids that were not reached stay "".
                If AutoTrigget = False Then MsgBox("Feiler ved analyse av caption:" & Chr(13) & Chr(10) & ex.ToString, ,
                                    "Valnevik diabetesskjema")
            End Try


            ' Legesign:
            start2 = FrameParam.IndexOf("[")
            ' Cleared so that a failed split cannot leave a sign from an earlier call.
            LegeSign = ""
            If start2 > 0 Then
                ' Errors here are swallowed and leave LegeNavn and LegeSign empty.
                Try
                    ' In the example, LegeSign first holds "AB/CD x] M". Its first space-delimited
                    ' token is "AB/CD", which splits into LegeNavn "AB" and LegeSign "CD".
                    LegeSign = FrameParam.Substring(start2 + 1)
                    Dim sp() As String = LegeSign.Split(" "c)
                    Dim sp2() As String = sp(0).Split("/"c)
                    LegeNavn = sp2(0).Trim
                    LegeSign = sp2(1).Trim
                Catch ex As Exception
                    LegeNavn = ""
                    LegeSign = ""
                End Try
            End If
            ' Equal parts, such as "CD/CD", return "12345#77#CD". Different parts set Medarbeider
            ' and return "12345#77#CD#AB". A token without "/" makes both parts empty, so the
            ' first branch returns "12345#77#".
            If LegeNavn = LegeSign Then
                Return pasientId & "#" & KortID & "#" & LegeSign
            ElseIf LegeNavn <> LegeSign And LegeNavn <> "" Then
                Medarbeider = True
                Return pasientId & "#" & KortID & "#" & LegeSign & "#" & LegeNavn
            End If
        Catch ex As Exception
            ' Any other exception during the walk or the parsing returns "##".
            Return "##"
        End Try


    End Function
    ''' <summary>
    ''' Uses the same walk and output format as HentCaptionTxtW3 but accepts only titles with the
    ''' "WinMed" marker, matched case-insensitively after the "[". It parses with 1-based InStr,
    ''' Left and Mid and has no inner error handling.
    ''' </summary>
    Public Function HentCaptionTxtW3_previous() As String
        Dim hWnd As IntPtr
        Dim RootWnd As IntPtr
        Dim start As Integer
        Dim GetWnd As Integer
        Dim GetCaptionTxt As String
        Dim FLpos As Integer
        Dim EndPos As Integer
        Try
            ' ** Blanker variabel som står for tittellinjen til objektet
            Dim ClassName As String = Nothing
            Dim capTxt As String = Nothing
            ' ** Returnerer og setter i variabel hWnd(1) hWnd'en til søkt objekt
            hWnd = FindWindow(ClassName, capTxt)

            RootWnd = hWnd
            start = 0
            GetWnd = 0
            FrameParam = ""

            Dim capText As StringBuilder
            Do
                ' ** Leser tittel (caption)'
                capText = New StringBuilder(256)
                GetWindowText(hWnd, capText, capText.Capacity)
                GetCaptionTxt = capText.ToString
                FLpos = InStr(1, GetCaptionTxt, "[", CompareMethod.Binary)
                If FLpos > 0 Then
                    EndPos = InStr(1, GetCaptionTxt, "]", CompareMethod.Binary)
                    If EndPos > 0 Then
                        Dim pos As Integer = 0
                        pos = InStr(1, GetCaptionTxt, "WinMed", CompareMethod.Text)
                        If pos > 0 And pos > FLpos Then
                            FrameParam = GetCaptionTxt
                            Exit Do
                        End If
                    End If

                End If
                ' ** Skaffer hWnd til neste vindu etter exFunnet objekt'
                hWnd = GetNextWindow(hWnd, GW_HWNDNEXT)
                GetWnd = GetWnd + 1
            Loop Until (hWnd.Equals(RootWnd)) Or (hWnd.Equals(IntPtr.Zero) Or GetWnd >= 1000)

            AntCaptions = start
            Dim start2 As Integer = 0
            Dim KortID As String = ""
            Dim LegeStatus As String = ""
            Dim pasientId As String = ""
            Dim LegeNavn As String = ""


            If FrameParam.Trim = "" Then
                Return ""
            End If
            ' When there is no comma, InStr returns 0 and Left is asked for -1 characters, which
            ' throws, so the call returns "##".
            KortID = Left(FrameParam, InStr(FrameParam, ",") - 1).Trim
            pasientId = Mid(FrameParam, InStr(FrameParam, ",") + 1).Trim
            pasientId = Left(pasientId, InStr(pasientId, "[") - 1).Trim
            ' Legesign:
            start2 = InStr(FrameParam, "[", CompareMethod.Binary)
            LegeSign = ""
            If start2 > 0 Then
                ' For "77, 12345 [AB/CD x]", LegeSign becomes "AB/CD x]" and pos = 3. The name is
                ' Left(…, 2) = "AB", and the sign is Mid("AB/CD", 4) = "CD".
                LegeSign = Mid(FrameParam, start2 + 1)
                Dim sp() As String = LegeSign.Split(" "c)
                ' A bracket part without "/" gives pos = 0, and the following Left(…, -1) throws,
                ' so this variant returns "##" where HentCaptionTxtW3 returns empty name and sign.
                Dim pos As Integer = InStr(LegeSign, "/", CompareMethod.Binary)
                Dim legeNavnFraSpa As String = Left(LegeSign, pos - 1).Trim
                LegeSign = Mid(sp(0), pos + 1).Trim
                LegeNavn = legeNavnFraSpa
            End If
            If LegeNavn = LegeSign Then
                Return pasientId & "#" & KortID & "#" & LegeSign
            ElseIf LegeNavn <> LegeSign And LegeNavn <> "" Then
                Medarbeider = True
                Return pasientId & "#" & KortID & "#" & LegeSign & "#" & LegeNavn
            End If
        Catch ex As Exception
            Return "##"
        End Try


    End Function
End Module
