/*
 * Binds eight access-right checkboxes to the AccessRights section of a shared SisConfiguration
 * object. Initialise stores the configuration, copies its flags into the checkboxes and sets
 * localised captions, then subscribes the change handler. From then on, any checkbox change writes
 * all eight flags back into the same configuration object, disables the import button and enables
 * the apply button. UnregisterEventHandlers detaches the handler so the controls can be reloaded
 * or torn down without writing back.
 */
using ServerApp.Models;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using System;
using System.Windows.Forms;

namespace ServerApp.Clever.Controllers
{
    public class AccessRightsController
    {
        /// <summary>
        /// Set once the CheckedChanged handlers are attached, so RegisterEventHandlers adds them at
        /// most once until UnregisterEventHandlers clears it.
        /// </summary>
        private bool _eventHandlersRegister;
        /// <summary>
        /// Assigned only by Initialise; OnSettingsChanged mutates this object in place, so edits
        /// land directly in whatever instance the caller passed in.
        /// </summary>
        private SisConfiguration _sisConfiguration;
        private readonly ButtonX _applyButton;
        private readonly CheckBoxX _basicConsoleOnlyCheckbox;
        private readonly CheckBoxX _manageGroupMembersCheckbox;
        private readonly CheckBoxX _manageGroupPoliciesCheckbox;
        private readonly CheckBoxX _manageClassroomLayoutCheckbox;
        private readonly CheckBoxX _manageGroupAccessRightsCheckbox;
        private readonly CheckBoxX _manageGroupSettingsCheckbox;
        private readonly CheckBoxX _manageGroupNameCheckbox;
        private readonly CheckBoxX _deleteGroupCheckbox;
        private readonly GroupBox _accessRightsGroupBox;
        private readonly ButtonX _importButton;
        private readonly IServerAppAdapter _adapter;

        public AccessRightsController(
            ButtonX applyButton,
            CheckBoxX basicConsoleOnlyCheckbox,
            CheckBoxX manageGroupMembersCheckbox,
            CheckBoxX manageGroupPoliciesCheckbox,
            CheckBoxX manageClassroomLayoutCheckbox,
            CheckBoxX manageGroupAccessRightsCheckbox,
            CheckBoxX manageGroupSettingsCheckbox,
            CheckBoxX manageGroupNameCheckbox,
            CheckBoxX deleteGroupCheckbox,
            GroupBox accessRightsGroupBox,
            ButtonX importButton,
            IServerAppAdapter adapter)
        {
            _applyButton = applyButton;
            _basicConsoleOnlyCheckbox = basicConsoleOnlyCheckbox;
            _manageGroupMembersCheckbox = manageGroupMembersCheckbox;
            _manageGroupPoliciesCheckbox = manageGroupPoliciesCheckbox;
            _manageClassroomLayoutCheckbox = manageClassroomLayoutCheckbox;
            _manageGroupAccessRightsCheckbox = manageGroupAccessRightsCheckbox;
            _manageGroupSettingsCheckbox = manageGroupSettingsCheckbox;
            _manageGroupNameCheckbox = manageGroupNameCheckbox;
            _deleteGroupCheckbox = deleteGroupCheckbox;
            _accessRightsGroupBox = accessRightsGroupBox;
            _importButton = importButton;
            _adapter = adapter;
        }

        /// <summary>
        /// The configuration values are loaded before handlers are attached, so the initial Checked
        /// assignments do not run OnSettingsChanged. If handlers from an earlier call are still
        /// registered, each loaded value that differs from the current state fires it and flips the
        /// import and apply buttons.
        /// </summary>
        public void Initialise(SisConfiguration sisConfiguration)
        {
            _sisConfiguration = sisConfiguration;

            SetInitialUIState();
            RegisterEventHandlers();
        }

        /// <summary>
        /// Copies BasicConsoleOnly and the seven FineGrainedSettings flags into their checkboxes,
        /// then sets captions and the group box title through the adapter's GetPhrase lookup.
        /// </summary>
        private void SetInitialUIState()
        {
            _basicConsoleOnlyCheckbox.Checked = _sisConfiguration.AccessRights.BasicConsoleOnly;
            _manageGroupMembersCheckbox.Checked = _sisConfiguration.AccessRights.FineGrainedSettings.ManageGroupMembers;
            _manageGroupPoliciesCheckbox.Checked = _sisConfiguration.AccessRights.FineGrainedSettings.ManageGroupPolicies;
            _manageClassroomLayoutCheckbox.Checked = _sisConfiguration.AccessRights.FineGrainedSettings.ManageClassroomLayout;
            _manageGroupAccessRightsCheckbox.Checked = _sisConfiguration.AccessRights.FineGrainedSettings.ManageGroupAccessRights;
            _manageGroupSettingsCheckbox.Checked = _sisConfiguration.AccessRights.FineGrainedSettings.ManageGroupSettings;
            _manageGroupNameCheckbox.Checked = _sisConfiguration.AccessRights.FineGrainedSettings.ManageGroupName;
            _deleteGroupCheckbox.Checked = _sisConfiguration.AccessRights.FineGrainedSettings.CanDeleteGroup;

            _basicConsoleOnlyCheckbox.Text = _adapter.GetPhrase("Basic Console Only");
            _manageGroupMembersCheckbox.Text = _adapter.GetPhrase("Manage Group Members");
            _manageGroupPoliciesCheckbox.Text = _adapter.GetPhrase("Manage Group Policies");
            _manageClassroomLayoutCheckbox.Text = _adapter.GetPhrase("Manage Room Layout");
            _manageGroupAccessRightsCheckbox.Text = _adapter.GetPhrase("Manage Group Access Rights");
            _manageGroupSettingsCheckbox.Text = _adapter.GetPhrase("Manage Group Settings");
            _manageGroupNameCheckbox.Text = _adapter.GetPhrase("Manage Group Name");
            _deleteGroupCheckbox.Text = _adapter.GetPhrase("Delete Group");

            _accessRightsGroupBox.Text = _adapter.GetPhrase("Teacher's access rights for SIS groups applied on import");
        }

        /// <summary>
        /// Without the flag, calling Initialise twice would subscribe OnSettingsChanged twice per
        /// checkbox, and each click would run it twice.
        /// </summary>
        private void RegisterEventHandlers()
        {
            if (_eventHandlersRegister) return;

            _basicConsoleOnlyCheckbox.CheckedChanged += OnSettingsChanged;
            _manageGroupMembersCheckbox.CheckedChanged += OnSettingsChanged;
            _manageGroupPoliciesCheckbox.CheckedChanged += OnSettingsChanged;
            _manageClassroomLayoutCheckbox.CheckedChanged += OnSettingsChanged;
            _manageGroupAccessRightsCheckbox.CheckedChanged += OnSettingsChanged;
            _manageGroupSettingsCheckbox.CheckedChanged += OnSettingsChanged;
            _manageGroupNameCheckbox.CheckedChanged += OnSettingsChanged;
            _deleteGroupCheckbox.CheckedChanged += OnSettingsChanged;

            _eventHandlersRegister = true;
        }

        /// <summary>
        /// Has no flag check, because removing a delegate that is not subscribed leaves a .NET
        /// event unchanged. Clearing the flag lets a later Initialise subscribe again.
        /// </summary>
        public void UnregisterEventHandlers()
        {
            _basicConsoleOnlyCheckbox.CheckedChanged -= OnSettingsChanged;
            _manageGroupMembersCheckbox.CheckedChanged -= OnSettingsChanged;
            _manageGroupPoliciesCheckbox.CheckedChanged -= OnSettingsChanged;
            _manageClassroomLayoutCheckbox.CheckedChanged -= OnSettingsChanged;
            _manageGroupAccessRightsCheckbox.CheckedChanged -= OnSettingsChanged;
            _manageGroupSettingsCheckbox.CheckedChanged -= OnSettingsChanged;
            _manageGroupNameCheckbox.CheckedChanged -= OnSettingsChanged;
            _deleteGroupCheckbox.CheckedChanged -= OnSettingsChanged;

            _eventHandlersRegister = false;
        }

        /// <summary>
        /// Ignores the sender and rewrites all eight flags from the current checkbox states. One
        /// handler therefore serves every checkbox, and the configuration always matches the full
        /// UI state. For example, ticking Delete Group alone still rewrites the other seven flags
        /// with their unchanged values.
        /// </summary>
        private void OnSettingsChanged(object sender, EventArgs args)
        {
            _sisConfiguration.AccessRights.BasicConsoleOnly = _basicConsoleOnlyCheckbox.Checked;
            _sisConfiguration.AccessRights.FineGrainedSettings.ManageGroupMembers = _manageGroupMembersCheckbox.Checked;
            _sisConfiguration.AccessRights.FineGrainedSettings.ManageGroupPolicies = _manageGroupPoliciesCheckbox.Checked;
            _sisConfiguration.AccessRights.FineGrainedSettings.ManageClassroomLayout = _manageClassroomLayoutCheckbox.Checked;
            _sisConfiguration.AccessRights.FineGrainedSettings.ManageGroupAccessRights = _manageGroupAccessRightsCheckbox.Checked;
            _sisConfiguration.AccessRights.FineGrainedSettings.ManageGroupSettings = _manageGroupSettingsCheckbox.Checked;
            _sisConfiguration.AccessRights.FineGrainedSettings.ManageGroupName = _manageGroupNameCheckbox.Checked;
            _sisConfiguration.AccessRights.FineGrainedSettings.CanDeleteGroup = _deleteGroupCheckbox.Checked;

            // Any edit leaves the configuration changed but not applied, so import is blocked
            // until apply is used.
            _importButton.Enabled = false;
            _applyButton.Enabled = true;
        }
    }
}
