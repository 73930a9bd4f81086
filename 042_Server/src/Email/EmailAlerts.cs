/*
 * Collects outgoing alert emails in memory and sends them in batches from a repeating
 * System.Timers.Timer. The batch period is five minutes by default, or a number of seconds read
 * from a text file in the application folder. Queued alerts for the same recipient are merged into
 * one HTML message, while single-shot alerts are kept separate. Producers add alerts under a
 * shared lock; each timer tick takes and clears both lists under that lock, then sends outside it
 * and pauses between messages. Server settings can be swapped at any time and are read again on
 * every send.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Timers;
using ApplicationDataDLL;
using Emails;
using log4net;

namespace Server.Email
{
    public class EmailAlerts : IEmailAlerts, IDisposable
    {
        /// <summary>
        /// Merged alerts, at most one per recipient with recipients compared ignoring case;
        /// AddEmailAlertToQueue appends to these.
        /// </summary>
        private readonly List<EmailAlert> _emailAlerts = new List<EmailAlert>();
        /// <summary>
        /// Alerts sent exactly as added, one message each, even when a recipient repeats.
        /// </summary>
        private readonly List<EmailAlert> _singleShotEmailAlerts = new List<EmailAlert>();
        /// <summary>
        /// Guards both lists and the settings swap; it is held only while copying or changing them,
        /// never during a send.
        /// </summary>
        private readonly object _emailAlertsLock = new object();
        private static readonly ILog Logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private static readonly ILog EmailLogger = LogManager.GetLogger("EmailLogger");
        /// <summary>
        /// Passed as the sender of every alert built here; it stays empty in this class.
        /// </summary>
        private string _mailSentBy = "";
        private TimeSpan _emailPostingPeriod = TimeSpan.FromMinutes(5);
        private clsEmailSettings _emailSettings;
        /// <summary>
        /// Fires once per posting period on a thread-pool thread and drives SendEmailTimerElapsed.
        /// </summary>
        private readonly System.Timers.Timer _sendAlertsNowTimer;
        /// <summary>
        /// Pause after each message on the timer thread; at 4 seconds, a batch of 10 alerts keeps
        /// one tick busy for about 40 seconds.
        /// </summary>
        public TimeSpan SpamCooldown = TimeSpan.FromSeconds(4);
        /// <summary>
        /// Settable so the message builder can be replaced; the default builds an Emails.Email from
        /// the current settings.
        /// </summary>
        public IEmailProvider EmailProvider { get; set; }
        public Emails.OAuthProviderFactory OAuthProviderFactory { get; }

        public EmailAlerts(string applicationPath, clsEmailSettings emailSettings)
        {
            // Must run before the timer is created, because the timer interval is taken from the
            // period this method reads.
            ReadEmailPeriodFromFile(applicationPath);
            EmailProvider = new RealEmailProvider();
            OAuthProviderFactory = new OAuthProviderFactory();
            _emailSettings = emailSettings;
            
            // The interval is in milliseconds, so the five-minute default gives 300000. A period
            // of zero or less makes this constructor throw.
            _sendAlertsNowTimer = new System.Timers.Timer(_emailPostingPeriod.TotalMilliseconds);
            _sendAlertsNowTimer.Elapsed += SendEmailTimerElapsed;
            _sendAlertsNowTimer.Start();
        }

        private void ReadEmailPeriodFromFile(string applicationPath)
        {
            // The whole file must hold one integer number of seconds, for example 60 for
            // one-minute batches. A missing file, or text that fails to parse, leaves the
            // five-minute default.
            var filePath = Path.Combine(applicationPath, "emailpostingperiodsecs.txt");
            if (File.Exists(filePath) && int.TryParse(File.ReadAllText(filePath), out int seconds))
            {
                _emailPostingPeriod = TimeSpan.FromSeconds(seconds);
            }
        }

        /// <summary>
        /// Swaps in new settings under the lock; each later send reads whatever is stored at that
        /// moment.
        /// </summary>
        public void UpdateSettings(clsEmailSettings emailsServerSettings)
        {
            lock (_emailAlertsLock)
            {
                _emailSettings = emailsServerSettings;
            }
        }

        /// <summary>
        /// Queues an alert with no attachments, merging it with any pending alert for the same
        /// recipient.
        /// </summary>
        public void AddEmailAlertToQueue(string mailTo, string subject, string body)
        {
            AddEmailAlertToQueue(mailTo, subject, body, new List<string>());
        }
        
        public void AddEmailAlertToQueue(string mailTo, string subject, string body, IEnumerable<string> attachmentLocations)
        {
            // Reads the attachment sequence once, so the logged count and the stored paths come
            // from the same snapshot.
            var attachmentsList = attachmentLocations.ToList();
            Logger.DebugFormat("Add email alert: subject: '{0}', No. of attachments: {1}", subject, attachmentsList.Count);
            // An empty recipient is logged as a warning and the alert is not queued.
            if (mailTo.Length == 0)
            {
                Logger.WarnFormat("No recipient for mail. Will not send. Subject: {0}", subject);
                return;
            }

            lock (_emailAlertsLock)
            {
                // The recipient match ignores case, so alerts whose addresses differ only in
                // letter case share one message.
                var currentEmailAlert = _emailAlerts.FirstOrDefault(e => e.To.Equals(mailTo, StringComparison.OrdinalIgnoreCase));
                if (currentEmailAlert == null)
                {
                    _emailAlerts.Add(new EmailAlert(mailTo, subject, body, true, _mailSentBy, attachmentsList));
                }
                else
                {
                    // The first non-empty subject wins and later subjects are dropped. For
                    // example, alerts "Disk low" then "Disk full" to one recipient produce one
                    // message titled "Disk low" carrying both bodies.
                    if (currentEmailAlert.Subject.Length == 0)
                    {
                        currentEmailAlert.Subject = subject;
                    }
                    // Bodies are joined with two HTML line breaks, which matches every alert being
                    // built as HTML.
                    currentEmailAlert.Body += "<br><br>" + body;
                    currentEmailAlert.Attachments.AddRange(attachmentsList);
                }
            }
        }
        
        /// <summary>
        /// Queues a message that is never merged with others, even for the same recipient.
        /// </summary>
        public void AddEmailAlertAsNew(string mailTo, string subject, string message)
        {
            AddEmailAlertAsNew(mailTo, subject, message, new List<string>());
        }

        public void AddEmailAlertAsNew(string mailTo, string subject, string message, IEnumerable<string> attachmentLocations)
        {
            lock (_emailAlertsLock)
            {
                _singleShotEmailAlerts.Add(new EmailAlert(mailTo, subject, message, true, _mailSentBy, attachmentLocations));
            }
        }

        /// <summary>
        /// Runs on each timer tick and takes the pending batch first. If no server address is
        /// configured, it logs a warning and returns, and the alerts it took are not put back. An
        /// exception is logged and ends the rest of the batch, and the remaining alerts are not
        /// requeued.
        /// </summary>
        public void SendEmailTimerElapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                var emailsToSend = GetEmailsToSend();

                if (string.IsNullOrEmpty(_emailSettings.ServerAddress))
                {
                    if (emailsToSend.Any())
                    {
                        Logger.Warn("No email server configured. Will not send");
                    }
                    return;
                }

                LogEmails(emailsToSend);

                foreach (var emailAlert in emailsToSend)
                {
                    SendEmail(emailAlert);
                    // Pauses after every message, including the last one.
                    Thread.Sleep(SpamCooldown);
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Exception:", ex);
            }
        }

        /// <summary>
        /// Builds a fresh message object for each alert from the current settings and addresses it
        /// only to the alert's recipient. It sends from the configured MailFrom address; a
        /// non-empty ErrorMessage in the result is logged as an error and the alert is not retried.
        /// </summary>
        private void SendEmail(EmailAlert mailAlert)
        {
            var email = EmailProvider.BuildEmail(
                _emailSettings.OAuthProvider,
                _emailSettings.ServerAddress,
                _emailSettings.Port,
                _emailSettings.Username,
                _emailSettings.Password,
                _emailSettings.UseSSLEncryption,
                _emailSettings.DisableEncryption);
            email.AddRecipient(mailAlert.To);
            var returnValue = email.Send(
                _emailSettings.MailFrom,
                mailAlert.Subject,
                mailAlert.Body,
                mailAlert.IsHtmlEmail,
                mailAlert.Attachments);
   
            if (!string.IsNullOrEmpty(returnValue.ErrorMessage))
            {
                Logger.Error("Error sending email alert: " + returnValue.ErrorMessage);
            }
            else
            {
                Logger.Info("Email alert sent");
            }
        }

        /// <summary>
        /// Copies the merged alerts, then the single-shot alerts, into one list and clears both
        /// queues in the same locked step. An alert added while sending is in progress therefore
        /// waits for the next tick and is neither lost nor sent twice.
        /// </summary>
        private List<EmailAlert> GetEmailsToSend()
        {
            List<EmailAlert> emailsToSend;

            lock (_emailAlertsLock)
            {
                emailsToSend = _emailAlerts.Concat(_singleShotEmailAlerts).ToList();
                _emailAlerts.Clear();
                _singleShotEmailAlerts.Clear();
            }

            return emailsToSend;
        }

        private static void LogEmails(IReadOnlyCollection<EmailAlert> emailsToSend)
        {
            if (emailsToSend.Any())
            {
                // Counts alerts per subject for the log. Three "Disk low" alerts and one "Backup
                // done" give "Sending 4 emails" followed by one total line per subject.
                var summary = string.Join("\n", emailsToSend.GroupBy(email => email.Subject).Select(r => $"Total '{r.Key}' sent: {r.Count()}"));

                EmailLogger.InfoFormat("Sending {0} emails: \n{1}", emailsToSend.Count, summary);
            }
        }
        
        /// <summary>
        /// Detaches the handler before stopping and disposing the timer, so later ticks no longer
        /// reach the send handler.
        /// </summary>
        public void Dispose()
        {
            _sendAlertsNowTimer.Elapsed -= SendEmailTimerElapsed;
            _sendAlertsNowTimer.Stop();
            _sendAlertsNowTimer.Dispose();
        }
        
        /// <summary>
        /// One pending message; Subject and Body stay settable so that queued alerts for the same
        /// recipient can be merged into it.
        /// </summary>
        private class EmailAlert
        {
            public List<string> Attachments { get; }
            public string Subject { get; set; }
            public string Body { get; set; }
            public bool IsHtmlEmail { get; }
            public string From { get; }
            public string To { get; }

            public EmailAlert(string to, string subject, string body, bool isHtmlEmail, string from, IEnumerable<string> attachments)
            {
                Subject = subject;
                Body = body;
                IsHtmlEmail = isHtmlEmail;
                From = from;
                To = to;
                // Copies the attachment paths into a list owned by this alert, so a later AddRange
                // during merging never changes the caller's collection.
                Attachments = attachments.ToList();
            }
        }
        
        /// <summary>
        /// Default provider that creates an Emails.Email from the given connection values; the
        /// DisableEncryption setting arrives here as disableSSL.
        /// </summary>
        private class RealEmailProvider : IEmailProvider
        {
            public IEmail BuildEmail(
                string oauthProvider,
                string mailServer,
                int mailServerPort,
                string mailServerUsername,
                string mailServerPassword,
                bool useSsl,
                bool disableSSL)
            {
                return new Emails.Email(
                    oauthProvider,
                    mailServer,
                    mailServerPort,
                    mailServerUsername,
                    mailServerPassword,
                    useSsl,
                    disableSSL
                );
            }
        }
    }
}
