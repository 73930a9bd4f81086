' Shows a modal dialog where the user picks which of six log categories to print. Each category
' has a Boolean field that starts False and is exposed through a matching Want property. Pressing
' OK copies all six checkbox states into the fields at once, sets the OK result and closes the
' form. The caller reads the properties after the dialog returns OK. On load, the title,
' description, checkbox and button captions are looked up through the shared language resources.
Imports DevComponents.DotNetBar

Public Class FrmLogViewerPrintOptions

    ''' <summary>
    ''' These flags change only when OK is clicked or a property setter is called. Load does not
    ''' push them into the checkboxes, so a value set before showing the dialog is still what a
    ''' getter returns after Cancel.
    ''' </summary>
    Private _bApps As Boolean = False
    Private _bWindowCaps As Boolean = False
    Private _bDeletedFiles As Boolean = False
    Private _bPrintedDocs As Boolean = False
    Private _bURLs As Boolean = False
    Private _bViolations As Boolean = False


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' The close handler is attached here by hand rather than with a Handles clause.
        AddHandler Me.FormClosed, AddressOf FrmLogViewerPrintOptions_FormClosed
    End Sub
    Public Property WantApps() As Boolean
        Get
            Return _bApps
        End Get
        Set(ByVal value As Boolean)
            _bApps = value
        End Set
    End Property
    Public Property WantWindowCaptions() As Boolean
        Get
            Return _bWindowCaps
        End Get
        Set(ByVal value As Boolean)
            _bWindowCaps = value
        End Set
    End Property
    Public Property WantDeletedFiles() As Boolean
        Get
            Return _bDeletedFiles
        End Get
        Set(ByVal value As Boolean)
            _bDeletedFiles = value
        End Set
    End Property
    Public Property WantPrintedDocs() As Boolean
        Get
            Return _bPrintedDocs
        End Get
        Set(ByVal value As Boolean)
            _bPrintedDocs = value
        End Set
    End Property
    Public Property WantURLs() As Boolean
        Get
            Return _bURLs
        End Get
        Set(ByVal value As Boolean)
            _bURLs = value
        End Set
    End Property
    Public Property WantViolations() As Boolean
        Get
            Return _bViolations
        End Get
        Set(ByVal value As Boolean)
            _bViolations = value
        End Set
    End Property

    ''' <summary>
    ''' All six flags are read before DialogResult is set, so a caller that sees OK also sees the
    ''' final selections.
    ''' </summary>
    Private Sub Button_ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_ok.Click
        _bApps = CheckBox_Applications.Checked
        _bWindowCaps = CheckBox_windowCaptions.Checked
        _bDeletedFiles = CheckBox_DeletedFiles.Checked
        _bPrintedDocs = CheckBox_PrintedDocs.Checked
        _bURLs = CheckBox_URLs.Checked
        _bViolations = CheckBox_Violations.Checked
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Nothing is copied on Cancel, so the properties keep their earlier values, which is False for
    ''' a fresh instance.
    ''' </summary>
    Private Sub Button_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_cancel.Click

    End Sub

    ''' <summary>
    ''' Each caption is fetched by its English phrase key, with Nothing as the second argument.
    ''' </summary>
    Private Sub FrmLogViewerPrintOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Taltetra - " & modMain.myLanguageResources.GetPhrase("LogViewer Options", Nothing)
        Me.lblDescription.Text = modMain.myLanguageResources.GetPhrase("Print Options", Nothing)

        Me.CheckBox_windowCaptions.Text = modMain.myLanguageResources.GetPhrase("Window Captions", Nothing)
        Me.CheckBox_Applications.Text = modMain.myLanguageResources.GetPhrase("Applications", Nothing)
        Me.CheckBox_DeletedFiles.Text = modMain.myLanguageResources.GetPhrase("Deleted Files", Nothing)
        Me.CheckBox_PrintedDocs.Text = modMain.myLanguageResources.GetPhrase("Printed Docs", Nothing)
        Me.CheckBox_URLs.Text = modMain.myLanguageResources.GetPhrase("URLs", Nothing)
        ' The Violations checkbox is captioned with the "Captures" phrase, not "Violations".
        Me.CheckBox_Violations.Text = modMain.myLanguageResources.GetPhrase("Captures", Nothing)
        Me.Button_ok.Text = modMain.myLanguageResources.GetPhrase("OK", Nothing)
        Me.Button_cancel.Text = modMain.myLanguageResources.GetPhrase("Cancel", Nothing)
    End Sub

    Private Sub FrmLogViewerPrintOptions_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)

    End Sub

    Private Sub CheckBox_windowCaptions_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_windowCaptions.CheckedChanged

    End Sub
End Class
