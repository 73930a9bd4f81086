' Keeps one shared PackageDiscovery, which is created and filled when the form loads, and hides
' the form once it is shown. Each action button takes the first space-separated word of the
' selected list entry and asks that shared instance to launch, terminate, register or unregister
' it.
Imports TaltetraCommon

''' <summary>
''' hidden form that discovers the available apps
''' </summary>
Public Class Form1

    ''' <summary>
    ''' This is shared across all Form1 instances and stays Nothing until Form1_Load assigns it.
    ''' </summary>
    Private Shared m_packageDiscovery As PackageDiscovery

    Public Shared Property PackageDiscovery() As PackageDiscovery
        Get
            Return m_packageDiscovery
        End Get
        Set(value As PackageDiscovery)
            m_packageDiscovery = value
        End Set
    End Property


    Public Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' For example, "pkg 1.0" yields "pkg". An empty selection yields an empty string, because
        ' Split always returns at least one element.
        PackageDiscovery.PerformActionOnMetroApp(ListBox1.Text.Split(New Char() {" "c})(0), MetroPackage.AppAction.LAUNCH)

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        PackageDiscovery.PerformActionOnMetroApp(ListBox1.Text.Split(New Char() {" "c})(0), MetroPackage.AppAction.TERMINATE)

    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        PackageDiscovery.PerformActionOnMetroApp(ListBox1.Text.Split(New Char() {" "c})(0), MetroPackage.AppAction.REGISTER)

    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        PackageDiscovery.PerformActionOnMetroApp(ListBox1.Text.Split(New Char() {" "c})(0), MetroPackage.AppAction.UNREGISTER)

    End Sub


    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Load the Metro Applications Packages only
        Try
            ListBox1.Items.Clear()
            m_packageDiscovery = New PackageDiscovery()
            ' If construction or discovery throws, the whole application exits.
            m_packageDiscovery.DiscoverPackages()

        Catch ex As Exception
            Application.Exit()
        End Try

    End Sub

    Private Sub Form1_Show(sender As Object, e As EventArgs) Handles MyBase.Shown
        Hide()
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs)
        ' The pipe name is the fixed prefix plus the current session id, and the message ends with
        ' Chr(1).
        PackageDiscovery.namedPipe.SendMessageToPipeServer("TaltetraNPmet" & clsCreateProcess.GetSessionIdOfApplication(), "UNBLOCKALL" & Chr(1), False)
    End Sub
End Class
