using System;
using System.Collections.Generic;
using ApplicationDataDLL;

namespace Server.Email
{
    public interface IEmailAlerts : IDisposable
    {
        /// <summary>
        /// Updates the email settings to use when sending out an email notification.
        /// </summary>
        /// <param name="emailsServerSettings">The email settings to be used and saved.</param>
        void UpdateSettings(clsEmailSettings emailsServerSettings);


        /// <summary>
        /// Adds an email notification to the queue for sending.
        /// </summary>
        /// <param name="mailTo">The destination of the email.</param>
        /// <param name="subject">The subject of the email.</param>
        /// <param name="body">The email body.</param>
        void AddEmailAlertToQueue(string mailTo, string subject, string body);

        /// <summary>
        /// Adds an email notification to the queue for sending.
        /// </summary>
        /// <param name="mailTo">The destination of the email.</param>
        /// <param name="subject">The subject of the email.</param>
        /// <param name="body">The email body.</param>
        /// <param name="attachmentLocations">A List of paths to attach to the email.</param>
        void AddEmailAlertToQueue(string mailTo, string subject, string body, IEnumerable<string> attachmentLocations);

        /// <summary>
        /// Adds an email notification that will be sent first, and as soon as possible.
        /// </summary>
        /// <param name="mailTo">The destination of the email.</param>
        /// <param name="subject">The subject of the email.</param>
        /// <param name="message">The message to send.</param>
        void AddEmailAlertAsNew(string mailTo, string subject, string message);

        /// <summary>
        /// Adds an email notification that will be sent first, and as soon as possible.
        /// </summary>
        /// <param name="mailTo">The destination of the email.</param>
        /// <param name="subject">The subject of the email.</param>
        /// <param name="message">The message to send.</param>
        /// <param name="attachmentLocations">List of files to attach to the email.</param>
        void AddEmailAlertAsNew(string mailTo, string subject, string message,
            IEnumerable<string> attachmentLocations);

        void SendEmailTimerElapsed(object sender, System.Timers.ElapsedEventArgs e);
    }
}
