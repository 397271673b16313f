' Creates and extracts zip archives with SharpZipLib. The writers set compression level 9 and an
' optional password on a ZipOutputStream. Each one reads every source file fully into memory and
' writes it as one entry. ZipFile and ZipFiles delete any existing archive first; on failure they
' finish, close and delete the partial archive before rethrowing. The _x writers do neither.
' ZipFiles_x gets its paths from the recursive GenerateFileList, and UnZipFiles uses
' InlineAssignHelper to fetch and test the next entry in one loop condition.
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO

Public Class ZipUtil

    ''' <summary>
    ''' Writes one file as a single entry and returns ZipFileName on success. Encryption is set only
    ''' when Password differs from ""; in VB, Nothing compares equal to "", so Nothing also leaves
    ''' the archive unencrypted.
    ''' </summary>
    Public Shared Function ZipFile(ByVal FileToZip As String, ByVal ZipFileName As String, ByVal Password As String) As String
        If System.IO.File.Exists(ZipFileName) Then
            System.IO.File.Delete(ZipFileName)
        End If

        Dim strmZipOutputStream As ZipOutputStream
        ' The stream is created before the Try, so if File.Create fails the exception propagates
        ' without the cleanup in the Catch.
        strmZipOutputStream = New ZipOutputStream(System.IO.File.Create(ZipFileName))
        If Password <> "" Then
            strmZipOutputStream.Password = Password
        End If

        Try
            'Compression Level: 0-9
            'The higher the level, the more compression 
            strmZipOutputStream.SetLevel(9)

            Dim strFile As Stream = System.IO.File.OpenRead(FileToZip)

            ' The buffer is sized from the stream length: a 1,000-byte file gives indices 0 to
            ' 999, and a zero-length file gives an empty array and an empty entry.
            Dim abyBuffer(strFile.Length - 1) As Byte
            strFile.Read(abyBuffer, 0, abyBuffer.Length)
            strFile.Close()

            ' Path.GetFileName drops the folder part, so C:\data\a.txt is stored as entry a.txt.
            Dim objZipEntry As New ZipEntry(Path.GetFileName(FileToZip))
            strmZipOutputStream.PutNextEntry(objZipEntry)

            strmZipOutputStream.Write(abyBuffer, 0, abyBuffer.Length)

            ' Finish completes the archive's closing records before Close releases the file; the
            ' archive is not usable without Finish.
            strmZipOutputStream.Finish()
            strmZipOutputStream.Close()
            Return ZipFileName
        Catch e As Exception
            ' On any error the partial archive is finished, closed and deleted, and the bare Throw
            ' rethrows the original exception with its stack trace.
            strmZipOutputStream.Finish()
            strmZipOutputStream.Close()
            System.IO.File.Delete(ZipFileName)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Works like ZipFile but adds one entry per path, in array order. Entries use file names only,
    ''' so two paths with the same file name in different folders give two entries with the same
    ''' name.
    ''' </summary>
    Public Shared Function ZipFiles(ByVal FilesToZip As String(), ByVal ZipFileName As String, ByVal Password As String) As String

        If System.IO.File.Exists(ZipFileName) Then
            System.IO.File.Delete(ZipFileName)
        End If

        Dim strmZipOutputStream As ZipOutputStream
        strmZipOutputStream = New ZipOutputStream(System.IO.File.Create(ZipFileName))
        If Password <> "" Then
            strmZipOutputStream.Password = Password
        End If

        Try
            'Compression Level: 0-9
            'The higher the level, the more compression 
            strmZipOutputStream.SetLevel(9)

            ' An empty array still produces a finished archive with no entries.
            For Each _fileToZip As String In FilesToZip
                Dim strFile As Stream = System.IO.File.OpenRead(_fileToZip)
                Dim abyBuffer(strFile.Length - 1) As Byte
                strFile.Read(abyBuffer, 0, abyBuffer.Length)
                strFile.Close()

                Dim objZipEntry As New ZipEntry(Path.GetFileName(_fileToZip))

                strmZipOutputStream.PutNextEntry(objZipEntry)

                strmZipOutputStream.Write(abyBuffer, 0, abyBuffer.Length)
            Next

            strmZipOutputStream.Finish()
            strmZipOutputStream.Close()
            Return ZipFileName
        Catch e As Exception
            strmZipOutputStream.Finish()
            strmZipOutputStream.Close()
            System.IO.File.Delete(ZipFileName)
            Throw

        End Try
    End Function

    ''' <summary>
    ''' This variant uses inputFile unchanged as the entry name, so a full path goes into the
    ''' archive. It does not delete an existing output file first and does no cleanup if an error
    ''' occurs. A password is set only when one is neither Nothing nor empty.
    ''' </summary>
    Public Shared Sub ZipFile_x(ByVal inputFile As String, _
                             ByVal outputFile As String, _
                             ByVal password As String)

        ' add the files to the zip archive
        ' file in archive will have same name...

        Dim objZipStream As New ZipOutputStream(File.Create(outputFile))
        If password IsNot Nothing AndAlso _
            password <> String.Empty Then
            objZipStream.Password = password
        End If

        'Compression Level: 0-9
        'The higher the level, the more compression 
        objZipStream.SetLevel(9)

        Dim objZipEntry As New ZipEntry(inputFile)
        objZipStream.PutNextEntry(objZipEntry)
        Dim objStreamReader As FileStream = File.OpenRead(inputFile)
        Dim buffer(objStreamReader.Length - 1) As Byte
        objStreamReader.Read(buffer, 0, buffer.Length)
        objStreamReader.Close()
        objZipStream.Write(buffer, 0, buffer.Length)


        ' Finish/Close arhive
        objZipStream.Finish()
        objZipStream.Close()
    End Sub

    ''' <summary>
    ''' Zips every file under inputFolderPath, recursively, into an archive created inside that same
    ''' folder at inputFolderPath\outputPathAndFile. Entry names are relative to the folder's
    ''' parent, so each one starts with the folder's own name.
    ''' </summary>
    Public Shared Sub ZipFiles_x(ByVal inputFolderPath As String, _
                                ByVal outputPathAndFile As String, _
                                ByVal password As String)
        ' The file list is built before the archive file is created, so the archive itself is
        ' never among the entries.
        Dim ar As ArrayList = GenerateFileList(inputFolderPath)
        ' generate file list
        Dim TrimLength As Integer = (Directory.GetParent(inputFolderPath)).ToString.Length
        ' find number of chars to remove from orginal file path
        TrimLength += 1
        'remove '\'

        Dim outPath As String = inputFolderPath & "\" & outputPathAndFile

        'add the files to the zip archive
        'file in archive will have same name...

        Dim objZipStream As New ZipOutputStream(File.Create(outPath))
        If password IsNot Nothing AndAlso _
            password <> String.Empty Then
            objZipStream.Password = password
        End If
        Dim objStreamReader As FileStream
        ' stream to read file
        'Compression Level: 0-9
        'The higher the level, the more compression 
        objZipStream.SetLevel(9)

        ' Each path loses TrimLength characters. For C:\data\in, the parent C:\data has 7
        ' characters plus 1 for the separator, giving 8, so C:\data\in\sub\x.txt becomes the entry
        ' in\sub\x.txt.
        For Each Fil As String In ar
            ' for each file, generate a zipentry
            Dim objZipEntry As New ZipEntry(Fil.Remove(0, TrimLength))
            objZipStream.PutNextEntry(objZipEntry)

            ' Paths ending in "/" are the empty-folder markers from GenerateFileList; they get an
            ' entry with no data, which zip readers treat as a directory.
            If Not (Fil.EndsWith("/")) Then
                ' if a file ends with '/' its a directory
                objStreamReader = File.OpenRead(Fil)
                Dim buffer(objStreamReader.Length - 1) As Byte
                objStreamReader.Read(buffer, 0, buffer.Length)
                objStreamReader.Close()
                objZipStream.Write(buffer, 0, buffer.Length)
            End If
        Next

        'Finish/Close arhive
        objZipStream.Finish()
        objZipStream.Close()
    End Sub

    ''' <summary>
    ''' Returns paths depth-first: the files of Dir itself, then each subfolder's list in the order
    ''' GetDirectories gives them. A folder with neither files nor subfolders adds its own path plus
    ''' "/". A folder with subfolders but no files adds nothing for itself.
    ''' </summary>
    Private Shared Function GenerateFileList(ByVal Dir As String) As ArrayList
        Dim filListe As New ArrayList()
        ' generate empty use this to store filelist
        Dim ingenFiler As Boolean = True
        ' true while the folder has shown no file
        For Each Fil As String In Directory.GetFiles(Dir)
            ' for each file, generate a zipentry
            filListe.Add(Fil)
            ingenFiler = False
        Next

        If ingenFiler Then
            '- if the folder has no files either
            If Directory.GetDirectories(Dir).Length = 0 Then
                '- if no subdirs
                filListe.Add(Dir + "/")
                ' empty dirs should also be zipped
                ' Note:  For empty dirs wee need a '/' at the end. If wee gonna unzip using winrar or a filemanager
            End If
        End If

        For Each Iter As String In Directory.GetDirectories(Dir)
            For Each Fil As Object In GenerateFileList(Iter)
                filListe.Add(Fil)
            Next Fil
            '- recursive call
        Next

        Return filListe
    End Function

    ''' <summary>
    ''' Extracts entries under outputFolder, keeping each entry's relative path. Entries whose name
    ''' contains ".ini" anywhere are skipped, as are directory entries. A file is written only when
    ''' its resolved path lies under outputFolder; others are passed over without error. The archive
    ''' is deleted only after a run that does not throw, because an exception leaves through the
    ''' Finally before reaching the delete.
    ''' </summary>
    Public Shared Sub UnZipFiles(ByVal zipPathAndFile As String, _
                               ByVal outputFolder As String, _
                               ByVal password As String, _
                               ByVal deleteZipFile As Boolean)
        Dim s As New ZipInputStream(File.OpenRead(zipPathAndFile))
        If password IsNot Nothing AndAlso _
              password <> String.Empty Then
            s.Password = password
        End If
        Dim theEntry As ZipEntry
        Dim tmpEntry As String = String.Empty
        Try

        ' InlineAssignHelper stores the next entry in theEntry and returns it, so the loop ends
        ' when GetNextEntry returns Nothing at the end of the archive.
        While InlineAssignHelper(theEntry, s.GetNextEntry()) IsNot Nothing

            Dim directoryName As String = outputFolder
            ' For a directory entry such as "sub/", GetFileName yields "", and the check below
            ' uses that to skip it.
            Dim fileName As String = Path.GetFileName(theEntry.Name)

            ' create directory
            If directoryName <> "" Then
                Directory.CreateDirectory(directoryName)
            End If

            If fileName <> String.Empty Then
                If theEntry.Name.IndexOf(".ini") < 0 Then
                    '   extract file to disk
                    Dim fullPath As String = directoryName & "\" & theEntry.Name
                    ' Removes a space that directly follows a backslash, e.g. out\ a.txt becomes
                    ' out\a.txt, before the path is resolved.
                    fullPath = fullPath.Replace("\ ", "\")

                    ' Both paths go through GetFullPath so ".." segments are resolved before the
                    ' prefix test; an entry named ..\x.txt resolves outside basePath and is not
                    ' written.
                    Dim basePath As String = Path.GetFullPath(directoryName & "\")
                    fullPath = Path.GetFullPath(fullPath)

                    If fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                        ' Entry names may contain subfolders, so the entry's own folder may be
                        ' deeper than outputFolder and is created on demand.
                        Dim fullDirPath As String = Path.GetDirectoryName(fullPath)
                        If Not Directory.Exists(fullDirPath) Then
                            Directory.CreateDirectory(fullDirPath)
                        End If

                        Dim streamWriter As FileStream = File.Create(fullPath)
                        Try
                        Dim size As Integer = 2048
                        Dim data As Byte() = New Byte(2047) {}
                        While True
                            ' s.Read returns only the current entry's decompressed bytes, up to
                            ' 2048 at a time; a result of 0 marks the end of that entry.
                            size = s.Read(data, 0, data.Length)
                            If size > 0 Then
                                streamWriter.Write(data, 0, size)
                            Else
                                Exit While
                            End If
                        End While

                        Finally
                        ' The output file is closed even if reading fails, for example with a
                        ' wrong password.
                        streamWriter.Close()
                        End Try
                    End If
                End If
            End If

        End While
        Finally
        s.Close()
        End Try

        If deleteZipFile = True Then File.Delete(zipPathAndFile)
    End Sub

    ''' <summary>
    ''' Assigns value to target through ByRef and returns the same value, so a While condition can
    ''' both assign and test.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
End Class
