' Declares the designer-generated half of a DotNetBar Office 2007 styled form: tree views with
' their column headers and connectors, print documents, a context menu, an export button, a save
' dialog and a timer. Each control is held in a WithEvents field so Handles clauses can bind to
' it. Dispose releases the designer component container before the base form cleans up.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FrmLogViewerMain
    Inherits DevComponents.DotNetBar.Office2007Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The container is disposed only on explicit disposal, not on the finalizer path where
            ' disposing is False, and only if it was ever created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Placed in Finally so the base form still releases its handle and child controls even
            ' if disposing the container throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' With WithEvents, assigning a new instance to this field moves any Handles-bound handlers
    ''' from the old tree to the new one.
    ''' </summary>
    Friend WithEvents tvWebsites As DevComponents.AdvTree.AdvTree
    Friend WithEvents ColumnHeader18 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader19 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents NodeConnector5 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle5 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents tvDeletedFiles As DevComponents.AdvTree.AdvTree
    Friend WithEvents ColumnHeader25 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader26 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents NodeConnector7 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle7 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents tmrResizeTreeviews As System.Windows.Forms.Timer
    Friend WithEvents PictureBox_violation As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' Each print document has its own page settings and PrintPage event, so entries and violations
    ''' print independently.
    ''' </summary>
    Friend WithEvents PrintDocument_entries As System.Drawing.Printing.PrintDocument
    Friend WithEvents PrintDocument_violations As System.Drawing.Printing.PrintDocument
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents GroupPanel1 As DevComponents.DotNetBar.Controls.GroupPanel
    Friend WithEvents lblLogs As DevComponents.DotNetBar.LabelX
    Friend WithEvents Node1 As DevComponents.AdvTree.Node
    Friend WithEvents btnExport As DevComponents.DotNetBar.ButtonX
    Friend WithEvents ColumnHeader10 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents btnViewImage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColumnHeader11 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader15 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents StyleManager1 As DevComponents.DotNetBar.StyleManager

    ''' <summary>
    ''' Not a designer control and not in components, so the Dispose above neither stops nor
    ''' releases this thread.
    ''' </summary>
    Private m_WorkerThread As Threading.Thread

End Class
