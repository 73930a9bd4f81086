Imports System.IO
Imports System.Reflection
Imports Xunit

Namespace DorbeRo

    ''' <summary>The dialogs that the client asks the utilities to show in the user's session.</summary>
    <Collection("DorbeRoPipes")>
    Public Class DorbeRoDialogTests

        Public Sub New()
            GetType(Global.DorbeRo.clsNamedPipes).Assembly.GetType("DorbeRo.modMain").GetField("LanguageResources").SetValue(Nothing, New LanguageResources.clsLanguageResources("english"))
        End Sub

        ''' <summary>Types a full path as the file name of a file dialog and presses its button.</summary>
        Private Shared Function FileName(fullPath As String, button As String) As Action(Of Form)
            Return Sub(d)
                       AllControls(Of ComboBox)(d).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = fullPath
                       Press(d, button)
                   End Sub
        End Function

        ''' <summary>Picks a folder in Mono's folder browser: My Computer, its root, then each folder.</summary>
        Private Shared Function Folder(fullPath As String) As Action(Of Form)
            Return Sub(d)
                       Dim tree As TreeView = AllControls(Of TreeView)(d).Single()
                       Dim realPath As Func(Of TreeNode, String) = Function(n) CStr(n.GetType().GetProperty("RealPath", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(n))
                       Dim computer As TreeNode = tree.Nodes(0).Nodes.Cast(Of TreeNode)().First(Function(n) realPath(n) = "MyComputer://")
                       computer.Expand()
                       Dim node As TreeNode = computer.Nodes.Cast(Of TreeNode)().First(Function(n) realPath(n) = "/")
                       For Each part As String In fullPath.Split("/"c).Where(Function(s) s <> "")
                           node.Expand()
                           node = node.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = part)
                       Next
                       tree.SelectedNode = node
                       Press(d, "OK")
                   End Sub
        End Function

        <Fact>
        Public Sub OpenFileOrSaveFileDialogRepliesWithWhatTheUserChose()
            Dim dir As String = NewTempDir()
            Dim essay As String = Path.Combine(dir, "essay.txt")
            Dim tool As String = Path.Combine(dir, "tool.exe")
            File.WriteAllText(essay, "essay")
            File.WriteAllText(tool, "tool")
            Using client As New PipeServer("IMPERONPC" & Session, Function(r) "True")
                Using AnswerDialogs(FileName(essay, "Open"), FileName(Path.Combine(dir, "new.txt"), "Save"), Folder(dir), FileName(tool, "Open"))
                    ' Fields: command, language, request id, dialog kind, filter, start folder (open only).
                    CallMain("BrowseForFile", New Object() {New String() {"OPENFILEORSAVEFILEDIALOG", "english", "1", "OPENFILE", "Text|*.txt", dir}})
                    CallMain("BrowseForFile", New Object() {New String() {"OPENFILEORSAVEFILEDIALOG", "english", "2", "SAVEFILE", "Text|*.txt"}})
                    CallMain("BrowseForFile", New Object() {New String() {"OPENFILEORSAVEFILEDIALOG", "english", "3", "CHOOSEFOLDER", ""}})
                    CallMain("BrowseForFile", New Object() {New String() {"OPENFILEORSAVEFILEDIALOG", "english", "4", "SELECTEXE", "Programs|*.exe"}})
                End Using
                Dim reply As Func(Of String, String) = Function(id) client.First("OPENFILEORSAVEFILEDIALOG" & Chr(1) & id & Chr(2))
                Assert.Equal({essay, Path.Combine(dir, "new.txt"), dir, tool}, {"1", "2", "3", "4"}.Select(Function(id) reply(id)?.Substring(id.Length + 26)).ToArray())
            End Using
        End Sub

    End Class

End Namespace
