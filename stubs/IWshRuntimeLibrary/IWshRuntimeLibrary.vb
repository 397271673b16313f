' Stand-in for the Windows Script Host interop (IWshRuntimeLibrary): only what Setup's
' clsConfigFunctions calls. WshShell.CreateShortcut(path).TargetPath is read out of the real .lnk
' file (the Shell Link binary format: header, optional item id list, then the link info's local
' base path and common path suffix).
Imports System.IO
Imports System.Text

Namespace IWshRuntimeLibrary

    Public Class FileSystemObject
    End Class

    Public Class WshShell
        Public Function CreateShortcut(ByVal PathLink As String) As WshShortcut
            If Not PathLink.EndsWith(".lnk", StringComparison.OrdinalIgnoreCase) AndAlso
               Not PathLink.EndsWith(".url", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Shortcut path must end with .lnk or .url")
            End If
            Return New WshShortcut(PathLink)
        End Function
    End Class

    Public Class WshShortcut
        Private ReadOnly m_Target As String = ""

        Friend Sub New(ByVal path As String)
            If File.Exists(path) AndAlso path.EndsWith(".lnk", StringComparison.OrdinalIgnoreCase) Then
                m_Target = ReadTarget(File.ReadAllBytes(path))
            End If
        End Sub

        Public ReadOnly Property TargetPath As String
            Get
                Return m_Target
            End Get
        End Property

        Private Shared Function ReadTarget(ByVal b As Byte()) As String
            If b.Length < &H4C OrElse BitConverter.ToInt32(b, 0) <> &H4C Then Return ""
            Dim flags As Integer = BitConverter.ToInt32(b, &H14)
            Dim pos As Integer = &H4C
            If (flags And 1) <> 0 Then pos += 2 + BitConverter.ToUInt16(b, pos)   ' HasLinkTargetIDList
            If (flags And 2) = 0 OrElse pos + &H1C > b.Length Then Return ""      ' HasLinkInfo
            Dim basePath As String = CString(b, pos + BitConverter.ToInt32(b, pos + &H10))
            Dim suffix As String = CString(b, pos + BitConverter.ToInt32(b, pos + &H18))
            Return basePath & suffix
        End Function

        Private Shared Function CString(ByVal b As Byte(), ByVal start As Integer) As String
            Dim e As Integer = start
            While e < b.Length AndAlso b(e) <> 0
                e += 1
            End While
            Return Encoding.GetEncoding(1252).GetString(b, start, e - start)
        End Function
    End Class

End Namespace
