Partial Class FrmMainMenu
    Inherits Form

    Private lblTitle As Label
    Private banner As VerticalLabel
    Private lblSelectDisplay As Label
    Private pnlDisplays As FlowLayoutPanel
    Private lblTranslation As Label
    Private cmbLanguage As ComboBox
    Private btnOpenFile As CandyButton
    Private btnCheckUpdate As CandyButton
    Private btnAbout As CandyButton
    Private btnExit As CandyButton
    Private btnRemote As CandyButton
End Class
