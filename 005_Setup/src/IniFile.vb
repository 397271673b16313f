Imports System.Text

''' <summary>
''' One INI file, read and written through the same kernel32 profile functions that the modules'
''' LesIniFile Declares, so every reader and writer of the suite agrees on where a file without a
''' folder lives. Sections and keys match in any case.
''' </summary>
Public Class IniFile

    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    Private ReadOnly m_Path As String

    Public Sub New(ByVal path As String)
        m_Path = If(path, "")
    End Sub

    Public Function GetString(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
        If defaultValue Is Nothing Then defaultValue = ""
        If m_Path = "" Then Return defaultValue
        Dim buffer As String = Space(2048)
        Dim n As Integer = GetPrivateProfileString(section, key, defaultValue, buffer, buffer.Length, m_Path)
        Return Left(buffer, n)
    End Function

    Public Sub WriteString(ByVal section As String, ByVal key As String, ByVal value As String)
        If WritePrivateProfileString(section, key, value, m_Path) = 0 Then
            Throw New System.IO.IOException("Kan ikke skrive til " & m_Path)
        End If
    End Sub

    ''' <summary>Each character as four hex digits.</summary>
    Public Shared Function HexString(ByVal s As String) As String
        Dim sb As New StringBuilder()
        For Each c As Char In If(s, "")
            sb.Append(AscW(c).ToString("X4"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Undoes HexString; anything that is not whole four-digit groups comes back as "".</summary>
    Public Shared Function DeHex(ByVal hex As String) As String
        Dim sb As New StringBuilder()
        hex = If(hex, "").Trim()
        If hex.Length Mod 4 <> 0 Then Return ""
        For i As Integer = 0 To hex.Length - 4 Step 4
            Dim code As Integer
            If Not Integer.TryParse(hex.Substring(i, 4), Globalization.NumberStyles.HexNumber, Nothing, code) Then Return ""
            sb.Append(ChrW(code))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Each character xor-ed with the key's characters in turn: Crypt(Crypt(s, k), k) = s.</summary>
    Public Shared Function Crypt(ByVal s As String, ByVal key As String) As String
        If String.IsNullOrEmpty(s) OrElse String.IsNullOrEmpty(key) Then Return If(s, "")
        Dim sb As New StringBuilder(s.Length)
        For i As Integer = 0 To s.Length - 1
            sb.Append(ChrW(AscW(s(i)) Xor AscW(key(i Mod key.Length))))
        Next
        Return sb.ToString()
    End Function

End Class
