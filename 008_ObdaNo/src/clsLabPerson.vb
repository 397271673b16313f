' Keeps lab answers and patient IDs in memory in two keyed Collections. OppdaterLab and
' OppdaterPas add an entry only when its key is not yet present. Lab entries are keyed by patient
' ID, index number and date joined with "!", and patients by their ID. Query methods scan the lab
' entries for the newest answer of an index, and PrintLab writes every entry to a file.
' HentSamleData walks each patient and lets MinSjekkVerdi keep that patient's newest numeric value
' per tracked index in the scratch arrays, then adds the results to SamleSumVerdi and SamleAntall.
Option Strict Off
Option Explicit On
''' <summary>
''' One lab answer; LabSvar is kept as text and parsed as a number only in MinSjekkVerdi.
''' </summary>
Public Class clsLab
	Public LabPasID As String
	Public LabInd As Integer
	Public LabSvar As String
	Public LabDato As Date
End Class
''

Public Class clsLabPerson
    Inherits Object
    '
	Private colLab As Collection
	''' <summary>
	''' APeker and PPasPeker are shared cursors set by the lookups and For Each loops; MinSjekkVerdi
	''' reads APeker as the current entry, so it must run only while APeker points at one.
	''' </summary>
	Private APeker As clsLab
	'
	Private colPasient As Collection
	Private PPasPeker As clsPasient
	'
	Private SisteDato(15) As Date
	Private SisteVerdi(15) As Single
    Private FinnesVerdi(15) As Integer
	Public Sub LeggTil(ByVal LabPasID As String, ByVal LabInd As Integer, ByVal LabSvar As String, ByVal LabDato As Date)
		Dim strIndeksVerdi As String
		Dim APtr As clsLab
		'Indeksverdi = PasID + Indeks + Dato
		strIndeksVerdi = LabPasID & "!" & LabInd.ToString & "!" & LabDato.ToString
        APtr = New clsLab
        APtr.LabPasID = LabPasID
		APtr.LabInd = LabInd
		APtr.LabSvar = LabSvar
		APtr.LabDato = LabDato
		
		colLab.Add(APtr, strIndeksVerdi, Nothing, Nothing)
	End Sub
	Public Sub LeggTilPas(ByVal PPasID As String)
		Dim strIndeksVerdi As String
		Dim APtr As clsPasient
		strIndeksVerdi = PPasID
		APtr = New clsPasient
		APtr.PPasID = PPasID
		
		colPasient.Add(APtr, strIndeksVerdi, Nothing, Nothing)
	End Sub
	'
	Public Function Antall() As Integer
		Antall = colLab.Count
	End Function
	Public Sub Slett(ByVal Index As Object)
		colLab.Remove(Index)
	End Sub
	''' <summary>
	''' Returns Nothing when the key is absent (error 5 from Collection.Item); any other error shows
	''' a message box and then reaches Stop.
	''' </summary>
	Public Function Item(ByVal Index As Object) As clsLab
        On Error GoTo ERR_Item

        Item = colLab.Item(Index)

        Exit Function
ERR_Item:
        If Err.Number = 5 Then
            Item = Nothing
            Exit Function
        End If
        Dim strErrMld As String
        strErrMld = "Feil nr. " & Str(Err.Number) & " oppsto "
        strErrMld = strErrMld & "ved oppdat. av klasser: "
        strErrMld = strErrMld & Err.Description
        MsgBox((strErrMld), MsgBoxStyle.Critical)
        Stop
    End Function
	''' <summary>
	''' Same handling as Item, for the patient collection keyed by ID.
	''' </summary>
	Public Function ItemPas(ByVal Index As Object) As clsPasient
        On Error GoTo ERR_ItemPas

        ItemPas = colPasient.Item(Index)

        Exit Function
ERR_ItemPas:
        If Err.Number = 5 Then
            ItemPas = Nothing
            Exit Function
        End If
        Dim strErrMld As String
        strErrMld = "Feil nr. " & Str(Err.Number) & " oppsto "
        strErrMld = strErrMld & "ved oppdat. av klasser: "
        strErrMld = strErrMld & Err.Description
        MsgBox((strErrMld), MsgBoxStyle.Critical)
        Stop
    End Function
    ''' <summary>
    ''' Registers the patient if new, then adds the answer only if no entry with the same ID, index
    ''' and date exists; an existing entry keeps its old answer text.
    ''' </summary>
    Public Sub OppdaterLab(ByVal LabPasID As String, ByVal LabInd As Integer, ByVal LabSvar As String, ByVal LabDato As Date)
        'Indeksverdi = PasID + Indeks + Dato
        PPasPeker = ItemPas(LabPasID)
        If PPasPeker Is Nothing Then
            LeggTilPas(LabPasID)
        End If
        APeker = Item(LabPasID & "!" & LabInd.ToString & "!" & LabDato.ToString)
        If APeker Is Nothing Then
            LeggTil(LabPasID, LabInd, LabSvar, LabDato)
        End If
    End Sub
    Public Sub OppdaterPas(ByVal PPasID As String)
        PPasPeker = ItemPas(PPasID)
        If PPasPeker Is Nothing Then
            LeggTilPas(PPasID)
        End If
    End Sub
    ''' <summary>
    ''' Returns the newest non-blank answer for InnInd across all patients as "answer (yyyy.MM.dd)",
    ''' or "" if none. Strict &gt; keeps the first of equal dates, and dates not after 1900-01-01
    ''' never qualify. A blank answer still raises the date bar without replacing the text, so an
    ''' older non-blank answer can be returned.
    ''' </summary>
    Public Function HentSisteLab(ByVal InnInd As Integer) As String
        Dim tmpSisteDato As Date
        Dim tmpStr As String
        '
        tmpSisteDato = #1/1/1900#
        tmpStr = ""

        '
        For Each APeker In colLab
            '
            If (APeker.LabInd = InnInd) Then

                If (APeker.LabDato > tmpSisteDato) Then
                    tmpSisteDato = APeker.LabDato
                    If (Trim(APeker.LabSvar) <> "") Then
                        tmpStr = Trim(APeker.LabSvar) & " (" & tmpSisteDato.ToString("yyyy.MM.dd") & ")"
                    End If
                End If
            End If
        Next APeker
        HentSisteLab = tmpStr
    End Function
    ''' <summary>
    ''' Same scan as HentSisteLab, limited to one patient, with the date written as dd.MM.yyyy.
    ''' </summary>
    Public Function HentPasSisteLab(ByVal strInnPasID As String, ByVal InnInd As Integer) As String
        Dim tmpSisteDato As Date
        Dim tmpStr As String
        '
        tmpSisteDato = #1/1/1900#
        tmpStr = ""

        '
        For Each APeker In colLab
            '
            If (APeker.LabInd = InnInd) Then
                If (APeker.LabPasID = strInnPasID) Then
                    If (APeker.LabDato > tmpSisteDato) Then
                        tmpSisteDato = APeker.LabDato
                        If (Trim(APeker.LabSvar) <> "") Then
                            tmpStr = Trim(APeker.LabSvar) & " (" & tmpSisteDato.ToString("dd.MM.yyyy") & ")"
                        End If
                    End If
                End If
            End If
        Next APeker
        HentPasSisteLab = tmpStr
    End Function
    ''' <summary>
    ''' Overwrites TestFil1.txt under DataBaseOmr with one line per lab entry, in collection order.
    ''' </summary>
    Public Function PrintLab()
        Dim FilNummer As Integer
        Dim strUtFil As String
        strUtFil = DataBaseOmr & "\TestFil1.txt"
        FilNummer = FreeFile()
        FileOpen(FilNummer, strUtFil, OpenMode.Output)
        For Each APeker In colLab
            PrintLine(FilNummer, "PasID: " & APeker.LabPasID & " Dato: " & APeker.LabDato & " Gruppe: " & APeker.LabInd.ToString & " Svar: " & APeker.LabSvar)
        Next APeker
        FileClose(FilNummer)
    End Function
    ''' <summary>
    ''' SamleSumVerdi and SamleAntall slots 1 to 9 get the sum and count of each patient's newest
    ''' numeric value. SamleAntall slots 10 to 14 get the number of patients having any entry with
    ''' index 1001 to 1005.
    ''' </summary>
    Public Sub HentSamleData()
        '
        Dim II As Short
        Dim PasIDTemp As String
        Dim IndTemp As String
        Dim ValgtInd As Integer
        '
        For II = 1 To 15
            SamleSumVerdi(II) = 0
            SamleAntall(II) = 0
        Next II
        '
        For Each PPasPeker In colPasient
            '
            For II = 1 To 15
                ' -10000 marks "no value" and is tested below with > -9000; entries dated on or
                ' before 1950-01-01 are ignored.
                SisteDato(II) = #1/1/1950#
                SisteVerdi(II) = -10000
                FinnesVerdi(II) = 0
            Next II
            '
            PasIDTemp = PPasPeker.PPasID
            '
            For Each APeker In colLab
                If APeker.LabPasID = PasIDTemp Then
                    ' Indexes below 1000 carry numeric answers, and 1000 and above act as presence
                    ' flags: LabInd 1003 gives "3" and sets FinnesVerdi(3) = 1, while 1000 or 1006
                    ' and up are ignored.
                    If APeker.LabInd < 1000 Then
                        Call MinSjekkVerdi()
                    Else
                        IndTemp = CStr(APeker.LabInd - 1000)
                        If CDbl(IndTemp) > 0 And CDbl(IndTemp) < 6 Then
                            ValgtInd = CInt(IndTemp)
                            FinnesVerdi(ValgtInd) = 1
                        End If
                    End If
                End If
            Next APeker
            ' If two patients have newest slot-1 values 5.2 and 6.0, SamleSumVerdi(1) becomes 11.2
            ' and SamleAntall(1) becomes 2; a patient without a value adds nothing.
            For II = 1 To 9
                If SisteVerdi(II) > -9000 Then
                    SamleSumVerdi(II) = SamleSumVerdi(II) + SisteVerdi(II)
                    SamleAntall(II) = SamleAntall(II) + 1
                End If
            Next II
            ' FinnesVerdi holds 0 or 1, so each patient adds at most one per flag to
            ' SamleAntall(10) to SamleAntall(14).
            For II = 1 To 5
                SamleAntall(II + 9) = SamleAntall(II + 9) + FinnesVerdi(II)
            Next II
        Next PPasPeker
    End Sub
    ''' <summary>
    ''' Parses APeker's answer with comma or dot as the decimal mark, so "5,2" gives 5.2; an
    ''' unparseable answer returns with nothing changed. It maps indexes 1, 501, 502, 4, 3, 10, 7,
    ''' 601 and 602 to slots 1 to 9 in that order and ignores others. Each slot keeps the value with
    ''' the latest date, and the first one wins on equal dates.
    ''' </summary>
    Private Sub MinSjekkVerdi()
        '
        Dim Valgtlnd As Integer
        Dim FunnetVerdi As Single
        Dim usCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        '
        Valgtlnd = APeker.LabInd
        FunnetVerdi = -10000
        Try
            FunnetVerdi = Single.Parse(APeker.LabSvar.Replace(",", "."), usCulture)
        Catch ex As Exception
            Return
        End Try

        '
        If Valgtlnd = 1 Then
            If SisteDato(1) < APeker.LabDato Then
                SisteDato(1) = APeker.LabDato
                SisteVerdi(1) = FunnetVerdi
            End If
        End If
        If Valgtlnd = 501 Then
            If SisteDato(2) < APeker.LabDato Then
                SisteDato(2) = APeker.LabDato
                SisteVerdi(2) = FunnetVerdi
            End If
        End If
        If Valgtlnd = 502 Then
            If SisteDato(3) < APeker.LabDato Then
                SisteDato(3) = APeker.LabDato
                SisteVerdi(3) = FunnetVerdi
            End If
        End If

        If Valgtlnd = 4 Then
            If SisteDato(4) < APeker.LabDato Then
                SisteDato(4) = APeker.LabDato
                SisteVerdi(4) = FunnetVerdi
            End If
        End If
        If Valgtlnd = 3 Then
            If SisteDato(5) < APeker.LabDato Then
                SisteDato(5) = APeker.LabDato
                SisteVerdi(5) = FunnetVerdi
            End If
        End If
        If Valgtlnd = 10 Then
            If SisteDato(6) < APeker.LabDato Then
                SisteDato(6) = APeker.LabDato
                SisteVerdi(6) = FunnetVerdi
            End If
        End If
        If Valgtlnd = 7 Then
            If SisteDato(7) < APeker.LabDato Then
                SisteDato(7) = APeker.LabDato
                SisteVerdi(7) = FunnetVerdi
            End If
        End If

        If Valgtlnd = 601 Then
            If SisteDato(8) < APeker.LabDato Then
                SisteDato(8) = APeker.LabDato
                SisteVerdi(8) = FunnetVerdi
            End If
        End If
        If Valgtlnd = 602 Then
            If SisteDato(9) < APeker.LabDato Then
                SisteDato(9) = APeker.LabDato
                SisteVerdi(9) = FunnetVerdi
            End If
        End If


        '
    End Sub
    ''' <summary>
    ''' Rebuilds each entry's key the same way LeggTil does and removes the entry by that key.
    ''' </summary>
    Public Sub FjernAlle()
        '
        Dim strIndeksVerdi As String
        '
        For Each APeker In colLab
            strIndeksVerdi = APeker.LabPasID & "!" & APeker.LabInd.ToString & "!" & APeker.LabDato.ToString
            Slett(strIndeksVerdi)
        Next APeker
    End Sub
	''' <summary>
	''' Both collections must exist before any Add or lookup, so they are created here.
	''' </summary>
	Public Sub New()
		MyBase.New()
		colLab = New Collection
		colPasient = New Collection
	End Sub
	Private Sub Avslutt()
		colLab = Nothing
		colPasient = Nothing
	End Sub
End Class
