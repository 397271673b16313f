' Writes patient info sections to a temporary text file and converts Norwegian letters for it.
' SkrivInfodoc must first be called with "[PASID]", which opens the file and keeps its number in
' the shared frxx. Later calls append sections, and "[VURDERING]" closes the file, so it must come
' last. Section text other than the ID passes through SjkTxtDOS.
Partial Public Module modSkjSjekk

    Public Sub SkrivInfodoc(ByRef Overskrift As String, ByRef InTekst As String)

        Dim ua, ub As String

        ' Opening also empties InfodocStreng. The file is named from INPasID and INExten and is
        ' opened for output, so an existing file of that name is overwritten.
        If Overskrift = "[PASID]" Then
            InfodocStreng = ""
            frxx = FreeFile()
            FileOpen(frxx, JournalOmr & "\Info-Tmp\" & INPasID & "." & INExten, OpenMode.Output)
        End If

        PrintLine(frxx, Overskrift)
        If Overskrift = "[PASID]" Then
            PrintLine(frxx, InTekst)
        Else
            ' Empty text writes only the heading and the blank line after it.
            If Len(InTekst) > 0 Then
                PrintLine(frxx, "VALNEVIK diabetesskjema: " & SjkTxtDOS(InTekst))
            End If
        End If
        PrintLine(frxx, "")
        If Overskrift = "[VURDERING]" Then
            FileClose(frxx)
        End If

    End Sub

    Public Function SjkTxtDOS(ByVal InnVarT) As String
        'Konverterer spesialtegn til riktig tegnsett


        Dim dummytxt As String
        Dim jx As Short

        dummytxt = " "
        ' Null or empty input returns a single space, not an empty string.
        If Not IsDBNull(InnVarT) Then

            If Len(InnVarT) > 0 Then dummytxt = (InnVarT)

            'æ = Chr(145)
            jx = InStr(1, dummytxt, "æ", 0)
            Do While jx > 0
                dummytxt = Left(dummytxt, jx - 1) & Chr(145) & Right(dummytxt, Len(dummytxt) - jx)
                jx = InStr(1, dummytxt, "æ", 0)
            Loop
            'ø = Chr(155)
            jx = InStr(1, dummytxt, "ø", 0)
            Do While jx > 0
                dummytxt = Left(dummytxt, jx - 1) & Chr(155) & Right(dummytxt, Len(dummytxt) - jx)
                jx = InStr(1, dummytxt, "ø", 0)
            Loop
            'å = Chr(134)
            jx = InStr(1, dummytxt, "å", 0)
            Do While jx > 0
                dummytxt = Left(dummytxt, jx - 1) & Chr(134) & Right(dummytxt, Len(dummytxt) - jx)
                jx = InStr(1, dummytxt, "å", 0)
            Loop

            'Æ = Chr(146)
            jx = InStr(1, dummytxt, "Æ", 0)
            Do While jx > 0
                dummytxt = Left(dummytxt, jx - 1) & Chr(146) & Right(dummytxt, Len(dummytxt) - jx)
                jx = InStr(1, dummytxt, "Æ", 0)
            Loop

            'Ø = Chr(157)
            jx = InStr(1, dummytxt, "Ø", 0)
            Do While jx > 0
                dummytxt = Left(dummytxt, jx - 1) & Chr(157) & Right(dummytxt, Len(dummytxt) - jx)
                jx = InStr(1, dummytxt, "Ø", 0)
            Loop

            'Å = Chr(143)
            jx = InStr(1, dummytxt, "Å", 0)
            Do While jx > 0
                dummytxt = Left(dummytxt, jx - 1) & Chr(143) & Right(dummytxt, Len(dummytxt) - jx)
                jx = InStr(1, dummytxt, "Å", 0)
            Loop

        End If

        SjkTxtDOS = (dummytxt)

    End Function

End Module
