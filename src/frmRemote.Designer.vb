Partial Class FrmRemote
	Inherits Form

	Private lblEnable As Label
	Private chkEnable As CheckBox
	Private lblPort As Label
	Private numPort As NumericUpDown
	Private lblToken As Label
	Private txtToken As TextBox
	Private btnToggle As CandyButton
	Private btnClose As CandyButton
	Private picQr As PictureBox
	Private lblUrl As Label
	Private lblStatus As Label
	Private lblInfo As Label
	Private WithEvents timerRefresh As Timer

End Class
