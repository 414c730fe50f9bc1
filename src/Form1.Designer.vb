<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.dte_ModelDate = New System.Windows.Forms.DateTimePicker
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.bn_ShowRunLog = New System.Windows.Forms.Button
        Me.tb_ModelTime = New System.Windows.Forms.MaskedTextBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.tb_DestsRead = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.tb_OriginsRead = New System.Windows.Forms.TextBox
        Me.bn_CalcDests = New System.Windows.Forms.Button
        Me.bn_ShowOriginsImmobilePop = New System.Windows.Forms.Button
        Me.bn_ShowDestsOnSite = New System.Windows.Forms.Button
        Me.bn_ShowDestInTravel = New System.Windows.Forms.Button
        Me.bn_ShowDests = New System.Windows.Forms.Button
        Me.bn_ShowOriginsSpread = New System.Windows.Forms.Button
        Me.bn_ShowBackground = New System.Windows.Forms.Button
        Me.cmbo_BkGrndFileName = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.bn_LocateDirectory = New System.Windows.Forms.Button
        Me.cmbo_PopBand = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.bn_SaveSessionParas = New System.Windows.Forms.Button
        Me.tb_DataDirectory = New System.Windows.Forms.TextBox
        Me.tb_AnalysisArea = New System.Windows.Forms.TextBox
        Me.bn_ReadData = New System.Windows.Forms.Button
        Me.pb = New System.Windows.Forms.PictureBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.bn_NightTimeOriginPop = New System.Windows.Forms.Button
        Me.bn_ShowAll = New System.Windows.Forms.Button
        Me.bn_ShowBoth = New System.Windows.Forms.Button
        Me.clb_TimeSeriesFileName = New System.Windows.Forms.CheckedListBox
        Me.clb_OriginFileName = New System.Windows.Forms.CheckedListBox
        Me.clb_DestFileName = New System.Windows.Forms.CheckedListBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.cmbo_CorrespOriginPopBand = New System.Windows.Forms.ComboBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.tb_RunName = New System.Windows.Forms.TextBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Label17 = New System.Windows.Forms.Label
        Me.tb_buffer = New System.Windows.Forms.TextBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.bn_ReadAndDisplayBackground = New System.Windows.Forms.Button
        Me.tb_BackgroundArea = New System.Windows.Forms.TextBox
        Me.cmbo_ShowValidationLog = New System.Windows.Forms.ComboBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.bn_ValidateSingleFile = New System.Windows.Forms.Button
        Me.cmbo_DataSessionName = New System.Windows.Forms.ComboBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.bn_Checksum = New System.Windows.Forms.Button
        Me.tb_RunDetails = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.gb_DisplayResults = New System.Windows.Forms.GroupBox
        Me.Label19 = New System.Windows.Forms.Label
        Me.cmbo_ResultsAvailable = New System.Windows.Forms.ComboBox
        Me.Label18 = New System.Windows.Forms.Label
        Me.tb_intensity = New System.Windows.Forms.TextBox
        Me.bn_ShowAllPop = New System.Windows.Forms.Button
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.Label16 = New System.Windows.Forms.Label
        Me.cmbo_ShowDataLog = New System.Windows.Forms.ComboBox
        Me.ProgressBar1 = New STSurfaceBuilderApp.ProgressBarWithText
        CType(Me.pb, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.gb_DisplayResults.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'dte_ModelDate
        '
        Me.dte_ModelDate.CustomFormat = "dd/MM/yyyy "
        Me.dte_ModelDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dte_ModelDate.Location = New System.Drawing.Point(78, 111)
        Me.dte_ModelDate.Name = "dte_ModelDate"
        Me.dte_ModelDate.Size = New System.Drawing.Size(115, 20)
        Me.dte_ModelDate.TabIndex = 39
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(2, 279)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(76, 13)
        Me.Label4.TabIndex = 42
        Me.Label4.Text = "Select dest file"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(3, 391)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(81, 13)
        Me.Label5.TabIndex = 45
        Me.Label5.Text = "Select origin file"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(14, 115)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(62, 13)
        Me.Label6.TabIndex = 48
        Me.Label6.Text = "Model Date"
        '
        'bn_ShowRunLog
        '
        Me.bn_ShowRunLog.Location = New System.Drawing.Point(17, 236)
        Me.bn_ShowRunLog.Name = "bn_ShowRunLog"
        Me.bn_ShowRunLog.Size = New System.Drawing.Size(114, 23)
        Me.bn_ShowRunLog.TabIndex = 59
        Me.bn_ShowRunLog.Text = "Show run log"
        Me.bn_ShowRunLog.UseVisualStyleBackColor = True
        '
        'tb_ModelTime
        '
        Me.tb_ModelTime.Location = New System.Drawing.Point(78, 136)
        Me.tb_ModelTime.Mask = "99:99"
        Me.tb_ModelTime.Name = "tb_ModelTime"
        Me.tb_ModelTime.Size = New System.Drawing.Size(115, 20)
        Me.tb_ModelTime.TabIndex = 53
        Me.tb_ModelTime.Text = "1200"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(14, 140)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(58, 13)
        Me.Label14.TabIndex = 56
        Me.Label14.Text = "Model time"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(4, 104)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(58, 13)
        Me.Label8.TabIndex = 52
        Me.Label8.Text = "Dests read"
        '
        'tb_DestsRead
        '
        Me.tb_DestsRead.Enabled = False
        Me.tb_DestsRead.Location = New System.Drawing.Point(82, 105)
        Me.tb_DestsRead.Name = "tb_DestsRead"
        Me.tb_DestsRead.Size = New System.Drawing.Size(102, 20)
        Me.tb_DestsRead.TabIndex = 10
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(4, 129)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(63, 13)
        Me.Label7.TabIndex = 50
        Me.Label7.Text = "Origins read"
        '
        'tb_OriginsRead
        '
        Me.tb_OriginsRead.Enabled = False
        Me.tb_OriginsRead.Location = New System.Drawing.Point(82, 129)
        Me.tb_OriginsRead.Name = "tb_OriginsRead"
        Me.tb_OriginsRead.Size = New System.Drawing.Size(102, 20)
        Me.tb_OriginsRead.TabIndex = 11
        '
        'bn_CalcDests
        '
        Me.bn_CalcDests.Location = New System.Drawing.Point(16, 207)
        Me.bn_CalcDests.Name = "bn_CalcDests"
        Me.bn_CalcDests.Size = New System.Drawing.Size(114, 23)
        Me.bn_CalcDests.TabIndex = 57
        Me.bn_CalcDests.Text = "Run"
        Me.bn_CalcDests.UseVisualStyleBackColor = True
        '
        'bn_ShowOriginsImmobilePop
        '
        Me.bn_ShowOriginsImmobilePop.Location = New System.Drawing.Point(27, 230)
        Me.bn_ShowOriginsImmobilePop.Name = "bn_ShowOriginsImmobilePop"
        Me.bn_ShowOriginsImmobilePop.Size = New System.Drawing.Size(202, 23)
        Me.bn_ShowOriginsImmobilePop.TabIndex = 58
        Me.bn_ShowOriginsImmobilePop.Text = "Show Origins Immobile Pop"
        Me.bn_ShowOriginsImmobilePop.UseVisualStyleBackColor = True
        '
        'bn_ShowDestsOnSite
        '
        Me.bn_ShowDestsOnSite.Location = New System.Drawing.Point(27, 176)
        Me.bn_ShowDestsOnSite.Name = "bn_ShowDestsOnSite"
        Me.bn_ShowDestsOnSite.Size = New System.Drawing.Size(202, 23)
        Me.bn_ShowDestsOnSite.TabIndex = 61
        Me.bn_ShowDestsOnSite.Text = "Show Dests OnSite spread"
        Me.bn_ShowDestsOnSite.UseVisualStyleBackColor = True
        '
        'bn_ShowDestInTravel
        '
        Me.bn_ShowDestInTravel.Location = New System.Drawing.Point(27, 151)
        Me.bn_ShowDestInTravel.Name = "bn_ShowDestInTravel"
        Me.bn_ShowDestInTravel.Size = New System.Drawing.Size(202, 23)
        Me.bn_ShowDestInTravel.TabIndex = 62
        Me.bn_ShowDestInTravel.Text = "Show Dests InTravel"
        Me.bn_ShowDestInTravel.UseVisualStyleBackColor = True
        '
        'bn_ShowDests
        '
        Me.bn_ShowDests.Location = New System.Drawing.Point(27, 126)
        Me.bn_ShowDests.Name = "bn_ShowDests"
        Me.bn_ShowDests.Size = New System.Drawing.Size(202, 23)
        Me.bn_ShowDests.TabIndex = 63
        Me.bn_ShowDests.Text = "Show Dests"
        Me.bn_ShowDests.UseVisualStyleBackColor = True
        '
        'bn_ShowOriginsSpread
        '
        Me.bn_ShowOriginsSpread.Location = New System.Drawing.Point(27, 255)
        Me.bn_ShowOriginsSpread.Name = "bn_ShowOriginsSpread"
        Me.bn_ShowOriginsSpread.Size = New System.Drawing.Size(202, 23)
        Me.bn_ShowOriginsSpread.TabIndex = 64
        Me.bn_ShowOriginsSpread.Text = "Show Origins OnSite spread"
        Me.bn_ShowOriginsSpread.UseVisualStyleBackColor = True
        '
        'bn_ShowBackground
        '
        Me.bn_ShowBackground.Location = New System.Drawing.Point(27, 97)
        Me.bn_ShowBackground.Name = "bn_ShowBackground"
        Me.bn_ShowBackground.Size = New System.Drawing.Size(202, 23)
        Me.bn_ShowBackground.TabIndex = 67
        Me.bn_ShowBackground.Text = "Show Background"
        Me.bn_ShowBackground.UseVisualStyleBackColor = True
        '
        'cmbo_BkGrndFileName
        '
        Me.cmbo_BkGrndFileName.FormattingEnabled = True
        Me.cmbo_BkGrndFileName.Location = New System.Drawing.Point(103, 41)
        Me.cmbo_BkGrndFileName.Name = "cmbo_BkGrndFileName"
        Me.cmbo_BkGrndFileName.Size = New System.Drawing.Size(147, 21)
        Me.cmbo_BkGrndFileName.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 44)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(89, 13)
        Me.Label1.TabIndex = 68
        Me.Label1.Text = "Select bkgrnd file"
        '
        'bn_LocateDirectory
        '
        Me.bn_LocateDirectory.Location = New System.Drawing.Point(6, 15)
        Me.bn_LocateDirectory.Name = "bn_LocateDirectory"
        Me.bn_LocateDirectory.Size = New System.Drawing.Size(92, 23)
        Me.bn_LocateDirectory.TabIndex = 1
        Me.bn_LocateDirectory.Text = "Locate directory"
        Me.bn_LocateDirectory.UseVisualStyleBackColor = True
        '
        'cmbo_PopBand
        '
        Me.cmbo_PopBand.FormattingEnabled = True
        Me.cmbo_PopBand.Location = New System.Drawing.Point(18, 41)
        Me.cmbo_PopBand.Name = "cmbo_PopBand"
        Me.cmbo_PopBand.Size = New System.Drawing.Size(177, 21)
        Me.cmbo_PopBand.TabIndex = 72
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 22)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(114, 13)
        Me.Label3.TabIndex = 71
        Me.Label3.Text = "Choose dest pop band"
        '
        'bn_SaveSessionParas
        '
        Me.bn_SaveSessionParas.Location = New System.Drawing.Point(157, 94)
        Me.bn_SaveSessionParas.Name = "bn_SaveSessionParas"
        Me.bn_SaveSessionParas.Size = New System.Drawing.Size(106, 23)
        Me.bn_SaveSessionParas.TabIndex = 73
        Me.bn_SaveSessionParas.Text = "Save data session"
        Me.bn_SaveSessionParas.UseVisualStyleBackColor = True
        Me.bn_SaveSessionParas.Visible = False
        '
        'tb_DataDirectory
        '
        Me.tb_DataDirectory.Location = New System.Drawing.Point(104, 15)
        Me.tb_DataDirectory.Name = "tb_DataDirectory"
        Me.tb_DataDirectory.Size = New System.Drawing.Size(147, 20)
        Me.tb_DataDirectory.TabIndex = 2
        '
        'tb_AnalysisArea
        '
        Me.tb_AnalysisArea.Location = New System.Drawing.Point(6, 119)
        Me.tb_AnalysisArea.Name = "tb_AnalysisArea"
        Me.tb_AnalysisArea.Size = New System.Drawing.Size(194, 20)
        Me.tb_AnalysisArea.TabIndex = 5
        '
        'bn_ReadData
        '
        Me.bn_ReadData.Location = New System.Drawing.Point(3, 58)
        Me.bn_ReadData.Name = "bn_ReadData"
        Me.bn_ReadData.Size = New System.Drawing.Size(75, 23)
        Me.bn_ReadData.TabIndex = 76
        Me.bn_ReadData.Text = "Read data"
        Me.bn_ReadData.UseVisualStyleBackColor = True
        '
        'pb
        '
        Me.pb.Location = New System.Drawing.Point(0, 0)
        Me.pb.Name = "pb"
        Me.pb.Size = New System.Drawing.Size(32, 36)
        Me.pb.TabIndex = 77
        Me.pb.TabStop = False
        '
        'bn_NightTimeOriginPop
        '
        Me.bn_NightTimeOriginPop.Location = New System.Drawing.Point(27, 205)
        Me.bn_NightTimeOriginPop.Name = "bn_NightTimeOriginPop"
        Me.bn_NightTimeOriginPop.Size = New System.Drawing.Size(202, 23)
        Me.bn_NightTimeOriginPop.TabIndex = 78
        Me.bn_NightTimeOriginPop.Text = "Show Night time OriginPop"
        Me.bn_NightTimeOriginPop.UseVisualStyleBackColor = True
        '
        'bn_ShowAll
        '
        Me.bn_ShowAll.Location = New System.Drawing.Point(174, 242)
        Me.bn_ShowAll.Name = "bn_ShowAll"
        Me.bn_ShowAll.Size = New System.Drawing.Size(69, 23)
        Me.bn_ShowAll.TabIndex = 79
        Me.bn_ShowAll.Text = "Show all"
        Me.bn_ShowAll.UseVisualStyleBackColor = True
        Me.bn_ShowAll.Visible = False
        '
        'bn_ShowBoth
        '
        Me.bn_ShowBoth.Location = New System.Drawing.Point(139, 170)
        Me.bn_ShowBoth.Name = "bn_ShowBoth"
        Me.bn_ShowBoth.Size = New System.Drawing.Size(69, 23)
        Me.bn_ShowBoth.TabIndex = 80
        Me.bn_ShowBoth.Text = "Show both"
        Me.bn_ShowBoth.UseVisualStyleBackColor = True
        Me.bn_ShowBoth.Visible = False
        '
        'clb_TimeSeriesFileName
        '
        Me.clb_TimeSeriesFileName.CheckOnClick = True
        Me.clb_TimeSeriesFileName.FormattingEnabled = True
        Me.clb_TimeSeriesFileName.Location = New System.Drawing.Point(4, 185)
        Me.clb_TimeSeriesFileName.Name = "clb_TimeSeriesFileName"
        Me.clb_TimeSeriesFileName.Size = New System.Drawing.Size(245, 94)
        Me.clb_TimeSeriesFileName.Sorted = True
        Me.clb_TimeSeriesFileName.TabIndex = 6
        '
        'clb_OriginFileName
        '
        Me.clb_OriginFileName.CheckOnClick = True
        Me.clb_OriginFileName.FormattingEnabled = True
        Me.clb_OriginFileName.Location = New System.Drawing.Point(5, 407)
        Me.clb_OriginFileName.Name = "clb_OriginFileName"
        Me.clb_OriginFileName.Size = New System.Drawing.Size(245, 94)
        Me.clb_OriginFileName.Sorted = True
        Me.clb_OriginFileName.TabIndex = 8
        '
        'clb_DestFileName
        '
        Me.clb_DestFileName.CheckOnClick = True
        Me.clb_DestFileName.FormattingEnabled = True
        Me.clb_DestFileName.Location = New System.Drawing.Point(5, 295)
        Me.clb_DestFileName.Name = "clb_DestFileName"
        Me.clb_DestFileName.Size = New System.Drawing.Size(245, 94)
        Me.clb_DestFileName.Sorted = True
        Me.clb_DestFileName.TabIndex = 7
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(228, 187)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(63, 17)
        Me.CheckBox1.TabIndex = 84
        Me.CheckBox1.Text = "IntIfCkd"
        Me.CheckBox1.UseVisualStyleBackColor = True
        Me.CheckBox1.Visible = False
        '
        'cmbo_CorrespOriginPopBand
        '
        Me.cmbo_CorrespOriginPopBand.FormattingEnabled = True
        Me.cmbo_CorrespOriginPopBand.Location = New System.Drawing.Point(18, 84)
        Me.cmbo_CorrespOriginPopBand.Name = "cmbo_CorrespOriginPopBand"
        Me.cmbo_CorrespOriginPopBand.Size = New System.Drawing.Size(177, 21)
        Me.cmbo_CorrespOriginPopBand.TabIndex = 73
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(15, 65)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(108, 13)
        Me.Label10.TabIndex = 85
        Me.Label10.Text = "Origin pop band used"
        '
        'tb_RunName
        '
        Me.tb_RunName.Enabled = False
        Me.tb_RunName.Location = New System.Drawing.Point(19, 176)
        Me.tb_RunName.Name = "tb_RunName"
        Me.tb_RunName.Size = New System.Drawing.Size(210, 20)
        Me.tb_RunName.TabIndex = 89
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label17)
        Me.GroupBox2.Controls.Add(Me.tb_buffer)
        Me.GroupBox2.Controls.Add(Me.Label15)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.bn_ReadAndDisplayBackground)
        Me.GroupBox2.Controls.Add(Me.tb_BackgroundArea)
        Me.GroupBox2.Controls.Add(Me.clb_DestFileName)
        Me.GroupBox2.Controls.Add(Me.clb_OriginFileName)
        Me.GroupBox2.Controls.Add(Me.clb_TimeSeriesFileName)
        Me.GroupBox2.Controls.Add(Me.tb_AnalysisArea)
        Me.GroupBox2.Controls.Add(Me.tb_DataDirectory)
        Me.GroupBox2.Controls.Add(Me.bn_LocateDirectory)
        Me.GroupBox2.Controls.Add(Me.cmbo_BkGrndFileName)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Location = New System.Drawing.Point(752, 8)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(256, 509)
        Me.GroupBox2.TabIndex = 92
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Data selection"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(200, 100)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(35, 13)
        Me.Label17.TabIndex = 104
        Me.Label17.Text = "Buffer"
        '
        'tb_buffer
        '
        Me.tb_buffer.Location = New System.Drawing.Point(203, 119)
        Me.tb_buffer.Name = "tb_buffer"
        Me.tb_buffer.Size = New System.Drawing.Size(44, 20)
        Me.tb_buffer.TabIndex = 103
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(7, 100)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(69, 13)
        Me.Label15.TabIndex = 102
        Me.Label15.Text = "Analysis area"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 169)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(105, 13)
        Me.Label9.TabIndex = 101
        Me.Label9.Text = "Select time series file"
        '
        'bn_ReadAndDisplayBackground
        '
        Me.bn_ReadAndDisplayBackground.Location = New System.Drawing.Point(5, 145)
        Me.bn_ReadAndDisplayBackground.Name = "bn_ReadAndDisplayBackground"
        Me.bn_ReadAndDisplayBackground.Size = New System.Drawing.Size(244, 23)
        Me.bn_ReadAndDisplayBackground.TabIndex = 97
        Me.bn_ReadAndDisplayBackground.Text = "Read and display background"
        Me.bn_ReadAndDisplayBackground.UseVisualStyleBackColor = True
        '
        'tb_BackgroundArea
        '
        Me.tb_BackgroundArea.Enabled = False
        Me.tb_BackgroundArea.Location = New System.Drawing.Point(6, 68)
        Me.tb_BackgroundArea.Name = "tb_BackgroundArea"
        Me.tb_BackgroundArea.Size = New System.Drawing.Size(245, 20)
        Me.tb_BackgroundArea.TabIndex = 4
        '
        'cmbo_ShowValidationLog
        '
        Me.cmbo_ShowValidationLog.FormattingEnabled = True
        Me.cmbo_ShowValidationLog.Location = New System.Drawing.Point(112, 44)
        Me.cmbo_ShowValidationLog.Name = "cmbo_ShowValidationLog"
        Me.cmbo_ShowValidationLog.Size = New System.Drawing.Size(133, 21)
        Me.cmbo_ShowValidationLog.TabIndex = 103
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(7, 47)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(99, 13)
        Me.Label13.TabIndex = 104
        Me.Label13.Text = "Show validation log"
        '
        'bn_ValidateSingleFile
        '
        Me.bn_ValidateSingleFile.Location = New System.Drawing.Point(7, 15)
        Me.bn_ValidateSingleFile.Name = "bn_ValidateSingleFile"
        Me.bn_ValidateSingleFile.Size = New System.Drawing.Size(201, 23)
        Me.bn_ValidateSingleFile.TabIndex = 102
        Me.bn_ValidateSingleFile.Text = "Validate single file"
        Me.bn_ValidateSingleFile.UseVisualStyleBackColor = True
        '
        'cmbo_DataSessionName
        '
        Me.cmbo_DataSessionName.FormattingEnabled = True
        Me.cmbo_DataSessionName.Location = New System.Drawing.Point(4, 31)
        Me.cmbo_DataSessionName.Name = "cmbo_DataSessionName"
        Me.cmbo_DataSessionName.Size = New System.Drawing.Size(237, 21)
        Me.cmbo_DataSessionName.TabIndex = 9
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(4, 15)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(97, 13)
        Me.Label12.TabIndex = 91
        Me.Label12.Text = "Data session name"
        '
        'bn_Checksum
        '
        Me.bn_Checksum.Enabled = False
        Me.bn_Checksum.Location = New System.Drawing.Point(153, 274)
        Me.bn_Checksum.Name = "bn_Checksum"
        Me.bn_Checksum.Size = New System.Drawing.Size(76, 23)
        Me.bn_Checksum.TabIndex = 54
        Me.bn_Checksum.Text = "Checksum"
        Me.bn_Checksum.UseVisualStyleBackColor = True
        Me.bn_Checksum.Visible = False
        '
        'tb_RunDetails
        '
        Me.tb_RunDetails.Location = New System.Drawing.Point(16, 295)
        Me.tb_RunDetails.Multiline = True
        Me.tb_RunDetails.Name = "tb_RunDetails"
        Me.tb_RunDetails.Size = New System.Drawing.Size(177, 53)
        Me.tb_RunDetails.TabIndex = 57
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 275)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.TabIndex = 58
        Me.Label2.Text = "Run details"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label11)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.tb_RunName)
        Me.GroupBox1.Controls.Add(Me.bn_ShowRunLog)
        Me.GroupBox1.Controls.Add(Me.tb_RunDetails)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.bn_Checksum)
        Me.GroupBox1.Controls.Add(Me.tb_ModelTime)
        Me.GroupBox1.Controls.Add(Me.dte_ModelDate)
        Me.GroupBox1.Controls.Add(Me.Label14)
        Me.GroupBox1.Controls.Add(Me.cmbo_CorrespOriginPopBand)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Controls.Add(Me.cmbo_PopBand)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.bn_CalcDests)
        Me.GroupBox1.Location = New System.Drawing.Point(1023, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(249, 363)
        Me.GroupBox1.TabIndex = 93
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Run parameters"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(15, 160)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(56, 13)
        Me.Label11.TabIndex = 90
        Me.Label11.Text = "Run name"
        '
        'gb_DisplayResults
        '
        Me.gb_DisplayResults.Controls.Add(Me.Label19)
        Me.gb_DisplayResults.Controls.Add(Me.cmbo_ResultsAvailable)
        Me.gb_DisplayResults.Controls.Add(Me.Label18)
        Me.gb_DisplayResults.Controls.Add(Me.tb_intensity)
        Me.gb_DisplayResults.Controls.Add(Me.bn_ShowAllPop)
        Me.gb_DisplayResults.Controls.Add(Me.bn_ShowBoth)
        Me.gb_DisplayResults.Controls.Add(Me.bn_ShowAll)
        Me.gb_DisplayResults.Controls.Add(Me.bn_NightTimeOriginPop)
        Me.gb_DisplayResults.Controls.Add(Me.bn_ShowBackground)
        Me.gb_DisplayResults.Controls.Add(Me.bn_ShowOriginsSpread)
        Me.gb_DisplayResults.Controls.Add(Me.bn_ShowDests)
        Me.gb_DisplayResults.Controls.Add(Me.bn_ShowDestInTravel)
        Me.gb_DisplayResults.Controls.Add(Me.bn_ShowDestsOnSite)
        Me.gb_DisplayResults.Controls.Add(Me.bn_ShowOriginsImmobilePop)
        Me.gb_DisplayResults.Location = New System.Drawing.Point(1023, 390)
        Me.gb_DisplayResults.Name = "gb_DisplayResults"
        Me.gb_DisplayResults.Size = New System.Drawing.Size(249, 319)
        Me.gb_DisplayResults.TabIndex = 94
        Me.gb_DisplayResults.TabStop = False
        Me.gb_DisplayResults.Text = "Display results from file"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(26, 54)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(108, 13)
        Me.Label19.TabIndex = 107
        Me.Label19.Text = "Results files available"
        '
        'cmbo_ResultsAvailable
        '
        Me.cmbo_ResultsAvailable.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbo_ResultsAvailable.FormattingEnabled = True
        Me.cmbo_ResultsAvailable.Location = New System.Drawing.Point(27, 70)
        Me.cmbo_ResultsAvailable.Name = "cmbo_ResultsAvailable"
        Me.cmbo_ResultsAvailable.Size = New System.Drawing.Size(202, 21)
        Me.cmbo_ResultsAvailable.TabIndex = 106
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(24, 22)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(46, 13)
        Me.Label18.TabIndex = 105
        Me.Label18.Text = "Intensity"
        '
        'tb_intensity
        '
        Me.tb_intensity.Location = New System.Drawing.Point(78, 19)
        Me.tb_intensity.Name = "tb_intensity"
        Me.tb_intensity.Size = New System.Drawing.Size(44, 20)
        Me.tb_intensity.TabIndex = 105
        '
        'bn_ShowAllPop
        '
        Me.bn_ShowAllPop.Location = New System.Drawing.Point(27, 284)
        Me.bn_ShowAllPop.Name = "bn_ShowAllPop"
        Me.bn_ShowAllPop.Size = New System.Drawing.Size(202, 23)
        Me.bn_ShowAllPop.TabIndex = 81
        Me.bn_ShowAllPop.Text = "Show all Pop"
        Me.bn_ShowAllPop.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.bn_ValidateSingleFile)
        Me.GroupBox3.Controls.Add(Me.Label13)
        Me.GroupBox3.Controls.Add(Me.cmbo_ShowValidationLog)
        Me.GroupBox3.Location = New System.Drawing.Point(754, 522)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(254, 80)
        Me.GroupBox3.TabIndex = 105
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Validation"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label16)
        Me.GroupBox4.Controls.Add(Me.cmbo_DataSessionName)
        Me.GroupBox4.Controls.Add(Me.cmbo_ShowDataLog)
        Me.GroupBox4.Controls.Add(Me.Label7)
        Me.GroupBox4.Controls.Add(Me.tb_DestsRead)
        Me.GroupBox4.Controls.Add(Me.tb_OriginsRead)
        Me.GroupBox4.Controls.Add(Me.Label8)
        Me.GroupBox4.Controls.Add(Me.bn_ReadData)
        Me.GroupBox4.Controls.Add(Me.Label12)
        Me.GroupBox4.Controls.Add(Me.bn_SaveSessionParas)
        Me.GroupBox4.Location = New System.Drawing.Point(754, 608)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(254, 154)
        Me.GroupBox4.TabIndex = 106
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Read data"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(3, 83)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(75, 13)
        Me.Label16.TabIndex = 108
        Me.Label16.Text = "Show data log"
        '
        'cmbo_ShowDataLog
        '
        Me.cmbo_ShowDataLog.FormattingEnabled = True
        Me.cmbo_ShowDataLog.Location = New System.Drawing.Point(84, 80)
        Me.cmbo_ShowDataLog.Name = "cmbo_ShowDataLog"
        Me.cmbo_ShowDataLog.Size = New System.Drawing.Size(157, 21)
        Me.cmbo_ShowDataLog.TabIndex = 107
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(99, 225)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(539, 23)
        Me.ProgressBar1.TabIndex = 87
        Me.ProgressBar1.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(1284, 766)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.gb_DisplayResults)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.pb)
        Me.Name = "Form1"
        Me.Text = "24/7"
        CType(Me.pb, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.gb_DisplayResults.ResumeLayout(False)
        Me.gb_DisplayResults.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dte_ModelDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents tb_DestsRead As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents tb_OriginsRead As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents tb_ModelTime As System.Windows.Forms.MaskedTextBox
    Friend WithEvents bn_CalcDests As System.Windows.Forms.Button
    Friend WithEvents bn_ShowOriginsImmobilePop As System.Windows.Forms.Button
    Friend WithEvents bn_ShowDestsOnSite As System.Windows.Forms.Button
    Friend WithEvents bn_ShowDestInTravel As System.Windows.Forms.Button
    Friend WithEvents bn_ShowDests As System.Windows.Forms.Button
    Friend WithEvents bn_ShowOriginsSpread As System.Windows.Forms.Button
    Friend WithEvents bn_ShowBackground As System.Windows.Forms.Button
    Friend WithEvents cmbo_BkGrndFileName As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bn_LocateDirectory As System.Windows.Forms.Button
    Friend WithEvents cmbo_PopBand As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents bn_SaveSessionParas As System.Windows.Forms.Button
    Friend WithEvents tb_DataDirectory As System.Windows.Forms.TextBox
    Friend WithEvents tb_AnalysisArea As System.Windows.Forms.TextBox
    Friend WithEvents bn_ReadData As System.Windows.Forms.Button
    Friend WithEvents pb As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents bn_NightTimeOriginPop As System.Windows.Forms.Button
    Friend WithEvents bn_ShowRunLog As System.Windows.Forms.Button
    Friend WithEvents bn_ShowAll As System.Windows.Forms.Button
    Friend WithEvents bn_ShowBoth As System.Windows.Forms.Button
    Friend WithEvents clb_TimeSeriesFileName As System.Windows.Forms.CheckedListBox
    Friend WithEvents clb_OriginFileName As System.Windows.Forms.CheckedListBox
    Friend WithEvents clb_DestFileName As System.Windows.Forms.CheckedListBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents cmbo_CorrespOriginPopBand As System.Windows.Forms.ComboBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As STSurfaceBuilderApp.ProgressBarWithText
    Friend WithEvents tb_RunName As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents bn_Checksum As System.Windows.Forms.Button
    Friend WithEvents tb_RunDetails As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents gb_DisplayResults As System.Windows.Forms.GroupBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents cmbo_DataSessionName As System.Windows.Forms.ComboBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents tb_BackgroundArea As System.Windows.Forms.TextBox
    Friend WithEvents bn_ReadAndDisplayBackground As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents bn_ValidateSingleFile As System.Windows.Forms.Button
    Friend WithEvents cmbo_ShowValidationLog As System.Windows.Forms.ComboBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents cmbo_ShowDataLog As System.Windows.Forms.ComboBox
    Friend WithEvents tb_buffer As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents bn_ShowAllPop As System.Windows.Forms.Button
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents tb_intensity As System.Windows.Forms.TextBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents cmbo_ResultsAvailable As System.Windows.Forms.ComboBox

End Class
