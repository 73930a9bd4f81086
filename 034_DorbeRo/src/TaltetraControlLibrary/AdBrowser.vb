Imports System.DirectoryServices
Imports DevComponents.AdvTree
Imports GarneRo.Core
Imports TaltetraCommon

Namespace Global.TaltetraControlLibrary

    ''' <summary>
    ''' Tree of a directory's containers and groups. Each node's Tag is the entry's LDAP path; a
    ''' node loads its children when it is expanded.
    ''' </summary>
    Public Class AdBrowser
        Inherits LazyTreeBrowser

        ''' <summary>
        ''' Texts shown in place of the tree while it loads or when it cannot be loaded.
        ''' </summary>
        Public Class clsLanguageText
            Public NoADSettingsFound As String = "No Active Directory settings found"
            Public PleaseWait As String = "Please wait..."
            Public CouldNotConnect As String = "Could not connect to Active Directory"
        End Class

        Private m_Message As New Label
        Private m_Authentication As AuthenticationTypes = AuthenticationTypes.Secure
        Private m_ShowContainers As Boolean = False

        Public Property LanguageText As New clsLanguageText
        Public Property DomainName As String = ""
        Public Property LDAPConnectionString As String = ""
        Public Property ServerName As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property ShowOUs As Boolean = False

        Public Sub New()
            m_Message.Dock = DockStyle.Top
            m_Message.Visible = False
            Controls.Add(m_Message)
        End Sub

        ''' <summary>
        ''' Reloads the tree from the directory: the advanced settings' connection string when
        ''' given, else the computer, else the domain.
        ''' </summary>
        Public Sub RefreshBrowser(ByVal pMultiSelect As Boolean, ByVal pDomain As String, ByVal pAdvancedSettings As AdvancedActiveDirectorySettings, ByVal pADComputer As String, ByVal pUserName As String, ByVal pPassword As String, ByVal pShowContainers As Boolean)
            MultiSelect = pMultiSelect
            m_ShowContainers = pShowContainers Or ShowOUs
            UserName = pUserName
            Password = pPassword
            DomainName = If(pDomain, "")
            ServerName = If(pADComputer, "")
            If pAdvancedSettings IsNot Nothing AndAlso pAdvancedSettings.ConnectionString <> "" Then
                LDAPConnectionString = pAdvancedSettings.ConnectionString
                m_Authentication = pAdvancedSettings.AuthenticationType
            ElseIf ServerName <> "" Then
                LDAPConnectionString = "LDAP://" & ServerName
            ElseIf DomainName <> "" Then
                LDAPConnectionString = "LDAP://" & DomainName
            Else
                LDAPConnectionString = ""
            End If

            m_Tree.Nodes.Clear()
            m_Tree.SelectedNodes.Clear()
            If LDAPConnectionString = "" Then
                ShowMessage(LanguageText.NoADSettingsFound)
                Exit Sub
            End If

            ShowMessage(LanguageText.PleaseWait)
            Application.DoEvents()
            Try
                Dim lRoot As DirectoryEntry = OpenEntry(LDAPConnectionString)
                Dim lNode As Node = NewNode(lRoot)
                m_Tree.Nodes.Add(lNode)
                LoadChildren(lNode)
                lNode.Expand()
                m_Message.Visible = False
            Catch ex As Exception
                m_Tree.Nodes.Clear()
                ShowMessage(LanguageText.CouldNotConnect)
            End Try
        End Sub

        Public Function GetSelectedEntries() As List(Of clsAdEntry)
            Return SelectedPaths().Select(Function(p) New clsAdEntry With {.LDAPpathname = p}).ToList()
        End Function

        Private Sub ShowMessage(ByVal pText As String)
            m_Message.Text = pText
            m_Message.Visible = True
        End Sub

        Private Function OpenEntry(ByVal pPath As String) As DirectoryEntry
            If UserName <> "" Then Return New DirectoryEntry(pPath, UserName, Password, m_Authentication)
            Return New DirectoryEntry(pPath, Nothing, Nothing, m_Authentication)
        End Function

        Private Function NewNode(ByVal pEntry As DirectoryEntry) As Node
            Dim lName As String = pEntry.Name
            If lName.Contains("=") Then lName = lName.Substring(lName.IndexOf("=") + 1)
            Dim lNode As New Node(lName)
            lNode.Tag = pEntry.Path
            lNode.Name = pEntry.SchemaClassName
            Return lNode
        End Function

        ''' <summary>
        ''' Groups always; organisational units and containers only when containers are shown, or
        ''' as the way down to groups below them.
        ''' </summary>
        Protected Overrides Sub LoadChildren(ByVal pNode As Node)
            If pNode.Nodes.Count > 0 Then Exit Sub
            Using lEntry As DirectoryEntry = OpenEntry(CStr(pNode.Tag))
                For Each lChild As DirectoryEntry In lEntry.Children
                    Select Case lChild.SchemaClassName.ToLower
                        Case "group"
                            pNode.Nodes.Add(NewNode(lChild))
                        Case "organizationalunit", "container", "builtindomain", "domaindns"
                            Dim lNode As Node = NewNode(lChild)
                            lNode.Selectable = m_ShowContainers
                            lNode.ExpandVisibility = eNodeExpandVisibility.Visible
                            pNode.Nodes.Add(lNode)
                    End Select
                Next
            End Using
        End Sub
    End Class
End Namespace
