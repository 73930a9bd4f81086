Imports DevComponents.AdvTree

Namespace Global.TaltetraControlLibrary

    ''' <summary>
    ''' A tree filling the control whose nodes load their children (LoadChildren) when they are
    ''' expanded; a node's Tag is the path of what it shows.
    ''' </summary>
    Public MustInherit Class LazyTreeBrowser
        Inherits UserControl

        Protected WithEvents m_Tree As New AdvTree

        Public Property MultiSelect As Boolean
            Get
                Return m_Tree.MultiSelect
            End Get
            Set(ByVal value As Boolean)
                m_Tree.MultiSelect = value
            End Set
        End Property

        Public Sub New()
            m_Tree.Dock = DockStyle.Fill
            Controls.Add(m_Tree)
        End Sub

        Protected MustOverride Sub LoadChildren(ByVal pNode As Node)

        ''' <summary>The paths (Tags) of the selected nodes that have one.</summary>
        Protected Function SelectedPaths() As List(Of String)
            Dim lPaths As New List(Of String)
            For Each lNode As Node In m_Tree.SelectedNodes
                If lNode.Tag IsNot Nothing Then lPaths.Add(CStr(lNode.Tag))
            Next
            Return lPaths
        End Function

        Private Sub m_Tree_AfterExpand(ByVal sender As Object, ByVal e As AdvTreeNodeEventArgs) Handles m_Tree.AfterExpand
            Try
                LoadChildren(e.Node)
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
