Imports System.IO
Imports System.Reflection
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports Xunit

Namespace TorneVio

    Public Class TorneVioTests
        Implements IDisposable

        Private ReadOnly m_OldDir As String = Environment.CurrentDirectory
        Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

        Public Sub New()
            Directory.CreateDirectory(m_Dir)
            Environment.CurrentDirectory = m_Dir
            File.WriteAllText("serverlist.txt", "lab1\10.0.0.1" & vbCrLf & "lab2\10.0.0.2")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Environment.CurrentDirectory = m_OldDir
            Directory.Delete(m_Dir, True)
        End Sub

        Private Shared Function Item(form As Form, name As String) As ButtonItem
            Return CType(form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), ButtonItem)
        End Function

        Private Shared Sub Press(dialog As Form, name As String)
            CType(dialog.Controls.Find(name, True)(0), Button).PerformClick()
        End Sub

        ' Answers the modal dialogs that open next, one action each, in order.
        Private Shared Sub AnswerDialogs(ParamArray actions() As Action(Of Form))
            Dim queue As New Queue(Of Action(Of Form))(actions)
            Dim answered As Form = Nothing
            Dim timer As New Timer With {.Interval = 20}
            AddHandler timer.Tick,
                Sub()
                    If answered IsNot Nothing AndAlso answered.Visible Then Return
                    For Each f As Form In Application.OpenForms
                        If f.Modal AndAlso f.Visible Then
                            answered = f
                            If queue.Count = 1 Then timer.Stop()
                            queue.Dequeue()(f)
                            Return
                        End If
                    Next
                End Sub
            timer.Start()
        End Sub

        Private Shared Function Tree(form As Form) As AdvTree
            Return CType(form.Controls.Find("tv", True)(0), AdvTree)
        End Function

        <Fact>
        Public Sub ServerList_AddAndDeleteAreKeptInTheFile()
            Using form As New Global.TorneVio.Form1
                form.Show()
                Assert.Equal({"lab1", "lab2"}, Tree(form).Nodes.Cast(Of Node).Select(Function(n) n.Text).ToArray())

                AnswerDialogs(Sub(d)
                                  d.Controls.Find("txtServerName", True)(0).Text = "lab3"
                                  d.Controls.Find("txtServerIP", True)(0).Text = "10.0.0.3"
                                  Press(d, "btnOK")
                              End Sub)
                Item(form, "ButtonItem3").RaiseClick()
                Assert.Equal("lab1\10.0.0.1" & vbCrLf & "lab2\10.0.0.2" & vbCrLf & "lab3\10.0.0.3", File.ReadAllText("serverlist.txt"))

                Tree(form).SelectedNode = Tree(form).Nodes(1)
                AnswerDialogs(Sub(d) Press(d, "Yes"))
                Item(form, "btnDelete").RaiseClick()
                Assert.Equal("lab1\10.0.0.1" & vbCrLf & "lab3\10.0.0.3", File.ReadAllText("serverlist.txt"))
                Assert.Equal("10.0.0.3", Tree(form).Nodes(1).Cells(1).Text)
            End Using
        End Sub

        <Fact>
        Public Sub AddServer_RefusesANameAlreadyListedWhateverItsCase()
            Using form As New Global.TorneVio.Form1
                form.Show()
                Dim message As String = Nothing
                AnswerDialogs(Sub(d)
                                  d.Controls.Find("txtServerName", True)(0).Text = "LAB2"
                                  d.Controls.Find("txtServerIP", True)(0).Text = "10.0.0.9"
                                  Press(d, "btnOK")
                              End Sub,
                              Sub(d)
                                  message = d.Text
                                  Press(d, "OK")
                              End Sub)
                Item(form, "ButtonItem3").RaiseClick()
                Assert.Equal("Taltetra - Add Server", message)
                Assert.Equal(2, Tree(form).Nodes.Count)
                Assert.Equal("lab1\10.0.0.1" & vbCrLf & "lab2\10.0.0.2", File.ReadAllText("serverlist.txt"))
            End Using
        End Sub

        <Fact>
        Public Sub Connect_WritesServerIPFixedAndClosesAndRemoveFileDeletesIt()
            Dim form As New Global.TorneVio.Form1
            form.Show()
            AnswerDialogs(Sub(d) Press(d, "OK"))
            CType(Tree(form).Nodes(1).Cells(2).HostedControl, ButtonX).PerformClick()
            Assert.Equal("10.0.0.2", File.ReadAllText("ServerIPFixed.txt"))
            Assert.True(form.IsDisposed)

            Using again As New Global.TorneVio.Form1
                again.Show()
                AnswerDialogs(Sub(d) Press(d, "Yes"))
                Item(again, "btnRemoveFile").RaiseClick()
                Assert.False(File.Exists("ServerIPFixed.txt"))
            End Using
        End Sub

        <Fact>
        Public Sub Connect_SendsTheChosenAddressToTheClientPipe()
            Using client As New SmallVb.PipeServer("TaltetraNPC", Function(r) "TRUE")
                Dim form As New Global.TorneVio.Form1
                form.Show()
                AnswerDialogs(Sub(d) Press(d, "OK"))
                CType(Tree(form).Nodes(0).Cells(2).HostedControl, ButtonX).PerformClick()
                Dim until = DateTime.Now.AddSeconds(10)
                While client.Requests.Count = 0 AndAlso DateTime.Now < until
                    Threading.Thread.Sleep(50)
                End While
                Assert.Equal({"CHANGESERVERIPFIXED" & ChrW(2) & "10.0.0.1"}, client.Requests)
            End Using
        End Sub
    End Class
End Namespace
