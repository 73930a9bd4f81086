namespace Emails
{
    public class EmailResult
    {
        public string ErrorMessage { get; set; } = "";
    }
}
