/*
 * Binds a set of form controls to an SIS import configuration. Initialise stores the configuration
 * and RetrieveInfo, fills the source dropdown once, sets each control's enabled and visible state
 * from the saved source, and hooks SelectionChangeCommitted once. A committed choice is written
 * into the stored configuration, the control states are redrawn, then import is turned off and
 * apply on. Initialise must run before any event arrives, since the handler and the state update
 * read the stored configuration and info.
 */
using System;
using System.Windows.Forms;
using ApplicationDataDLL;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;

namespace ServerApp.Clever.Controllers
{
    public class ImportSourceController
    {
        private readonly ButtonX _applyButton;
        private readonly ComboBox _sisImportSourceDropdown;
        private readonly LabelX _sisImportSourceLabel;
        private readonly LabelX _districtNameLabel;
        private readonly LabelX _schoolErrorLabel;
        private readonly ButtonX _addSchoolButton;
        private readonly ButtonX _removeSchoolIdButton;
        private readonly TextBoxX _schoolIdTextBox;
        private readonly TextBoxX _districtIdTextBox;
        private readonly ListViewEx _schoolIdListView;
        private readonly CheckBoxX _scheduledImportCheckBox;
        private readonly ButtonX _importButton;
        private readonly IServerAppAdapter _adapter;
        /// <summary>
        /// Set by Initialise and read by every later method; OnImportSourceChanged writes the
        /// user's choice into its ImportSource.
        /// </summary>
        private SisConfiguration _sisConfiguration;
        private RetrieveInfo _info;
        /// <summary>
        /// Guards RegisterEventHandlers so repeated Initialise calls do not attach the handler
        /// twice, which would run it twice per selection.
        /// </summary>
        private bool _eventHandlersRegister;
        /// <summary>
        /// Never reset, so later Initialise calls keep the existing items and selection even if a
        /// different configuration is passed.
        /// </summary>
        private bool _dropDownOptionsAdded;

        public ImportSourceController(
            ButtonX applyButton, 
            ComboBox sisImportSourceDropdown,
            LabelX sisImportSourceLabel,
            LabelX districtNameLabel,
            LabelX schoolErrorLabel,
            ButtonX addSchoolButton,
            ButtonX removeSchoolIdButton,
            TextBoxX schoolIdTextBox,
            TextBoxX districtIdTextBox,
            ListViewEx schoolIdListView,
            CheckBoxX scheduledImportCheckBox,
            ButtonX importButton,
            IServerAppAdapter adapter)
        {
            _applyButton = applyButton;
            _sisImportSourceDropdown = sisImportSourceDropdown;
            _sisImportSourceLabel = sisImportSourceLabel;
            _districtNameLabel = districtNameLabel;
            _schoolErrorLabel = schoolErrorLabel;
            _addSchoolButton = addSchoolButton;
            _removeSchoolIdButton = removeSchoolIdButton;
            _schoolIdTextBox = schoolIdTextBox;
            _districtIdTextBox = districtIdTextBox;
            _schoolIdListView = schoolIdListView;
            _scheduledImportCheckBox = scheduledImportCheckBox;
            _importButton = importButton;
            _adapter = adapter;
        }

        public void Initialise(SisConfiguration sisConfiguration, RetrieveInfo info)
        {
            _sisConfiguration = sisConfiguration;
            _info = info;
            SetInitialUIState();
            RegisterEventHandlers();
        }

        private void SetInitialUIState()
        {
            AddDropDownOptions();
            // DropDownList stops free-text entry, so a committed SelectedItem is one of the two
            // option objects, which the cast in OnImportSourceChanged relies on.
            _sisImportSourceDropdown.DropDownStyle = ComboBoxStyle.DropDownList;
            _sisImportSourceDropdown.DisplayMember = "Text";
            _sisImportSourceDropdown.ValueMember = "Option";
            UpdateUIForImportSource();
        }

        private void AddDropDownOptions()
        {
            if (_dropDownOptionsAdded)
            {
                return;
            }

            var cleverSourceOption = new SisImportSourceOption()
            {
                Text = "Clever",
                Option = SisImportOption.Clever
            };
            var csvSourceOption = new SisImportSourceOption()
            {
                Text = "CSV",
                Option = SisImportOption.Csv
            };
            _sisImportSourceDropdown.Items.AddRange(new object[]
            {
                cleverSourceOption,
                csvSourceOption
            });
            // Setting SelectedItem in code does not raise SelectionChangeCommitted, so this
            // preselection leaves the configuration and buttons untouched.
            _sisImportSourceDropdown.SelectedItem =
                GetSelectedItem(cleverSourceOption, csvSourceOption);
            _dropDownOptionsAdded = true;
        }

        private SisImportSourceOption GetSelectedItem(SisImportSourceOption cleverSourceOption, SisImportSourceOption csvSourceOption)
        {
            // With no source saved the dropdown shows the SisImportOption.Clever entry, but
            // ImportSource stays null until the user commits a choice, so UpdateUIForImportSource
            // changes no control.
            if (_sisConfiguration.ImportSource == null)
            {
                return cleverSourceOption;
            }

            return _sisConfiguration.ImportSource.Option == SisImportOption.Clever 
                ? cleverSourceOption 
                : csvSourceOption;
        }

        private void RegisterEventHandlers()
        {
            if (_eventHandlersRegister)
            {
                return;
            }

            _sisImportSourceDropdown.SelectionChangeCommitted += OnImportSourceChanged;

            _eventHandlersRegister = true;
        }

        public void UnregisterEventHandlers()
        {
            // Removing a handler that is not attached does nothing, and the flag reset lets a
            // later Initialise attach it again.
            _sisImportSourceDropdown.SelectionChangeCommitted -= OnImportSourceChanged;

            _eventHandlersRegister = false;
        }

        public void OnImportSourceChanged(object sender, EventArgs args)
        {
            _sisConfiguration.ImportSource = (SisImportSourceOption) _sisImportSourceDropdown.SelectedItem;
            UpdateUIForImportSource();
            // Comes after UpdateUIForImportSource so it overrides any import button state set
            // there, leaving import off and apply on after every change.
            _importButton.Enabled = false;
            _applyButton.Enabled = true;
        }

        private void UpdateUIForImportSource()
        {
            // A null ImportSource matches neither branch, so every control keeps its current
            // state.
            if (_sisConfiguration.ImportSource != null &&
                _sisConfiguration.ImportSource.Option == SisImportOption.Clever)
            {
                _sisImportSourceLabel.Text = _adapter.GetPhrase("Clever import selected");
                _districtNameLabel.Text = _info.District == null ? "" : _info.District.Name;
                _districtNameLabel.Visible = true;
                _schoolErrorLabel.Visible = true;
                
                // The district ID is editable only while no school IDs are listed; with two school
                // IDs it is locked while import, scheduling and removal are enabled, and with none
                // the reverse holds.
                _districtIdTextBox.Enabled = _sisConfiguration.SchoolIds.Count == 0;
                _schoolIdTextBox.Enabled = true;
                _schoolIdListView.Enabled = true;
                _importButton.Enabled = _sisConfiguration.SchoolIds.Count > 0;
                _scheduledImportCheckBox.Enabled = _sisConfiguration.SchoolIds.Count > 0;
                // Adding a school needs text in both the school ID and district ID boxes.
                _addSchoolButton.Enabled = !string.IsNullOrEmpty(_schoolIdTextBox.Text) && !string.IsNullOrEmpty(_districtIdTextBox.Text);
                _removeSchoolIdButton.Enabled = _sisConfiguration.SchoolIds.Count > 0;
            } 
            else if (_sisConfiguration.ImportSource != null &&
                     _sisConfiguration.ImportSource.Option == SisImportOption.Csv)
            {
                // Shows the students and teachers CSV paths on two lines.
                _sisImportSourceLabel.Text = _sisConfiguration.StudentsCsvPath + "\n" + _sisConfiguration.TeachersCsvPath;
                _districtNameLabel.Visible = false;
                _schoolErrorLabel.Visible = false;
                _importButton.Enabled = true;
                _scheduledImportCheckBox.Enabled = true;
                _districtIdTextBox.Enabled = false;
                _schoolIdTextBox.Enabled = false;
                _schoolIdListView.Enabled = false;
                _addSchoolButton.Enabled = false;
                _removeSchoolIdButton.Enabled = false;
            }
        }
    }
}
