<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FRMSendFile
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
        Me.components = New System.ComponentModel.Container
        Me.lblSendProgress = New DevComponents.DotNetBar.LabelX
        Me.GroupPanel2 = New DevComponents.DotNetBar.Controls.GroupPanel
        Me.chkRunAsLoggedInuser = New DevComponents.DotNetBar.Controls.CheckBoxX
        Me.chkRunAsOtherUser = New DevComponents.DotNetBar.Controls.CheckBoxX
        Me.txtUsername = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.txtPassword = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.lblSendOptions = New DevComponents.DotNetBar.LabelX
        Me.btnSend = New DevComponents.DotNetBar.ButtonX
        Me.GroupPanel1 = New DevComponents.DotNetBar.Controls.GroupPanel
        Me.chkHomefolder = New DevComponents.DotNetBar.Controls.CheckBoxX
        Me.chkFileLocation = New DevComponents.DotNetBar.Controls.CheckBoxX
        Me.txtSaveto = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.txtCommandParams = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.PBSend = New DevComponents.DotNetBar.Controls.ProgressBarX
        Me.HeaderPanel = New DevComponents.DotNetBar.PanelEx
        Me.lblDescription = New DevComponents.DotNetBar.LabelX
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.chkRunAfterSend = New DevComponents.DotNetBar.Controls.CheckBoxX
        Me.lblSendFileHeader = New DevComponents.DotNetBar.LabelX
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx
        Me.btnChooserSelect = New DevComponents.DotNetBar.ButtonX
        Me.FileFolderBrowser1 = New TaltetraControlLibrary.FileFolderBrowser
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX
        Me.ButtonX1 = New DevComponents.DotNetBar.ButtonX
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX
        Me.StyleManager1 = New DevComponents.DotNetBar.StyleManager(Me.components)
        Me.GroupPanel2.SuspendLayout()
        Me.GroupPanel1.SuspendLayout()
        Me.HeaderPanel.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelEx1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblSendProgress
        '
        Me.lblSendProgress.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSendProgress.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblSendProgress.Location = New System.Drawing.Point(311, 340)
        Me.lblSendProgress.Name = "lblSendProgress"
        Me.lblSendProgress.Size = New System.Drawing.Size(192, 18)
        Me.lblSendProgress.TabIndex = 19
        Me.lblSendProgress.Text = "Send Progress:"
        Me.lblSendProgress.Visible = False
        '
        'GroupPanel2
        '
        Me.GroupPanel2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.GroupPanel2.CanvasColor = System.Drawing.Color.Transparent
        Me.GroupPanel2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel2.Controls.Add(Me.chkRunAsLoggedInuser)
        Me.GroupPanel2.Controls.Add(Me.chkRunAsOtherUser)
        Me.GroupPanel2.Controls.Add(Me.txtUsername)
        Me.GroupPanel2.Controls.Add(Me.txtPassword)
        Me.GroupPanel2.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanel2.DrawTitleBox = False
        Me.GroupPanel2.Enabled = False
        Me.GroupPanel2.Location = New System.Drawing.Point(8, 111)
        Me.GroupPanel2.Name = "GroupPanel2"
        Me.GroupPanel2.Size = New System.Drawing.Size(350, 94)
        '
        '
        '
        Me.GroupPanel2.Style.BackColor = System.Drawing.Color.Transparent
        Me.GroupPanel2.Style.BackColor2 = System.Drawing.Color.Transparent
        Me.GroupPanel2.Style.BackColorGradientAngle = 90
        Me.GroupPanel2.Style.BorderBottomWidth = 1
        Me.GroupPanel2.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanel2.Style.BorderLeftWidth = 1
        Me.GroupPanel2.Style.BorderRightWidth = 1
        Me.GroupPanel2.Style.BorderTopWidth = 1
        Me.GroupPanel2.Style.CornerDiameter = 4
        Me.GroupPanel2.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.GroupPanel2.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.GroupPanel2.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanel2.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        '
        '
        '
        Me.GroupPanel2.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.GroupPanel2.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel2.TabIndex = 18
        '
        'chkRunAsLoggedInuser
        '
        Me.chkRunAsLoggedInuser.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.chkRunAsLoggedInuser.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkRunAsLoggedInuser.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.chkRunAsLoggedInuser.Checked = True
        Me.chkRunAsLoggedInuser.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRunAsLoggedInuser.CheckValue = "Y"
        Me.chkRunAsLoggedInuser.Location = New System.Drawing.Point(0, -1)
        Me.chkRunAsLoggedInuser.Name = "chkRunAsLoggedInuser"
        Me.chkRunAsLoggedInuser.Size = New System.Drawing.Size(329, 16)
        Me.chkRunAsLoggedInuser.TabIndex = 5
        Me.chkRunAsLoggedInuser.Text = "Perform operation as logged in user"
        '
        'chkRunAsOtherUser
        '
        Me.chkRunAsOtherUser.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.chkRunAsOtherUser.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkRunAsOtherUser.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.chkRunAsOtherUser.Location = New System.Drawing.Point(0, 20)
        Me.chkRunAsOtherUser.Name = "chkRunAsOtherUser"
        Me.chkRunAsOtherUser.Size = New System.Drawing.Size(329, 18)
        Me.chkRunAsOtherUser.TabIndex = 6
        Me.chkRunAsOtherUser.Text = "Perform operation as:"
        '
        'txtUsername
        '
        Me.txtUsername.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtUsername.Border.Class = "TextBoxBorder"
        Me.txtUsername.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtUsername.Enabled = False
        Me.txtUsername.Location = New System.Drawing.Point(19, 41)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(298, 20)
        Me.txtUsername.TabIndex = 7
        Me.txtUsername.WatermarkText = "Domain\Username"
        '
        'txtPassword
        '
        Me.txtPassword.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtPassword.Border.Class = "TextBoxBorder"
        Me.txtPassword.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtPassword.Enabled = False
        Me.txtPassword.Location = New System.Drawing.Point(19, 67)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.txtPassword.Size = New System.Drawing.Size(298, 20)
        Me.txtPassword.TabIndex = 8
        Me.txtPassword.UseSystemPasswordChar = True
        Me.txtPassword.WatermarkText = "Password"
        '
        'lblSendOptions
        '
        Me.lblSendOptions.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.lblSendOptions.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblSendOptions.Location = New System.Drawing.Point(2, 3)
        Me.lblSendOptions.Name = "lblSendOptions"
        Me.lblSendOptions.Size = New System.Drawing.Size(290, 23)
        Me.lblSendOptions.TabIndex = 9
        Me.lblSendOptions.Text = "Send Options:"
        '
        'btnSend
        '
        Me.btnSend.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSend.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnSend.Location = New System.Drawing.Point(243, 264)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(82, 21)
        Me.btnSend.TabIndex = 10
        Me.btnSend.Text = "Send"
        '
        'GroupPanel1
        '
        Me.GroupPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.GroupPanel1.CanvasColor = System.Drawing.Color.Transparent
        Me.GroupPanel1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.GroupPanel1.Controls.Add(Me.chkHomefolder)
        Me.GroupPanel1.Controls.Add(Me.chkFileLocation)
        Me.GroupPanel1.DisabledBackColor = System.Drawing.Color.Empty
        Me.GroupPanel1.DrawTitleBox = False
        Me.GroupPanel1.Location = New System.Drawing.Point(5, 29)
        Me.GroupPanel1.Name = "GroupPanel1"
        Me.GroupPanel1.Size = New System.Drawing.Size(350, 46)
        '
        '
        '
        Me.GroupPanel1.Style.BackColor = System.Drawing.Color.Transparent
        Me.GroupPanel1.Style.BackColor2 = System.Drawing.Color.Transparent
        Me.GroupPanel1.Style.BackColorGradientAngle = 90
        Me.GroupPanel1.Style.BorderBottomWidth = 1
        Me.GroupPanel1.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.GroupPanel1.Style.BorderLeftWidth = 1
        Me.GroupPanel1.Style.BorderRightWidth = 1
        Me.GroupPanel1.Style.BorderTopWidth = 1
        Me.GroupPanel1.Style.CornerDiameter = 4
        Me.GroupPanel1.Style.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
        Me.GroupPanel1.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.GroupPanel1.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.GroupPanel1.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        '
        '
        '
        Me.GroupPanel1.StyleMouseDown.CornerType = DevComponents.DotNetBar.eCornerType.Square
        '
        '
        '
        Me.GroupPanel1.StyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.GroupPanel1.TabIndex = 16
        '
        'chkHomefolder
        '
        Me.chkHomefolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.chkHomefolder.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkHomefolder.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.chkHomefolder.Checked = True
        Me.chkHomefolder.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkHomefolder.CheckValue = "Y"
        Me.chkHomefolder.Location = New System.Drawing.Point(3, 3)
        Me.chkHomefolder.Name = "chkHomefolder"
        Me.chkHomefolder.Size = New System.Drawing.Size(329, 16)
        Me.chkHomefolder.TabIndex = 1
        Me.chkHomefolder.Text = "Save file to users 'My Documents' (under TaltetraDownloads)"
        '
        'chkFileLocation
        '
        Me.chkFileLocation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.chkFileLocation.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkFileLocation.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.chkFileLocation.Location = New System.Drawing.Point(3, 25)
        Me.chkFileLocation.Name = "chkFileLocation"
        Me.chkFileLocation.Size = New System.Drawing.Size(329, 16)
        Me.chkFileLocation.TabIndex = 2
        Me.chkFileLocation.Text = "Save file to the following location:"
        '
        'txtSaveto
        '
        Me.txtSaveto.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtSaveto.Border.Class = "TextBoxBorder"
        Me.txtSaveto.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtSaveto.Enabled = False
        Me.txtSaveto.Location = New System.Drawing.Point(27, 74)
        Me.txtSaveto.Name = "txtSaveto"
        Me.txtSaveto.Size = New System.Drawing.Size(298, 20)
        Me.txtSaveto.TabIndex = 3
        Me.txtSaveto.WatermarkText = "e.g - H:\ (the users Home Drive)"
        '
        'txtCommandParams
        '
        Me.txtCommandParams.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtCommandParams.Border.Class = "TextBoxBorder"
        Me.txtCommandParams.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtCommandParams.Enabled = False
        Me.txtCommandParams.Location = New System.Drawing.Point(27, 234)
        Me.txtCommandParams.Name = "txtCommandParams"
        Me.txtCommandParams.Size = New System.Drawing.Size(298, 20)
        Me.txtCommandParams.TabIndex = 9
        Me.txtCommandParams.WatermarkText = "Extra Parameters ( e.g- /q )"
        '
        'PBSend
        '
        Me.PBSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.PBSend.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.PBSend.Location = New System.Drawing.Point(335, 364)
        Me.PBSend.Name = "PBSend"
        Me.PBSend.Size = New System.Drawing.Size(299, 20)
        Me.PBSend.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.PBSend.TabIndex = 5
        Me.PBSend.TextVisible = True
        Me.PBSend.Visible = False
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        '
        '
        '
        Me.HeaderPanel.CanvasColor = System.Drawing.SystemColors.Control
        Me.HeaderPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.HeaderPanel.Controls.Add(Me.lblDescription)
        Me.HeaderPanel.Controls.Add(Me.PictureBox1)
        Me.HeaderPanel.DisabledBackColor = System.Drawing.Color.Empty
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Name = "HeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(679, 65)
        '
        '
        '
        Me.HeaderPanel.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.HeaderPanel.Style.BackColor1.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackColor2.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.Right
        Me.HeaderPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.HeaderPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.HeaderPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.HeaderPanel.Style.GradientAngle = 90
        Me.HeaderPanel.TabIndex = 26
        '
        'lblDescription
        '
        Me.lblDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDescription.Location = New System.Drawing.Point(48, 0)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.PaddingBottom = 3
        Me.lblDescription.PaddingLeft = 3
        Me.lblDescription.PaddingRight = 3
        Me.lblDescription.PaddingTop = 3
        Me.lblDescription.Size = New System.Drawing.Size(631, 65)
        Me.lblDescription.TabIndex = 40
        Me.lblDescription.Text = "This feature allows you to send a file to all the users selected."
        Me.lblDescription.WordWrap = True
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Left
        Me.PictureBox1.Image = Global.DorbeRo.My.Resources.Resources.action_send_file
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 65)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.PictureBox1.TabIndex = 1
        Me.PictureBox1.TabStop = False
        '
        'chkRunAfterSend
        '
        Me.chkRunAfterSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.chkRunAfterSend.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkRunAfterSend.Location = New System.Drawing.Point(8, 214)
        Me.chkRunAfterSend.Name = "chkRunAfterSend"
        Me.chkRunAfterSend.Size = New System.Drawing.Size(329, 15)
        Me.chkRunAfterSend.TabIndex = 4
        Me.chkRunAfterSend.Text = "Run the file after sending"
        '
        'lblSendFileHeader
        '
        Me.lblSendFileHeader.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblSendFileHeader.Location = New System.Drawing.Point(12, 71)
        Me.lblSendFileHeader.Name = "lblSendFileHeader"
        Me.lblSendFileHeader.Size = New System.Drawing.Size(290, 23)
        Me.lblSendFileHeader.TabIndex = 4
        Me.lblSendFileHeader.Text = "Select File to send:"
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.btnChooserSelect)
        Me.PanelEx1.Controls.Add(Me.FileFolderBrowser1)
        Me.PanelEx1.Controls.Add(Me.lblSendProgress)
        Me.PanelEx1.Controls.Add(Me.PBSend)
        Me.PanelEx1.Controls.Add(Me.lblSendFileHeader)
        Me.PanelEx1.Controls.Add(Me.Panel1)
        Me.PanelEx1.Controls.Add(Me.Panel2)
        Me.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(679, 407)
        '
        '
        '
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 27
        '
        'btnChooserSelect
        '
        Me.btnChooserSelect.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnChooserSelect.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnChooserSelect.Location = New System.Drawing.Point(283, 430)
        Me.btnChooserSelect.Name = "btnChooserSelect"
        Me.btnChooserSelect.Size = New System.Drawing.Size(82, 21)
        Me.btnChooserSelect.TabIndex = 25
        Me.btnChooserSelect.Text = "Send"
        Me.btnChooserSelect.Visible = False
        '
        'FileFolderBrowser1
        '
        Me.FileFolderBrowser1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FileFolderBrowser1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FileFolderBrowser1.IncludeFiles = False
        Me.FileFolderBrowser1.Location = New System.Drawing.Point(12, 97)
        Me.FileFolderBrowser1.Multiselect = True
        Me.FileFolderBrowser1.MultiselectRule = DevComponents.AdvTree.eMultiSelectRule.AllNodes
        Me.FileFolderBrowser1.Name = "FileFolderBrowser1"
        Me.FileFolderBrowser1.Size = New System.Drawing.Size(291, 287)
        Me.FileFolderBrowser1.TabIndex = 20
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.lblSendOptions)
        Me.Panel1.Controls.Add(Me.chkRunAfterSend)
        Me.Panel1.Controls.Add(Me.GroupPanel2)
        Me.Panel1.Controls.Add(Me.txtSaveto)
        Me.Panel1.Controls.Add(Me.txtCommandParams)
        Me.Panel1.Controls.Add(Me.btnSend)
        Me.Panel1.Controls.Add(Me.GroupPanel1)
        Me.Panel1.Location = New System.Drawing.Point(309, 74)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(359, 294)
        Me.Panel1.TabIndex = 24
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.Controls.Add(Me.LabelX1)
        Me.Panel2.Controls.Add(Me.ButtonX1)
        Me.Panel2.Controls.Add(Me.LabelX2)
        Me.Panel2.Location = New System.Drawing.Point(309, 74)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(358, 303)
        Me.Panel2.TabIndex = 23
        '
        'LabelX1
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Location = New System.Drawing.Point(6, 3)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(290, 23)
        Me.LabelX1.TabIndex = 9
        Me.LabelX1.Text = "Install MAC Software"
        '
        'ButtonX1
        '
        Me.ButtonX1.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX1.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.ButtonX1.Location = New System.Drawing.Point(255, 268)
        Me.ButtonX1.Name = "ButtonX1"
        Me.ButtonX1.Size = New System.Drawing.Size(82, 21)
        Me.ButtonX1.TabIndex = 10
        Me.ButtonX1.Text = "Send"
        '
        'LabelX2
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Location = New System.Drawing.Point(6, 32)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(331, 226)
        Me.LabelX2.TabIndex = 11
        Me.LabelX2.TextLineAlignment = System.Drawing.StringAlignment.Near
        Me.LabelX2.WordWrap = True
        '
        'StyleManager1
        '
        Me.StyleManager1.ManagerColorTint = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.StyleManager1.ManagerStyle = DevComponents.DotNetBar.eStyle.Office2010Black
        '
        'FRMSendFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(679, 407)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Controls.Add(Me.PanelEx1)
        Me.DoubleBuffered = True
        Me.EnableGlass = False
        Me.Name = "FRMSendFile"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Taltetra Console - Send File"
        Me.GroupPanel2.ResumeLayout(False)
        Me.GroupPanel1.ResumeLayout(False)
        Me.HeaderPanel.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelEx1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PBSend As DevComponents.DotNetBar.Controls.ProgressBarX
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents FileFolderBrowser1 As TaltetraControlLibrary.FileFolderBrowser
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents StyleManager1 As DevComponents.DotNetBar.StyleManager
    Private WithEvents lblSendProgress As DevComponents.DotNetBar.LabelX
    Private WithEvents GroupPanel2 As DevComponents.DotNetBar.Controls.GroupPanel
    Private WithEvents chkRunAsLoggedInuser As DevComponents.DotNetBar.Controls.CheckBoxX
    Private WithEvents chkRunAsOtherUser As DevComponents.DotNetBar.Controls.CheckBoxX
    Private WithEvents lblSendOptions As DevComponents.DotNetBar.LabelX
    Private WithEvents btnSend As DevComponents.DotNetBar.ButtonX
    Private WithEvents GroupPanel1 As DevComponents.DotNetBar.Controls.GroupPanel
    Private WithEvents chkHomefolder As DevComponents.DotNetBar.Controls.CheckBoxX
    Private WithEvents chkFileLocation As DevComponents.DotNetBar.Controls.CheckBoxX
    Private WithEvents txtSaveto As DevComponents.DotNetBar.Controls.TextBoxX
    Private WithEvents txtCommandParams As DevComponents.DotNetBar.Controls.TextBoxX
    Private WithEvents txtPassword As DevComponents.DotNetBar.Controls.TextBoxX
    Private WithEvents HeaderPanel As DevComponents.DotNetBar.PanelEx
    Private WithEvents lblDescription As DevComponents.DotNetBar.LabelX
    Private WithEvents txtUsername As DevComponents.DotNetBar.Controls.TextBoxX
    Private WithEvents chkRunAfterSend As DevComponents.DotNetBar.Controls.CheckBoxX
    Private WithEvents lblSendFileHeader As DevComponents.DotNetBar.LabelX
    Private WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Private WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Private WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Private WithEvents ButtonX1 As DevComponents.DotNetBar.ButtonX
    Private WithEvents btnChooserSelect As DevComponents.DotNetBar.ButtonX
End Class
