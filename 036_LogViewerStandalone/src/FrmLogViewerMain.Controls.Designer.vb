Partial Class FrmLogViewerMain
	Inherits DevComponents.DotNetBar.Office2007Form

	Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx

	Friend WithEvents GroupPanel As DevComponents.DotNetBar.PanelEx

	Friend WithEvents HeaderPanel As DevComponents.DotNetBar.PanelEx

	Friend WithEvents lblDescription As DevComponents.DotNetBar.LabelX

	Friend WithEvents PICDescription As PictureBox

	Friend WithEvents PanelRight As DevComponents.DotNetBar.PanelEx

	Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX

	Friend WithEvents ExpandableSplitter1 As DevComponents.DotNetBar.ExpandableSplitter

	Friend WithEvents tvDates As DevComponents.AdvTree.AdvTree

	Friend WithEvents NodeConnector2 As DevComponents.AdvTree.NodeConnector

	Friend WithEvents ElementStyle2 As DevComponents.DotNetBar.ElementStyle

	Friend WithEvents tabs As DevComponents.DotNetBar.TabControl

	Friend WithEvents TabControlPanel1 As DevComponents.DotNetBar.TabControlPanel

	Friend WithEvents tabViolations As DevComponents.DotNetBar.TabItem

	Friend WithEvents TabControlPanel2 As DevComponents.DotNetBar.TabControlPanel

	Friend WithEvents tabWindows As DevComponents.DotNetBar.TabItem

	Friend WithEvents TabControlPanel4 As DevComponents.DotNetBar.TabControlPanel

	Friend WithEvents tabWebsites As DevComponents.DotNetBar.TabItem

	Friend WithEvents TabControlPanel3 As DevComponents.DotNetBar.TabControlPanel

	Friend WithEvents tabApplications As DevComponents.DotNetBar.TabItem

	Friend WithEvents TabControlPanel5 As DevComponents.DotNetBar.TabControlPanel

	Friend WithEvents tabPrintouts As DevComponents.DotNetBar.TabItem

	Friend WithEvents TabControlPanel6 As DevComponents.DotNetBar.TabControlPanel

	Friend WithEvents tabDeletedFiles As DevComponents.DotNetBar.TabItem

	Friend WithEvents ButtonItem2 As DevComponents.DotNetBar.ButtonItem

	Friend WithEvents panelDaySummary As Panel

	Friend WithEvents btnPrint As DevComponents.DotNetBar.ButtonX

	Friend WithEvents btnReport As DevComponents.DotNetBar.ButtonX

	Friend WithEvents btnSearch As DevComponents.DotNetBar.ButtonX

	Friend WithEvents tvViolations As DevComponents.AdvTree.AdvTree

	Friend WithEvents NodeConnector3 As DevComponents.AdvTree.NodeConnector

	Friend WithEvents ElementStyle3 As DevComponents.DotNetBar.ElementStyle

	Friend WithEvents ColumnHeader1 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader2 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader3 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader4 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader5 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader6 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader7 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents tvApplications As DevComponents.AdvTree.AdvTree

	Friend WithEvents ColumnHeader13 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader14 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader17 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents NodeConnector4 As DevComponents.AdvTree.NodeConnector

	Friend WithEvents ElementStyle4 As DevComponents.DotNetBar.ElementStyle

	Friend WithEvents tvWindows As DevComponents.AdvTree.AdvTree

	Friend WithEvents ColumnHeader8 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader9 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader12 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector

	Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle

	Friend WithEvents tvPrintouts As DevComponents.AdvTree.AdvTree

	Friend WithEvents ColumnHeader20 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader21 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader22 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader23 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents ColumnHeader24 As DevComponents.AdvTree.ColumnHeader

	Friend WithEvents NodeConnector6 As DevComponents.AdvTree.NodeConnector

	Friend WithEvents ElementStyle6 As DevComponents.DotNetBar.ElementStyle

End Class
