' Recomputes the diabetes form's visual state after input. It opens or closes dependent questions
' according to their parent answers, keeps the diet-only answer consistent with the medication
' answers, colors each answer button and text box as answered or unanswered, and shows a
' percent-complete figure. The steps run in a fixed order because later ones read what earlier
' ones wrote: medication and diet first, then the dependent fields, then the counting loops, then
' the color copies to the date checkboxes. State kept across calls includes SisteKostSvar, which
' holds the diet answer from the previous pass, and ctrControl, Tekstnavn, FormLoad and Historikk,
' which control the early exits and the highlighting. The method blocks the calling thread for
' Delay milliseconds and processes pending window messages twice.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Threading
Imports System.Drawing.Printing

Partial Friend Class PeldevioDiab
	Inherits System.Windows.Forms.Form
	
	'Visuell sjekk av innhold
    Public Sub SjekkInnhold(ByVal Delay As Integer)
        'Sjekker innhold i alle felter og gir status = utfylt
        'TabStoper styres av om feltene er enabled og evt. utfyllingshjelpefunksjonen.

        If Not ActiveControl Is Nothing And Not ctrControl Is Nothing Then
            ' Skips the whole refresh when the focused control is the one stored in ctrControl.
            ' The match is by Name only, and the test applies only when both references are set.
            If ActiveControl.Name = ctrControl.Name Then
                Return
            End If
        End If

        ' Blocks the calling thread for Delay milliseconds. Zero only yields the time slice, -1
        ' blocks indefinitely, and any other negative value throws ArgumentOutOfRangeException.
        Thread.Sleep(Delay)

        If Historikk Then
            lblHistorikk.Visible = True
        Else
            lblHistorikk.Visible = False
        End If

        ' After the initial load, both ActiveControl and ctrControl must be set for the checks to
        ' run. While FormLoad is True the method continues even when both are Nothing, so a
        ' freshly loaded form still gets colored and counted.
        If FormLoad = False Then 'Ingen utfylling første gang, men sjekk innhold
            If ActiveControl Is Nothing Or ctrControl Is Nothing Then
                Exit Sub
            End If
        End If

        ' Most updates go through DefInstance, but some lines use this instance's members
        ' directly. The two agree only when this method runs on the default instance.
        Dim myPeldevioDiab As PeldevioDiab = DefInstance
        ' RGButfylt colors answered fields and RGBbakgrunn colors fields still showing "?". Both
        ' are OLE color values passed through ColorTranslator.FromOle.
        Dim RGButfylt As Double = 14548990
        Dim RGBbakgrunn As Double = 8438015

        ' x counts answered fields and is later divided by StatusTeller to give the percentage. n
        ' is the shared loop index.
        Dim x As Short = 0
        Dim n As Integer = 0

        'Uvisse valg/funksjoner
        If chkFastMed.Checked = False Then
            'Vise kost
            If myPeldevioDiab.lblKost.Caption = "ja" Then
                ' Diet-only treatment without chkFastMed forces all medication answers to "nei"
                ' and clears the insulin administration answer. The medication test below that sets lblKost is then
                ' skipped, so these values cannot flip it back.
                myPeldevioDiab.lblMet.Caption = "nei"
                myPeldevioDiab.lblMet.ActiveCaption = "nei"
                myPeldevioDiab.lblSU.Caption = "nei"
                myPeldevioDiab.lblSU.ActiveCaption = "nei"
                myPeldevioDiab.lblGlit.Caption = "nei"
                myPeldevioDiab.lblGlit.ActiveCaption = "nei"
                myPeldevioDiab.lblGLP1.Caption = "nei"
                myPeldevioDiab.lblGLP1.ActiveCaption = "nei"
                myPeldevioDiab.lblDPP4.Caption = "nei"
                myPeldevioDiab.lblDPP4.ActiveCaption = "nei"
                myPeldevioDiab.lblSGLT2.Caption = "nei"
                myPeldevioDiab.lblSGLT2.ActiveCaption = "nei"
                myPeldevioDiab.lblIns.Caption = "nei"
                myPeldevioDiab.lblIns.ActiveCaption = "nei"
                myPeldevioDiab.lblInsulinAdm.Caption = ""
                myPeldevioDiab.lblInsulinAdm.ActiveCaption = ""
                myPeldevioDiab.lblAndreD.Caption = "nei"
                myPeldevioDiab.lblAndreD.ActiveCaption = "nei"
            End If

            ' "Ukjent" locks the medication questions the same way "ja" does, taking them out of
            ' the tab order. It leaves their captions untouched, while "ja" forces them to "nei"
            ' above. lblInsulinAdm is disabled here too.
            If myPeldevioDiab.lblKost.Caption = "ja" Or myPeldevioDiab.lblKost.Caption = "Ukjent" Then
                myPeldevioDiab.lblMet.CtlEnabled = False
                myPeldevioDiab.lblSU.CtlEnabled = False
                myPeldevioDiab.lblGlit.CtlEnabled = False
                myPeldevioDiab.lblGLP1.CtlEnabled = False
                myPeldevioDiab.lblDPP4.CtlEnabled = False
                myPeldevioDiab.lblSGLT2.CtlEnabled = False
                myPeldevioDiab.lblIns.CtlEnabled = False
                myPeldevioDiab.lblInsulinAdm.CtlEnabled = False
                myPeldevioDiab.lblAndreD.CtlEnabled = False
                myPeldevioDiab.lblMet.TabStop = False
                myPeldevioDiab.lblSU.TabStop = False
                myPeldevioDiab.lblGlit.TabStop = False
                myPeldevioDiab.lblGLP1.TabStop = False
                myPeldevioDiab.lblDPP4.TabStop = False
                myPeldevioDiab.lblSGLT2.TabStop = False
                myPeldevioDiab.lblIns.TabStop = False
                myPeldevioDiab.lblInsulinAdm.TabStop = False
                myPeldevioDiab.lblAndreD.TabStop = False

            Else
                ' This branch does not re-enable lblInsulinAdm. Its state is decided later by the
                ' lblIns block.
                myPeldevioDiab.lblMet.CtlEnabled = True
                myPeldevioDiab.lblSU.CtlEnabled = True
                myPeldevioDiab.lblGlit.CtlEnabled = True
                myPeldevioDiab.lblGLP1.CtlEnabled = True
                myPeldevioDiab.lblDPP4.CtlEnabled = True
                myPeldevioDiab.lblSGLT2.CtlEnabled = True
                myPeldevioDiab.lblIns.CtlEnabled = True
                myPeldevioDiab.lblAndreD.CtlEnabled = True
                myPeldevioDiab.lblMet.TabStop = True
                myPeldevioDiab.lblSU.TabStop = True
                myPeldevioDiab.lblGlit.TabStop = True
                myPeldevioDiab.lblGLP1.TabStop = True
                myPeldevioDiab.lblDPP4.TabStop = True
                myPeldevioDiab.lblSGLT2.TabStop = True
                myPeldevioDiab.lblIns.TabStop = True
                myPeldevioDiab.lblAndreD.TabStop = True
                myPeldevioDiab.chkMet.Enabled = True
                myPeldevioDiab.chkSU.Enabled = True
                myPeldevioDiab.chkGlit.Enabled = True
                myPeldevioDiab.chkGLP1.Enabled = True
                myPeldevioDiab.chkDPP4.Enabled = True
                myPeldevioDiab.chkSGLT2.Enabled = True
                myPeldevioDiab.chkIns.Enabled = True
                myPeldevioDiab.chkAndreD.Enabled = True

                ' SisteKostSvar holds the diet answer from the previous call. If diet was "ja"
                ' before and is no longer, the "nei" answers that diet forced are reopened as "?".
                ' Otherwise the all-"nei" test below would flip lblKost straight back to "ja".
                ' Example: the user changes Kost from "ja" to "nei". All eight captions are "nei"
                ' and become "?", so neither test below matches and Kost stays "nei".
                If SisteKostSvar = "ja" Then
                    If myPeldevioDiab.lblMet.Caption = "nei" Then
                        myPeldevioDiab.lblMet.Caption = "?"
                        myPeldevioDiab.lblMet.ActiveCaption = "?"
                    End If
                    If myPeldevioDiab.lblSU.Caption = "nei" Then
                        myPeldevioDiab.lblSU.Caption = "?"
                        myPeldevioDiab.lblSU.ActiveCaption = "?"
                    End If
                    If myPeldevioDiab.lblGlit.Caption = "nei" Then
                        myPeldevioDiab.lblGlit.Caption = "?"
                        myPeldevioDiab.lblGlit.ActiveCaption = "?"
                    End If
                    If myPeldevioDiab.lblGLP1.Caption = "nei" Then
                        myPeldevioDiab.lblGLP1.Caption = "?"
                        myPeldevioDiab.lblGLP1.ActiveCaption = "?"
                    End If
                    If myPeldevioDiab.lblDPP4.Caption = "nei" Then
                        myPeldevioDiab.lblDPP4.Caption = "?"
                        myPeldevioDiab.lblDPP4.ActiveCaption = "?"
                    End If
                    If myPeldevioDiab.lblSGLT2.Caption = "nei" Then
                        myPeldevioDiab.lblSGLT2.Caption = "?"
                        myPeldevioDiab.lblSGLT2.ActiveCaption = "?"
                    End If
                    If myPeldevioDiab.lblIns.Caption = "nei" Then
                        myPeldevioDiab.lblIns.Caption = "?"
                        myPeldevioDiab.lblIns.ActiveCaption = "?"
                    End If
                    If myPeldevioDiab.lblAndreD.Caption = "nei" Then
                        myPeldevioDiab.lblAndreD.Caption = "?"
                        myPeldevioDiab.lblAndreD.ActiveCaption = "?"
                    End If
                End If

                ' Derives the diet answer from the medication answers. Any "ja" sets Kost to
                ' "nei", and all eight "nei" sets it to "ja". Any mix that includes "?" or another
                ' caption leaves Kost as it is.
                If myPeldevioDiab.lblMet.Caption = "ja" Or myPeldevioDiab.lblSU.Caption = "ja" Or lblGlit.Caption = "ja" Or myPeldevioDiab.lblGLP1.Caption = "ja" Or lblDPP4.Caption = "ja" Or myPeldevioDiab.lblSGLT2.Caption = "ja" Or lblIns.Caption = "ja" Or myPeldevioDiab.lblAndreD.Caption = "ja" Then
                    myPeldevioDiab.lblKost.Caption = "nei"
                    myPeldevioDiab.lblKost.ActiveCaption = "nei"
                ElseIf myPeldevioDiab.lblMet.Caption = "nei" And myPeldevioDiab.lblSU.Caption = "nei" And lblGlit.Caption = "nei" And myPeldevioDiab.lblGLP1.Caption = "nei" And lblDPP4.Caption = "nei" And myPeldevioDiab.lblSGLT2.Caption = "nei" And lblIns.Caption = "nei" And myPeldevioDiab.lblAndreD.Caption = "nei" Then
                    myPeldevioDiab.lblKost.Caption = "ja"
                    myPeldevioDiab.lblKost.ActiveCaption = "ja"
                End If
            End If
        Else
            ' When chkFastMed is checked, the rule is one-way. Any medication "ja" forces Kost to
            ' "nei", but nothing here sets Kost to "ja" or touches the medication captions.
            Dim Temp As Boolean = False
            If myPeldevioDiab.lblMet.Caption = "ja" Then Temp = True
            If myPeldevioDiab.lblSU.Caption = "ja" Then Temp = True
            If myPeldevioDiab.lblGlit.Caption = "ja" Then Temp = True
            If myPeldevioDiab.lblGLP1.Caption = "ja" Then Temp = True
            If myPeldevioDiab.lblDPP4.Caption = "ja" Then Temp = True
            If myPeldevioDiab.lblSGLT2.Caption = "ja" Then Temp = True
            If myPeldevioDiab.lblIns.Caption = "ja" Then Temp = True
            If myPeldevioDiab.lblAndreD.Caption = "ja" Then Temp = True
            If Temp = True Then
                myPeldevioDiab.lblKost.Caption = "nei"
                myPeldevioDiab.lblKost.ActiveCaption = "nei"  'Fordi lblKost settes til ja i Buttons_Click
            End If
        End If

        ' The Fkort question is open unless diet is "ja". An empty caption becomes "?"
        ' (unanswered), and any other real answer gets the answered color.
        If myPeldevioDiab.lblKost.Caption <> "ja" Then
            myPeldevioDiab.lblFkort.CtlEnabled = True
            myPeldevioDiab.lblFkort.TabStop = True
            myPeldevioDiab.chkFkort.Enabled = True
            myPeldevioDiab.chkFkort.ForeColor = System.Drawing.Color.Black
            If myPeldevioDiab.lblFkort.Caption = "" Then
                myPeldevioDiab.lblFkort.Caption = "?"
                myPeldevioDiab.lblFkort.ActiveCaption = "?"
            ElseIf myPeldevioDiab.lblFkort.Caption <> "?" Then
                myPeldevioDiab.lblFkort.CtlBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.lblFkort.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.picFkort.BackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
            End If
        Else
            ' Closing clears the caption, gives the inactive color to the label, checkbox and
            ' picture box, and greys the checkbox text.
            myPeldevioDiab.lblFkort.Caption = ""
            myPeldevioDiab.picFkort.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.chkFkort.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblFkort.CtlBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblFkort.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblFkort.CtlEnabled = False
            myPeldevioDiab.lblFkort.TabStop = False
            myPeldevioDiab.chkFkort.ForeColor = System.Drawing.Color.DarkGray
        End If
        ' Stored for the next call's test above. It must come after every change to lblKost in
        ' this pass.
        SisteKostSvar = lblKost.Caption

        ' The dependent-question pattern repeats four more times below. While the parent answer
        ' opens the question, an empty caption becomes "?" and a real answer gets RGButfylt. A "?"
        ' leaves the picture box color as it was. When closed, the caption is emptied, the control
        ' is disabled, and the shared inactive OLE color is applied.
        If myPeldevioDiab.lblHjerte.Caption = "ja" Then
            myPeldevioDiab.lblKoronarDebut.CtlEnabled = True
            myPeldevioDiab.lblKoronarDebut.TabStop = True
            myPeldevioDiab.chkKoronarDebut.Enabled = True
            If myPeldevioDiab.lblKoronarDebut.Caption = "" Then
                myPeldevioDiab.lblKoronarDebut.Caption = "?"
                myPeldevioDiab.lblKoronarDebut.ActiveCaption = "?"
            ElseIf myPeldevioDiab.lblKoronarDebut.Caption <> "?" Then
                myPeldevioDiab.lblKoronarDebut.CtlBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.lblKoronarDebut.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.picKoronarDebut.BackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
            End If
        Else
            myPeldevioDiab.lblKoronarDebut.Caption = ""
            myPeldevioDiab.lblKoronarDebut.CtlEnabled = False
            myPeldevioDiab.lblKoronarDebut.TabStop = False
            myPeldevioDiab.chkKoronarDebut.Enabled = False
            myPeldevioDiab.picKoronarDebut.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.chkKoronarDebut.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblKoronarDebut.CtlBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblKoronarDebut.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
        End If

        ' Same pattern, with the stroke debut question depending on lblHjerne being "ja".
        If myPeldevioDiab.lblHjerne.Caption = "ja" Then
            myPeldevioDiab.lblHjerneslagDebut.CtlEnabled = True
            myPeldevioDiab.lblHjerneslagDebut.TabStop = True
            myPeldevioDiab.chkHjerneslagDebut.Enabled = True
            If myPeldevioDiab.lblHjerneslagDebut.Caption = "" Then
                myPeldevioDiab.lblHjerneslagDebut.Caption = "?"
                myPeldevioDiab.lblHjerneslagDebut.ActiveCaption = "?"
            ElseIf myPeldevioDiab.lblHjerneslagDebut.Caption <> "?" Then
                myPeldevioDiab.lblHjerneslagDebut.CtlBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.lblHjerneslagDebut.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.picHjerneslagDebut.BackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
            End If
        Else
            myPeldevioDiab.lblHjerneslagDebut.Caption = ""
            myPeldevioDiab.lblHjerneslagDebut.CtlEnabled = False
            myPeldevioDiab.lblHjerneslagDebut.TabStop = False
            myPeldevioDiab.chkHjerneslagDebut.Enabled = False
            myPeldevioDiab.picHjerneslagDebut.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.chkHjerneslagDebut.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblHjerneslagDebut.CtlBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblHjerneslagDebut.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
        End If

        ' lblLaser opens only for the caption "laserbeh.", and the StatusTeller count below uses the same
        ' test.
        If myPeldevioDiab.lblRetinopati.Caption = "laserbeh." Then
            myPeldevioDiab.lblLaser.CtlEnabled = True
            myPeldevioDiab.lblLaser.TabStop = True
            myPeldevioDiab.chkLaser.Enabled = True
            If myPeldevioDiab.lblLaser.Caption = "" Then
                myPeldevioDiab.lblLaser.Caption = "?"
                myPeldevioDiab.lblLaser.ActiveCaption = "?"
            ElseIf myPeldevioDiab.lblLaser.Caption <> "?" Then
                myPeldevioDiab.lblLaser.CtlBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.lblLaser.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.picLaser.BackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
            End If
        Else
            myPeldevioDiab.lblLaser.Caption = ""
            myPeldevioDiab.lblLaser.CtlEnabled = False
            myPeldevioDiab.lblLaser.TabStop = False
            myPeldevioDiab.chkLaser.Enabled = False
            myPeldevioDiab.picLaser.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.chkLaser.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblLaser.CtlBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblLaser.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
        End If

        ' The amputation debut question opens for any amputation caption that contains the
        ' case-sensitive substring "ankel". The StatusTeller count below uses the same test.
        If myPeldevioDiab.lblAmputasjon.Caption.Contains("ankel") Then
            myPeldevioDiab.lblAmputasjonDebut.CtlEnabled = True
            myPeldevioDiab.lblAmputasjonDebut.TabStop = True
            myPeldevioDiab.chkAmputasjonDebut.Enabled = True
            If myPeldevioDiab.lblAmputasjonDebut.Caption = "" Then
                myPeldevioDiab.lblAmputasjonDebut.Caption = "?"
                myPeldevioDiab.lblAmputasjonDebut.ActiveCaption = "?"
            ElseIf myPeldevioDiab.lblAmputasjonDebut.Caption <> "?" Then
                myPeldevioDiab.lblAmputasjonDebut.CtlBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.lblAmputasjonDebut.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.picAmputasjonDebut.BackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
            End If
        Else
            myPeldevioDiab.lblAmputasjonDebut.Caption = ""
            myPeldevioDiab.lblAmputasjonDebut.CtlEnabled = False
            myPeldevioDiab.lblAmputasjonDebut.TabStop = False
            myPeldevioDiab.chkAmputasjonDebut.Enabled = False
            myPeldevioDiab.picAmputasjonDebut.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.chkAmputasjonDebut.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblAmputasjonDebut.CtlBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblAmputasjonDebut.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
        End If

        ' Insulin administration follows lblIns alone, whichever diet branch ran. With diet "ja",
        ' the insulin answer was already forced to "nei", so this always closes and empties the
        ' field.
        If myPeldevioDiab.lblIns.Caption = "ja" Then
            myPeldevioDiab.lblInsulinAdm.CtlEnabled = True
            myPeldevioDiab.lblInsulinAdm.TabStop = True
            myPeldevioDiab.chkInsulinAdm.Enabled = True
            If myPeldevioDiab.lblInsulinAdm.Caption = "" Then
                myPeldevioDiab.lblInsulinAdm.Caption = "?"
                myPeldevioDiab.lblInsulinAdm.ActiveCaption = "?"
            ElseIf myPeldevioDiab.lblInsulinAdm.Caption <> "?" Then
                myPeldevioDiab.lblInsulinAdm.CtlBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.lblInsulinAdm.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                myPeldevioDiab.picInsulinAdm.BackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
            End If
        Else
            myPeldevioDiab.lblInsulinAdm.Caption = ""
            myPeldevioDiab.lblInsulinAdm.CtlEnabled = False
            myPeldevioDiab.lblInsulinAdm.TabStop = False
            myPeldevioDiab.chkInsulinAdm.Enabled = False
            myPeldevioDiab.picInsulinAdm.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.chkInsulinAdm.BackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblInsulinAdm.CtlBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
            myPeldevioDiab.lblInsulinAdm.ActiveBackColor = System.Drawing.ColorTranslator.FromOle(15658734)
        End If

        'garanterer at alle skjema innlasting er ferdig før utfylling sjekkes
        Me.Refresh()
        ' Repaints the form and runs queued window messages before anything is counted. Any
        ' handler that runs here sees, and may change, the state set so far.
        System.Windows.Forms.Application.DoEvents()

        'Foreløpig uvisse ting:
        'Diverse risiko etc.
        myPeldevioDiab.txtRisiko.BackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
        ' The risk box is given the answered color before BeregnRisiko recomputes the risk.
        Call BeregnRisiko()

        tlblRisiko.Enabled = True

        txtKMI.BackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)

        ' The array holds 44 answer buttons: 39 that always count toward completion and five
        ' dependent debut or follow-up questions. Its order has no effect on the result.
        Dim allButtons As AxMBActiveLink.AxActiveLink() = {lblSamtykke, lblDiabType, _
        lblKurs, _
        lblFotpuls, lblVibra, lblEgenktr, lblRoyk, lblMosjon, _
        lblOye, lblIndremed, lblForeldreBarn, lblHjerteslekt, lblEtnisk, _
        lblKost, lblMet, lblSU, lblGlit, lblGLP1, lblDPP4, lblSGLT2, lblAndreD, lblIns, lblInsulinAdm, lblTromb, lblWarfarin, lblLipid, lblACE, lblAntallBT, _
        lblHjerte, lblKoronarDebut, lblAtrieflimmer, lblHjerne, lblHjerneslagDebut, _
        lblRetinopati, lblLaser, lblSyn, lblNyrepat, lblSirkulasjon, lblAmputasjon, lblAmputasjonDebut, lblSaar, lblFedme, lblHypoglyk, lblFkort}

        ' Every caption other than "?" adds one to x, including an empty caption. Only "?"
        ' captions get RGBbakgrunn.
        For n = 0 To allButtons.Length - 1
            If allButtons(n).Name = "lblEgenktr" Then
                Dim egenkontroll As String = ""
            End If

            If allButtons(n).Caption <> "?" Then
                ' For the five dependent questions, the inner tests do nothing. Their colors were
                ' already set by the dependent blocks, so only the count applies to them here.
                If allButtons(n).Name = "lblKoronarDebut" Then
                    If lblHjerte.Caption <> "ja" Then
                        'Do Nothing
                    End If
                ElseIf allButtons(n).Name = "lblHjerneslagDebut" Then
                    If lblHjerne.Caption <> "ja" Then
                        'Do nothing
                    End If
                ElseIf allButtons(n).Name = "lblLaser" Then
                    If lblRetinopati.Caption <> "ja" Then
                        'Do nothing
                    End If
                ElseIf allButtons(n).Name = "lblAmputasjonDebut" Then
                    If myPeldevioDiab.lblAmputasjon.Caption.Contains("ankel") Then
                        'do nothing
                    End If
                ElseIf allButtons(n).Name = "lblInsulinAdm" Then
                    If lblIns.Caption <> "ja" Then
                        'Do nothing
                    End If
                Else
                    ' Ordinary answered buttons get the answered color on both the normal and the
                    ' active back color.
                    allButtons(n).CtlBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                    allButtons(n).ActiveBackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                End If

                ' Closed dependents have an empty caption and are counted here too. That extra
                ' count is removed again after StatusTeller is adjusted.
                x = x + 1
            Else
                allButtons(n).CtlBackColor = System.Drawing.ColorTranslator.FromOle(RGBbakgrunn)
                allButtons(n).ActiveBackColor = System.Drawing.ColorTranslator.FromOle(RGBbakgrunn)
            End If

            ' Keeps the active caption in step with the caption for every button, including those
            ' changed earlier in this pass.
            allButtons(n).ActiveCaption = allButtons(n).Caption
        Next

        ' The four core text boxes count toward completion alongside the 39 fixed buttons.
        Dim allTextBoxes As Control() = {txtDiagAar, txtHoyde, txtVekt, txtBT}

        n = 0
        For n = 0 To allTextBoxes.Length - 1
            ' A blank box is unanswered and uncounted. A box holding exactly "0" after trimming is
            ' neither counted nor recolored, so it keeps whatever back color it had. Any other
            ' text is answered and counted.
            If allTextBoxes(n).Text.Trim = "" Then
                allTextBoxes(n).BackColor = System.Drawing.ColorTranslator.FromOle(RGBbakgrunn)
            Else
                If Not Trim(allTextBoxes(n).Text) = "0" Then
                    allTextBoxes(n).BackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
                    x = x + 1
                End If
            End If
        Next


        'Tekstboks for lab
        Dim allTextBoxesLab As Control() = {txtM_HbA1c, txtM_KolRatio, txtM_LDL, txtM_Trigl, txtM_BT, txtM_Vekt}

        n = 0
        For n = 0 To allTextBoxesLab.Length - 1
            ' Lab fields always get the answered color and never count toward the percentage.
            allTextBoxesLab(n).BackColor = System.Drawing.ColorTranslator.FromOle(RGButfylt)
        Next


        'Teller fremdriften
        'Antall mulige for hvert utfyllingsfelt
        Dim StatusTeller As Short = 43


        'Beregning utfyllingsgrad/prosent
        If lblHjerte.Caption = "ja" Then
            ' The base of 43 is the 39 fixed buttons plus the four text boxes. Each of these five
            ' tests adds one slot when its dependent question is open, using the same conditions
            ' that opened it.
            StatusTeller = StatusTeller + 1
        End If
        If lblHjerne.Caption = "ja" Then
            StatusTeller = StatusTeller + 1
        End If
        If lblRetinopati.Caption = "laserbeh." Then
            StatusTeller = StatusTeller + 1
        End If
        If myPeldevioDiab.lblAmputasjon.Caption.Contains("ankel") Then
            StatusTeller = StatusTeller + 1
        End If
        If lblIns.Caption = "ja" Then
            StatusTeller = StatusTeller + 1
        End If
        'Debutår teller ikke lengre
        If lblKoronarDebut.Caption = "" Then
            ' Each empty dependent caption was counted as answered in the loop, so it is
            ' subtracted here. Example: with lblHjerte "nei", KoronarDebut is empty, counted once
            ' and removed once, and StatusTeller stays 43. With lblHjerte "ja" and KoronarDebut
            ' "?", it is neither counted nor removed, but StatusTeller becomes 44.
            x = x - 1
        End If
        If lblHjerneslagDebut.Caption = "" Then
            x = x - 1
        End If
        If lblLaser.Caption = "" Then
            x = x - 1
        End If
        If lblAmputasjonDebut.Caption = "" Then
            x = x - 1
        End If
        If lblInsulinAdm.Caption = "" Then
            x = x - 1
        End If

        ' The division is floating point and CShort rounds to the nearest whole number, with
        ' halves going to the nearest even number. Example: 40 answered of 43 gives 93.02, shown
        ' as "93% utfylt". All 44 answered of 44 gives 100.
        Dim Prosent As Short = CShort(x * 100 / StatusTeller)
        myPeldevioDiab.xlblUtfylt.Text = CStr(Prosent) & "% utfylt"
        If Prosent = 0 Then
            ' A zero percentage uses one fixed OLE color for the text and any other value uses
            ' another.
            myPeldevioDiab.xlblUtfylt.ForeColor = System.Drawing.ColorTranslator.FromOle(255)
        Else
            myPeldevioDiab.xlblUtfylt.ForeColor = System.Drawing.ColorTranslator.FromOle(32768)
        End If

        'altlist eventuelt tekstboks/-ene
        If Not ctrControl Is Nothing Then
            ' When the focus is in altList and Tekstnavn is etxtEnter, the current control gets
            ' its own highlight color. This runs after the loop so it overrides the answered or
            ' "?" color just applied.
            If Not ActiveControl Is Nothing Then
                If ActiveControl.Name = "altList" Then
                    If Not Tekstnavn Is Nothing Then
                        If Tekstnavn.Name = "etxtEnter" Then
                            ctrControl.CtlBackColor = ColorTranslator.FromOle(11206570)
                            ctrControl.ActiveBackColor = ColorTranslator.FromOle(11206570)
                        End If
                    End If
                End If
            End If
        End If


        'Dates BackColor
        myPeldevioDiab.chkKoronarDebut.BackColor = myPeldevioDiab.picKoronarDebut.BackColor
        ' Each date checkbox copies its picture box color, set by the dependent blocks to either
        ' the answered or the inactive color.
        myPeldevioDiab.chkHjerneslagDebut.BackColor = myPeldevioDiab.picHjerneslagDebut.BackColor
        myPeldevioDiab.chkLaser.BackColor = myPeldevioDiab.picLaser.BackColor
        myPeldevioDiab.chkAmputasjonDebut.BackColor = myPeldevioDiab.picAmputasjonDebut.BackColor
        myPeldevioDiab.chkInsulinAdm.BackColor = myPeldevioDiab.picInsulinAdm.BackColor

        ' The blood pressure and weight date labels mirror the back color of their value labels.
        myPeldevioDiab.tlblBTdato.BackColor = myPeldevioDiab.tlblBT.BackColor
        myPeldevioDiab.tlblVektDato.BackColor = myPeldevioDiab.tlblVekt.BackColor

        ' Only the local reference is cleared. The lines below reach the form through DefInstance
        ' or this instance directly.
        myPeldevioDiab = Nothing

        If blnRosaModus Then
            lblRoSa.Visible = True
        Else
            lblRoSa.Visible = False
        End If

        ' Maps the exact caption "k/8" to a wording. 0 to 3 give "sanns.", 4 to 6 give "mulig",
        ' and 7 or 8 give "usanns.". Example: "5/8" gives "mulig nevropati", while "?" or any
        ' other caption leaves the plain label.
        If DefInstance.lblVibra.Caption = "0/8" Then
            chkVibra.Text = "Monofilamenttest - sanns. nevropati"
        ElseIf DefInstance.lblVibra.Caption = "1/8" Then
            chkVibra.Text = "Monofilamenttest - sanns. nevropati"
        ElseIf DefInstance.lblVibra.Caption = "2/8" Then
            chkVibra.Text = "Monofilamenttest - sanns. nevropati"
        ElseIf DefInstance.lblVibra.Caption = "3/8" Then
            chkVibra.Text = "Monofilamenttest - sanns. nevropati"
        ElseIf DefInstance.lblVibra.Caption = "4/8" Then
            chkVibra.Text = "Monofilamenttest - mulig nevropati"
        ElseIf DefInstance.lblVibra.Caption = "5/8" Then
            chkVibra.Text = "Monofilamenttest - mulig nevropati"
        ElseIf DefInstance.lblVibra.Caption = "6/8" Then
            chkVibra.Text = "Monofilamenttest - mulig nevropati"
        ElseIf DefInstance.lblVibra.Caption = "7/8" Then
            chkVibra.Text = "Monofilamenttest - nevropati usanns."
        ElseIf DefInstance.lblVibra.Caption = "8/8" Then
            chkVibra.Text = "Monofilamenttest - nevropati usanns."
        Else
            chkVibra.Text = "Monofilamenttest"
        End If

        ' Focus returns to the form, and pending messages run once more before the method returns.
        Me.Focus()
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
