Namespace UI
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents grpConnection As System.Windows.Forms.GroupBox
    Friend WithEvents lblModel As System.Windows.Forms.Label
    Friend WithEvents cboModel As System.Windows.Forms.ComboBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents cboPort As System.Windows.Forms.ComboBox
    Friend WithEvents btnRefreshPorts As System.Windows.Forms.Button
    Friend WithEvents lblBaud As System.Windows.Forms.Label
    Friend WithEvents cboBaud As System.Windows.Forms.ComboBox
    Friend WithEvents lblDataBits As System.Windows.Forms.Label
    Friend WithEvents cboDataBits As System.Windows.Forms.ComboBox
    Friend WithEvents lblParity As System.Windows.Forms.Label
    Friend WithEvents cboParity As System.Windows.Forms.ComboBox
    Friend WithEvents lblStopBits As System.Windows.Forms.Label
    Friend WithEvents cboStopBits As System.Windows.Forms.ComboBox
    Friend WithEvents lblHandshake As System.Windows.Forms.Label
    Friend WithEvents cboHandshake As System.Windows.Forms.ComboBox
    Friend WithEvents chkDtr As System.Windows.Forms.CheckBox
    Friend WithEvents chkRts As System.Windows.Forms.CheckBox
    Friend WithEvents lblTimeout As System.Windows.Forms.Label
    Friend WithEvents nudTimeout As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblDelay As System.Windows.Forms.Label
    Friend WithEvents nudDelay As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents btnDetect As System.Windows.Forms.Button
    Friend WithEvents lblConnState As System.Windows.Forms.Label
    Friend WithEvents splitMain As System.Windows.Forms.SplitContainer
    Friend WithEvents tabMain As System.Windows.Forms.TabControl
    Friend WithEvents tabMenu As System.Windows.Forms.TabPage
    Friend WithEvents pnlMenuTop As System.Windows.Forms.Panel
    Friend WithEvents btnReadAll As System.Windows.Forms.Button
    Friend WithEvents btnWriteAll As System.Windows.Forms.Button
    Friend WithEvents btnWriteSelected As System.Windows.Forms.Button
    Friend WithEvents btnOpenFile As System.Windows.Forms.Button
    Friend WithEvents btnSaveFile As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents chkSkipComm As System.Windows.Forms.CheckBox
    Friend WithEvents chkVerify As System.Windows.Forms.CheckBox
    Friend WithEvents lblFilter As System.Windows.Forms.Label
    Friend WithEvents txtFilter As System.Windows.Forms.TextBox
    Friend WithEvents lblSummary As System.Windows.Forms.Label
    Friend WithEvents gridMenu As System.Windows.Forms.DataGridView
    Friend WithEvents tabPanel As System.Windows.Forms.TabPage
    Friend WithEvents lblVfoACaption As System.Windows.Forms.Label
    Friend WithEvents lblFreqA As System.Windows.Forms.Label
    Friend WithEvents txtFreqA As System.Windows.Forms.TextBox
    Friend WithEvents btnSetFreqA As System.Windows.Forms.Button
    Friend WithEvents lblVfoBCaption As System.Windows.Forms.Label
    Friend WithEvents lblFreqB As System.Windows.Forms.Label
    Friend WithEvents txtFreqB As System.Windows.Forms.TextBox
    Friend WithEvents btnSetFreqB As System.Windows.Forms.Button
    Friend WithEvents lblModeCaption As System.Windows.Forms.Label
    Friend WithEvents lblMode As System.Windows.Forms.Label
    Friend WithEvents cboMode As System.Windows.Forms.ComboBox
    Friend WithEvents btnSetMode As System.Windows.Forms.Button
    Friend WithEvents lblPowerCaption As System.Windows.Forms.Label
    Friend WithEvents lblPower As System.Windows.Forms.Label
    Friend WithEvents trkPower As System.Windows.Forms.TrackBar
    Friend WithEvents nudPower As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblPowerUnit As System.Windows.Forms.Label
    Friend WithEvents btnSetPower As System.Windows.Forms.Button
End Class
End Namespace
