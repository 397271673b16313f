Imports System
Imports System.IO
Public Class clsConfigFunctions
    Public sMld As String
    Public strServerPath As String
    Public strOKPath As String
    Public blnFantDaddress As Boolean
    Public blnFantServerMappe As Boolean
    Public InterbaseFil As String

    Private fso As New IWshRuntimeLibrary.FileSystemObject
    ''' <summary>
    ''' Searches the user's desktop, then the common desktop, then the common start menu. The first
    ''' shortcut whose target folder holds ConfigFile wins, and an empty string means none did.
    ''' </summary>
    Public Shared Function GetConfigurationFilePathFromShortcut(ByVal ConfigFile As String) As String
        ' Søger efter det installationsmappe givet ud fra en genvej på brugerens skrivebord.
        Dim Folder As String = ""
        Dim dirInfo As DirectoryInfo
        Dim SetupFiles() As FileInfo
        Dim File As FileInfo
        Dim lnkName As String
        Dim ShellLink As IWshRuntimeLibrary.WshShell
        Dim ShortCut As IWshRuntimeLibrary.WshShortcut


        Dim FilePrefix As String = ""

        Folder = [Environment].GetFolderPath([Environment].SpecialFolder.Desktop)

        dirInfo = New DirectoryInfo(Folder)
        ' The listing order is not guaranteed, so with several matching shortcuts the one chosen
        ' may vary.
        SetupFiles = dirInfo.GetFiles()
              
        ' Der søges efter genvejsfil.
        For Each File In SetupFiles
            lnkName = File.FullName

            ShellLink = New IWshRuntimeLibrary.WshShell

            ' Med object definerer man genvejsfilens navn som en IWshRuntimeLibrary.WshShortcut
            Try
                ShortCut = ShellLink.CreateShortcut(lnkName)

                ' Der læses TargetPath/"Mål",  som giver den programmi..exe, som denne genvej peger på.

                FilePrefix = ShortCut.TargetPath

                ' Der kappes evt. backslash fra slutning af strengn.
                If FilePrefix.EndsWith("\") Then
                    FilePrefix = FilePrefix.Substring(0, FilePrefix.Length - 1)
                End If

                ' A target of C:\Prog\app.exe gives i = 7 and C:\Prog\ plus ConfigFile. A folder
                ' target C:\Prog\ is trimmed first, giving C:\ plus ConfigFile. With no backslash,
                ' as with an empty target, i is -1 and only ConfigFile is left, so it is looked up
                ' in the current directory.
                Dim i As Integer

                ' Der findes indekset på sidste backslash/baglæns skråstreg i FilePrefix.
                i = FilePrefix.LastIndexOf("\")

                ' Der tages strengn til og med denne backslash/baglæns skråstreg i FilePrefix.
                ' Der tilknyttes filnavn på den xml fil i det midlertidige mappenavn til søgning efter findes.

                FilePrefix = FilePrefix.Substring(0, (i + 1)) + ConfigFile
                ' Til sidst undersøges , hvorvidt filen findes for at afgøre, om man er kommet frem.

                ' Test af eksistens.
                Dim CheckFile As Integer = FreeFile
                ' Opening for input throws when the file is missing, which sends the loop to the
                ' catch and on to the next shortcut.
                FileOpen(CheckFile, FilePrefix, OpenMode.Input)
                FileClose(CheckFile)


            Catch lnkException As Exception
                ' Cleared so that a failed candidate is not returned when it was the last file.
                FilePrefix = ""
                Continue For
            End Try
            ' Reached only after the file opened, so the built path is kept.
            Exit For
        Next

        If FilePrefix <> "" Then
            Return FilePrefix
        End If

        ' Det forsøges at læses fra all users/public  mappen via shell genveje til programmer.
        Dim specfold As New clsSpecialFolder

        Folder = specfold.GetSpecialFolderLocation(clsSpecialFolder.CSIDL.COMMON_DESKTOPDIRECTORY)
        dirInfo = New DirectoryInfo(Folder)
        SetupFiles = dirInfo.GetFiles()
        FilePrefix = ""


        ' Der søges efter genvejsfil.
        For Each File In SetupFiles
            lnkName = File.FullName

            ShellLink = New IWshRuntimeLibrary.WshShell

            ' Med object definerer man genvejsfilens navn som en IWshRuntimeLibrary.WshShortcut
            Try
                ShortCut = ShellLink.CreateShortcut(lnkName)

                ' Der læses TargetPath/"Mål",  som giver den programmi..exe, som denne genvej peger på.

                FilePrefix = ShortCut.TargetPath

                ' Der kappes evt. backslash fra slutning af strengn.
                If FilePrefix.EndsWith("\") Then
                    FilePrefix = FilePrefix.Substring(0, FilePrefix.Length - 1)
                End If

                Dim i As Integer

                ' Der findes indekset på sidste backslash/baglæns skråstreg i FilePrefix.
                i = FilePrefix.LastIndexOf("\")

                ' Der tages strengn til og med denne backslash/baglæns skråstreg i FilePrefix.
                ' Der tilknyttes filnavn på den xml fil i det midlertidige mappenavn til søgning efter findes.

                FilePrefix = FilePrefix.Substring(0, (i + 1)) + ConfigFile
                ' Til sidst undersøges , hvorvidt filen findes for at afgøre, om man er kommet frem.

                ' Test af eksistens.
                Dim CheckFile As Integer = FreeFile
                FileOpen(CheckFile, FilePrefix, OpenMode.Input)
                FileClose(CheckFile)


            Catch lnkException As Exception
                FilePrefix = ""
                Continue For
            End Try
            Exit For
        Next

        If FilePrefix <> "" Then
            Return FilePrefix
        End If

        specfold = New clsSpecialFolder
        Folder = specfold.GetSpecialFolderLocation(clsSpecialFolder.CSIDL.COMMON_STARTMENU)
        dirInfo = New DirectoryInfo(Folder)
        ' GetFiles lists only the top level and does not recurse, so shortcuts in start menu
        ' subfolders are not found.
        SetupFiles = dirInfo.GetFiles()
        FilePrefix = ""


        ' Der søges efter genvejsfil.
        For Each File In SetupFiles
            lnkName = File.FullName

            ShellLink = New IWshRuntimeLibrary.WshShell

            ' Med object definerer man genvejsfilens navn som en IWshRuntimeLibrary.WshShortcut
            Try
                ShortCut = ShellLink.CreateShortcut(lnkName)

                ' Der læses TargetPath/"Mål",  som giver den programmi..exe, som denne genvej peger på.

                FilePrefix = ShortCut.TargetPath

                ' Der kappes evt. backslash fra slutning af strengn.
                If FilePrefix.EndsWith("\") Then
                    FilePrefix = FilePrefix.Substring(0, FilePrefix.Length - 1)
                End If

                Dim i As Integer

                ' Der findes indekset på sidste backslash/baglæns skråstreg i FilePrefix.
                i = FilePrefix.LastIndexOf("\")

                ' Der tages strengn til og med denne backslash/baglæns skråstreg i FilePrefix.
                ' Der tilknyttes filnavn på den xml fil i det midlertidige mappenavn til søgning efter findes.

                FilePrefix = FilePrefix.Substring(0, (i + 1)) + ConfigFile
                ' Til sidst undersøges , hvorvidt filen findes for at afgøre, om man er kommet frem.

                ' Test af eksistens.
                Dim CheckFile As Integer = FreeFile
                FileOpen(CheckFile, FilePrefix, OpenMode.Input)
                FileClose(CheckFile)


            Catch lnkException As Exception
                FilePrefix = ""
                Continue For
            End Try
            Exit For
        Next

        Return FilePrefix

    End Function
    ''' <summary>
    ''' Returns the value from the first line containing &lt;Tag&gt;, matched ignoring case, or an
    ''' empty string if no line does. The value and its closing tag must be on that same line.
    ''' </summary>
    Public Shared Function GetXMLConfigurationSetting(ByVal Tag As String, ByVal ConfigFile As String) As String
        'Finder den værdi vis som finde som sidste udsnit i den angivne linje, efter kodeordets Tag forekomst.

        GetXMLConfigurationSetting = ""
        Dim CurrentLine As String

        Dim CheckFile As Integer = FreeFile
        ' A missing file throws here, and the exception is not caught.
        FileOpen(CheckFile, ConfigFile, OpenMode.Input)

        Do While (Not EOF(CheckFile))
            CurrentLine = LineInput(CheckFile)
            ' Mid starts right after the tag, wherever it stands. For "  <Port>8080</Port>" it
            ' gives "8080</Port>", and cutting at the last < leaves "8080". With no < after the
            ' value, LastIndexOf gives -1 and Mid throws.
            If (InStr(1, CurrentLine, "<" & Tag & ">", CompareMethod.Text) <> 0) Then
                ' Afklip alt fra <tagnavn>
                GetXMLConfigurationSetting = Mid(CurrentLine, InStr(1, CurrentLine, "<" & Tag & ">", CompareMethod.Text) + Len(Tag) + 2).Trim()
                ' Afklip alt fra sidste <
                GetXMLConfigurationSetting = Mid(GetXMLConfigurationSetting, 1, GetXMLConfigurationSetting.LastIndexOf("<")).TrimEnd
                Exit Do
            End If
        Loop
        FileClose(CheckFile)
        Exit Function

    End Function
End Class
