#If Not _PocketPC_ Then
Imports TaltetraFT.GeneralFunctions
Imports System.Security.AccessControl
Imports TaltetraFT.cScanFiles
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Linq.Expressions

Partial Public Class frmBrowseADGroups


#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Runs once before the first dialog is created, so only one AppMessageFilter is added however
    ''' many dialogs open.
    ''' </summary>
    Shared Sub New()
        'So the app closes automatically when the session ends
        Application.AddMessageFilter(New AppMessageFilter())
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

#End Region


End Class
#End If
