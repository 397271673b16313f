Friend Class clsBrukere
    Private colBrukere As Collection
    Private BrukerPeker As clsBruker
    ''' <summary>
    ''' 0 until the first update, 1 when keyed by BrukerID (OppdaterBrukere), 2 when keyed by
    ''' BrukerSign (XOppdaterBrukere). Once set it never changes, so the other update method and the
    ''' lookups for the other mode do nothing.
    ''' </summary>
    Private IndeksType As Short
    '
    '------------------------------------
    'Klassemodul: clsBrukere
    'Beskrivelse: Inneholder og styrer informasjon om brukere.
    '
    '------------------------------------
    '------------------------------------
    'Prosedyre: LeggTil()
    'Dataobjekt: clsBrukere
    'Formål: Legger til en bruker i samlingen
    'Melding: BrukerID, sign, om en er lege, HPRnr
    'Retur : Ingen
    '------------------------------------
    Public Sub LeggTil(ByVal BrukerID As String, ByVal BrukerSign As String, ByVal Lege As Boolean, ByVal HPRnr As String)

        'Legger til klasse objektet i samlingen
        Dim K As String
        ' While IndeksType is still 0, K stays Nothing and the entry is stored without a key,
        ' reachable only by position.
        If IndeksType = 1 Then K = BrukerID
        If IndeksType = 2 Then K = BrukerSign
        Dim NewBrukerMember As New clsBruker
        NewBrukerMember.BrukerID = BrukerID
        NewBrukerMember.BrukerSign = BrukerSign
        NewBrukerMember.Lege = Lege
        NewBrukerMember.HPRnr = HPRnr
        ' A key already present raises an error, so the update methods look it up first.
        colBrukere.Add(NewBrukerMember, K)

    End Sub
    '------------------------------------
    'Prosedyre: Antall()
    'Dataobjekt: clsBrukere
    'Formål: Henter antall brukere i samlingen
    'Melding: Ingen
    'Retur : Antall bruker objekter
    '------------------------------------
    Public Function Antall() As Integer

        'Hent antall klasse objekter i samlingen
        Antall = colBrukere.Count

    End Function
    '------------------------------------
    'Prosedyre: Slett()
    'Dataobjekt: clsBrukere
    'Formål: Sletter en angitt bruker fra samlingen
    'Melding: Indeks på bruker som skal slettes
    'Retur : Ingen
    '------------------------------------
    Public Sub Slett(ByVal Index)

        'Slett klasse objektet fra samlingen via nøkkel eller indeks
        colBrukere.Remove(Index)

    End Sub
    '------------------------------------
    'Prosedyre: Item()
    'Dataobjekt: clsBrukere
    'Formål: Henter ut bruker nøkkelverdier ut fra angitt indeks
    'Melding: Indeks
    'Retur : Bruker nøkkelverdier
    '------------------------------------
    Public Function Item(ByVal Index) As clsBruker
        ' A String index is a key (ID or sign, per IndeksType), and an Integer is a 1-based
        ' position.
        On Error GoTo Feil

        'Hent klasse objektet fra samlingen
        Item = colBrukere.Item(Index)

        Exit Function
Feil:
        ' Error 5 means the key is not held, so the lookup gives Nothing.
        If Err.Number = 5 Then
            Item = Nothing
            Exit Function
        End If
        Dim FeilMelding As String
        FeilMelding = "Feil nr. " & Str(Err.Number) & " oppsto "
        FeilMelding = FeilMelding & "ved oppdat. av klasser: "
        FeilMelding = FeilMelding & Err.Description
        MsgBox(FeilMelding, MsgBoxStyle.Critical)
        Stop

    End Function
    '------------------------------------
    'Prosedyre: OppdaterBrukere
    'Dataobjekt: clsBrukere
    'Formål: Leser (eventuelle) nødvendige data en bruker og
    '        oppdaterer samlingen av brukere
    'Melding: Bruker ID, sign, HPRnr
    'Retur : Ingen
    '------------------------------------
    Public Sub OppdaterBrukere(ByVal BrukerID As String, ByVal BrukerSign As String, ByVal HPRnr As String, Optional ByRef Lege As Boolean = False)

        'Oppdater samlingen med brukere
        If IndeksType = 0 Then IndeksType = 1
        ' A user already present keeps the sign, flag and HPRnr from when it was first added.
        If IndeksType = 1 Then
            BrukerPeker = Item(BrukerID)
            If BrukerPeker Is Nothing Then
                Dim Ledd As Boolean = False
                If Not IsNothing(Lege) Then Ledd = Lege
                LeggTil(BrukerID, BrukerSign, Ledd, HPRnr)
            End If
        End If

    End Sub
    '------------------------------------
    'Prosedyre: XOppdaterBrukere
    'Dataobjekt: clsBrukere
    'Formål: Leser (eventuelle) nødvendige data en bruker og
    '        oppdaterer samlingen av brukere
    'Melding: Bruker sign (x=varianten som bruker sign som nøkkel)
    'Retur : Ingen
    '------------------------------------
    Public Sub XOppdaterBrukere(ByVal BrukerID As String, ByVal BrukerSign As String, ByVal HPRnr As String, Optional ByRef Lege As Boolean = False)

        'Oppdater samlingen med brukere
        If IndeksType = 0 Then IndeksType = 2
        ' If OppdaterBrukere already fixed IndeksType at 1, this call does nothing.
        If IndeksType = 2 Then
            BrukerPeker = Item(BrukerSign)
            If Not BrukerPeker Is Nothing Then
                ' An entry stored by sign with an empty ID is replaced with the new data, while
                ' one that has an ID is kept unchanged. For example, ("", "ABC", ...) followed by
                ' ("123", "ABC", ...) leaves one entry for ABC with ID 123.
                If BrukerPeker.BrukerID = "" Then
                    'fjern denne, da en har fått ID
                    Slett(BrukerPeker.BrukerSign)
                    ' Cleared so the add below runs and stores the replacement under the same
                    ' sign.
                    BrukerPeker = Nothing
                End If
            End If
            If BrukerPeker Is Nothing Then
                Dim Ledd As Boolean = False
                If Not IsNothing(Lege) Then Ledd = Lege
                LeggTil(BrukerID, BrukerSign, Ledd, HPRnr)
            End If
        End If

    End Sub
    '------------------------------------
    'Prosedyre: HentSign
    'Dataobjekt: clsBrukere
    'Formål: Finner brukers sign ut fra brukerID til den aktuelle brukeren i samlingen
    'Melding: Bruker ID
    'Retur : Bruker sign
    Public Function HentSign(ByRef BrukerID As String) As String

        Dim Sign As String = " "

        ' Only answers when keyed by BrukerID; with IndeksType 0 or 2 it returns " ".
        If IndeksType = 1 Then
            BrukerPeker = Item(BrukerID)
            If BrukerPeker Is Nothing Then
                Sign = " "
            Else
                ' At most four characters of the trimmed sign are kept, so "  ABCDE " gives
                ' "ABCD".
                Sign = Microsoft.VisualBasic.Left(Trim(BrukerPeker.BrukerSign), 4)
                ' Never returns an empty string, because " " stands for no sign.
                If Len(Sign) = 0 Then Sign = " "
            End If
        End If

        HentSign = Sign

    End Function
    '------------------------------------
    'Prosedyre: HentLegeSign
    'Dataobjekt: clsBrukere
    'Formål: Finner legens sign ut fra brukerID til den aktuelle brukeren i samlingen
    'Melding: Bruker ID
    'Retur : Bruker sign
    Public Function HentLegeSign(ByRef BrukerID As String) As String

        Dim Sign As String = " "

        If IndeksType = 1 Then
            BrukerPeker = Item(BrukerID)
            If BrukerPeker Is Nothing Then
                Sign = " "
            Else
                Sign = Microsoft.VisualBasic.Left(Trim(BrukerPeker.BrukerSign), 4)
                ' Users not flagged as physicians give " ", the same as an unknown ID.
                If Not BrukerPeker.Lege Then Sign = " "
                If Len(Sign) = 0 Then Sign = " "
            End If
        End If

        HentLegeSign = Sign

    End Function
    '------------------------------------
    'Prosedyre: HentBrukerID
    'Dataobjekt: clsBrukere
    'Formål: Finner brukerID ut fra sign til den aktuelle brukeren i samlingen
    'Melding: Bruker sign
    'Retur : Bruker ID
    Public Function HentBrukerID(ByRef BrukerSign As String) As String

        Dim BrukerID As String = " "

        ' Only answers when keyed by BrukerSign, and otherwise returns " ".
        If IndeksType = 2 Then
            BrukerPeker = Item(BrukerSign)
            If BrukerPeker Is Nothing Then
                BrukerID = " "
            Else
                If Not IsDBNull(BrukerPeker.BrukerID) Then
                    ' An empty ID also gives " ", so callers see one value for both unknown and
                    ' blank.
                    If BrukerPeker.BrukerID.Length > 0 Then BrukerID = BrukerPeker.BrukerID
                End If
            End If
        End If

        HentBrukerID = BrukerID

    End Function
    '------------------------------------
    'Prosedyre: HentBrukerHPR
    'Dataobjekt: clsBrukere
    'Formål: Finner HPRnr ut fra sign til den aktuelle brukeren i samlingen
    'Melding: Bruker sign
    'Retur : Bruker HPR
    Public Function HentBrukerHPR(ByRef BrukerSign As String) As String

        Dim HPRnr As String = " "

        If IndeksType = 2 Then
            BrukerPeker = Item(BrukerSign)
            If BrukerPeker Is Nothing Then
                HPRnr = " "
            Else
                If Not IsDBNull(BrukerPeker.HPRnr) Then
                    ' As with the ID, an empty HPRnr gives " ".
                    If BrukerPeker.HPRnr.Length > 0 Then HPRnr = BrukerPeker.HPRnr
                End If
            End If
        End If

        HentBrukerHPR = HPRnr

    End Function

    '------------------------------------
    Public Sub FjernAlle()
        Dim Index As String
        For Each BrukerPeker In colBrukere
            ' Uses the same field LeggTil used as the key, so each entry is removed under its own
            ' key.
            If IndeksType = 1 Then Index = BrukerPeker.BrukerID
            If IndeksType = 2 Then Index = BrukerPeker.BrukerSign
            Slett(Index)
        Next
    End Sub

    Public Function FinnesSign(ByRef InnSign As String) As Boolean
        FinnesSign = False
        ' A full scan, so unlike Item it works in either IndeksType, but it takes time in
        ' proportion to the number of users.
        For Each BrukerPeker In colBrukere
            If BrukerPeker.BrukerSign = InnSign Then
                FinnesSign = True
                Exit For
            End If
        Next
    End Function
    '------------------------------------
    'Prosedyre: Class_initialize()
    'Dataobjekt: clsBrukere
    'Formål: Kjøres når klasse startes
    'Merknad: Ingen
    '------------------------------------
    Private Sub Class_Initialize_Renamed()

        colBrukere = New Collection
        IndeksType = 0

    End Sub
    Public Sub New()
        MyBase.New()
        ' Runs on construction so the collection exists before any other method is called.
        Class_Initialize_Renamed()
    End Sub
    '------------------------------------
    'Prosedyre: Class_terminate()
    'Dataobjekt: clsBrukere
    'Formål: Kjøres når klasse lukkes
    'Merknad: Ingen
    '------------------------------------
    Private Sub Class_Terminate_Renamed()

        'Fjern alle dataobjekter
        colBrukere = Nothing

    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
End Class
