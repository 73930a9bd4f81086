/*
 * Declares host services: GetPhrase for translated text with substitution values, the
 * TaltetraSettings object, sending a string or Message to the server for a string reply,
 * synchronously or asynchronously, and message dialogs.
 */
using ApplicationDataDLL;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace ServerApp
{
    public interface IServerAppAdapter
    {
        clsTaltetraSettings  TaltetraSettings { get; }
        string GetPhrase(string englishPhraseToTranslate,
                         params string[] variables);
        string SendMessageToServer(string message);
        string SendMessageToServer(Message message);
        Task<string> SendMessageToServerAsync(Message message);

        DialogResult ShowMessageDialog(string text,
                                       string caption,
                                       MessageBoxButtons buttons,
                                       MessageBoxIcon icon);
    }
}
