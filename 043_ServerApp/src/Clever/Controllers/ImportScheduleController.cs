/*
 * Links the scheduled-import checkbox and time picker to the shared SisConfiguration. Initialise
 * copies the saved schedule into the controls before subscribing, so loading values does not count
 * as a user edit. Afterwards, toggling the checkbox or changing the time writes straight into the
 * configuration, enables or disables the time controls, disables Import and enables Apply.
 */
using System;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;

namespace ServerApp.Clever.Controllers
{
    public class ImportScheduleController
    {
        private readonly ButtonX _applyButton;
        private readonly CheckBoxX _scheduledImportCheckBox;
        private readonly DateTimePicker _scheduledImportTime;
        private readonly LabelX _scheduledImportLabel;
        private readonly ButtonX _importButton;
        private readonly IServerAppAdapter _adapter;
        private SisConfiguration _sisConfiguration;
        private bool _eventHandlersRegister;

        public ImportScheduleController(ButtonX applyButton,
                                        CheckBoxX scheduledImportCheckBox,
                                        DateTimePicker scheduledImportTime,
                                        LabelX scheduledImportLabel,
                                        ButtonX importButton,
                                        IServerAppAdapter adapter)
        {
            _applyButton = applyButton;
            _scheduledImportCheckBox = scheduledImportCheckBox;
            _scheduledImportTime = scheduledImportTime;
            _scheduledImportLabel = scheduledImportLabel;
            _importButton = importButton;
            _adapter = adapter;
        }        

        public void Initialise(SisConfiguration sisConfiguration)
        {
            _sisConfiguration = sisConfiguration;
            // Handlers are attached after the controls are set, otherwise assigning Checked and
            // Value here would run the change handlers and mark the settings as edited.
            SetInitialUIState();
            RegisterEventHandlers();
        }

        private void SetInitialUIState()
        {
            _scheduledImportCheckBox.Checked = _sisConfiguration.IsImportScheduleEnabled;
            // DateTime.MinValue is treated as no saved time, so the picker starts at the current
            // time instead.
            _scheduledImportTime.Value = _sisConfiguration.ScheduledImportTime == DateTime.MinValue
                                             ? DateTime.Now
                                             : _sisConfiguration.ScheduledImportTime;
            _scheduledImportTime.Enabled = _sisConfiguration.IsImportScheduleEnabled;
            _scheduledImportLabel.Enabled = _sisConfiguration.IsImportScheduleEnabled;
            _scheduledImportLabel.Text = _adapter.GetPhrase("Import time");
        }

        private void RegisterEventHandlers()
        {
            if (_eventHandlersRegister)
            {
                return;
            }

            _scheduledImportCheckBox.CheckedChanged += OnScheduleImportCheckedChange;
            _scheduledImportTime.ValueChanged += OnScheduleImportTimeChanged;

            _eventHandlersRegister = true;
        }

        public void UnregisterEventHandlers()
        {
            _scheduledImportCheckBox.CheckedChanged -= OnScheduleImportCheckedChange;
            _scheduledImportTime.ValueChanged -= OnScheduleImportTimeChanged;

            _eventHandlersRegister = false;
        }

        public void OnScheduleImportCheckedChange(object sender, EventArgs args)
        {
            _sisConfiguration.IsImportScheduleEnabled = _scheduledImportCheckBox.Checked;
            // The picker value is copied only when no time is stored yet, so turning the schedule
            // off and on again keeps an existing time.
            if(_sisConfiguration.ScheduledImportTime == DateTime.MinValue)
            {
                _sisConfiguration.ScheduledImportTime = _scheduledImportTime.Value;
            }
            _scheduledImportLabel.Enabled = _sisConfiguration.IsImportScheduleEnabled;
            _scheduledImportTime.Enabled = _sisConfiguration.IsImportScheduleEnabled;
            // Import is disabled until Apply saves the changed schedule.
            _importButton.Enabled = false;
            _applyButton.Enabled = true;
        }

        private void OnScheduleImportTimeChanged(object sender, EventArgs args)
        {
            // Each picker change overwrites the stored time, whether or not scheduling is enabled.
            _sisConfiguration.ScheduledImportTime = _scheduledImportTime.Value;
            _importButton.Enabled = false;
            _applyButton.Enabled = true;
        }
    }
}
