Imports System.IO
Imports DevComponents.AdvTree

Namespace Global.TaltetraControlLibrary

    ''' <summary>
    ''' Tree of the Desktop, the Documents folder and the computer's drives. Each node's Tag is its
    ''' full path; a folder loads its subfolders (and its files, when IncludeFiles is set and they
    ''' pass the file filters) when it is expanded.
    ''' </summary>
    Public Class FileFolderBrowser
        Inherits LazyTreeBrowser

        Private m_FileFilters As New List(Of String)

        Public Property IncludeFiles As Boolean = False

        Public Property MultiselectRule As eMultiSelectRule
            Get
                Return m_Tree.MultiSelectRule
            End Get
            Set(ByVal value As eMultiSelectRule)
                m_Tree.MultiSelectRule = value
            End Set
        End Property

        ''' <summary>
        ''' Only files whose extension (e.g. ".pkg") was added are listed; none added lists all.
        ''' </summary>
        Public Sub AddFileFilter(ByVal pExtension As String)
            m_FileFilters.Add(pExtension.ToLower)
        End Sub

        Public ReadOnly Property SelectedFilesOrFolders As List(Of String)
            Get
                Return SelectedPaths()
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

        Protected Overrides Sub LoadChildren(ByVal pNode As Node)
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
    End Class
End Namespace
