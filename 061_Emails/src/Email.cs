using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Mail;

namespace Emails
{
    // Sends one message through the SMTP server of the email settings. A server that signs in through an OAuth
    // provider is not reachable from here: such a send reports an error.
    public class Email : IEmail
    {
        private readonly List<string> _recipients = new List<string>();
        private readonly string _oauthProvider;
        private readonly string _mailServer;
        private readonly int _mailServerPort;
        private readonly string _username;
        private readonly string _password;
        private readonly bool _useSsl;
        private readonly bool _disableSsl;

        public Email(string oauthProvider, string mailServer, int mailServerPort, string username, string password, bool useSsl, bool disableSsl)
        {
            _oauthProvider = oauthProvider;
            _mailServer = mailServer;
            _mailServerPort = mailServerPort;
            _username = username;
            _password = password;
            _useSsl = useSsl;
            _disableSsl = disableSsl;
        }

        public void AddRecipient(string recipient)
        {
            _recipients.Add(recipient);
        }

        public EmailResult Send(string from, string subject, string body, bool isHtml, List<string> attachments)
        {
            if (!string.IsNullOrEmpty(_oauthProvider))
            {
                return new EmailResult { ErrorMessage = "OAuth provider not available: " + _oauthProvider };
            }

            try
            {
                using (var message = new MailMessage { From = new MailAddress(from), Subject = subject, Body = body, IsBodyHtml = isHtml })
                using (var client = new SmtpClient(_mailServer, _mailServerPort))
                {
                    _recipients.ForEach(r => message.To.Add(r));
                    (attachments ?? new List<string>()).ForEach(a => message.Attachments.Add(new Attachment(a)));
                    client.EnableSsl = _useSsl && !_disableSsl;
                    if (!string.IsNullOrEmpty(_username))
                    {
                        client.Credentials = new NetworkCredential(_username, _password);
                    }
                    client.Send(message);
                }
                return new EmailResult();
            }
            catch (Exception ex)
            {
                return new EmailResult { ErrorMessage = ex.Message };
            }
        }
    }
}
