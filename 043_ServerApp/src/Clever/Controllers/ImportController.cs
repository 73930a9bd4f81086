/*
 * Runs Clever imports on demand and shows the time and status of the last import, which it asks
 * the server for once at start and then every second on a timer. PerformImport stops the timer,
 * sends the configured school IDs with the import request, refreshes the status and restarts the
 * timer. A busy flag makes overlapping refreshes from the timer and the import path return at once
 * instead of sending duplicate queries.
 */
using System;
using System.Threading.Tasks;
using System.Timers;
using DevComponents.DotNetBar;

namespace ServerApp.Clever.Controllers
{    
    public class ImportController
    {
        private readonly ButtonX _importButton;
        private readonly LabelX _lastImportStatus;
        private readonly LabelX _lastImportTimeLabel;
        private readonly IServerAppAdapter _adapter;
        private SisConfiguration _sisConfiguration;
        private bool _eventHandlersRegister;
        /// <summary>
        /// System.Timers.Timer raises Elapsed on a thread-pool thread, which is why label updates
        /// go through UpdateUI.
        /// </summary>
        private Timer _lastImportTimer;
        /// <summary>
        /// Set while a time and status query is running; GetLastImportTimeAndStatus returns early
        /// while it is true.
        /// </summary>
        private bool _lastImportStatusCheckInProgress;

        public ImportController(ButtonX importButton,
                                LabelX lastImportStatus,
                                LabelX lastImportTimeLabel,
                                IServerAppAdapter adapter)
        {
            _importButton = importButton;
            _lastImportStatus = lastImportStatus;
            _lastImportTimeLabel = lastImportTimeLabel;
            _adapter = adapter;
        }

        public void Initialise(SisConfiguration sisConfiguration)
        {
            _sisConfiguration = sisConfiguration;
            // The initial refresh is started without waiting for it, so handler registration and
            // the timer set-up continue while it runs.
            SetInitialUIState();
            RegisterEventHandlers();
            InitialiseLastImportChecking();
        }

        private async Task SetInitialUIState()
        {
            await GetLastImportTimeAndStatus();
        }

        private void RegisterEventHandlers()
        {
            if (_eventHandlersRegister)
            {
                return;
            }

            _importButton.Click += (s, e) => OnImportClicked(); 

            _eventHandlersRegister = true;
        }

        private void InitialiseLastImportChecking()
        {
            // AutoReset true fires the refresh every 1000 ms until stopped.
            _lastImportTimer = new Timer(1000) {AutoReset = true};
            _lastImportTimer.Elapsed += async (s, e) =>
            {
                try
                {
                    await GetLastImportTimeAndStatus();
                }
                catch (Exception)
                {
                    // A failed query would otherwise leave the busy flag set and every later tick
                    // would return early.
                    _lastImportStatusCheckInProgress = false;
                }
            };
            _lastImportTimer.Start();
        }
        
        private async Task OnImportClicked()
        {
            await PerformImport();
        }

        public async Task PerformImport()
        {
            _importButton.Enabled = false;

            // Stopping the timer keeps periodic polls from starting while the import request is
            // out.
            _lastImportTimer.Stop();
            try
            {
                _lastImportStatus.Text = _adapter.GetPhrase("Fetching...");
                await _adapter.SendMessageToServerAsync(new Message("CLEVER_IMPORT_GROUPS", _sisConfiguration.SchoolIds));

                await GetLastImportTimeAndStatus();
            }
            finally
            {
                // Cleared in finally so a failure in the send or refresh cannot leave polling
                // blocked.
                _lastImportStatusCheckInProgress = false;
                _lastImportTimer.Start();
                _importButton.Enabled = true;
            }
        }

        private async Task GetLastImportTimeAndStatus()
        {
            // The flag is set before the first await, so a second caller arriving during the
            // queries sees it and returns.
            if (_lastImportStatusCheckInProgress)
            {
                return;
            }
            _lastImportStatusCheckInProgress = true;
            string lastImportTimeString = await _adapter.SendMessageToServerAsync(new Message("CLEVER_GET_LAST_IMPORT_TIME"));
            string lastImportStatusString = await _adapter.SendMessageToServerAsync(new Message("CLEVER_GET_LAST_IMPORT_STATUS"));

            _lastImportTimeLabel.UpdateUI(() => _lastImportTimeLabel.Text = GetLastImportTimeText(lastImportTimeString));
            _lastImportStatus.UpdateUI(() => _lastImportStatus.Text = lastImportStatusString);
            _lastImportStatusCheckInProgress = false;
        }

        private string GetLastImportTimeText(string lastImportTimeString)
        {
            if(!DateTime.TryParse(lastImportTimeString, out var lastImportTime))
            {
                return _adapter.GetPhrase("Not available");
            }
            // Shows day first and a two-digit year, with three spaces before the time; an
            // unparsable server reply shows "Not available" instead.
            return lastImportTime.ToString("dd/MM/yy   HH:mm:ss");
        }
    }
}
