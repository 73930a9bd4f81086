/*
 * Ties a username-mapping dropdown to the stored SIS configuration's UsernameMappingPreference.
 * Initialise stores the configuration, adds the district-username and email entries once,
 * preselects the one matching the saved preference and hooks SelectionChangeCommitted once. A
 * committed choice writes its Preference back into the configuration, then disables import and
 * enables apply. UsernameMappingOption is the item type, with equality on both its label and
 * preference.
 */
using System;
using DevComponents.DotNetBar;
using System.Windows.Forms;

namespace ServerApp.Clever.Controllers
{
    public class UsernameMappingController
    {
        private readonly ButtonX _applyButton;
        private readonly ComboBox _usernameMappingDropDown;
        private readonly ButtonX _importButton;
        private readonly IServerAppAdapter _adapter;
        private SisConfiguration _sisConfiguration;
        private bool _eventHandlersRegister;
        /// <summary>
        /// Never reset, so a later Initialise keeps the first items and selection.
        /// </summary>
        private bool _dropDownOptionsAdded;

        public UsernameMappingController(ButtonX applyButton,
            ComboBox usernameMappingDropDown,
            ButtonX importButton,
            IServerAppAdapter adapter)
        {
            _applyButton = applyButton;
            _usernameMappingDropDown = usernameMappingDropDown;
            _importButton = importButton;
            _adapter = adapter;
        }

        public void Initialise(SisConfiguration sisConfiguration)
        {
            _sisConfiguration = sisConfiguration;
            SetInitialUIState();
            RegisterEventHandlers();
        }

        private void SetInitialUIState()
        {
            AddDropDownOptions();
            // DropDownList blocks typed text, so a committed SelectedItem is one of the
            // UsernameMappingOption objects the cast in OnUsernameMappingChanged expects.
            _usernameMappingDropDown.DropDownStyle = ComboBoxStyle.DropDownList;
            _usernameMappingDropDown.DisplayMember = "Text";
            _usernameMappingDropDown.ValueMember = "Preference";
        }

        private void AddDropDownOptions()
        {
            if (_dropDownOptionsAdded)
            {
                return;
            }

            var usernameOption = new UsernameMappingOption()
            {
                Text = _adapter.GetPhrase("District username"),
                Preference = CleverUsernamePreference.DistrictUsername
            };
            var emailOption = new UsernameMappingOption()
            {
                Text = _adapter.GetPhrase("Email"),
                Preference = CleverUsernamePreference.Email
            };
            _usernameMappingDropDown.Items.AddRange(new object[]
            {
                usernameOption,
                emailOption
            });
            _usernameMappingDropDown.SelectedItem =
                GetSelectedItem(usernameOption, emailOption);
            _dropDownOptionsAdded = true;
        }

        private UsernameMappingOption GetSelectedItem(UsernameMappingOption usernameOption, UsernameMappingOption emailOption)
        {
            // Any value other than DistrictUsername selects the email entry;
            // PreferDistrictUsername shares DistrictUsername's value, so it also selects the
            // username entry.
            return _sisConfiguration.UsernameMappingPreference == CleverUsernamePreference.DistrictUsername 
                ? usernameOption 
                : emailOption;
        }

        private void RegisterEventHandlers()
        {
            if (_eventHandlersRegister)
            {
                return;
            }

            _usernameMappingDropDown.SelectionChangeCommitted += OnUsernameMappingChanged;

            _eventHandlersRegister = true;
        }

        public void UnregisterEventHandlers()
        {
            // Unhooking a handler that is not attached does nothing; the flag reset lets
            // Initialise hook it again.
            _usernameMappingDropDown.SelectionChangeCommitted -= OnUsernameMappingChanged;

            _eventHandlersRegister = false;
        }

        public void OnUsernameMappingChanged(object sender, EventArgs args)
        {
            _sisConfiguration.UsernameMappingPreference =
                ((UsernameMappingOption) _usernameMappingDropDown.SelectedItem).Preference;
            // Every committed change turns import off and apply on.
            _importButton.Enabled = false;
            _applyButton.Enabled = true;
        }
    }

    public class UsernameMappingOption
    {
        public string Text { get; set; }
        public CleverUsernamePreference Preference { get; set; }

        /// <summary>
        /// Two options are equal only when both Preference and the displayed Text match, so the
        /// same preference under a different label is not equal.
        /// </summary>
        public override bool Equals(object obj)
        {
            var preference = obj as UsernameMappingOption;
            return preference != null &&
                preference.Preference == Preference &&
                preference.Text == Text;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
