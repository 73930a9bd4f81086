using System.Collections.Generic;

namespace Emails
{
    public interface IEmail
    {
        void AddRecipient(string recipient);

        EmailResult Send(string from, string subject, string body, bool isHtml, List<string> attachments);
    }
}
