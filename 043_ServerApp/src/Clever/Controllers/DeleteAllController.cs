/*
 * Handles the remove-all-data button for the Clever settings, asking for confirmation, then
 * telling the server to remove imported groups and resetting the district, school and schedule
 * controls and the shared SisConfiguration to empty values. Initialise only stores the
 * configuration and subscribes the click handler once. RemoveAllData is public and skips the
 * confirmation, so other callers can reset without a prompt.
 */
using System;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;

namespace ServerApp.Clever.Controllers
{
    public class DeleteAllController
    {
        private readonly ButtonX _applyButton;
        private readonly ButtonX _removeAllDataButton;
        private readonly TextBoxX _schoolIdTextBox;
        private readonly TextBoxX _districtIdTextBox;
        private readonly ListViewEx _schoolIdListView;
        private readonly CheckBoxX _scheduledImportCheckBox;
        private readonly DateTimePicker _scheduledImportTime;
        private readonly ButtonX _importButton;
        private readonly IServerAppAdapter _adapter;

        /// <summary>
        /// Set by Initialise; RemoveAllData dereferences it, so Initialise must run before any
        /// reset.
        /// </summary>
        private SisConfiguration _sisConfiguration;
        private bool _eventHandlersRegister;

        public DeleteAllController(ButtonX applyButton,
                                   ButtonX removeAllDataButton,
                                   TextBoxX schoolIdTextBox,
                                   TextBoxX districtIdTextBox,
                                   ListViewEx schoolIdListView,
                                   CheckBoxX scheduledImportCheckBox,
                                   DateTimePicker scheduledImportTime,
                                   ButtonX importButton,
                                   IServerAppAdapter adapter)
        {
            _applyButton = applyButton;
            _removeAllDataButton = removeAllDataButton;
            _schoolIdTextBox = schoolIdTextBox;
            _districtIdTextBox = districtIdTextBox;
            _schoolIdListView = schoolIdListView;
            _scheduledImportCheckBox = scheduledImportCheckBox;
            _scheduledImportTime = scheduledImportTime;
            _importButton = importButton;
            _adapter = adapter;
        }

        /// <summary>
        /// No UI state is set here; the controls keep whatever the other controllers put in them
        /// until a reset.
        /// </summary>
        public void Initialise(SisConfiguration sisConfiguration)
        {
            _sisConfiguration = sisConfiguration;

            RegisterEventHandlers();
        }

        private void RegisterEventHandlers()
        {
            if (_eventHandlersRegister)
            {
                return;
            }

            _removeAllDataButton.Click += OnRemoveAllDataClick;

            _eventHandlersRegister = true;
        }

        public void UnregisterEventHandlers()
        {
            _removeAllDataButton.Click -= OnRemoveAllDataClick;

            _eventHandlersRegister = false;
        }

        private void OnRemoveAllDataClick(object sender, EventArgs args)
        {
            // Any answer other than Yes, including closing the dialog, leaves all data and
            // controls untouched.
            DialogResult result = _adapter.ShowMessageDialog(_adapter.GetPhrase("This will remove all SIS imported groups and schools. Are you sure?"),
                                                                         _adapter.GetPhrase("Remove all SIS groups and schools"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning);
            if(result != DialogResult.Yes)
            {
                return;
            }
            RemoveAllData();
        }

        public void RemoveAllData()
        {
            // The server request is sent before the local state is cleared.
            _adapter.SendMessageToServer("CLEVER_REMOVE_ALL_GROUPS");
            _districtIdTextBox.Text = "";
            // After the reset the district box is editable only when Clever is the import source;
            // a null ImportSource leaves it disabled.
            _districtIdTextBox.Enabled = _sisConfiguration.ImportSource != null && _sisConfiguration.ImportSource.Option == SisImportOption.Clever;
            _sisConfiguration.DistrictId = "";

            _schoolIdTextBox.Text = "";
            _schoolIdListView.Items.Clear();
            // A fresh list replaces the old one, so any other holder of the previous list no
            // longer sees the configuration's IDs.
            _sisConfiguration.SchoolIds = new System.Collections.Generic.List<string>();

            _scheduledImportCheckBox.Checked = false;
            _scheduledImportCheckBox.Enabled = false;
            // DateTime.Today is midnight of the current day, so picker and configuration both
            // reset to 00:00.
            _scheduledImportTime.Value = DateTime.Today;
            _scheduledImportTime.Enabled = false;
            _sisConfiguration.IsImportScheduleEnabled = false;
            _sisConfiguration.ScheduledImportTime = DateTime.Today;

            _sisConfiguration.DistrictId = "";
            _sisConfiguration.SchoolIds = new System.Collections.Generic.List<string>();
            _sisConfiguration.IsImportScheduleEnabled = false;
            _sisConfiguration.ScheduledImportTime = DateTime.Today;

            // As with other edits, Import is disabled and Apply enabled so the cleared
            // configuration is applied before importing.
            _importButton.Enabled = false;
            _applyButton.Enabled = true;
        }
    }
}
