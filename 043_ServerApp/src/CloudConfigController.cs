/*
 * Manages the domain that Console Access Rights users' sign-in addresses must end with to get
 * Cloud Services access. The constructor localises the controls, loads the stored domain as a
 * baseline and shows a status message, and only then attaches handlers. Each edit revalidates the
 * text, refreshes the status label and enables apply only for a valid change. Apply writes the
 * domain into the shared cloud configuration and sends it to the server as a SAVE_CLOUD_CONFIG
 * message.
 */
using System;
using System.Reflection;
using DevComponents.DotNetBar.Controls;
using log4net;
using Newtonsoft.Json;

namespace ServerApp;

public class CloudConfigController
{
    private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
    
    private readonly IServerAppAdapter _appAdapter;
    private readonly TextBoxX _domainTextBox;
    private readonly DevComponents.DotNetBar.LabelX _statusLabel;
    private readonly DevComponents.DotNetBar.ButtonX _applyButton;
    /// <summary>
    /// The domain as last loaded; edits are compared with it to decide whether there is anything to
    /// apply.
    /// </summary>
    private string _initialDomain;

    public CloudConfigController(IServerAppAdapter appAdapter, 
        TextBoxX domainTextBox, 
        DevComponents.DotNetBar.LabelX statusLabel, 
        DevComponents.DotNetBar.ButtonX applyButton)
    {
        _appAdapter = appAdapter;
        _domainTextBox = domainTextBox;
        _statusLabel = statusLabel;
        _applyButton = applyButton;

        LocaliseControls();
        LoadExistingSettings();
        UpdateStatusLabel();

        _applyButton.Enabled = false;
        _applyButton.Click += OnClickApplyButton;
        _domainTextBox.TextChanged += OnDomainTextBoxChanged;
    }

    public void Reset()
    {
        // The handler is detached while reloading so that restoring the text does not revalidate
        // or enable apply.
        _domainTextBox.TextChanged -= OnDomainTextBoxChanged;
        LoadExistingSettings();
        _domainTextBox.TextChanged += OnDomainTextBoxChanged;
        _applyButton.Enabled = false;
    }

    private void LocaliseControls()
    {
        _applyButton.Text = _appAdapter.GetPhrase("Apply");
        _domainTextBox.WatermarkText = _appAdapter.GetPhrase("@yourdomain.com");
    }

    private void LoadExistingSettings()
    {
        this._initialDomain = _appAdapter.TaltetraSettings.CloudConfiguration.ConsoleAccessRightsDomain;
        _domainTextBox.Text = _initialDomain;
    }

    private void OnDomainTextBoxChanged(object? sender, EventArgs eventArgs)
    {
        _applyButton.Enabled = IsDomainValidAndSettingsHaveChanged();
        UpdateStatusLabel();
    }

    private bool IsDomainValidAndSettingsHaveChanged()
    {
        // An empty box counts as valid, so clearing a stored domain can be applied.
        return _domainTextBox.Text != _initialDomain && IsDomainInputValid();
    }

    private void UpdateStatusLabel()
    {
        // Three outcomes: empty text explains that the domain is ignored, invalid text asks for
        // the '@yourdomain.com' form, and any other text shows the pattern with the entered
        // domain.
        if (string.IsNullOrEmpty(_domainTextBox.Text))
        {
            _statusLabel.Text = _appAdapter.GetPhrase("Empty Console Access Rights Domain. The domain will be ignored.") +
                                "\n" +
                                _appAdapter.GetPhrase("Only Console Access Rights users with an email address as their username will have access to Cloud Services");
            return;
        }

        if (!this.IsDomainInputValid())
        {
            _statusLabel.Text = _appAdapter.GetPhrase("Invalid domain. Your domain should be similar to '@yourdomain.com'");
            return;
        }

        _statusLabel.Text = _appAdapter.GetPhrase(
            "Console Access Rights users whose sign-in email address matches the pattern: '<username>{0}' will have access to Cloud Services",
            _domainTextBox.Text);
    }

    private bool IsDomainInputValid()
    {
        return string.IsNullOrEmpty(_domainTextBox.Text) || DomainValidator.IsValidDomain(_domainTextBox.Text);
    }

    private void OnClickApplyButton(object? sender, EventArgs eventArgs)
    {
        _appAdapter.TaltetraSettings.CloudConfiguration.ConsoleAccessRightsDomain = _domainTextBox.Text;
        Log.InfoFormat("Save cloud configuration: {0}", _appAdapter.TaltetraSettings.CloudConfiguration);
        var json = JsonConvert.SerializeObject(_appAdapter.TaltetraSettings.CloudConfiguration);
        _appAdapter.SendMessageToServerAsync(new Message("SAVE_CLOUD_CONFIG", json));
        // Stays disabled until the next valid edit.
        _applyButton.Enabled = false;
    }
}
