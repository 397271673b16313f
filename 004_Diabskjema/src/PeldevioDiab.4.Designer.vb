Partial Class PeldevioDiab
    Inherits System.Windows.Forms.Form

    Friend WithEvents linkInnstillinger As System.Windows.Forms.LinkLabel
    Friend WithEvents chkFastMed As System.Windows.Forms.CheckBox
    Friend WithEvents chkFerdig As System.Windows.Forms.CheckBox
    Friend WithEvents AxvaSpread1 As AxFPSpread.AxvaSpread
    Friend WithEvents cmdHjelp As System.Windows.Forms.Button
    Public WithEvents lblFooter As System.Windows.Forms.Label
    Public WithEvents picFkort As System.Windows.Forms.Panel
    Public WithEvents lblFkort As AxMBActiveLink.AxActiveLink
    Public WithEvents chkFkort As System.Windows.Forms.CheckBox
    Public WithEvents lblEndret As System.Windows.Forms.Label
    Public WithEvents tlblDiagAar As System.Windows.Forms.CheckBox
    Public WithEvents tlblHoyde As System.Windows.Forms.CheckBox
    Public WithEvents tlblRisiko As System.Windows.Forms.CheckBox
    Public WithEvents tlblBT As System.Windows.Forms.CheckBox
    Public WithEvents tlblVekt As System.Windows.Forms.CheckBox
    Public WithEvents tlblKMI As System.Windows.Forms.CheckBox
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Public WithEvents TextBox1 As System.Windows.Forms.TextBox
    Public WithEvents lblTakst As System.Windows.Forms.Label
    Public WithEvents xlbleGFR As System.Windows.Forms.TextBox
    Public WithEvents picAmputasjonDebut As System.Windows.Forms.Panel
    Public WithEvents lblAmputasjonDebut As AxMBActiveLink.AxActiveLink
    Public WithEvents chkAmputasjonDebut As System.Windows.Forms.CheckBox
    Public WithEvents picInsulinAdm As System.Windows.Forms.Panel
    Public WithEvents lblInsulinAdm As AxMBActiveLink.AxActiveLink
    Public WithEvents chkInsulinAdm As System.Windows.Forms.CheckBox
    Public WithEvents picDPP4 As System.Windows.Forms.Panel
    Public WithEvents lblDPP4 As AxMBActiveLink.AxActiveLink
    Public WithEvents chkDPP4 As System.Windows.Forms.CheckBox
    Public WithEvents picSGLT2 As System.Windows.Forms.Panel
    Public WithEvents lblSGLT2 As AxMBActiveLink.AxActiveLink
    Public WithEvents chkSGLT2 As System.Windows.Forms.CheckBox
    Public WithEvents lblFasteMedisiner As System.Windows.Forms.Label
    Public WithEvents picFedme As System.Windows.Forms.Panel
    Public WithEvents lblFedme As AxMBActiveLink.AxActiveLink
    Public WithEvents chkFedme As System.Windows.Forms.CheckBox
    Public WithEvents tlblBTdato As System.Windows.Forms.TextBox
    Public WithEvents tlblVektDato As System.Windows.Forms.TextBox
    Friend WithEvents lblRoSa As System.Windows.Forms.Label
    Public WithEvents xlblACR As System.Windows.Forms.TextBox
    Public WithEvents cmdMineDiabetespasienter As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
