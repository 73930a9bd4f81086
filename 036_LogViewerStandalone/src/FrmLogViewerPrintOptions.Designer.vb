Imports DevComponents.DotNetBar

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLogViewerPrintOptions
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
        Me.Button_ok = New DevComponents.DotNetBar.ButtonX()
        Me.Button_cancel = New DevComponents.DotNetBar.ButtonX()
        Me.CheckBox_windowCaptions = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.CheckBox_Applications = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.CheckBox_DeletedFiles = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.CheckBox_PrintedDocs = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.CheckBox_URLs = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.CheckBox_Violations = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.HeaderPanel = New DevComponents.DotNetBar.PanelEx()
        Me.lblDescription = New DevComponents.DotNetBar.LabelX()
        Me.PICDescription = New System.Windows.Forms.PictureBox()
        Me.PanelEx1.SuspendLayout()
        Me.HeaderPanel.SuspendLayout()
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Button_ok
        '
        Me.Button_ok.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.Button_ok.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.Button_ok.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button_ok.Location = New System.Drawing.Point(111, 235)
        Me.Button_ok.Name = "Button_ok"
        Me.Button_ok.Size = New System.Drawing.Size(75, 23)
        Me.Button_ok.TabIndex = 0
        Me.Button_ok.Text = "OK"
        '
        'Button_cancel
        '
        Me.Button_cancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.Button_cancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.Button_cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button_cancel.Location = New System.Drawing.Point(192, 235)
        Me.Button_cancel.Name = "Button_cancel"
        Me.Button_cancel.Size = New System.Drawing.Size(75, 23)
        Me.Button_cancel.TabIndex = 1
        Me.Button_cancel.Text = "Cancel"
        '
        'CheckBox_windowCaptions
        '
        Me.CheckBox_windowCaptions.AutoSize = True
        '
        '
        '
        Me.CheckBox_windowCaptions.BackgroundStyle.Class = ""
        Me.CheckBox_windowCaptions.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.CheckBox_windowCaptions.Checked = True
        Me.CheckBox_windowCaptions.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_windowCaptions.CheckValue = "Y"
        Me.CheckBox_windowCaptions.Location = New System.Drawing.Point(32, 84)
        Me.CheckBox_windowCaptions.Name = "CheckBox_windowCaptions"
        Me.CheckBox_windowCaptions.Size = New System.Drawing.Size(108, 15)
        Me.CheckBox_windowCaptions.TabIndex = 2
        Me.CheckBox_windowCaptions.Text = "Window Captions"
        '
        'CheckBox_Applications
        '
        Me.CheckBox_Applications.AutoSize = True
        '
        '
        '
        Me.CheckBox_Applications.BackgroundStyle.Class = ""
        Me.CheckBox_Applications.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.CheckBox_Applications.Checked = True
        Me.CheckBox_Applications.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_Applications.CheckValue = "Y"
        Me.CheckBox_Applications.Location = New System.Drawing.Point(32, 107)
        Me.CheckBox_Applications.Name = "CheckBox_Applications"
        Me.CheckBox_Applications.Size = New System.Drawing.Size(82, 15)
        Me.CheckBox_Applications.TabIndex = 3
        Me.CheckBox_Applications.Text = "Applications"
        '
        'CheckBox_DeletedFiles
        '
        Me.CheckBox_DeletedFiles.AutoSize = True
        '
        '
        '
        Me.CheckBox_DeletedFiles.BackgroundStyle.Class = ""
        Me.CheckBox_DeletedFiles.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.CheckBox_DeletedFiles.Checked = True
        Me.CheckBox_DeletedFiles.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_DeletedFiles.CheckValue = "Y"
        Me.CheckBox_DeletedFiles.Location = New System.Drawing.Point(32, 130)
        Me.CheckBox_DeletedFiles.Name = "CheckBox_DeletedFiles"
        Me.CheckBox_DeletedFiles.Size = New System.Drawing.Size(87, 15)
        Me.CheckBox_DeletedFiles.TabIndex = 4
        Me.CheckBox_DeletedFiles.Text = "Deleted Files"
        '
        'CheckBox_PrintedDocs
        '
        Me.CheckBox_PrintedDocs.AutoSize = True
        '
        '
        '
        Me.CheckBox_PrintedDocs.BackgroundStyle.Class = ""
        Me.CheckBox_PrintedDocs.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.CheckBox_PrintedDocs.Checked = True
        Me.CheckBox_PrintedDocs.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_PrintedDocs.CheckValue = "Y"
        Me.CheckBox_PrintedDocs.Location = New System.Drawing.Point(34, 151)
        Me.CheckBox_PrintedDocs.Name = "CheckBox_PrintedDocs"
        Me.CheckBox_PrintedDocs.Size = New System.Drawing.Size(85, 15)
        Me.CheckBox_PrintedDocs.TabIndex = 5
        Me.CheckBox_PrintedDocs.Text = "Printed Docs"
        '
        'CheckBox_URLs
        '
        Me.CheckBox_URLs.AutoSize = True
        '
        '
        '
        Me.CheckBox_URLs.BackgroundStyle.Class = ""
        Me.CheckBox_URLs.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.CheckBox_URLs.Checked = True
        Me.CheckBox_URLs.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_URLs.CheckValue = "Y"
        Me.CheckBox_URLs.Location = New System.Drawing.Point(34, 174)
        Me.CheckBox_URLs.Name = "CheckBox_URLs"
        Me.CheckBox_URLs.Size = New System.Drawing.Size(50, 15)
        Me.CheckBox_URLs.TabIndex = 6
        Me.CheckBox_URLs.Text = "URLs"
        '
        'CheckBox_Violations
        '
        Me.CheckBox_Violations.AutoSize = True
        '
        '
        '
        Me.CheckBox_Violations.BackgroundStyle.Class = ""
        Me.CheckBox_Violations.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.CheckBox_Violations.Checked = True
        Me.CheckBox_Violations.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_Violations.CheckValue = "Y"
        Me.CheckBox_Violations.Location = New System.Drawing.Point(34, 197)
        Me.CheckBox_Violations.Name = "CheckBox_Violations"
        Me.CheckBox_Violations.Size = New System.Drawing.Size(70, 15)
        Me.CheckBox_Violations.TabIndex = 7
        Me.CheckBox_Violations.Text = "Captures"
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.HeaderPanel)
        Me.PanelEx1.Controls.Add(Me.CheckBox_Violations)
        Me.PanelEx1.Controls.Add(Me.CheckBox_windowCaptions)
        Me.PanelEx1.Controls.Add(Me.CheckBox_URLs)
        Me.PanelEx1.Controls.Add(Me.Button_ok)
        Me.PanelEx1.Controls.Add(Me.CheckBox_PrintedDocs)
        Me.PanelEx1.Controls.Add(Me.Button_cancel)
        Me.PanelEx1.Controls.Add(Me.CheckBox_DeletedFiles)
        Me.PanelEx1.Controls.Add(Me.CheckBox_Applications)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(273, 266)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 8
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
        Me.HeaderPanel.Size = New System.Drawing.Size(273, 66)
        Me.HeaderPanel.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.HeaderPanel.Style.BackColor1.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackColor2.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.RightBottom
        Me.HeaderPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.HeaderPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.HeaderPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.HeaderPanel.Style.GradientAngle = 90
        Me.HeaderPanel.TabIndex = 25
        '
        'lblDescription
        '
        Me.lblDescription.AccessibleDescription = ""
        Me.lblDescription.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblDescription.BackgroundStyle.Class = ""
        Me.lblDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDescription.Location = New System.Drawing.Point(32, 0)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(241, 66)
        Me.lblDescription.TabIndex = 2
        Me.lblDescription.Text = "Print Options"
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
        'FrmLogViewerPrintOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(273, 266)
        Me.Controls.Add(Me.PanelEx1)
        Me.DoubleBuffered = True
        Me.EnableGlass = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmLogViewerPrintOptions"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Taltetra LogViewer - Print Options"
        Me.PanelEx1.ResumeLayout(False)
        Me.PanelEx1.PerformLayout()
        Me.HeaderPanel.ResumeLayout(False)
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button_ok As ButtonX
    Friend WithEvents Button_cancel As ButtonX
    Friend WithEvents CheckBox_windowCaptions As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents CheckBox_Applications As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents CheckBox_DeletedFiles As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents CheckBox_PrintedDocs As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents CheckBox_URLs As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents CheckBox_Violations As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents PanelEx1 As PanelEx
    Friend WithEvents HeaderPanel As PanelEx
    Friend WithEvents lblDescription As LabelX
    Friend WithEvents PICDescription As System.Windows.Forms.PictureBox
End Class
