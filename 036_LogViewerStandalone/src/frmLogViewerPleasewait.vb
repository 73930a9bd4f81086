''' <summary>
''' Wait dialog whose label and Cancel button get localized text on Load; Cancel sets
''' FrmLogViewerMain.WorkerThread to Nothing and closes the dialog, and the button is hidden for the
''' computer-usage case.
''' </summary>
Public Class frmLogViewerPleasewait

    ''' <summary>
    ''' Read only in the Shown handler, so it must be set before the form is shown; the default
    ''' False leaves Cancel visible.
    ''' </summary>
    Public ForComputerUsageForm As Boolean = False

    Public Sub New()
        InitializeComponent()
        AddHandler Me.FormClosed, AddressOf frmLogViewerPleasewait_FormClosed
    End Sub

    Private Sub frmLogViewerPleasewait_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        lblPleasewait.Text = myLanguageResources.GetPhrase("Please wait ...", Nothing)
        btnCancel.Text = myLanguageResources.GetPhrase("Cancel", Nothing)

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' The main form's reference is cleared before Close.
        FrmLogViewerMain.WorkerThread = Nothing
        Me.Close()
    End Sub


    ''' <summary>
    ''' 28.05.2019
    ''' Is the user clicks on the lable, do nothing.
    ''' Do not let the program CRASH!
    ''' </summary>
    Private Sub lblPleasewait_Click(sender As System.Object, e As System.EventArgs) Handles lblPleasewait.Click

    End Sub


    Private Sub frmLogViewerPleasewait_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)

    End Sub

    Private Sub frmLogViewerPleasewait_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If Me.ForComputerUsageForm = True Then
            btnCancel.Visible = False
        End If
    End Sub

End Class
