Imports System.Drawing
Imports System.Threading
Imports System.IO
Imports System.IO.File
Imports System.IO.IsolatedStorage
Imports System.Security
Imports System.Security.Cryptography
Imports DevComponents.DotNetBar
Imports DevComponents.AdvTree

Public Class Form1

    ''' <summary>
    ''' Created in Form1_Load from the current UI culture's two-letter language code; its
    ''' LocalizeMessageBoxString handler is then attached to DotNetBar's localization event.
    ''' </summary>
    Public Shared LanguageResource As LanguageResources.clsLanguageResources
    ''' <summary>
    ''' Used only by Connect_Click, which sends the chosen address to the pipe server named
    ''' TaltetraNPC.
    ''' </summary>
    Dim clsnp As New clsNamedPipes(Nothing, 1)

    ''' <summary>
    ''' Holds one "name\address" string per tree node, in node order, and is the only source written
    ''' to serverlist.txt. It must stay in step with tv.Nodes, which btnDelete_Click does by
    ''' rebuilding it from the tree.
    ''' </summary>
    Dim ServerLST As New List(Of String)

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        DevComponents.DotNetBar.MessageBoxEx.EnableGlass = False

        LanguageResource = New LanguageResources.clsLanguageResources(System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName)
        AddHandler DevComponents.DotNetBar.LocalizationKeys.LocalizeString, AddressOf LanguageResource.LocalizeMessageBoxString

        'load contents of serverlist
        If FileIO.FileSystem.FileExists("serverlist.txt") Then

            Try
                Dim fileReader As String = FileIO.FileSystem.ReadAllText("serverlist.txt")

                ' The vbCrLf separator matches the one AddServer and btnDelete_Click join with, so
                ' files written by this form read back line for line.
                Dim file_list = Split(fileReader, vbCrLf)

                If file_list.Length > 0 Then

                    For Each line As String In file_list
                        If Not String.IsNullOrEmpty(line) AndAlso line.Contains("\") Then
                            ' Each line is name, backslash, address. A line with no backslash
                            ' is skipped, so the entries after it still load.
                            Dim serverName As String = line.Split("\")(0)
                            Dim serverIP As String = line.Split("\")(1)
                            ' AddServer rewrites serverlist.txt for each entry loaded, so after
                            ' loading the file holds only the entries that parsed. A write failure
                            ' shows its own message and does not stop the loop.
                            AddServer(serverName, serverIP)
                        End If
                    Next

                End If

            Catch ex As Exception
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, "There was a problem accessing the ServerList.txt file, please ensure you have access to the file", "Taltetra - Server Browser", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, True)

            End Try


        End If


        ' Columns are added after the saved servers are loaded; the third, unnamed column holds
        ' each row's Connect button.
        tv.Columns.Add(New ColumnHeader("Name"))
        tv.Columns.Add(New ColumnHeader("IP Address"))
        tv.Columns.Add(New ColumnHeader(""))
        tv.Columns(0).Width.Absolute = 140
        tv.Columns(1).Width.Absolute = 140
        tv.Columns(2).Width.Absolute = 80
        tv.ColumnsVisible = True

    End Sub

    ''' <summary>
    ''' Builds a row with the address cell and a hosted Connect button, appends the entry to
    ''' ServerLST and overwrites serverlist.txt with the whole list. It does no duplicate check;
    ''' only ButtonItem3_Click rejects repeated names.
    ''' </summary>
    Private Sub AddServer(ByVal servername As String, ByVal serverip As String)

        Dim ncItem As New Node(servername)
        ncItem.Image = My.Resources.computer

        ncItem.Cells.Add(New Cell(serverip))
        Dim ncHC As New Cell
        Dim btn As New DevComponents.DotNetBar.ButtonX

        btn.AccessibleRole = Windows.Forms.AccessibleRole.PushButton
        btn.ColorTable = DevComponents.DotNetBar.eButtonColor.Blue
        btn.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        btn.Text = "Connect"
        ' The button's Name carries the address, so Connect_Click reads it from sender without
        ' looking up the row.
        btn.Name = serverip
        AddHandler btn.Click, AddressOf Connect_Click

        ncHC.HostedControl = btn

        ncItem.Cells.Add(ncHC)

        tv.Nodes.Add(ncItem)

        ' store in text file also
        ServerLST.Add(servername & "\" & serverip)

        ' Joined with no trailing line break; an empty list writes an empty file.
        Dim serverStr = String.Join(vbCrLf, ServerLST.ToArray)

        Try
            My.Computer.FileSystem.WriteAllText("serverlist.txt", serverStr, False)
        Catch ex As Exception
            DevComponents.DotNetBar.MessageBoxEx.Show(Me, "There was a problem writing to the ServerList.txt file, please ensure you have access to the file", "Taltetra - Server Browser", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, True)
        End Try

    End Sub

    ''' <summary>
    ''' The address is saved to ServerIPFixed.txt first; if that write fails, the method returns
    ''' before any pipe message is sent and the form stays open.
    ''' </summary>
    Private Sub Connect_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim btn As DevComponents.DotNetBar.ButtonX = sender

        Try
            My.Computer.FileSystem.WriteAllText("ServerIPFixed.txt", btn.Name, False)
            ' Blocks the UI thread for 100 ms after the file is written and before the pipe
            ' message is sent.
            Threading.Thread.Sleep(100)

        Catch ex As Exception
            DevComponents.DotNetBar.MessageBoxEx.Show(Me, "Taltetra could not save the ServerIPFixed.txt file which means you may not be logged on as an Administrator. Aborting...", "Taltetra - Connect to Server", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, True)
            Exit Sub
        End Try

        clsnp.SendMessageToPipeServer("TaltetraNPC", "CHANGESERVERIPFIXED" & ChrW(2) & btn.Name, False)

        DevComponents.DotNetBar.MessageBoxEx.Show(Me, "Taltetra will try and connect to this server now", "Taltetra - Connect to Server", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, True)

        Me.Close()

    End Sub

    Private Sub ButtonItem3_Click(sender As Object, e As EventArgs) Handles ButtonItem3.Click

        If frmAddServer.ShowDialog(Me) = DialogResult.OK Then

            For i As Integer = 0 To tv.Nodes.Count - 1
                ' The name comparison ignores case, so "home" is rejected when "Home" exists;
                ' addresses are not checked and may repeat.
                If String.Compare(tv.Nodes(i).Text, frmAddServer.servername, True) = 0 Then
                    DevComponents.DotNetBar.MessageBoxEx.Show(Me, "The Server name you have entered already exists", "Taltetra - Add Server", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, True)
                    Exit Sub
                End If
            Next

            ' add server to list display and serverlist.txt file
            AddServer(frmAddServer.servername, frmAddServer.serverip)

        End If

    End Sub

    ''' <summary>
    ''' Removes every selected row, then rebuilds ServerLST from the rows left and rewrites
    ''' serverlist.txt.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click

        If DevComponents.DotNetBar.MessageBoxEx.Show(Me, "Are you sure you wish to delete the selected Servers?", "Taltetra - Delete Servers", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, True) = Windows.Forms.DialogResult.Yes Then


            Dim toRemove As New List(Of Integer)
            Dim ecount As Integer = tv.Nodes.Count - 1



            ' Indices are collected from highest to lowest, so toRemove is in descending order.
            For i As Integer = ecount To 0 Step -1 'iterate in reverse
                If tv.Nodes(i).IsSelected = True Then
                    toRemove.Add(i)
                End If
            Next

            'PROCESS REMOVALS
            ecount = tv.Nodes.Count - 1
            ' Removing from the highest index down keeps the lower indices in toRemove pointing at
            ' the same rows.
            For i As Integer = ecount To 0 Step -1
                For j As Integer = 0 To toRemove.Count - 1
                    If i = toRemove(j) Then
                        tv.Nodes.RemoveAt(i)
                        ' The matched index is dropped and the inner loop is left at once, because
                        ' the list just shrank and j would otherwise run past its end.
                        toRemove.RemoveAt(j)
                        Exit For
                    End If
                Next
            Next

            ServerLST.Clear()

            For Each item As Node In tv.Nodes
                ' Cells(1) is the address cell added in AddServer, so each rebuilt entry has the
                ' same "name\address" form that Form1_Load parses.
                ServerLST.Add(item.Text & "\" & item.Cells(1).Text)
            Next


            Dim serverStr = String.Join(vbCrLf, ServerLST.ToArray)

            Try
                My.Computer.FileSystem.WriteAllText("serverlist.txt", serverStr, False)
            Catch ex As Exception
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, "There was a problem writing to the ServerList.txt file, please ensure you have access to the file", "Taltetra - Server Browser", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, True)
            End Try

        End If


    End Sub

    Private Sub ButtonItem4_Click(sender As Object, e As EventArgs) Handles ButtonItem4.Click
        Me.Close()
    End Sub

    Private Sub tv_Click(sender As Object, e As EventArgs) Handles tv.Click

    End Sub

    ''' <summary>
    ''' Deletes the ServerIPFixed.txt that Connect_Click writes. The Exists check means a missing
    ''' file is not treated as an error, and any other failure shows the full exception text.
    ''' </summary>
    Private Sub btnRemoveFile_Click(sender As Object, e As EventArgs) Handles btnRemoveFile.Click
        If DevComponents.DotNetBar.MessageBoxEx.Show(Me, "Are you sure you wish to remove the ServerIPFixed text file? If you continue, Taltetra will automatically connect up to the first Taltetra Server it finds when starting", "Taltetra - Delete ServerIPFixed file", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, True) = Windows.Forms.DialogResult.Yes Then
            Try
                If File.Exists("ServerIPFixed.txt") Then
                    File.Delete("ServerIPFixed.txt")
                End If
            Catch ex As Exception
                MessageBoxEx.Show(Me, "Error: " & vbCrLf & ex.ToString, "Taltetra - Error Removing File", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, True)

            End Try

        End If
    End Sub
End Class
