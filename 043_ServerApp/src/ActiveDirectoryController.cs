/*
 * Drives the advanced Active Directory panel of a settings form. It loads the shared advanced
 * settings into a connection-string box and a set of authentication-flag check boxes, and it keeps
 * those controls enabled opposite to the legacy domain controls. Call Initialise once after
 * construction; it fills the UI before attaching change handlers. RevertChanges reloads from the
 * stored settings. SaveSettings normalises the UI, writes it back to the shared settings object
 * and posts a SAVE_ADVANCED_AD_CONFIG message. Flags and check boxes are matched through the
 * display names in _authMap.
 */
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Linq;
using System.Windows.Forms;
using ActiveDirectory;
using ApplicationDataDLL;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using GarneRo.Core;
using Newtonsoft.Json;

namespace ServerApp;

/// <summary>
/// Pairs an authentication check box with the name used to find it; the name must equal one of the
/// _authMap values exactly.
/// </summary>
public class AuthFlagWithName
{
    public string Name;
    public CheckBoxX Box;

    public AuthFlagWithName(string name, CheckBoxX box)
    {
        Name = name;
        Box = box;
    }
}

public class ActiveDirectoryController
{
    private readonly IServerAppAdapter _serverAppAdapter;
    private readonly CheckBoxX _useAdvancedSettingsCheckBox;
    private readonly GroupBox _advancedSettingsGroupBox;
    private readonly LabelX _connectionStringLabel;
    private readonly TextBoxX _connectionStringTextBox;
    private readonly LabelX _authenticationOptionsLabel;
    private readonly List<AuthFlagWithName> _authCheckBoxes;
    private readonly ButtonX _applyButton;
    private readonly CheckBoxX _useFqdnCheckBox;
    private readonly CheckBoxX _useLdapsCheckBox;
    private readonly TextBoxX _domainNameTextBox;
    private readonly LabelX _lblActiveDirectoryDomainName;
    /// <summary>
    /// Supplies the legacy server, domain, user name and password used when importing a connection
    /// string.
    /// </summary>
    private readonly Func<clsTaltetraSettings> _getCurrentSettings;

    /// <summary>
    /// Links each supported flag to its check box name. Both conversion directions look names up
    /// with Single, so each name must appear once here and once in the check box list. In
    /// AuthenticationTypes, Encryption and SecureSocketsLayer share one value, so one box covers
    /// both.
    /// </summary>
    private readonly Dictionary<AuthenticationTypes, string> _authMap = new()
    {
        { AuthenticationTypes.Anonymous, "Anonymous" },
        { AuthenticationTypes.Delegation, "Delegation" },
        { AuthenticationTypes.Encryption, "Encryption / Secure Sockets Layer" },
        { AuthenticationTypes.FastBind, "Fast Bind" },
        { AuthenticationTypes.ReadonlyServer, "Readonly Server" },
        { AuthenticationTypes.Sealing, "Sealing" },
        { AuthenticationTypes.Secure, "Secure" },
        { AuthenticationTypes.ServerBind, "Server Bind" },
        { AuthenticationTypes.Signing, "Signing" },
    };
    
    public ActiveDirectoryController(IServerAppAdapter serverAppAdapter,
        CheckBoxX useAdvancedSettingsCheckBox,
        GroupBox advancedSettingsGroupBox,
        LabelX connectionStringLabel,
        TextBoxX connectionStringTextBox,
        LabelX authenticationOptionsLabel,
        List<AuthFlagWithName> authCheckBoxes,
        ButtonX applyButton,
        CheckBoxX useFqdnCheckBox,
        CheckBoxX useLdapsCheckBox,
        TextBoxX domainNameTextBox,
        LabelX lblActiveDirectoryDomainName,
        Func<clsTaltetraSettings> getCurrentSettings)
    {
        _serverAppAdapter = serverAppAdapter;
        _useAdvancedSettingsCheckBox = useAdvancedSettingsCheckBox;
        _advancedSettingsGroupBox = advancedSettingsGroupBox;
        _connectionStringLabel = connectionStringLabel;
        _connectionStringTextBox = connectionStringTextBox;
        _authenticationOptionsLabel = authenticationOptionsLabel;
        _authCheckBoxes = authCheckBoxes;
        _applyButton = applyButton;
        _useFqdnCheckBox = useFqdnCheckBox;
        _useLdapsCheckBox = useLdapsCheckBox;
        _domainNameTextBox = domainNameTextBox;
        _lblActiveDirectoryDomainName = lblActiveDirectoryDomainName;
        _getCurrentSettings = getCurrentSettings;
    }

    /// <summary>
    /// True only when advanced settings are ticked and a connection string has been entered; either
    /// alone gives false.
    /// </summary>
    public bool IsEnabled => _useAdvancedSettingsCheckBox.CheckState == CheckState.Checked &&
                             !string.IsNullOrEmpty(_connectionStringTextBox.Text);

    /// <summary>
    /// Handlers are attached after the first load so that filling the controls does not enable the
    /// apply button.
    /// </summary>
    public void Initialise()
    {
        LoadSettingsAndPopulateUI();
        LocaliseStrings();

        _useAdvancedSettingsCheckBox.CheckedChanged += OnUseAdvancedSettingsChanged;
        _connectionStringTextBox.TextChanged += OnSettingChanged;
        _authCheckBoxes.ForEach(cb => cb.Box.CheckValueChanged += OnSettingChanged);
    }

    public void RevertChanges()
    {
        LoadSettingsAndPopulateUI();
    }

    /// <summary>
    /// Builds a fresh settings object from the controls without touching the stored settings.
    /// </summary>
    public AdvancedActiveDirectorySettings GetCurrentSettings() =>
        new()
        {
            ConnectionString = _connectionStringTextBox.Text,
            AuthenticationType = CreateAuthTypeFromCheckBoxes()
        };

    public void SaveSettings()
    {
        // Runs first so the saved values are consistent: if the box is unticked, the connection
        // string is cleared before it is copied.
        ResetAdvancedSettingsIfNotEnabled();
        
        // Assumes the shared advanced settings object exists; GetAdvancedADSettings creates it
        // during Initialise or RevertChanges.
        _serverAppAdapter.TaltetraSettings.AdvancedActiveDirectorySettings.ConnectionString = _connectionStringTextBox.Text;
        _serverAppAdapter.TaltetraSettings.AdvancedActiveDirectorySettings.AuthenticationType = CreateAuthTypeFromCheckBoxes();
        
        var jsonSettings = JsonConvert.SerializeObject(_serverAppAdapter.TaltetraSettings.AdvancedActiveDirectorySettings);
        _serverAppAdapter.SendMessageToServerAsync(new Message("SAVE_ADVANCED_AD_CONFIG", jsonSettings));
    }

    private void LocaliseStrings()
    {
        _authenticationOptionsLabel.Text = _serverAppAdapter.GetPhrase("Authentication Options");
        _connectionStringLabel.Text = _serverAppAdapter.GetPhrase("Connection String");
        _useAdvancedSettingsCheckBox.Text = _serverAppAdapter.GetPhrase("Use Advanced Settings");
        _advancedSettingsGroupBox.Text = _serverAppAdapter.GetPhrase("Advanced Settings");
        // Lookup names must match the check box names, while the phrase keys are separate: the
        // Readonly Server box is found by that name but translated from "Read-only Server".
        _authCheckBoxes.Single(b => b.Name == "Anonymous").Box.Text =
            _serverAppAdapter.GetPhrase("Anonymous");
        _authCheckBoxes.Single(b => b.Name == "Delegation").Box.Text = _serverAppAdapter.GetPhrase("Delegation");
        _authCheckBoxes.Single(b => b.Name == "Encryption / Secure Sockets Layer").Box.Text =
            _serverAppAdapter.GetPhrase("Encryption / Secure Sockets Layer");
        _authCheckBoxes.Single(b => b.Name == "Fast Bind").Box.Text = _serverAppAdapter.GetPhrase("Fast Bind");
        _authCheckBoxes.Single(b => b.Name == "Readonly Server").Box.Text =
            _serverAppAdapter.GetPhrase("Read-only Server");
        _authCheckBoxes.Single(b => b.Name == "Sealing").Box.Text = _serverAppAdapter.GetPhrase("Sealing");
        _authCheckBoxes.Single(b => b.Name == "Secure").Box.Text = _serverAppAdapter.GetPhrase("Secure");
        _authCheckBoxes.Single(b => b.Name == "Server Bind").Box.Text =
            _serverAppAdapter.GetPhrase("Server Bind");
        _authCheckBoxes.Single(b => b.Name == "Signing").Box.Text = _serverAppAdapter.GetPhrase("Signing");
    }

    private void LoadSettingsAndPopulateUI()
    {
        var advancedActiveDirectorySettings = GetAdvancedADSettings();
        EnableDisableControlsAsRequired(advancedActiveDirectorySettings);
        PopulateUIWithSettings(advancedActiveDirectorySettings);
    }

    private void OnSettingChanged(object? sender, EventArgs e)
    {
        _applyButton.Enabled = true;
    }

    private void PopulateUIWithSettings(AdvancedActiveDirectorySettings settings)
    {
        _connectionStringTextBox.Text = settings.ConnectionString;
        PopulateCheckBoxesFromAuthType(settings.AuthenticationType);
    }

    /// <summary>
    /// Each mapped flag sets its own box. For example, Secure | Sealing ticks Secure and Sealing
    /// and clears the other seven. Flags absent from the map have no box and are ignored.
    /// </summary>
    private void PopulateCheckBoxesFromAuthType(AuthenticationTypes settings)
    {
        foreach (var authMapEntry in this._authMap)
        {
            var box = _authCheckBoxes.Single(x => x.Name == authMapEntry.Value);
            box.Box.CheckState = (authMapEntry.Key & settings) == 0 ? CheckState.Unchecked : CheckState.Checked;
        }
    }

    /// <summary>
    /// ORs together the flags of the ticked boxes. For example, Secure (1) and Sealing (128) give
    /// 129; with nothing ticked the result is None.
    /// </summary>
    private AuthenticationTypes CreateAuthTypeFromCheckBoxes()
    {
        var authFlags = AuthenticationTypes.None;
        foreach (var box in _authCheckBoxes)
        {
            // The map lookup runs only for ticked boxes, so an unticked box whose name is missing
            // from the map causes no error.
            authFlags |= box.Box.CheckState == CheckState.Checked ? this._authMap.Single(x => x.Value == box.Name).Key : 0;
        }

        return authFlags;
    }

    /// <summary>
    /// An empty or null connection string means advanced mode is off. The two branches below set
    /// the advanced and the legacy controls to opposite enabled states.
    /// </summary>
    private void EnableDisableControlsAsRequired(AdvancedActiveDirectorySettings? settings)
    {
        if (string.IsNullOrEmpty(settings?.ConnectionString))
        {
            DisableControls();
            return;
        }

        EnableControls();
    }

    private void DisableControls()
    {
        _useAdvancedSettingsCheckBox.CheckState = CheckState.Unchecked;
        _advancedSettingsGroupBox.Enabled = false;
        _connectionStringLabel.Enabled = false;
        _connectionStringTextBox.Enabled = false;
        _authenticationOptionsLabel.Enabled = false;
        _authCheckBoxes.ForEach(b => b.Box.Enabled = false);
        
        // The legacy FQDN, LDAPS and domain name controls take over while advanced mode is off.
        _useFqdnCheckBox.Enabled = true;
        _useLdapsCheckBox.Enabled = true;
        _domainNameTextBox.Enabled = true;
        _lblActiveDirectoryDomainName.Enabled = true;
    }

    private void EnableControls()
    {
        _useAdvancedSettingsCheckBox.CheckState = CheckState.Checked;
        _advancedSettingsGroupBox.Enabled = true;
        _connectionStringLabel.Enabled = true;
        _connectionStringTextBox.Enabled = true;
        _authenticationOptionsLabel.Enabled = true;
        _authCheckBoxes.ForEach(b => b.Box.Enabled = true);
        
        _useFqdnCheckBox.Enabled = false;
        _useLdapsCheckBox.Enabled = false;
        _domainNameTextBox.Enabled = false;
        _lblActiveDirectoryDomainName.Enabled = false;
    }

    /// <summary>
    /// When no advanced settings exist, a new empty object is stored back on the shared settings,
    /// so later writes land on that shared instance.
    /// </summary>
    private AdvancedActiveDirectorySettings GetAdvancedADSettings()
    {
        var advancedSettings = _serverAppAdapter.TaltetraSettings.AdvancedActiveDirectorySettings;
        if (advancedSettings == null)
        {
            advancedSettings = new AdvancedActiveDirectorySettings();
            _serverAppAdapter.TaltetraSettings.AdvancedActiveDirectorySettings = advancedSettings;
        }

        return advancedSettings;
    }

    private void ResetAdvancedSettingsIfNotEnabled()
    {
        // Leaves the pair in one of two states: ticked with text, or unticked and empty. For
        // example, unticked with text clears the text, and ticked with empty text unticks the box.
        if (_useAdvancedSettingsCheckBox.CheckState != CheckState.Checked)
        {
            _connectionStringTextBox.Text = "";
        }
        
        if (_connectionStringTextBox.Text == "") 
            _useAdvancedSettingsCheckBox.CheckState = CheckState.Unchecked;
    }

    /// <summary>
    /// Any toggle counts as an unsaved change.
    /// </summary>
    private void OnUseAdvancedSettingsChanged(object? sender, EventArgs eventArgs)
    {
        _applyButton.Enabled = true;
        if (_useAdvancedSettingsCheckBox.Checked)
        {
            EnableControls();
            // Only fills the connection string when it is empty, so an existing advanced value is
            // kept.
            ImportLegacySettingsIfConnectionIsEmpty();
            return;
        }

        DisableControls();
    }

    /// <summary>
    /// Turns the legacy settings into an advanced connection string when advanced mode is switched
    /// on with no connection string but with a legacy domain entered.
    /// </summary>
    private void ImportLegacySettingsIfConnectionIsEmpty()
    {
        if (_connectionStringTextBox.Text == "" && _domainNameTextBox.Text != "")
        {
            var currentSettings = _getCurrentSettings.Invoke();
            // Builds a directory entry from the legacy server, domain, user name and password,
            // then keeps only its Path as the connection string.
            var directoryEntry = ADSettings.DirectoryEntryFromServerAndDomain(
                currentSettings.ActiveDirectoryComputer,
                currentSettings.ActiveDirectoryDomain,
                currentSettings.ActiveDirectoryUsername,
                currentSettings.ActiveDirectoryPassword);
            _connectionStringTextBox.Text = directoryEntry.Path;
            // Imported settings start with only the Secure flag ticked.
            _authCheckBoxes.ForEach(checkbox => checkbox.Box.CheckState = checkbox.Name == "Secure" ? CheckState.Checked : CheckState.Unchecked);

        }
    }
}
