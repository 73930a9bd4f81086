/*
 * Accepts text commands of the form name@arg1@arg2, runs each one against the shared
 * ServerExamMassStore singleton and its ServerFileStore, and returns the reply text prefixed with
 * the command name and a \x01 separator. ExamCommand splits and wraps each request, and
 * InternalCommand picks the store operation. Most reads and writes hold store.lockObj, and where
 * both locks are taken, the store lock comes before the file store lock. Each handled command
 * restarts a one-shot ten-minute timer; when it fires, both stores are reset, the send and receive
 * folders are deleted, and discardMe is raised. The class can also move the stores' save location
 * and force a save.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.IO;

using System.Xml;
using serverstores;
using ExamData;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using utils;
using System.Threading;
using stores;

namespace ServerExam
{
    /// <summary>
    /// Command front end for the exam server; everything it serves lives in process-wide stores
    /// reached through ServerExamMassStore.getServerExamMassStore(), so several shells would share
    /// the same data.
    /// </summary>
    public class ServerShell : AbstractShell, IDisposable
    {
        /// <summary>
        /// Position of the command name in the '@'-split request; argsInd marks where the arguments
        /// start.
        /// </summary>
        private const int commandInd = 0;
        private const int argsInd = 1;
        /// <summary>
        /// Raised with null sender and null args once the discard timer has emptied the server.
        /// </summary>
        public event EventHandler discardMe;
        /// <summary>
        /// One-shot idle timer that is created lazily by ExamCommand and torn down inside its own
        /// Elapsed handler, which sets it back to null.
        /// </summary>
        private System.Timers.Timer discardTimer;//wait for 10 min to discard all the stuff
        /// <summary>
        /// Makes sure the send and receive folders exist before any file transfer is attempted.
        /// </summary>
        public ServerShell()
        {
            InitializeComponent();
            if (!Directory.Exists(StaticValues.FileSendPath))
                Directory.CreateDirectory(StaticValues.FileSendPath);
            if (!Directory.Exists(StaticValues.FileRecvPath))
                Directory.CreateDirectory(StaticValues.FileRecvPath);
        }
        /// <summary>
        /// Entry point for a raw request. For example, "GetExam@12" splits into command "GetExam"
        /// and args {"12"}, and the reply becomes "GetExam\x01&lt;exam xml&gt;". It returns null
        /// when the command is unknown or yields nothing, or when an exception is caught.
        /// </summary>
        public string ExamCommand(string szCommand)
        {
            Log.LogMessage("Exam.server.shell", LogLevel.FINEST, "ExamCommand={0}", szCommand);
            // Everything after the first '@' becomes an argument, so no argument can itself
            // contain '@'.
            string[] commandArray = szCommand.Split(new char[] { '@' });
            string result = null;
            try
            {
                if (commandArray.Length > 0)
                {
                    // The idle countdown is paused while the command runs and restarted below, so
                    // only idle time counts toward the discard.
                    if (discardTimer != null)
                        discardTimer.Stop();//reset your discard timer
                    string command = commandArray[commandInd];
                    if (commandArray.Length > 1)
                    {
                        // For "A@x@y" the split has three parts and args gets the two parts after
                        // the name.
                        string[] args = new string[commandArray.Length - 1];
                        try
                        {
                            // If the copy fails, the failure is only logged and args keeps its
                            // default null entries, which InternalCommand then receives.
                            Array.ConstrainedCopy(commandArray, argsInd, args, 0, commandArray.Length - 1);
                        }
                        catch (Exception ex)
                        {
                            Log.LogMessage("exam.server.shell", LogLevel.FINEST, "exception in Command constrainedCopy error={0}", ex);
                        }
                        string strResult = this.InternalCommand(command, args);
                        // Returning here skips the timer setup and restart further down, so after
                        // a null result the stopped timer is not started again by this call.
                        if (strResult == null) return null;
                        // \x01 separates the echoed command name from its payload, letting the
                        // caller tell which request a reply belongs to.
                        result = string.Format("{0}{1}{2}",command,'\x01', strResult);
                    }
                    else
                    {
                        string strResult = this.InternalCommand(command, new string[0]);
                        if (strResult == null) return null;
                        result = string.Format("{0}{1}{2}",command, '\x01', strResult);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.LogMessage("Exam.server.shell", LogLevel.SEVERE, "Exception in exam command={0}", ex.ToString());
            }
            // The timer is built once and reused. AutoReset false makes it fire a single time, and
            // 600000 ms is ten minutes.
            if (discardTimer == null)
            {
                discardTimer = new System.Timers.Timer();
                discardTimer.Elapsed += discardTimer_Elapsed;
                discardTimer.AutoReset = false;
                discardTimer.Interval = 600000;
            }
            Log.LogMessage("Exam.server.shell", LogLevel.SEVERE, "Start discard timer time={0} interval={1}", DateTime.Now.ToLongTimeString(), discardTimer.Interval);
            discardTimer.Start();
            string returnString = "";
            // Replies such as exam data can be large, so only up to the first 29 characters are
            // logged; the full result is still returned.
            if (result == null || result.Length < 30)
                returnString = result;
            else
                returnString = result.Substring(0, 29);
            Log.LogMessage("Exam.server.shell", LogLevel.FINEST,
                    "{0} returning={1}",
                    szCommand, returnString); // only log the start of a dat msg
            return result;
        }


        //Empty server on discardTimer event
        private void discardTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            Log.LogMessage("exam.server.shell", LogLevel.SEVERE, "discard timer elapsed time={0}",
                        DateTime.Now.ToLongTimeString());
            lock (ServerExamMassStore.lockObjStatic)
            {
                ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
                ServerFileStore fileStore = (ServerFileStore)store.getFileStore();
                lock (store.lockObj)
                {
                    lock (fileStore.lockObj)
                    {
                        // Resets the mass store before the folders are removed, so the store and
                        // the files on disk are cleared together under the same locks.
                        ServerExamMassStore.resetMassStore();
                        try
                        {
                            //Clear everything from the FileReceive
                            if (System.IO.Directory.Exists(StaticValues.FileRecvPath))
                                System.IO.Directory.Delete(StaticValues.FileRecvPath, true);
                            if (System.IO.Directory.Exists(StaticValues.FileSendPath))
                                System.IO.Directory.Delete(StaticValues.FileSendPath, true);
                        }
                        catch (Exception)
                        {     //if the file is locked, forget about it, do not throw an exception
                        }
                    }
                }
                // The timer is stopped, unhooked and closed, then nulled so the next ExamCommand
                // builds a fresh one.
                discardTimer.Stop();
                discardTimer.Elapsed -= discardTimer_Elapsed;
                discardTimer.Close();
                discardTimer = null;
                fileStore = null;
                GC.Collect();

                // Listeners are told only after the data is gone, and they receive null for both
                // sender and event args.
                if (discardMe != null)
                    discardMe(null, null);
                Log.LogMessage("exam.server.shell", LogLevel.SEVERE, "server side should be empty now");
            }
        }

        /// <summary>
        /// Maps a command name to a store operation and returns its reply text. Cases that fall
        /// through via break, and any name not listed, return null, which ExamCommand passes on as
        /// null. Most id arguments are parsed with TryParse, and a parse failure gives null or
        /// "False" depending on the case.
        /// </summary>
        public string InternalCommand(string szCommand, params String[] args)
        {

            switch (szCommand)
            {
                /*for format for sendading exams
                * exam id, exam details,da-teacher,tm-teacher,
                * questionCount,{  index at this exam, db-question, studentDetail, dynamicTest, questionmassdbindex }
                * attdbCount, {att-db Index, attachmentDetail}*/
                case "GetMassStore":
                    // Returns the mass store XML without attachment contents; files are fetched
                    // separately with GetFile.
                    return this.GetMassStoreNoFileStore();
                case "GetFile":
                    uint id;
                    // On success the reply is the transfer request parts plus the attachment XML,
                    // joined by '^'. See GetFileById.
                    if (uint.TryParse(args[0], out id))
                        return this.GetFileById(id);
                    return null;
                case "ReturnExamFile"://returns only exam dat file
                    // Gives the same payload as DeployExam but without the SendExam@id@ prefix.
                    if (args.Length > 0 && uint.TryParse(args[0], out id))
                        return this.DeployExamWithID(id);
                    break;
                case "DeployExam"://Server/Snd/exam.dat is aaded to this command
                    if (args.Length > 0 && uint.TryParse(args[0], out id))
                    {
                        string strResult = this.DeployExamWithID(id);
                        return string.Format("{0}{1}{2}{3}{4}","SendExam", '@', id, '@', strResult);
                    }
                    break;
                case "SendToStatusClient":
                    if (args.Length > 0)
                    {
                        // Re-joins the arguments with '@' and echoes them back under the
                        // SendToStatusClient name, so "SendToStatusClient@a@b" replies
                        // "SendToStatusClient@a@b" after the \x01 prefix.
                        return string.Format("{0}{1}{2}","SendToStatusClient", '@', string.Join("@", args));
                    }
                    break;
                case "AddGradeScheme":
                    // The Add cases create an empty item under the store lock and reply with its
                    // new id as text.
                    uint idIn = this.AddGradeScheme();
                    return idIn.ToString();
                case "AddExam":
                    idIn = this.AddExam();
                    return idIn.ToString();
                case "AddQuestion":
                    idIn = this.AddQuestion();
                    return idIn.ToString();
                // The update cases expect args[0] as the target index and args[1] as the item's
                // XML. They reply nothing (null) whether or not the update succeeds.
                case "updateQuesion":
                    uint currentQuestionIndex;
                    if (uint.TryParse(args[0], out currentQuestionIndex))
                    {
                        this.UpdateQuestion(currentQuestionIndex, args[1]);
                    }
                    break;
                case "updateExam":
                    if (uint.TryParse(args[0], out currentQuestionIndex))
                    {
                        this.UpdateExam(currentQuestionIndex, args[1]);
                    }
                    break;
                case "updateGrade":
                    if (uint.TryParse(args[0], out currentQuestionIndex))
                    {
                        this.UpdateGrade(currentQuestionIndex, args[1]);
                    }
                    break;
                case "updateFile":
                    if (uint.TryParse(args[0], out id))
                    {
                        // Expected arguments are: target attachment id, a server-side name
                        // relative to the receive folder, a comma-separated list of client files,
                        // a numeric client identifier, the original file name, the file type and
                        // its description.
                        string fileInServer = args[1];//a random path is created in the server side
                        string fileFromClient = args[2];
                        string strClientIp = args[3];
                        string originalName = args[4];
                        string fileType = args[5];
                        string typeDescription = args[6];
                        try
                        {
                            // Throws if the name resolves outside the receive folder. The
                            // exception is caught below and the attachment is not updated.
                            string recvPath = GetReceivePath(fileInServer);
                            Log.LogMessage("exam.server.shell", LogLevel.FINEST, "filePull");
                            // Pulls the client's files into recvPath. The client identifier must
                            // parse as an int, or int.Parse throws into the catch below.
                            base.FilePull(int.Parse(strClientIp), fileFromClient.Split(new char[] { ',' }), recvPath);
                            Log.LogMessage("exam.server.shell", LogLevel.FINEST, "updatefromdat");
                            // Builds an AttachmentItem from the pulled data, then stores it under
                            // the item's own id rather than the id argument.
                            AttachmentItem p = ((ServerFileStore)ServerExamMassStore.getServerExamMassStore().getFileStore()).UpdateFileFromDat(id,
                                recvPath, originalName, fileType, typeDescription);

                            Log.LogMessage("exam.server.shell", LogLevel.FINEST, "updatefile finished");
                            ServerExamMassStore.getServerExamMassStore().getFileStore().updateFile(p.GetID(),p);
                        }
                        catch (Exception ex1)
                        {
                            // Errors are only logged at FINEST, and the case ends with break, so
                            // the caller gets null.
                            Log.LogMessage("exam.server.shell", LogLevel.FINEST, "updatefile error on filepull or updatefrom dat ex={0}", ex1.ToString());
                        }
                    }
                    break;
                case "GetFileKeys":
                    return GetFileKeys();
                case "GetThmb":
                    // args[0] holds a delimited list of attachment ids. The reply is the
                    // serialized list of their thumbnails.
                    List<uint> iDs = SerializeHelper.getuintListFromDelimitedString(args[0]);
                    return SerializeHelper.getImageListAsString(GetThumbNails(iDs.ToArray()));
                case "CMD_GetSummaryFilesOfType":
                    int type;
                    // The number is cast to AttachmentType inside GetSummaryXMLOfType, so it must
                    // match that enum's values.
                    if (int.TryParse(args[0], out type))
                        return this.GetSummaryXMLOfType(type);
                    return null;
                case  "GetQuest":
                    if (UInt32.TryParse(args[0], out id))
                        return this.getQuestionById(id);
                    return null;
                case "GetExam":
                    if (UInt32.TryParse(args[0], out id))
                        return this.getExamById(id);
                    return null;
                case "GetDeployXML":
                    if ((args.Length > 0) && UInt32.TryParse(args[0], out id))
                    {
                        // Builds a throwaway store holding the next-id counters and one exam with
                        // its contents, then serializes it. This is the deploy payload without the
                        // exam.dat transfer.
                        ServerExamMassStore newStore = ServerExamMassStore.getNewExamMassStore();
                        ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
                        lock (store.lockObj)
                        {
                            newStore.CopyNextIDs(store);
                            newStore.CopyWholeExam(store.getExam(id));
                            return XMLSerialize.StringSerialize(newStore, typeof(ServerExamMassStore), false, false);
                        }
                    }
                    break;
                // Replies "True" or "False" according to isExamIpadCompatable. A missing or
                // unparsable id gives "False".
                case "isExamIPADCompatible"://enables the teacher iPad app to check if an exam is compatible.
                    if ((args.Length > 0) && uint.TryParse(args[0], out id))
                    {
                        ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
                        lock (store.lockObj)
                        {
                            return isExamIpadCompatable(store.getExam(id)).ToString();
                        }
                    }
                    return bool.FalseString;
                case "GetGrade":
                    if (UInt32.TryParse(args[0], out id))
                        return this.getGradeById(id);
                    return null;
                case "CancelFile":
                    // Sets the flag that a running AddFile polls between steps, so a cancel only
                    // takes effect at the next check.
                    this.cancelAddFile = true;
                    break;
                // Same argument layout as updateFile, but a new attachment is created and its new
                // id is returned as text.
                case "AddFile":
                    if (UInt32.TryParse(args[0], out id))
                    {
                        string fileInServer = args[1];//a random path is created in the server side
                        string fileFromClient = args[2];
                        string strClientIp = args[3];
                        string originalName = args[4];
                        string fileType = args[5];
                        string typeDescription = args[6];
                        try
                        {
                            string recvPath = GetReceivePath(fileInServer);
                            // The cancel flag is checked before the pull, after the pull and after
                            // parsing. On each hit it is cleared and "-1" is returned, so one
                            // cancel stops at most one add.
                            if (this.cancelAddFile)
                            {
                                this.cancelAddFile = false;
                                return "-1";
                            }
                            Log.LogMessage("exam.server.shell", LogLevel.FINEST, "filePull");
                            base.FilePull(int.Parse(strClientIp), fileFromClient.Split(new char[] { ',' }), recvPath);
                            if (this.cancelAddFile)
                            {
                                this.cancelAddFile = false;
                                return "-1";
                            }
                            Log.LogMessage("exam.server.shell", LogLevel.FINEST, "updatefromdat");
                            AttachmentItem p = ((ServerFileStore)ServerExamMassStore.getServerExamMassStore().getFileStore()).UpdateFileFromDat(id,
                                recvPath, originalName, fileType, typeDescription);
                            if (this.cancelAddFile)
                            {
                                this.cancelAddFile = false;
                                return "-1";
                            }
                            Log.LogMessage("exam.server.shell", LogLevel.FINEST, "updatefile finished");

                            // addFile assigns the id, and that id, not args[0], is what the client
                            // gets back.
                            return string.Format("{0}",ServerExamMassStore.getServerExamMassStore().getFileStore().addFile(p).GetID());
                            
                        }
                        catch (Exception ex1)
                        {
                            // A failure here ends in break, so the reply is null rather than "-1".
                            Log.LogMessage("exam.server.shell", LogLevel.FINEST, "updatefile error on filepull or updatefrom dat ex={0}", ex1.ToString());
                        }
                    }
                    break;
                case "GetGradingSummary":
                    return this.GetGradingSchemeSummaryList();
                case "GetExamSum":
                    return this.GetExamSummaryList();
                case "RemQ":
                    // The Rem cases return whatever string the store's remove call gives. An
                    // unparsable id gives "False".
                    if (UInt32.TryParse(args[0], out id))
                        return this.removeQuestionById(id);
                    return bool.FalseString;
                case "RemEx":
                    if (UInt32.TryParse(args[0], out id))
                        return this.removeExamById(id);
                    return bool.FalseString;
                case "RemGr":
                    if (UInt32.TryParse(args[0], out id))
                        return this.removeGradeById(id);
                    return bool.FalseString;
                // Replies "True" when any question of any exam references the attachment id.
                case "ServerContainsFile":
                    if (UInt32.TryParse(args[0], out id))
                        return this.serverContainsFile(id);
                    return bool.FalseString;
                case "RemoveFile":
                    if (UInt32.TryParse(args[0], out id))
                    {
                        // Removal runs under the store lock, and the bool result is sent back as
                        // "True" or "False".
                        ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
                        lock (store.lockObj)
                        {
                            return store.getFileStore().removeFile(id).ToString();
                        }
                    }
                    return bool.FalseString;
            }
            // Any command that breaks out of the switch also ends here with null.
            return null;//this is returned only - when local function is not found
        }

        /// <summary>
        /// Joins FileRecvPath with the client-supplied name and checks, with both resolved to full
        /// paths, that the result stays inside the receive folder. The base gets a trailing
        /// separator first, so a sibling folder such as "RecvOther" does not pass a prefix test
        /// against "Recv". A name like "..\x" resolves outside and throws ArgumentException. The
        /// comparison ignores case, and an empty base or path resolves to the current directory.
        /// </summary>
        private static string GetReceivePath(string fileInServer)
        {
            string recvBase = StaticValues.FileRecvPath;
            string path = recvBase + fileInServer;
            string baseFull = Path.GetFullPath(string.IsNullOrEmpty(recvBase) ? "." : recvBase);
            if (!baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()))
                baseFull += Path.DirectorySeparatorChar;
            string full = Path.GetFullPath(string.IsNullOrEmpty(path) ? "." : path);
            if (!full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException("File path is outside the receive folder", "fileInServer");
            // Returns the unresolved joined path; the full path is used only for the check.
            return path;
        }

        /// <summary>
        /// Looks up thumbnails for the given attachment ids in the shared file store.
        /// </summary>
        private List<Image> GetThumbNails(uint[] iDs)
        {
            return ((ServerFileStore)ServerExamMassStore.getServerExamMassStore().
                getFileStore()).GetThumbnails(iDs);
        }

        /// <summary>
        /// The three remove helpers call the store directly without taking store.lockObj here.
        /// </summary>
        private string removeQuestionById(uint idx)
        {
            return ServerExamMassStore.getServerExamMassStore().removeQuestion(idx);
        }   
        private string removeExamById(uint idx)
        {
            return ServerExamMassStore.getServerExamMassStore().removeExam(idx);
		}
        private string removeGradeById(uint idx)
        {
            return ServerExamMassStore.getServerExamMassStore().removeGrade(idx);
        }
        /// <summary>
        /// Nested scan over every exam and every question key, returning "True" at the first
        /// question that references idx. No exams, or no match, gives "False".
        /// </summary>
        private string serverContainsFile(uint idx)
        {
            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            lock (store.lockObj)
            {
                foreach (ExamDetail exam in store.GetExamList())
                    foreach (uint qKey in exam.questionsStoreIndexIds)
                    {//for each question in exam
                        if (store.getQuestion(qKey).containsAttachmentID(idx))
                            return bool.TrueString;
                    }
            }//end of lock in store
            return bool.FalseString;
        }

        /// <summary>
        /// Lists every attachment id in the file store as one delimited string.
        /// </summary>
        private string GetFileKeys()
        {
            return SerializeHelper.getDelimitedStringFromuintList(new List<uint>(
                ServerExamMassStore.getServerExamMassStore().getFileStore().GetKeys()));
        }

        /// <summary>
        /// Converts the number to AttachmentType and back before the lookup, and returns a
        /// serialized id-to-string dictionary for that type.
        /// </summary>
        private string GetSummaryXMLOfType(int iType)
        {
            AttachmentType type = (AttachmentType)iType;
            return SerializeHelper.getstringFROM_Dct_uint_string(ServerExamMassStore.getServerExamMassStore().getFileStore().GetSummaryXMLOfType((int)type));
        }

        private string GetGradingSchemeSummaryList()
        {
            StringBuilder ret = new StringBuilder();
            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            lock (store.lockObj)
            {
                List<GradingScheme> lstGS = store.getListSchemes();
                foreach (GradingScheme grading in lstGS)
                {
                    // A separator is written only between records, never before the first one or
                    // after the last.
                    if (ret.Length != 0) ret.Append('\u001E');
                    ret.Append(grading.GetID());
                    ret.Append('©');
                    ret.Append(grading.Name);
                }//for each grading scheme
            }//end of lock in store
            return System.Convert.ToBase64String(
                            System.Text.Encoding.UTF8.GetBytes(ret.ToString()));
        }

        /// <summary>
        /// Each record has five '©'-separated fields: id, name, "Deployable" or "NotDeployable",
        /// "True" or "False" for iPad compatibility, and the teacher's user name. Encoding is the
        /// same as the grading list.
        /// </summary>
        private string GetExamSummaryList()
        {
            StringBuilder ret = new StringBuilder();

            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            lock (store.lockObj)
            {
                foreach (ExamDetail exam in store.GetExamList())
                {//for each exam
                    if (ret.Length != 0) ret.Append('\u001E');
                    ret.Append(exam.GetID());
                    ret.Append('©');
                    ret.Append(exam.Name);
                    ret.Append('©');
                    // Any validate result other than Good counts as not deployable.
                    ret.Append(exam.validate() != ValidateResult.Good ? "NotDeployable" : "Deployable");
                    ret.Append('©');
                    ret.Append(isExamIpadCompatable(exam));
                    ret.Append('©');
                    ret.Append(exam.TeacherUserName);
                }//for each exam        
            }//end of lock in store
            return System.Convert.ToBase64String(
                                System.Text.Encoding.UTF8.GetBytes(ret.ToString()));
        }

        /// <summary>
        /// An exam qualifies only if it is not finished and every question is an Essay, or a
        /// MultiChoice that is not a HotSpot. Any other answer type gives false, and an unfinished
        /// exam with no questions gives true.
        /// </summary>
        private bool isExamIpadCompatable(ExamDetail exam)
        {
            if (exam.IsExamFinished)
                return false;
            for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
            {
                Question q = exam.GetQuestionByIndexInThisExam(i);
                if (q.answerDetail is Essay)
                  continue;  
                else if (q.answerDetail is MultiChoice )
                {
                    // HotSpot is tested inside the MultiChoice branch, so a HotSpot answer that
                    // also passes the MultiChoice test is excluded.
                    if (q.answerDetail is HotSpot)
                        return false;
                }
                else
                    return false;
            }//for each question
        return true;
        }
        /// <summary>
        /// Asks both stores to write themselves out if they need to, mass store first.
        /// </summary>
        public void ForceSave()
        {
            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            store.ForceSerializeIfNeeded();
            ((ServerFileStore)store.getFileStore()).ForceSerializeIfNeeded();
        }
        /// <summary>
        /// Moves storage to newLocation. Both stores are saved at the old place first, the static
        /// paths are switched, and then both are saved again at the new place. Both locks are held
        /// throughout. It returns true on success.
        /// </summary>
        public bool ChangeStoreLocation(string newLocation)
        {
            Log.LogMessage("exam.server.shell", LogLevel.INFO, "STORELOCATION - change resource location new location={0}",
                     newLocation);

            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            ServerFileStore fileStore = (ServerFileStore)store.getFileStore();
            lock (store.lockObj)
            {
                lock (fileStore.lockObj)
                {
                    Log.LogMessage("exam.server.shell", LogLevel.INFO, "STORELOCATION - save to old location mass={0} file={1}",
                         StaticValues.MassStoreFile, StaticValues.FileStoreDirectory);
                    store.lockStoreAndSaveNow();
                    fileStore.lockStoreAndSaveNow();

                    // Old paths are kept so the catch below can put them back.
                    string saveLocation = StaticValues.StoresSaveLocation;
                    string massStoreFile = StaticValues.MassStoreFile;
                    string FileStoreDirectory = StaticValues.FileStoreDirectory;
                    try
                    {                        
                        // Creating the folder is the step most likely to throw, for example on a
                        // bad path or missing rights, which sends control to the restore branch.
                        if ((!Directory.Exists(newLocation)))
                        {
                            System.IO.Directory.CreateDirectory(newLocation);
                        }
                        Log.LogMessage("exam.server.massstore", LogLevel.INFO, "STORELOCATION - newlocation valid");
                        SetStoreLocation(newLocation);

                        Log.LogMessage("exam.server.massstore", LogLevel.INFO, "STORELOCATION - save to newlocation");
                        store.lockStoreAndSaveNow();
                        fileStore.lockStoreAndSaveNow();

                        return true;
                    }
                    catch (Exception Ex)
                    {
                        Log.LogMessage("exam.server.massstore", LogLevel.INFO, "STORELOCATION - exception with new location, old restored to={0} ex={1}",
                            saveLocation, Ex.ToString());

                        // Restores the three static paths, saves to the old location again, and
                        // resets both stores so they are rebuilt against the restored paths.
                        StaticValues.StoresSaveLocation = saveLocation;
                        StaticValues.MassStoreFile = massStoreFile;
                        StaticValues.FileStoreDirectory = FileStoreDirectory;

                        store.lockStoreAndSaveNow();
                        fileStore.lockStoreAndSaveNow();

                        store.resetFileStore();
                        ServerExamMassStore.resetMassStore();

                        return false;
                    }
                }//end of lock in fileStore
            }//end of lock in store
        }
        /// <summary>
        /// Normalises the folder to end with a separator, then derives both store paths from it.
        /// For example, "data" becomes "data" + separator, and MassStoreFile becomes that plus
        /// MassStoreFileName.
        /// </summary>
        public void SetStoreLocation(string savedLocation)
        {
            if (!savedLocation.EndsWith("" + Path.DirectorySeparatorChar))
                savedLocation = savedLocation + Path.DirectorySeparatorChar;
            StaticValues.StoresSaveLocation = savedLocation;
            StaticValues.MassStoreFile = StaticValues.StoresSaveLocation + StaticValues.MassStoreFileName;
            StaticValues.FileStoreDirectory = StaticValues.StoresSaveLocation + StaticValues.FileStoreName;
            Log.LogMessage("exam.server.shell", LogLevel.INFO, "storelocation set to={0} mass={1}",
                    savedLocation, StaticValues.MassStoreFile);
        }

        /// <summary>
        /// Parses a question from XML and replaces the one at curInd. With XmlResolver set to null,
        /// the reader does not fetch external resources named in the XML.
        /// </summary>
        private void UpdateQuestion(uint curInd, string questStr)
        {
            XmlTextReader reader = new XmlTextReader(new System.IO.StringReader(questStr));
            reader.XmlResolver = null;

            Question quest = new Question(ServerExamMassStore.getServerExamMassStore(), reader);
            ServerExamMassStore.getServerExamMassStore().updateQuestion(curInd, quest);
        }
        /// <summary>
        /// Parses a grading scheme from XML against the current store and replaces the one at
        /// curInd.
        /// </summary>
        private void UpdateGrade(uint curInd, string gradeStr)
        {
            XmlTextReader reader = new XmlTextReader(new System.IO.StringReader(gradeStr));
            reader.XmlResolver = null;

            GradingScheme grading = new GradingScheme(ServerExamMassStore.getServerExamMassStore(), reader);
            ServerExamMassStore.getServerExamMassStore().updateGrade(curInd, grading);
        }
        /// <summary>
        /// Parses an exam from XML against the current store and replaces the one at curInd.
        /// </summary>
        private void UpdateExam(uint curInd, string examStr)
        {
            XmlTextReader reader = new XmlTextReader(new System.IO.StringReader(examStr));
            reader.XmlResolver = null;
            ExamDetail exam = new ExamDetail(ServerExamMassStore.getServerExamMassStore(), reader);
            ServerExamMassStore.getServerExamMassStore().updateExam(curInd, exam);
        }
        /// <summary>
        /// Serializes one grading scheme to an XML string under the store lock. The writer is
        /// closed after the lock so its output is flushed before the text is read.
        /// </summary>
        private string getGradeById(UInt32 index)
        {
            StringWriter stringWriter = new StringWriter();
            XmlWriter writer = XmlWriter.Create(stringWriter);
            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            lock (store.lockObj)
            {
                store.getGradeScheme(index).XmlSerialize(writer);
            }//end of lock for store
            writer.Close();
            return stringWriter.ToString();
        }
        /// <summary>
        /// Serializes one exam to an XML string under the store lock.
        /// </summary>
        private string getExamById(UInt32 index)
        {
            StringWriter stringWriter = new StringWriter();
            XmlWriter writer = XmlWriter.Create(stringWriter);
            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            lock (store.lockObj)
            {
                store.getExam(index).XmlSerialize(writer);
            }//end of lock for store
            writer.Close();
            return stringWriter.ToString();
        }
        /// <summary>
        /// Serializes one question, or returns an empty string when the store has no question at
        /// that index.
        /// </summary>
        private string getQuestionById(UInt32 index)
        {
            StringWriter stringWriter = new StringWriter();
            XmlWriter writer = XmlWriter.Create(stringWriter);
            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            lock (store.lockObj)
            {
                Question q = store.getQuestion(index);
                if (q == null) return String.Empty;
                q.XmlSerialize(writer);
            }//end of lock for store
            writer.Close();
            return stringWriter.ToString();
        }
        /// <summary>
        /// Creates an empty question under the store lock and returns its new id.
        /// </summary>
        private uint AddQuestion()
        {
            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            lock (store.lockObj)
            {
                return store.AddQuestion().GetID();
            }//end of lock for store
        }
        private uint AddExam()
        {
            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            lock (store.lockObj)
            {
                return store.AddExam().GetID();
            }//end of lock for store
        }
        private uint AddGradeScheme()
        {
            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            lock (store.lockObj)
            {
                return store.AddGradeScheme().GetID();
            }//end of lock for store
        }
        /// <summary>
        /// Builds the deploy payload: a fresh store with the next-id counters, needed so the iPad
        /// can create items, and the whole exam. It writes every attachment into exam.dat in the
        /// send folder and starts a transfer of that file. It returns "&lt;store
        /// xml&gt;\x02&lt;request parts joined by '@'&gt;", or an empty string if the transfer
        /// setup throws.
        /// </summary>
        private string DeployExamWithID(uint examId)
        {
            ServerExamMassStore newStore = ServerExamMassStore.getNewExamMassStore();
            string result = String.Empty;
            ServerExamMassStore store = ServerExamMassStore.getServerExamMassStore();
            lock (store.lockObj)
            {
                newStore.CopyNextIDs(store);//copy next indexes, required for ipad to create items
                newStore.CopyWholeExam(store.getExam(examId));

                ServerFileStore fileStore = (ServerFileStore)store.getFileStore();
                // All attachment keys go into exam.dat, not only those the exam uses.
                fileStore.createBinaryFileFromAttachments(new List<uint>(fileStore.GetKeys()), StaticValues
                        .FileSendPath + "exam.dat");
                try
                {
                    string[] fileRequestArray = base.SendExamDatFile(
                            StaticValues.FileSendPath + "exam.dat");
                    string strFileSend = String.Join("@", fileRequestArray);
                    result = ((XMLSerialize.StringSerialize(
                            newStore, typeof(ServerExamMassStore), false, false))
                            + '\x02' + strFileSend);
                }
                catch (Exception)
                {
                    Log.LogMessage("exam.server.shell", LogLevel.WARNING,
                            "Exception getting ExamDatFile for DeployExamWithID");
                    return "";
                }
                return result;
            }//end of lock of store
        }

        /// <summary>
        /// Writes one attachment's raw bytes to a file named by a fresh GUID in the send folder,
        /// starts a transfer of it and returns the first two request parts plus the attachment XML,
        /// joined by '^'. It returns an empty string if the transfer setup or serialization throws.
        /// </summary>
        private string GetFileById(uint fileId)
        {
            Guid attachGUID = Guid.NewGuid();
            // Regenerates the GUID while it is empty, so the temporary file name is never all
            // zeros.
            for (; attachGUID == Guid.Empty; )
                attachGUID = Guid.NewGuid();
            string attachGUIDStr = attachGUID.ToString();

            ServerFileStore fileStore = (ServerFileStore)ServerExamMassStore.getServerExamMassStore().getFileStore();
            lock (fileStore.lockObj)
            {
                AttachmentItem att = fileStore.getFileByID(fileId);
                Log.LogMessage("exam.server.shell", LogLevel.ESSENTIAL, "server getfilebyid id={0} raw={1}", fileId, att.rawFile == null ? null : att.rawFile.Length + "");
                if (!Directory.Exists(StaticValues.FileSendPath))
                    Directory.CreateDirectory(StaticValues.FileSendPath);
                File.WriteAllBytes(StaticValues.FileSendPath + attachGUIDStr
                           , att.rawFile);
                try
                {
                    string[] fileRequestArray = base.SendExamDatFile(
                        StaticValues.FileSendPath + attachGUIDStr);
                    // TempFileName is set before serializing, so the returned XML carries the GUID
                    // name of the file being sent.
                    att.TempFileName = attachGUIDStr;
                    StringWriter stringWriter = new StringWriter();
                    XmlWriter xmlWriter = XmlWriter.Create(stringWriter);
                    att.XmlSerialize(xmlWriter);
                    xmlWriter.Close();
                    return String.Join("^", new string[] { fileRequestArray[0], fileRequestArray[1], stringWriter.ToString() });
                }
                catch (Exception)
                {
                    Log.LogMessage("exam.server.shell", LogLevel.WARNING,
                            "Exception getting ExamDatFile for GetFileById");
                    return "";
                }
            }
        }
        /// <summary>
        /// Wraps the store's WriteCore output in an ExamMassStore element and returns the XML text.
        /// </summary>
        private string GetMassStoreNoFileStore()
        {
            StringWriter stringWriter = new StringWriter();
            XmlWriter writer = XmlWriter.Create(stringWriter);
            writer.WriteStartElement("ExamMassStore");
            ((ServerExamMassStore)ServerExamMassStore.getServerExamMassStore()).WriteCore(writer);
            writer.WriteEndElement();
            writer.Close();
            return stringWriter.ToString();
        }
        #region IDisposable Members

        /// <summary>
        /// Releases nothing; the discard timer is only closed by its own Elapsed handler.
        /// </summary>
        void IDisposable.Dispose()
        {
        }

        #endregion

        /// <summary>
        /// Has no body; the constructor calls it before creating the folders.
        /// </summary>
        private void InitializeComponent()
        {
        }
    }
}
