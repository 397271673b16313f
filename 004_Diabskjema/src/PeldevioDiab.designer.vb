Partial Class PeldevioDiab
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	Public WithEvents picEgenktr As System.Windows.Forms.Panel
	Public WithEvents lblEgenktr As AxMBActiveLink.AxActiveLink
	Public WithEvents chkEgenktr As System.Windows.Forms.CheckBox
	Public WithEvents picVibra As System.Windows.Forms.Panel
	Public WithEvents lblVibra As AxMBActiveLink.AxActiveLink
	Public WithEvents chkVibra As System.Windows.Forms.CheckBox
	Public WithEvents picFotpuls As System.Windows.Forms.Panel
	Public WithEvents lblFotpuls As AxMBActiveLink.AxActiveLink
	Public WithEvents chkFotpuls As System.Windows.Forms.CheckBox
	Public WithEvents picMidje As System.Windows.Forms.Panel
	Public WithEvents txtMidje As System.Windows.Forms.TextBox
	Public WithEvents tlblMidje As System.Windows.Forms.TextBox
	Public WithEvents picKMI As System.Windows.Forms.Panel
	Public WithEvents txtKMI As System.Windows.Forms.TextBox
	Public WithEvents picVekt As System.Windows.Forms.Panel
	Public WithEvents txtVekt As System.Windows.Forms.TextBox
	Public WithEvents picBT As System.Windows.Forms.Panel
	Public WithEvents txtBT As System.Windows.Forms.TextBox
	Public WithEvents xlblC As System.Windows.Forms.Label
	Public WithEvents picForeldreBarn As System.Windows.Forms.Panel
	Public WithEvents lblForeldreBarn As AxMBActiveLink.AxActiveLink
	Public WithEvents chkForeldreBarn As System.Windows.Forms.CheckBox
	Public WithEvents picHjerteslekt As System.Windows.Forms.Panel
	Public WithEvents lblHjerteslekt As AxMBActiveLink.AxActiveLink
	Public WithEvents chkHjerteslekt As System.Windows.Forms.CheckBox
	Public WithEvents picEtnisk As System.Windows.Forms.Panel
	Public WithEvents lblEtnisk As AxMBActiveLink.AxActiveLink
	Public WithEvents chkEtnisk As System.Windows.Forms.CheckBox
	Public WithEvents xlblG As System.Windows.Forms.Label
	Public WithEvents picKost As System.Windows.Forms.Panel
	Public WithEvents lblKost As AxMBActiveLink.AxActiveLink
	Public WithEvents chkKost As System.Windows.Forms.CheckBox
	Public WithEvents picMet As System.Windows.Forms.Panel
	Public WithEvents lblMet As AxMBActiveLink.AxActiveLink
	Public WithEvents chkMet As System.Windows.Forms.CheckBox
	Public WithEvents picSU As System.Windows.Forms.Panel
	Public WithEvents lblSU As AxMBActiveLink.AxActiveLink
	Public WithEvents chkSU As System.Windows.Forms.CheckBox
	Public WithEvents picGlit As System.Windows.Forms.Panel
	Public WithEvents lblGlit As AxMBActiveLink.AxActiveLink
	Public WithEvents chkGlit As System.Windows.Forms.CheckBox
	Public WithEvents picGLP1 As System.Windows.Forms.Panel
	Public WithEvents lblGLP1 As AxMBActiveLink.AxActiveLink
	Public WithEvents chkGLP1 As System.Windows.Forms.CheckBox
	Public WithEvents picAndreD As System.Windows.Forms.Panel
	Public WithEvents lblAndreD As AxMBActiveLink.AxActiveLink
	Public WithEvents chkAndreD As System.Windows.Forms.CheckBox
#End Region
End Class
