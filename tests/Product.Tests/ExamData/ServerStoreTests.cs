using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using ExamData;
using ServerExam;
using serverstores;
using utils;
using Xunit;

namespace Product.Tests.ExamData
{
    // The exam stores and the file-send folders are process-wide: point them at a temp folder.
    public class ExamStoreFolders : IDisposable
    {
        public readonly string Root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "xunit_examstore_" + Guid.NewGuid().ToString("N"))).FullName;

        public ExamStoreFolders()
        {
            StaticValues.FileSendPath = Path.Combine(Root, "send") + Path.DirectorySeparatorChar;
            StaticValues.FileRecvPath = Path.Combine(Root, "recv") + Path.DirectorySeparatorChar;
        }

        public ServerShell NewStore(string name)
        {
            var shell = new ServerShell();
            shell.SetStoreLocation(Path.Combine(Root, name));
            ServerExamMassStore.resetMassStore();
            return shell;
        }

        public void Dispose()
        {
            ServerExamMassStore.resetMassStore();
            try { Directory.Delete(Root, true); } catch (IOException) { }
        }
    }

    class SendingShell : AbstractShell { }

    public class ServerStoreTests : IClassFixture<ExamStoreFolders>
    {
        readonly ExamStoreFolders _dirs;
        public ServerStoreTests(ExamStoreFolders dirs) { _dirs = dirs; }

        static string Xml(ITaltetraSerializer item)
        {
            var sb = new StringBuilder();
            using (var w = XmlWriter.Create(sb)) item.XmlSerialize(w);
            return sb.ToString();
        }

        static string Run(ServerShell shell, string command)
        {
            string result = shell.ExamCommand(command);
            string prefix = command.Split('@')[0] + "\x01";
            Assert.StartsWith(prefix, result);
            return result.Substring(prefix.Length);
        }

        // the listener starts on its own thread; the other side connects once it is up
        static string[] Offer(AbstractShell shell, string file)
        {
            string[] where = shell.SendExamDatFile(file);
            for (int i = 0; i < 250 && !shell.m_FileSvr.Listening; i++) System.Threading.Thread.Sleep(20);
            return where;
        }

        static string Decode64(string s) => Encoding.UTF8.GetString(Convert.FromBase64String(s));

        string MakePng()
        {
            string png = Path.Combine(_dirs.Root, "pic.png");
            using (var bmp = new Bitmap(12, 8)) { bmp.SetPixel(2, 3, Color.Green); bmp.Save(png, System.Drawing.Imaging.ImageFormat.Png); }
            return png;
        }

        // a grading scheme, two multiple-choice questions and an exam holding both, sent as the designer sends them
        static void AddExamThroughCommands(ServerShell shell)
        {
            Assert.Equal("0", Run(shell, "AddGradeScheme"));
            var scheme = new GradingScheme(0, null) { Name = "Levels" };
            scheme.AddGrade(0, 0, "Below");
            scheme.AddGrade(1, 100, "Above");
            Assert.Null(shell.ExamCommand("updateGrade@0@" + Xml(scheme)));

            var mem = new MemStore();
            for (int i = 0; i < 2; i++)
            {
                Assert.Equal(i.ToString(), Run(shell, "AddQuestion"));
                Assert.Null(shell.ExamCommand("updateQuesion@" + i + "@" + Xml(ExamDataTests.MultiChoiceQuestion(mem, "question " + i, 1, 1))));
            }
            Assert.Equal("0", Run(shell, "AddExam"));
            var exam = new ExamDetail(0, null) { Name = "Algebra", TeacherUserName = "teacher", gradingToApplyID = 0 };
            exam.questionsStoreIndexIds.AddRange(new uint[] { 0, 1 });
            Assert.Null(shell.ExamCommand("updateExam@0@" + Xml(exam)));
        }

        [Fact]
        public void AbstractShell_SendExamDatFile_FilePull_MovesAFileOver127001()
        {
            string src = MakePng();
            string dest = Path.Combine(_dirs.Root, "pulled", "pic.png");
            var sender = new SendingShell();
            string[] where = Offer(sender, src);
            try
            {
                new SendingShell().FilePull(int.Parse(where[1]), new[] { "127.0.0.1" }, dest);
                Assert.Equal(File.ReadAllBytes(src), File.ReadAllBytes(dest));
            }
            finally
            {
                sender.m_FileSvr.Stop();
            }
        }

        [Fact]
        public void ExamCommand_CommandSet()
        {
            var shell = _dirs.NewStore("commands");
            var teacher = new SendingShell();
            try
            {
                AddExamThroughCommands(shell);
                Assert.Contains("Text=\"question 1\"", Run(shell, "GetQuest@1"));
                Assert.Contains("ExName=\"Algebra\"", Run(shell, "GetExam@0"));
                Assert.Contains("Name=\"Levels\"", Run(shell, "GetGrade@0"));
                string mass = Run(shell, "GetMassStore");
                Assert.Contains("<ExamsList>", mass);
                Assert.Contains("<GradeList>", mass);
                Assert.Equal("0©Algebra©Deployable©True©teacher", Decode64(Run(shell, "GetExamSum")));
                Assert.Equal("0©Levels", Decode64(Run(shell, "GetGradingSummary")));
                Assert.Equal("True", Run(shell, "isExamIPADCompatible@0"));

                // the teacher's side offers the file, the server pulls it
                string[] offer = Offer(teacher, MakePng());
                Assert.Equal("0", Run(shell, "AddFile@0@pic.png@127.0.0.1@" + offer[1] + "@pic.png@IMAGE@12,8"));
                teacher.m_FileSvr.Stop();
                Assert.Equal("0", Run(shell, "GetFileKeys"));
                Assert.Contains("File=\"pic.png\"", SerializeHelper.getDCT_uint_string(Run(shell, "CMD_GetSummaryFilesOfType@4"))[0]);
                Assert.Contains("Size=\"12,8\"", SerializeHelper.getDCT_uint_string(Run(shell, "CMD_GetSummaryFilesOfType@5"))[0]);
                Assert.Equal("", Run(shell, "CMD_GetSummaryFilesOfType@3"));
                Assert.Equal(new Size(80, 60), SerializeHelper.getImageList(Run(shell, "GetThmb@0")).Single().Size);

                string deploy = Run(shell, "DeployExam@0");
                shell.m_FileSvr.Stop();
                Assert.StartsWith("SendExam@0@", deploy);
                string[] parts = deploy.Substring("SendExam@0@".Length).Split('\x02');
                var deployed = (ServerExamMassStore)XMLSerialize.StringDeserialize(parts[0], typeof(ServerExamMassStore), false, false);
                Assert.Equal("Algebra", deployed.getExam(0).Name);
                Assert.Equal("question 1", deployed.getQuestion(1).questionDetail.text);
                Assert.True(File.Exists(StaticValues.FileSendPath + "exam.dat"));

                Assert.Equal("True", Run(shell, "RemQ@1"));
                Assert.Equal("", Run(shell, "GetQuest@1"));
                Assert.Equal("True", Run(shell, "RemEx@0"));
                Assert.Equal("", Run(shell, "GetQuest@0"));
                Assert.Equal("", Decode64(Run(shell, "GetExamSum")));
                Assert.Equal("True", Run(shell, "RemGr@0"));
                Assert.Equal("True", Run(shell, "RemoveFile@0"));
                Assert.Equal("", Run(shell, "GetFileKeys"));
                Assert.Null(shell.ExamCommand("NoSuchCommand@1"));
                Assert.Equal("SendToStatusClient@pc1@7", Run(shell, "SendToStatusClient@pc1@7"));
            }
            finally
            {
                if (teacher.m_FileSvr != null) teacher.m_FileSvr.Stop();
                if (shell.m_FileSvr != null) shell.m_FileSvr.Stop();
                shell.ForceSave();
            }
        }

        [Fact]
        public void Stores_SavedAndLoadedAgain_AndACorruptStoreIsSetAside()
        {
            var shell = _dirs.NewStore("saveload");
            AddExamThroughCommands(shell);
            var store = ServerExamMassStore.getServerExamMassStore();
            var item = AttachmentItem.GetSoloAttachItem(AttachmentType.IMAGE, MakePng());
            store.getFileStore().addFile(item);
            shell.ForceSave();
            Assert.True(File.Exists(StaticValues.MassStoreFile));

            ServerExamMassStore.resetMassStore();
            var loaded = ServerExamMassStore.getServerExamMassStore();
            Assert.NotSame(store, loaded);
            Assert.Equal("Algebra", loaded.getExam(0).Name);
            Assert.Equal(2, loaded.getExam(0).Mark());
            Assert.Equal("Above", loaded.getExam(0).getGradingToApply().getGradeString(2));
            Assert.Equal(ValidateResult.Good, loaded.getExam(0).validate());
            Assert.Equal(item.rawFile, loaded.getFileStore().getFileByID(0).rawFile);
            Assert.Equal("2", Run(shell, "AddQuestion"));
            shell.ForceSave();

            File.WriteAllText(StaticValues.MassStoreFile, "<ExamMassStore><ExamsList>");
            ServerExamMassStore.resetMassStore();
            var fresh = ServerExamMassStore.getServerExamMassStore();
            Assert.Empty(fresh.GetExamList());
            Assert.Contains(Directory.GetFiles(Path.GetDirectoryName(StaticValues.MassStoreFile)), f => Path.GetFileName(f).StartsWith("ServerExamMassStoreBackup"));
        }
    }
}
