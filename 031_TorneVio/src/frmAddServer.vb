''' <summary>
''' Asks for a new server's name and address. OK closes with DialogResult.OK only when both are
''' filled in; servername and serverip then hold the trimmed entries.
''' </summary>
Public Class frmAddServer

    Public servername As String = ""
    Public serverip As String = ""

    Private Sub frmAddServer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtServerName.Text = ""
        txtServerIP.Text = ""
        txtServerName.Select()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If txtServerName.Text.Trim = "" OrElse txtServerIP.Text.Trim = "" Then
            DevComponents.DotNetBar.MessageBoxEx.Show(Me, "Please enter both the Server name and its IP Address", "Taltetra - Add Server", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, True)
            Exit Sub
        End If

        servername = txtServerName.Text.Trim
        serverip = txtServerIP.Text.Trim
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub
End Class
