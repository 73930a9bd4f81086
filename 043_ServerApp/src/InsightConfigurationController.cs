/*
 * Backs a settings panel that edits a data-broker connection, a list of users and each user's
 * group memberships. The panel works on a working copy: users and their group IDs live in
 * `_usersViewModel` until Apply writes them to the `InsightConfiguration` model. The group
 * checkboxes are one shared list that shows whichever user is selected, so checked items are
 * copied back into that user whenever the selection changes, before change detection and before
 * saving. Two one-shot timers drive the background refresh: one rechecks the licence while
 * unlicensed, and one polls the broker connection status.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using log4net;
using ServerApp.Reporting;
using UserData = ServerApp.Reporting.UserData;
using Timer = System.Threading.Timer;
using ColumnHeader = System.Windows.Forms.ColumnHeader;

namespace ServerApp
{
    public class InsightConfigurationController
    {
        private readonly CheckBoxX _userEnabledCheckbox;
        private readonly TextBoxX _newUserNameTextbox;
        private readonly ListViewEx _listView;
        private readonly ListViewEx _groupsListView;
        private readonly LabelX _connectionStatusLabel;
        private readonly ButtonX _refreshGroupsButton;
        private readonly LabelX _connectionStatusSymbolLabel;
        private readonly LabelX _brokerAddressConfigurationLabel;
        private readonly ButtonX _addUserButton;
        private readonly ButtonX _restartButton;
        private readonly ButtonX _browseButton;
        private readonly ButtonX _deleteUserButton;
        private readonly ButtonX _applyConfigurationButton;
        private readonly Timer _insightNotLicencedTimer;
        private readonly Timer _connectionStatusTimer;
        private readonly TextBoxX _certificatePathTextbox;
        private readonly TextBoxX _certificatePasswordTextbox;
        private readonly TextBoxX _schoolIdTextBox;
        private readonly TextBoxX _schoolLocationTextbox;
        private readonly TextBoxX _organisationIdTextbox;
        /// <summary>
        /// Model that loads and saves broker, certificate, user and group data; every load and save
        /// goes through it.
        /// </summary>
        private readonly InsightConfiguration _model;
        private readonly IServerAppAdapter _appAdapter;
        /// <summary>
        /// Working copy of the users, edited by add, delete, enable and group changes; replaced by
        /// `LoadUserListFromModel` and only persisted on Apply.
        /// </summary>
        private List<UserDataViewModel> _usersViewModel;
        /// <summary>
        /// User whose groups are on display, so that `OnUserSelected` can store the checkbox state
        /// into that user before a new selection overwrites the checkboxes.
        /// </summary>
        private UserDataViewModel _previouslySelectedUser;
        /// <summary>
        /// Glyph codes assigned to the status label's `Symbol` for the disconnected or unlicensed
        /// state (`Cross`) and the connected or licensed state (`Tick`).
        /// </summary>
        private const string Cross = "\uF00D";
        private const string Tick = "\uF00C";
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public InsightConfigurationController(IServerAppAdapter appAdapter, ListViewEx listView, ButtonX restartButton, ButtonX browseButton,
            TextBoxX certificatePathTextbox, TextBoxX certificatePasswordTextbox, CheckBoxX userEnabledCheckbox,
            ButtonX applyConfigurationButton, ButtonX addUserButton, ButtonX deleteUserButton, TextBoxX newUserNameTextbox,
            ListViewEx groupsListView, ButtonX refreshGroupsButton, LabelX brokerAddressConfigurationLabel, TextBoxX schoolIdTextBox, TextBoxX schoolLocationTextbox, TextBoxX organisationIdTextbox,
            LabelX connectionStatusLabel, LabelX connectionStatusSymbolLabel)
        {
            // Both timers start with infinite due time and period, so they stay idle until
            // `Change` is called; every later `Change` schedules a single callback, which
            // reschedules itself.
            _insightNotLicencedTimer = new Timer(o => RefreshInsightLicensedStatus(), null, Timeout.Infinite, Timeout.Infinite);
            _connectionStatusTimer = new Timer(o => RefreshConnectionStatus(), null, Timeout.Infinite, Timeout.Infinite);
            _applyConfigurationButton = applyConfigurationButton;
            _deleteUserButton = deleteUserButton;
            _browseButton = browseButton;
            _restartButton = restartButton;
            _addUserButton = addUserButton;
            _connectionStatusSymbolLabel = connectionStatusSymbolLabel;
            _connectionStatusLabel = connectionStatusLabel;
            _organisationIdTextbox = organisationIdTextbox;
            _schoolLocationTextbox = schoolLocationTextbox;
            _schoolIdTextBox = schoolIdTextBox;
            _certificatePathTextbox = certificatePathTextbox;
            _certificatePasswordTextbox = certificatePasswordTextbox;
            _groupsListView = groupsListView;
            _refreshGroupsButton = refreshGroupsButton;
            _brokerAddressConfigurationLabel = brokerAddressConfigurationLabel;
            _appAdapter = appAdapter;
            _newUserNameTextbox = newUserNameTextbox;
            _listView = listView;
            _userEnabledCheckbox = userEnabledCheckbox;
            _model = new InsightConfiguration(appAdapter);
            // Broker settings load first; the model is created on the line above and every later
            // load reads from it.
            LoadBrokerSettingsFromModel();
            _restartButton.Click += OnRestartClick;
            _browseButton.Click += OnBrowseForCertificateClick;
            // Keeps the selected user highlighted while focus is on the groups list or the
            // buttons.
            _listView.HideSelection = false;
            _listView.Columns.Add(new ColumnHeader() { Text = _appAdapter.GetPhrase("Users"), Width = 200 });
            _listView.SelectedIndexChanged += OnUserSelected;
            LoadUserListFromModel();
            _newUserNameTextbox.WatermarkText = _appAdapter.GetPhrase("Add new user...");
            // Focusing the new-name box deselects the current user, which disables the per-user
            // controls through `OnUserSelected`.
            _newUserNameTextbox.GotFocus += (s, e) => { _listView.SelectedIndices.Clear(); };
            _userEnabledCheckbox.Enabled = false;
            _userEnabledCheckbox.CheckedChanged += OnUserEnabledCheckedChanged;
            _addUserButton.Click += OnAddUserButtonClick;
            _deleteUserButton.Click += OnDeleteUserButtonClick;
            _groupsListView.HideSelection = false;
            _groupsListView.Columns.Add(new ColumnHeader() { Text = _appAdapter.GetPhrase("Groups"), Width = 200 });
            _groupsListView.CheckBoxes = true;
            _refreshGroupsButton.Click += (s, e) => { LoadGroupListFromModel(); };
            _applyConfigurationButton.Click += OnApplyConfigurationButtonClick;
            // Groups load after users because `LoadGroupListFromModel` ends by refreshing the
            // per-user controls, which reads the loaded user list.
            LoadGroupListFromModel();
            RefreshInsightLicensedStatus();
            // Runs last so that the checkbox and groups list start disabled even when the licence
            // check above has enabled them; they are enabled again only once a user is selected.
            DisableUserControls();
        }

        public bool IsUnsavedChangesPresent
        {
            get
            {
                // Address, hub port and capture mode are copied from the model because the panel
                // has no editor for them; only school ID, location and organisation ID come from
                // the textboxes.
                var currentBrokerConfiguration = new BrokerConfiguration()
                {
                    Address = _model.BrokerConfiguration.Address,
                    HubPort = _model.BrokerConfiguration.HubPort,
                    SchoolId = _schoolIdTextBox.Text,
                    Location = _schoolLocationTextbox.Text,
                    OrganisationId = _organisationIdTextbox.Text,
                    ProvideCapturesOnly = _model.BrokerConfiguration.ProvideCapturesOnly
                };
                return IsConnectionConfigurationChanged(currentBrokerConfiguration) || IsUserListChanged() || IsUserGroupSettingsChanged();
            }
        }

        private bool IsUserGroupSettingsChanged()
        {
            // Stores the current checkbox state into the selected user first, so checks made since
            // the last selection change are included; this getter therefore writes to the view
            // model.
            UpdateGroupsForUser(SelectedUser());
            // Both sides are sorted by username and then by group ID, so the order of entry does
            // not count. The sequential IDs from `GetUserToGroupsMapping` are handed to
            // `UsernameGroupIdEqualityComparer` along with the username and group ID.
            IEnumerable<UserToGroup> currentUserToGroupsMapping = GetUserToGroupsMapping().OrderBy(u => u.Username).ThenBy(u=>u.GroupId);
            return _model.UsersToGroups.OrderBy(u=>u.Username).ThenBy(g=>g.GroupId).SequenceEqual(currentUserToGroupsMapping, new UsernameGroupIdEqualityComparer()) == false;
        }

        private bool IsUserListChanged()
        {
            // Projects the view model to `UserData` (username, role, enabled) and sorts by
            // username so it can be compared item by item with the model's sorted list; group
            // changes are checked separately.
            var currentViewModelAsSortedUserData =
                _usersViewModel.Select(u => new UserData(u.Username, u.Role, u.IsEnabled)).OrderBy(u => u.Username);
            return _model.InsightUserList.OrderBy(u => u.Username)
                .SequenceEqual(currentViewModelAsSortedUserData, new UserDataEqualityComparer()) == false;
        }

        public void RevertChanges()
        {
            // The group list reloads last, so its closing `RefreshUserDataControls` call sees the
            // reloaded user list; clearing the user list view leaves no user selected.
            LoadBrokerSettingsFromModel();
            LoadCertificateSettingsFromModel();
            LoadUserListFromModel();
            LoadGroupListFromModel();
        }
        
        private bool IsUserSelected => _listView.SelectedItems.Count > 0 ? true : false;

        public void LoadCertificateSettings(ApplicationDataDLL.ClientCertificateInfo certificateSettings)
        {
            // A null certificate info leaves both the model and the textboxes unchanged.
            if (certificateSettings == null)
            {
                return;
            }
            _model.LoadCertificateCredentials(certificateSettings);
            LoadCertificateSettingsFromModel();
        }

        private void OnDeleteUserButtonClick(object sender, EventArgs e)
        {
            UserDataViewModel selectedUser = SelectedUser();
            // With no user selected, `SelectedUser` returns null and `List.Remove(null)` finds
            // nothing, so the list only redraws.
            _usersViewModel.Remove(selectedUser);
            RefreshUserListView();
        }

        private void OnAddUserButtonClick(object sender, EventArgs eventArgs)
        {
            string newUserName = _newUserNameTextbox.Text;
            // The name must be non-empty and must not equal an existing name under C#'s ordinal,
            // case-sensitive `!=`, so "bob" and "Bob" can both be added.
            if (IsValidNewUsername(newUserName) == false)
            {
                string errorMessage = GetErrorMessageForUsername(newUserName);
                Log.WarnFormat("Invalid new username: '{0}' : {1}", newUserName, errorMessage);
                DisplayErrorMessage("Invalid username", errorMessage);
                return;
            }
            // The new user starts with no groups and is appended, so after the redraw it is the
            // last item, at `Items.Count - 1`.
            var newUser = new UserDataViewModel { Username = newUserName, Groups = new long[0] };
            _usersViewModel.Add(newUser);
            RefreshUserListView();
            // Selecting the new item raises `SelectedIndexChanged`, which stores the previous
            // user's groups and shows the new user's (empty) groups.
            SelectUserAt(_listView.Items.Count - 1);
            _newUserNameTextbox.Text = "";
        }

        private void OnUserSelected(object sender, EventArgs eventArgs)
        {
            // Copies the checkboxes into the user who was shown before the change; if this ran
            // after `RefreshUserDataControls`, the checkboxes would already hold the new user's
            // groups and the old user's edits would be lost.
            if (_previouslySelectedUser != null)
            {
                UpdateGroupsForUser(_previouslySelectedUser);
            }
            _previouslySelectedUser = SelectedUser();
            RefreshUserDataControls();
        }

        /// <summary>
        /// Runs on the constructor's thread or on a thread-pool thread from the timer, so control
        /// updates are passed to `UIExtensions.UpdateUI`; the status message is translated through
        /// `GetPhrase`.
        /// </summary>
        private void RefreshConnectionStatus() 
        {
            var connectionStatus = _model.GetDataBrokerClientStatus();
            UIExtensions.UpdateUI(_connectionStatusSymbolLabel, () =>
            {
                _connectionStatusSymbolLabel.Symbol = connectionStatus.IsConnected
                    ? Tick
                    : Cross;
                _connectionStatusLabel.Text = _appAdapter.GetPhrase(connectionStatus.Message);
            });
            // Polling adapts to the state: for example, a status of disconnected schedules the
            // next check in 2000 ms, and a status of connected schedules it in 120000 ms, until
            // the next call reschedules it again.
            if (!connectionStatus.IsConnected)
            {
                _connectionStatusTimer.Change((int)TimeSpan.FromSeconds(2).TotalMilliseconds, Timeout.Infinite);
                return;
            }
            _connectionStatusTimer.Change((int)TimeSpan.FromMinutes(2).TotalMilliseconds, Timeout.Infinite);
        }

        private void UpdateGroupsForUser(UserDataViewModel user)
        {
            if (user == null)
            {
                return;
            }
            // Each group item's `Name` holds its numeric group ID as text, as set in
            // `LoadGroupListFromModel`, and this parses it back; only checked items become the
            // user's groups, replacing any earlier list.
            var groups = new List<long>(_groupsListView.CheckedItems.Cast<ListViewItem>().Select(item => long.Parse(item.Name)));
            user.Groups = groups;
        }

        private void OnUserEnabledCheckedChanged(object sender, EventArgs checkBoxXChangeEventArgs)
        {
            UserDataViewModel selectedUser = SelectedUser();
            if (selectedUser == null)
            {
                return;
            }
            // Changes only the view model; nothing is persisted until Apply.
            selectedUser.IsEnabled = _userEnabledCheckbox.Checked;
        }

        private void OnApplyConfigurationButtonClick(object sender, EventArgs eventArgs)
        {
            // Saves the users first. The selected user's checkboxes are then captured so the group
            // mapping saved next reflects what is on screen.
            _model.SaveUsers(_usersViewModel.Select(u => new UserData(u.Username, u.Role, u.IsEnabled)));
            UpdateGroupsForUser(SelectedUser());
            _model.SaveUsersToGroups(GetUserToGroupsMapping()); 
            var newConfiguration = _model.BrokerConfiguration;
            newConfiguration.SchoolId = _schoolIdTextBox.Text;
            newConfiguration.Location = _schoolLocationTextbox.Text;
            newConfiguration.OrganisationId = _organisationIdTextbox.Text;
            // The broker client is stopped and restarted only when the broker settings or the
            // certificate fields differ from the model; user and group changes alone never restart
            // it.
            if (!IsConnectionConfigurationChanged(newConfiguration))
            {
                return;
            }
            SaveConnectionConfiguration(newConfiguration);
        }

        /// <summary>
        /// Stops the client and refreshes the status so that the label shows the disconnection and
        /// polling drops to 2 s, then saves the broker configuration and the certificate in that
        /// order. A failure in the broker save skips the certificate.
        /// </summary>
        private void SaveConnectionConfiguration(BrokerConfiguration currentConfiguration)
        {
            Log.Info("Configuration changed. Stop broker, save and restart");
            try
            {
                _model.StopDataBrokerClient();
                RefreshConnectionStatus();
                _model.SaveBrokerConfiguration(currentConfiguration);
                SaveCertificate();
            }
            catch (BrokerConfigurationException exception)
            {
                // Each failure type gets its own message box; configuration errors show the
                // exception message, and unexpected errors are logged and shown as a generic
                // failure.
                DisplayErrorMessage("Error saving configuration", exception.Message);
            }
            catch (CertificateErrorException exception)
            {
                Log.Error("SaveCertificate: ", exception);
                DisplayErrorMessage("Cannot load certificate", exception.Message);
            }
            catch (Exception exception)
            {
                Log.Error("SaveConnectionConfiguration: ", exception);
                DisplayErrorMessage("Error", "Could not save configuration");
            }
            finally
            {
                // Runs whether or not saving succeeded, so the textboxes show the model's
                // certificate values and the broker client is always started again.
                RefreshCertificateDetails();
                _model.StartDataBrokerClient();
            }
        }

        private void RefreshCertificateDetails()
        {
            UIExtensions.UpdateUI(_certificatePathTextbox, () =>
            {
                _certificatePathTextbox.Text = _model.CertificatePath;
                _certificatePasswordTextbox.Text = _model.CertificatePassword;
            });
        }

        public void OnBrowseForCertificateClick(object sender, EventArgs e)
        {
            try
            {
                // Offers only .pfx files and a single selection; cancelling leaves the path
                // textbox unchanged.
                var openFileDialog = new System.Windows.Forms.OpenFileDialog
                {
                    Filter = _appAdapter.GetPhrase("Certificate") + @" (*.pfx)|*.pfx",
                    FileName = _appAdapter.TaltetraSettings.CustomBackImage,
                    Title = _appAdapter.GetPhrase("Please Select a file"),
                    Multiselect = false
                };
                if (openFileDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                {
                    return;
                }
                string certificatePath = openFileDialog.FileName;
                if (!File.Exists(certificatePath))
                {
                    DisplayErrorMessage("Cannot load certificate", "Cannot find certificate");
                }
                // Only the textbox changes here; the certificate is copied and stored on Apply
                // through `SaveCertificate`.
                _certificatePathTextbox.Text = certificatePath;
            }
            catch (Exception exception)
            {
                // Any exception from the dialog is only logged; the user sees no message.
                Log.Error("OnBrowseForCertificateClick: ", exception);
            }
        }

        public void OnRestartClick(object sender, EventArgs e)
        {
            Log.Info("Restart clicked");
            // Stop, refresh and start: the refresh in between shows the disconnected state and
            // schedules 2 s polling, which later picks up the reconnection.
            _model.StopDataBrokerClient();
            RefreshConnectionStatus();
            _model.StartDataBrokerClient();
        }
        
        private void SaveCertificate()
        {
            // When the model accepts the certificate, the textbox is switched to the model's
            // server-side path for it; on a false result the typed path stays.
            if(_model.TrySaveCertificate(_certificatePathTextbox.Text, _certificatePasswordTextbox.Text))
            {
                UIExtensions.UpdateUI(_certificatePathTextbox, () =>
                {
                    _certificatePathTextbox.Text = _model.CertificatePathOnServer;
                });
            }
        }
        
        private List<UserToGroup> GetUserToGroupsMapping()
        {
            // IDs are numbered from 0 across all users in list order, not per user. For example,
            // users A with groups [3, 7] and B with [7] give (0, A, 3), (1, A, 7) and (2, B, 7).
            var userToGroupList = new List<UserToGroup>();
            var userToGroupId = 0;
            foreach (UserDataViewModel user in _usersViewModel)
            {
                userToGroupList.AddRange(user.Groups.Select(g => new UserToGroup(userToGroupId++, user.Username, (int) g)));
            }
            return userToGroupList;
        }

        private void SelectUserAt(int index)
        {
            // Setting `Selected` raises `SelectedIndexChanged` and so runs `OnUserSelected`;
            // `Select()` then moves focus to the list.
            _listView.Items[index].Selected = true;
            _listView.Select();
        }

        private void RefreshUserListView()
        {
            // Rebuilds the items in view-model order, so list indices match `_usersViewModel`
            // positions. Clearing drops the selection, so the refresh below normally disables the
            // per-user controls.
            _listView.Items.Clear();
            _listView.Items.AddRange(_usersViewModel.Select(u => new ListViewItem(u.Username)).ToArray());
            RefreshUserDataControls();
        }

        private void RefreshUserDataControls()
        {
            // Without a selection, the per-user controls are disabled and unchecked; with one, the
            // new-name box is cleared and the controls show that user.
            if (!IsUserSelected)
            {
                DisableUserControls();
                return;
            }
            _newUserNameTextbox.Clear();
            EnableUserControls();
            UpdateViewForSelectedUser();
        }

        private bool IsConnectionConfigurationChanged(BrokerConfiguration currentConfiguration)
        {
            // A change in the broker settings (by `BrokerConfiguration.Equals`), the certificate
            // path or the password each counts as a connection change.
            return
                !currentConfiguration.Equals(_model.BrokerConfiguration) ||
                _certificatePathTextbox.Text != _model.CertificatePath ||
                _certificatePasswordTextbox.Text != _model.CertificatePassword;
        }

        private bool IsValidNewUsername(string newUsername)
        {
            return string.IsNullOrEmpty(newUsername) == false &&
                   _usersViewModel.All(u => u.Username != newUsername);
        }

        private void UpdateViewForSelectedUser()
        {
            var user = SelectedUser();
            // Unchecks every group and then checks those whose `Name` matches one of the user's
            // group IDs. IDs with no visible item, for example the filtered printing groups, match
            // nothing and are skipped by the null filter.
            _userEnabledCheckbox.Checked = user?.IsEnabled ?? false;
            List<ListViewItem> groupListViewItems =
                _groupsListView.Items.Cast<ListViewItem>().ToList();
            foreach (ListViewItem checkedGroupListViewItem in groupListViewItems)
            {
                checkedGroupListViewItem.Checked = false;
            }
            var selectedUsersGroups =
                user?.Groups?.Select(groupId => groupListViewItems.FirstOrDefault(v => v.Name == $"{groupId}"))
                ?? new List<ListViewItem>();
            foreach (var group in selectedUsersGroups.Where(g=>g != null))
            {
                group.Checked = true;
            }
        }

        private void EnableUserControls()
        {
            _userEnabledCheckbox.Enabled = true;
            _groupsListView.Enabled = true;
        }

        private void DisableUserControls()
        {
            _userEnabledCheckbox.Enabled = false;
            _userEnabledCheckbox.Checked = false;
            _groupsListView.Enabled = false;
        }

        /// <summary>
        /// Looks the user up by the selected item's text, which is the username; names are unique
        /// because `IsValidNewUsername` rejects duplicates.
        /// </summary>
        private UserDataViewModel SelectedUser()
        {
            if (IsUserSelected == false)
            {
                return null;
            }
            string username = _listView.SelectedItems[0].Text;
            return _usersViewModel.FirstOrDefault(u => u.Username == username);
        }

        private void LoadBrokerSettingsFromModel()
        {
            // Reloads broker settings inside the model before the textboxes read them, so a revert
            // discards edits made in the textboxes.
            _model.LoadBrokerSettings();
            _brokerAddressConfigurationLabel.Text = _model.ConfiguredBrokerAddress;
            _schoolIdTextBox.Text = _model.BrokerConfiguration.SchoolId;
            _schoolLocationTextbox.Text = _model.BrokerConfiguration.Location;
            _organisationIdTextbox.Text = _model.BrokerConfiguration.OrganisationId;
        }

        private void LoadCertificateSettingsFromModel()
        {
            _certificatePathTextbox.Text = _model.CertificatePath;
            _certificatePasswordTextbox.Text = _model.CertificatePassword;
        }

        private void LoadGroupListFromModel()
        {
            _groupsListView.Items.Clear();
            // Each group item shows the group name, and its `Name` carries the group ID used by
            // the checkbox logic; the two printing-disabled groups are never listed.
            IEnumerable<ListViewItem> groupList = _model.GroupsList.ToList()
                .Where(g => g.Name != "Printing Disabled" && g.Name != "Printing Disabled (COMPUTER)")
                .Select(g => new ListViewItem(g.Name) { Name = $"{g.Id}" });
            _groupsListView.Items.AddRange(groupList.ToArray());
            RefreshUserDataControls();
        }

        private void LoadUserListFromModel()
        {
            // `Groups` is a deferred LINQ query over the model's mapping, evaluated each time it
            // is enumerated, until `UpdateGroupsForUser` replaces it with a concrete list.
            _usersViewModel = _model.InsightUserList.Select(u => new UserDataViewModel
            {
                Username = u.Username,
                Role = u.Role,
                IsEnabled = u.IsEnabled,
                Groups = _model.UsersToGroups.Where(ug => ug.Username == u.Username).Select(g => (long)g.GroupId)
            }).ToList();
            // Unlike `RefreshUserListView`, this does not refresh the per-user controls; callers
            // that need that rely on `LoadGroupListFromModel` running afterwards.
            _listView.Items.Clear();
            _listView.Items.AddRange(_usersViewModel.Select(u => new ListViewItem(u.Username)).ToArray());
        }

        private string GetErrorMessageForUsername(string newUsername)
        {
            // Repeats the checks of `IsValidNewUsername` in the same order to pick a message; the
            // last message is a fallback for any case that passes both.
            if (string.IsNullOrEmpty(newUsername))
            {
                return "Blank usernames are not allowed";
            }
            if (_usersViewModel.Any(u => u.Username == newUsername))
            {
                return "Duplicate usernames are not allowed";
            }
            return "Error with username";
        }

        private void RefreshInsightLicensedStatus()
        {
            bool isInsightLicensed = _model.GetIsInsightLicensed();
            UpdateDisplayForInsightLicenseStatus(isInsightLicensed);
            // Connection polling starts only once licensed; while unlicensed, the 5 s licence
            // timer keeps calling back here until a check succeeds.
            if (isInsightLicensed)
            {
                RefreshConnectionStatus();
            }
        }

        private void UpdateDisplayForInsightLicenseStatus(bool isLicensed)
        {
            UIExtensions.UpdateUI(_connectionStatusSymbolLabel, () =>
            {
                // When licensed the label is cleared, and `RefreshConnectionStatus` then fills in
                // the connection message; every input and button follows the licence flag.
                _connectionStatusLabel.Text = isLicensed ? "" : _appAdapter.GetPhrase("Insight not licenced");
                _listView.Enabled = isLicensed;
                _userEnabledCheckbox.Enabled = isLicensed;
                _newUserNameTextbox.Enabled = isLicensed;
                _groupsListView.Enabled = isLicensed;
                _certificatePathTextbox.Enabled = isLicensed;
                _certificatePasswordTextbox.Enabled = isLicensed;
                _brokerAddressConfigurationLabel.Enabled = isLicensed;
                _schoolIdTextBox.Enabled = isLicensed;
                _schoolLocationTextbox.Enabled = isLicensed;
                _organisationIdTextbox.Enabled = isLicensed;
                _addUserButton.Enabled = isLicensed;
                _restartButton.Enabled = isLicensed;
                _browseButton.Enabled = isLicensed;
                _deleteUserButton.Enabled = isLicensed;
                _refreshGroupsButton.Enabled = isLicensed;
                _applyConfigurationButton.Enabled = isLicensed;
            });
            _connectionStatusSymbolLabel.Symbol = isLicensed ? Tick : Cross;
            if (!isLicensed)
            {
                // One-shot recheck in 5000 ms. Once licensed, the timer is not rescheduled again,
                // and connection polling takes over.
                _insightNotLicencedTimer.Change((int)TimeSpan.FromSeconds(5).TotalMilliseconds, Timeout.Infinite);
            }
        }

        private void DisplayErrorMessage(string caption, string message)
        {
            // The caption and message are translated through `GetPhrase`, and the status label is
            // passed to `UIExtensions.UpdateUI` as the control, as for the other updates that
            // timer threads can trigger.
            UIExtensions.UpdateUI(_connectionStatusSymbolLabel, () =>
            {
                MessageBoxEx.Show(_appAdapter.GetPhrase(message),
                    "Taltetra Server - " + _appAdapter.GetPhrase(caption),
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            });
        }
    }
}
