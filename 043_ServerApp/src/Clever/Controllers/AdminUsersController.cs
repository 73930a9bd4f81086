/*
 * Maintains the SIS admin-user list. A combo box offers the users returned by the provider who are
 * not yet admins, and a list view shows the current admins. Initialise fills both views from the
 * configuration, fixes their layout and captions, then attaches the handlers. Adding or removing a
 * user moves the name between the two controls. The list view's contents then replace AdminUsers
 * in the shared configuration, and the import button is disabled while apply is enabled.
 * OnFocusChange recomputes whether the add and remove buttons are usable after each selection
 * change.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using ServerApp.Models;

namespace ServerApp.Clever.Controllers
{
    public class AdminUsersController
    {
        private bool _eventHandlersRegister;
        private SisConfiguration _sisConfiguration;
        /// <summary>
        /// The SelectedIndex a WinForms ComboBox reports when no item is selected.
        /// </summary>
        private const int UnselectedComboBoxIndex = -1;
        /// <summary>
        /// Key under which the person image is stored in the ImageList; each list item's ImageKey
        /// must match it to show the icon.
        /// </summary>
        private const string PersonImageKey = "icon";
        private readonly ButtonX _applyButton;
        private readonly ComboBox _sisAdminUserComboBox;
        private readonly ListViewEx _sisAdminUsersListView;
        private readonly ButtonX _sisAddAdminUserButton;
        private readonly ButtonX _sisRemoveAdminUsersButton;
        private readonly LabelX _sisAdminUsersLabel;
        private readonly ButtonX _importButton;
        /// <summary>
        /// Called on every Initialise to get the candidate user names, so the views reflect the
        /// users available at that moment.
        /// </summary>
        private readonly Func<IEnumerable<string>> _consoleAccessRightsUsersProvider;
        private readonly Image _image;
        private readonly IServerAppAdapter _adapter;

        public AdminUsersController(
            ButtonX applyButton,
            ComboBox sisAdminUserComboBox,
            ListViewEx sisAdminUsersListView,
            ButtonX sisAddAdminUserButton,
            ButtonX sisRemoveAdminUsersButton,
            LabelX sisAdminUsersLabel,
            ButtonX importButton,
            Func<IEnumerable<string>> consoleAccessRightsUsersProvider,
            Image image,
            IServerAppAdapter adapter)
        {
            _applyButton = applyButton;
            _sisAdminUserComboBox = sisAdminUserComboBox;
            _sisAdminUsersListView = sisAdminUsersListView;
            _sisAddAdminUserButton = sisAddAdminUserButton;
            _sisRemoveAdminUsersButton = sisRemoveAdminUsersButton;
            _sisAdminUsersLabel = sisAdminUsersLabel;
            _importButton = importButton;
            _consoleAccessRightsUsersProvider = consoleAccessRightsUsersProvider;
            _image = image;
            _adapter = adapter;
        }

        /// <summary>
        /// Population comes first so that the layout and button states set next apply to filled
        /// controls. Handlers are attached last, so filling the views triggers none of them.
        /// </summary>
        public void Initialise(SisConfiguration sisConfiguration)
        {
            _sisConfiguration = sisConfiguration;

            PopulateAdminUsersViews();
            SetInitialUIState();
            RegisterEventHandlers();
        }

        /// <summary>
        /// The combo box gets the provider's users minus current admins, and the list view gets the
        /// admins that the provider also returns. Example: users {A, B, C} and admins {B, D} give
        /// combo {A, C} and list {B}. D is not shown, and the next add or remove rebuilds
        /// AdminUsers from the list, so D is then dropped from the configuration.
        /// </summary>
        private void PopulateAdminUsersViews()
        {
            var allUsers = _consoleAccessRightsUsersProvider().ToList();
            var adminUsers = _sisConfiguration.AdminUsers;

            // A fresh ImageList holding the single person image is built on each call and assigned
            // to the list view.
            var imageList = new ImageList();
            imageList.Images.Add(PersonImageKey, _image);
            _sisAdminUsersListView.SmallImageList = imageList;

            _sisAdminUsersListView.Items.Clear();

            _sisAdminUserComboBox.Items.Clear();
            // Except uses set semantics, so a name the provider returns twice appears only once in
            // the combo box.
            _sisAdminUserComboBox.Items.AddRange(allUsers.Except(adminUsers).Cast<object>().ToArray());

            _sisAdminUsersListView.Items.AddRange(
                adminUsers.Where(x => allUsers.Contains(x)).Select(CreateListViewItemWithIcon).ToArray());
        }

        /// <summary>
        /// Both controls are sorted, so names added back on removal land in alphabetical order. Add
        /// and Remove start disabled until OnFocusChange sees a selection.
        /// </summary>
        private void SetInitialUIState()
        {
            _sisAdminUserComboBox.Sorted = true;
            _sisAddAdminUserButton.Enabled = false;
            _sisRemoveAdminUsersButton.Enabled = false;
            _sisAdminUsersListView.MultiSelect = false;
            _sisAdminUsersListView.HideSelection = false;
            _sisAdminUsersListView.FullRowSelect = true;
            _sisAdminUsersListView.Sorting = SortOrder.Ascending;
            _sisAdminUsersListView.Columns.Clear();
            _sisAdminUsersListView.Columns.Add(new ColumnHeader { Width = 390 });
            _sisAdminUsersListView.Enabled = true;
            _sisAdminUserComboBox.Enabled = true;
            _sisAddAdminUserButton.Tooltip = _adapter.GetPhrase("Add admin user");
            _sisRemoveAdminUsersButton.Tooltip = _adapter.GetPhrase("Remove admin user");
            _sisAdminUsersLabel.Text = _adapter.GetPhrase("These users will be granted access to all SIS groups during the next import with full access rights:");
            _sisAdminUserComboBox.Text = _adapter.GetPhrase("Select user");
        }

        /// <summary>
        /// Guarded by the same flag pattern as the other controller, so repeated Initialise calls
        /// do not stack click, key or selection handlers.
        /// </summary>
        private void RegisterEventHandlers()
        {
            if (_eventHandlersRegister) return;

            _sisAddAdminUserButton.Click += OnAddAdminUserButtonClick;
            _sisRemoveAdminUsersButton.Click += OnRemoveAdminUserButtonClick;
            _sisAdminUserComboBox.KeyDown += OnAdminUserKeyDown;

            _sisAdminUserComboBox.SelectedIndexChanged += OnFocusChange;
            _sisAdminUserComboBox.LostFocus += OnFocusLost;
            _sisAdminUsersListView.ItemSelectionChanged += OnFocusChange;

            _eventHandlersRegister = true;
        }

        public void UnregisterEventHandlers()
        {
            _sisAddAdminUserButton.Click -= OnAddAdminUserButtonClick;
            _sisRemoveAdminUsersButton.Click -= OnRemoveAdminUserButtonClick;
            _sisAdminUserComboBox.KeyDown -= OnAdminUserKeyDown;

            _sisAdminUserComboBox.SelectedIndexChanged -= OnFocusChange;
            _sisAdminUserComboBox.LostFocus -= OnFocusLost;
            _sisAdminUsersListView.ItemSelectionChanged -= OnFocusChange;

            _eventHandlersRegister = false;
        }

        private static ListViewItem CreateListViewItemWithIcon(string name)
        {
            return new ListViewItem
            {
                Text = name,
                ImageKey = PersonImageKey
            };
        }

        /// <summary>
        /// Replaces AdminUsers wholesale with the text of the list view items, so the configuration
        /// mirrors the list rather than being patched incrementally.
        /// </summary>
        private void UpdateSisConfiguration()
        {
            _sisConfiguration.AdminUsers = _sisAdminUsersListView.Items.Transform(user => user.Text).ToList();
        }

        /// <summary>
        /// Returns early when nothing is selected in the combo box or the name is already in the
        /// list, leaving the configuration and buttons untouched. Otherwise it moves the name into
        /// the list and restores the placeholder text. It then recomputes button states, writes the
        /// configuration and marks apply as pending.
        /// </summary>
        private void OnAddAdminUserButtonClick(object sender, EventArgs args)
        {
            var adminUserIndex = _sisAdminUserComboBox.SelectedIndex;
            if (adminUserIndex == UnselectedComboBoxIndex)
                return;
            var adminUser = _sisAdminUserComboBox.Items[adminUserIndex].ToString();

            if (_sisAdminUsersListView.Items.Filter(i => i.Text == adminUser).Any())
                return;

            _sisAdminUsersListView.Items.Add(CreateListViewItemWithIcon(adminUser));
            _sisAdminUserComboBox.Items.Remove(adminUser);

            _sisAdminUserComboBox.Text = _adapter.GetPhrase("Select user");
            OnFocusChange(sender, args);
            UpdateSisConfiguration();

            _importButton.Enabled = false;
            _applyButton.Enabled = true;
        }

        private void OnRemoveAdminUserButtonClick(object sender, EventArgs args)
        {
            // ToList snapshots the selected items first, because removing items from the
            // collection while enumerating it directly would invalidate the enumeration.
            foreach (var selected in _sisAdminUsersListView.Items.Filter(i => i.Selected).ToList())
            {
                _sisAdminUsersListView.Items.Remove(selected);
                _sisAdminUserComboBox.Items.Add(selected.Text);
            }

            OnFocusChange(sender, args);
            UpdateSisConfiguration();

            _importButton.Enabled = false;
            _applyButton.Enabled = true;
        }

        /// <summary>
        /// Enter in the combo box acts like the add button; the KeyEventArgs is passed on as plain
        /// EventArgs.
        /// </summary>
        private void OnAdminUserKeyDown(object sender, KeyEventArgs eventArgs)
        {
            if (eventArgs.KeyCode == Keys.Return) OnAddAdminUserButtonClick(sender, eventArgs);
        }

        /// <summary>
        /// Puts the placeholder back when the user leaves the combo box with its text cleared.
        /// </summary>
        private void OnFocusLost(object sender, EventArgs args)
        {
            if (string.IsNullOrEmpty(_sisAdminUserComboBox.Text))
            {
                _sisAdminUserComboBox.Text = _adapter.GetPhrase("Select user");
            }
        }

        /// <summary>
        /// Shared by the combo box's SelectedIndexChanged and the list view's ItemSelectionChanged,
        /// and also called after add or remove. Remove is enabled when any list item is selected,
        /// and Add when the combo box has a selected index.
        /// </summary>
        private void OnFocusChange(object sender, EventArgs args)
        {
            _sisRemoveAdminUsersButton.Enabled = _sisAdminUsersListView.Items.Filter(i => i.Selected).Any();
            _sisAddAdminUserButton.Enabled =
                (_sisAdminUserComboBox.SelectedIndex != UnselectedComboBoxIndex);
        }
    }
}
