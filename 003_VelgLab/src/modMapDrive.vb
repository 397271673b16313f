' Maps a network path to a drive letter, reusing a drive that already points to it. MapDrive
' converts each logical drive to its UNC form through ConvertToUncPath and compares the result
' with the requested path. If none matches, it picks the highest free letter from Z down to D and
' calls WNetAddConnection. ConvertToUncPath asks WMI's Win32_LogicalDisk for network drives and
' replaces the drive root with the provider path.
Imports System.IO
Imports System.Management

Module modMapDrive

    ''' <summary>
    ''' Returns 0 on success and a Windows error code otherwise; a null password uses the current
    ''' user's credentials.
    ''' </summary>
    Private Declare Function WNetAddConnection Lib "mpr.dll" Alias "WNetAddConnectionA" (ByVal lpszNetPath As String, _
        ByVal lpszstrPassword As String, ByVal lpszLocalName As String) As Integer

    '*************************************************************************
    ' Maps the requested netpath to a local drive and returns the drive letter
    ' back at the calling function.  If error, return empty string.
    '*************************************************************************
    Public Function MapDrive(ByVal strOkPath As String) As String
        Dim drives() As String = Directory.GetLogicalDrives()
        Dim drive As Object
        Dim driveLetter As String = ""
        Dim i As Integer
        Dim currentDrive As String
        Dim uncPath As String
        Dim fanttildriveletter As Boolean = False
        Dim driveLetterList() As String
        Dim driveLetterListIndex As Integer
        Dim fantledigdriveletter As Boolean
        Dim ascii As Integer
        Dim ledigdriveletter As String

        ' ConvertToUncPath on a root such as "X:\" returns the share path with a trailing
        ' backslash, so the requested path gets one too before the two are compared.
        If Not (strOkPath.EndsWith("\")) Then
            strOkPath = strOkPath & "\"
        End If

        ' Each drive root, such as "C:\", is also stored in driveLetterList for the free-letter
        ' search below.
        For Each drive In drives
            currentDrive = CStr(drive)
            ReDim Preserve driveLetterList(driveLetterListIndex)
            driveLetterList(driveLetterListIndex) = currentDrive

            uncPath = ConvertToUncPath(currentDrive)
            If String.Equals(uncPath, strOkPath, StringComparison.OrdinalIgnoreCase) Then
                fanttildriveletter = True
                driveLetter = currentDrive
            End If
            driveLetterListIndex += 1
        Next

        i = driveLetterListIndex

        If fanttildriveletter = False Then
            'map the drive
            'Finner en ledig driveletter som ikke ligger i drives-arrayet, med start fra slutten av alfabetet
            ascii = 90
            fantledigdriveletter = True
            Dim result As Integer

            ' The loop keeps going while the letter just tried is taken. For example, with Z and Y
            ' in use it tries Z, then Y, then stops at X.
            While (ascii <= 90 And ascii >= 68 And fantledigdriveletter)

                ledigdriveletter = Chr(ascii)
                fantledigdriveletter = False

                For i = driveLetterListIndex - 1 To 0 Step -1

                    If (Left(driveLetterList(i), 1) = ledigdriveletter) Then
                        fantledigdriveletter = True
                    End If

                Next

                ascii = ascii - 1

            End While

            ledigdriveletter = ledigdriveletter & ":"
            Dim Password2 As String = Nothing

            ' The trailing backslash is removed because the API expects the bare share path.
            result = WNetAddConnection(strOkPath.TrimEnd("\"c), Password2, ledigdriveletter)

            ' On failure the UNC path itself is returned, so callers can still use the share
            ' directly. A new mapping returns "X:", while a match found above returns a root in
            ' the form "X:\".
            If (result > 0) Then
                Return strOkPath
            Else
                Return ledigdriveletter
            End If
        Else
            'the requested path is already mapped to a drive letter
            Return driveLetter
        End If

    End Function

    '================================================================
    Public Function ConvertToUncPath(ByVal filePath As String) As String
        ' "X:\" becomes "X:", the form Win32_LogicalDisk uses for Caption.
        Dim root As String = Path.GetPathRoot(filePath).Replace("\", "")
        Dim uncPath As String = root

        Dim query As ObjectQuery
        query = New ObjectQuery("select * from Win32_LogicalDisk")

        Using search As ManagementObjectSearcher = New ManagementObjectSearcher(query)
            Using results As ManagementObjectCollection = search.Get()
                Dim info As ManagementObject

                For Each info In results
                    Try
                        ' DriveType 4 is a network drive in Win32_LogicalDisk.
                        If (info("DriveType").ToString = "4") Then
                            If (root = info("Caption").ToString) Then
                                uncPath = info("ProviderName").ToString
                                Exit For
                            End If
                        End If
                    Finally
                        ' The object is disposed in Finally, so this also happens when Exit For
                        ' leaves the loop.
                        info.Dispose()
                    End Try
                Next
            End Using
        End Using
        ' For a local drive uncPath is still the root, so the path comes back unchanged. For a
        ' network drive, "X:\" becomes "\\srv\share\".
        Return filePath.Replace(root, uncPath)
    End Function
End Module
