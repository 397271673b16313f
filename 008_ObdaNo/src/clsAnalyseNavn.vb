''' <summary>
''' Keeps analysis names in a keyed collection where the analysis ID is the key, so each ID can be
''' present only once.
''' </summary>
Public Class clsAnalyseNavn
    Private colANavn As New Collection
    ''' <summary>
    ''' Overwritten by each lookup and loop, so it carries no state from one call to the next.
    ''' </summary>
    Private APeker As clsAnavn
    '
    '------------------------------------
    'Klassemodul: clsAnalyseNavn
    'Beskrivelse: Inneholder og styrer informasjon om analyse navn.
    'Prosedyrer: LeggTil()
    '            Antall()
    '            Slett()
    '            Item()
    '            OppdaterAnalyser()
    '            HentAnalyseNavn()
    '            HentOgFjern()
    '            FjernAlle()
    '            Eiendommer: Ingen
    'Avhengigheter: clsAnavn
    '
    '------------------------------------
    '------------------------------------
    'Prosedyre: LeggTil()
    'Dataobjekt: clsAnalyseNavn
    'Formål: Legger til en analyse i samlingen
    'Melding: Analyse ID, Analyse navn
    'Retur : Ingen
    '------------------------------------
    Public Sub LeggTil(ByVal AnalyseID As String, ByVal AnalyseNavn As String)

        'Legger til klasse objektet i samlingen
        Dim K As String
        K = AnalyseID
        Dim NewAMember As New clsAnavn
        NewAMember.AnalyseID = AnalyseID
        NewAMember.AnalyseNavn = AnalyseNavn
        ' Adding an ID that is already a key raises an error, which is why OppdaterAnalyser looks
        ' the ID up first.
        colANavn.Add(NewAMember, K)

    End Sub
    '------------------------------------
    'Prosedyre: Antall()
    'Dataobjekt: clsAnalyseNavn
    'Formål: Henter antall analyser i samlingen
    'Melding: Ingen
    'Retur : Antall analyse objekter
    '------------------------------------
    Public Function Antall() As Integer

        'Hent antall klasse objekter i samlingen
        Antall = colANavn.Count

    End Function
    '------------------------------------
    'Prosedyre: Slett()
    'Dataobjekt: clsAnalyseNavn
    'Formål: Sletter en angitt analyse fra samlingen
    'Melding: Indeks på analyse som skal slettes
    'Retur : Ingen
    '------------------------------------
    Public Sub Slett(ByVal Index)

        'Slett klasse objektet fra samlingen via nøkkel eller indeks
        colANavn.Remove(Index)

    End Sub
    '------------------------------------
    'Prosedyre: Item()
    'Dataobjekt: clsAnalyseNavn
    'Formål: Henter ut analyse nøkkelverdier ut fra angitt indeks
    'Melding: Indeks
    'Retur : Analyse nøkkelverdier
    '------------------------------------
    Public Function Item(ByVal Index) As clsAnavn
        ' Index is untyped: a String is used as the key (the analysis ID) and an Integer as a
        ' 1-based position.
        On Error GoTo Feil

        'Hent klasse objektet fra samlingen
        Item = colANavn.Item(Index)

        Exit Function
Feil:
        ' Error 5 is what the collection raises for a key it does not hold, so an unknown ID gives
        ' Nothing instead of an error.
        If Err.Number = 5 Then
            Item = Nothing
            Exit Function
        End If
        ' Any other error shows a critical message box.
        Dim FeilMelding As String
        FeilMelding = "Feil nr. " & Str(Err.Number) & " oppsto "
        FeilMelding = FeilMelding & "ved oppdat. av klasser: "
        FeilMelding = FeilMelding & Err.Description
        MsgBox(FeilMelding, MsgBoxStyle.Critical)
        Stop

    End Function
    '------------------------------------
    'Prosedyre: OppdaterAnalyser
    'Dataobjekt: clsAnalyseNavn
    'Formål: Oppdaterer samlingen med analyse objekter
    'Melding: Analyse ID, Analyse navn
    'Retur : Ingen
    '------------------------------------
    Public Sub OppdaterAnalyser(ByVal AnalyseID As String, ByVal AnalyseNavn As String)

        'Oppdater samlingen med analyser
        APeker = Item(AnalyseID)
        ' An existing entry is left as it is, so the name given first for an ID is kept and later
        ' names are ignored.
        If APeker Is Nothing Then LeggTil(AnalyseID, AnalyseNavn)

    End Sub
    '------------------------------------
    'Prosedyre: HentAnalyseNavn
    'Dataobjekt: clsAnalyseNavn
    'Formål: Finner analysenavn ut fra angitt analyse ID i samlingen
    'Melding: Analyse ID
    'Retur : Analyse navn
    Public Function HentAnalyseNavn(ByVal AnalyseID As String) As String

        Dim AnalyseNavn As String = ""

        'Returner analysenavn fra angitt dataelement
        APeker = Item(AnalyseID)
        ' An unknown ID gives an empty string rather than Nothing.
        If APeker Is Nothing Then
            AnalyseNavn = ""
        Else
            If Not IsDBNull(APeker.AnalyseNavn) Then
                AnalyseNavn = APeker.AnalyseNavn
            End If
        End If
        'Returner analysenavn
        HentAnalyseNavn = AnalyseNavn

    End Function
    '------------------------------------
    'Prosedyre: HentOgFjern
    'Dataobjekt: clsAnalysenavn
    'Formål: Finner analysenavn til første analyse i samlingen
    '        og deretter fjerner dette dataobjektet
    'Melding: Ingen
    'Retur : Analyse navn
    Public Function HentOgFjern() As String

        Dim AnalyseID As String, AnalyseIDKey As String
        Dim Funnet As Boolean = False

        ' Only the first entry in insertion order is read, and the loop is left at once so the
        ' removal happens after it ends.
        For Each APeker In colANavn
            Funnet = True
            AnalyseIDKey = APeker.AnalyseID
            ' Despite its name, AnalyseID holds the analysis name here, and that is the return
            ' value.
            AnalyseID = APeker.AnalyseNavn
            Exit For
        Next
        If Funnet Then
            Slett(AnalyseIDKey)
        Else
            ' With an empty collection this fixed text is returned, so callers must check for it
            ' to know the list is exhausted.
            AnalyseID = "AnalysenavnCollErTom"
        End If
        'Returner analysenavn
        HentOgFjern = AnalyseID

    End Function
    '------------------------------------
    Public Sub FjernAlle()

        Dim Nokkel As String
        For Each APeker In colANavn
            ' The ID is the key the entry was stored under in LeggTil.
            Nokkel = APeker.AnalyseID
            Slett(Nokkel)
        Next

    End Sub
End Class
