Partial Class FrmLogViewerMain
    Inherits DevComponents.DotNetBar.Office2007Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmLogViewerMain))
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx
        Me.PanelRight = New DevComponents.DotNetBar.PanelEx
        Me.tabs = New DevComponents.DotNetBar.TabControl
        Me.TabControlPanel1 = New DevComponents.DotNetBar.TabControlPanel
        Me.panelDaySummary = New System.Windows.Forms.Panel
        Me.tvViolations = New DevComponents.AdvTree.AdvTree
        Me.ColumnHeader1 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader2 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader3 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader4 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader5 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader6 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader11 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader10 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader7 = New DevComponents.AdvTree.ColumnHeader
        Me.NodeConnector3 = New DevComponents.AdvTree.NodeConnector
        Me.ElementStyle3 = New DevComponents.DotNetBar.ElementStyle
        Me.tabViolations = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.TabControlPanel2 = New DevComponents.DotNetBar.TabControlPanel
        Me.tvWindows = New DevComponents.AdvTree.AdvTree
        Me.ColumnHeader8 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader9 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader12 = New DevComponents.AdvTree.ColumnHeader
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle
        Me.tabWindows = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.TabControlPanel3 = New DevComponents.DotNetBar.TabControlPanel
        Me.tvApplications = New DevComponents.AdvTree.AdvTree
        Me.ColumnHeader13 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader14 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader17 = New DevComponents.AdvTree.ColumnHeader
        Me.NodeConnector4 = New DevComponents.AdvTree.NodeConnector
        Me.ElementStyle4 = New DevComponents.DotNetBar.ElementStyle
        Me.tabApplications = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.TabControlPanel4 = New DevComponents.DotNetBar.TabControlPanel
        Me.tvWebsites = New DevComponents.AdvTree.AdvTree
        Me.ColumnHeader18 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader19 = New DevComponents.AdvTree.ColumnHeader
        Me.NodeConnector5 = New DevComponents.AdvTree.NodeConnector
        Me.ElementStyle5 = New DevComponents.DotNetBar.ElementStyle
        Me.tabWebsites = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.TabControlPanel5 = New DevComponents.DotNetBar.TabControlPanel
        Me.tvPrintouts = New DevComponents.AdvTree.AdvTree
        Me.ColumnHeader20 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader15 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader21 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader22 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader23 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader24 = New DevComponents.AdvTree.ColumnHeader
        Me.NodeConnector6 = New DevComponents.AdvTree.NodeConnector
        Me.ElementStyle6 = New DevComponents.DotNetBar.ElementStyle
        Me.tabPrintouts = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.TabControlPanel6 = New DevComponents.DotNetBar.TabControlPanel
        Me.tvDeletedFiles = New DevComponents.AdvTree.AdvTree
        Me.ColumnHeader25 = New DevComponents.AdvTree.ColumnHeader
        Me.ColumnHeader26 = New DevComponents.AdvTree.ColumnHeader
        Me.NodeConnector7 = New DevComponents.AdvTree.NodeConnector
        Me.ElementStyle7 = New DevComponents.DotNetBar.ElementStyle
        Me.tabDeletedFiles = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.ExpandableSplitter1 = New DevComponents.DotNetBar.ExpandableSplitter
        Me.GroupPanel = New DevComponents.DotNetBar.PanelEx
        Me.tvDates = New DevComponents.AdvTree.AdvTree
        Me.Label1 = New System.Windows.Forms.Label
        Me.NodeConnector2 = New DevComponents.AdvTree.NodeConnector
        Me.ElementStyle2 = New DevComponents.DotNetBar.ElementStyle
        Me.GroupPanel1 = New DevComponents.DotNetBar.Controls.GroupPanel
        Me.lblLogs = New DevComponents.DotNetBar.LabelX
        Me.HeaderPanel = New DevComponents.DotNetBar.PanelEx
        Me.lblDescription = New DevComponents.DotNetBar.LabelX
        Me.PICDescription = New System.Windows.Forms.PictureBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.btnExport = New DevComponents.DotNetBar.ButtonX
        Me.btnPrint = New DevComponents.DotNetBar.ButtonX
        Me.btnSearch = New DevComponents.DotNetBar.ButtonX
        Me.btnReport = New DevComponents.DotNetBar.ButtonX
        Me.PictureBox_violation = New System.Windows.Forms.PictureBox
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX
        Me.ButtonItem2 = New DevComponents.DotNetBar.ButtonItem
        Me.tmrResizeTreeviews = New System.Windows.Forms.Timer(Me.components)
        Me.PrintDocument_entries = New System.Drawing.Printing.PrintDocument
        Me.PrintDocument_violations = New System.Drawing.Printing.PrintDocument
        Me.Node1 = New DevComponents.AdvTree.Node
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.btnViewImage = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.StyleManager1 = New DevComponents.DotNetBar.StyleManager(Me.components)
        Me.PanelEx1.SuspendLayout()
        Me.PanelRight.SuspendLayout()
        CType(Me.tabs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabs.SuspendLayout()
        Me.TabControlPanel1.SuspendLayout()
        Me.panelDaySummary.SuspendLayout()
        CType(Me.tvViolations, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControlPanel2.SuspendLayout()
        CType(Me.tvWindows, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControlPanel3.SuspendLayout()
        CType(Me.tvApplications, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControlPanel4.SuspendLayout()
        CType(Me.tvWebsites, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControlPanel5.SuspendLayout()
        CType(Me.tvPrintouts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControlPanel6.SuspendLayout()
        CType(Me.tvDeletedFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupPanel.SuspendLayout()
        CType(Me.tvDates, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tvDates.SuspendLayout()
        Me.GroupPanel1.SuspendLayout()
        Me.HeaderPanel.SuspendLayout()
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox_violation, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.PanelRight)
        Me.PanelEx1.Controls.Add(Me.ExpandableSplitter1)
        Me.PanelEx1.Controls.Add(Me.GroupPanel)
        Me.PanelEx1.Controls.Add(Me.HeaderPanel)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(1113, 579)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 3
        '
        'PanelRight
        '
        Me.PanelRight.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelRight.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelRight.Controls.Add(Me.tabs)
        Me.PanelRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelRight.Location = New System.Drawing.Point(214, 66)
        Me.PanelRight.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelRight.Name = "PanelRight"
        Me.PanelRight.Size = New System.Drawing.Size(899, 513)
        Me.PanelRight.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelRight.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelRight.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelRight.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelRight.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelRight.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelRight.Style.GradientAngle = 90
        Me.PanelRight.TabIndex = 63
        '
        'tabs
        '
        Me.tabs.BackColor = System.Drawing.Color.Transparent
        Me.tabs.CanReorderTabs = True
        Me.tabs.Controls.Add(Me.TabControlPanel1)
        Me.tabs.Controls.Add(Me.TabControlPanel2)
        Me.tabs.Controls.Add(Me.TabControlPanel3)
        Me.tabs.Controls.Add(Me.TabControlPanel4)
        Me.tabs.Controls.Add(Me.TabControlPanel5)
        Me.tabs.Controls.Add(Me.TabControlPanel6)
        Me.tabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabs.Location = New System.Drawing.Point(0, 0)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedTabFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.tabs.SelectedTabIndex = 0
        Me.tabs.Size = New System.Drawing.Size(899, 513)
        Me.tabs.Style = DevComponents.DotNetBar.eTabStripStyle.Office2007Document
        Me.tabs.TabIndex = 14
        Me.tabs.TabLayoutType = DevComponents.DotNetBar.eTabLayoutType.FixedWithNavigationBox
        Me.tabs.Tabs.Add(Me.tabViolations)
        Me.tabs.Tabs.Add(Me.tabWindows)
        Me.tabs.Tabs.Add(Me.tabApplications)
        Me.tabs.Tabs.Add(Me.tabWebsites)
        Me.tabs.Tabs.Add(Me.tabPrintouts)
        Me.tabs.Tabs.Add(Me.tabDeletedFiles)
        '
        'TabControlPanel1
        '
        Me.TabControlPanel1.Controls.Add(Me.panelDaySummary)
        Me.TabControlPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlPanel1.Location = New System.Drawing.Point(0, 22)
        Me.TabControlPanel1.Name = "TabControlPanel1"
        Me.TabControlPanel1.Padding = New System.Windows.Forms.Padding(15)
        Me.TabControlPanel1.Size = New System.Drawing.Size(899, 491)
        Me.TabControlPanel1.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TabControlPanel1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.TabControlPanel1.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.TabControlPanel1.Style.BorderSide = CType(((DevComponents.DotNetBar.eBorderSide.Left Or DevComponents.DotNetBar.eBorderSide.Top) _
                    Or DevComponents.DotNetBar.eBorderSide.Bottom), DevComponents.DotNetBar.eBorderSide)
        Me.TabControlPanel1.Style.GradientAngle = 90
        Me.TabControlPanel1.TabIndex = 1
        Me.TabControlPanel1.TabItem = Me.tabViolations
        '
        'panelDaySummary
        '
        Me.panelDaySummary.BackColor = System.Drawing.Color.Transparent
        Me.panelDaySummary.Controls.Add(Me.tvViolations)
        Me.panelDaySummary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panelDaySummary.Location = New System.Drawing.Point(15, 15)
        Me.panelDaySummary.Name = "panelDaySummary"
        Me.panelDaySummary.Size = New System.Drawing.Size(869, 461)
        Me.panelDaySummary.TabIndex = 11
        '
        'tvViolations
        '
        Me.tvViolations.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tvViolations.AllowDrop = True
        Me.tvViolations.BackColor = System.Drawing.SystemColors.Window
        Me.tvViolations.BackgroundStyle.Class = "TreeBorderKey"
        Me.tvViolations.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tvViolations.Columns.Add(Me.ColumnHeader1)
        Me.tvViolations.Columns.Add(Me.ColumnHeader2)
        Me.tvViolations.Columns.Add(Me.ColumnHeader3)
        Me.tvViolations.Columns.Add(Me.ColumnHeader4)
        Me.tvViolations.Columns.Add(Me.ColumnHeader5)
        Me.tvViolations.Columns.Add(Me.ColumnHeader6)
        Me.tvViolations.Columns.Add(Me.ColumnHeader11)
        Me.tvViolations.Columns.Add(Me.ColumnHeader10)
        Me.tvViolations.Columns.Add(Me.ColumnHeader7)
        Me.tvViolations.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvViolations.DragDropEnabled = False
        Me.tvViolations.DragDropNodeCopyEnabled = False
        Me.tvViolations.ExpandWidth = 2
        Me.tvViolations.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tvViolations.Location = New System.Drawing.Point(0, 0)
        Me.tvViolations.MultiSelect = True
        Me.tvViolations.Name = "tvViolations"
        Me.tvViolations.NodesConnector = Me.NodeConnector3
        Me.tvViolations.NodeStyle = Me.ElementStyle3
        Me.tvViolations.PathSeparator = ";"
        Me.tvViolations.Size = New System.Drawing.Size(869, 461)
        Me.tvViolations.Styles.Add(Me.ElementStyle3)
        Me.tvViolations.TabIndex = 19
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Name = "ColumnHeader1"
        Me.ColumnHeader1.Text = "Time"
        Me.ColumnHeader1.Width.Absolute = 90
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Name = "ColumnHeader2"
        Me.ColumnHeader2.Text = "User"
        Me.ColumnHeader2.Width.Absolute = 100
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Name = "ColumnHeader3"
        Me.ColumnHeader3.Text = "Computer"
        Me.ColumnHeader3.Width.Absolute = 100
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Name = "ColumnHeader4"
        Me.ColumnHeader4.Text = "Logon Time"
        Me.ColumnHeader4.Width.Absolute = 90
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Name = "ColumnHeader5"
        Me.ColumnHeader5.Text = "Capture"
        Me.ColumnHeader5.Width.Absolute = 150
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Name = "ColumnHeader6"
        Me.ColumnHeader6.Text = "Reason"
        Me.ColumnHeader6.Width.Absolute = 150
        '
        'ColumnHeader11
        '
        Me.ColumnHeader11.Name = "ColumnHeader11"
        Me.ColumnHeader11.Text = "False Positive"
        Me.ColumnHeader11.Width.Absolute = 75
        '
        'ColumnHeader10
        '
        Me.ColumnHeader10.Name = "ColumnHeader10"
        Me.ColumnHeader10.Text = "Notes"
        Me.ColumnHeader10.Width.Absolute = 150
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Name = "ColumnHeader7"
        Me.ColumnHeader7.Text = "Screen shot"
        Me.ColumnHeader7.Width.Absolute = 150
        '
        'NodeConnector3
        '
        Me.NodeConnector3.LineColor = System.Drawing.SystemColors.ControlText
        '
        'ElementStyle3
        '
        Me.ElementStyle3.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle3.Name = "ElementStyle3"
        Me.ElementStyle3.TextColor = System.Drawing.SystemColors.ControlText
        '
        'tabViolations
        '
        Me.tabViolations.AttachedControl = Me.TabControlPanel1
        Me.tabViolations.Name = "tabViolations"
        Me.tabViolations.Text = "Captures"
        '
        'TabControlPanel2
        '
        Me.TabControlPanel2.Controls.Add(Me.tvWindows)
        Me.TabControlPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlPanel2.Location = New System.Drawing.Point(0, 22)
        Me.TabControlPanel2.Name = "TabControlPanel2"
        Me.TabControlPanel2.Padding = New System.Windows.Forms.Padding(15)
        Me.TabControlPanel2.Size = New System.Drawing.Size(899, 491)
        Me.TabControlPanel2.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TabControlPanel2.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.TabControlPanel2.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.TabControlPanel2.Style.BorderSide = CType(((DevComponents.DotNetBar.eBorderSide.Left Or DevComponents.DotNetBar.eBorderSide.Top) _
                    Or DevComponents.DotNetBar.eBorderSide.Bottom), DevComponents.DotNetBar.eBorderSide)
        Me.TabControlPanel2.Style.GradientAngle = 90
        Me.TabControlPanel2.TabIndex = 2
        Me.TabControlPanel2.TabItem = Me.tabWindows
        '
        'tvWindows
        '
        Me.tvWindows.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tvWindows.AllowDrop = True
        Me.tvWindows.BackColor = System.Drawing.SystemColors.Window
        Me.tvWindows.BackgroundStyle.Class = "TreeBorderKey"
        Me.tvWindows.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tvWindows.Columns.Add(Me.ColumnHeader8)
        Me.tvWindows.Columns.Add(Me.ColumnHeader9)
        Me.tvWindows.Columns.Add(Me.ColumnHeader12)
        Me.tvWindows.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvWindows.DragDropEnabled = False
        Me.tvWindows.DragDropNodeCopyEnabled = False
        Me.tvWindows.ExpandWidth = 2
        Me.tvWindows.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tvWindows.Location = New System.Drawing.Point(15, 15)
        Me.tvWindows.Name = "tvWindows"
        Me.tvWindows.NodesConnector = Me.NodeConnector1
        Me.tvWindows.NodeStyle = Me.ElementStyle1
        Me.tvWindows.PathSeparator = ";"
        Me.tvWindows.Size = New System.Drawing.Size(869, 461)
        Me.tvWindows.Styles.Add(Me.ElementStyle1)
        Me.tvWindows.TabIndex = 20
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Name = "ColumnHeader8"
        Me.ColumnHeader8.Text = "Time"
        Me.ColumnHeader8.Width.Absolute = 90
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Name = "ColumnHeader9"
        Me.ColumnHeader9.Text = "Window Caption"
        Me.ColumnHeader9.Width.Absolute = 120
        '
        'ColumnHeader12
        '
        Me.ColumnHeader12.Name = "ColumnHeader12"
        Me.ColumnHeader12.Text = "Time Open"
        Me.ColumnHeader12.Width.Absolute = 90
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
        'tabWindows
        '
        Me.tabWindows.AttachedControl = Me.TabControlPanel2
        Me.tabWindows.Name = "tabWindows"
        Me.tabWindows.Text = "Window History"
        '
        'TabControlPanel3
        '
        Me.TabControlPanel3.Controls.Add(Me.tvApplications)
        Me.TabControlPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlPanel3.Location = New System.Drawing.Point(0, 22)
        Me.TabControlPanel3.Name = "TabControlPanel3"
        Me.TabControlPanel3.Padding = New System.Windows.Forms.Padding(15)
        Me.TabControlPanel3.Size = New System.Drawing.Size(899, 491)
        Me.TabControlPanel3.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TabControlPanel3.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.TabControlPanel3.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.TabControlPanel3.Style.BorderSide = CType(((DevComponents.DotNetBar.eBorderSide.Left Or DevComponents.DotNetBar.eBorderSide.Top) _
                    Or DevComponents.DotNetBar.eBorderSide.Bottom), DevComponents.DotNetBar.eBorderSide)
        Me.TabControlPanel3.Style.GradientAngle = 90
        Me.TabControlPanel3.TabIndex = 3
        Me.TabControlPanel3.TabItem = Me.tabApplications
        '
        'tvApplications
        '
        Me.tvApplications.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tvApplications.AllowDrop = True
        Me.tvApplications.BackColor = System.Drawing.SystemColors.Window
        Me.tvApplications.BackgroundStyle.Class = "TreeBorderKey"
        Me.tvApplications.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tvApplications.Columns.Add(Me.ColumnHeader13)
        Me.tvApplications.Columns.Add(Me.ColumnHeader14)
        Me.tvApplications.Columns.Add(Me.ColumnHeader17)
        Me.tvApplications.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvApplications.DragDropEnabled = False
        Me.tvApplications.DragDropNodeCopyEnabled = False
        Me.tvApplications.ExpandWidth = 2
        Me.tvApplications.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tvApplications.Location = New System.Drawing.Point(15, 15)
        Me.tvApplications.Name = "tvApplications"
        Me.tvApplications.NodesConnector = Me.NodeConnector4
        Me.tvApplications.NodeStyle = Me.ElementStyle4
        Me.tvApplications.PathSeparator = ";"
        Me.tvApplications.Size = New System.Drawing.Size(869, 461)
        Me.tvApplications.Styles.Add(Me.ElementStyle4)
        Me.tvApplications.TabIndex = 21
        '
        'ColumnHeader13
        '
        Me.ColumnHeader13.Name = "ColumnHeader13"
        Me.ColumnHeader13.Text = "Time"
        Me.ColumnHeader13.Width.Absolute = 90
        '
        'ColumnHeader14
        '
        Me.ColumnHeader14.Name = "ColumnHeader14"
        Me.ColumnHeader14.Text = "Path to Exe"
        Me.ColumnHeader14.Width.Absolute = 120
        '
        'ColumnHeader17
        '
        Me.ColumnHeader17.Name = "ColumnHeader17"
        Me.ColumnHeader17.Text = "Time Open"
        Me.ColumnHeader17.Width.Absolute = 90
        '
        'NodeConnector4
        '
        Me.NodeConnector4.LineColor = System.Drawing.SystemColors.ControlText
        '
        'ElementStyle4
        '
        Me.ElementStyle4.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle4.Name = "ElementStyle4"
        Me.ElementStyle4.TextColor = System.Drawing.SystemColors.ControlText
        '
        'tabApplications
        '
        Me.tabApplications.AttachedControl = Me.TabControlPanel3
        Me.tabApplications.Name = "tabApplications"
        Me.tabApplications.Text = "Applications Used"
        '
        'TabControlPanel4
        '
        Me.TabControlPanel4.Controls.Add(Me.tvWebsites)
        Me.TabControlPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlPanel4.Location = New System.Drawing.Point(0, 22)
        Me.TabControlPanel4.Name = "TabControlPanel4"
        Me.TabControlPanel4.Padding = New System.Windows.Forms.Padding(15)
        Me.TabControlPanel4.Size = New System.Drawing.Size(899, 491)
        Me.TabControlPanel4.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TabControlPanel4.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.TabControlPanel4.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.TabControlPanel4.Style.BorderSide = CType(((DevComponents.DotNetBar.eBorderSide.Left Or DevComponents.DotNetBar.eBorderSide.Top) _
                    Or DevComponents.DotNetBar.eBorderSide.Bottom), DevComponents.DotNetBar.eBorderSide)
        Me.TabControlPanel4.Style.GradientAngle = 90
        Me.TabControlPanel4.TabIndex = 4
        Me.TabControlPanel4.TabItem = Me.tabWebsites
        '
        'tvWebsites
        '
        Me.tvWebsites.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tvWebsites.AllowDrop = True
        Me.tvWebsites.BackColor = System.Drawing.SystemColors.Window
        Me.tvWebsites.BackgroundStyle.Class = "TreeBorderKey"
        Me.tvWebsites.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tvWebsites.Columns.Add(Me.ColumnHeader18)
        Me.tvWebsites.Columns.Add(Me.ColumnHeader19)
        Me.tvWebsites.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvWebsites.DragDropEnabled = False
        Me.tvWebsites.DragDropNodeCopyEnabled = False
        Me.tvWebsites.ExpandWidth = 2
        Me.tvWebsites.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tvWebsites.Location = New System.Drawing.Point(15, 15)
        Me.tvWebsites.Name = "tvWebsites"
        Me.tvWebsites.NodesConnector = Me.NodeConnector5
        Me.tvWebsites.NodeStyle = Me.ElementStyle5
        Me.tvWebsites.PathSeparator = ";"
        Me.tvWebsites.Size = New System.Drawing.Size(869, 461)
        Me.tvWebsites.Styles.Add(Me.ElementStyle5)
        Me.tvWebsites.TabIndex = 22
        '
        'ColumnHeader18
        '
        Me.ColumnHeader18.Name = "ColumnHeader18"
        Me.ColumnHeader18.Text = "Time"
        Me.ColumnHeader18.Width.Absolute = 90
        '
        'ColumnHeader19
        '
        Me.ColumnHeader19.Name = "ColumnHeader19"
        Me.ColumnHeader19.Text = "Website"
        Me.ColumnHeader19.Width.Absolute = 120
        '
        'NodeConnector5
        '
        Me.NodeConnector5.LineColor = System.Drawing.SystemColors.ControlText
        '
        'ElementStyle5
        '
        Me.ElementStyle5.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle5.Name = "ElementStyle5"
        Me.ElementStyle5.TextColor = System.Drawing.SystemColors.ControlText
        '
        'tabWebsites
        '
        Me.tabWebsites.AttachedControl = Me.TabControlPanel4
        Me.tabWebsites.Name = "tabWebsites"
        Me.tabWebsites.Text = "Websites Visited"
        '
        'TabControlPanel5
        '
        Me.TabControlPanel5.Controls.Add(Me.tvPrintouts)
        Me.TabControlPanel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlPanel5.Location = New System.Drawing.Point(0, 22)
        Me.TabControlPanel5.Name = "TabControlPanel5"
        Me.TabControlPanel5.Padding = New System.Windows.Forms.Padding(15)
        Me.TabControlPanel5.Size = New System.Drawing.Size(899, 491)
        Me.TabControlPanel5.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TabControlPanel5.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.TabControlPanel5.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.TabControlPanel5.Style.BorderSide = CType(((DevComponents.DotNetBar.eBorderSide.Left Or DevComponents.DotNetBar.eBorderSide.Top) _
                    Or DevComponents.DotNetBar.eBorderSide.Bottom), DevComponents.DotNetBar.eBorderSide)
        Me.TabControlPanel5.Style.GradientAngle = 90
        Me.TabControlPanel5.TabIndex = 5
        Me.TabControlPanel5.TabItem = Me.tabPrintouts
        '
        'tvPrintouts
        '
        Me.tvPrintouts.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tvPrintouts.AllowDrop = True
        Me.tvPrintouts.BackColor = System.Drawing.SystemColors.Window
        Me.tvPrintouts.BackgroundStyle.Class = "TreeBorderKey"
        Me.tvPrintouts.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tvPrintouts.Columns.Add(Me.ColumnHeader20)
        Me.tvPrintouts.Columns.Add(Me.ColumnHeader15)
        Me.tvPrintouts.Columns.Add(Me.ColumnHeader21)
        Me.tvPrintouts.Columns.Add(Me.ColumnHeader22)
        Me.tvPrintouts.Columns.Add(Me.ColumnHeader23)
        Me.tvPrintouts.Columns.Add(Me.ColumnHeader24)
        Me.tvPrintouts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvPrintouts.DragDropEnabled = False
        Me.tvPrintouts.DragDropNodeCopyEnabled = False
        Me.tvPrintouts.ExpandWidth = 2
        Me.tvPrintouts.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tvPrintouts.Location = New System.Drawing.Point(15, 15)
        Me.tvPrintouts.Name = "tvPrintouts"
        Me.tvPrintouts.NodesConnector = Me.NodeConnector6
        Me.tvPrintouts.NodeStyle = Me.ElementStyle6
        Me.tvPrintouts.PathSeparator = ";"
        Me.tvPrintouts.Size = New System.Drawing.Size(869, 461)
        Me.tvPrintouts.Styles.Add(Me.ElementStyle6)
        Me.tvPrintouts.TabIndex = 23
        '
        'ColumnHeader20
        '
        Me.ColumnHeader20.Name = "ColumnHeader20"
        Me.ColumnHeader20.Text = "Time"
        Me.ColumnHeader20.Width.Absolute = 90
        '
        'ColumnHeader15
        '
        Me.ColumnHeader15.Name = "ColumnHeader15"
        Me.ColumnHeader15.Text = "Username"
        Me.ColumnHeader15.Width.Absolute = 150
        '
        'ColumnHeader21
        '
        Me.ColumnHeader21.Name = "ColumnHeader21"
        Me.ColumnHeader21.Text = "Printer"
        Me.ColumnHeader21.Width.Absolute = 120
        '
        'ColumnHeader22
        '
        Me.ColumnHeader22.Name = "ColumnHeader22"
        Me.ColumnHeader22.Text = "Title"
        Me.ColumnHeader22.Width.Absolute = 150
        '
        'ColumnHeader23
        '
        Me.ColumnHeader23.Name = "ColumnHeader23"
        Me.ColumnHeader23.Text = "Pages"
        Me.ColumnHeader23.Width.Absolute = 80
        '
        'ColumnHeader24
        '
        Me.ColumnHeader24.Name = "ColumnHeader24"
        Me.ColumnHeader24.Text = "Copies"
        Me.ColumnHeader24.Width.Absolute = 80
        '
        'NodeConnector6
        '
        Me.NodeConnector6.LineColor = System.Drawing.SystemColors.ControlText
        '
        'ElementStyle6
        '
        Me.ElementStyle6.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle6.Name = "ElementStyle6"
        Me.ElementStyle6.TextColor = System.Drawing.SystemColors.ControlText
        '
        'tabPrintouts
        '
        Me.tabPrintouts.AttachedControl = Me.TabControlPanel5
        Me.tabPrintouts.Name = "tabPrintouts"
        Me.tabPrintouts.Text = "Printed Documents"
        '
        'TabControlPanel6
        '
        Me.TabControlPanel6.Controls.Add(Me.tvDeletedFiles)
        Me.TabControlPanel6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlPanel6.Location = New System.Drawing.Point(0, 22)
        Me.TabControlPanel6.Name = "TabControlPanel6"
        Me.TabControlPanel6.Padding = New System.Windows.Forms.Padding(15)
        Me.TabControlPanel6.Size = New System.Drawing.Size(899, 491)
        Me.TabControlPanel6.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TabControlPanel6.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.TabControlPanel6.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.TabControlPanel6.Style.BorderSide = CType(((DevComponents.DotNetBar.eBorderSide.Left Or DevComponents.DotNetBar.eBorderSide.Top) _
                    Or DevComponents.DotNetBar.eBorderSide.Bottom), DevComponents.DotNetBar.eBorderSide)
        Me.TabControlPanel6.Style.GradientAngle = 90
        Me.TabControlPanel6.TabIndex = 6
        Me.TabControlPanel6.TabItem = Me.tabDeletedFiles
        '
        'tvDeletedFiles
        '
        Me.tvDeletedFiles.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tvDeletedFiles.AllowDrop = True
        Me.tvDeletedFiles.BackColor = System.Drawing.SystemColors.Window
        Me.tvDeletedFiles.BackgroundStyle.Class = "TreeBorderKey"
        Me.tvDeletedFiles.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tvDeletedFiles.Columns.Add(Me.ColumnHeader25)
        Me.tvDeletedFiles.Columns.Add(Me.ColumnHeader26)
        Me.tvDeletedFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvDeletedFiles.DragDropEnabled = False
        Me.tvDeletedFiles.DragDropNodeCopyEnabled = False
        Me.tvDeletedFiles.ExpandWidth = 2
        Me.tvDeletedFiles.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tvDeletedFiles.Location = New System.Drawing.Point(15, 15)
        Me.tvDeletedFiles.Name = "tvDeletedFiles"
        Me.tvDeletedFiles.NodesConnector = Me.NodeConnector7
        Me.tvDeletedFiles.NodeStyle = Me.ElementStyle7
        Me.tvDeletedFiles.PathSeparator = ";"
        Me.tvDeletedFiles.Size = New System.Drawing.Size(869, 461)
        Me.tvDeletedFiles.Styles.Add(Me.ElementStyle7)
        Me.tvDeletedFiles.TabIndex = 24
        '
        'ColumnHeader25
        '
        Me.ColumnHeader25.Name = "ColumnHeader25"
        Me.ColumnHeader25.Text = "Time"
        Me.ColumnHeader25.Width.Absolute = 90
        '
        'ColumnHeader26
        '
        Me.ColumnHeader26.Name = "ColumnHeader26"
        Me.ColumnHeader26.Text = "File name"
        Me.ColumnHeader26.Width.Absolute = 120
        '
        'NodeConnector7
        '
        Me.NodeConnector7.LineColor = System.Drawing.SystemColors.ControlText
        '
        'ElementStyle7
        '
        Me.ElementStyle7.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle7.Name = "ElementStyle7"
        Me.ElementStyle7.TextColor = System.Drawing.SystemColors.ControlText
        '
        'tabDeletedFiles
        '
        Me.tabDeletedFiles.AttachedControl = Me.TabControlPanel6
        Me.tabDeletedFiles.Name = "tabDeletedFiles"
        Me.tabDeletedFiles.Text = "Deleted Files"
        '
        'ExpandableSplitter1
        '
        Me.ExpandableSplitter1.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(101, Byte), Integer), CType(CType(147, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.ExpandableSplitter1.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.ExpandableSplitter1.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.ExpandableSplitter1.ExpandFillColor = System.Drawing.Color.FromArgb(CType(CType(101, Byte), Integer), CType(CType(147, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.ExpandableSplitter1.ExpandFillColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.ExpandableSplitter1.ExpandLineColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ExpandableSplitter1.ExpandLineColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.ExpandableSplitter1.GripDarkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ExpandableSplitter1.GripDarkColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.ExpandableSplitter1.GripLightColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExpandableSplitter1.GripLightColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
        Me.ExpandableSplitter1.HotBackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(151, Byte), Integer), CType(CType(61, Byte), Integer))
        Me.ExpandableSplitter1.HotBackColor2 = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(184, Byte), Integer), CType(CType(94, Byte), Integer))
        Me.ExpandableSplitter1.HotBackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground2
        Me.ExpandableSplitter1.HotBackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground
        Me.ExpandableSplitter1.HotExpandFillColor = System.Drawing.Color.FromArgb(CType(CType(101, Byte), Integer), CType(CType(147, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.ExpandableSplitter1.HotExpandFillColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.ExpandableSplitter1.HotExpandLineColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ExpandableSplitter1.HotExpandLineColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.ExpandableSplitter1.HotGripDarkColor = System.Drawing.Color.FromArgb(CType(CType(101, Byte), Integer), CType(CType(147, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.ExpandableSplitter1.HotGripDarkColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.ExpandableSplitter1.HotGripLightColor = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ExpandableSplitter1.HotGripLightColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
        Me.ExpandableSplitter1.Location = New System.Drawing.Point(208, 66)
        Me.ExpandableSplitter1.Name = "ExpandableSplitter1"
        Me.ExpandableSplitter1.Size = New System.Drawing.Size(6, 513)
        Me.ExpandableSplitter1.Style = DevComponents.DotNetBar.eSplitterStyle.Office2007
        Me.ExpandableSplitter1.TabIndex = 64
        Me.ExpandableSplitter1.TabStop = False
        '
        'GroupPanel
        '
        Me.GroupPanel.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel.Controls.Add(Me.tvDates)
        Me.GroupPanel.Controls.Add(Me.GroupPanel1)
        Me.GroupPanel.Dock = System.Windows.Forms.DockStyle.Left
        Me.GroupPanel.Location = New System.Drawing.Point(0, 66)
        Me.GroupPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.GroupPanel.Name = "GroupPanel"
        Me.GroupPanel.Size = New System.Drawing.Size(208, 513)
        Me.GroupPanel.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.GroupPanel.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.GroupPanel.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.GroupPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.GroupPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanel.Style.GradientAngle = 90
        Me.GroupPanel.TabIndex = 62
        Me.GroupPanel.Text = "PanelEx2"
        '
        'tvDates
        '
        Me.tvDates.AllowDrop = True
        Me.tvDates.BackColor = System.Drawing.SystemColors.Window
        Me.tvDates.BackgroundStyle.BackColorGradientAngle = -90
        Me.tvDates.BackgroundStyle.BackgroundImageAlpha = CType(70, Byte)
        Me.tvDates.BackgroundStyle.BackgroundImagePosition = DevComponents.DotNetBar.eStyleBackgroundImage.BottomRight
        Me.tvDates.BackgroundStyle.BorderColor = System.Drawing.Color.Transparent
        Me.tvDates.BackgroundStyle.Class = "TreeBorderKey"
        Me.tvDates.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tvDates.ColumnsVisible = False
        Me.tvDates.Controls.Add(Me.Label1)
        Me.tvDates.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvDates.DoubleClickTogglesNode = False
        Me.tvDates.DragDropEnabled = False
        Me.tvDates.ExpandBorderColor = System.Drawing.Color.Silver
        Me.tvDates.ExpandButtonSize = New System.Drawing.Size(10, 10)
        Me.tvDates.ExpandWidth = 16
        Me.tvDates.GridColumnLines = False
        Me.tvDates.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tvDates.Location = New System.Drawing.Point(0, 27)
        Me.tvDates.Name = "tvDates"
        Me.tvDates.NodesConnector = Me.NodeConnector2
        Me.tvDates.NodeStyle = Me.ElementStyle2
        Me.tvDates.PathSeparator = ";"
        Me.tvDates.Size = New System.Drawing.Size(208, 486)
        Me.tvDates.Styles.Add(Me.ElementStyle2)
        Me.tvDates.TabIndex = 12
        Me.tvDates.Text = "Computer list"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(119, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "DONT DELETE"
        Me.Label1.Visible = False
        '
        'NodeConnector2
        '
        Me.NodeConnector2.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid
        Me.NodeConnector2.LineColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        '
        'ElementStyle2
        '
        Me.ElementStyle2.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle2.Name = "ElementStyle2"
        Me.ElementStyle2.TextColor = System.Drawing.SystemColors.ControlText
        '
        'GroupPanel1
        '
        Me.GroupPanel1.CanvasColor = System.Drawing.SystemColors.Control
        Me.GroupPanel1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel1.Controls.Add(Me.lblLogs)
        Me.GroupPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupPanel1.DrawTitleBox = False
        Me.GroupPanel1.Location = New System.Drawing.Point(0, 0)
        Me.GroupPanel1.Name = "GroupPanel1"
        Me.GroupPanel1.Size = New System.Drawing.Size(208, 27)
        Me.GroupPanel1.Style.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.GroupPanel1.Style.BackColorGradientAngle = 90
        Me.GroupPanel1.Style.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.GroupPanel1.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel1.Style.BorderBottomWidth = 1
        Me.GroupPanel1.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanel1.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel1.Style.BorderLeftWidth = 1
        Me.GroupPanel1.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel1.Style.BorderRightWidth = 1
        Me.GroupPanel1.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.GroupPanel1.Style.BorderTopWidth = 1
        Me.GroupPanel1.Style.CornerDiameter = 4
        Me.GroupPanel1.Style.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel1.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.GroupPanel1.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanel1.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        Me.GroupPanel1.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel1.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel1.TabIndex = 13
        '
        'lblLogs
        '
        Me.lblLogs.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblLogs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLogs.Location = New System.Drawing.Point(0, 0)
        Me.lblLogs.Name = "lblLogs"
        Me.lblLogs.Size = New System.Drawing.Size(206, 25)
        Me.lblLogs.TabIndex = 0
        Me.lblLogs.Text = "  Logs"
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.HeaderPanel.CanvasColor = System.Drawing.SystemColors.Control
        Me.HeaderPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.HeaderPanel.Controls.Add(Me.lblDescription)
        Me.HeaderPanel.Controls.Add(Me.PICDescription)
        Me.HeaderPanel.Controls.Add(Me.Panel1)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Name = "HeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(1113, 66)
        Me.HeaderPanel.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.HeaderPanel.Style.BackColor1.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackColor2.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.TopRight
        Me.HeaderPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.HeaderPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.HeaderPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.HeaderPanel.Style.GradientAngle = 90
        Me.HeaderPanel.TabIndex = 24
        '
        'lblDescription
        '
        Me.lblDescription.AccessibleDescription = ""
        Me.lblDescription.BackColor = System.Drawing.Color.Transparent
        Me.lblDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDescription.Location = New System.Drawing.Point(32, 0)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(735, 66)
        Me.lblDescription.TabIndex = 2
        Me.lblDescription.Text = "The Taltetra Logviewer gives you access to view what has been happening on the comp" & _
            "uters in your network. Click the date to see captures for that day and expand ea" & _
            "ch node to see more details."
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
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnExport)
        Me.Panel1.Controls.Add(Me.btnPrint)
        Me.Panel1.Controls.Add(Me.btnSearch)
        Me.Panel1.Controls.Add(Me.btnReport)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel1.Location = New System.Drawing.Point(767, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(346, 66)
        Me.Panel1.TabIndex = 4
        '
        'btnExport
        '
        Me.btnExport.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExport.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnExport.Image = CType(resources.GetObject("btnExport.Image"), System.Drawing.Image)
        Me.btnExport.Location = New System.Drawing.Point(36, 23)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(70, 25)
        Me.btnExport.TabIndex = 18
        Me.btnExport.Text = "Export"
        '
        'btnPrint
        '
        Me.btnPrint.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrint.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnPrint.Image = CType(resources.GetObject("btnPrint.Image"), System.Drawing.Image)
        Me.btnPrint.Location = New System.Drawing.Point(112, 23)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(70, 25)
        Me.btnPrint.TabIndex = 17
        Me.btnPrint.Text = "Print"
        '
        'btnSearch
        '
        Me.btnSearch.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSearch.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnSearch.Image = CType(resources.GetObject("btnSearch.Image"), System.Drawing.Image)
        Me.btnSearch.Location = New System.Drawing.Point(264, 23)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(68, 25)
        Me.btnSearch.TabIndex = 15
        Me.btnSearch.Text = "Search"
        '
        'btnReport
        '
        Me.btnReport.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnReport.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnReport.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnReport.Image = CType(resources.GetObject("btnReport.Image"), System.Drawing.Image)
        Me.btnReport.Location = New System.Drawing.Point(188, 23)
        Me.btnReport.Name = "btnReport"
        Me.btnReport.Size = New System.Drawing.Size(70, 25)
        Me.btnReport.TabIndex = 16
        Me.btnReport.Text = "Report"
        '
        'PictureBox_violation
        '
        Me.PictureBox_violation.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox_violation.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox_violation.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PictureBox_violation.Location = New System.Drawing.Point(708, 14)
        Me.PictureBox_violation.Name = "PictureBox_violation"
        Me.PictureBox_violation.Size = New System.Drawing.Size(175, 124)
        Me.PictureBox_violation.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox_violation.TabIndex = 22
        Me.PictureBox_violation.TabStop = False
        '
        'LabelX1
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(10, 3)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabelX1.Size = New System.Drawing.Size(107, 23)
        Me.LabelX1.TabIndex = 1
        Me.LabelX1.Text = "Log details for"
        '
        'ButtonItem2
        '
        Me.ButtonItem2.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText
        Me.ButtonItem2.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.ButtonItem2.Image = CType(resources.GetObject("ButtonItem2.Image"), System.Drawing.Image)
        Me.ButtonItem2.ItemAlignment = DevComponents.DotNetBar.eItemAlignment.Far
        Me.ButtonItem2.Name = "ButtonItem2"
        Me.ButtonItem2.SubItemsExpandWidth = 14
        Me.ButtonItem2.Text = "Search"
        '
        'Node1
        '
        Me.Node1.Expanded = True
        Me.Node1.HostedControl = Me.PictureBox_violation
        Me.Node1.Name = "Node1"
        Me.Node1.Text = "Node1"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnViewImage})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(136, 26)
        '
        'btnViewImage
        '
        Me.btnViewImage.Image = CType(resources.GetObject("btnViewImage.Image"), System.Drawing.Image)
        Me.btnViewImage.Name = "btnViewImage"
        Me.btnViewImage.Size = New System.Drawing.Size(135, 22)
        Me.btnViewImage.Text = "View Image"
        '
        'StyleManager1
        '
        Me.StyleManager1.ManagerColorTint = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.StyleManager1.ManagerStyle = DevComponents.DotNetBar.eStyle.Office2010Black
        Me.StyleManager1.MetroColorParameters = New DevComponents.DotNetBar.Metro.ColorTables.MetroColorGeneratorParameters(System.Drawing.Color.White, System.Drawing.Color.FromArgb(CType(CType(43, Byte), Integer), CType(CType(87, Byte), Integer), CType(CType(154, Byte), Integer)))
        '
        'FrmLogViewerMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1113, 579)
        Me.Controls.Add(Me.PanelEx1)
        Me.EnableGlass = False
        Me.Name = "FrmLogViewerMain"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Taltetra - Log Viewer"
        Me.PanelEx1.ResumeLayout(False)
        Me.PanelRight.ResumeLayout(False)
        CType(Me.tabs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabs.ResumeLayout(False)
        Me.TabControlPanel1.ResumeLayout(False)
        Me.panelDaySummary.ResumeLayout(False)
        CType(Me.tvViolations, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlPanel2.ResumeLayout(False)
        CType(Me.tvWindows, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlPanel3.ResumeLayout(False)
        CType(Me.tvApplications, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlPanel4.ResumeLayout(False)
        CType(Me.tvWebsites, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlPanel5.ResumeLayout(False)
        CType(Me.tvPrintouts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlPanel6.ResumeLayout(False)
        CType(Me.tvDeletedFiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupPanel.ResumeLayout(False)
        CType(Me.tvDates, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tvDates.ResumeLayout(False)
        Me.tvDates.PerformLayout()
        Me.GroupPanel1.ResumeLayout(False)
        Me.HeaderPanel.ResumeLayout(False)
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        CType(Me.PictureBox_violation, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
