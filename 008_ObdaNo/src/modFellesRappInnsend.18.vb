' Shared helpers in three modules. modFellesRappInnsend pulls a number that follows a name out of
' free text, deletes a fixed set of tables from dbDRapp, and maps and unmaps drives through
' WNetAddConnection2 and WNetCancelConnection2. It also fills the shared dictionaries
' rapp3dictionary and dictHPR; dictHPRcreate must run before GetHPRfromSign can return anything
' but its normalised input. modMapDrive finds or creates a drive letter for a UNC path, using WMI
' to turn existing drive letters into UNC form. modZipSend holds message texts and SFTP settings;
' PutFile reads ini overrides through SftpInnstilling and returns 0 or 1.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Data
Imports System.Windows.Forms
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports RaltaZa.Enumerations
Imports RaltaZa.Functions.EPRDatabaseRelated
Imports WinSCP

Partial Module modFellesRappInnsend

    ''' <summary>
    ''' Sequential layout keeps the fields in this order when the structure is marshalled to
    ''' WNetAddConnection2, which expects the Win32 NETRESOURCE layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Structure NETRESOURCE
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String
    End Structure

    ''' <summary>
    ''' Pos is the 0-based index of one occurrence of Provenavn. The function also collects every
    ''' later occurrence, then returns the first number found after an occurrence that passes the
    ''' boundary check. It returns "" if none passes or any error occurs. Example: "x ABC: 7,5. y"
    ''' with Provenavn "ABC" and Pos 2 gives sRest "7,5. y", then "7,5." at the space, then "7,5",
    ''' and finally returns "7.5".
    ''' </summary>
    Private Function HentInfodocVerdiFraStreng(ByVal FullStreng As String, ByVal Pos As Integer, ByVal Provenavn As String) As String

        Try
            Dim iPoslist() As Integer
            ReDim iPoslist(0)
            iPoslist(0) = Pos
            Do While Pos <> -1
                ' Each search starts one past the previous hit; a start beyond the string's end
                ' throws and the outer Catch returns "".
                Pos = FullStreng.IndexOf(Provenavn, Pos + 1)
                If Pos > -1 Then
                    ReDim Preserve iPoslist(iPoslist.Length)
                    iPoslist(iPoslist.Length - 1) = Pos
                End If
            Loop

            Dim i As Integer = 0
            For i = 0 To iPoslist.Length - 1
                Pos = iPoslist(i)
                Dim sRest As String = ""
                ' sRest skips the single character right after the name (e.g. ":") and takes at
                ' most 10 of the characters that remain.
                Dim StrLen As Integer = FullStreng.Length - (Pos + 1 + Provenavn.Length)
                If StrLen > 10 Then StrLen = 10
                sRest = FullStreng.Substring(Pos + 1 + Provenavn.Length, StrLen).Trim


                Dim sjekkSpacePos As Boolean = True

                Try

                    ' Mid is 1-based, so these two calls read the character directly after the
                    ' name and the one directly before it. For a match at index 0, Mid gets start
                    ' 0 and throws, and the Catch lets that occurrence pass.
                    If Not (Mid(FullStreng, Pos + 1 + Provenavn.Length, 1) = " " Or _
                                            Mid(FullStreng, Pos + 1 + Provenavn.Length, 1) = ":") Then
                        sjekkSpacePos = False
                    End If
                    If Mid(FullStreng, Pos, 1) <> " " Then
                        sjekkSpacePos = False
                    End If

                Catch ex As Exception
                    sjekkSpacePos = True
                End Try


                If sjekkSpacePos Then

                    ' InStr is 1-based, so Left keeps the text through the first space, and Trim
                    ' then drops that space.
                    If InStr(sRest, " ") > 0 Then sRest = Left(sRest, InStr(sRest, " ")).Trim
                    If sRest.EndsWith(".") Or sRest.EndsWith(",") Then sRest = Left(sRest, sRest.Length - 1)


                    sRest = sRest.Replace(",", ".")
                    Dim j As Integer = 0
                    For j = 0 To sRest.Length - 1
                        ' IsNumeric on one character accepts only digits here, so the value is cut
                        ' at the first character that is neither a digit nor ".".
                        If Not (IsNumeric(sRest.Substring(j, 1)) Or sRest.Substring(j, 1) = ".") Then
                            sRest = Left(sRest, j)
                            Exit For
                        End If
                    Next


                    If sRest <> "" Then Return sRest
                End If


            Next
        Catch ex As Exception
            Return ""
        End Try

        Return ""
    End Function

    Public Function stripNonValidXMLCharacters(ByVal textIn As String) As String
    End Function

    ''' <summary>
    ''' On Error Resume Next lets each Delete fail on its own, so a table that is absent is skipped
    ''' and the remaining deletes still run.
    ''' </summary>
    Public Sub FjernLinkJournal()

        Dim td As DAO.TableDef

        On Error Resume Next

        dbDRapp.TableDefs.Delete("Tbl00002")
        dbDRapp.TableDefs.Delete("Tbl00004")
        dbDRapp.TableDefs.Delete("Tbl00015")
        dbDRapp.TableDefs.Delete("Tbl00023")
        dbDRapp.TableDefs.Delete("Tbl00060")
        dbDRapp.TableDefs.Delete("Tbl00092")
        dbDRapp.TableDefs.Delete("Tbl00148")
        dbDRapp.TableDefs.Delete("Tbl00149")
        dbDRapp.TableDefs.Delete("Tbl00171")
        dbDRapp.TableDefs.Delete("tblIDKart")
        dbDRapp.TableDefs.Delete("tblIDDiag")
        dbDRapp.TableDefs.Delete("tblIDMed")
        dbDRapp.TableDefs.Delete("tblIDTakst")
        dbDRapp.TableDefs.Delete("tblIDLab")
        dbDRapp.TableDefs.Delete("tblIDDato")

    End Sub

    ''' <summary>
    ''' DriveLetter is given without a colon, so "M" is connected as "M:". Returns True only when
    ''' WNetAddConnection2 returns 0; every other code gives False.
    ''' </summary>
    Public Function MapDrive(ByVal DriveLetter As String, ByVal UNCPath As String, _
        ByVal strUsername As String, ByVal strPassword As String) As Boolean
        Dim nr As NETRESOURCE
        nr = New NETRESOURCE
        Dim result As Integer


        ' Initialize the NETRESOURCE data structure.
        ' If the drive letter exists in the registry as a 
        ' persistent connection, the function automatically 
        ' redirects the local device to the network resource. 
        nr.lpRemoteName = UNCPath
        nr.lpLocalName = DriveLetter & ":"
        nr.lpProvider = Nothing
        nr.dwType = 1

        ' The password comes before the user name, matching the parameter order of
        ' WNetAddConnection2.
        result = WNetAddConnection2(nr, strPassword, strUsername, 0)
        If result = 0 Then
            MapDrive = True
        Else
            Select Case result
                Case 53 '= { "The network path was not found.",""}
                Case 86 '= {"The specified network password is not correct" ,""}
                Case 65 ' = {"Access is denied.",""}
                Case 54 ' = {"The app is requesting a server or share that is no longer available.",""}
            End Select
            MapDrive = False
        End If
    End Function

    ''' <summary>
    ''' Returns True only when WNetCancelConnection2 returns 0 for DriveLetter plus ":".
    ''' </summary>
    Public Function UnMapDrive(ByVal DriveLetter As String) As Boolean
        Dim result As Integer
        Dim strName As String
        strName = DriveLetter & ":"


        result = WNetCancelConnection2(strName, 0, 1)

        If result = 0 Then
            UnMapDrive = True
        Else
            UnMapDrive = False
        End If
    End Function


    ''' <summary>
    ''' Any exception from Add is swallowed, so a failed add is neither reported nor allowed to stop
    ''' the caller.
    ''' </summary>
    Public Sub AddToRapp3Dictionary(ByVal index As String, ByVal value As Double)
        Try
            rapp3dictionary.Add(index, value)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Loads care-provider rows for EPRtype from a fixed early date up to Today, and maps each
    ''' upper-cased, trimmed Signature to its trimmed HPR. Only rows whose HPR trims to more than 6
    ''' characters and whose Signature is non-empty are used; DBNull values are skipped before the
    ''' late-bound Trim. Example: " ab " and " 1234567 " give key "AB" with value "1234567".
    ''' </summary>
    Public Sub dictHPRcreate(ByVal EPRtype As EPRtypes)

        Dim ds As DataSet = New DataSet("EPRtables")
        CareProvider.GetCareProviderData(EPRtype, "", "", #1/1/1900#, Today, connOleDb, connOdbc, ds)

        For Each rowPP As DataRow In ds.Tables("CareProvider").Rows
            If Not IsDBNull(rowPP("HPR")) Then
                If rowPP("HPR").Trim.Length > 6 Then

                    If Not IsDBNull(rowPP("Signature")) Then
                        If rowPP("Signature").Trim.Length > 0 Then
                            Try
                                ' Exceptions from Add are ignored, so one row that fails does not
                                ' stop the rest from loading.
                                dictHPR.Add(rowPP("Signature").ToString.ToUpper.Trim, rowPP("HPR").Trim)
                            Catch ex As Exception
                            End Try
                        End If
                    End If

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' The signature is normalised the same way as the keys, so " ab" finds "AB". In VB, a check
    ''' against Nothing is also true for "", so both become "". If Item throws, the normalised
    ''' signature itself comes back instead of an HPR value.
    ''' </summary>
    Public Function GetHPRfromSign(ByVal strSign As String) As String
        If strSign = Nothing Then strSign = ""
        strSign = strSign.Trim.ToUpper
        Try

            Return dictHPR.Item(strSign)

        Catch ex As Exception
            Return strSign
        End Try
    End Function

End Module


Module modMapDrive

    ''' <summary>
    ''' A Declare with no Ansi or Unicode modifier marshals its strings as ANSI, matching the
    ''' WNetAddConnectionA entry point.
    ''' </summary>
    Private Declare Function WNetAddConnection Lib "mpr.dll" Alias "WNetAddConnectionA" _
        (ByVal lpszNetPath As String, _
         ByVal lpszstrPassword As String, ByVal lpszLocalName As String) As Integer

    ''' <summary>
    ''' Appends a trailing backslash to strOkPath, then looks for a logical drive whose UNC form
    ''' matches it, ignoring case; a found drive is returned in GetLogicalDrives form, e.g. "M:\".
    ''' Otherwise it connects the highest free letter from Z down to D and returns it as e.g. "X:".
    ''' If that connection fails, strOkPath is returned with its trailing backslash.
    ''' </summary>
    Public Function MapDrive(ByVal strOkPath As String) As String

        Dim lngReturned As Long

        'Sjekk om stien er mappet.
        Dim aStr() As String = IO.Directory.GetLogicalDrives
        Dim strNewDriveName As String = ""

        If strOkPath.EndsWith("\") = False Then
            strOkPath = strOkPath & "\"
        End If

        Dim ldriveFunnet As Boolean = False

        Dim aDrives() As String
        Dim i As Integer
        For Each xStr As Object In aStr
            Dim strDrive As String = xStr
            ReDim Preserve aDrives(i)
            aDrives(i) = strDrive
            Dim strNet As String = ConvertToUncPath(strDrive)
            ' ConvertToUncPath("M:\") returns "\\server\share\" when M is connected to
            ' \\server\share, which matches strOkPath because of the appended backslash.
            If String.Equals(strNet, strOkPath, StringComparison.OrdinalIgnoreCase) Then
                ldriveFunnet = True
                strNewDriveName = strDrive
            End If
            i += 1
        Next

        Dim NrDrives As Integer = i

        'Hvis ikke allerede mappet til en drivebokstav
        Dim strTillegg As String
        If ldriveFunnet = False Then

            ' find available drive letter
            Dim ascChar As Integer
            strNewDriveName = ""

            Dim Uset As Boolean = True
            ascChar = Asc("Z")
            ' The loop stops at the first letter found in no drive root. If every letter from Z to
            ' D is taken, it ends on D, which is in use, and the connect attempt decides the
            ' outcome.
            Do While ascChar <= Asc("Z") And ascChar >= Asc("D") And Uset = True
                strTillegg = Chr(ascChar)

                'Sjekk at ikke driten finnes fra før
                Uset = False
                i = NrDrives - 1
                Do While i <= NrDrives - 1 And i >= 0
                    If Left(aDrives(i), 1) = strTillegg Then
                        Uset = True
                    End If
                    i = i - 1
                Loop
                ascChar = ascChar - 1
            Loop

            strTillegg = strTillegg & ":"
            Dim name As String = Nothing
            Dim strPath As String = strOkPath.TrimEnd("\"c)

            'strPath is the network resource to connect to the free drive letter
            lngReturned = WNetAddConnection(strPath, name, strTillegg)

            ' WNetAddConnection returns 0 on success, so any positive code falls back to returning
            ' the path itself.
            If lngReturned > 0 Then
                Return strOkPath
            End If
            strNewDriveName = strTillegg
        End If

        Return strNewDriveName
    End Function

    ''' <summary>
    ''' Swaps the drive part of filePath, e.g. "M:", for the ProviderName of the Win32_LogicalDisk
    ''' whose DriveType reads "4" and whose Caption equals that drive. With no such disk the path
    ''' comes back unchanged. String.Replace changes every occurrence of the drive text, not just
    ''' the root.
    ''' </summary>
    Public Function ConvertToUncPath(ByVal filePath As String) As String

        Dim strVolumeName As String = Path.GetPathRoot(filePath).Replace("\", "")

        Dim uncPath As String = strVolumeName
        Dim q As New System.Management.ObjectQuery( _
            "select * from Win32_LogicalDisk")

        Using mgmtSearcher As Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher(q)

        For Each queryObj As System.Management.ManagementObject In mgmtSearcher.Get()
            If (queryObj("DriveType").ToString() = "4") Then
                If (strVolumeName = queryObj("Caption").ToString()) Then
                    uncPath = queryObj("ProviderName").ToString()
                    Exit For
                End If
            End If
        Next
        End Using

        Return filePath.Replace(strVolumeName, uncPath)
    End Function

End Module


Module modZipSend

    Dim fn As Short
    Dim XMLfilnavn As String
    Dim XMLzipnavn As String
    Dim Diskettfilnavn As String
    ''' <summary>
    ''' Port used when the ini gives no PortNumber; 22 is the standard SSH/SFTP port.
    ''' </summary>
    Private Const port As Integer = 22

    Dim EMRsystem As String
    Dim ADUSversion As String
    Dim ADUSdir As String

    ''' <summary>
    ''' MD1 to MD4 are pieces of a Norwegian message about a failed diskette write: likely causes,
    ''' then OK to retry or Cancel to stop.
    ''' </summary>
    Public Const MD1 As String = "En feil har oppstått ved skriving av disketten." & vbNewLine & _
                          "Mulige årsaker:" & vbNewLine & vbNewLine & _
                          " * Disketten er ikke på plass i stasjon A" & vbNewLine

    Public Const MD2 As String = " * Disketten er skrivebeskyttet" & vbNewLine & _
                          " * Disketten inneholder andre data" & vbNewLine & _
                          " * Disketten er ødelagt (fysisk feil)" & vbNewLine & vbNewLine

    Public Const MD3 As String = "Sjekk om noe av dette kan være tilfelle, og bytt" & vbNewLine & _
                          "eventuelt diskett. Trykk så OK for nytt forsøk." & vbNewLine & vbNewLine

    Public Const MD4 As String = "Trykker du Avbryt/CANCEL avbrytes kjøringen," & vbNewLine & _
                          "og disketten skrives ikke."


    ''' <summary>
    ''' MM1 to MM4 are the same kind of message for writing to a memory stick.
    ''' </summary>
    Public Const MM1 As String = "En feil har oppstått ved skriving til minnepinnen." & vbNewLine & _
                        "Mulige årsaker:" & vbNewLine & vbNewLine & _
                        " * Minnepinnen er ikke satt på plass" & vbNewLine

    Public Const MM2 As String = " * Minnepinnen er skrivebeskyttet" & vbNewLine & _
                          " * Minnepinnen er ikke en VALNEVIK-pinne for dette formålet" & vbNewLine & _
                          " * Minnepinnen er ødelagt (fysisk feil)" & vbNewLine & vbNewLine

    Public Const MM3 As String = "Sjekk om noe av dette kan være tilfelle, og prøv" & vbNewLine & _
                          "eventuelt en annen minnepinne. Trykk så OK for nytt forsøk." & vbNewLine & vbNewLine

    Public Const MM4 As String = "Trykker du Avbryt/CANCEL avbrytes kjøringen," & vbNewLine & _
                          "og data skrives ikke til minnepinnen."

    ''' <summary>
    ''' Built-in connection values that SftpInnstilling falls back on when the ini leaves a key
    ''' empty.
    ''' </summary>
    Private hostname As String = "203.0.113.10"
    Private username As String = "<USERNAME>"
    Private password As String = "<PASSWORD>"
    Private sshHostKeyFingerprint As String = "<SSH-HOST-KEY-FINGERPRINT>"
    Public DestinationFolder As String = "diabetes"

    Private RemoteDir As String = ""
    Private DownloadLocalFile As String = ""
    Private DownloadRemoteFile As String = ""
    Private LocalFileList(,) As String = New String(1, 0) {}
    Private RemoteFileList(,) As String = New String(1, 0) {}

    ''' <summary>
    ''' A key of the [SFTP] section of Dormelix.ini, which points the upload at another server; a key
    ''' that is left out keeps the value written above.
    ''' </summary>
    Private Function SftpInnstilling(ByVal strKey As String, ByVal strStandard As String) As String
        ' Only an empty string triggers the fallback; any other text is returned exactly as read.
        Dim strVerdi As String = LesIniFile(DormelixIniPath, "SFTP", strKey)
        If strVerdi = "" Then strVerdi = strStandard
        Return strVerdi
    End Function

    ''' <summary>
    ''' Uploads SourceFile to DestinationFile over SFTP with WinSCP in binary mode, keeping the
    ''' local file. Returns 0 on success. Any exception is written through SkrivStatus, shown in a
    ''' message box, and gives 1; Using disposes the session either way.
    ''' </summary>
    Public Function PutFile(ByVal SourceFile As String, ByVal DestinationFile As String) As Integer
        Try
            ' Setup session options
            Dim sessionOptions As New SessionOptions
            With sessionOptions
                .Protocol = Protocol.Sftp
                .HostName = SftpInnstilling("HostName", hostname)
                ' CInt throws on a non-numeric PortNumber from the ini, which lands in the Catch
                ' and returns 1.
                .PortNumber = CInt(SftpInnstilling("PortNumber", CStr(port)))
                .UserName = SftpInnstilling("UserName", username)
                .Password = SftpInnstilling("Password", password)
                ' WinSCP checks the server's host key against this fingerprint in Open and throws
                ' on a mismatch.
                .SshHostKeyFingerprint = SftpInnstilling("SshHostKeyFingerprint", sshHostKeyFingerprint)
            End With

            Using session As New Session
                ' Connect
                session.Open(sessionOptions)

                ' Upload files
                Dim TransferOptions As New TransferOptions
                TransferOptions.TransferMode = TransferMode.Binary

                Dim TransferResult As TransferOperationResult
                ' The False argument is PutFiles' remove flag, so the source file is not deleted
                ' after upload.
                TransferResult = session.PutFiles(SourceFile, DestinationFile, False, TransferOptions)
                ' Throw on any error
                TransferResult.Check()

                For Each transfer As TransferEventArgs In TransferResult.Transfers

                Next
            End Using
            Return 0
        Catch e As Exception
            Dim Tekst As String = "Feil ved overføring av fil: " & e.ToString
            SkrivStatus(Tekst)
            MsgBox(Tekst)
            Return 1
        End Try
    End Function
End Module
