Partial Class FrmPptCtrl
    Inherits System.Windows.Forms.Form

    Private WithEvents btnOpen As CandyButton
    Private WithEvents btnClosePPTX As CandyButton
    Private WithEvents btnExit As CandyButton
    Private WithEvents btnNext As CandyButton
    Private WithEvents btnPrev As CandyButton
    Private WithEvents btnTestSound As CandyButton
    Private WithEvents chkSound As CheckBox
    Private WithEvents rbModePpt As RadioButton
    Private WithEvents rbModeApp As RadioButton
    Private WithEvents chkLoop As CheckBox
    Private WithEvents cmbSoundFile As ComboBox
    Private WithEvents numAdvanceTime As NumericUpDown
    Private WithEvents timerClock As Timer
    Private WithEvents timerJoystick As Timer
    Private picPreview As PictureBox
    Private lblStatus As Label
    Private lblTarikh As Label
    Private lblCurrentSlide As Label
    Private lblSettingSlide As Label
    Private lblAdvanceTime As Label
    Private lblSound As Label
    Private txtSlideStatus As TextBox
    Private txtSlideNotes As TextBox
    Private pnlSlides As FlowLayoutPanel
End Class
