Imports System.IO
Imports DevComponents.AdvTree

Namespace Global.TaltetraControlLibrary

    ''' <summary>
    ''' Tree of the Desktop, the Documents folder and the computer's drives. Each node's Tag is its
    ''' full path; a folder loads its subfolders (and its files, when IncludeFiles is set and they
    ''' pass the file filters) when it is expanded.
    ''' </summary>
    Public Class FileFolderBrowser
        Inherits UserControl

        Private WithEvents m_Tree As New AdvTree
        Private m_FileFilters As New List(Of String)

        Public Property IncludeFiles As Boolean = False

        Public Property Multiselect As Boolean
            Get
                Return m_Tree.MultiSelect
            End Get
            Set(ByVal value As Boolean)
                m_Tree.MultiSelect = value
            End Set
        End Property

        Public Property MultiselectRule As eMultiSelectRule
            Get
                Return m_Tree.MultiSelectRule
            End Get
            Set(ByVal value As eMultiSelectRule)
                m_Tree.MultiSelectRule = value
            End Set
        End Property

        Public Sub New()
            m_Tree.Dock = DockStyle.Fill
            Controls.Add(m_Tree)
        End Sub

        ''' <summary>
        ''' Only files whose extension (e.g. ".pkg") was added are listed; none added lists all.
        ''' </summary>
        Public Sub AddFileFilter(ByVal pExtension As String)
            m_FileFilters.Add(pExtension.ToLower)
        End Sub

        Public ReadOnly Property SelectedFilesOrFolders As List(Of String)
            Get
                Dim lPaths As New List(Of String)
                For Each lNode As Node In m_Tree.SelectedNodes
                    If lNode.Tag IsNot Nothing Then lPaths.Add(CStr(lNode.Tag))
                Next
                Return lPaths
            End Get
        End Property

        ''' <summary>
        ''' Fills the tree's top level, named with the given (translated) texts. Drives show their
        ''' free space, e.g. "C:\ (12.5 GB free space)".
        ''' </summary>
        Public Sub StartFolderBrowser(ByVal pDesktop As String, ByVal pDocuments As String, ByVal pComputer As String, ByVal pFreeSpace As String)
            m_Tree.Nodes.Clear()
            m_Tree.Nodes.Add(FolderNode(pDesktop, Environment.GetFolderPath(Environment.SpecialFolder.Desktop)))
            m_Tree.Nodes.Add(FolderNode(pDocuments, Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)))

            Dim lComputer As New Node(pComputer)
            For Each lDrive As DriveInfo In DriveInfo.GetDrives()
                Try
                    If lDrive.IsReady Then
                        lComputer.Nodes.Add(FolderNode(lDrive.Name & " (" & (lDrive.AvailableFreeSpace / 1024 ^ 3).ToString("0.0") & " GB " & pFreeSpace & ")", lDrive.RootDirectory.FullName))
                    End If
                Catch ex As Exception
                End Try
            Next
            m_Tree.Nodes.Add(lComputer)
        End Sub

        Private Function FolderNode(ByVal pText As String, ByVal pPath As String) As Node
            Dim lNode As New Node(pText)
            lNode.Tag = pPath
            lNode.ExpandVisibility = eNodeExpandVisibility.Visible
            Return lNode
        End Function

        Private Sub LoadChildren(ByVal pNode As Node)
            If pNode.Nodes.Count > 0 OrElse pNode.Tag Is Nothing Then Exit Sub
            Dim lPath As String = CStr(pNode.Tag)
            For Each lDir As String In Directory.GetDirectories(lPath).OrderBy(Function(d) d)
                pNode.Nodes.Add(FolderNode(Path.GetFileName(lDir), lDir))
            Next
            If IncludeFiles Then
                For Each lFile As String In Directory.GetFiles(lPath).OrderBy(Function(f) f)
                    If m_FileFilters.Count = 0 OrElse m_FileFilters.Contains(Path.GetExtension(lFile).ToLower) Then
                        Dim lNode As New Node(Path.GetFileName(lFile))
                        lNode.Tag = lFile
                        pNode.Nodes.Add(lNode)
                    End If
                Next
            End If
        End Sub

        Private Sub m_Tree_AfterExpand(ByVal sender As Object, ByVal e As AdvTreeNodeEventArgs) Handles m_Tree.AfterExpand
            Try
                LoadChildren(e.Node)
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
