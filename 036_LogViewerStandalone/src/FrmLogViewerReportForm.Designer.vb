<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLogViewerReportForm
    Inherits DevComponents.DotNetBar.Office2007Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmLogViewerReportForm))
        Me.Label1 = New DevComponents.DotNetBar.LabelX()
        Me.label_report1_2 = New DevComponents.DotNetBar.LabelX()
        Me.Label5 = New DevComponents.DotNetBar.LabelX()
        Me.Button_report = New DevComponents.DotNetBar.ButtonX()
        Me.ComboBox_report1 = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboItem1 = New DevComponents.Editors.ComboItem()
        Me.lblTypeOfReport = New DevComponents.DotNetBar.LabelX()
        Me.Label3 = New DevComponents.DotNetBar.LabelX()
        Me.label_report1_1 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.tvResults = New DevComponents.AdvTree.AdvTree()
        Me.ColumnHeader1 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader2 = New DevComponents.AdvTree.ColumnHeader()
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle()
        Me.txtTerm1 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtTerm2 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.RadioButton_last3days = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.RadioButton_lastWeek = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.RadioButton_lastMonth = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.RadioButton_allDates = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.panelChart = New System.Windows.Forms.Panel()
        Me.dtExactDate = New DevComponents.Editors.DateTimeAdv.DateTimeInput()
        Me.RadioButton_ParticularDate = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.btnExport = New DevComponents.DotNetBar.ButtonX()
        Me.txtEndTime = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtStartTime = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.HeaderPanel = New DevComponents.DotNetBar.PanelEx()
        Me.lblDescription = New DevComponents.DotNetBar.LabelX()
        Me.PICDescription = New System.Windows.Forms.PictureBox()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        CType(Me.tvResults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelEx1.SuspendLayout()
        CType(Me.dtExactDate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.HeaderPanel.SuspendLayout()
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label1.Location = New System.Drawing.Point(21, 139)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(70, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Report Period"
        '
        'label_report1_2
        '
        Me.label_report1_2.AutoSize = True
        Me.label_report1_2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.label_report1_2.Location = New System.Drawing.Point(382, 82)
        Me.label_report1_2.Name = "label_report1_2"
        Me.label_report1_2.Size = New System.Drawing.Size(50, 15)
        Me.label_report1_2.TabIndex = 9
        Me.label_report1_2.Text = "PC Name"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label5.Location = New System.Drawing.Point(21, 217)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(139, 15)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Between the following times"
        '
        'Button_report
        '
        Me.Button_report.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.Button_report.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_report.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.Button_report.Location = New System.Drawing.Point(712, 555)
        Me.Button_report.Name = "Button_report"
        Me.Button_report.Size = New System.Drawing.Size(90, 25)
        Me.Button_report.TabIndex = 20
        Me.Button_report.Text = "Report"
        '
        'ComboBox_report1
        '
        Me.ComboBox_report1.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.ComboBox_report1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_report1.FormattingEnabled = True
        Me.ComboBox_report1.Items.AddRange(New Object() {"No report", "Most Visited Websites", "Most Used Software", "Most Used PCs", "Most Frequent User Logons", "Longest Time Used (Window)", Me.ComboItem1})
        Me.ComboBox_report1.Location = New System.Drawing.Point(36, 103)
        Me.ComboBox_report1.Name = "ComboBox_report1"
        Me.ComboBox_report1.Size = New System.Drawing.Size(202, 21)
        Me.ComboBox_report1.TabIndex = 27
        '
        'ComboItem1
        '
        Me.ComboItem1.Text = "Most Common Window Caption"
        '
        'lblTypeOfReport
        '
        Me.lblTypeOfReport.AutoSize = True
        Me.lblTypeOfReport.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblTypeOfReport.Location = New System.Drawing.Point(21, 82)
        Me.lblTypeOfReport.Name = "lblTypeOfReport"
        Me.lblTypeOfReport.Size = New System.Drawing.Size(75, 15)
        Me.lblTypeOfReport.TabIndex = 28
        Me.lblTypeOfReport.Text = "Type of Report"
        '
        'Label3
        '
        Me.Label3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label3.Location = New System.Drawing.Point(514, 104)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(258, 34)
        Me.Label3.TabIndex = 33
        Me.Label3.Text = "(leave blank to search all computer and/or user logs)"
        Me.Label3.TextLineAlignment = System.Drawing.StringAlignment.Near
        Me.Label3.WordWrap = True
        '
        'label_report1_1
        '
        Me.label_report1_1.AutoSize = True
        Me.label_report1_1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.label_report1_1.Location = New System.Drawing.Point(244, 82)
        Me.label_report1_1.Name = "label_report1_1"
        Me.label_report1_1.Size = New System.Drawing.Size(56, 15)
        Me.label_report1_1.TabIndex = 31
        Me.label_report1_1.Text = "User name"
        '
        'LabelX1
        '
        Me.LabelX1.AutoSize = True
        Me.LabelX1.BackColor = System.Drawing.Color.Transparent
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(193, 242)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(117, 15)
        Me.LabelX1.TabIndex = 47
        Me.LabelX1.Text = "(leave 00:00 for all day)"
        '
        'LabelX2
        '
        Me.LabelX2.AutoSize = True
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Location = New System.Drawing.Point(93, 242)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(21, 15)
        Me.LabelX2.TabIndex = 49
        Me.LabelX2.Text = "and"
        '
        'tvResults
        '
        Me.tvResults.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tvResults.AllowDrop = True
        Me.tvResults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvResults.BackColor = System.Drawing.SystemColors.Window
        Me.tvResults.BackgroundStyle.Class = "TreeBorderKey"
        Me.tvResults.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tvResults.Columns.Add(Me.ColumnHeader1)
        Me.tvResults.Columns.Add(Me.ColumnHeader2)
        Me.tvResults.ColumnsVisible = False
        Me.tvResults.ExpandWidth = 3
        Me.tvResults.GridColumnLines = False
        Me.tvResults.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tvResults.Location = New System.Drawing.Point(32, 282)
        Me.tvResults.Name = "tvResults"
        Me.tvResults.NodesConnector = Me.NodeConnector1
        Me.tvResults.NodeStyle = Me.ElementStyle1
        Me.tvResults.PathSeparator = ";"
        Me.tvResults.Size = New System.Drawing.Size(770, 267)
        Me.tvResults.Styles.Add(Me.ElementStyle1)
        Me.tvResults.TabIndex = 51
        Me.tvResults.Text = "AdvTree1"
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Name = "ColumnHeader1"
        Me.ColumnHeader1.Width.Absolute = 150
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Name = "ColumnHeader2"
        Me.ColumnHeader2.Width.Absolute = 150
        '
        'NodeConnector1
        '
        Me.NodeConnector1.LineColor = System.Drawing.SystemColors.ControlText
        '
        'ElementStyle1
        '
        Me.ElementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle1.Name = "ElementStyle1"
        Me.ElementStyle1.TextColor = System.Drawing.SystemColors.ControlText
        '
        'txtTerm1
        '
        '
        '
        '
        Me.txtTerm1.Border.Class = "TextBoxBorder"
        Me.txtTerm1.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtTerm1.Location = New System.Drawing.Point(256, 103)
        Me.txtTerm1.Name = "txtTerm1"
        Me.txtTerm1.Size = New System.Drawing.Size(113, 20)
        Me.txtTerm1.TabIndex = 52
        '
        'txtTerm2
        '
        '
        '
        '
        Me.txtTerm2.Border.Class = "TextBoxBorder"
        Me.txtTerm2.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtTerm2.Location = New System.Drawing.Point(395, 103)
        Me.txtTerm2.Name = "txtTerm2"
        Me.txtTerm2.Size = New System.Drawing.Size(113, 20)
        Me.txtTerm2.TabIndex = 53
        '
        'RadioButton_last3days
        '
        Me.RadioButton_last3days.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RadioButton_last3days.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.RadioButton_last3days.Location = New System.Drawing.Point(36, 185)
        Me.RadioButton_last3days.Name = "RadioButton_last3days"
        Me.RadioButton_last3days.Size = New System.Drawing.Size(105, 15)
        Me.RadioButton_last3days.TabIndex = 55
        Me.RadioButton_last3days.Text = "last 3 days"
        '
        'RadioButton_lastWeek
        '
        Me.RadioButton_lastWeek.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RadioButton_lastWeek.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.RadioButton_lastWeek.Location = New System.Drawing.Point(155, 185)
        Me.RadioButton_lastWeek.Name = "RadioButton_lastWeek"
        Me.RadioButton_lastWeek.Size = New System.Drawing.Size(105, 15)
        Me.RadioButton_lastWeek.TabIndex = 56
        Me.RadioButton_lastWeek.Text = "last week"
        '
        'RadioButton_lastMonth
        '
        Me.RadioButton_lastMonth.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RadioButton_lastMonth.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.RadioButton_lastMonth.Location = New System.Drawing.Point(266, 185)
        Me.RadioButton_lastMonth.Name = "RadioButton_lastMonth"
        Me.RadioButton_lastMonth.Size = New System.Drawing.Size(105, 15)
        Me.RadioButton_lastMonth.TabIndex = 57
        Me.RadioButton_lastMonth.Text = "last Month"
        '
        'RadioButton_allDates
        '
        Me.RadioButton_allDates.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RadioButton_allDates.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.RadioButton_allDates.Location = New System.Drawing.Point(377, 185)
        Me.RadioButton_allDates.Name = "RadioButton_allDates"
        Me.RadioButton_allDates.Size = New System.Drawing.Size(105, 15)
        Me.RadioButton_allDates.TabIndex = 58
        Me.RadioButton_allDates.Text = "All Dates"
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.panelChart)
        Me.PanelEx1.Controls.Add(Me.dtExactDate)
        Me.PanelEx1.Controls.Add(Me.RadioButton_ParticularDate)
        Me.PanelEx1.Controls.Add(Me.btnExport)
        Me.PanelEx1.Controls.Add(Me.txtEndTime)
        Me.PanelEx1.Controls.Add(Me.txtStartTime)
        Me.PanelEx1.Controls.Add(Me.HeaderPanel)
        Me.PanelEx1.Controls.Add(Me.RadioButton_allDates)
        Me.PanelEx1.Controls.Add(Me.tvResults)
        Me.PanelEx1.Controls.Add(Me.RadioButton_lastMonth)
        Me.PanelEx1.Controls.Add(Me.Label1)
        Me.PanelEx1.Controls.Add(Me.RadioButton_lastWeek)
        Me.PanelEx1.Controls.Add(Me.label_report1_2)
        Me.PanelEx1.Controls.Add(Me.RadioButton_last3days)
        Me.PanelEx1.Controls.Add(Me.Label5)
        Me.PanelEx1.Controls.Add(Me.Button_report)
        Me.PanelEx1.Controls.Add(Me.txtTerm2)
        Me.PanelEx1.Controls.Add(Me.ComboBox_report1)
        Me.PanelEx1.Controls.Add(Me.txtTerm1)
        Me.PanelEx1.Controls.Add(Me.lblTypeOfReport)
        Me.PanelEx1.Controls.Add(Me.label_report1_1)
        Me.PanelEx1.Controls.Add(Me.LabelX1)
        Me.PanelEx1.Controls.Add(Me.Label3)
        Me.PanelEx1.Controls.Add(Me.LabelX2)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(815, 593)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 59
        '
        'panelChart
        '
        Me.panelChart.BackColor = System.Drawing.Color.White
        Me.panelChart.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panelChart.Location = New System.Drawing.Point(649, 139)
        Me.panelChart.Name = "panelChart"
        Me.panelChart.Size = New System.Drawing.Size(153, 137)
        Me.panelChart.TabIndex = 66
        Me.panelChart.Visible = False
        '
        'dtExactDate
        '
        '
        '
        '
        Me.dtExactDate.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.dtExactDate.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.dtExactDate.ButtonDropDown.Shortcut = DevComponents.DotNetBar.eShortcut.AltDownArrow
        Me.dtExactDate.ButtonDropDown.Visible = True
        Me.dtExactDate.IsPopupCalendarOpen = False
        Me.dtExactDate.Location = New System.Drawing.Point(181, 159)
        '
        '
        '
        Me.dtExactDate.MonthCalendar.AnnuallyMarkedDates = New Date(-1) {}
        Me.dtExactDate.MonthCalendar.BackgroundStyle.BackColor = System.Drawing.SystemColors.Window
        Me.dtExactDate.MonthCalendar.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.dtExactDate.MonthCalendar.CalendarDimensions = New System.Drawing.Size(1, 1)
        Me.dtExactDate.MonthCalendar.ClearButtonVisible = True
        '
        '
        '
        Me.dtExactDate.MonthCalendar.CommandsBackgroundStyle.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2
        Me.dtExactDate.MonthCalendar.CommandsBackgroundStyle.BackColorGradientAngle = 90
        Me.dtExactDate.MonthCalendar.CommandsBackgroundStyle.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
        Me.dtExactDate.MonthCalendar.CommandsBackgroundStyle.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.dtExactDate.MonthCalendar.CommandsBackgroundStyle.BorderTopColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder
        Me.dtExactDate.MonthCalendar.CommandsBackgroundStyle.BorderTopWidth = 1
        Me.dtExactDate.MonthCalendar.CommandsBackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.dtExactDate.MonthCalendar.DisplayMonth = New Date(2010, 11, 1, 0, 0, 0, 0)
        Me.dtExactDate.MonthCalendar.FirstDayOfWeek = System.DayOfWeek.Monday
        Me.dtExactDate.MonthCalendar.MarkedDates = New Date(-1) {}
        Me.dtExactDate.MonthCalendar.MonthlyMarkedDates = New Date(-1) {}
        '
        '
        '
        Me.dtExactDate.MonthCalendar.NavigationBackgroundStyle.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.dtExactDate.MonthCalendar.NavigationBackgroundStyle.BackColorGradientAngle = 90
        Me.dtExactDate.MonthCalendar.NavigationBackgroundStyle.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.dtExactDate.MonthCalendar.NavigationBackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.dtExactDate.MonthCalendar.TodayButtonVisible = True
        Me.dtExactDate.MonthCalendar.WeeklyMarkedDays = New System.DayOfWeek(-1) {}
        Me.dtExactDate.Name = "dtExactDate"
        Me.dtExactDate.Size = New System.Drawing.Size(156, 20)
        Me.dtExactDate.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.dtExactDate.TabIndex = 65
        '
        'RadioButton_ParticularDate
        '
        Me.RadioButton_ParticularDate.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RadioButton_ParticularDate.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.RadioButton_ParticularDate.Checked = True
        Me.RadioButton_ParticularDate.CheckState = System.Windows.Forms.CheckState.Checked
        Me.RadioButton_ParticularDate.CheckValue = "Y"
        Me.RadioButton_ParticularDate.Location = New System.Drawing.Point(36, 160)
        Me.RadioButton_ParticularDate.Name = "RadioButton_ParticularDate"
        Me.RadioButton_ParticularDate.Size = New System.Drawing.Size(139, 19)
        Me.RadioButton_ParticularDate.TabIndex = 64
        Me.RadioButton_ParticularDate.Text = "Particular Date"
        '
        'btnExport
        '
        Me.btnExport.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExport.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnExport.Image = CType(resources.GetObject("btnExport.Image"), System.Drawing.Image)
        Me.btnExport.Location = New System.Drawing.Point(622, 555)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(84, 25)
        Me.btnExport.TabIndex = 63
        Me.btnExport.Text = "Export"
        '
        'txtEndTime
        '
        '
        '
        '
        Me.txtEndTime.Border.Class = "TextBoxBorder"
        Me.txtEndTime.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtEndTime.ButtonCustom.Visible = True
        Me.txtEndTime.Location = New System.Drawing.Point(120, 241)
        Me.txtEndTime.MaxLength = 5
        Me.txtEndTime.Name = "txtEndTime"
        Me.txtEndTime.Size = New System.Drawing.Size(55, 20)
        Me.txtEndTime.TabIndex = 62
        Me.txtEndTime.Text = "00:00"
        '
        'txtStartTime
        '
        '
        '
        '
        Me.txtStartTime.Border.Class = "TextBoxBorder"
        Me.txtStartTime.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtStartTime.ButtonCustom.Visible = True
        Me.txtStartTime.Location = New System.Drawing.Point(32, 240)
        Me.txtStartTime.MaxLength = 5
        Me.txtStartTime.Name = "txtStartTime"
        Me.txtStartTime.Size = New System.Drawing.Size(55, 20)
        Me.txtStartTime.TabIndex = 61
        Me.txtStartTime.Text = "00:00"
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.HeaderPanel.CanvasColor = System.Drawing.SystemColors.Control
        Me.HeaderPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.HeaderPanel.Controls.Add(Me.lblDescription)
        Me.HeaderPanel.Controls.Add(Me.PICDescription)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Name = "HeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(815, 66)
        Me.HeaderPanel.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.HeaderPanel.Style.BackColor1.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackColor2.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.Right
        Me.HeaderPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.HeaderPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.HeaderPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.HeaderPanel.Style.GradientAngle = 90
        Me.HeaderPanel.TabIndex = 59
        '
        'lblDescription
        '
        Me.lblDescription.AccessibleDescription = ""
        Me.lblDescription.BackColor = System.Drawing.Color.Transparent
        Me.lblDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDescription.Location = New System.Drawing.Point(32, 0)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(783, 66)
        Me.lblDescription.TabIndex = 2
        Me.lblDescription.Text = "Generate a log report."
        Me.lblDescription.WordWrap = True
        '
        'PICDescription
        '
        Me.PICDescription.BackColor = System.Drawing.Color.Transparent
        Me.PICDescription.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PICDescription.Dock = System.Windows.Forms.DockStyle.Left
        Me.PICDescription.Location = New System.Drawing.Point(0, 0)
        Me.PICDescription.Name = "PICDescription"
        Me.PICDescription.Size = New System.Drawing.Size(32, 66)
        Me.PICDescription.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.PICDescription.TabIndex = 1
        Me.PICDescription.TabStop = False
        '
        'FrmLogViewerReportForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(815, 593)
        Me.Controls.Add(Me.PanelEx1)
        Me.DoubleBuffered = True
        Me.EnableGlass = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmLogViewerReportForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Taltetra LogViewer - Generate Report"
        CType(Me.tvResults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelEx1.ResumeLayout(False)
        Me.PanelEx1.PerformLayout()
        CType(Me.dtExactDate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.HeaderPanel.ResumeLayout(False)
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents label_report1_2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label5 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Button_report As DevComponents.DotNetBar.ButtonX
    Friend WithEvents ComboBox_report1 As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents lblTypeOfReport As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents label_report1_1 As DevComponents.DotNetBar.LabelX
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.FormClosed, AddressOf FrmLogViewerReportForm_FormClosed
    End Sub
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tvResults As DevComponents.AdvTree.AdvTree
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents txtTerm1 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents txtTerm2 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents RadioButton_last3days As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents RadioButton_lastMonth As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents RadioButton_lastWeek As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents RadioButton_allDates As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents ColumnHeader1 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader2 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents HeaderPanel As DevComponents.DotNetBar.PanelEx
    Friend WithEvents lblDescription As DevComponents.DotNetBar.LabelX
    Friend WithEvents PICDescription As System.Windows.Forms.PictureBox
    Friend WithEvents txtEndTime As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents txtStartTime As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents btnExport As DevComponents.DotNetBar.ButtonX
    Friend WithEvents RadioButton_ParticularDate As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents dtExactDate As DevComponents.Editors.DateTimeAdv.DateTimeInput
    Friend WithEvents ComboItem1 As DevComponents.Editors.ComboItem
    Friend WithEvents panelChart As System.Windows.Forms.Panel
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
End Class
