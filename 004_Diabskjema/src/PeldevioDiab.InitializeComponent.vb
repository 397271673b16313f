Option Strict Off
Option Explicit On

' The designer body of the main form: it makes, names, places and wires the controls that the
' PeldevioDiab pieces declare. Each choice field is a pic* panel holding its chk* caption and its
' lbl* link; the pick list (altList) and the entry box (etxtEnter) lie on the form above them.
Partial Friend Class PeldevioDiab
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.xlblA = New System.Windows.Forms.Label()
        Me.picSamtykke = New System.Windows.Forms.Panel()
        Me.chkSamtykke = New System.Windows.Forms.CheckBox()
        Me.lblSamtykke = New AxMBActiveLink.AxActiveLink()
        Me.picDiabType = New System.Windows.Forms.Panel()
        Me.chkDiabType = New System.Windows.Forms.CheckBox()
        Me.lblDiabType = New AxMBActiveLink.AxActiveLink()
        Me.picDiagAar = New System.Windows.Forms.Panel()
        Me.tlblDiagAar = New System.Windows.Forms.CheckBox()
        Me.txtDiagAar = New System.Windows.Forms.TextBox()
        Me.picKurs = New System.Windows.Forms.Panel()
        Me.chkKurs = New System.Windows.Forms.CheckBox()
        Me.lblKurs = New AxMBActiveLink.AxActiveLink()
        Me.picHoyde = New System.Windows.Forms.Panel()
        Me.tlblHoyde = New System.Windows.Forms.CheckBox()
        Me.txtHoyde = New System.Windows.Forms.TextBox()
        Me.picRisiko = New System.Windows.Forms.Panel()
        Me.tlblRisiko = New System.Windows.Forms.CheckBox()
        Me.txtRisiko = New System.Windows.Forms.TextBox()
        Me.xlblB = New System.Windows.Forms.Label()
        Me.picBT = New System.Windows.Forms.Panel()
        Me.tlblBT = New System.Windows.Forms.CheckBox()
        Me.tlblBTdato = New System.Windows.Forms.TextBox()
        Me.txtBT = New System.Windows.Forms.TextBox()
        Me.picVekt = New System.Windows.Forms.Panel()
        Me.tlblVekt = New System.Windows.Forms.CheckBox()
        Me.tlblVektDato = New System.Windows.Forms.TextBox()
        Me.txtVekt = New System.Windows.Forms.TextBox()
        Me.picKMI = New System.Windows.Forms.Panel()
        Me.tlblKMI = New System.Windows.Forms.CheckBox()
        Me.txtKMI = New System.Windows.Forms.TextBox()
        Me.picMidje = New System.Windows.Forms.Panel()
        Me.tlblMidje = New System.Windows.Forms.TextBox()
        Me.txtMidje = New System.Windows.Forms.TextBox()
        Me.picFotpuls = New System.Windows.Forms.Panel()
        Me.chkFotpuls = New System.Windows.Forms.CheckBox()
        Me.lblFotpuls = New AxMBActiveLink.AxActiveLink()
        Me.picVibra = New System.Windows.Forms.Panel()
        Me.chkVibra = New System.Windows.Forms.CheckBox()
        Me.lblVibra = New AxMBActiveLink.AxActiveLink()
        Me.picEgenktr = New System.Windows.Forms.Panel()
        Me.chkEgenktr = New System.Windows.Forms.CheckBox()
        Me.lblEgenktr = New AxMBActiveLink.AxActiveLink()
        Me.picRoyk = New System.Windows.Forms.Panel()
        Me.chkRoyk = New System.Windows.Forms.CheckBox()
        Me.lblRoyk = New AxMBActiveLink.AxActiveLink()
        Me.picMosjon = New System.Windows.Forms.Panel()
        Me.chkMosjon = New System.Windows.Forms.CheckBox()
        Me.lblMosjon = New AxMBActiveLink.AxActiveLink()
        Me.picOye = New System.Windows.Forms.Panel()
        Me.chkOye = New System.Windows.Forms.CheckBox()
        Me.lblOye = New AxMBActiveLink.AxActiveLink()
        Me.picIndremed = New System.Windows.Forms.Panel()
        Me.chkIndremed = New System.Windows.Forms.CheckBox()
        Me.lblIndremed = New AxMBActiveLink.AxActiveLink()
        Me.xlblC = New System.Windows.Forms.Label()
        Me.picForeldreBarn = New System.Windows.Forms.Panel()
        Me.chkForeldreBarn = New System.Windows.Forms.CheckBox()
        Me.lblForeldreBarn = New AxMBActiveLink.AxActiveLink()
        Me.picHjerteslekt = New System.Windows.Forms.Panel()
        Me.chkHjerteslekt = New System.Windows.Forms.CheckBox()
        Me.lblHjerteslekt = New AxMBActiveLink.AxActiveLink()
        Me.picEtnisk = New System.Windows.Forms.Panel()
        Me.chkEtnisk = New System.Windows.Forms.CheckBox()
        Me.lblEtnisk = New AxMBActiveLink.AxActiveLink()
        Me.xlblD = New System.Windows.Forms.Label()
        Me.xlblBehandling = New System.Windows.Forms.Label()
        Me.picKost = New System.Windows.Forms.Panel()
        Me.chkKost = New System.Windows.Forms.CheckBox()
        Me.lblKost = New AxMBActiveLink.AxActiveLink()
        Me.picMet = New System.Windows.Forms.Panel()
        Me.chkMet = New System.Windows.Forms.CheckBox()
        Me.lblMet = New AxMBActiveLink.AxActiveLink()
        Me.picSU = New System.Windows.Forms.Panel()
        Me.chkSU = New System.Windows.Forms.CheckBox()
        Me.lblSU = New AxMBActiveLink.AxActiveLink()
        Me.picGlit = New System.Windows.Forms.Panel()
        Me.chkGlit = New System.Windows.Forms.CheckBox()
        Me.lblGlit = New AxMBActiveLink.AxActiveLink()
        Me.picGLP1 = New System.Windows.Forms.Panel()
        Me.chkGLP1 = New System.Windows.Forms.CheckBox()
        Me.lblGLP1 = New AxMBActiveLink.AxActiveLink()
        Me.picDPP4 = New System.Windows.Forms.Panel()
        Me.chkDPP4 = New System.Windows.Forms.CheckBox()
        Me.lblDPP4 = New AxMBActiveLink.AxActiveLink()
        Me.picSGLT2 = New System.Windows.Forms.Panel()
        Me.chkSGLT2 = New System.Windows.Forms.CheckBox()
        Me.lblSGLT2 = New AxMBActiveLink.AxActiveLink()
        Me.picAndreD = New System.Windows.Forms.Panel()
        Me.chkAndreD = New System.Windows.Forms.CheckBox()
        Me.lblAndreD = New AxMBActiveLink.AxActiveLink()
        Me.picIns = New System.Windows.Forms.Panel()
        Me.chkIns = New System.Windows.Forms.CheckBox()
        Me.lblIns = New AxMBActiveLink.AxActiveLink()
        Me.picInsulinAdm = New System.Windows.Forms.Panel()
        Me.chkInsulinAdm = New System.Windows.Forms.CheckBox()
        Me.lblInsulinAdm = New AxMBActiveLink.AxActiveLink()
        Me.picTromb = New System.Windows.Forms.Panel()
        Me.chkTromb = New System.Windows.Forms.CheckBox()
        Me.lblTromb = New AxMBActiveLink.AxActiveLink()
        Me.picWarfarin = New System.Windows.Forms.Panel()
        Me.chkWarfarin = New System.Windows.Forms.CheckBox()
        Me.lblWarfarin = New AxMBActiveLink.AxActiveLink()
        Me.picLipid = New System.Windows.Forms.Panel()
        Me.chkLipid = New System.Windows.Forms.CheckBox()
        Me.lblLipid = New AxMBActiveLink.AxActiveLink()
        Me.picACE = New System.Windows.Forms.Panel()
        Me.chkACE = New System.Windows.Forms.CheckBox()
        Me.lblACE = New AxMBActiveLink.AxActiveLink()
        Me.picAntallBT = New System.Windows.Forms.Panel()
        Me.chkAntallBT = New System.Windows.Forms.CheckBox()
        Me.lblAntallBT = New AxMBActiveLink.AxActiveLink()
        Me.picFkort = New System.Windows.Forms.Panel()
        Me.chkFkort = New System.Windows.Forms.CheckBox()
        Me.lblFkort = New AxMBActiveLink.AxActiveLink()
        Me.xlblE = New System.Windows.Forms.Label()
        Me.picHjerte = New System.Windows.Forms.Panel()
        Me.chkHjerte = New System.Windows.Forms.CheckBox()
        Me.lblHjerte = New AxMBActiveLink.AxActiveLink()
        Me.picKoronarDebut = New System.Windows.Forms.Panel()
        Me.chkKoronarDebut = New System.Windows.Forms.CheckBox()
        Me.lblKoronarDebut = New AxMBActiveLink.AxActiveLink()
        Me.picAtrieflimmer = New System.Windows.Forms.Panel()
        Me.chkAtrieflimmer = New System.Windows.Forms.CheckBox()
        Me.lblAtrieflimmer = New AxMBActiveLink.AxActiveLink()
        Me.picHjerne = New System.Windows.Forms.Panel()
        Me.chkHjerne = New System.Windows.Forms.CheckBox()
        Me.lblHjerne = New AxMBActiveLink.AxActiveLink()
        Me.picHjerneslagDebut = New System.Windows.Forms.Panel()
        Me.chkHjerneslagDebut = New System.Windows.Forms.CheckBox()
        Me.lblHjerneslagDebut = New AxMBActiveLink.AxActiveLink()
        Me.picRetinopati = New System.Windows.Forms.Panel()
        Me.chkRetinopati = New System.Windows.Forms.CheckBox()
        Me.lblRetinopati = New AxMBActiveLink.AxActiveLink()
        Me.picLaser = New System.Windows.Forms.Panel()
        Me.chkLaser = New System.Windows.Forms.CheckBox()
        Me.lblLaser = New AxMBActiveLink.AxActiveLink()
        Me.picSyn = New System.Windows.Forms.Panel()
        Me.chkSyn = New System.Windows.Forms.CheckBox()
        Me.lblSyn = New AxMBActiveLink.AxActiveLink()
        Me.picNyrepat = New System.Windows.Forms.Panel()
        Me.chkNyrepat = New System.Windows.Forms.CheckBox()
        Me.lblNyrepat = New AxMBActiveLink.AxActiveLink()
        Me.picSirkulasjon = New System.Windows.Forms.Panel()
        Me.chkSirkulasjon = New System.Windows.Forms.CheckBox()
        Me.lblSirkulasjon = New AxMBActiveLink.AxActiveLink()
        Me.picAmputasjon = New System.Windows.Forms.Panel()
        Me.chkAmputasjon = New System.Windows.Forms.CheckBox()
        Me.lblAmputasjon = New AxMBActiveLink.AxActiveLink()
        Me.picAmputasjonDebut = New System.Windows.Forms.Panel()
        Me.chkAmputasjonDebut = New System.Windows.Forms.CheckBox()
        Me.lblAmputasjonDebut = New AxMBActiveLink.AxActiveLink()
        Me.picSaar = New System.Windows.Forms.Panel()
        Me.chkSaar = New System.Windows.Forms.CheckBox()
        Me.lblSaar = New AxMBActiveLink.AxActiveLink()
        Me.picHypoglyk = New System.Windows.Forms.Panel()
        Me.chkHypoglyk = New System.Windows.Forms.CheckBox()
        Me.lblHypoglyk = New AxMBActiveLink.AxActiveLink()
        Me.picFedme = New System.Windows.Forms.Panel()
        Me.chkFedme = New System.Windows.Forms.CheckBox()
        Me.lblFedme = New AxMBActiveLink.AxActiveLink()
        Me.xlblF = New System.Windows.Forms.Label()
        Me.picM_HbA1c = New System.Windows.Forms.Panel()
        Me.tlblM_HbA1c = New System.Windows.Forms.TextBox()
        Me.txtM_HbA1c = New System.Windows.Forms.TextBox()
        Me.picM_KolRatio = New System.Windows.Forms.Panel()
        Me.tlblM_KolRatio = New System.Windows.Forms.TextBox()
        Me.txtM_KolRatio = New System.Windows.Forms.TextBox()
        Me.picM_LDL = New System.Windows.Forms.Panel()
        Me.tlblM_LDL = New System.Windows.Forms.TextBox()
        Me.txtM_LDL = New System.Windows.Forms.TextBox()
        Me.picM_Trigl = New System.Windows.Forms.Panel()
        Me.tlblM_Trigl = New System.Windows.Forms.TextBox()
        Me.txtM_Trigl = New System.Windows.Forms.TextBox()
        Me.picM_BT = New System.Windows.Forms.Panel()
        Me.tlblM_BT = New System.Windows.Forms.TextBox()
        Me.txtM_BT = New System.Windows.Forms.TextBox()
        Me.picM_Vekt = New System.Windows.Forms.Panel()
        Me.tlblM_Vekt = New System.Windows.Forms.TextBox()
        Me.txtM_Vekt = New System.Windows.Forms.TextBox()
        Me.xlblG = New System.Windows.Forms.Label()
        Me.AxvaSpread1 = New AxFPSpread.AxvaSpread()
        Me.xlblKMI = New System.Windows.Forms.TextBox()
        Me.xlblKreatinin = New System.Windows.Forms.TextBox()
        Me.xlbleGFR = New System.Windows.Forms.TextBox()
        Me.xlblACR = New System.Windows.Forms.TextBox()
        Me.chkFastMed = New System.Windows.Forms.CheckBox()
        Me.lblFasteMedisiner = New System.Windows.Forms.Label()
        Me.tlblNavn = New System.Windows.Forms.Label()
        Me.tlblFodt = New System.Windows.Forms.Label()
        Me.lblTakst = New System.Windows.Forms.Label()
        Me.lblEndret = New System.Windows.Forms.Label()
        Me.lblHistorikk = New System.Windows.Forms.Label()
        Me.lblRoSa = New System.Windows.Forms.Label()
        Me.imaValnevik = New System.Windows.Forms.PictureBox()
        Me.cmbHistorikk = New System.Windows.Forms.ComboBox()
        Me.lblBekreft = New System.Windows.Forms.Label()
        Me.btnBekreft = New System.Windows.Forms.Button()
        Me.xlblUtfylt = New System.Windows.Forms.TextBox()
        Me.chkFerdig = New System.Windows.Forms.CheckBox()
        Me.LinkKopier = New System.Windows.Forms.LinkLabel()
        Me.LinkLblSamtykke = New System.Windows.Forms.LinkLabel()
        Me.linkInnstillinger = New System.Windows.Forms.LinkLabel()
        Me.cmdMineDiabetespasienter = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.cmdAvbryt = New System.Windows.Forms.Button()
        Me.cmdPrint = New System.Windows.Forms.Button()
        Me.cmdHjelp = New System.Windows.Forms.Button()
        Me.lblFooter = New System.Windows.Forms.Label()
        Me.altList = New System.Windows.Forms.ListBox()
        Me.etxtEnter = New System.Windows.Forms.TextBox()
        Me.lblX = New AxMBActiveLink.AxActiveLink()
        Me.picX = New System.Windows.Forms.PictureBox()
        Me.RichTextBoxEx1 = New RTBExVB.RichTextBoxEx()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.PrintDocument2 = New System.Drawing.Printing.PrintDocument()
        Me.PrintDialog1 = New System.Windows.Forms.PrintDialog()
        CType(Me.AxvaSpread1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'altList
        '
        Me.altList.IntegralHeight = False
        Me.altList.Location = New System.Drawing.Point(0, 0)
        Me.altList.Name = "altList"
        Me.altList.Size = New System.Drawing.Size(50, 56)
        Me.altList.TabIndex = 1
        Me.altList.Visible = False
        '
        'etxtEnter
        '
        Me.etxtEnter.Location = New System.Drawing.Point(0, 0)
        Me.etxtEnter.Name = "etxtEnter"
        Me.etxtEnter.Size = New System.Drawing.Size(69, 19)
        Me.etxtEnter.TabIndex = 1
        Me.etxtEnter.Visible = False
        '
        'lblX
        '
        Me.lblX.Location = New System.Drawing.Point(0, 0)
        Me.lblX.Name = "lblX"
        Me.lblX.TabStop = False
        Me.lblX.Visible = False
        '
        'picX
        '
        Me.picX.Location = New System.Drawing.Point(0, 0)
        Me.picX.Name = "picX"
        Me.picX.Size = New System.Drawing.Size(1, 1)
        Me.picX.Visible = False
        '
        'RichTextBoxEx1
        '
        Me.RichTextBoxEx1.Location = New System.Drawing.Point(0, 0)
        Me.RichTextBoxEx1.Name = "RichTextBoxEx1"
        Me.RichTextBoxEx1.TabStop = False
        Me.RichTextBoxEx1.Visible = False
        '
        'xlblA
        '
        Me.xlblA.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.xlblA.Location = New System.Drawing.Point(8, 56)
        Me.xlblA.Name = "xlblA"
        Me.xlblA.Size = New System.Drawing.Size(245, 18)
        Me.xlblA.Text = "A  Basisopplysninger"
        '
        'picSamtykke
        '
        Me.picSamtykke.Controls.Add(Me.lblSamtykke)
        Me.picSamtykke.Controls.Add(Me.chkSamtykke)
        Me.picSamtykke.Location = New System.Drawing.Point(8, 76)
        Me.picSamtykke.Name = "picSamtykke"
        Me.picSamtykke.Size = New System.Drawing.Size(245, 19)
        Me.picSamtykke.TabIndex = 0
        '
        'chkSamtykke
        '
        Me.chkSamtykke.AutoCheck = False
        Me.chkSamtykke.Location = New System.Drawing.Point(2, 0)
        Me.chkSamtykke.Name = "chkSamtykke"
        Me.chkSamtykke.Size = New System.Drawing.Size(168, 19)
        Me.chkSamtykke.TabIndex = 0
        Me.chkSamtykke.TabStop = False
        Me.chkSamtykke.Text = "Samtykke til registrering"
        '
        'lblSamtykke
        '
        Me.lblSamtykke.Location = New System.Drawing.Point(172, 1)
        Me.lblSamtykke.Name = "lblSamtykke"
        Me.lblSamtykke.Size = New System.Drawing.Size(69, 17)
        Me.lblSamtykke.TabIndex = 1
        Me.lblSamtykke.Caption = "?"
        Me.lblSamtykke.ActiveCaption = "?"
        '
        'picDiabType
        '
        Me.picDiabType.Controls.Add(Me.lblDiabType)
        Me.picDiabType.Controls.Add(Me.chkDiabType)
        Me.picDiabType.Location = New System.Drawing.Point(8, 96)
        Me.picDiabType.Name = "picDiabType"
        Me.picDiabType.Size = New System.Drawing.Size(245, 19)
        Me.picDiabType.TabIndex = 2
        '
        'chkDiabType
        '
        Me.chkDiabType.AutoCheck = False
        Me.chkDiabType.Location = New System.Drawing.Point(2, 0)
        Me.chkDiabType.Name = "chkDiabType"
        Me.chkDiabType.Size = New System.Drawing.Size(168, 19)
        Me.chkDiabType.TabIndex = 0
        Me.chkDiabType.TabStop = False
        Me.chkDiabType.Text = "Diabetestype"
        '
        'lblDiabType
        '
        Me.lblDiabType.Location = New System.Drawing.Point(172, 1)
        Me.lblDiabType.Name = "lblDiabType"
        Me.lblDiabType.Size = New System.Drawing.Size(69, 17)
        Me.lblDiabType.TabIndex = 1
        Me.lblDiabType.Caption = "?"
        Me.lblDiabType.ActiveCaption = "?"
        '
        'picDiagAar
        '
        Me.picDiagAar.Controls.Add(Me.txtDiagAar)
        Me.picDiagAar.Controls.Add(Me.tlblDiagAar)
        Me.picDiagAar.Location = New System.Drawing.Point(8, 116)
        Me.picDiagAar.Name = "picDiagAar"
        Me.picDiagAar.Size = New System.Drawing.Size(245, 19)
        Me.picDiagAar.TabIndex = 4
        '
        'tlblDiagAar
        '
        Me.tlblDiagAar.AutoCheck = False
        Me.tlblDiagAar.Location = New System.Drawing.Point(2, 0)
        Me.tlblDiagAar.Name = "tlblDiagAar"
        Me.tlblDiagAar.Size = New System.Drawing.Size(168, 19)
        Me.tlblDiagAar.TabIndex = 0
        Me.tlblDiagAar.TabStop = False
        Me.tlblDiagAar.Text = "Diagnoseår (åååå)"
        '
        'txtDiagAar
        '
        Me.txtDiagAar.Location = New System.Drawing.Point(172, 0)
        Me.txtDiagAar.Name = "txtDiagAar"
        Me.txtDiagAar.Size = New System.Drawing.Size(69, 19)
        Me.txtDiagAar.TabIndex = 1
        '
        'picKurs
        '
        Me.picKurs.Controls.Add(Me.lblKurs)
        Me.picKurs.Controls.Add(Me.chkKurs)
        Me.picKurs.Location = New System.Drawing.Point(8, 136)
        Me.picKurs.Name = "picKurs"
        Me.picKurs.Size = New System.Drawing.Size(245, 19)
        Me.picKurs.TabIndex = 6
        '
        'chkKurs
        '
        Me.chkKurs.AutoCheck = False
        Me.chkKurs.Location = New System.Drawing.Point(2, 0)
        Me.chkKurs.Name = "chkKurs"
        Me.chkKurs.Size = New System.Drawing.Size(168, 19)
        Me.chkKurs.TabIndex = 0
        Me.chkKurs.TabStop = False
        Me.chkKurs.Text = "Diabeteskurs"
        '
        'lblKurs
        '
        Me.lblKurs.Location = New System.Drawing.Point(172, 1)
        Me.lblKurs.Name = "lblKurs"
        Me.lblKurs.Size = New System.Drawing.Size(69, 17)
        Me.lblKurs.TabIndex = 1
        Me.lblKurs.Caption = "?"
        Me.lblKurs.ActiveCaption = "?"
        '
        'picHoyde
        '
        Me.picHoyde.Controls.Add(Me.txtHoyde)
        Me.picHoyde.Controls.Add(Me.tlblHoyde)
        Me.picHoyde.Location = New System.Drawing.Point(8, 156)
        Me.picHoyde.Name = "picHoyde"
        Me.picHoyde.Size = New System.Drawing.Size(245, 19)
        Me.picHoyde.TabIndex = 8
        '
        'tlblHoyde
        '
        Me.tlblHoyde.AutoCheck = False
        Me.tlblHoyde.Location = New System.Drawing.Point(2, 0)
        Me.tlblHoyde.Name = "tlblHoyde"
        Me.tlblHoyde.Size = New System.Drawing.Size(168, 19)
        Me.tlblHoyde.TabIndex = 0
        Me.tlblHoyde.TabStop = False
        Me.tlblHoyde.Text = "Høyde (cm)"
        '
        'txtHoyde
        '
        Me.txtHoyde.Location = New System.Drawing.Point(172, 0)
        Me.txtHoyde.Name = "txtHoyde"
        Me.txtHoyde.Size = New System.Drawing.Size(69, 19)
        Me.txtHoyde.TabIndex = 1
        '
        'picRisiko
        '
        Me.picRisiko.Controls.Add(Me.txtRisiko)
        Me.picRisiko.Controls.Add(Me.tlblRisiko)
        Me.picRisiko.Location = New System.Drawing.Point(8, 176)
        Me.picRisiko.Name = "picRisiko"
        Me.picRisiko.Size = New System.Drawing.Size(245, 19)
        Me.picRisiko.TabIndex = 10
        '
        'tlblRisiko
        '
        Me.tlblRisiko.AutoCheck = False
        Me.tlblRisiko.Location = New System.Drawing.Point(2, 0)
        Me.tlblRisiko.Name = "tlblRisiko"
        Me.tlblRisiko.Size = New System.Drawing.Size(168, 19)
        Me.tlblRisiko.TabIndex = 0
        Me.tlblRisiko.TabStop = False
        Me.tlblRisiko.Text = "Risiko koronarsykdom, 10 år"
        '
        'txtRisiko
        '
        Me.txtRisiko.Location = New System.Drawing.Point(172, 0)
        Me.txtRisiko.Name = "txtRisiko"
        Me.txtRisiko.Size = New System.Drawing.Size(69, 19)
        Me.txtRisiko.TabIndex = 1
        '
        'xlblB
        '
        Me.xlblB.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.xlblB.Location = New System.Drawing.Point(8, 202)
        Me.xlblB.Name = "xlblB"
        Me.xlblB.Size = New System.Drawing.Size(245, 18)
        Me.xlblB.Text = "B  Kontroll"
        '
        'picBT
        '
        Me.picBT.Controls.Add(Me.txtBT)
        Me.picBT.Controls.Add(Me.tlblBT)
        Me.picBT.Controls.Add(Me.tlblBTdato)
        Me.picBT.Location = New System.Drawing.Point(8, 222)
        Me.picBT.Name = "picBT"
        Me.picBT.Size = New System.Drawing.Size(245, 19)
        Me.picBT.TabIndex = 12
        '
        'tlblBT
        '
        Me.tlblBT.AutoCheck = False
        Me.tlblBT.Location = New System.Drawing.Point(2, 0)
        Me.tlblBT.Name = "tlblBT"
        Me.tlblBT.Size = New System.Drawing.Size(98, 19)
        Me.tlblBT.TabIndex = 0
        Me.tlblBT.TabStop = False
        Me.tlblBT.Text = "Blodtrykk"
        '
        'tlblBTdato
        '
        Me.tlblBTdato.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tlblBTdato.Location = New System.Drawing.Point(103, 3)
        Me.tlblBTdato.Name = "tlblBTdato"
        Me.tlblBTdato.ReadOnly = True
        Me.tlblBTdato.Size = New System.Drawing.Size(66, 14)
        Me.tlblBTdato.TabIndex = 2
        Me.tlblBTdato.TabStop = False
        '
        'txtBT
        '
        Me.txtBT.Location = New System.Drawing.Point(172, 0)
        Me.txtBT.Name = "txtBT"
        Me.txtBT.Size = New System.Drawing.Size(69, 19)
        Me.txtBT.TabIndex = 1
        '
        'picVekt
        '
        Me.picVekt.Controls.Add(Me.txtVekt)
        Me.picVekt.Controls.Add(Me.tlblVekt)
        Me.picVekt.Controls.Add(Me.tlblVektDato)
        Me.picVekt.Location = New System.Drawing.Point(8, 242)
        Me.picVekt.Name = "picVekt"
        Me.picVekt.Size = New System.Drawing.Size(245, 19)
        Me.picVekt.TabIndex = 14
        '
        'tlblVekt
        '
        Me.tlblVekt.AutoCheck = False
        Me.tlblVekt.Location = New System.Drawing.Point(2, 0)
        Me.tlblVekt.Name = "tlblVekt"
        Me.tlblVekt.Size = New System.Drawing.Size(98, 19)
        Me.tlblVekt.TabIndex = 0
        Me.tlblVekt.TabStop = False
        Me.tlblVekt.Text = "Vekt (kg)"
        '
        'tlblVektDato
        '
        Me.tlblVektDato.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tlblVektDato.Location = New System.Drawing.Point(103, 3)
        Me.tlblVektDato.Name = "tlblVektDato"
        Me.tlblVektDato.ReadOnly = True
        Me.tlblVektDato.Size = New System.Drawing.Size(66, 14)
        Me.tlblVektDato.TabIndex = 2
        Me.tlblVektDato.TabStop = False
        '
        'txtVekt
        '
        Me.txtVekt.Location = New System.Drawing.Point(172, 0)
        Me.txtVekt.Name = "txtVekt"
        Me.txtVekt.Size = New System.Drawing.Size(69, 19)
        Me.txtVekt.TabIndex = 1
        '
        'picKMI
        '
        Me.picKMI.Controls.Add(Me.txtKMI)
        Me.picKMI.Controls.Add(Me.tlblKMI)
        Me.picKMI.Location = New System.Drawing.Point(8, 262)
        Me.picKMI.Name = "picKMI"
        Me.picKMI.Size = New System.Drawing.Size(245, 19)
        Me.picKMI.TabIndex = 16
        '
        'tlblKMI
        '
        Me.tlblKMI.AutoCheck = False
        Me.tlblKMI.Location = New System.Drawing.Point(2, 0)
        Me.tlblKMI.Name = "tlblKMI"
        Me.tlblKMI.Size = New System.Drawing.Size(168, 19)
        Me.tlblKMI.TabIndex = 0
        Me.tlblKMI.TabStop = False
        Me.tlblKMI.Text = "KMI (kg/m²)"
        '
        'txtKMI
        '
        Me.txtKMI.Location = New System.Drawing.Point(172, 0)
        Me.txtKMI.Name = "txtKMI"
        Me.txtKMI.Size = New System.Drawing.Size(69, 19)
        Me.txtKMI.TabIndex = 1
        '
        'picMidje
        '
        Me.picMidje.Controls.Add(Me.txtMidje)
        Me.picMidje.Controls.Add(Me.tlblMidje)
        Me.picMidje.Location = New System.Drawing.Point(8, 282)
        Me.picMidje.Name = "picMidje"
        Me.picMidje.Size = New System.Drawing.Size(245, 19)
        Me.picMidje.TabIndex = 18
        '
        'tlblMidje
        '
        Me.tlblMidje.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tlblMidje.Location = New System.Drawing.Point(4, 3)
        Me.tlblMidje.Name = "tlblMidje"
        Me.tlblMidje.ReadOnly = True
        Me.tlblMidje.Size = New System.Drawing.Size(168, 14)
        Me.tlblMidje.TabIndex = 0
        Me.tlblMidje.TabStop = False
        Me.tlblMidje.Text = "Midjemål (cm)"
        '
        'txtMidje
        '
        Me.txtMidje.Location = New System.Drawing.Point(172, 0)
        Me.txtMidje.Name = "txtMidje"
        Me.txtMidje.Size = New System.Drawing.Size(69, 19)
        Me.txtMidje.TabIndex = 1
        '
        'picFotpuls
        '
        Me.picFotpuls.Controls.Add(Me.lblFotpuls)
        Me.picFotpuls.Controls.Add(Me.chkFotpuls)
        Me.picFotpuls.Location = New System.Drawing.Point(8, 302)
        Me.picFotpuls.Name = "picFotpuls"
        Me.picFotpuls.Size = New System.Drawing.Size(245, 19)
        Me.picFotpuls.TabIndex = 20
        '
        'chkFotpuls
        '
        Me.chkFotpuls.AutoCheck = False
        Me.chkFotpuls.Location = New System.Drawing.Point(2, 0)
        Me.chkFotpuls.Name = "chkFotpuls"
        Me.chkFotpuls.Size = New System.Drawing.Size(168, 19)
        Me.chkFotpuls.TabIndex = 0
        Me.chkFotpuls.TabStop = False
        Me.chkFotpuls.Text = "Fotpulser palpable"
        '
        'lblFotpuls
        '
        Me.lblFotpuls.Location = New System.Drawing.Point(172, 1)
        Me.lblFotpuls.Name = "lblFotpuls"
        Me.lblFotpuls.Size = New System.Drawing.Size(69, 17)
        Me.lblFotpuls.TabIndex = 1
        Me.lblFotpuls.Caption = "?"
        Me.lblFotpuls.ActiveCaption = "?"
        '
        'picVibra
        '
        Me.picVibra.Controls.Add(Me.lblVibra)
        Me.picVibra.Controls.Add(Me.chkVibra)
        Me.picVibra.Location = New System.Drawing.Point(8, 322)
        Me.picVibra.Name = "picVibra"
        Me.picVibra.Size = New System.Drawing.Size(245, 19)
        Me.picVibra.TabIndex = 22
        '
        'chkVibra
        '
        Me.chkVibra.AutoCheck = False
        Me.chkVibra.Location = New System.Drawing.Point(2, 0)
        Me.chkVibra.Name = "chkVibra"
        Me.chkVibra.Size = New System.Drawing.Size(168, 19)
        Me.chkVibra.TabIndex = 0
        Me.chkVibra.TabStop = False
        Me.chkVibra.Text = "Monofilamenttest"
        '
        'lblVibra
        '
        Me.lblVibra.Location = New System.Drawing.Point(172, 1)
        Me.lblVibra.Name = "lblVibra"
        Me.lblVibra.Size = New System.Drawing.Size(69, 17)
        Me.lblVibra.TabIndex = 1
        Me.lblVibra.Caption = "?"
        Me.lblVibra.ActiveCaption = "?"
        '
        'picEgenktr
        '
        Me.picEgenktr.Controls.Add(Me.lblEgenktr)
        Me.picEgenktr.Controls.Add(Me.chkEgenktr)
        Me.picEgenktr.Location = New System.Drawing.Point(8, 342)
        Me.picEgenktr.Name = "picEgenktr"
        Me.picEgenktr.Size = New System.Drawing.Size(245, 19)
        Me.picEgenktr.TabIndex = 24
        '
        'chkEgenktr
        '
        Me.chkEgenktr.AutoCheck = False
        Me.chkEgenktr.Location = New System.Drawing.Point(2, 0)
        Me.chkEgenktr.Name = "chkEgenktr"
        Me.chkEgenktr.Size = New System.Drawing.Size(168, 19)
        Me.chkEgenktr.TabIndex = 0
        Me.chkEgenktr.TabStop = False
        Me.chkEgenktr.Text = "Egenmåling av blodsukker"
        '
        'lblEgenktr
        '
        Me.lblEgenktr.Location = New System.Drawing.Point(172, 1)
        Me.lblEgenktr.Name = "lblEgenktr"
        Me.lblEgenktr.Size = New System.Drawing.Size(69, 17)
        Me.lblEgenktr.TabIndex = 1
        Me.lblEgenktr.Caption = "?"
        Me.lblEgenktr.ActiveCaption = "?"
        '
        'picRoyk
        '
        Me.picRoyk.Controls.Add(Me.lblRoyk)
        Me.picRoyk.Controls.Add(Me.chkRoyk)
        Me.picRoyk.Location = New System.Drawing.Point(8, 362)
        Me.picRoyk.Name = "picRoyk"
        Me.picRoyk.Size = New System.Drawing.Size(245, 19)
        Me.picRoyk.TabIndex = 26
        '
        'chkRoyk
        '
        Me.chkRoyk.AutoCheck = False
        Me.chkRoyk.Location = New System.Drawing.Point(2, 0)
        Me.chkRoyk.Name = "chkRoyk"
        Me.chkRoyk.Size = New System.Drawing.Size(168, 19)
        Me.chkRoyk.TabIndex = 0
        Me.chkRoyk.TabStop = False
        Me.chkRoyk.Text = "Røyking"
        '
        'lblRoyk
        '
        Me.lblRoyk.Location = New System.Drawing.Point(172, 1)
        Me.lblRoyk.Name = "lblRoyk"
        Me.lblRoyk.Size = New System.Drawing.Size(69, 17)
        Me.lblRoyk.TabIndex = 1
        Me.lblRoyk.Caption = "?"
        Me.lblRoyk.ActiveCaption = "?"
        '
        'picMosjon
        '
        Me.picMosjon.Controls.Add(Me.lblMosjon)
        Me.picMosjon.Controls.Add(Me.chkMosjon)
        Me.picMosjon.Location = New System.Drawing.Point(8, 382)
        Me.picMosjon.Name = "picMosjon"
        Me.picMosjon.Size = New System.Drawing.Size(245, 19)
        Me.picMosjon.TabIndex = 28
        '
        'chkMosjon
        '
        Me.chkMosjon.AutoCheck = False
        Me.chkMosjon.Location = New System.Drawing.Point(2, 0)
        Me.chkMosjon.Name = "chkMosjon"
        Me.chkMosjon.Size = New System.Drawing.Size(168, 19)
        Me.chkMosjon.TabIndex = 0
        Me.chkMosjon.TabStop = False
        Me.chkMosjon.Text = "Fysisk aktivitet"
        '
        'lblMosjon
        '
        Me.lblMosjon.Location = New System.Drawing.Point(172, 1)
        Me.lblMosjon.Name = "lblMosjon"
        Me.lblMosjon.Size = New System.Drawing.Size(69, 17)
        Me.lblMosjon.TabIndex = 1
        Me.lblMosjon.Caption = "?"
        Me.lblMosjon.ActiveCaption = "?"
        '
        'picOye
        '
        Me.picOye.Controls.Add(Me.lblOye)
        Me.picOye.Controls.Add(Me.chkOye)
        Me.picOye.Location = New System.Drawing.Point(8, 402)
        Me.picOye.Name = "picOye"
        Me.picOye.Size = New System.Drawing.Size(245, 19)
        Me.picOye.TabIndex = 30
        '
        'chkOye
        '
        Me.chkOye.AutoCheck = False
        Me.chkOye.Location = New System.Drawing.Point(2, 0)
        Me.chkOye.Name = "chkOye"
        Me.chkOye.Size = New System.Drawing.Size(168, 19)
        Me.chkOye.TabIndex = 0
        Me.chkOye.TabStop = False
        Me.chkOye.Text = "Siste øyeundersøkelse"
        '
        'lblOye
        '
        Me.lblOye.Location = New System.Drawing.Point(172, 1)
        Me.lblOye.Name = "lblOye"
        Me.lblOye.Size = New System.Drawing.Size(69, 17)
        Me.lblOye.TabIndex = 1
        Me.lblOye.Caption = "?"
        Me.lblOye.ActiveCaption = "?"
        '
        'picIndremed
        '
        Me.picIndremed.Controls.Add(Me.lblIndremed)
        Me.picIndremed.Controls.Add(Me.chkIndremed)
        Me.picIndremed.Location = New System.Drawing.Point(8, 422)
        Me.picIndremed.Name = "picIndremed"
        Me.picIndremed.Size = New System.Drawing.Size(245, 19)
        Me.picIndremed.TabIndex = 32
        '
        'chkIndremed
        '
        Me.chkIndremed.AutoCheck = False
        Me.chkIndremed.Location = New System.Drawing.Point(2, 0)
        Me.chkIndremed.Name = "chkIndremed"
        Me.chkIndremed.Size = New System.Drawing.Size(168, 19)
        Me.chkIndremed.TabIndex = 0
        Me.chkIndremed.TabStop = False
        Me.chkIndremed.Text = "Kontroll hos indremedisiner"
        '
        'lblIndremed
        '
        Me.lblIndremed.Location = New System.Drawing.Point(172, 1)
        Me.lblIndremed.Name = "lblIndremed"
        Me.lblIndremed.Size = New System.Drawing.Size(69, 17)
        Me.lblIndremed.TabIndex = 1
        Me.lblIndremed.Caption = "?"
        Me.lblIndremed.ActiveCaption = "?"
        '
        'xlblC
        '
        Me.xlblC.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.xlblC.Location = New System.Drawing.Point(8, 448)
        Me.xlblC.Name = "xlblC"
        Me.xlblC.Size = New System.Drawing.Size(245, 18)
        Me.xlblC.Text = "C  Arv og etnisitet"
        '
        'picForeldreBarn
        '
        Me.picForeldreBarn.Controls.Add(Me.lblForeldreBarn)
        Me.picForeldreBarn.Controls.Add(Me.chkForeldreBarn)
        Me.picForeldreBarn.Location = New System.Drawing.Point(8, 468)
        Me.picForeldreBarn.Name = "picForeldreBarn"
        Me.picForeldreBarn.Size = New System.Drawing.Size(245, 19)
        Me.picForeldreBarn.TabIndex = 34
        '
        'chkForeldreBarn
        '
        Me.chkForeldreBarn.AutoCheck = False
        Me.chkForeldreBarn.Location = New System.Drawing.Point(2, 0)
        Me.chkForeldreBarn.Name = "chkForeldreBarn"
        Me.chkForeldreBarn.Size = New System.Drawing.Size(168, 19)
        Me.chkForeldreBarn.TabIndex = 0
        Me.chkForeldreBarn.TabStop = False
        Me.chkForeldreBarn.Text = "Diabetes hos foreldre/barn"
        '
        'lblForeldreBarn
        '
        Me.lblForeldreBarn.Location = New System.Drawing.Point(172, 1)
        Me.lblForeldreBarn.Name = "lblForeldreBarn"
        Me.lblForeldreBarn.Size = New System.Drawing.Size(69, 17)
        Me.lblForeldreBarn.TabIndex = 1
        Me.lblForeldreBarn.Caption = "?"
        Me.lblForeldreBarn.ActiveCaption = "?"
        '
        'picHjerteslekt
        '
        Me.picHjerteslekt.Controls.Add(Me.lblHjerteslekt)
        Me.picHjerteslekt.Controls.Add(Me.chkHjerteslekt)
        Me.picHjerteslekt.Location = New System.Drawing.Point(8, 488)
        Me.picHjerteslekt.Name = "picHjerteslekt"
        Me.picHjerteslekt.Size = New System.Drawing.Size(245, 19)
        Me.picHjerteslekt.TabIndex = 36
        '
        'chkHjerteslekt
        '
        Me.chkHjerteslekt.AutoCheck = False
        Me.chkHjerteslekt.Location = New System.Drawing.Point(2, 0)
        Me.chkHjerteslekt.Name = "chkHjerteslekt"
        Me.chkHjerteslekt.Size = New System.Drawing.Size(168, 19)
        Me.chkHjerteslekt.TabIndex = 0
        Me.chkHjerteslekt.TabStop = False
        Me.chkHjerteslekt.Text = "Tidlig koronarsykdom i familien"
        '
        'lblHjerteslekt
        '
        Me.lblHjerteslekt.Location = New System.Drawing.Point(172, 1)
        Me.lblHjerteslekt.Name = "lblHjerteslekt"
        Me.lblHjerteslekt.Size = New System.Drawing.Size(69, 17)
        Me.lblHjerteslekt.TabIndex = 1
        Me.lblHjerteslekt.Caption = "?"
        Me.lblHjerteslekt.ActiveCaption = "?"
        '
        'picEtnisk
        '
        Me.picEtnisk.Controls.Add(Me.lblEtnisk)
        Me.picEtnisk.Controls.Add(Me.chkEtnisk)
        Me.picEtnisk.Location = New System.Drawing.Point(8, 508)
        Me.picEtnisk.Name = "picEtnisk"
        Me.picEtnisk.Size = New System.Drawing.Size(245, 19)
        Me.picEtnisk.TabIndex = 38
        '
        'chkEtnisk
        '
        Me.chkEtnisk.AutoCheck = False
        Me.chkEtnisk.Location = New System.Drawing.Point(2, 0)
        Me.chkEtnisk.Name = "chkEtnisk"
        Me.chkEtnisk.Size = New System.Drawing.Size(168, 19)
        Me.chkEtnisk.TabIndex = 0
        Me.chkEtnisk.TabStop = False
        Me.chkEtnisk.Text = "Etnisk opprinnelse"
        '
        'lblEtnisk
        '
        Me.lblEtnisk.Location = New System.Drawing.Point(172, 1)
        Me.lblEtnisk.Name = "lblEtnisk"
        Me.lblEtnisk.Size = New System.Drawing.Size(69, 17)
        Me.lblEtnisk.TabIndex = 1
        Me.lblEtnisk.Caption = "?"
        Me.lblEtnisk.ActiveCaption = "?"
        '
        'xlblD
        '
        Me.xlblD.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.xlblD.Location = New System.Drawing.Point(261, 56)
        Me.xlblD.Name = "xlblD"
        Me.xlblD.Size = New System.Drawing.Size(18, 18)
        Me.xlblD.Text = "D"
        '
        'xlblBehandling
        '
        Me.xlblBehandling.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.xlblBehandling.Location = New System.Drawing.Point(279, 56)
        Me.xlblBehandling.Name = "xlblBehandling"
        Me.xlblBehandling.Size = New System.Drawing.Size(227, 18)
        Me.xlblBehandling.Text = "Behandling"
        '
        'picKost
        '
        Me.picKost.Controls.Add(Me.lblKost)
        Me.picKost.Controls.Add(Me.chkKost)
        Me.picKost.Location = New System.Drawing.Point(261, 76)
        Me.picKost.Name = "picKost"
        Me.picKost.Size = New System.Drawing.Size(245, 19)
        Me.picKost.TabIndex = 40
        '
        'chkKost
        '
        Me.chkKost.AutoCheck = False
        Me.chkKost.Location = New System.Drawing.Point(2, 0)
        Me.chkKost.Name = "chkKost"
        Me.chkKost.Size = New System.Drawing.Size(168, 19)
        Me.chkKost.TabIndex = 0
        Me.chkKost.TabStop = False
        Me.chkKost.Text = "Kun kostbehandling"
        '
        'lblKost
        '
        Me.lblKost.Location = New System.Drawing.Point(172, 1)
        Me.lblKost.Name = "lblKost"
        Me.lblKost.Size = New System.Drawing.Size(69, 17)
        Me.lblKost.TabIndex = 1
        Me.lblKost.Caption = "?"
        Me.lblKost.ActiveCaption = "?"
        '
        'picMet
        '
        Me.picMet.Controls.Add(Me.lblMet)
        Me.picMet.Controls.Add(Me.chkMet)
        Me.picMet.Location = New System.Drawing.Point(261, 96)
        Me.picMet.Name = "picMet"
        Me.picMet.Size = New System.Drawing.Size(245, 19)
        Me.picMet.TabIndex = 42
        '
        'chkMet
        '
        Me.chkMet.AutoCheck = False
        Me.chkMet.Location = New System.Drawing.Point(2, 0)
        Me.chkMet.Name = "chkMet"
        Me.chkMet.Size = New System.Drawing.Size(168, 19)
        Me.chkMet.TabIndex = 0
        Me.chkMet.TabStop = False
        Me.chkMet.Text = "Metformin"
        '
        'lblMet
        '
        Me.lblMet.Location = New System.Drawing.Point(172, 1)
        Me.lblMet.Name = "lblMet"
        Me.lblMet.Size = New System.Drawing.Size(69, 17)
        Me.lblMet.TabIndex = 1
        Me.lblMet.Caption = "?"
        Me.lblMet.ActiveCaption = "?"
        '
        'picSU
        '
        Me.picSU.Controls.Add(Me.lblSU)
        Me.picSU.Controls.Add(Me.chkSU)
        Me.picSU.Location = New System.Drawing.Point(261, 116)
        Me.picSU.Name = "picSU"
        Me.picSU.Size = New System.Drawing.Size(245, 19)
        Me.picSU.TabIndex = 44
        '
        'chkSU
        '
        Me.chkSU.AutoCheck = False
        Me.chkSU.Location = New System.Drawing.Point(2, 0)
        Me.chkSU.Name = "chkSU"
        Me.chkSU.Size = New System.Drawing.Size(168, 19)
        Me.chkSU.TabIndex = 0
        Me.chkSU.TabStop = False
        Me.chkSU.Text = "Sulfonylurea"
        '
        'lblSU
        '
        Me.lblSU.Location = New System.Drawing.Point(172, 1)
        Me.lblSU.Name = "lblSU"
        Me.lblSU.Size = New System.Drawing.Size(69, 17)
        Me.lblSU.TabIndex = 1
        Me.lblSU.Caption = "?"
        Me.lblSU.ActiveCaption = "?"
        '
        'picGlit
        '
        Me.picGlit.Controls.Add(Me.lblGlit)
        Me.picGlit.Controls.Add(Me.chkGlit)
        Me.picGlit.Location = New System.Drawing.Point(261, 136)
        Me.picGlit.Name = "picGlit"
        Me.picGlit.Size = New System.Drawing.Size(245, 19)
        Me.picGlit.TabIndex = 46
        '
        'chkGlit
        '
        Me.chkGlit.AutoCheck = False
        Me.chkGlit.Location = New System.Drawing.Point(2, 0)
        Me.chkGlit.Name = "chkGlit"
        Me.chkGlit.Size = New System.Drawing.Size(168, 19)
        Me.chkGlit.TabIndex = 0
        Me.chkGlit.TabStop = False
        Me.chkGlit.Text = "Glitazon"
        '
        'lblGlit
        '
        Me.lblGlit.Location = New System.Drawing.Point(172, 1)
        Me.lblGlit.Name = "lblGlit"
        Me.lblGlit.Size = New System.Drawing.Size(69, 17)
        Me.lblGlit.TabIndex = 1
        Me.lblGlit.Caption = "?"
        Me.lblGlit.ActiveCaption = "?"
        '
        'picGLP1
        '
        Me.picGLP1.Controls.Add(Me.lblGLP1)
        Me.picGLP1.Controls.Add(Me.chkGLP1)
        Me.picGLP1.Location = New System.Drawing.Point(261, 156)
        Me.picGLP1.Name = "picGLP1"
        Me.picGLP1.Size = New System.Drawing.Size(245, 19)
        Me.picGLP1.TabIndex = 48
        '
        'chkGLP1
        '
        Me.chkGLP1.AutoCheck = False
        Me.chkGLP1.Location = New System.Drawing.Point(2, 0)
        Me.chkGLP1.Name = "chkGLP1"
        Me.chkGLP1.Size = New System.Drawing.Size(168, 19)
        Me.chkGLP1.TabIndex = 0
        Me.chkGLP1.TabStop = False
        Me.chkGLP1.Text = "GLP-1-analog"
        '
        'lblGLP1
        '
        Me.lblGLP1.Location = New System.Drawing.Point(172, 1)
        Me.lblGLP1.Name = "lblGLP1"
        Me.lblGLP1.Size = New System.Drawing.Size(69, 17)
        Me.lblGLP1.TabIndex = 1
        Me.lblGLP1.Caption = "?"
        Me.lblGLP1.ActiveCaption = "?"
        '
        'picDPP4
        '
        Me.picDPP4.Controls.Add(Me.lblDPP4)
        Me.picDPP4.Controls.Add(Me.chkDPP4)
        Me.picDPP4.Location = New System.Drawing.Point(261, 176)
        Me.picDPP4.Name = "picDPP4"
        Me.picDPP4.Size = New System.Drawing.Size(245, 19)
        Me.picDPP4.TabIndex = 50
        '
        'chkDPP4
        '
        Me.chkDPP4.AutoCheck = False
        Me.chkDPP4.Location = New System.Drawing.Point(2, 0)
        Me.chkDPP4.Name = "chkDPP4"
        Me.chkDPP4.Size = New System.Drawing.Size(168, 19)
        Me.chkDPP4.TabIndex = 0
        Me.chkDPP4.TabStop = False
        Me.chkDPP4.Text = "DPP-4-hemmer"
        '
        'lblDPP4
        '
        Me.lblDPP4.Location = New System.Drawing.Point(172, 1)
        Me.lblDPP4.Name = "lblDPP4"
        Me.lblDPP4.Size = New System.Drawing.Size(69, 17)
        Me.lblDPP4.TabIndex = 1
        Me.lblDPP4.Caption = "?"
        Me.lblDPP4.ActiveCaption = "?"
        '
        'picSGLT2
        '
        Me.picSGLT2.Controls.Add(Me.lblSGLT2)
        Me.picSGLT2.Controls.Add(Me.chkSGLT2)
        Me.picSGLT2.Location = New System.Drawing.Point(261, 196)
        Me.picSGLT2.Name = "picSGLT2"
        Me.picSGLT2.Size = New System.Drawing.Size(245, 19)
        Me.picSGLT2.TabIndex = 52
        '
        'chkSGLT2
        '
        Me.chkSGLT2.AutoCheck = False
        Me.chkSGLT2.Location = New System.Drawing.Point(2, 0)
        Me.chkSGLT2.Name = "chkSGLT2"
        Me.chkSGLT2.Size = New System.Drawing.Size(168, 19)
        Me.chkSGLT2.TabIndex = 0
        Me.chkSGLT2.TabStop = False
        Me.chkSGLT2.Text = "SGLT2-hemmer"
        '
        'lblSGLT2
        '
        Me.lblSGLT2.Location = New System.Drawing.Point(172, 1)
        Me.lblSGLT2.Name = "lblSGLT2"
        Me.lblSGLT2.Size = New System.Drawing.Size(69, 17)
        Me.lblSGLT2.TabIndex = 1
        Me.lblSGLT2.Caption = "?"
        Me.lblSGLT2.ActiveCaption = "?"
        '
        'picAndreD
        '
        Me.picAndreD.Controls.Add(Me.lblAndreD)
        Me.picAndreD.Controls.Add(Me.chkAndreD)
        Me.picAndreD.Location = New System.Drawing.Point(261, 216)
        Me.picAndreD.Name = "picAndreD"
        Me.picAndreD.Size = New System.Drawing.Size(245, 19)
        Me.picAndreD.TabIndex = 54
        '
        'chkAndreD
        '
        Me.chkAndreD.AutoCheck = False
        Me.chkAndreD.Location = New System.Drawing.Point(2, 0)
        Me.chkAndreD.Name = "chkAndreD"
        Me.chkAndreD.Size = New System.Drawing.Size(168, 19)
        Me.chkAndreD.TabIndex = 0
        Me.chkAndreD.TabStop = False
        Me.chkAndreD.Text = "Andre blodsukkersenkende"
        '
        'lblAndreD
        '
        Me.lblAndreD.Location = New System.Drawing.Point(172, 1)
        Me.lblAndreD.Name = "lblAndreD"
        Me.lblAndreD.Size = New System.Drawing.Size(69, 17)
        Me.lblAndreD.TabIndex = 1
        Me.lblAndreD.Caption = "?"
        Me.lblAndreD.ActiveCaption = "?"
        '
        'picIns
        '
        Me.picIns.Controls.Add(Me.lblIns)
        Me.picIns.Controls.Add(Me.chkIns)
        Me.picIns.Location = New System.Drawing.Point(261, 236)
        Me.picIns.Name = "picIns"
        Me.picIns.Size = New System.Drawing.Size(245, 19)
        Me.picIns.TabIndex = 56
        '
        'chkIns
        '
        Me.chkIns.AutoCheck = False
        Me.chkIns.Location = New System.Drawing.Point(2, 0)
        Me.chkIns.Name = "chkIns"
        Me.chkIns.Size = New System.Drawing.Size(168, 19)
        Me.chkIns.TabIndex = 0
        Me.chkIns.TabStop = False
        Me.chkIns.Text = "Insulin"
        '
        'lblIns
        '
        Me.lblIns.Location = New System.Drawing.Point(172, 1)
        Me.lblIns.Name = "lblIns"
        Me.lblIns.Size = New System.Drawing.Size(69, 17)
        Me.lblIns.TabIndex = 1
        Me.lblIns.Caption = "?"
        Me.lblIns.ActiveCaption = "?"
        '
        'picInsulinAdm
        '
        Me.picInsulinAdm.Controls.Add(Me.lblInsulinAdm)
        Me.picInsulinAdm.Controls.Add(Me.chkInsulinAdm)
        Me.picInsulinAdm.Location = New System.Drawing.Point(261, 256)
        Me.picInsulinAdm.Name = "picInsulinAdm"
        Me.picInsulinAdm.Size = New System.Drawing.Size(245, 19)
        Me.picInsulinAdm.TabIndex = 58
        '
        'chkInsulinAdm
        '
        Me.chkInsulinAdm.AutoCheck = False
        Me.chkInsulinAdm.Location = New System.Drawing.Point(2, 0)
        Me.chkInsulinAdm.Name = "chkInsulinAdm"
        Me.chkInsulinAdm.Size = New System.Drawing.Size(168, 19)
        Me.chkInsulinAdm.TabIndex = 0
        Me.chkInsulinAdm.TabStop = False
        Me.chkInsulinAdm.Text = "Insulin gis med"
        '
        'lblInsulinAdm
        '
        Me.lblInsulinAdm.Location = New System.Drawing.Point(172, 1)
        Me.lblInsulinAdm.Name = "lblInsulinAdm"
        Me.lblInsulinAdm.Size = New System.Drawing.Size(69, 17)
        Me.lblInsulinAdm.TabIndex = 1
        Me.lblInsulinAdm.Caption = "?"
        Me.lblInsulinAdm.ActiveCaption = "?"
        '
        'picTromb
        '
        Me.picTromb.Controls.Add(Me.lblTromb)
        Me.picTromb.Controls.Add(Me.chkTromb)
        Me.picTromb.Location = New System.Drawing.Point(261, 276)
        Me.picTromb.Name = "picTromb"
        Me.picTromb.Size = New System.Drawing.Size(245, 19)
        Me.picTromb.TabIndex = 60
        '
        'chkTromb
        '
        Me.chkTromb.AutoCheck = False
        Me.chkTromb.Location = New System.Drawing.Point(2, 0)
        Me.chkTromb.Name = "chkTromb"
        Me.chkTromb.Size = New System.Drawing.Size(168, 19)
        Me.chkTromb.TabIndex = 0
        Me.chkTromb.TabStop = False
        Me.chkTromb.Text = "Platehemmer"
        '
        'lblTromb
        '
        Me.lblTromb.Location = New System.Drawing.Point(172, 1)
        Me.lblTromb.Name = "lblTromb"
        Me.lblTromb.Size = New System.Drawing.Size(69, 17)
        Me.lblTromb.TabIndex = 1
        Me.lblTromb.Caption = "?"
        Me.lblTromb.ActiveCaption = "?"
        '
        'picWarfarin
        '
        Me.picWarfarin.Controls.Add(Me.lblWarfarin)
        Me.picWarfarin.Controls.Add(Me.chkWarfarin)
        Me.picWarfarin.Location = New System.Drawing.Point(261, 296)
        Me.picWarfarin.Name = "picWarfarin"
        Me.picWarfarin.Size = New System.Drawing.Size(245, 19)
        Me.picWarfarin.TabIndex = 62
        '
        'chkWarfarin
        '
        Me.chkWarfarin.AutoCheck = False
        Me.chkWarfarin.Location = New System.Drawing.Point(2, 0)
        Me.chkWarfarin.Name = "chkWarfarin"
        Me.chkWarfarin.Size = New System.Drawing.Size(168, 19)
        Me.chkWarfarin.TabIndex = 0
        Me.chkWarfarin.TabStop = False
        Me.chkWarfarin.Text = "Antikoagulasjon"
        '
        'lblWarfarin
        '
        Me.lblWarfarin.Location = New System.Drawing.Point(172, 1)
        Me.lblWarfarin.Name = "lblWarfarin"
        Me.lblWarfarin.Size = New System.Drawing.Size(69, 17)
        Me.lblWarfarin.TabIndex = 1
        Me.lblWarfarin.Caption = "?"
        Me.lblWarfarin.ActiveCaption = "?"
        '
        'picLipid
        '
        Me.picLipid.Controls.Add(Me.lblLipid)
        Me.picLipid.Controls.Add(Me.chkLipid)
        Me.picLipid.Location = New System.Drawing.Point(261, 316)
        Me.picLipid.Name = "picLipid"
        Me.picLipid.Size = New System.Drawing.Size(245, 19)
        Me.picLipid.TabIndex = 64
        '
        'chkLipid
        '
        Me.chkLipid.AutoCheck = False
        Me.chkLipid.Location = New System.Drawing.Point(2, 0)
        Me.chkLipid.Name = "chkLipid"
        Me.chkLipid.Size = New System.Drawing.Size(168, 19)
        Me.chkLipid.TabIndex = 0
        Me.chkLipid.TabStop = False
        Me.chkLipid.Text = "Lipidsenkende"
        '
        'lblLipid
        '
        Me.lblLipid.Location = New System.Drawing.Point(172, 1)
        Me.lblLipid.Name = "lblLipid"
        Me.lblLipid.Size = New System.Drawing.Size(69, 17)
        Me.lblLipid.TabIndex = 1
        Me.lblLipid.Caption = "?"
        Me.lblLipid.ActiveCaption = "?"
        '
        'picACE
        '
        Me.picACE.Controls.Add(Me.lblACE)
        Me.picACE.Controls.Add(Me.chkACE)
        Me.picACE.Location = New System.Drawing.Point(261, 336)
        Me.picACE.Name = "picACE"
        Me.picACE.Size = New System.Drawing.Size(245, 19)
        Me.picACE.TabIndex = 66
        '
        'chkACE
        '
        Me.chkACE.AutoCheck = False
        Me.chkACE.Location = New System.Drawing.Point(2, 0)
        Me.chkACE.Name = "chkACE"
        Me.chkACE.Size = New System.Drawing.Size(168, 19)
        Me.chkACE.TabIndex = 0
        Me.chkACE.TabStop = False
        Me.chkACE.Text = "ACE-hemmer/A2-blokker"
        '
        'lblACE
        '
        Me.lblACE.Location = New System.Drawing.Point(172, 1)
        Me.lblACE.Name = "lblACE"
        Me.lblACE.Size = New System.Drawing.Size(69, 17)
        Me.lblACE.TabIndex = 1
        Me.lblACE.Caption = "?"
        Me.lblACE.ActiveCaption = "?"
        '
        'picAntallBT
        '
        Me.picAntallBT.Controls.Add(Me.lblAntallBT)
        Me.picAntallBT.Controls.Add(Me.chkAntallBT)
        Me.picAntallBT.Location = New System.Drawing.Point(261, 356)
        Me.picAntallBT.Name = "picAntallBT"
        Me.picAntallBT.Size = New System.Drawing.Size(245, 19)
        Me.picAntallBT.TabIndex = 68
        '
        'chkAntallBT
        '
        Me.chkAntallBT.AutoCheck = False
        Me.chkAntallBT.Location = New System.Drawing.Point(2, 0)
        Me.chkAntallBT.Name = "chkAntallBT"
        Me.chkAntallBT.Size = New System.Drawing.Size(168, 19)
        Me.chkAntallBT.TabIndex = 0
        Me.chkAntallBT.TabStop = False
        Me.chkAntallBT.Text = "Antall blodtrykksmedisiner"
        '
        'lblAntallBT
        '
        Me.lblAntallBT.Location = New System.Drawing.Point(172, 1)
        Me.lblAntallBT.Name = "lblAntallBT"
        Me.lblAntallBT.Size = New System.Drawing.Size(69, 17)
        Me.lblAntallBT.TabIndex = 1
        Me.lblAntallBT.Caption = "?"
        Me.lblAntallBT.ActiveCaption = "?"
        '
        'picFkort
        '
        Me.picFkort.Controls.Add(Me.lblFkort)
        Me.picFkort.Controls.Add(Me.chkFkort)
        Me.picFkort.Location = New System.Drawing.Point(261, 376)
        Me.picFkort.Name = "picFkort"
        Me.picFkort.Size = New System.Drawing.Size(245, 19)
        Me.picFkort.TabIndex = 70
        '
        'chkFkort
        '
        Me.chkFkort.AutoCheck = False
        Me.chkFkort.Location = New System.Drawing.Point(2, 0)
        Me.chkFkort.Name = "chkFkort"
        Me.chkFkort.Size = New System.Drawing.Size(168, 19)
        Me.chkFkort.TabIndex = 0
        Me.chkFkort.TabStop = False
        Me.chkFkort.Text = "Førerkort vurdert (mm/åå)"
        '
        'lblFkort
        '
        Me.lblFkort.Location = New System.Drawing.Point(172, 1)
        Me.lblFkort.Name = "lblFkort"
        Me.lblFkort.Size = New System.Drawing.Size(69, 17)
        Me.lblFkort.TabIndex = 1
        Me.lblFkort.Caption = "?"
        Me.lblFkort.ActiveCaption = "?"
        '
        'xlblE
        '
        Me.xlblE.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.xlblE.Location = New System.Drawing.Point(514, 56)
        Me.xlblE.Name = "xlblE"
        Me.xlblE.Size = New System.Drawing.Size(245, 18)
        Me.xlblE.Text = "E  Komplikasjoner"
        '
        'picHjerte
        '
        Me.picHjerte.Controls.Add(Me.lblHjerte)
        Me.picHjerte.Controls.Add(Me.chkHjerte)
        Me.picHjerte.Location = New System.Drawing.Point(514, 76)
        Me.picHjerte.Name = "picHjerte"
        Me.picHjerte.Size = New System.Drawing.Size(245, 19)
        Me.picHjerte.TabIndex = 72
        '
        'chkHjerte
        '
        Me.chkHjerte.AutoCheck = False
        Me.chkHjerte.Location = New System.Drawing.Point(2, 0)
        Me.chkHjerte.Name = "chkHjerte"
        Me.chkHjerte.Size = New System.Drawing.Size(168, 19)
        Me.chkHjerte.TabIndex = 0
        Me.chkHjerte.TabStop = False
        Me.chkHjerte.Text = "Koronarsykdom"
        '
        'lblHjerte
        '
        Me.lblHjerte.Location = New System.Drawing.Point(172, 1)
        Me.lblHjerte.Name = "lblHjerte"
        Me.lblHjerte.Size = New System.Drawing.Size(69, 17)
        Me.lblHjerte.TabIndex = 1
        Me.lblHjerte.Caption = "?"
        Me.lblHjerte.ActiveCaption = "?"
        '
        'picKoronarDebut
        '
        Me.picKoronarDebut.Controls.Add(Me.lblKoronarDebut)
        Me.picKoronarDebut.Controls.Add(Me.chkKoronarDebut)
        Me.picKoronarDebut.Location = New System.Drawing.Point(514, 96)
        Me.picKoronarDebut.Name = "picKoronarDebut"
        Me.picKoronarDebut.Size = New System.Drawing.Size(245, 19)
        Me.picKoronarDebut.TabIndex = 74
        '
        'chkKoronarDebut
        '
        Me.chkKoronarDebut.AutoCheck = False
        Me.chkKoronarDebut.Location = New System.Drawing.Point(2, 0)
        Me.chkKoronarDebut.Name = "chkKoronarDebut"
        Me.chkKoronarDebut.Size = New System.Drawing.Size(168, 19)
        Me.chkKoronarDebut.TabIndex = 0
        Me.chkKoronarDebut.TabStop = False
        Me.chkKoronarDebut.Text = "Debutår koronarsykdom"
        '
        'lblKoronarDebut
        '
        Me.lblKoronarDebut.Location = New System.Drawing.Point(172, 1)
        Me.lblKoronarDebut.Name = "lblKoronarDebut"
        Me.lblKoronarDebut.Size = New System.Drawing.Size(69, 17)
        Me.lblKoronarDebut.TabIndex = 1
        Me.lblKoronarDebut.Caption = "?"
        Me.lblKoronarDebut.ActiveCaption = "?"
        '
        'picAtrieflimmer
        '
        Me.picAtrieflimmer.Controls.Add(Me.lblAtrieflimmer)
        Me.picAtrieflimmer.Controls.Add(Me.chkAtrieflimmer)
        Me.picAtrieflimmer.Location = New System.Drawing.Point(514, 116)
        Me.picAtrieflimmer.Name = "picAtrieflimmer"
        Me.picAtrieflimmer.Size = New System.Drawing.Size(245, 19)
        Me.picAtrieflimmer.TabIndex = 76
        '
        'chkAtrieflimmer
        '
        Me.chkAtrieflimmer.AutoCheck = False
        Me.chkAtrieflimmer.Location = New System.Drawing.Point(2, 0)
        Me.chkAtrieflimmer.Name = "chkAtrieflimmer"
        Me.chkAtrieflimmer.Size = New System.Drawing.Size(168, 19)
        Me.chkAtrieflimmer.TabIndex = 0
        Me.chkAtrieflimmer.TabStop = False
        Me.chkAtrieflimmer.Text = "Atrieflimmer"
        '
        'lblAtrieflimmer
        '
        Me.lblAtrieflimmer.Location = New System.Drawing.Point(172, 1)
        Me.lblAtrieflimmer.Name = "lblAtrieflimmer"
        Me.lblAtrieflimmer.Size = New System.Drawing.Size(69, 17)
        Me.lblAtrieflimmer.TabIndex = 1
        Me.lblAtrieflimmer.Caption = "?"
        Me.lblAtrieflimmer.ActiveCaption = "?"
        '
        'picHjerne
        '
        Me.picHjerne.Controls.Add(Me.lblHjerne)
        Me.picHjerne.Controls.Add(Me.chkHjerne)
        Me.picHjerne.Location = New System.Drawing.Point(514, 136)
        Me.picHjerne.Name = "picHjerne"
        Me.picHjerne.Size = New System.Drawing.Size(245, 19)
        Me.picHjerne.TabIndex = 78
        '
        'chkHjerne
        '
        Me.chkHjerne.AutoCheck = False
        Me.chkHjerne.Location = New System.Drawing.Point(2, 0)
        Me.chkHjerne.Name = "chkHjerne"
        Me.chkHjerne.Size = New System.Drawing.Size(168, 19)
        Me.chkHjerne.TabIndex = 0
        Me.chkHjerne.TabStop = False
        Me.chkHjerne.Text = "Hjerneslag"
        '
        'lblHjerne
        '
        Me.lblHjerne.Location = New System.Drawing.Point(172, 1)
        Me.lblHjerne.Name = "lblHjerne"
        Me.lblHjerne.Size = New System.Drawing.Size(69, 17)
        Me.lblHjerne.TabIndex = 1
        Me.lblHjerne.Caption = "?"
        Me.lblHjerne.ActiveCaption = "?"
        '
        'picHjerneslagDebut
        '
        Me.picHjerneslagDebut.Controls.Add(Me.lblHjerneslagDebut)
        Me.picHjerneslagDebut.Controls.Add(Me.chkHjerneslagDebut)
        Me.picHjerneslagDebut.Location = New System.Drawing.Point(514, 156)
        Me.picHjerneslagDebut.Name = "picHjerneslagDebut"
        Me.picHjerneslagDebut.Size = New System.Drawing.Size(245, 19)
        Me.picHjerneslagDebut.TabIndex = 80
        '
        'chkHjerneslagDebut
        '
        Me.chkHjerneslagDebut.AutoCheck = False
        Me.chkHjerneslagDebut.Location = New System.Drawing.Point(2, 0)
        Me.chkHjerneslagDebut.Name = "chkHjerneslagDebut"
        Me.chkHjerneslagDebut.Size = New System.Drawing.Size(168, 19)
        Me.chkHjerneslagDebut.TabIndex = 0
        Me.chkHjerneslagDebut.TabStop = False
        Me.chkHjerneslagDebut.Text = "Debutår hjerneslag"
        '
        'lblHjerneslagDebut
        '
        Me.lblHjerneslagDebut.Location = New System.Drawing.Point(172, 1)
        Me.lblHjerneslagDebut.Name = "lblHjerneslagDebut"
        Me.lblHjerneslagDebut.Size = New System.Drawing.Size(69, 17)
        Me.lblHjerneslagDebut.TabIndex = 1
        Me.lblHjerneslagDebut.Caption = "?"
        Me.lblHjerneslagDebut.ActiveCaption = "?"
        '
        'picRetinopati
        '
        Me.picRetinopati.Controls.Add(Me.lblRetinopati)
        Me.picRetinopati.Controls.Add(Me.chkRetinopati)
        Me.picRetinopati.Location = New System.Drawing.Point(514, 176)
        Me.picRetinopati.Name = "picRetinopati"
        Me.picRetinopati.Size = New System.Drawing.Size(245, 19)
        Me.picRetinopati.TabIndex = 82
        '
        'chkRetinopati
        '
        Me.chkRetinopati.AutoCheck = False
        Me.chkRetinopati.Location = New System.Drawing.Point(2, 0)
        Me.chkRetinopati.Name = "chkRetinopati"
        Me.chkRetinopati.Size = New System.Drawing.Size(168, 19)
        Me.chkRetinopati.TabIndex = 0
        Me.chkRetinopati.TabStop = False
        Me.chkRetinopati.Text = "Retinopati"
        '
        'lblRetinopati
        '
        Me.lblRetinopati.Location = New System.Drawing.Point(172, 1)
        Me.lblRetinopati.Name = "lblRetinopati"
        Me.lblRetinopati.Size = New System.Drawing.Size(69, 17)
        Me.lblRetinopati.TabIndex = 1
        Me.lblRetinopati.Caption = "?"
        Me.lblRetinopati.ActiveCaption = "?"
        '
        'picLaser
        '
        Me.picLaser.Controls.Add(Me.lblLaser)
        Me.picLaser.Controls.Add(Me.chkLaser)
        Me.picLaser.Location = New System.Drawing.Point(514, 196)
        Me.picLaser.Name = "picLaser"
        Me.picLaser.Size = New System.Drawing.Size(245, 19)
        Me.picLaser.TabIndex = 84
        '
        'chkLaser
        '
        Me.chkLaser.AutoCheck = False
        Me.chkLaser.Location = New System.Drawing.Point(2, 0)
        Me.chkLaser.Name = "chkLaser"
        Me.chkLaser.Size = New System.Drawing.Size(168, 19)
        Me.chkLaser.TabIndex = 0
        Me.chkLaser.TabStop = False
        Me.chkLaser.Text = "Årstall første laserbehandling"
        '
        'lblLaser
        '
        Me.lblLaser.Location = New System.Drawing.Point(172, 1)
        Me.lblLaser.Name = "lblLaser"
        Me.lblLaser.Size = New System.Drawing.Size(69, 17)
        Me.lblLaser.TabIndex = 1
        Me.lblLaser.Caption = "?"
        Me.lblLaser.ActiveCaption = "?"
        '
        'picSyn
        '
        Me.picSyn.Controls.Add(Me.lblSyn)
        Me.picSyn.Controls.Add(Me.chkSyn)
        Me.picSyn.Location = New System.Drawing.Point(514, 216)
        Me.picSyn.Name = "picSyn"
        Me.picSyn.Size = New System.Drawing.Size(245, 19)
        Me.picSyn.TabIndex = 86
        '
        'chkSyn
        '
        Me.chkSyn.AutoCheck = False
        Me.chkSyn.Location = New System.Drawing.Point(2, 0)
        Me.chkSyn.Name = "chkSyn"
        Me.chkSyn.Size = New System.Drawing.Size(168, 19)
        Me.chkSyn.TabIndex = 0
        Me.chkSyn.TabStop = False
        Me.chkSyn.Text = "Alvorlig synssvekkelse"
        '
        'lblSyn
        '
        Me.lblSyn.Location = New System.Drawing.Point(172, 1)
        Me.lblSyn.Name = "lblSyn"
        Me.lblSyn.Size = New System.Drawing.Size(69, 17)
        Me.lblSyn.TabIndex = 1
        Me.lblSyn.Caption = "?"
        Me.lblSyn.ActiveCaption = "?"
        '
        'picNyrepat
        '
        Me.picNyrepat.Controls.Add(Me.lblNyrepat)
        Me.picNyrepat.Controls.Add(Me.chkNyrepat)
        Me.picNyrepat.Location = New System.Drawing.Point(514, 236)
        Me.picNyrepat.Name = "picNyrepat"
        Me.picNyrepat.Size = New System.Drawing.Size(245, 19)
        Me.picNyrepat.TabIndex = 88
        '
        'chkNyrepat
        '
        Me.chkNyrepat.AutoCheck = False
        Me.chkNyrepat.Location = New System.Drawing.Point(2, 0)
        Me.chkNyrepat.Name = "chkNyrepat"
        Me.chkNyrepat.Size = New System.Drawing.Size(168, 19)
        Me.chkNyrepat.TabIndex = 0
        Me.chkNyrepat.TabStop = False
        Me.chkNyrepat.Text = "Nyrepåvirkning"
        '
        'lblNyrepat
        '
        Me.lblNyrepat.Location = New System.Drawing.Point(172, 1)
        Me.lblNyrepat.Name = "lblNyrepat"
        Me.lblNyrepat.Size = New System.Drawing.Size(69, 17)
        Me.lblNyrepat.TabIndex = 1
        Me.lblNyrepat.Caption = "?"
        Me.lblNyrepat.ActiveCaption = "?"
        '
        'picSirkulasjon
        '
        Me.picSirkulasjon.Controls.Add(Me.lblSirkulasjon)
        Me.picSirkulasjon.Controls.Add(Me.chkSirkulasjon)
        Me.picSirkulasjon.Location = New System.Drawing.Point(514, 256)
        Me.picSirkulasjon.Name = "picSirkulasjon"
        Me.picSirkulasjon.Size = New System.Drawing.Size(245, 19)
        Me.picSirkulasjon.TabIndex = 90
        '
        'chkSirkulasjon
        '
        Me.chkSirkulasjon.AutoCheck = False
        Me.chkSirkulasjon.Location = New System.Drawing.Point(2, 0)
        Me.chkSirkulasjon.Name = "chkSirkulasjon"
        Me.chkSirkulasjon.Size = New System.Drawing.Size(168, 19)
        Me.chkSirkulasjon.TabIndex = 0
        Me.chkSirkulasjon.TabStop = False
        Me.chkSirkulasjon.Text = "Perifer karsykdom"
        '
        'lblSirkulasjon
        '
        Me.lblSirkulasjon.Location = New System.Drawing.Point(172, 1)
        Me.lblSirkulasjon.Name = "lblSirkulasjon"
        Me.lblSirkulasjon.Size = New System.Drawing.Size(69, 17)
        Me.lblSirkulasjon.TabIndex = 1
        Me.lblSirkulasjon.Caption = "?"
        Me.lblSirkulasjon.ActiveCaption = "?"
        '
        'picAmputasjon
        '
        Me.picAmputasjon.Controls.Add(Me.lblAmputasjon)
        Me.picAmputasjon.Controls.Add(Me.chkAmputasjon)
        Me.picAmputasjon.Location = New System.Drawing.Point(514, 276)
        Me.picAmputasjon.Name = "picAmputasjon"
        Me.picAmputasjon.Size = New System.Drawing.Size(245, 19)
        Me.picAmputasjon.TabIndex = 92
        '
        'chkAmputasjon
        '
        Me.chkAmputasjon.AutoCheck = False
        Me.chkAmputasjon.Location = New System.Drawing.Point(2, 0)
        Me.chkAmputasjon.Name = "chkAmputasjon"
        Me.chkAmputasjon.Size = New System.Drawing.Size(168, 19)
        Me.chkAmputasjon.TabIndex = 0
        Me.chkAmputasjon.TabStop = False
        Me.chkAmputasjon.Text = "Amputasjon"
        '
        'lblAmputasjon
        '
        Me.lblAmputasjon.Location = New System.Drawing.Point(172, 1)
        Me.lblAmputasjon.Name = "lblAmputasjon"
        Me.lblAmputasjon.Size = New System.Drawing.Size(69, 17)
        Me.lblAmputasjon.TabIndex = 1
        Me.lblAmputasjon.Caption = "?"
        Me.lblAmputasjon.ActiveCaption = "?"
        '
        'picAmputasjonDebut
        '
        Me.picAmputasjonDebut.Controls.Add(Me.lblAmputasjonDebut)
        Me.picAmputasjonDebut.Controls.Add(Me.chkAmputasjonDebut)
        Me.picAmputasjonDebut.Location = New System.Drawing.Point(514, 296)
        Me.picAmputasjonDebut.Name = "picAmputasjonDebut"
        Me.picAmputasjonDebut.Size = New System.Drawing.Size(245, 19)
        Me.picAmputasjonDebut.TabIndex = 94
        '
        'chkAmputasjonDebut
        '
        Me.chkAmputasjonDebut.AutoCheck = False
        Me.chkAmputasjonDebut.Location = New System.Drawing.Point(2, 0)
        Me.chkAmputasjonDebut.Name = "chkAmputasjonDebut"
        Me.chkAmputasjonDebut.Size = New System.Drawing.Size(168, 19)
        Me.chkAmputasjonDebut.TabIndex = 0
        Me.chkAmputasjonDebut.TabStop = False
        Me.chkAmputasjonDebut.Text = "Årstall første amputasjon"
        '
        'lblAmputasjonDebut
        '
        Me.lblAmputasjonDebut.Location = New System.Drawing.Point(172, 1)
        Me.lblAmputasjonDebut.Name = "lblAmputasjonDebut"
        Me.lblAmputasjonDebut.Size = New System.Drawing.Size(69, 17)
        Me.lblAmputasjonDebut.TabIndex = 1
        Me.lblAmputasjonDebut.Caption = "?"
        Me.lblAmputasjonDebut.ActiveCaption = "?"
        '
        'picSaar
        '
        Me.picSaar.Controls.Add(Me.lblSaar)
        Me.picSaar.Controls.Add(Me.chkSaar)
        Me.picSaar.Location = New System.Drawing.Point(514, 316)
        Me.picSaar.Name = "picSaar"
        Me.picSaar.Size = New System.Drawing.Size(245, 19)
        Me.picSaar.TabIndex = 96
        '
        'chkSaar
        '
        Me.chkSaar.AutoCheck = False
        Me.chkSaar.Location = New System.Drawing.Point(2, 0)
        Me.chkSaar.Name = "chkSaar"
        Me.chkSaar.Size = New System.Drawing.Size(168, 19)
        Me.chkSaar.TabIndex = 0
        Me.chkSaar.TabStop = False
        Me.chkSaar.Text = "Fotsår"
        '
        'lblSaar
        '
        Me.lblSaar.Location = New System.Drawing.Point(172, 1)
        Me.lblSaar.Name = "lblSaar"
        Me.lblSaar.Size = New System.Drawing.Size(69, 17)
        Me.lblSaar.TabIndex = 1
        Me.lblSaar.Caption = "?"
        Me.lblSaar.ActiveCaption = "?"
        '
        'picHypoglyk
        '
        Me.picHypoglyk.Controls.Add(Me.lblHypoglyk)
        Me.picHypoglyk.Controls.Add(Me.chkHypoglyk)
        Me.picHypoglyk.Location = New System.Drawing.Point(514, 336)
        Me.picHypoglyk.Name = "picHypoglyk"
        Me.picHypoglyk.Size = New System.Drawing.Size(245, 19)
        Me.picHypoglyk.TabIndex = 98
        '
        'chkHypoglyk
        '
        Me.chkHypoglyk.AutoCheck = False
        Me.chkHypoglyk.Location = New System.Drawing.Point(2, 0)
        Me.chkHypoglyk.Name = "chkHypoglyk"
        Me.chkHypoglyk.Size = New System.Drawing.Size(168, 19)
        Me.chkHypoglyk.TabIndex = 0
        Me.chkHypoglyk.TabStop = False
        Me.chkHypoglyk.Text = "Alvorlig hypoglykemi"
        '
        'lblHypoglyk
        '
        Me.lblHypoglyk.Location = New System.Drawing.Point(172, 1)
        Me.lblHypoglyk.Name = "lblHypoglyk"
        Me.lblHypoglyk.Size = New System.Drawing.Size(69, 17)
        Me.lblHypoglyk.TabIndex = 1
        Me.lblHypoglyk.Caption = "?"
        Me.lblHypoglyk.ActiveCaption = "?"
        '
        'picFedme
        '
        Me.picFedme.Controls.Add(Me.lblFedme)
        Me.picFedme.Controls.Add(Me.chkFedme)
        Me.picFedme.Location = New System.Drawing.Point(514, 356)
        Me.picFedme.Name = "picFedme"
        Me.picFedme.Size = New System.Drawing.Size(245, 19)
        Me.picFedme.TabIndex = 100
        '
        'chkFedme
        '
        Me.chkFedme.AutoCheck = False
        Me.chkFedme.Location = New System.Drawing.Point(2, 0)
        Me.chkFedme.Name = "chkFedme"
        Me.chkFedme.Size = New System.Drawing.Size(168, 19)
        Me.chkFedme.TabIndex = 0
        Me.chkFedme.TabStop = False
        Me.chkFedme.Text = "Fedmekirurgi"
        '
        'lblFedme
        '
        Me.lblFedme.Location = New System.Drawing.Point(172, 1)
        Me.lblFedme.Name = "lblFedme"
        Me.lblFedme.Size = New System.Drawing.Size(69, 17)
        Me.lblFedme.TabIndex = 1
        Me.lblFedme.Caption = "?"
        Me.lblFedme.ActiveCaption = "?"
        '
        'xlblF
        '
        Me.xlblF.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.xlblF.Location = New System.Drawing.Point(514, 382)
        Me.xlblF.Name = "xlblF"
        Me.xlblF.Size = New System.Drawing.Size(245, 18)
        Me.xlblF.Text = "F  Behandlingsmål"
        '
        'picM_HbA1c
        '
        Me.picM_HbA1c.Controls.Add(Me.txtM_HbA1c)
        Me.picM_HbA1c.Controls.Add(Me.tlblM_HbA1c)
        Me.picM_HbA1c.Location = New System.Drawing.Point(514, 402)
        Me.picM_HbA1c.Name = "picM_HbA1c"
        Me.picM_HbA1c.Size = New System.Drawing.Size(245, 19)
        Me.picM_HbA1c.TabIndex = 102
        '
        'tlblM_HbA1c
        '
        Me.tlblM_HbA1c.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tlblM_HbA1c.Location = New System.Drawing.Point(4, 3)
        Me.tlblM_HbA1c.Name = "tlblM_HbA1c"
        Me.tlblM_HbA1c.ReadOnly = True
        Me.tlblM_HbA1c.Size = New System.Drawing.Size(168, 14)
        Me.tlblM_HbA1c.TabIndex = 0
        Me.tlblM_HbA1c.TabStop = False
        Me.tlblM_HbA1c.Text = "HbA1c (mmol/mol)     <"
        '
        'txtM_HbA1c
        '
        Me.txtM_HbA1c.Location = New System.Drawing.Point(172, 0)
        Me.txtM_HbA1c.Name = "txtM_HbA1c"
        Me.txtM_HbA1c.Size = New System.Drawing.Size(69, 19)
        Me.txtM_HbA1c.TabIndex = 1
        '
        'picM_KolRatio
        '
        Me.picM_KolRatio.Controls.Add(Me.txtM_KolRatio)
        Me.picM_KolRatio.Controls.Add(Me.tlblM_KolRatio)
        Me.picM_KolRatio.Location = New System.Drawing.Point(514, 422)
        Me.picM_KolRatio.Name = "picM_KolRatio"
        Me.picM_KolRatio.Size = New System.Drawing.Size(245, 19)
        Me.picM_KolRatio.TabIndex = 104
        '
        'tlblM_KolRatio
        '
        Me.tlblM_KolRatio.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tlblM_KolRatio.Location = New System.Drawing.Point(4, 3)
        Me.tlblM_KolRatio.Name = "tlblM_KolRatio"
        Me.tlblM_KolRatio.ReadOnly = True
        Me.tlblM_KolRatio.Size = New System.Drawing.Size(168, 14)
        Me.tlblM_KolRatio.TabIndex = 0
        Me.tlblM_KolRatio.TabStop = False
        Me.tlblM_KolRatio.Text = "Kol/HDL-ratio     <"
        '
        'txtM_KolRatio
        '
        Me.txtM_KolRatio.Location = New System.Drawing.Point(172, 0)
        Me.txtM_KolRatio.Name = "txtM_KolRatio"
        Me.txtM_KolRatio.Size = New System.Drawing.Size(69, 19)
        Me.txtM_KolRatio.TabIndex = 1
        '
        'picM_LDL
        '
        Me.picM_LDL.Controls.Add(Me.txtM_LDL)
        Me.picM_LDL.Controls.Add(Me.tlblM_LDL)
        Me.picM_LDL.Location = New System.Drawing.Point(514, 442)
        Me.picM_LDL.Name = "picM_LDL"
        Me.picM_LDL.Size = New System.Drawing.Size(245, 19)
        Me.picM_LDL.TabIndex = 106
        '
        'tlblM_LDL
        '
        Me.tlblM_LDL.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tlblM_LDL.Location = New System.Drawing.Point(4, 3)
        Me.tlblM_LDL.Name = "tlblM_LDL"
        Me.tlblM_LDL.ReadOnly = True
        Me.tlblM_LDL.Size = New System.Drawing.Size(168, 14)
        Me.tlblM_LDL.TabIndex = 0
        Me.tlblM_LDL.TabStop = False
        Me.tlblM_LDL.Text = "LDL     <"
        '
        'txtM_LDL
        '
        Me.txtM_LDL.Location = New System.Drawing.Point(172, 0)
        Me.txtM_LDL.Name = "txtM_LDL"
        Me.txtM_LDL.Size = New System.Drawing.Size(69, 19)
        Me.txtM_LDL.TabIndex = 1
        '
        'picM_Trigl
        '
        Me.picM_Trigl.Controls.Add(Me.txtM_Trigl)
        Me.picM_Trigl.Controls.Add(Me.tlblM_Trigl)
        Me.picM_Trigl.Location = New System.Drawing.Point(514, 462)
        Me.picM_Trigl.Name = "picM_Trigl"
        Me.picM_Trigl.Size = New System.Drawing.Size(245, 19)
        Me.picM_Trigl.TabIndex = 108
        '
        'tlblM_Trigl
        '
        Me.tlblM_Trigl.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tlblM_Trigl.Location = New System.Drawing.Point(4, 3)
        Me.tlblM_Trigl.Name = "tlblM_Trigl"
        Me.tlblM_Trigl.ReadOnly = True
        Me.tlblM_Trigl.Size = New System.Drawing.Size(168, 14)
        Me.tlblM_Trigl.TabIndex = 0
        Me.tlblM_Trigl.TabStop = False
        Me.tlblM_Trigl.Text = "Triglyserider     <"
        '
        'txtM_Trigl
        '
        Me.txtM_Trigl.Location = New System.Drawing.Point(172, 0)
        Me.txtM_Trigl.Name = "txtM_Trigl"
        Me.txtM_Trigl.Size = New System.Drawing.Size(69, 19)
        Me.txtM_Trigl.TabIndex = 1
        '
        'picM_BT
        '
        Me.picM_BT.Controls.Add(Me.txtM_BT)
        Me.picM_BT.Controls.Add(Me.tlblM_BT)
        Me.picM_BT.Location = New System.Drawing.Point(514, 482)
        Me.picM_BT.Name = "picM_BT"
        Me.picM_BT.Size = New System.Drawing.Size(245, 19)
        Me.picM_BT.TabIndex = 110
        '
        'tlblM_BT
        '
        Me.tlblM_BT.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tlblM_BT.Location = New System.Drawing.Point(4, 3)
        Me.tlblM_BT.Name = "tlblM_BT"
        Me.tlblM_BT.ReadOnly = True
        Me.tlblM_BT.Size = New System.Drawing.Size(168, 14)
        Me.tlblM_BT.TabIndex = 0
        Me.tlblM_BT.TabStop = False
        Me.tlblM_BT.Text = "Blodtrykk     <"
        '
        'txtM_BT
        '
        Me.txtM_BT.Location = New System.Drawing.Point(172, 0)
        Me.txtM_BT.Name = "txtM_BT"
        Me.txtM_BT.Size = New System.Drawing.Size(69, 19)
        Me.txtM_BT.TabIndex = 1
        '
        'picM_Vekt
        '
        Me.picM_Vekt.Controls.Add(Me.txtM_Vekt)
        Me.picM_Vekt.Controls.Add(Me.tlblM_Vekt)
        Me.picM_Vekt.Location = New System.Drawing.Point(514, 502)
        Me.picM_Vekt.Name = "picM_Vekt"
        Me.picM_Vekt.Size = New System.Drawing.Size(245, 19)
        Me.picM_Vekt.TabIndex = 112
        '
        'tlblM_Vekt
        '
        Me.tlblM_Vekt.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tlblM_Vekt.Location = New System.Drawing.Point(4, 3)
        Me.tlblM_Vekt.Name = "tlblM_Vekt"
        Me.tlblM_Vekt.ReadOnly = True
        Me.tlblM_Vekt.Size = New System.Drawing.Size(168, 14)
        Me.tlblM_Vekt.TabIndex = 0
        Me.tlblM_Vekt.TabStop = False
        Me.tlblM_Vekt.Text = "Vekt     <"
        '
        'txtM_Vekt
        '
        Me.txtM_Vekt.Location = New System.Drawing.Point(172, 0)
        Me.txtM_Vekt.Name = "txtM_Vekt"
        Me.txtM_Vekt.Size = New System.Drawing.Size(69, 19)
        Me.txtM_Vekt.TabIndex = 1
        '
        'xlblG
        '
        Me.xlblG.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.xlblG.Location = New System.Drawing.Point(261, 528)
        Me.xlblG.Name = "xlblG"
        Me.xlblG.Size = New System.Drawing.Size(245, 18)
        Me.xlblG.Text = "G  Resultater"
        '
        'AxvaSpread1
        '
        Me.AxvaSpread1.Location = New System.Drawing.Point(261, 548)
        Me.AxvaSpread1.Name = "AxvaSpread1"
        Me.AxvaSpread1.Size = New System.Drawing.Size(360, 194)
        Me.AxvaSpread1.TabIndex = 114
        Me.AxvaSpread1.SetText(0, 1, "HbA1c")
        Me.AxvaSpread1.RowHeight(1) = 11.25
        Me.AxvaSpread1.SetText(0, 2, "Kol/HDL")
        Me.AxvaSpread1.RowHeight(2) = 11.25
        Me.AxvaSpread1.SetText(0, 3, "LDL")
        Me.AxvaSpread1.RowHeight(3) = 11.25
        Me.AxvaSpread1.SetText(0, 4, "Trigl.")
        Me.AxvaSpread1.RowHeight(4) = 11.25
        Me.AxvaSpread1.SetText(0, 5, "BT")
        Me.AxvaSpread1.RowHeight(5) = 11.25
        Me.AxvaSpread1.SetText(0, 6, "Vekt")
        Me.AxvaSpread1.RowHeight(6) = 11.25
        Me.AxvaSpread1.SetText(0, 7, "KMI")
        Me.AxvaSpread1.RowHeight(7) = 11.25
        Me.AxvaSpread1.SetText(0, 8, "Kreat.")
        Me.AxvaSpread1.RowHeight(8) = 11.25
        Me.AxvaSpread1.SetText(0, 9, "eGFR")
        Me.AxvaSpread1.RowHeight(9) = 11.25
        Me.AxvaSpread1.SetText(0, 10, "ACR")
        Me.AxvaSpread1.RowHeight(10) = 11.25
        '
        'xlblKMI
        '
        Me.xlblKMI.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.xlblKMI.Location = New System.Drawing.Point(12, 552)
        Me.xlblKMI.Name = "xlblKMI"
        Me.xlblKMI.ReadOnly = True
        Me.xlblKMI.Size = New System.Drawing.Size(237, 14)
        Me.xlblKMI.TabStop = False
        Me.xlblKMI.Text = "KMI: kg/m²"
        '
        'xlblKreatinin
        '
        Me.xlblKreatinin.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.xlblKreatinin.Location = New System.Drawing.Point(12, 570)
        Me.xlblKreatinin.Name = "xlblKreatinin"
        Me.xlblKreatinin.ReadOnly = True
        Me.xlblKreatinin.Size = New System.Drawing.Size(237, 14)
        Me.xlblKreatinin.TabStop = False
        Me.xlblKreatinin.Text = "Kreat.: kreatinin, µmol/l"
        '
        'xlbleGFR
        '
        Me.xlbleGFR.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.xlbleGFR.Location = New System.Drawing.Point(12, 588)
        Me.xlbleGFR.Name = "xlbleGFR"
        Me.xlbleGFR.ReadOnly = True
        Me.xlbleGFR.Size = New System.Drawing.Size(237, 14)
        Me.xlbleGFR.TabStop = False
        Me.xlbleGFR.Text = "eGFR: ml/min/1,73 m²"
        '
        'xlblACR
        '
        Me.xlblACR.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.xlblACR.Location = New System.Drawing.Point(12, 606)
        Me.xlblACR.Name = "xlblACR"
        Me.xlblACR.ReadOnly = True
        Me.xlblACR.Size = New System.Drawing.Size(237, 14)
        Me.xlblACR.TabStop = False
        Me.xlblACR.Text = "ACR: albumin/kreatinin, mg/mmol"
        '
        'chkFastMed
        '
        Me.chkFastMed.Location = New System.Drawing.Point(263, 398)
        Me.chkFastMed.Name = "chkFastMed"
        Me.chkFastMed.Size = New System.Drawing.Size(245, 19)
        Me.chkFastMed.TabIndex = 116
        Me.chkFastMed.Text = "Faste medisiner fra journalen"
        '
        'lblFasteMedisiner
        '
        Me.lblFasteMedisiner.Location = New System.Drawing.Point(263, 419)
        Me.lblFasteMedisiner.Name = "lblFasteMedisiner"
        Me.lblFasteMedisiner.Size = New System.Drawing.Size(243, 44)
        '
        'tlblNavn
        '
        Me.tlblNavn.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.tlblNavn.Location = New System.Drawing.Point(8, 6)
        Me.tlblNavn.Name = "tlblNavn"
        Me.tlblNavn.Size = New System.Drawing.Size(330, 18)
        '
        'tlblFodt
        '
        Me.tlblFodt.Location = New System.Drawing.Point(8, 28)
        Me.tlblFodt.Name = "tlblFodt"
        Me.tlblFodt.Size = New System.Drawing.Size(250, 16)
        '
        'lblTakst
        '
        Me.lblTakst.Location = New System.Drawing.Point(340, 6)
        Me.lblTakst.Name = "lblTakst"
        Me.lblTakst.Size = New System.Drawing.Size(300, 16)
        '
        'lblEndret
        '
        Me.lblEndret.Location = New System.Drawing.Point(340, 28)
        Me.lblEndret.Name = "lblEndret"
        Me.lblEndret.Size = New System.Drawing.Size(250, 16)
        '
        'lblHistorikk
        '
        Me.lblHistorikk.ForeColor = System.Drawing.Color.DarkRed
        Me.lblHistorikk.Visible = False
        Me.lblHistorikk.Location = New System.Drawing.Point(600, 6)
        Me.lblHistorikk.Name = "lblHistorikk"
        Me.lblHistorikk.Size = New System.Drawing.Size(160, 16)
        Me.lblHistorikk.Text = "Historikk: kun visning"
        '
        'lblRoSa
        '
        Me.lblRoSa.ForeColor = System.Drawing.Color.DarkRed
        Me.lblRoSa.Visible = False
        Me.lblRoSa.Location = New System.Drawing.Point(600, 28)
        Me.lblRoSa.Name = "lblRoSa"
        Me.lblRoSa.Size = New System.Drawing.Size(160, 16)
        Me.lblRoSa.Text = "RoSa-skjema"
        '
        'imaValnevik
        '
        Me.imaValnevik.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.imaValnevik.Location = New System.Drawing.Point(767, 4)
        Me.imaValnevik.Name = "imaValnevik"
        Me.imaValnevik.Size = New System.Drawing.Size(232, 48)
        '
        'cmbHistorikk
        '
        Me.cmbHistorikk.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbHistorikk.Location = New System.Drawing.Point(767, 60)
        Me.cmbHistorikk.Name = "cmbHistorikk"
        Me.cmbHistorikk.Size = New System.Drawing.Size(232, 21)
        Me.cmbHistorikk.TabIndex = 118
        '
        'lblBekreft
        '
        Me.lblBekreft.Location = New System.Drawing.Point(767, 92)
        Me.lblBekreft.Name = "lblBekreft"
        Me.lblBekreft.Size = New System.Drawing.Size(150, 16)
        Me.lblBekreft.Text = "Skjemaet er ikke bekreftet"
        '
        'btnBekreft
        '
        Me.btnBekreft.Location = New System.Drawing.Point(922, 88)
        Me.btnBekreft.Name = "btnBekreft"
        Me.btnBekreft.Size = New System.Drawing.Size(77, 23)
        Me.btnBekreft.TabIndex = 120
        Me.btnBekreft.Text = "Bekreft"
        '
        'xlblUtfylt
        '
        Me.xlblUtfylt.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.xlblUtfylt.ReadOnly = True
        Me.xlblUtfylt.TabStop = False
        Me.xlblUtfylt.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.xlblUtfylt.Location = New System.Drawing.Point(767, 120)
        Me.xlblUtfylt.Name = "xlblUtfylt"
        Me.xlblUtfylt.Size = New System.Drawing.Size(232, 18)
        '
        'chkFerdig
        '
        Me.chkFerdig.Location = New System.Drawing.Point(767, 146)
        Me.chkFerdig.Name = "chkFerdig"
        Me.chkFerdig.Size = New System.Drawing.Size(232, 19)
        Me.chkFerdig.TabIndex = 122
        Me.chkFerdig.Text = "Ferdig i år (ikke autostart)"
        '
        'LinkKopier
        '
        Me.LinkKopier.Location = New System.Drawing.Point(767, 174)
        Me.LinkKopier.Name = "LinkKopier"
        Me.LinkKopier.Size = New System.Drawing.Size(232, 16)
        Me.LinkKopier.TabIndex = 124
        Me.LinkKopier.Text = "Kopier journalnotat"
        '
        'LinkLblSamtykke
        '
        Me.LinkLblSamtykke.Location = New System.Drawing.Point(767, 194)
        Me.LinkLblSamtykke.Name = "LinkLblSamtykke"
        Me.LinkLblSamtykke.Size = New System.Drawing.Size(232, 16)
        Me.LinkLblSamtykke.TabIndex = 126
        Me.LinkLblSamtykke.Text = "Skriv ut informasjon og samtykke"
        '
        'linkInnstillinger
        '
        Me.linkInnstillinger.Location = New System.Drawing.Point(767, 214)
        Me.linkInnstillinger.Name = "linkInnstillinger"
        Me.linkInnstillinger.Size = New System.Drawing.Size(232, 16)
        Me.linkInnstillinger.TabIndex = 128
        Me.linkInnstillinger.Text = "Innstillinger"
        '
        'cmdMineDiabetespasienter
        '
        Me.cmdMineDiabetespasienter.Location = New System.Drawing.Point(767, 240)
        Me.cmdMineDiabetespasienter.Name = "cmdMineDiabetespasienter"
        Me.cmdMineDiabetespasienter.Size = New System.Drawing.Size(232, 25)
        Me.cmdMineDiabetespasienter.TabIndex = 130
        Me.cmdMineDiabetespasienter.Text = "Mine diabetespasienter"
        '
        'TextBox1
        '
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.TabStop = False
        Me.TextBox1.Location = New System.Drawing.Point(767, 600)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(232, 16)
        Me.TextBox1.Text = "Spørsmål eller feil, kontakt:"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.Location = New System.Drawing.Point(767, 618)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(232, 16)
        Me.LinkLabel1.TabIndex = 132
        Me.LinkLabel1.Text = "support@helpdesk.example"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(767, 650)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(112, 28)
        Me.btnSave.TabIndex = 134
        Me.btnSave.Text = "Lagre"
        '
        'cmdAvbryt
        '
        Me.cmdAvbryt.Location = New System.Drawing.Point(887, 650)
        Me.cmdAvbryt.Name = "cmdAvbryt"
        Me.cmdAvbryt.Size = New System.Drawing.Size(112, 28)
        Me.cmdAvbryt.TabIndex = 136
        Me.cmdAvbryt.Text = "Avbryt"
        '
        'cmdPrint
        '
        Me.cmdPrint.Location = New System.Drawing.Point(767, 684)
        Me.cmdPrint.Name = "cmdPrint"
        Me.cmdPrint.Size = New System.Drawing.Size(112, 28)
        Me.cmdPrint.TabIndex = 138
        Me.cmdPrint.Text = "Skriv ut"
        '
        'cmdHjelp
        '
        Me.cmdHjelp.Location = New System.Drawing.Point(887, 684)
        Me.cmdHjelp.Name = "cmdHjelp"
        Me.cmdHjelp.Size = New System.Drawing.Size(112, 28)
        Me.cmdHjelp.TabIndex = 140
        Me.cmdHjelp.Text = "Hjelp"
        '
        'lblFooter
        '
        Me.lblFooter.Location = New System.Drawing.Point(8, 750)
        Me.lblFooter.Name = "lblFooter"
        Me.lblFooter.Size = New System.Drawing.Size(990, 16)
        Me.lblFooter.Text = "Alt+1-7: gå til del A-G    Alt+I: Hjelp    Alt+P: Skriv ut    Esc: lukk listen    Enter: neste felt"
        '
        'PeldevioDiab
        '
        Me.ClientSize = New System.Drawing.Size(1007, 772)
        Me.Controls.Add(Me.altList)
        Me.Controls.Add(Me.etxtEnter)
        Me.Controls.Add(Me.xlblA)
        Me.Controls.Add(Me.picSamtykke)
        Me.Controls.Add(Me.picDiabType)
        Me.Controls.Add(Me.picDiagAar)
        Me.Controls.Add(Me.picKurs)
        Me.Controls.Add(Me.picHoyde)
        Me.Controls.Add(Me.picRisiko)
        Me.Controls.Add(Me.xlblB)
        Me.Controls.Add(Me.picBT)
        Me.Controls.Add(Me.picVekt)
        Me.Controls.Add(Me.picKMI)
        Me.Controls.Add(Me.picMidje)
        Me.Controls.Add(Me.picFotpuls)
        Me.Controls.Add(Me.picVibra)
        Me.Controls.Add(Me.picEgenktr)
        Me.Controls.Add(Me.picRoyk)
        Me.Controls.Add(Me.picMosjon)
        Me.Controls.Add(Me.picOye)
        Me.Controls.Add(Me.picIndremed)
        Me.Controls.Add(Me.xlblC)
        Me.Controls.Add(Me.picForeldreBarn)
        Me.Controls.Add(Me.picHjerteslekt)
        Me.Controls.Add(Me.picEtnisk)
        Me.Controls.Add(Me.xlblD)
        Me.Controls.Add(Me.xlblBehandling)
        Me.Controls.Add(Me.picKost)
        Me.Controls.Add(Me.picMet)
        Me.Controls.Add(Me.picSU)
        Me.Controls.Add(Me.picGlit)
        Me.Controls.Add(Me.picGLP1)
        Me.Controls.Add(Me.picDPP4)
        Me.Controls.Add(Me.picSGLT2)
        Me.Controls.Add(Me.picAndreD)
        Me.Controls.Add(Me.picIns)
        Me.Controls.Add(Me.picInsulinAdm)
        Me.Controls.Add(Me.picTromb)
        Me.Controls.Add(Me.picWarfarin)
        Me.Controls.Add(Me.picLipid)
        Me.Controls.Add(Me.picACE)
        Me.Controls.Add(Me.picAntallBT)
        Me.Controls.Add(Me.picFkort)
        Me.Controls.Add(Me.xlblE)
        Me.Controls.Add(Me.picHjerte)
        Me.Controls.Add(Me.picKoronarDebut)
        Me.Controls.Add(Me.picAtrieflimmer)
        Me.Controls.Add(Me.picHjerne)
        Me.Controls.Add(Me.picHjerneslagDebut)
        Me.Controls.Add(Me.picRetinopati)
        Me.Controls.Add(Me.picLaser)
        Me.Controls.Add(Me.picSyn)
        Me.Controls.Add(Me.picNyrepat)
        Me.Controls.Add(Me.picSirkulasjon)
        Me.Controls.Add(Me.picAmputasjon)
        Me.Controls.Add(Me.picAmputasjonDebut)
        Me.Controls.Add(Me.picSaar)
        Me.Controls.Add(Me.picHypoglyk)
        Me.Controls.Add(Me.picFedme)
        Me.Controls.Add(Me.xlblF)
        Me.Controls.Add(Me.picM_HbA1c)
        Me.Controls.Add(Me.picM_KolRatio)
        Me.Controls.Add(Me.picM_LDL)
        Me.Controls.Add(Me.picM_Trigl)
        Me.Controls.Add(Me.picM_BT)
        Me.Controls.Add(Me.picM_Vekt)
        Me.Controls.Add(Me.xlblG)
        Me.Controls.Add(Me.AxvaSpread1)
        Me.Controls.Add(Me.xlblKMI)
        Me.Controls.Add(Me.xlblKreatinin)
        Me.Controls.Add(Me.xlbleGFR)
        Me.Controls.Add(Me.xlblACR)
        Me.Controls.Add(Me.chkFastMed)
        Me.Controls.Add(Me.lblFasteMedisiner)
        Me.Controls.Add(Me.tlblNavn)
        Me.Controls.Add(Me.tlblFodt)
        Me.Controls.Add(Me.lblTakst)
        Me.Controls.Add(Me.lblEndret)
        Me.Controls.Add(Me.lblHistorikk)
        Me.Controls.Add(Me.lblRoSa)
        Me.Controls.Add(Me.imaValnevik)
        Me.Controls.Add(Me.cmbHistorikk)
        Me.Controls.Add(Me.lblBekreft)
        Me.Controls.Add(Me.btnBekreft)
        Me.Controls.Add(Me.xlblUtfylt)
        Me.Controls.Add(Me.chkFerdig)
        Me.Controls.Add(Me.LinkKopier)
        Me.Controls.Add(Me.LinkLblSamtykke)
        Me.Controls.Add(Me.linkInnstillinger)
        Me.Controls.Add(Me.cmdMineDiabetespasienter)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.cmdAvbryt)
        Me.Controls.Add(Me.cmdPrint)
        Me.Controls.Add(Me.cmdHjelp)
        Me.Controls.Add(Me.lblFooter)
        Me.Controls.Add(Me.lblX)
        Me.Controls.Add(Me.picX)
        Me.Controls.Add(Me.RichTextBoxEx1)
        Me.Font = New System.Drawing.Font("Arial", 8.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "PeldevioDiab"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "VALNEVIK diabetesskjema"
        CType(Me.AxvaSpread1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub
End Class
