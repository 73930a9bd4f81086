<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLogViewerSearchForm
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

            If Not _OnCloseDelegate Is Nothing Then
                _OnCloseDelegate()
            End If

        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLogViewerSearchForm))
        Me.lblSearchFor = New DevComponents.DotNetBar.LabelX()
        Me.ComboBox_dates = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboBox_dateFrom = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.Label3 = New DevComponents.DotNetBar.LabelX()
        Me.ComboBox_dateTo = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.chkBetweenTheDates = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkOneDate = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.Button_search = New DevComponents.DotNetBar.ButtonX()
        Me.Label7 = New DevComponents.DotNetBar.LabelX()
        Me.ComboBox_searchIn = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboItem2 = New DevComponents.Editors.ComboItem()
        Me.ComboItem3 = New DevComponents.Editors.ComboItem()
        Me.ComboItem4 = New DevComponents.Editors.ComboItem()
        Me.ComboItem5 = New DevComponents.Editors.ComboItem()
        Me.ComboItem6 = New DevComponents.Editors.ComboItem()
        Me.ComboItem7 = New DevComponents.Editors.ComboItem()
        Me.ComboItem1 = New DevComponents.Editors.ComboItem()
        Me.tvResults = New DevComponents.AdvTree.AdvTree()
        Me.ColumnHeader1 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader2 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader3 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader4 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader6 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader5 = New DevComponents.AdvTree.ColumnHeader()
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle()
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.btnExport = New DevComponents.DotNetBar.ButtonX()
        Me.txtEndTime = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtStartTime = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.HeaderPanel = New DevComponents.DotNetBar.PanelEx()
        Me.lblDescription = New DevComponents.DotNetBar.LabelX()
        Me.PICDescription = New System.Windows.Forms.PictureBox()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.chkExact = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkContains = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.lblOr = New DevComponents.DotNetBar.LabelX()
        Me.lblOn = New DevComponents.DotNetBar.LabelX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.lblTimeFrom = New DevComponents.DotNetBar.LabelX()
        Me.lblInResource = New DevComponents.DotNetBar.LabelX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.txtSearchFor = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblSearchResults = New DevComponents.DotNetBar.LabelX()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.Panel1.SuspendLayout()
        CType(Me.tvResults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelEx1.SuspendLayout()
        Me.HeaderPanel.SuspendLayout()
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblSearchFor
        '
        Me.lblSearchFor.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblSearchFor.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblSearchFor.Location = New System.Drawing.Point(2, 96)
        Me.lblSearchFor.Name = "lblSearchFor"
        Me.lblSearchFor.Size = New System.Drawing.Size(85, 20)
        Me.lblSearchFor.TabIndex = 0
        Me.lblSearchFor.Text = "Search for"
        Me.lblSearchFor.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'ComboBox_dates
        '
        Me.ComboBox_dates.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.ComboBox_dates.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_dates.FormattingEnabled = True
        Me.ComboBox_dates.Location = New System.Drawing.Point(23, 25)
        Me.ComboBox_dates.Name = "ComboBox_dates"
        Me.ComboBox_dates.Size = New System.Drawing.Size(164, 21)
        Me.ComboBox_dates.TabIndex = 8
        '
        'ComboBox_dateFrom
        '
        Me.ComboBox_dateFrom.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.ComboBox_dateFrom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_dateFrom.FormattingEnabled = True
        Me.ComboBox_dateFrom.Location = New System.Drawing.Point(21, 74)
        Me.ComboBox_dateFrom.Name = "ComboBox_dateFrom"
        Me.ComboBox_dateFrom.Size = New System.Drawing.Size(164, 21)
        Me.ComboBox_dateFrom.TabIndex = 9
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        '
        '
        '
        Me.Label3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label3.Location = New System.Drawing.Point(68, 101)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(21, 15)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "and"
        '
        'ComboBox_dateTo
        '
        Me.ComboBox_dateTo.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.ComboBox_dateTo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_dateTo.FormattingEnabled = True
        Me.ComboBox_dateTo.Location = New System.Drawing.Point(21, 122)
        Me.ComboBox_dateTo.Name = "ComboBox_dateTo"
        Me.ComboBox_dateTo.Size = New System.Drawing.Size(163, 21)
        Me.ComboBox_dateTo.TabIndex = 11
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.chkBetweenTheDates)
        Me.Panel1.Controls.Add(Me.chkOneDate)
        Me.Panel1.Controls.Add(Me.ComboBox_dates)
        Me.Panel1.Controls.Add(Me.ComboBox_dateFrom)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.ComboBox_dateTo)
        Me.Panel1.Location = New System.Drawing.Point(92, 205)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(195, 149)
        Me.Panel1.TabIndex = 15
        '
        'chkBetweenTheDates
        '
        '
        '
        '
        Me.chkBetweenTheDates.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkBetweenTheDates.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.chkBetweenTheDates.Location = New System.Drawing.Point(3, 52)
        Me.chkBetweenTheDates.Name = "chkBetweenTheDates"
        Me.chkBetweenTheDates.Size = New System.Drawing.Size(184, 16)
        Me.chkBetweenTheDates.TabIndex = 9
        Me.chkBetweenTheDates.Text = "between"
        '
        'chkOneDate
        '
        '
        '
        '
        Me.chkOneDate.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkOneDate.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.chkOneDate.Location = New System.Drawing.Point(3, 3)
        Me.chkOneDate.Name = "chkOneDate"
        Me.chkOneDate.Size = New System.Drawing.Size(184, 16)
        Me.chkOneDate.TabIndex = 0
        Me.chkOneDate.Text = "the following date"
        '
        'Button_search
        '
        Me.Button_search.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.Button_search.Location = New System.Drawing.Point(229, 418)
        Me.Button_search.Name = "Button_search"
        Me.Button_search.Size = New System.Drawing.Size(84, 25)
        Me.Button_search.TabIndex = 16
        Me.Button_search.Text = "Search"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.Label7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.Label7.Location = New System.Drawing.Point(93, 173)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(117, 15)
        Me.Label7.TabIndex = 29
        Me.Label7.Text = "(leave 00:00 for all day)"
        '
        'ComboBox_searchIn
        '
        Me.ComboBox_searchIn.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.ComboBox_searchIn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_searchIn.FormattingEnabled = True
        Me.ComboBox_searchIn.Items.AddRange(New Object() {Me.ComboItem2, Me.ComboItem3, Me.ComboItem4, Me.ComboItem5, Me.ComboItem6, Me.ComboItem7, Me.ComboItem1})
        Me.ComboBox_searchIn.Location = New System.Drawing.Point(93, 122)
        Me.ComboBox_searchIn.Name = "ComboBox_searchIn"
        Me.ComboBox_searchIn.Size = New System.Drawing.Size(220, 21)
        Me.ComboBox_searchIn.TabIndex = 36
        '
        'ComboItem2
        '
        Me.ComboItem2.Text = "Window Captions"
        '
        'ComboItem3
        '
        Me.ComboItem3.Text = "Applications Used"
        '
        'ComboItem4
        '
        Me.ComboItem4.Text = "Websites Visited"
        '
        'ComboItem5
        '
        Me.ComboItem5.Text = "Deleted Files"
        '
        'ComboItem6
        '
        Me.ComboItem6.Text = "Printed Documents"
        '
        'ComboItem7
        '
        Me.ComboItem7.Text = "Users (computers they have used)"
        '
        'ComboItem1
        '
        Me.ComboItem1.Text = "Computers (which users have logged on)"
        '
        'tvResults
        '
        Me.tvResults.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tvResults.AllowDrop = True
        Me.tvResults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvResults.BackColor = System.Drawing.SystemColors.Window
        '
        '
        '
        Me.tvResults.BackgroundStyle.Class = "TreeBorderKey"
        Me.tvResults.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tvResults.Columns.Add(Me.ColumnHeader1)
        Me.tvResults.Columns.Add(Me.ColumnHeader2)
        Me.tvResults.Columns.Add(Me.ColumnHeader3)
        Me.tvResults.Columns.Add(Me.ColumnHeader4)
        Me.tvResults.Columns.Add(Me.ColumnHeader6)
        Me.tvResults.Columns.Add(Me.ColumnHeader5)
        Me.tvResults.ExpandWidth = 3
        Me.tvResults.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY"
        Me.tvResults.Location = New System.Drawing.Point(334, 95)
        Me.tvResults.Name = "tvResults"
        Me.tvResults.NodesConnector = Me.NodeConnector1
        Me.tvResults.NodeStyle = Me.ElementStyle1
        Me.tvResults.PathSeparator = ";"
        Me.tvResults.Size = New System.Drawing.Size(648, 460)
        Me.tvResults.Styles.Add(Me.ElementStyle1)
        Me.tvResults.TabIndex = 37
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Name = "ColumnHeader1"
        Me.ColumnHeader1.Text = "Date"
        Me.ColumnHeader1.Width.Absolute = 90
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Name = "ColumnHeader2"
        Me.ColumnHeader2.Text = "User"
        Me.ColumnHeader2.Width.Absolute = 90
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Name = "ColumnHeader3"
        Me.ColumnHeader3.Text = "Computer"
        Me.ColumnHeader3.Width.Absolute = 90
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Name = "ColumnHeader4"
        Me.ColumnHeader4.Text = "Logon Time"
        Me.ColumnHeader4.Width.Absolute = 90
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Name = "ColumnHeader6"
        Me.ColumnHeader6.Text = "Accessed"
        Me.ColumnHeader6.Width.Absolute = 90
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Name = "ColumnHeader5"
        Me.ColumnHeader5.Text = "Found Item"
        Me.ColumnHeader5.Width.Absolute = 150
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
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.btnExport)
        Me.PanelEx1.Controls.Add(Me.txtEndTime)
        Me.PanelEx1.Controls.Add(Me.txtStartTime)
        Me.PanelEx1.Controls.Add(Me.HeaderPanel)
        Me.PanelEx1.Controls.Add(Me.LabelX3)
        Me.PanelEx1.Controls.Add(Me.Panel2)
        Me.PanelEx1.Controls.Add(Me.lblOr)
        Me.PanelEx1.Controls.Add(Me.lblOn)
        Me.PanelEx1.Controls.Add(Me.Label7)
        Me.PanelEx1.Controls.Add(Me.Button_search)
        Me.PanelEx1.Controls.Add(Me.Panel1)
        Me.PanelEx1.Controls.Add(Me.LabelX2)
        Me.PanelEx1.Controls.Add(Me.lblTimeFrom)
        Me.PanelEx1.Controls.Add(Me.lblInResource)
        Me.PanelEx1.Controls.Add(Me.LabelX1)
        Me.PanelEx1.Controls.Add(Me.ComboBox_searchIn)
        Me.PanelEx1.Controls.Add(Me.txtSearchFor)
        Me.PanelEx1.Controls.Add(Me.lblSearchResults)
        Me.PanelEx1.Controls.Add(Me.tvResults)
        Me.PanelEx1.Controls.Add(Me.lblSearchFor)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(992, 567)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 38
        '
        'btnExport
        '
        Me.btnExport.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnExport.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnExport.Image = CType(resources.GetObject("btnExport.Image"), System.Drawing.Image)
        Me.btnExport.Location = New System.Drawing.Point(139, 418)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(84, 25)
        Me.btnExport.TabIndex = 64
        Me.btnExport.Text = "Export"
        '
        'txtEndTime
        '
        Me.txtEndTime.Border.Class = "TextBoxBorder"
        Me.txtEndTime.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtEndTime.ButtonCustom.Visible = True
        Me.txtEndTime.Location = New System.Drawing.Point(185, 149)
        Me.txtEndTime.MaxLength = 5
        Me.txtEndTime.Name = "txtEndTime"
        Me.txtEndTime.Size = New System.Drawing.Size(55, 20)
        Me.txtEndTime.TabIndex = 63
        Me.txtEndTime.Text = "00:00"
        '
        'txtStartTime
        '
        Me.txtStartTime.Border.Class = "TextBoxBorder"
        Me.txtStartTime.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtStartTime.ButtonCustom.Visible = True
        Me.txtStartTime.Location = New System.Drawing.Point(93, 150)
        Me.txtStartTime.MaxLength = 5
        Me.txtStartTime.Name = "txtStartTime"
        Me.txtStartTime.Size = New System.Drawing.Size(55, 20)
        Me.txtStartTime.TabIndex = 62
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
        Me.HeaderPanel.Size = New System.Drawing.Size(992, 66)
        Me.HeaderPanel.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.HeaderPanel.Style.BackColor1.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackColor2.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.BottomRight
        Me.HeaderPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.HeaderPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.HeaderPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.HeaderPanel.Style.GradientAngle = 90
        Me.HeaderPanel.TabIndex = 51
        '
        'lblDescription
        '
        Me.lblDescription.AccessibleDescription = ""
        Me.lblDescription.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDescription.Location = New System.Drawing.Point(32, 0)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(960, 66)
        Me.lblDescription.TabIndex = 2
        Me.lblDescription.Text = "Search the logs here.  Results are returned for your search criteria.  Double cli" & _
            "ck a result to go to the log."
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
        'LabelX3
        '
        Me.LabelX3.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX3.Location = New System.Drawing.Point(6, 359)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(85, 20)
        Me.LabelX3.TabIndex = 50
        Me.LabelX3.Text = "using"
        Me.LabelX3.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.Transparent
        Me.Panel2.Controls.Add(Me.chkExact)
        Me.Panel2.Controls.Add(Me.chkContains)
        Me.Panel2.Location = New System.Drawing.Point(92, 360)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(193, 52)
        Me.Panel2.TabIndex = 49
        '
        'chkExact
        '
        '
        '
        '
        Me.chkExact.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkExact.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.chkExact.Location = New System.Drawing.Point(1, 25)
        Me.chkExact.Name = "chkExact"
        Me.chkExact.Size = New System.Drawing.Size(184, 16)
        Me.chkExact.TabIndex = 20
        Me.chkExact.Text = "Exact Matching"
        '
        'chkContains
        '
        '
        '
        '
        Me.chkContains.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkContains.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.chkContains.Location = New System.Drawing.Point(2, 3)
        Me.chkContains.Name = "chkContains"
        Me.chkContains.Size = New System.Drawing.Size(184, 16)
        Me.chkContains.TabIndex = 19
        Me.chkContains.Text = "Partial Matching"
        '
        'lblOr
        '
        Me.lblOr.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblOr.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblOr.Location = New System.Drawing.Point(2, 253)
        Me.lblOr.Name = "lblOr"
        Me.lblOr.Size = New System.Drawing.Size(85, 20)
        Me.lblOr.TabIndex = 48
        Me.lblOr.Text = "or"
        Me.lblOr.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'lblOn
        '
        Me.lblOn.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblOn.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblOn.Location = New System.Drawing.Point(2, 205)
        Me.lblOn.Name = "lblOn"
        Me.lblOn.Size = New System.Drawing.Size(85, 20)
        Me.lblOn.TabIndex = 47
        Me.lblOn.Text = "on"
        Me.lblOn.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'LabelX2
        '
        Me.LabelX2.AutoSize = True
        '
        '
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Location = New System.Drawing.Point(158, 152)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(21, 15)
        Me.LabelX2.TabIndex = 45
        Me.LabelX2.Text = "and"
        '
        'lblTimeFrom
        '
        Me.lblTimeFrom.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblTimeFrom.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblTimeFrom.Location = New System.Drawing.Point(2, 150)
        Me.lblTimeFrom.Name = "lblTimeFrom"
        Me.lblTimeFrom.Size = New System.Drawing.Size(85, 20)
        Me.lblTimeFrom.TabIndex = 42
        Me.lblTimeFrom.Text = "between"
        Me.lblTimeFrom.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'lblInResource
        '
        Me.lblInResource.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblInResource.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblInResource.Location = New System.Drawing.Point(2, 124)
        Me.lblInResource.Name = "lblInResource"
        Me.lblInResource.Size = New System.Drawing.Size(85, 20)
        Me.lblInResource.TabIndex = 41
        Me.lblInResource.Text = "in"
        Me.lblInResource.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'LabelX1
        '
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(13, 72)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(252, 18)
        Me.LabelX1.TabIndex = 40
        Me.LabelX1.Text = "Search Criteria"
        '
        'txtSearchFor
        '
        Me.txtSearchFor.Border.Class = "TextBoxBorder"
        Me.txtSearchFor.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtSearchFor.Location = New System.Drawing.Point(93, 96)
        Me.txtSearchFor.Name = "txtSearchFor"
        Me.txtSearchFor.Size = New System.Drawing.Size(220, 20)
        Me.txtSearchFor.TabIndex = 39
        '
        'lblSearchResults
        '
        '
        '
        '
        Me.lblSearchResults.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblSearchResults.Location = New System.Drawing.Point(334, 72)
        Me.lblSearchResults.Name = "lblSearchResults"
        Me.lblSearchResults.Size = New System.Drawing.Size(252, 18)
        Me.lblSearchResults.TabIndex = 38
        Me.lblSearchResults.Text = "Search Results"
        '
        'frmLogViewerSearchForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(992, 567)
        Me.Controls.Add(Me.PanelEx1)
        Me.DoubleBuffered = True
        Me.EnableGlass = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmLogViewerSearchForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Taltetra LogViewer - Search"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.tvResults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelEx1.ResumeLayout(False)
        Me.PanelEx1.PerformLayout()
        Me.HeaderPanel.ResumeLayout(False)
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblSearchFor As DevComponents.DotNetBar.LabelX
    Friend WithEvents ComboBox_dates As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents ComboBox_dateFrom As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents Label3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents ComboBox_dateTo As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Button_search As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Label7 As DevComponents.DotNetBar.LabelX
    Friend WithEvents ComboBox_searchIn As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents tvResults As DevComponents.AdvTree.AdvTree
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents ColumnHeader1 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader2 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader3 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader4 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader5 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader6 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents lblSearchResults As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtSearchFor As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents lblTimeFrom As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblInResource As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents chkBetweenTheDates As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkOneDate As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents lblOr As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblOn As DevComponents.DotNetBar.LabelX
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents chkExact As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkContains As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents ComboItem1 As DevComponents.Editors.ComboItem
    Friend WithEvents HeaderPanel As DevComponents.DotNetBar.PanelEx
    Friend WithEvents lblDescription As DevComponents.DotNetBar.LabelX
    Friend WithEvents PICDescription As System.Windows.Forms.PictureBox
    Friend WithEvents txtEndTime As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents txtStartTime As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents ComboItem2 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem3 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem4 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem5 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem6 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem7 As DevComponents.Editors.ComboItem
    Friend WithEvents btnExport As DevComponents.DotNetBar.ButtonX
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
End Class
