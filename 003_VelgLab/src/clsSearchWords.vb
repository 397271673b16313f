''' <summary>
''' Keeps a tally of words and their counts in a Collection keyed by the word itself. Store either
''' adds a word or adds to its count. Retrieve removes the earliest entry and returns it as
''' "count#word", or "0#" when empty. Item returns Nothing for a missing key, which Store uses to
''' choose between adding and incrementing.
''' </summary>
Public Class clsSearchWord

    Public Word As String
    Public NoOfApp As Long
End Class
Public Class clsSearchWords
    Private colSearch As New Collection
    Private WordPointer As clsSearchWord

    Public Sub SearchWordAdd(ByVal SearchW As String, ByVal SearchCount As Long)
        Dim newWord As New clsSearchWord
        newWord.Word = SearchW
        newWord.NoOfApp = SearchCount
        ' Collection keys compare case-insensitively, and adding a key that already exists raises
        ' an error, so callers should go through Store.
        colSearch.Add(newWord, SearchW)
    End Sub


    Public Function NoOfWords() As Long
        NoOfWords = colSearch.Count
    End Function


    Public Sub Delete(ByVal Index As Object)
        colSearch.Remove(Index)
    End Sub

    Public Function Item(ByVal Index As Object) As clsSearchWord

        ' A missing key jumps to the label, leaving the result as Nothing.
        On Error GoTo ItemErr
        Item = colSearch.Item(Index)
ItemErr:
        Exit Function
    End Function

    Public Sub Store(ByVal SWord As String, ByVal SCount As Long)
        WordPointer = Item(SWord)
        If WordPointer Is Nothing Then
            SearchWordAdd(SWord, SCount)
        Else
            WordPointer.NoOfApp = WordPointer.NoOfApp + SCount
        End If
    End Sub

    Public Function Retrieve() As String

        Dim retstr As String

        If colSearch.Count = 0 Then
            retstr = "0#"
            Retrieve = retstr
            Exit Function
        End If
        ' Collection indexes start at 1, so entries come out in insertion order; for example,
        ' storing "b" then "a" returns "b" first.
        WordPointer = Me.colSearch.Item(1)
        Dim sw As String
        sw = WordPointer.Word
        retstr = CStr(WordPointer.NoOfApp) & "#" & sw
        WordPointer = Nothing
        Delete(sw)

        Retrieve = retstr
    End Function

    Public Sub RemoveAllWords()
        Dim strWord As String
        For Each WordPointer In colSearch
            strWord = WordPointer.Word
            Delete(strWord)
        Next
    End Sub

End Class
