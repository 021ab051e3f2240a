Namespace Practice
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormConfig
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.LabelComboBoxComPort = New System.Windows.Forms.Label()
        Me.ComboBoxComPort = New System.Windows.Forms.ComboBox()
        Me.LabelNumericUpDownLapMin = New System.Windows.Forms.Label()
        Me.NumericUpDownLapMin = New System.Windows.Forms.NumericUpDown()
        Me.LabelNumericUpDownLapMax = New System.Windows.Forms.Label()
        Me.NumericUpDownLapMax = New System.Windows.Forms.NumericUpDown()
        Me.LabelTextBoxTrackName = New System.Windows.Forms.Label()
        Me.TextBoxTrackName = New System.Windows.Forms.TextBox()
        Me.LabelComboBoxDisplayData = New System.Windows.Forms.Label()
        Me.ComboBoxDisplayData = New System.Windows.Forms.ComboBox()
        Me.LabelNumericUpDownUpdateIntaval = New System.Windows.Forms.Label()
        Me.NumericUpDownUpdateIntaval = New System.Windows.Forms.NumericUpDown()
        Me.LabelNumericUpDownChartRange = New System.Windows.Forms.Label()
        Me.NumericUpDownChartRange = New System.Windows.Forms.NumericUpDown()
        Me.LabelTextBoxConfigPasswd = New System.Windows.Forms.Label()
        Me.TextBoxConfigPasswd = New System.Windows.Forms.TextBox()
        Me.LabelTextBoxMailAddress = New System.Windows.Forms.Label()
        Me.TextBoxMailAddress = New System.Windows.Forms.TextBox()
        Me.CheckBoxLapMail = New System.Windows.Forms.CheckBox()
        Me.ButtonTestMail = New System.Windows.Forms.Button()
        Me.LabelNumericUpDownTimeReadLang = New System.Windows.Forms.Label()
        Me.NumericUpDownTimeReadLang = New System.Windows.Forms.NumericUpDown()
        Me.CheckBoxTimeRead = New System.Windows.Forms.CheckBox()
        Me.CheckBoxExpectedTime3 = New System.Windows.Forms.CheckBox()
        Me.CheckBoxExpectedTime5 = New System.Windows.Forms.CheckBox()
        Me.CheckBoxExpectedTime8 = New System.Windows.Forms.CheckBox()
        Me.CheckBoxExpectedTime10 = New System.Windows.Forms.CheckBox()
        Me.CheckBoxShutdownPasswd = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRegistNamePasswd = New System.Windows.Forms.CheckBox()
        Me.CheckBoxAdEnable = New System.Windows.Forms.CheckBox()
        Me.CheckBoxEnableLapD = New System.Windows.Forms.CheckBox()
        Me.CheckBoxSecretMode = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRc2Mode = New System.Windows.Forms.CheckBox()
        Me.ButtonImport = New System.Windows.Forms.Button()
        Me.ButtonDeleteAll = New System.Windows.Forms.Button()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(8, 8)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'ComboBoxComPort
        '
        Me.LabelComboBoxComPort.AutoSize = True
        Me.LabelComboBoxComPort.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelComboBoxComPort.Name = "LabelComboBoxComPort"
        Me.LabelComboBoxComPort.Text = "Serial port"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelComboBoxComPort, 0, 0)
        Me.ComboBoxComPort.Name = "ComboBoxComPort"
        Me.ComboBoxComPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxComPort.Size = New System.Drawing.Size(150, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.ComboBoxComPort, 1, 0)
        '
        'NumericUpDownLapMin
        '
        Me.LabelNumericUpDownLapMin.AutoSize = True
        Me.LabelNumericUpDownLapMin.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelNumericUpDownLapMin.Name = "LabelNumericUpDownLapMin"
        Me.LabelNumericUpDownLapMin.Text = "Shortest lap (ms)"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelNumericUpDownLapMin, 0, 1)
        Me.NumericUpDownLapMin.Name = "NumericUpDownLapMin"
        Me.NumericUpDownLapMin.Minimum = 0
        Me.NumericUpDownLapMin.Maximum = 3600000
        Me.NumericUpDownLapMin.Size = New System.Drawing.Size(100, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.NumericUpDownLapMin, 1, 1)
        '
        'NumericUpDownLapMax
        '
        Me.LabelNumericUpDownLapMax.AutoSize = True
        Me.LabelNumericUpDownLapMax.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelNumericUpDownLapMax.Name = "LabelNumericUpDownLapMax"
        Me.LabelNumericUpDownLapMax.Text = "Session time-out (ms)"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelNumericUpDownLapMax, 0, 2)
        Me.NumericUpDownLapMax.Name = "NumericUpDownLapMax"
        Me.NumericUpDownLapMax.Minimum = 1000
        Me.NumericUpDownLapMax.Maximum = 86400000
        Me.NumericUpDownLapMax.Size = New System.Drawing.Size(100, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.NumericUpDownLapMax, 1, 2)
        '
        'TextBoxTrackName
        '
        Me.LabelTextBoxTrackName.AutoSize = True
        Me.LabelTextBoxTrackName.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelTextBoxTrackName.Name = "LabelTextBoxTrackName"
        Me.LabelTextBoxTrackName.Text = "Track name"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelTextBoxTrackName, 0, 3)
        Me.TextBoxTrackName.Name = "TextBoxTrackName"
        Me.TextBoxTrackName.Size = New System.Drawing.Size(250, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.TextBoxTrackName, 1, 3)
        '
        'ComboBoxDisplayData
        '
        Me.LabelComboBoxDisplayData.AutoSize = True
        Me.LabelComboBoxDisplayData.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelComboBoxDisplayData.Name = "LabelComboBoxDisplayData"
        Me.LabelComboBoxDisplayData.Text = "Today means"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelComboBoxDisplayData, 0, 4)
        Me.ComboBoxDisplayData.Name = "ComboBoxDisplayData"
        Me.ComboBoxDisplayData.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxDisplayData.Items.AddRange(New Object() {"the calendar day", "the day the program started"})
        Me.ComboBoxDisplayData.Size = New System.Drawing.Size(250, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.ComboBoxDisplayData, 1, 4)
        '
        'NumericUpDownUpdateIntaval
        '
        Me.LabelNumericUpDownUpdateIntaval.AutoSize = True
        Me.LabelNumericUpDownUpdateIntaval.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelNumericUpDownUpdateIntaval.Name = "LabelNumericUpDownUpdateIntaval"
        Me.LabelNumericUpDownUpdateIntaval.Text = "Grid update (s)"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelNumericUpDownUpdateIntaval, 0, 5)
        Me.NumericUpDownUpdateIntaval.Name = "NumericUpDownUpdateIntaval"
        Me.NumericUpDownUpdateIntaval.Minimum = 1
        Me.NumericUpDownUpdateIntaval.Maximum = 60
        Me.NumericUpDownUpdateIntaval.Size = New System.Drawing.Size(100, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.NumericUpDownUpdateIntaval, 1, 5)
        '
        'NumericUpDownChartRange
        '
        Me.LabelNumericUpDownChartRange.AutoSize = True
        Me.LabelNumericUpDownChartRange.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelNumericUpDownChartRange.Name = "LabelNumericUpDownChartRange"
        Me.LabelNumericUpDownChartRange.Text = "Chart range (days)"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelNumericUpDownChartRange, 0, 6)
        Me.NumericUpDownChartRange.Name = "NumericUpDownChartRange"
        Me.NumericUpDownChartRange.Minimum = 1
        Me.NumericUpDownChartRange.Maximum = 3650
        Me.NumericUpDownChartRange.Size = New System.Drawing.Size(100, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.NumericUpDownChartRange, 1, 6)
        '
        'TextBoxConfigPasswd
        '
        Me.LabelTextBoxConfigPasswd.AutoSize = True
        Me.LabelTextBoxConfigPasswd.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelTextBoxConfigPasswd.Name = "LabelTextBoxConfigPasswd"
        Me.LabelTextBoxConfigPasswd.Text = "Config password"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelTextBoxConfigPasswd, 0, 7)
        Me.TextBoxConfigPasswd.Name = "TextBoxConfigPasswd"
        Me.TextBoxConfigPasswd.Size = New System.Drawing.Size(150, 20)
        Me.TextBoxConfigPasswd.UseSystemPasswordChar = True
        Me.TableLayoutPanel1.Controls.Add(Me.TextBoxConfigPasswd, 1, 7)
        '
        'TextBoxMailAddress
        '
        Me.LabelTextBoxMailAddress.AutoSize = True
        Me.LabelTextBoxMailAddress.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelTextBoxMailAddress.Name = "LabelTextBoxMailAddress"
        Me.LabelTextBoxMailAddress.Text = "Mail address"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelTextBoxMailAddress, 0, 8)
        Me.TextBoxMailAddress.Name = "TextBoxMailAddress"
        Me.TextBoxMailAddress.Size = New System.Drawing.Size(250, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.TextBoxMailAddress, 1, 8)
        '
        'CheckBoxLapMail
        '
        Me.CheckBoxLapMail.Name = "CheckBoxLapMail"
        Me.CheckBoxLapMail.AutoSize = True
        Me.CheckBoxLapMail.Text = "Lap mail"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxLapMail, 0, 9)
        '
        'ButtonTestMail
        '
        Me.ButtonTestMail.Name = "ButtonTestMail"
        Me.ButtonTestMail.AutoSize = True
        Me.ButtonTestMail.Text = "Send test mail"
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonTestMail, 0, 10)
        '
        'NumericUpDownTimeReadLang
        '
        Me.LabelNumericUpDownTimeReadLang.AutoSize = True
        Me.LabelNumericUpDownTimeReadLang.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.LabelNumericUpDownTimeReadLang.Name = "LabelNumericUpDownTimeReadLang"
        Me.LabelNumericUpDownTimeReadLang.Text = "Time read language"
        Me.TableLayoutPanel1.Controls.Add(Me.LabelNumericUpDownTimeReadLang, 0, 11)
        Me.NumericUpDownTimeReadLang.Name = "NumericUpDownTimeReadLang"
        Me.NumericUpDownTimeReadLang.Minimum = 0
        Me.NumericUpDownTimeReadLang.Maximum = 9
        Me.NumericUpDownTimeReadLang.Size = New System.Drawing.Size(100, 20)
        Me.TableLayoutPanel1.Controls.Add(Me.NumericUpDownTimeReadLang, 1, 11)
        '
        'CheckBoxTimeRead
        '
        Me.CheckBoxTimeRead.Name = "CheckBoxTimeRead"
        Me.CheckBoxTimeRead.AutoSize = True
        Me.CheckBoxTimeRead.Text = "Read lap times aloud"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxTimeRead, 0, 12)
        '
        'CheckBoxExpectedTime3
        '
        Me.CheckBoxExpectedTime3.Name = "CheckBoxExpectedTime3"
        Me.CheckBoxExpectedTime3.AutoSize = True
        Me.CheckBoxExpectedTime3.Text = "Pace forecast 3 min"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxExpectedTime3, 0, 13)
        '
        'CheckBoxExpectedTime5
        '
        Me.CheckBoxExpectedTime5.Name = "CheckBoxExpectedTime5"
        Me.CheckBoxExpectedTime5.AutoSize = True
        Me.CheckBoxExpectedTime5.Text = "Pace forecast 5 min"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxExpectedTime5, 0, 14)
        '
        'CheckBoxExpectedTime8
        '
        Me.CheckBoxExpectedTime8.Name = "CheckBoxExpectedTime8"
        Me.CheckBoxExpectedTime8.AutoSize = True
        Me.CheckBoxExpectedTime8.Text = "Pace forecast 8 min"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxExpectedTime8, 0, 15)
        '
        'CheckBoxExpectedTime10
        '
        Me.CheckBoxExpectedTime10.Name = "CheckBoxExpectedTime10"
        Me.CheckBoxExpectedTime10.AutoSize = True
        Me.CheckBoxExpectedTime10.Text = "Pace forecast 10 min"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxExpectedTime10, 0, 16)
        '
        'CheckBoxShutdownPasswd
        '
        Me.CheckBoxShutdownPasswd.Name = "CheckBoxShutdownPasswd"
        Me.CheckBoxShutdownPasswd.AutoSize = True
        Me.CheckBoxShutdownPasswd.Text = "Password to close"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxShutdownPasswd, 0, 17)
        '
        'CheckBoxRegistNamePasswd
        '
        Me.CheckBoxRegistNamePasswd.Name = "CheckBoxRegistNamePasswd"
        Me.CheckBoxRegistNamePasswd.AutoSize = True
        Me.CheckBoxRegistNamePasswd.Text = "Password to register names"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxRegistNamePasswd, 0, 18)
        '
        'CheckBoxAdEnable
        '
        Me.CheckBoxAdEnable.Name = "CheckBoxAdEnable"
        Me.CheckBoxAdEnable.AutoSize = True
        Me.CheckBoxAdEnable.Text = "Show messages"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxAdEnable, 0, 19)
        '
        'CheckBoxEnableLapD
        '
        Me.CheckBoxEnableLapD.Name = "CheckBoxEnableLapD"
        Me.CheckBoxEnableLapD.AutoSize = True
        Me.CheckBoxEnableLapD.Text = "Upload laps"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxEnableLapD, 0, 20)
        '
        'CheckBoxSecretMode
        '
        Me.CheckBoxSecretMode.Name = "CheckBoxSecretMode"
        Me.CheckBoxSecretMode.AutoSize = True
        Me.CheckBoxSecretMode.Text = "Hide hidden drivers"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxSecretMode, 0, 21)
        '
        'CheckBoxRc2Mode
        '
        Me.CheckBoxRc2Mode.Name = "CheckBoxRc2Mode"
        Me.CheckBoxRc2Mode.AutoSize = True
        Me.CheckBoxRc2Mode.Text = "RC2 decoder handshake"
        Me.TableLayoutPanel1.Controls.Add(Me.CheckBoxRc2Mode, 0, 22)
        '
        'ButtonImport
        '
        Me.ButtonImport.Name = "ButtonImport"
        Me.ButtonImport.AutoSize = True
        Me.ButtonImport.Text = "Import driver list..."
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonImport, 0, 23)
        '
        'ButtonDeleteAll
        '
        Me.ButtonDeleteAll.Name = "ButtonDeleteAll"
        Me.ButtonDeleteAll.AutoSize = True
        Me.ButtonDeleteAll.Text = "Delete all data..."
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonDeleteAll, 0, 24)
        '
        'ButtonOK
        '
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.AutoSize = True
        Me.ButtonOK.Text = "OK"
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonOK, 0, 25)
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.AutoSize = True
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.TableLayoutPanel1.Controls.Add(Me.ButtonCancel, 0, 26)
        Me.TableLayoutPanel1.RowCount = 27
        '
        'FormConfig
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormConfig"
        Me.Padding = New System.Windows.Forms.Padding(8)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Settings"
        Me.AcceptButton = Me.ButtonOK
        Me.CancelButton = Me.ButtonCancel
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelComboBoxComPort As System.Windows.Forms.Label
    Friend WithEvents ComboBoxComPort As System.Windows.Forms.ComboBox
    Friend WithEvents LabelNumericUpDownLapMin As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownLapMin As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelNumericUpDownLapMax As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownLapMax As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelTextBoxTrackName As System.Windows.Forms.Label
    Friend WithEvents TextBoxTrackName As System.Windows.Forms.TextBox
    Friend WithEvents LabelComboBoxDisplayData As System.Windows.Forms.Label
    Friend WithEvents ComboBoxDisplayData As System.Windows.Forms.ComboBox
    Friend WithEvents LabelNumericUpDownUpdateIntaval As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownUpdateIntaval As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelNumericUpDownChartRange As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownChartRange As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelTextBoxConfigPasswd As System.Windows.Forms.Label
    Friend WithEvents TextBoxConfigPasswd As System.Windows.Forms.TextBox
    Friend WithEvents LabelTextBoxMailAddress As System.Windows.Forms.Label
    Friend WithEvents TextBoxMailAddress As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxLapMail As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonTestMail As System.Windows.Forms.Button
    Friend WithEvents LabelNumericUpDownTimeReadLang As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownTimeReadLang As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBoxTimeRead As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxExpectedTime3 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxExpectedTime5 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxExpectedTime8 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxExpectedTime10 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxShutdownPasswd As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRegistNamePasswd As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAdEnable As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxEnableLapD As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSecretMode As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRc2Mode As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonImport As System.Windows.Forms.Button
    Friend WithEvents ButtonDeleteAll As System.Windows.Forms.Button
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
End Class
End Namespace
