''' <summary>
''' Shows the acceptable use policy as RTF and asks the user to accept or refuse it. Both buttons
''' pass the choice to thisParent.m_aup.RemoveAUP and then close the form. Once the form is shown, a
''' timer keeps reapplying TopMost until closing stops it. After closing, the form either sends
''' UTILSDONE over the named pipe or calls KillParent, depending on CheckIfCanKillUtils.
''' </summary>
Public Class frmAUP

    Private m_Accepted As Boolean = False

    Public Sub New()
        InitializeComponent()
        AddHandler Me.FormClosed, AddressOf frmAUP_FormClosed
        AddHandler Me.FormClosing, AddressOf frmAUP_FormClosing
        AddHandler tmrTopMost.Tick, AddressOf tmrTopMost_Tick
    End Sub

    Public Sub SetAUPText(ByVal p_Text As String)

        ' The text must be RTF markup; plain text assigned to Rtf raises an exception.
        rtxtAup.Rtf = p_Text

    End Sub

    Private Sub frmAUP_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.Alt And e.KeyValue = 115 Then e.Handled = True 'Alt-F4 disabled
    End Sub

    Private Sub frmAUP_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        lblDoYouAccept.Text = LanguageResources.GetPhrase("Do you accept the Acceptable Use Policy?", Nothing)
        btnYes.Text = LanguageResources.GetPhrase("Yes", Nothing)
        btnNo.Text = LanguageResources.GetPhrase("No", Nothing)
    End Sub

    Private Sub frmAUP_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' The timer starts only once the window is displayed, so each tick can put it back on top.
        tmrTopMost.Start()
    End Sub

    Private Sub btnYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYes.Click

        Try

            ' m_Accepted is set only if this call returns; any exception is reported and the form
            ' stays open.
            thisParent.m_aup.RemoveAUP(True)
            m_Accepted = True

        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return
        End Try

        Me.Close()

    End Sub

    Private Sub tmrTopMost_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.TopMost = True
    End Sub

    Private Sub frmAUP_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        ' Stopping the timer here, before FormClosed runs, keeps ticks from touching a closing
        ' form.
        tmrTopMost.Stop()
    End Sub

    ''' <summary>
    ''' Tells the client the utilities are done, or closes them, as the broadcast screen does.
    ''' </summary>
    Private Sub frmAUP_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        If thisParent Is Nothing Then Exit Sub
        If thisParent.CheckIfCanKillUtils("AUP") Then
            ' The pipe name is "IMPERONPC" followed by the session id, so session 2 gives
            ' "IMPERONPC2".
            myNamedPipe.SendMessageToPipeServer("IMPERONPC" & TaltetraCommon.clsCreateProcess.GetSessionIdOfApplication, "UTILSDONE", False)
        Else
            thisParent.KillParent("AUP")
        End If
    End Sub

    Private Sub btnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNo.Click
        m_Accepted = False
        ' No Try here, so an exception from RemoveAUP skips Close and leaves the form open.
        thisParent.m_aup.RemoveAUP(False)
        Me.Close()
    End Sub
End Class
