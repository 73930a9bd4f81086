''' <summary>
''' Hosts the service logic in a window: loading starts its check timer, and Button1 runs one check
''' round immediately.
''' </summary>
Public Class Form1
    Private svc As New Service1()

    Private Sub Button1_Click(sender As Object, e As EventArgs) _
        Handles Button1.Click
        svc.FormCheckProcesses()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        svc.FormStart()
    End Sub
End Class
