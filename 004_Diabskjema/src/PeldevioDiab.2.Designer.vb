Partial Class PeldevioDiab
    Inherits System.Windows.Forms.Form

    Public WithEvents picIns As System.Windows.Forms.Panel
    Public WithEvents lblIns As AxMBActiveLink.AxActiveLink
    Public WithEvents chkIns As System.Windows.Forms.CheckBox
    Public WithEvents picLipid As System.Windows.Forms.Panel
    Public WithEvents lblLipid As AxMBActiveLink.AxActiveLink
    Public WithEvents chkLipid As System.Windows.Forms.CheckBox
    Public WithEvents picACE As System.Windows.Forms.Panel
    Public WithEvents lblACE As AxMBActiveLink.AxActiveLink
    Public WithEvents chkACE As System.Windows.Forms.CheckBox
    Public WithEvents picAntallBT As System.Windows.Forms.Panel
    Public WithEvents lblAntallBT As AxMBActiveLink.AxActiveLink
    Public WithEvents chkAntallBT As System.Windows.Forms.CheckBox
    Public WithEvents xlblD As System.Windows.Forms.Label
    Public WithEvents picHjerte As System.Windows.Forms.Panel
    Public WithEvents lblHjerte As AxMBActiveLink.AxActiveLink
    Public WithEvents chkHjerte As System.Windows.Forms.CheckBox
    Public WithEvents picKoronarDebut As System.Windows.Forms.Panel
    Public WithEvents lblKoronarDebut As AxMBActiveLink.AxActiveLink
    Public WithEvents chkKoronarDebut As System.Windows.Forms.CheckBox
    Public WithEvents picAtrieflimmer As System.Windows.Forms.Panel
    Public WithEvents lblAtrieflimmer As AxMBActiveLink.AxActiveLink
    Public WithEvents chkAtrieflimmer As System.Windows.Forms.CheckBox
    Public WithEvents picHjerne As System.Windows.Forms.Panel
    Public WithEvents lblHjerne As AxMBActiveLink.AxActiveLink
    Public WithEvents chkHjerne As System.Windows.Forms.CheckBox
    Public WithEvents picHjerneslagDebut As System.Windows.Forms.Panel
    Public WithEvents lblHjerneslagDebut As AxMBActiveLink.AxActiveLink
    Public WithEvents chkHjerneslagDebut As System.Windows.Forms.CheckBox
    Public WithEvents picRetinopati As System.Windows.Forms.Panel
    Public WithEvents lblRetinopati As AxMBActiveLink.AxActiveLink
    Public WithEvents chkRetinopati As System.Windows.Forms.CheckBox
    Public WithEvents picLaser As System.Windows.Forms.Panel
    Public WithEvents lblLaser As AxMBActiveLink.AxActiveLink
    Public WithEvents chkLaser As System.Windows.Forms.CheckBox
    Public WithEvents picSyn As System.Windows.Forms.Panel
    Public WithEvents lblSyn As AxMBActiveLink.AxActiveLink
    Public WithEvents chkSyn As System.Windows.Forms.CheckBox
    Public WithEvents picNyrepat As System.Windows.Forms.Panel
    Public WithEvents lblNyrepat As AxMBActiveLink.AxActiveLink
    Public WithEvents chkNyrepat As System.Windows.Forms.CheckBox
    Public WithEvents picSirkulasjon As System.Windows.Forms.Panel
    Public WithEvents lblSirkulasjon As AxMBActiveLink.AxActiveLink
    Public WithEvents chkSirkulasjon As System.Windows.Forms.CheckBox
    Public WithEvents picAmputasjon As System.Windows.Forms.Panel
End Class
