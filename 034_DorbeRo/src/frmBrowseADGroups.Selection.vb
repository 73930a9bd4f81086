' A dialog that lets the user pick directory entries through the AdBrowser1 control. The caller
' sets MultiSelect, Domain, ADComputer and AdvancedSettings before showing the form, and
' RefreshBrowser passes them to the control once the form is shown. OK closes with DialogResult.OK
' only when the control reports at least one selected entry. Otherwise a warning appears and the
' dialog stays open. The caller can then read GetSelectedEntries.
Imports GarneRo.Core
Imports TaltetraCommon
Imports DevComponents.DotNetBar

Partial Public Class frmBrowseADGroups
	Private m_Multiselect As Boolean = False
	''' <summary>
	''' Stays True until the Shown handler has finished the first refresh, so a chkViewGroups change
	''' made before then does not start an extra load.
	''' </summary>
	Private m_LoadingForm As Boolean = True
	Private m_OnlyShowGroups As Boolean = True
	Private m_Domain As String
	Private m_ADComputer As String

	Public Property OnlyShowGroups() As Boolean
		Get
			' Visible reads False until the form is shown, so the stored value is returned instead.
			Return m_OnlyShowGroups
		End Get
		Set(ByVal value As Boolean)
			' True hides both view checkboxes and False shows them, but RefreshBrowser never
			' passes this flag to the browser control.
			m_OnlyShowGroups = value
			Me.chkViewContainers.Visible = Not value
			Me.chkViewGroups.Visible = Not value
		End Set
	End Property

	Public Property TitleInformationText As String
		Get
			Return lblDescription.Text
		End Get
		Set(ByVal value As String)
			lblDescription.Text = value
		End Set
	End Property

	Public Property MultiSelect() As Boolean
		Get
			Return m_Multiselect
		End Get
		Set(ByVal Value As Boolean)
			m_Multiselect = Value
		End Set
	End Property

	''' <summary>
	''' Asks the browser control for its current selection on every read, the same call btnOk_Click
	''' uses to require a non-empty selection.
	''' </summary>
	Public ReadOnly Property GetSelectedEntries() As List(Of clsAdEntry)
		Get
			Return AdBrowser1.GetSelectedEntries()
		End Get
	End Property

	Public Property Domain() As String
		Get
			Return m_Domain
		End Get
		Set(ByVal value As String)
			m_Domain = value
		End Set
	End Property

	Public Property ADComputer() As String
		Get
			Return m_ADComputer
		End Get
		Set(ByVal value As String)
			m_ADComputer = value
		End Set
	End Property

	Private _AdvancedSettings As AdvancedActiveDirectorySettings
	Public Property AdvancedSettings() As AdvancedActiveDirectorySettings
		Get
			Return _AdvancedSettings
		End Get
		Set(ByVal value As AdvancedActiveDirectorySettings)
			_AdvancedSettings = value
		End Set
	End Property

	Private Sub frmBrowseADGroups_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
	End Sub

	Private Sub frmBrowseADGroups_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
		' Loads the browser after the form is displayed, using whatever the caller set on
		' MultiSelect, Domain, AdvancedSettings and ADComputer beforehand.
		RefreshBrowser()

		m_LoadingForm = False
	End Sub

	Private Sub RefreshBrowser()
		' Only chkViewContainers.Checked is passed here, along with two empty strings, while the
		' chkViewGroups state is not.
		AdBrowser1.RefreshBrowser(m_Multiselect, Domain, AdvancedSettings, ADComputer, "", "", chkViewContainers.Checked)
	End Sub

	Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
		DialogResult = DialogResult.Cancel
		Me.Close()
	End Sub

	Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
		' With nothing selected, DialogResult is left unchanged and the form stays open, so the
		' user must pick an entry or cancel.
		If AdBrowser1.GetSelectedEntries.Count = 0 Then

			Dim sMessage As String
			sMessage = LanguageResources.GetPhrase("You haven't selected a directory group or an organisational unit", Nothing) & ControlChars.NewLine & ControlChars.NewLine
			sMessage &= LanguageResources.GetPhrase("Note: You may have selected a User, Computer or Organisational Unit instead", Nothing)

			MessageBoxEx.Show(Me, sMessage, "Taltetra - " & LanguageResources.GetPhrase("Browse For Group", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Warning)
		Else

			DialogResult = DialogResult.OK
			Me.Close()
		End If

	End Sub

	Private Sub frmBrowseADGroups_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

		Me.btnOk.Text = LanguageResources.GetPhrase("OK", Nothing)
		Me.btnCancel.Text = LanguageResources.GetPhrase("Cancel", Nothing)

		Me.chkViewGroups.Text = LanguageResources.GetPhrase("View Groups", Nothing)
		Me.chkViewContainers.Text = LanguageResources.GetPhrase("View Containers", Nothing)

	End Sub

	Private Sub chkViewContainers_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkViewContainers.CheckedChanged
	End Sub

	Private Sub chkViewGroups_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkViewGroups.CheckedChanged
		' After loading, each toggle reloads the whole browser with the current settings.
		If m_LoadingForm Then Return
		RefreshBrowser()
	End Sub
End Class
