// An example host for 006 examlib: it does the part of the teacher's console / the student's client that carries
// the exam shell's messages. Each MessageToSend goes to 044's ServerShell.ExamCommand in this process and the
// answer comes back through CommandResponse (or, for a deployed exam, through CommandToClient as the student's client
// gets it); LanguagePhrase and ImpersonateDialog are answered here.
using System;
using System.Threading;
using System.Windows.Forms;
using ClientExam;
using ServerExam;

namespace ExamHost
{
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            Application.EnableVisualStyles();
            Thread.CurrentThread.Name = "GUI";
            var host = new Form { Text = "Exam host", ShowInTaskbar = false };
            _ = host.Handle;
            ClientShell shell = Connect(new ServerShell(), host);

            if (args.Length > 1 && args[0] == "take")
            {
                // student: the exam with this id is deployed and opens in the exam window
                Take(shell, args[1]);
                Application.Run(host);
                return 0;
            }
            var window = new ExamWizardWindow(host, shell);
            window.FormClosed += (s, e) => host.Close();
            window.Show();
            Application.Run(host);
            shell.Dispose();
            return 0;
        }

        private static ServerShell server;

        /// <summary>Creates the shell and joins its messages to the server shell.</summary>
        public static ClientShell Connect(ServerShell serverShell, Control uiParent)
        {
            server = serverShell;
            ClientShell shell = ClientShell.getClientShell("ExamHost", uiParent, Environment.UserName, Environment.MachineName);
            shell.LanguagePhrase += s => s;
            shell.MessageToSend += (sender, e) =>
            {
                Listening(shell.m_FileSvr); // a file the message offers
                string answer = shell.ExamCommandForClient(e.Message);
                if (answer != null && answer.StartsWith("SendToStatusClient\x01"))
                    answer = answer.Substring(answer.IndexOf('\x01') + 1); // a student's state reaches the console as it was sent
                if (answer != null && !answer.Contains("\x01SendExam@"))
                    shell.CommandResponse(ref answer);
                return bool.TrueString;
            };
            shell.ImpersonateDialog += (sender, e) => Impersonate(shell, (object[])sender);
            return shell;
        }

        /// <summary>Over the network the other side gets a message long after its file server listens; in process, wait for it.</summary>
        private static void Listening(FileTransferServer.Server fileServer)
        {
            for (int i = 0; fileServer != null && !fileServer.Listening && i < 250; i++) Thread.Sleep(20);
        }

        /// <summary>Student: the exam is deployed to this client, which opens it in the exam window.</summary>
        public static void Take(ClientShell shell, string examId)
        {
            ThreadPool.QueueUserWorkItem(o => shell.CommandToClient(shell.ExamCommandForClient("DeployExam@" + examId)));
        }

        /// <summary>The server's answer to a message, as the client it is meant for receives it.</summary>
        public static string ExamCommandForClient(this ClientShell shell, string message)
        {
            string answer = server.ExamCommand(message);
            Listening(server.m_FileSvr); // a file the answer offers
            return answer;
        }

        private static void Impersonate(ClientShell shell, object[] request)
        {
            string command = (string)request[0];
            string arg = request.Length > 1 ? request[1] as string : null;
            Func<string> ask = null;
            switch (command)
            {
                case "User_Open":
                    ask = () => { using (var d = new OpenFileDialog { Filter = string.IsNullOrEmpty(arg) ? "*.*|*.*" : arg }) return d.ShowDialog() == DialogResult.OK ? d.FileName : null; };
                    break;
                case "User_Save":
                    ask = () => { using (var d = new SaveFileDialog { FileName = arg ?? string.Empty }) return d.ShowDialog() == DialogResult.OK ? d.FileName : null; };
                    break;
                case "User_SelectFolder":
                case "User_ImpDown":
                    ask = () => { using (var d = new FolderBrowserDialog()) return d.ShowDialog() == DialogResult.OK ? d.SelectedPath : null; };
                    break;
                case "User_Run":
                    if (!string.IsNullOrEmpty(arg)) System.Diagnostics.Process.Start(arg);
                    return;
                default:
                    return; // this host runs as the user already: no impersonation context
            }
            var owner = Application.OpenForms.Count > 0 ? Application.OpenForms[0] : null;
            shell.ImpersonateResultStr = owner != null && owner.InvokeRequired ? (string)owner.Invoke(ask) : ask();
        }
    }
}
