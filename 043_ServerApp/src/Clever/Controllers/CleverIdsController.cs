/*
 * Backs the Clever district and school ID section of the settings UI, keeping the text boxes, the
 * school list view and a shared SisConfiguration in step. Initialise stores the configuration and
 * retrieved school info, fills the controls, then hooks the control events once. Adding a school
 * fetches district and school data through ICleverIntegration for the typed district ID, checks
 * the typed IDs against the result, and records them in the configuration and the list. Removing
 * deletes the selected rows from both. The district box stays editable only while no school IDs
 * are configured, and each change disables Import and enables Apply.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Clever;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using log4net;

namespace ServerApp.Clever.Controllers
{
    public class CleverIdsController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly ButtonX _applyButton;
        private readonly ButtonX _addSchoolButton;
        private readonly ButtonX _removeSchoolIdButton;
        private readonly LabelX _districtNameLabel;
        private readonly LabelX _schoolNameLabel;
        private readonly TextBoxX _schoolIdTextBox;
        private readonly TextBoxX _districtIdTextBox;
        private readonly ListViewEx _schoolIdListView;
        private readonly ButtonX _importButton;
        private readonly CheckBoxX _scheduledImportCheckBox;
        private readonly DateTimePicker _scheduledImportTime;
        private readonly IServerAppAdapter _adapter;
        private readonly ICleverIntegration _cleverIntegration;

        private SisConfiguration _sisConfiguration;
        /// <summary>
        /// Shared with the caller: a successful or failed fetch overwrites District, Schools and
        /// ErrorMessage on this same instance rather than replacing it.
        /// </summary>
        private RetrieveInfo _schoolInfo;
        /// <summary>
        /// Guards RegisterEventHandlers so repeated Initialise calls do not subscribe the same
        /// handlers twice.
        /// </summary>
        private bool _eventHandlersRegister;

        public CleverIdsController(ButtonX applyButton,
                                   ButtonX addSchoolButton,
                                   ButtonX removeSchoolIdButton,
                                   LabelX districtNameLabel,
                                   LabelX schoolNameLabel,
                                   TextBoxX schoolIdTextBox,
                                   TextBoxX districtIdTextBox,
                                   ListViewEx schoolIdListView,
                                   ButtonX importButton,
                                   CheckBoxX scheduledImportCheckBox,
                                   DateTimePicker scheduledImportTime,
                                   IServerAppAdapter adapter,
                                   ICleverIntegration cleverIntegration)
        {
            _applyButton = applyButton;
            _addSchoolButton = addSchoolButton;
            _removeSchoolIdButton = removeSchoolIdButton;
            _districtNameLabel = districtNameLabel;
            _schoolNameLabel = schoolNameLabel;
            _schoolIdTextBox = schoolIdTextBox;
            _districtIdTextBox = districtIdTextBox;
            _schoolIdListView = schoolIdListView;
            _importButton = importButton;
            _scheduledImportCheckBox = scheduledImportCheckBox;
            _scheduledImportTime = scheduledImportTime;
            _adapter = adapter;
            _cleverIntegration = cleverIntegration;
        }
        

        /// <summary>
        /// UI state is filled before the handlers are attached, so setting the text boxes here does
        /// not run OnIdsChanged.
        /// </summary>
        public void Initialise(SisConfiguration sisConfiguration, RetrieveInfo schoolInfo)
        {
            _sisConfiguration = sisConfiguration;
            _schoolInfo = schoolInfo;
            SetInitialUIState();
            RegisterEventHandlers();
        }

        private void SetInitialUIState()
        {
            _schoolIdListView.Items.Clear();
            _districtIdTextBox.Text = _sisConfiguration.DistrictId;
            _districtNameLabel.Text = _schoolInfo.District == null ? "" : _schoolInfo.District.Name;
            _schoolIdTextBox.Text = "";
            _schoolNameLabel.Text = "";
            _addSchoolButton.Enabled = false;
            _removeSchoolIdButton.Enabled = false;
            _addSchoolButton.Tooltip = _adapter.GetPhrase("Add School ID");
            _removeSchoolIdButton.Tooltip = _adapter.GetPhrase("Remove School ID");
            _schoolIdListView.FullRowSelect = true;
            _schoolIdListView.MultiSelect = false;
            _schoolIdListView.HideSelection = false;
            _schoolIdListView.Columns.Add(new ColumnHeader
            {
                Text = _adapter.GetPhrase("ID"),
                Width = 200
            });
            _schoolIdListView.Columns.Add(new ColumnHeader
            {
                Text = _adapter.GetPhrase("Name"),
                Width = 200
            });
            // A null Schools list becomes empty so the loop below and later lookups have something
            // to enumerate.
            if(_schoolInfo.Schools == null)
            {
                _schoolInfo.Schools = new List<School>();
            }
            // Only schools present both in the retrieved info and in the configured IDs are
            // listed; a configured ID the fetch did not return gets no row.
            foreach(var s in _schoolInfo.Schools)
            {
                if(_sisConfiguration.SchoolIds.Contains(s.Id))
                {
                    // The row's Name key is the school ID, which ContainsKey in the add handler
                    // and the removal from SchoolIds rely on.
                    _schoolIdListView.Items.Add(new ListViewItem(new[] { s.Id, s.Name }) { Name = s.Id });
                }
            }


            DisableScheduledImportUiIfRequired();

            SetDistrictIdEnabledState();
        }

        private void RegisterEventHandlers()
        {
            if (_eventHandlersRegister)
            {
                return;
            }

            _districtIdTextBox.TextChanged += OnIdsChanged;
            _schoolIdTextBox.TextChanged += OnIdsChanged;
            _schoolIdListView.SelectedIndexChanged += OnSchoolSelectionChanged;
            _addSchoolButton.Click += OnAddSchoolButtonClicked;
            _removeSchoolIdButton.Click += OnRemoveSchoolButtonClicked;

            _eventHandlersRegister = true;
        }

        /// <summary>
        /// Removing a handler that was never added leaves the event unchanged, so this can be
        /// called even when nothing is registered.
        /// </summary>
        public void UnregisterEventHandlers()
        {
            _districtIdTextBox.TextChanged -= OnIdsChanged;
            _schoolIdTextBox.TextChanged -= OnIdsChanged;
            _schoolIdListView.SelectedIndexChanged -= OnSchoolSelectionChanged;
            _addSchoolButton.Click -= OnAddSchoolButtonClicked;
            _removeSchoolIdButton.Click -= OnRemoveSchoolButtonClicked;

            _eventHandlersRegister = false;
        }

        public void OnAddSchoolButtonClicked(object sender, EventArgs args)
        {
            // Placeholder text that is replaced by the district name or an error message on every
            // path below.
            _districtNameLabel.Text = _adapter.GetPhrase("Fetching...");

            // The lookup uses only the district ID; the school is then picked from the returned
            // Schools list.
            RetrieveInfo schoolInfo = _cleverIntegration.GetCleverIds(_districtIdTextBox.Text);
            _schoolInfo.District = schoolInfo.District;
            _schoolInfo.Schools = schoolInfo.Schools;
            _schoolInfo.ErrorMessage = schoolInfo.ErrorMessage;
            if(_schoolInfo == null || !string.IsNullOrEmpty(_schoolInfo.ErrorMessage))
            {
                var msg = _schoolInfo == null ? "Failed to get district and school information" : "Failed to get district and school information: " + _schoolInfo.ErrorMessage;
                Log.Error(msg);
                _districtNameLabel.Text = _adapter.GetPhrase("Failed to get district name");
                _schoolNameLabel.Text = _adapter.GetPhrase("Failed to get school name");
                return;
            }
            // The district counts only if its ID equals the typed text; if "123" is typed and the
            // result's District.Id is "124", the district label shows the failure text and nothing
            // is saved.
            var district = _schoolInfo.District.Id == _districtIdTextBox.Text ? _schoolInfo.District : null;
            var school = _schoolInfo.Schools.FirstOrDefault(s => s.Id == _schoolIdTextBox.Text);

            if(district == null)
            {
                _districtNameLabel.Text = _adapter.GetPhrase("Failed to get district info");
                return;
            }

            _sisConfiguration.DistrictId = _districtIdTextBox.Text;
            _districtNameLabel.Text = district.Name;

            if(school == null)
            {
                _schoolNameLabel.Text = _adapter.GetPhrase("Failed to get school info");
                return;
            }

            // The ID is added only if it is not already configured, so adding the same school
            // twice leaves one entry.
            if(_sisConfiguration.SchoolIds.All(s => s != _schoolIdTextBox.Text))
            {
                _sisConfiguration.SchoolIds.Add(_schoolIdTextBox.Text);
            }

            // Clearing the school box raises TextChanged, so OnIdsChanged runs and disables the
            // Add button again.
            _schoolIdTextBox.Text = "";
            if(!_schoolIdListView.Items.ContainsKey(school.Id))
                _schoolIdListView.Items.Add(new ListViewItem(new[] { school.Id, school.Name }) { Name = school.Id });

            // SchoolIds now has at least one entry, so this locks the district box.
            SetDistrictIdEnabledState();
            _scheduledImportCheckBox.Enabled = true;

            // Import stays off until the changed configuration is applied.
            _importButton.Enabled = false;
            _applyButton.Enabled = true;
        }

        public void OnRemoveSchoolButtonClicked(object sender, EventArgs args)
        {
            if(SchoolList().All(i => !i.Selected))
            {
                return;
            }
            // SchoolList returns a copied list, so removing rows from Items inside this loop does
            // not change the collection being iterated.
            foreach(ListViewItem item in SchoolList().Where(i => i.Selected))
            {
                _schoolIdListView.Items.Remove(item);
                // The row's Name holds the school ID, so the same ID is dropped from the
                // configuration.
                _sisConfiguration.SchoolIds.Remove(item.Name);
            }
            DisableScheduledImportUiIfRequired();
            SetDistrictIdEnabledState();
            _importButton.Enabled = false;
            _applyButton.Enabled = true;
        }

        private void DisableScheduledImportUiIfRequired()
        {
            // Scheduled import is switched off only when the last school is gone and Clever is the
            // selected import source.
            if(_sisConfiguration.SchoolIds.Count == 0 && _sisConfiguration.ImportSource.Option == SisImportOption.Clever)
            {
                DisableScheduledImportUI();
            }
        }

        private void OnIdsChanged(object sender, EventArgs args)
        {
            // Add is enabled only when both the district and school boxes hold text.
            _addSchoolButton.Enabled = !string.IsNullOrEmpty(_districtIdTextBox.Text) && !string.IsNullOrEmpty(_schoolIdTextBox.Text);
            // The configuration takes the district text on every change, before any fetch has
            // checked it.
            _sisConfiguration.DistrictId = _districtIdTextBox.Text;            
        }

        private void OnSchoolSelectionChanged(object sender, EventArgs args)
        {
            _removeSchoolIdButton.Enabled = _schoolIdListView.SelectedItems.Count > 0;
        }

        private IEnumerable<ListViewItem> SchoolList()
        {
            return _schoolIdListView.Items.Cast<ListViewItem>().ToList();
        }

        private void SetDistrictIdEnabledState()
        {
            // The district ID can be changed only while no school IDs are configured, null
            // counting as none.
            _districtIdTextBox.Enabled = _sisConfiguration.SchoolIds == null || _sisConfiguration.SchoolIds.Count == 0;
        }

        private void DisableScheduledImportUI()
        {
            // Unchecking before disabling leaves the checkbox off rather than locked in the
            // checked state.
            _scheduledImportCheckBox.Checked = false;
            _scheduledImportCheckBox.Enabled = false;
            _scheduledImportTime.Enabled = false;
        }
    }
}
