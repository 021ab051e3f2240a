Namespace Practice
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim ChartArea1 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim ChartArea2 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Series22 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim Series23 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim ChartArea3 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Series24 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim ChartArea4 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Legend1 As System.Windows.Forms.DataVisualization.Charting.Legend = New System.Windows.Forms.DataVisualization.Charting.Legend()
        Dim ChartArea5 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Legend2 As System.Windows.Forms.DataVisualization.Charting.Legend = New System.Windows.Forms.DataVisualization.Charting.Legend()
        Dim Series25 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim Series26 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim Series27 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.SerialPortDecoder = New System.IO.Ports.SerialPort(Me.components)
        Me.TimerTimeNow = New System.Windows.Forms.Timer(Me.components)
        Me.TextBoxNoise = New System.Windows.Forms.TextBox()
        Me.TimerNoise = New System.Windows.Forms.Timer(Me.components)
        Me.TabControlMain = New System.Windows.Forms.TabControl()
        Me.TabPageMain = New System.Windows.Forms.TabPage()
        Me.LabelDriverCount = New System.Windows.Forms.Label()
        Me.CheckBoxToday = New System.Windows.Forms.CheckBox()
        Me.DataGridViewPass = New System.Windows.Forms.DataGridView()
        Me.ColumnClass = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ComboBoxMainClassSelect = New System.Windows.Forms.ComboBox()
        Me.ChartLap2 = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.ChartLap3 = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.ContextMenuStripDataGridView1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.RegisterNameToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DataGridView3 = New System.Windows.Forms.DataGridView()
        Me.ContextMenuStripDataGridView3 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItemEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.DataGridView2 = New System.Windows.Forms.DataGridView()
        Me.ContextMenuStripDataGridView2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabPageBLChart = New System.Windows.Forms.TabPage()
        Me.ComboBoxBestLapDateSelect = New System.Windows.Forms.ComboBox()
        Me.ComboBoxBestLapClassSelect = New System.Windows.Forms.ComboBox()
        Me.ComboBoxBestLapChartRange = New System.Windows.Forms.ComboBox()
        Me.ChartBL = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.ButtonBLChartUpdate = New System.Windows.Forms.Button()
        Me.TabPageCom = New System.Windows.Forms.TabPage()
        Me.TextBoxLog = New System.Windows.Forms.TextBox()
        Me.TabPageNoiseChart = New System.Windows.Forms.TabPage()
        Me.ComboBoxNoiseDateSelect = New System.Windows.Forms.ComboBox()
        Me.ButtonNoiseChartUpdate = New System.Windows.Forms.Button()
        Me.ChartNoise = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.TextBoxMainClock = New System.Windows.Forms.TextBox()
        Me.TimerView1 = New System.Windows.Forms.Timer(Me.components)
        Me.TimerTimeOut = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonConfig = New System.Windows.Forms.Button()
        Me.TextBoxMarquee = New System.Windows.Forms.TextBox()
        Me.TimerMarquee = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonAbout = New System.Windows.Forms.Button()
        Me.PictureBoxLogo = New System.Windows.Forms.PictureBox()
        Me.TimerPostStatus = New System.Windows.Forms.Timer(Me.components)
        Me.TimerADMessage = New System.Windows.Forms.Timer(Me.components)
        Me.TextBoxNetStatus = New System.Windows.Forms.TextBox()
        Me.TabControlMain.SuspendLayout()
        Me.TabPageMain.SuspendLayout()
        CType(Me.DataGridViewPass, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChartLap2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ChartLap3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStripDataGridView1.SuspendLayout()
        CType(Me.DataGridView3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStripDataGridView3.SuspendLayout()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStripDataGridView2.SuspendLayout()
        Me.TabPageBLChart.SuspendLayout()
        CType(Me.ChartBL, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageCom.SuspendLayout()
        Me.TabPageNoiseChart.SuspendLayout()
        CType(Me.ChartNoise, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SerialPortDecoder
        '
        Me.SerialPortDecoder.PortName = "COM10"
        Me.SerialPortDecoder.ReadTimeout = 10000
        Me.SerialPortDecoder.RtsEnable = True
        '
        'TimerTimeNow
        '
        Me.TimerTimeNow.Interval = 500
        '
        'TextBoxNoise
        '
        resources.ApplyResources(Me.TextBoxNoise, "TextBoxNoise")
        Me.TextBoxNoise.Name = "TextBoxNoise"
        Me.TextBoxNoise.ReadOnly = True
        '
        'TimerNoise
        '
        Me.TimerNoise.Interval = 600000
        '
        'TabControlMain
        '
        resources.ApplyResources(Me.TabControlMain, "TabControlMain")
        Me.TabControlMain.Controls.Add(Me.TabPageMain)
        Me.TabControlMain.Controls.Add(Me.TabPageBLChart)
        Me.TabControlMain.Controls.Add(Me.TabPageCom)
        Me.TabControlMain.Controls.Add(Me.TabPageNoiseChart)
        Me.TabControlMain.Name = "TabControlMain"
        Me.TabControlMain.SelectedIndex = 0
        '
        'TabPageMain
        '
        Me.TabPageMain.Controls.Add(Me.LabelDriverCount)
        Me.TabPageMain.Controls.Add(Me.CheckBoxToday)
        Me.TabPageMain.Controls.Add(Me.DataGridViewPass)
        Me.TabPageMain.Controls.Add(Me.Label1)
        Me.TabPageMain.Controls.Add(Me.ComboBoxMainClassSelect)
        Me.TabPageMain.Controls.Add(Me.ChartLap2)
        Me.TabPageMain.Controls.Add(Me.ChartLap3)
        Me.TabPageMain.Controls.Add(Me.DataGridView1)
        Me.TabPageMain.Controls.Add(Me.DataGridView3)
        Me.TabPageMain.Controls.Add(Me.DataGridView2)
        resources.ApplyResources(Me.TabPageMain, "TabPageMain")
        Me.TabPageMain.Name = "TabPageMain"
        Me.TabPageMain.UseVisualStyleBackColor = True
        '
        'LabelDriverCount
        '
        resources.ApplyResources(Me.LabelDriverCount, "LabelDriverCount")
        Me.LabelDriverCount.Name = "LabelDriverCount"
        '
        'CheckBoxToday
        '
        resources.ApplyResources(Me.CheckBoxToday, "CheckBoxToday")
        Me.CheckBoxToday.Checked = True
        Me.CheckBoxToday.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxToday.Name = "CheckBoxToday"
        Me.CheckBoxToday.UseVisualStyleBackColor = True
        '
        'DataGridViewPass
        '
        Me.DataGridViewPass.AllowUserToAddRows = False
        Me.DataGridViewPass.AllowUserToDeleteRows = False
        Me.DataGridViewPass.AllowUserToResizeColumns = False
        Me.DataGridViewPass.AllowUserToResizeRows = False
        Me.DataGridViewPass.BackgroundColor = System.Drawing.Color.Black
        Me.DataGridViewPass.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.DataGridViewPass.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        Me.DataGridViewPass.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewPass.ColumnHeadersVisible = False
        Me.DataGridViewPass.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnClass, Me.ColumnName, Me.ColumnTime})
        resources.ApplyResources(Me.DataGridViewPass, "DataGridViewPass")
        Me.DataGridViewPass.MultiSelect = False
        Me.DataGridViewPass.Name = "DataGridViewPass"
        Me.DataGridViewPass.ReadOnly = True
        Me.DataGridViewPass.RowHeadersVisible = False
        Me.DataGridViewPass.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.DataGridViewPass.RowTemplate.Height = 21
        Me.DataGridViewPass.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'ColumnClass
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.LightGreen
        Me.ColumnClass.DefaultCellStyle = DataGridViewCellStyle1
        resources.ApplyResources(Me.ColumnClass, "ColumnClass")
        Me.ColumnClass.Name = "ColumnClass"
        Me.ColumnClass.ReadOnly = True
        '
        'ColumnName
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.Font = New System.Drawing.Font("MS UI Gothic", 20.0!)
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.LightGreen
        Me.ColumnName.DefaultCellStyle = DataGridViewCellStyle2
        resources.ApplyResources(Me.ColumnName, "ColumnName")
        Me.ColumnName.Name = "ColumnName"
        Me.ColumnName.ReadOnly = True
        '
        'ColumnTime
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.Font = New System.Drawing.Font("MS UI Gothic", 20.0!)
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.LightGreen
        Me.ColumnTime.DefaultCellStyle = DataGridViewCellStyle3
        resources.ApplyResources(Me.ColumnTime, "ColumnTime")
        Me.ColumnTime.Name = "ColumnTime"
        Me.ColumnTime.ReadOnly = True
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'ComboBoxMainClassSelect
        '
        Me.ComboBoxMainClassSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxMainClassSelect.FormattingEnabled = True
        Me.ComboBoxMainClassSelect.Items.AddRange(New Object() {resources.GetString("ComboBoxMainClassSelect.Items"), resources.GetString("ComboBoxMainClassSelect.Items1")})
        resources.ApplyResources(Me.ComboBoxMainClassSelect, "ComboBoxMainClassSelect")
        Me.ComboBoxMainClassSelect.Name = "ComboBoxMainClassSelect"
        '
        'ChartLap2
        '
        Me.ChartLap2.BackColor = System.Drawing.Color.WhiteSmoke
        ChartArea1.AxisX.Minimum = 1R
        ChartArea1.AxisY.IsReversed = True
        ChartArea1.AxisY.IsStartedFromZero = False
        ChartArea1.AxisY.MajorTickMark.TickMarkStyle = System.Windows.Forms.DataVisualization.Charting.TickMarkStyle.InsideArea
        ChartArea1.Name = "ChartArea1"
        ChartArea1.Position.Auto = False
        ChartArea1.Position.Height = 100.0!
        ChartArea1.Position.Width = 100.0!
        Me.ChartLap2.ChartAreas.Add(ChartArea1)
        resources.ApplyResources(Me.ChartLap2, "ChartLap2")
        Me.ChartLap2.Name = "ChartLap2"
        Series22.ChartArea = "ChartArea1"
        Series22.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line
        Series22.Name = "Series1"
        Series23.ChartArea = "ChartArea1"
        Series23.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line
        Series23.Name = "Series2"
        Me.ChartLap2.Series.Add(Series22)
        Me.ChartLap2.Series.Add(Series23)
        '
        'ChartLap3
        '
        resources.ApplyResources(Me.ChartLap3, "ChartLap3")
        ChartArea2.AxisX.Minimum = 1R
        ChartArea2.AxisY.IsReversed = True
        ChartArea2.AxisY.IsStartedFromZero = False
        ChartArea2.Name = "ChartArea1"
        ChartArea2.Position.Auto = False
        ChartArea2.Position.Height = 100.0!
        ChartArea2.Position.Width = 100.0!
        Me.ChartLap3.ChartAreas.Add(ChartArea2)
        Me.ChartLap3.Name = "ChartLap3"
        Series24.ChartArea = "ChartArea1"
        Series24.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line
        Series24.Name = "Series1"
        Me.ChartLap3.Series.Add(Series24)
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToResizeColumns = False
        Me.DataGridView1.AllowUserToResizeRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.DataGridView1.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        resources.ApplyResources(Me.DataGridView1, "DataGridView1")
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.ContextMenuStrip = Me.ContextMenuStripDataGridView1
        Me.DataGridView1.MultiSelect = False
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.RowTemplate.Height = 21
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'ContextMenuStripDataGridView1
        '
        Me.ContextMenuStripDataGridView1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RegisterNameToolStripMenuItem})
        Me.ContextMenuStripDataGridView1.Name = "ContextMenuStripDataGridView1"
        resources.ApplyResources(Me.ContextMenuStripDataGridView1, "ContextMenuStripDataGridView1")
        '
        'RegisterNameToolStripMenuItem
        '
        Me.RegisterNameToolStripMenuItem.Name = "RegisterNameToolStripMenuItem"
        resources.ApplyResources(Me.RegisterNameToolStripMenuItem, "RegisterNameToolStripMenuItem")
        '
        'DataGridView3
        '
        Me.DataGridView3.AllowUserToAddRows = False
        Me.DataGridView3.AllowUserToDeleteRows = False
        Me.DataGridView3.AllowUserToResizeColumns = False
        Me.DataGridView3.AllowUserToResizeRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.DataGridView3.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        resources.ApplyResources(Me.DataGridView3, "DataGridView3")
        Me.DataGridView3.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView3.ContextMenuStrip = Me.ContextMenuStripDataGridView3
        Me.DataGridView3.MultiSelect = False
        Me.DataGridView3.Name = "DataGridView3"
        Me.DataGridView3.ReadOnly = True
        Me.DataGridView3.RowHeadersVisible = False
        Me.DataGridView3.RowTemplate.Height = 21
        Me.DataGridView3.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'ContextMenuStripDataGridView3
        '
        Me.ContextMenuStripDataGridView3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItemEdit})
        Me.ContextMenuStripDataGridView3.Name = "ContextMenuStripDataGridView3"
        resources.ApplyResources(Me.ContextMenuStripDataGridView3, "ContextMenuStripDataGridView3")
        '
        'ToolStripMenuItemEdit
        '
        Me.ToolStripMenuItemEdit.Name = "ToolStripMenuItemEdit"
        resources.ApplyResources(Me.ToolStripMenuItemEdit, "ToolStripMenuItemEdit")
        '
        'DataGridView2
        '
        Me.DataGridView2.AllowUserToAddRows = False
        Me.DataGridView2.AllowUserToDeleteRows = False
        Me.DataGridView2.AllowUserToResizeColumns = False
        Me.DataGridView2.AllowUserToResizeRows = False
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.DataGridView2.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle6
        resources.ApplyResources(Me.DataGridView2, "DataGridView2")
        Me.DataGridView2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView2.ContextMenuStrip = Me.ContextMenuStripDataGridView2
        Me.DataGridView2.MultiSelect = False
        Me.DataGridView2.Name = "DataGridView2"
        Me.DataGridView2.ReadOnly = True
        Me.DataGridView2.RowHeadersVisible = False
        Me.DataGridView2.RowTemplate.Height = 21
        Me.DataGridView2.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'ContextMenuStripDataGridView2
        '
        Me.ContextMenuStripDataGridView2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1})
        Me.ContextMenuStripDataGridView2.Name = "ContextMenuStripDataGridView2"
        resources.ApplyResources(Me.ContextMenuStripDataGridView2, "ContextMenuStripDataGridView2")
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        resources.ApplyResources(Me.ToolStripMenuItem1, "ToolStripMenuItem1")
        '
        'TabPageBLChart
        '
        Me.TabPageBLChart.Controls.Add(Me.ComboBoxBestLapDateSelect)
        Me.TabPageBLChart.Controls.Add(Me.ComboBoxBestLapClassSelect)
        Me.TabPageBLChart.Controls.Add(Me.ComboBoxBestLapChartRange)
        Me.TabPageBLChart.Controls.Add(Me.ChartBL)
        Me.TabPageBLChart.Controls.Add(Me.ButtonBLChartUpdate)
        resources.ApplyResources(Me.TabPageBLChart, "TabPageBLChart")
        Me.TabPageBLChart.Name = "TabPageBLChart"
        Me.TabPageBLChart.UseVisualStyleBackColor = True
        '
        'ComboBoxBestLapDateSelect
        '
        resources.ApplyResources(Me.ComboBoxBestLapDateSelect, "ComboBoxBestLapDateSelect")
        Me.ComboBoxBestLapDateSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxBestLapDateSelect.FormattingEnabled = True
        Me.ComboBoxBestLapDateSelect.Items.AddRange(New Object() {resources.GetString("ComboBoxBestLapDateSelect.Items")})
        Me.ComboBoxBestLapDateSelect.Name = "ComboBoxBestLapDateSelect"
        '
        'ComboBoxBestLapClassSelect
        '
        resources.ApplyResources(Me.ComboBoxBestLapClassSelect, "ComboBoxBestLapClassSelect")
        Me.ComboBoxBestLapClassSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxBestLapClassSelect.FormattingEnabled = True
        Me.ComboBoxBestLapClassSelect.Items.AddRange(New Object() {resources.GetString("ComboBoxBestLapClassSelect.Items")})
        Me.ComboBoxBestLapClassSelect.Name = "ComboBoxBestLapClassSelect"
        '
        'ComboBoxBestLapChartRange
        '
        resources.ApplyResources(Me.ComboBoxBestLapChartRange, "ComboBoxBestLapChartRange")
        Me.ComboBoxBestLapChartRange.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxBestLapChartRange.FormattingEnabled = True
        Me.ComboBoxBestLapChartRange.Items.AddRange(New Object() {resources.GetString("ComboBoxBestLapChartRange.Items"), resources.GetString("ComboBoxBestLapChartRange.Items1"), resources.GetString("ComboBoxBestLapChartRange.Items2"), resources.GetString("ComboBoxBestLapChartRange.Items3"), resources.GetString("ComboBoxBestLapChartRange.Items4"), resources.GetString("ComboBoxBestLapChartRange.Items5"), resources.GetString("ComboBoxBestLapChartRange.Items6")})
        Me.ComboBoxBestLapChartRange.Name = "ComboBoxBestLapChartRange"
        '
        'ChartBL
        '
        resources.ApplyResources(Me.ChartBL, "ChartBL")
        ChartArea3.AxisX.IntervalType = System.Windows.Forms.DataVisualization.Charting.DateTimeIntervalType.Hours
        ChartArea3.AxisX.LabelStyle.Format = "HH:mm:ss"
        ChartArea3.AxisX.MajorTickMark.IntervalType = System.Windows.Forms.DataVisualization.Charting.DateTimeIntervalType.Auto
        ChartArea3.AxisX.MinorGrid.Enabled = True
        ChartArea3.AxisX.MinorGrid.LineColor = System.Drawing.Color.Silver
        ChartArea3.AxisY.Interval = 1.0R
        ChartArea3.AxisY.IsReversed = True
        ChartArea3.AxisY.IsStartedFromZero = False
        ChartArea3.AxisY.MajorGrid.Interval = 1.0R
        ChartArea3.AxisY.MajorGrid.IntervalType = System.Windows.Forms.DataVisualization.Charting.DateTimeIntervalType.Auto
        ChartArea3.AxisY.Maximum = 20.0R
        ChartArea3.AxisY.Minimum = 12.0R
        ChartArea3.AxisY.MinorGrid.Enabled = True
        ChartArea3.AxisY.MinorGrid.Interval = 0.5R
        ChartArea3.AxisY.MinorGrid.LineColor = System.Drawing.Color.Silver
        ChartArea3.AxisY.MinorTickMark.Interval = 0.5R
        ChartArea3.Name = "ChartArea1"
        ChartArea3.Position.Auto = False
        ChartArea3.Position.Height = 100.0!
        ChartArea3.Position.Width = 80.0!
        Me.ChartBL.ChartAreas.Add(ChartArea3)
        Legend1.Name = "Legend1"
        Me.ChartBL.Legends.Add(Legend1)
        Me.ChartBL.Name = "ChartBL"
        '
        'ButtonBLChartUpdate
        '
        resources.ApplyResources(Me.ButtonBLChartUpdate, "ButtonBLChartUpdate")
        Me.ButtonBLChartUpdate.Name = "ButtonBLChartUpdate"
        Me.ButtonBLChartUpdate.UseVisualStyleBackColor = True
        '
        'TabPageCom
        '
        Me.TabPageCom.Controls.Add(Me.TextBoxLog)
        resources.ApplyResources(Me.TabPageCom, "TabPageCom")
        Me.TabPageCom.Name = "TabPageCom"
        Me.TabPageCom.UseVisualStyleBackColor = True
        '
        'TextBoxLog
        '
        resources.ApplyResources(Me.TextBoxLog, "TextBoxLog")
        Me.TextBoxLog.Name = "TextBoxLog"
        '
        'TabPageNoiseChart
        '
        Me.TabPageNoiseChart.Controls.Add(Me.ComboBoxNoiseDateSelect)
        Me.TabPageNoiseChart.Controls.Add(Me.ButtonNoiseChartUpdate)
        Me.TabPageNoiseChart.Controls.Add(Me.ChartNoise)
        resources.ApplyResources(Me.TabPageNoiseChart, "TabPageNoiseChart")
        Me.TabPageNoiseChart.Name = "TabPageNoiseChart"
        Me.TabPageNoiseChart.UseVisualStyleBackColor = True
        '
        'ComboBoxNoiseDateSelect
        '
        resources.ApplyResources(Me.ComboBoxNoiseDateSelect, "ComboBoxNoiseDateSelect")
        Me.ComboBoxNoiseDateSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxNoiseDateSelect.FormattingEnabled = True
        Me.ComboBoxNoiseDateSelect.Items.AddRange(New Object() {resources.GetString("ComboBoxNoiseDateSelect.Items")})
        Me.ComboBoxNoiseDateSelect.Name = "ComboBoxNoiseDateSelect"
        '
        'ButtonNoiseChartUpdate
        '
        resources.ApplyResources(Me.ButtonNoiseChartUpdate, "ButtonNoiseChartUpdate")
        Me.ButtonNoiseChartUpdate.Name = "ButtonNoiseChartUpdate"
        Me.ButtonNoiseChartUpdate.UseVisualStyleBackColor = True
        '
        'ChartNoise
        '
        resources.ApplyResources(Me.ChartNoise, "ChartNoise")
        ChartArea4.AxisX.LabelStyle.Format = "HH:mm:ss"
        ChartArea4.AxisY.Interval = 10.0R
        ChartArea4.AxisY.IsStartedFromZero = False
        ChartArea4.AxisY.MajorGrid.Interval = 10.0R
        ChartArea4.AxisY.MajorGrid.IntervalType = System.Windows.Forms.DataVisualization.Charting.DateTimeIntervalType.Auto
        ChartArea4.AxisY.MajorTickMark.Interval = 10.0R
        ChartArea4.AxisY.Maximum = 100.0R
        ChartArea4.AxisY.Minimum = 0.0R
        ChartArea4.AxisY.MinorGrid.Enabled = True
        ChartArea4.AxisY.MinorGrid.Interval = 5.0R
        ChartArea4.AxisY.MinorGrid.LineColor = System.Drawing.Color.Silver
        ChartArea4.AxisY.MinorTickMark.Interval = 5.0R
        ChartArea4.Name = "ChartArea1"
        ChartArea4.Position.Auto = False
        ChartArea4.Position.Height = 100.0!
        ChartArea4.Position.Width = 80.0!
        Me.ChartNoise.ChartAreas.Add(ChartArea4)
        Legend2.Name = "Legend1"
        Me.ChartNoise.Legends.Add(Legend2)
        Me.ChartNoise.Name = "ChartNoise"
        Series25.ChartArea = "ChartArea1"
        Series25.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line
        Series25.Legend = "Legend1"
        Series25.Name = "SeriesMin"
        Series25.XValueType = System.Windows.Forms.DataVisualization.Charting.ChartValueType.DateTime
        Series26.ChartArea = "ChartArea1"
        Series26.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line
        Series26.Legend = "Legend1"
        Series26.Name = "SeriesAve"
        Series26.XValueType = System.Windows.Forms.DataVisualization.Charting.ChartValueType.DateTime
        Series27.ChartArea = "ChartArea1"
        Series27.ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Line
        Series27.Legend = "Legend1"
        Series27.Name = "SeriesMax"
        Series27.XValueType = System.Windows.Forms.DataVisualization.Charting.ChartValueType.DateTime
        Me.ChartNoise.Series.Add(Series25)
        Me.ChartNoise.Series.Add(Series26)
        Me.ChartNoise.Series.Add(Series27)
        '
        'TextBoxMainClock
        '
        Me.TextBoxMainClock.BackColor = System.Drawing.Color.Black
        Me.TextBoxMainClock.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        resources.ApplyResources(Me.TextBoxMainClock, "TextBoxMainClock")
        Me.TextBoxMainClock.ForeColor = System.Drawing.Color.LimeGreen
        Me.TextBoxMainClock.Name = "TextBoxMainClock"
        '
        'TimerView1
        '
        Me.TimerView1.Interval = 3000
        '
        'TimerTimeOut
        '
        Me.TimerTimeOut.Interval = 10000
        '
        'ButtonConfig
        '
        resources.ApplyResources(Me.ButtonConfig, "ButtonConfig")
        Me.ButtonConfig.Name = "ButtonConfig"
        Me.ButtonConfig.UseVisualStyleBackColor = True
        '
        'TextBoxMarquee
        '
        resources.ApplyResources(Me.TextBoxMarquee, "TextBoxMarquee")
        Me.TextBoxMarquee.BackColor = System.Drawing.Color.Black
        Me.TextBoxMarquee.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBoxMarquee.ForeColor = System.Drawing.Color.LimeGreen
        Me.TextBoxMarquee.Name = "TextBoxMarquee"
        Me.TextBoxMarquee.ReadOnly = True
        '
        'TimerMarquee
        '
        Me.TimerMarquee.Interval = 5000
        '
        'ButtonAbout
        '
        resources.ApplyResources(Me.ButtonAbout, "ButtonAbout")
        Me.ButtonAbout.Name = "ButtonAbout"
        Me.ButtonAbout.UseVisualStyleBackColor = True
        '
        'PictureBoxLogo
        '
        resources.ApplyResources(Me.PictureBoxLogo, "PictureBoxLogo")
        Me.PictureBoxLogo.Name = "PictureBoxLogo"
        Me.PictureBoxLogo.TabStop = False
        '
        'TimerPostStatus
        '
        Me.TimerPostStatus.Interval = 1800000
        '
        'TimerADMessage
        '
        Me.TimerADMessage.Interval = 300000
        '
        'TextBoxNetStatus
        '
        resources.ApplyResources(Me.TextBoxNetStatus, "TextBoxNetStatus")
        Me.TextBoxNetStatus.Name = "TextBoxNetStatus"
        Me.TextBoxNetStatus.ReadOnly = True
        '
        'FormMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Controls.Add(Me.TextBoxNetStatus)
        Me.Controls.Add(Me.PictureBoxLogo)
        Me.Controls.Add(Me.TabControlMain)
        Me.Controls.Add(Me.TextBoxMarquee)
        Me.Controls.Add(Me.TextBoxMainClock)
        Me.Controls.Add(Me.ButtonAbout)
        Me.Controls.Add(Me.ButtonConfig)
        Me.Controls.Add(Me.TextBoxNoise)
        Me.Name = "FormMain"
        Me.TabControlMain.ResumeLayout(False)
        Me.TabPageMain.ResumeLayout(False)
        Me.TabPageMain.PerformLayout()
        CType(Me.DataGridViewPass, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChartLap2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ChartLap3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStripDataGridView1.ResumeLayout(False)
        CType(Me.DataGridView3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStripDataGridView3.ResumeLayout(False)
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStripDataGridView2.ResumeLayout(False)
        Me.TabPageBLChart.ResumeLayout(False)
        CType(Me.ChartBL, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageCom.ResumeLayout(False)
        Me.TabPageCom.PerformLayout()
        Me.TabPageNoiseChart.ResumeLayout(False)
        CType(Me.ChartNoise, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SerialPortDecoder As System.IO.Ports.SerialPort
    Friend WithEvents TimerTimeNow As System.Windows.Forms.Timer
    Friend WithEvents TextBoxNoise As System.Windows.Forms.TextBox
    Friend WithEvents TimerNoise As System.Windows.Forms.Timer
    Friend WithEvents TabControlMain As System.Windows.Forms.TabControl
    Friend WithEvents TabPageCom As System.Windows.Forms.TabPage
    Friend WithEvents TextBoxLog As System.Windows.Forms.TextBox
    Friend WithEvents TabPageMain As System.Windows.Forms.TabPage
    Friend WithEvents DataGridView3 As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridView2 As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents TextBoxMainClock As System.Windows.Forms.TextBox
    Friend WithEvents ChartLap3 As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents TimerView1 As System.Windows.Forms.Timer
    Friend WithEvents ContextMenuStripDataGridView1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents RegisterNameToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TimerTimeOut As System.Windows.Forms.Timer
    Friend WithEvents ContextMenuStripDataGridView3 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItemEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ButtonConfig As System.Windows.Forms.Button
    Friend WithEvents ContextMenuStripDataGridView2 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ChartLap2 As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents TabPageBLChart As System.Windows.Forms.TabPage
    Friend WithEvents ButtonBLChartUpdate As System.Windows.Forms.Button
    Friend WithEvents ChartBL As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents PictureBoxLogo As System.Windows.Forms.PictureBox
    Friend WithEvents TimerMarquee As System.Windows.Forms.Timer
    Friend WithEvents TextBoxMarquee As System.Windows.Forms.TextBox
    Friend WithEvents ComboBoxBestLapChartRange As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxMainClassSelect As System.Windows.Forms.ComboBox
    Friend WithEvents DataGridViewPass As System.Windows.Forms.DataGridView
    Friend WithEvents ColumnClass As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ComboBoxBestLapClassSelect As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxBestLapDateSelect As System.Windows.Forms.ComboBox
    Friend WithEvents TabPageNoiseChart As System.Windows.Forms.TabPage
    Friend WithEvents CheckBoxToday As System.Windows.Forms.CheckBox
    Friend WithEvents ChartNoise As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents ComboBoxNoiseDateSelect As System.Windows.Forms.ComboBox
    Friend WithEvents ButtonNoiseChartUpdate As System.Windows.Forms.Button
    Friend WithEvents ButtonAbout As System.Windows.Forms.Button
    Friend WithEvents LabelDriverCount As System.Windows.Forms.Label
    Friend WithEvents TimerPostStatus As System.Windows.Forms.Timer
    Friend WithEvents TimerADMessage As System.Windows.Forms.Timer
    Friend WithEvents TextBoxNetStatus As System.Windows.Forms.TextBox

End Class
End Namespace
