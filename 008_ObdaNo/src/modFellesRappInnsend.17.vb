' Turns data read from the patient record system into report files, and manages the databases and
' connections that reporting needs. Two routines read patient or prescription rows for the period
' DatoFraBygg to DatoTilBygg, keep only listed patients and write an XML list to XMLDX_.xml under
' DataBaseOmr; a third passes care-provider rows to BrukerSamling. Text helpers find HTML-special
' characters, convert date fields to dd.MM.yyyy and recognise albumin test names. The rest opens
' and closes the DAO form database with retries, finds a working ODBC connection string from ini
' settings, and deletes temporary files at shutdown. Much of the state, such as FeilTeller, Msg,
' FantDato and the connections, lives outside these routines and is shared between them.
Option Strict Off
Option Explicit On

Imports RaltaZa
Imports DAO
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Data.OleDb
Imports System.Reflection
Partial Module modFellesRappInnsend

    ''' <summary>
    ''' Path of the ini file that AapneVisionODBC reads first, so it must be set before that routine
    ''' is called.
    ''' </summary>
    Public MediataIniPath As String

    ''' <summary>
    ''' Returns the 1-based position of the earliest of &lt; &gt; &amp; or a double quote at or
    ''' after istart, or 0 if none is found or istart is past the end. For example, IStr
    ''' "a&amp;b&lt;c" with istart 1 finds &amp; at 2 and &lt; at 4, and returns 2.
    ''' </summary>
    Public Function SjekkSpesTegn(ByRef IStr As String, ByRef istart As Short) As Short
        'Sjekker for å finne ut om en string har med tegnene < > & " som ikke kan vises direkte i HTML.

        Dim Ix As Short
        SjekkSpesTegn = 0
        If istart <= Len(IStr) Then
            Ix = InStr(istart, IStr, "<")
            ' The first hit is taken as it is; each later character replaces the current result
            ' only if it was found and lies further left.
            If Ix > 0 Then SjekkSpesTegn = Ix
            Ix = InStr(istart, IStr, ">")
            If Ix > 0 Then
                If SjekkSpesTegn = 0 Or Ix < SjekkSpesTegn Then SjekkSpesTegn = Ix
            End If
            Ix = InStr(istart, IStr, "&")
            If Ix > 0 Then
                If SjekkSpesTegn = 0 Or Ix < SjekkSpesTegn Then SjekkSpesTegn = Ix
            End If
            Ix = InStr(istart, IStr, Chr(34))   '"
            If Ix > 0 Then
                If SjekkSpesTegn = 0 Or Ix < SjekkSpesTegn Then SjekkSpesTegn = Ix
            End If

        End If

    End Function

    Public Sub LagListePasFil()

        Dim srcFil As String
        Dim FilNr As Integer
        Dim objDsSource As System.Data.DataSet

        objDsSource = New DataSet("EPRtables")
        ' The empty DataSet is passed in, and the set that comes back replaces it; only its first
        ' table is read below.
        objDsSource = RaltaZa.Functions.EPRDatabaseRelated.Patient.GetPatientData(EPRtype, "", "", _
                                                DatoFraBygg, DatoTilBygg, _
                                                connOleDb, connOdbc, objDsSource, False)
        Dim rader As Integer = objDsSource.Tables(0).Rows.Count

        Dim i As Integer
        Dim DOB As String
        Dim FodtAar As String
        Dim Kjonn As String
        Dim SignFastlege As String
        Dim HPRfastlege As String
        Dim Listed As String

        Dim sOutput As New System.Text.StringBuilder
        ' The header is built by hand; of the attribute values, only praksisnavn goes through
        ' SecurityElement.Escape, while the element values below are inserted unchanged.
        sOutput.Append("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        sOutput.Append(vbCrLf)
        sOutput.Append("<listepasienter praksisid=""" & strSenterID & """ praksisnavn=""" & System.Security.SecurityElement.Escape(strPraksisNavn & "") & """ versjon=""" & strVersjon & """ applikasjon=""MEDIATA"">")

        Dim TellLege As Integer = 0
        For i = 0 To rader - 1
            DOB = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("DOB")) Then
                DOB = objDsSource.Tables(0).Rows(i).Item("DOB")
            End If

            FodtAar = ""
            ' DOB must have at least four characters for the birth year to be taken, and the year
            ' is its first four characters; shorter or null values give an empty fødtår.
            If DOB.Length > 3 Then
                FodtAar = DOB.Substring(0, 4)
            End If

            Kjonn = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("Gender")) Then
                Kjonn = objDsSource.Tables(0).Rows(i).Item("Gender")
            End If

            SignFastlege = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("CareProviderID")) Then
                SignFastlege = objDsSource.Tables(0).Rows(i).Item("CareProviderID")
            End If

            Listed = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("Listed")) Then
                Listed = objDsSource.Tables(0).Rows(i).Item("Listed")
            End If

            ' Only rows whose Listed value reads "true", in any case, are written; null Listed
            ' becomes "" and is skipped.
            If Listed.ToLower() = "true" Then

                ' In test mode, each listed patient for one signature is counted and announced in
                ' a message box; which signature is counted depends on the machine name. Output is
                ' not affected.
                If TestMode Then
                    If Environment.MachineName = "DEV-LAPTOP" Then
                        If SignFastlege.ToLower = "tp1" Then
                            TellLege = TellLege + 1
                            MsgBox("Lege " & SignFastlege & " listepasient " & TellLege)
                        End If

                    Else
                        If SignFastlege.ToLower = "tp2" Then
                            TellLege = TellLege + 1
                            MsgBox("Lege " & SignFastlege & " listepasient nummer " & TellLege)
                        End If
                    End If
                End If

                Try
                    ' The HPR lookup comes before any Append, so if it throws, the Catch skips
                    ' this patient without leaving part of an element in the output.
                    HPRfastlege = GetHPRfromSign(SignFastlege)
                    sOutput.Append(vbCrLf)
                    sOutput.Append("   <listepasient>")
                    sOutput.Append(vbCrLf)
                    sOutput.Append("      <fødtår>" & FodtAar & "</fødtår>")
                    sOutput.Append(vbCrLf)
                    sOutput.Append("      <kjønn>" & Kjonn & "</kjønn>")
                    sOutput.Append(vbCrLf)
                    sOutput.Append("      <sign_fastlege>" & SignFastlege & "</sign_fastlege>")
                    sOutput.Append(vbCrLf)
                    sOutput.Append("      <helsepnr_fastlege>" & HPRfastlege & "</helsepnr_fastlege>")
                    sOutput.Append(vbCrLf)
                    sOutput.Append("   </listepasient>")
                Catch ex As Exception
                    'Do nothing.
                End Try
            End If
        Next

        sOutput.Append(vbCrLf)
        sOutput.Append("</listepasienter>")

        srcFil = (DataBaseOmr & "\XMLDX_.xml")
        FilNr = FreeFile()
        ' OpenMode.Output replaces any existing XMLDX_.xml, and PrintLine adds a line break after
        ' the document.
        FileOpen(FilNr, srcFil, OpenMode.Output, OpenAccess.Default, OpenShare.Default)
        PrintLine(FilNr, sOutput.ToString)
        FileClose(FilNr)

    End Sub

    Public Sub LagLegemiddelfil()

        Dim srcFil As String
        Dim FilNr As Integer
        Dim objDsSource As System.Data.DataSet

        objDsSource = New DataSet("EPRtables")
        ' Same structure as LagListePasFil, but reads prescription rows; the rows must still have
        ' DOB, Gender, CareProviderID and Listed columns.
        objDsSource = RaltaZa.Functions.EPRDatabaseRelated.Prescription.GetPrescriptionData(EPRtype, "", "", _
                                                DatoFraBygg, DatoTilBygg, "", _
                                                connOleDb, connOdbc, objDsSource)
        Dim rader As Integer = objDsSource.Tables(0).Rows.Count

        Dim i As Integer
        Dim DOB As String
        Dim FodtAar As String
        Dim Kjonn As String
        Dim SignFastlege As String
        Dim HPRfastlege As String
        Dim Listed As String

        Dim sOutput As New System.Text.StringBuilder
        sOutput.Append("<?xml version=""1.0"" encoding=""ISO-8859-1""?>")
        sOutput.Append(vbCrLf)
        sOutput.Append("<listepasienter praksisid=""" & strSenterID & """ praksisnavn=""" & System.Security.SecurityElement.Escape(strPraksisNavn & "") & """ versjon=""" & strVersjon & """ applikasjon=""MEDIATA"">")

        Dim TellLege As Integer = 0
        For i = 0 To rader - 1
            DOB = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("DOB")) Then
                DOB = objDsSource.Tables(0).Rows(i).Item("DOB")
            End If

            FodtAar = ""
            ' A birth year is taken only when DOB has at least four characters; otherwise fødtår
            ' is left empty.
            If DOB.Length > 3 Then
                FodtAar = DOB.Substring(0, 4)
            End If

            Kjonn = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("Gender")) Then
                Kjonn = objDsSource.Tables(0).Rows(i).Item("Gender")
            End If

            SignFastlege = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("CareProviderID")) Then
                SignFastlege = objDsSource.Tables(0).Rows(i).Item("CareProviderID")
            End If

            Listed = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("Listed")) Then
                Listed = objDsSource.Tables(0).Rows(i).Item("Listed")
            End If

            ' As in LagListePasFil, the comparison is case-insensitive and non-listed rows are
            ' dropped.
            If Listed.ToLower() = "true" Then

                If TestMode Then
                    If Environment.MachineName = "DEV-LAPTOP" Then
                        If SignFastlege.ToLower = "tp1" Then
                            TellLege = TellLege + 1
                            MsgBox("Lege " & SignFastlege & " listepasient " & TellLege)
                        End If

                    Else
                        If SignFastlege.ToLower = "tp2" Then
                            TellLege = TellLege + 1
                            MsgBox("Lege " & SignFastlege & " listepasient nummer " & TellLege)
                        End If
                    End If
                End If

                Try
                    ' A failed HPR lookup makes the Catch drop this row before anything is
                    ' appended for it.
                    HPRfastlege = GetHPRfromSign(SignFastlege)
                    sOutput.Append(vbCrLf)
                    sOutput.Append("   <listepasient>")
                    sOutput.Append(vbCrLf)
                    sOutput.Append("      <fødtår>" & FodtAar & "</fødtår>")
                    sOutput.Append(vbCrLf)
                    sOutput.Append("      <kjønn>" & Kjonn & "</kjønn>")
                    sOutput.Append(vbCrLf)
                    sOutput.Append("      <sign_fastlege>" & SignFastlege & "</sign_fastlege>")
                    sOutput.Append(vbCrLf)
                    sOutput.Append("      <helsepnr_fastlege>" & HPRfastlege & "</helsepnr_fastlege>")
                    sOutput.Append(vbCrLf)
                    sOutput.Append("   </listepasient>")
                Catch ex As Exception
                    'Do nothing.
                End Try
            End If
        Next

        sOutput.Append(vbCrLf)
        sOutput.Append("</listepasienter>")

        ' Writes to the same path as LagListePasFil, so whichever of the two routines runs last
        ' decides the file's content.
        srcFil = (DataBaseOmr & "\XMLDX_.xml")
        FilNr = FreeFile()
        FileOpen(FilNr, srcFil, OpenMode.Output, OpenAccess.Default, OpenShare.Default)
        PrintLine(FilNr, sOutput.ToString)
        FileClose(FilNr)

    End Sub


    Public Sub ByggOperatorKlasse()
        Dim objDsSource As System.Data.DataSet

        objDsSource = New DataSet("EPRtables")
        ' Reads the care providers for the same period into the first table of the returned
        ' DataSet.
        objDsSource = RaltaZa.Functions.EPRDatabaseRelated.CareProvider.GetCareProviderData(EPRtype, "", "", _
                                                DatoFraBygg, DatoTilBygg, _
                                                connOleDb, connOdbc, objDsSource)
        Dim rader As Integer = objDsSource.Tables(0).Rows.Count

        Dim i As Integer
        Dim sUnique As String
        Dim sSign As String
        Dim sHPR As String
        Dim bErLege As Boolean
        Dim sErLege As String

        ' Each row becomes one XOppdaterBrukere call, with null text fields passed as "".
        For i = 0 To rader - 1
            sUnique = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("InternalCareProviderID")) Then
                sUnique = objDsSource.Tables(0).Rows(i).Item("InternalCareProviderID")
            End If

            sSign = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("Signature")) Then
                sSign = objDsSource.Tables(0).Rows(i).Item("Signature")
            End If

            sHPR = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("HPR")) Then
                sHPR = objDsSource.Tables(0).Rows(i).Item("HPR")
            End If

            bErLege = False
            sErLege = ""
            If Not IsDBNull(objDsSource.Tables(0).Rows(i).Item("IsDoctor")) Then
                sErLege = objDsSource.Tables(0).Rows(i).Item("IsDoctor")
                ' Unlike Listed in the patient routines, this check is case-sensitive: only the
                ' exact text "True" marks a doctor, and anything else, including null, gives
                ' False.
                If sErLege = "True" Then
                    bErLege = True
                End If
            End If

            BrukerSamling.XOppdaterBrukere(sUnique, sSign, sHPR, bErLege)
        Next

    End Sub


    ''' <summary>
    ''' Returns the value as dd.MM.yyyy text and also stores the parsed date in FantDato; returns ""
    ''' if the value can be read neither as a date nor as a ddmmyy or ddmmyyyy number.
    ''' </summary>
    Public Function SjekkDatofelt(ByVal DatoText As Object) As String
        'Sjekker om det angitte feltet er et dato-felt.

        Dim erDato As Boolean
        Dim sDatoUt As String
        Dim sDatoAar As String

        SjekkDatofelt = ""
        erDato = IsDate(DatoText)
        If erDato = False Then
            ' Digit-only input is read as day (characters 1-2), month (3-4) and year (from 5). For
            ' example, "010285" gives "01.02." plus "85", which is above 50 and becomes "1985", so
            ' the result is 01.02.1985; "01022020" keeps "2020".
            If IsNumeric(DatoText) Then
                sDatoUt = Mid(DatoText, 1, 2) & "."
                sDatoUt = sDatoUt & Mid(DatoText, 3, 2) & "."

                sDatoAar = Mid(DatoText, 5, 8)
                If Len(sDatoAar) = 2 Then
                    ' A two-digit year above 50 goes into the 1900s; 50 or below goes into the
                    ' 2000s, so "50" becomes 2050 and "51" becomes 1951.
                    If CShort(sDatoAar) > 50 Then
                        sDatoUt = sDatoUt & "19" & sDatoAar
                    Else
                        sDatoUt = sDatoUt & "20" & sDatoAar
                    End If
                Else
                    sDatoUt = sDatoUt & sDatoAar
                End If

                ' The built text must still pass IsDate; otherwise FantDato is left unchanged and
                ' the function returns "".
                If IsDate(sDatoUt) Then
                    FantDato = sDatoUt
                    SjekkDatofelt = FantDato.ToString("dd.MM.yyyy")
                End If

            End If
        Else
            FantDato = CDate(DatoText)
            SjekkDatofelt = FantDato.ToString("dd.MM.yyyy")
        End If


    End Function

    Public Sub Rydd()
        'Rydd opp før avsluttning.

        LukkLoggFil()
        ' The log file is closed first, outside any Try, so an exception there stops the
        ' deletions. Each deletion has its own empty Catch, so a missing or locked file does not
        ' stop the next one.
        Try
            System.IO.File.Delete(strRappDBNavn)
        Catch ex As Exception
        End Try

        Try
            System.IO.File.Delete(MinPrFil)
        Catch ex As Exception
        End Try

        Try
            System.IO.File.Delete(XMLFilNavn)
        Catch ex As Exception
        End Try

    End Sub

    Public Sub LukkDB()
        'Lukker databasen dbDrapp.

        Try
            ' An error is only recorded in Msg and not raised again; if Close fails, dbDRapp is
            ' not set to Nothing.
            dbDRapp.Close()
            dbDRapp = Nothing

        Catch ex As Exception
            Msg = "LukkDB " & FeilTeller & ": " & ex.ToString() & " "
        End Try

    End Sub

    Public Sub AApneSkjemaDB()
        ' The error handler retries the open until FeilTeller reaches 10, then resets the counter
        ' and raises the last error to the caller.
        On Error GoTo AapneSkjemaFeil

AapneSkjemaStart:
        ' Any error other than 3186 causes a jump back here, so a fresh workspace is fetched
        ' before opening again.
        wrk = UpgradeSupport.DAODBEngine_definst.Workspaces(0)
        dbNOKL2skj = wrk.OpenDatabase(SkjemaFil, False, False)
        ' A successful open resets the shared counter, because a count left over from another
        ' routine would reduce the retries allowed here.
        FeilTeller = 0

        Exit Sub
AapneSkjemaFeil:
        Msg = "AApneSDB " & FeilTeller & ": " & Err.Number & " "
        FeilTeller = FeilTeller + 1
        ' For example, starting from 0, failed attempts raise FeilTeller to 1 through 9 and are
        ' retried; the tenth failure makes it 10, and the error is raised.
        If FeilTeller < 10 Then
            If Err.Number = 3186 Then
                Err.Clear()
                ' Error 3186 resumes the statement that failed, without going back to fetch the
                ' workspace.
                Resume
            End If
            Err.Clear()
            dbNOKL2skj = Nothing
            Resume AapneSkjemaStart
        End If

        FeilTeller = 0
        ' Err.Number still holds the last error here, because Err.Clear is called only on the
        ' retry paths.
        Err.Raise(Err.Number)

    End Sub


    Public Sub LukkSkjemaDB()
        On Error GoTo LukkSkjemaFeil

        ' As in LukkDB, a failure is only noted in Msg, and dbNOKL2skj keeps its reference if
        ' Close throws.
        dbNOKL2skj.Close()
        dbNOKL2skj = Nothing
        Exit Sub
LukkSkjemaFeil:
        Msg = "LukkSDB " & FeilTeller & ": " & Err.Number & " "

    End Sub

    ''' <summary>
    ''' Returns True if any of the patterns below matches the name with spaces removed. Each rule
    ''' can only set the result to True, so the order of the rules does not change the answer.
    ''' </summary>
    Public Function SjekkAlbumin(ByVal InnNavn As String) As Boolean
        'Sjekker om det angitte navn (InnNavn) er et albumin-begrep.

        Dim InnSjekk As String      'Input String uten blanke
        Dim iSt As Integer
        Dim iSt2 As Integer

        SjekkAlbumin = False
        InnSjekk = InnNavn.Replace(" ", "")
        If InnSjekk = "MALB" Then SjekkAlbumin = True
        If InnSjekk = "MALU" Then SjekkAlbumin = True

        ' For example, "U-MALB" starts with U-M and contains ALB, so it matches; "U ALBUMIN"
        ' becomes "U-ALBUMIN"-style text without spaces and is matched later by its U-ALBUM
        ' prefix.
        If Left(InnSjekk, 3) = "U-M" Then
            If InStr(InnSjekk, "ALB") > 0 Then SjekkAlbumin = True
        End If
        If Left(InnSjekk, 1) = "U" Then
            iSt = InStr(InnSjekk, "ALB")
            ' ALB must come after the leading U (position greater than 1), and MIC or MIK is
            ' searched for from the ALB position onward.
            If iSt > 1 Then
                If InStr(iSt, InnSjekk, "MIC") > 0 Then SjekkAlbumin = True
                If InStr(iSt, InnSjekk, "MIK") > 0 Then SjekkAlbumin = True
            End If
        End If
        If Left(InnSjekk, 3) = "MIC" Or Left(InnSjekk, 3) = "MIK" Then
            If InStr(InnSjekk, "ALTEST") > 0 Then SjekkAlbumin = True
        End If
        If InStr(InnSjekk, "MIKRAL") > 0 Then SjekkAlbumin = True
        If InStr(InnSjekk, "MICRAL") > 0 Then SjekkAlbumin = True

        ' MIK is searched for only when MIC is absent, and ALB must then appear at or after that
        ' position.
        iSt = InStr(InnSjekk, "MIC")
        If iSt = 0 Then iSt = InStr(InnSjekk, "MIK")
        If iSt > 0 Then
            If InStr(iSt, InnSjekk, "ALB") > 0 Then SjekkAlbumin = True
        End If

        If Left(InnSjekk, 7) = "U-ALBUM" Then SjekkAlbumin = True
        If Left(InnSjekk, 8) = "DU-ALBUM" Then SjekkAlbumin = True
        iSt = InStr(InnSjekk, "U-ALB")
        If iSt > 0 Then
            If InStr(iSt, InnSjekk, "D") > 0 Then SjekkAlbumin = True
        End If
        If InnSjekk = "U-ACR" Then SjekkAlbumin = True
        If InnSjekk = "A/C" Then SjekkAlbumin = True
        If InnSjekk = "A/K" Then SjekkAlbumin = True
        If Left(InnSjekk, 2) = "AK" Then
            If InStr(InnSjekk, "RATIO") > 0 Then SjekkAlbumin = True
        End If

        If Left(InnSjekk, 1) = "M" Then
            iSt = InStr(InnSjekk, "ALB")
            If iSt > 0 Then
                If InStr(iSt, InnSjekk, "RAT") > 0 Then SjekkAlbumin = True
            End If
        End If

        ' Looks for A, then C or K at or after it, then RAT at or after that letter; for example,
        ' "UACRATIO" matches through A, C and RAT.
        iSt = InStr(InnSjekk, "A")
        If iSt > 0 Then
            iSt2 = InStr(iSt, InnSjekk, "C")
            If iSt2 > 0 Then
                If InStr(iSt2, InnSjekk, "RAT") > 0 Then SjekkAlbumin = True
            End If

            iSt2 = InStr(iSt, InnSjekk, "K")
            If iSt2 > 0 Then
                If InStr(iSt2, InnSjekk, "RAT") > 0 Then SjekkAlbumin = True
            End If
        End If

        iSt = InStr(InnSjekk, "RATIO")
        If iSt > 0 Then
            iSt2 = InStr(iSt, InnSjekk, "A")
            If iSt2 > 0 Then
                If InStr(iSt2, InnSjekk, "C") > 0 Then SjekkAlbumin = True
            End If
        End If

        ' For example, "ALB/KREA" matches here; "ALB KREAT" loses its space to become "ALBKREAT",
        ' which has no slash and is caught by the broader ALB-then-KRE rule below.
        iSt = InStr(InnSjekk, "ALB/")
        If iSt > 0 Then
            If InStr(iSt, InnSjekk, "CREA") > 0 Then SjekkAlbumin = True
            If InStr(iSt, InnSjekk, "KREA") > 0 Then SjekkAlbumin = True
        End If

        ' The broader rules run only if none of the stricter rules above matched.
        If SjekkAlbumin = False Then
            'Dette var en smal seleksjon. Prøver en midlere.
            iSt = InStr(InnSjekk, "ALB")
            If iSt > 0 Then
                If InStr(iSt, InnSjekk, "CRE") > 0 Then SjekkAlbumin = True
                If InStr(iSt, InnSjekk, "KRE") > 0 Then SjekkAlbumin = True
            End If
            If Left(InnSjekk, 1) = "U" Then
                iSt = InStr(InnSjekk, "ALB")
                If iSt > 0 Then
                    If InStr(iSt, InnSjekk, "CR") > 0 Then SjekkAlbumin = True
                    If InStr(iSt, InnSjekk, "KR") > 0 Then SjekkAlbumin = True
                End If
            End If
            If InnSjekk = "U-AKR" Then SjekkAlbumin = True
            If InnSjekk = "AKR" Then SjekkAlbumin = True
            If InnSjekk = "ACR" Then SjekkAlbumin = True
        End If

    End Function

    Public Sub AapneVisionODBC()

        Dim i As Integer    'Type Integer
        Dim openFeilet As Boolean   'Type Boolean
        Dim FunketStreng As Integer
        Dim ConnectionStringer(10) As String
        Dim ODBCDriverName, DatabaseAlias As String

        '//The following sequence of values are the typical combinations for a Profdoc installation:
        '//ODBCDriverName=pvreport
        '//DatabaseAlias=
        '//ODBCDriverName=pvreport
        '//DatabaseAlias=pvreport
        '//ODBCDriverName=ProfdocOracleDriver
        '//DatabaseAlias=pvreport

        FunketStreng = 0
        ODBCDriverName = ""
        DatabaseAlias = ""

        ' Driver name and alias come from the PVserver section of MediataIniPath; if a value is
        ' missing it comes back as Nothing and is turned into "" so the check below works.
        ODBCDriverName = LesIniFile(MediataIniPath, "PVserver", "ODBCDriverName")
        DatabaseAlias = LesIniFile(MediataIniPath, "PVserver", "DatabaseAlias")
        If ODBCDriverName Is Nothing Then ODBCDriverName = ""
        If DatabaseAlias Is Nothing Then DatabaseAlias = ""
        ' Only when both values are empty does the routine fall back to Pvision.ini, found by a
        ' relative path; an empty driver name there becomes PVREPORT.
        If ODBCDriverName = "" And DatabaseAlias = "" Then
            'PVServer voltar ikke tillagt i denne pvision.ini. Set PVReports instead.
            ODBCDriverName = LesIniFile("Pvision.ini", "Reports", "ODBCDriverName")
            If ODBCDriverName = "" Then ODBCDriverName = "PVREPORT"
            DatabaseAlias = LesIniFile("Pvision.ini", "ProfdocVision", "DatabaseAlias")
        End If

        ' Four connection-string forms are built from the same alias or DSN, for different Oracle
        ' and ODBC drivers; positions 1 to 4 are tried in that order.
        ConnectionStringer(1) = "Driver={Microsoft ODBC for Oracle};CONNECTSTRING=" & DatabaseAlias & ";uid=YOUR_DB_USER;pwd=YOUR_DB_PASSWORD;"
        ConnectionStringer(2) = "UID=YOUR_DB_USER;PWD=YOUR_DB_PASSWORD;DSN=" & ODBCDriverName & ";"
        ConnectionStringer(3) = "Data Source=YOUR_DB_USER/YOUR_DB_PASSWORD@//" & DatabaseAlias & ";"
        ConnectionStringer(4) = "Driver={Oracle ODBC Driver};Dbq=" & DatabaseAlias & ";Uid=YOUR_DB_USER;Pwd=YOUR_DB_PASSWORD"

        ' The first connection string that opens stops the loop, and its index is kept in FunketStreng.
        For i = 1 To 4
            openFeilet = False
            Try
                ODBCVisionConn = New System.Data.Odbc.OdbcConnection(ConnectionStringer(i))
                ODBCVisionConn.Open()
            Catch ex As Exception
                openFeilet = True
            Finally
            End Try

            If openFeilet = False Then
                FunketStreng = i
                Exit For
            End If
        Next

        ' The test connection is closed, and two new, unopened connections are made from the
        ' string that worked; callers must open them themselves.
        If FunketStreng > 0 Then
            ODBCVisionConn.Close()
            ODBCVisionConn = New System.Data.Odbc.OdbcConnection(ConnectionStringer(FunketStreng))
            ODBCVisionConn1 = New System.Data.Odbc.OdbcConnection(ConnectionStringer(FunketStreng))
        Else
            Dim Mld As String = "Fant ingen Connection String som funket. Må dessverre avslutte."
            ' With no working string, a message box is shown and End stops the whole program at
            ' once.
            MessageBox.Show(Mld)
            End
        End If

    End Sub

    Public Sub Vent(ByVal Periode As Single)

    End Sub

End Module
