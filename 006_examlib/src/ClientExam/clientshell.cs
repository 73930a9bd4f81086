/*
 * Relays commands between the client user interfaces (designer, exam taker window, feedback
 * control) and a server, and keeps a single shared instance reachable through static accessors.
 * Outgoing requests go through SendCommand, which holds a lock, records the command name in
 * lastCommandSent and calls CommandToServer. CommandToServer joins the arguments with '@' and
 * raises MessageToSend. Replies come back through CommandResponse, which posts the stored callback
 * onto the parent control's thread; CommandToServerResult then matches the reply to
 * lastCommandSent and sets the ManualResetEvent that SendCommand is blocked on. Commands the
 * server starts enter CommandToClient and are dispatched to load and start an exam or to update
 * the feedback control.
 */
namespace ClientExam
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.IO;
    using System.Security.Principal;
    using System.Text;
    using System.Threading;
    using System.Windows.Forms;
    using System.Xml;
    using examlib;
    using ExamData;
    using examdata;
    using examdata.client;
    using examdata.client.examProperties;
    using stores;
    using utils;
    using WindowsApi;
    using examdata.client.examProperties.answers;
    using clientstores;
    using System.Xml.Serialization;
    using ExamDll;
    using Question = examdata.client.examProperties.Question;
    using examProperties = examdata.client.examProperties;

    //! This is the Object used by the student client and the teacher client.
    /*! It handles all the infomation passed back and forth between the
     *	teacherExec and the studentExec.
     *	Most of the work done in this Class is based on the clientMassStore
     *	found in clientstores.
     *	
     */
    public class ClientShell : AbstractShell
    {
        #region Variables
        /// <summary>
        /// Serializes SendCommand callers on different threads. A second thread blocks here until
        /// the running command finishes, instead of hitting the lastCommandSent check.
        /// </summary>
        private object oLockSendCommand = new object();
        // partially initialized variables
        private examlib.WindowExamTaker takerClient;
        private ExamWizardWindow teacherClient;
        /// <summary>
        /// The delegate from the latest CommandToServer call. Each call overwrites it, so every
        /// later response goes to the most recent callback.
        /// </summary>
        private Delegate callback;
        /// <summary>
        /// Index into the exam's question list whose answer IPadResponse reads next.
        /// GetIPADxmlFromID resets it to 0, and each response moves it to the exam's current
        /// question array number.
        /// </summary>
        private int prevQID = 0;

        // results from messages
        private string CommandReturn;
        /// <summary>
        /// Set true by a matching reply, by a command that needs no reply, or by Dispose. It ends
        /// SendCommand's retry loop and decides whether SendCommand returns a payload or null.
        /// </summary>
        private bool Success;

        // config for sending messages.
        private const int NumberOfRetries = 3;

        /// <summary>
        /// Non-null only while SendCommand is in progress. It acts as the busy flag and as the name
        /// that CommandToServerResult compares replies against.
        /// </summary>
        private string lastCommandSent;

        public string szClientName = string.Empty;
        public string strUserName = string.Empty;
        public string strComputerName = string.Empty;
        /// <summary>
        /// Control used to marshal callbacks and exam windows onto its thread. When it is null,
        /// CommandToServer throws.
        /// </summary>
        private Control _parent;

        /// <summary>
        /// Designer window captured by StartDesigner; ShowDesigner uses it once and then clears it.
        /// </summary>
        private ExamWizardWindow des;
        /// <summary>
        /// The one instance handed out by getClientShell, cleared by Dispose so that the next
        /// getClientShell call builds a fresh one.
        /// </summary>
        private static ClientShell staticClientShell;
        private bool disposed;
        private ClientExamMassStore examTakerStore;
        /// <summary>
        /// 0xFFFFFFFF equals UInt32.MaxValue, which InitLoadData treats as "no exam chosen yet".
        /// StartExamTaker replaces it only when the sent id parses as a uint.
        /// </summary>
        private uint examIDToStart = 0xFFFFFFFF;
        private FeedbackCtrl _feedbackctl;

        /// <summary>
        /// Sent as the console id only with SendToStatusClient; every other command carries "-1".
        /// </summary>
        public string ConsoleID = string.Empty;
        #endregion
        #region Public Methods
        /// <summary>
        /// Starts unsignalled. SendCommand resets it before each send and waits on it.
        /// CommandToServerResult or Dispose sets it to wake the waiting thread.
        /// </summary>
        private ManualResetEvent mre = new ManualResetEvent(false);

        /// <summary>
	    /// Command to server
	    /// </summary>
	    /// <param name="szResponse">response from taltetra</param>
	    //! Got a Response Back from taltetra.
	    public void CommandResponse(ref string szResponse)
	    {
		    // The response is dropped when no callback has been registered yet or there is no
		    // control to post it to.
		    if (callback != null && _parent != null)
		    {
                // Only the first 20 characters are logged, so large XML replies do not flood the
                // log.
                Log.LogMessage("exam.client.shell", LogLevel.Debug,
                    "taltetra messageToSend responce={0} callback={1}\n\tinvoke listlen={2} list={3}"
                    , szResponse.Length > 20 ? szResponse.Substring(0, 20) : szResponse
                    , callback.Method+" "+callback.Target, callback.GetInvocationList().Length, callback.GetInvocationList());
                // BeginInvoke queues the callback on the UI thread and returns at once. With
                // CommandToServerResult as the callback, the UI thread is what releases
                // SendCommand's wait, so SendCommand must never block that same thread.
                _parent.BeginInvoke(callback, new object[] { szResponse });
            }
	    }

        /// <summary>
        /// Store loaded by GetIPADxmlFromID for the session that IPadResponse serves. Null means no
        /// session, and it is cleared when feedbackctl is set to null.
        /// </summary>
        private ClientExamMassStore ipadStore = null;

        private uint _examID;
        private DateTime ipadStartTime;
        
        /// <summary>
        /// Takes the exam state reported for one examinee and copies the answer for question
        /// prevQID into a copy of the stored question. It builds a status argument array in the
        /// same layout UpdateClientState uses and hands it straight to the feedback control,
        /// without sending anything to the server.
        /// </summary>
        public void IPadResponse(ref string szResponse, string examineeStr)
        {
            if (ipadStore == null)
                return;

            Exam ipadExam = new Exam();
            ipadExam.LoadSerialize(szResponse);

            // The stored question is serialized to XML and read back into this new Question, so
            // the answers set below go onto storedQ rather than onto the object held in ipadStore.
            Question storedQ = new Question(0, null);
            SerializeHelper.populateFromXML(SerializeHelper.generateXMLStr(ipadStore.getExam(_examID).GetQuestionByIndexInThisExam(prevQID)), storedQ);
            // Assumes the reported exam lists its questions in the same order as the stored exam,
            // so prevQID indexes both.
            ExamDll.Question ipadQ = ipadExam.Questions[prevQID];

            EQuestionType type = ipadQ.QuestionType;

            // Written answers only apply to Essay questions. Bare "\n" line breaks become
            // Environment.NewLine, so "a\nb" turns into "a\r\nb" on Windows.
            if (type == EQuestionType.TYPE_WRITTEN && storedQ.answerDetail is examProperties.answers.Essay)
            {
                ((examProperties.answers.Essay)storedQ.answerDetail).UserText = ipadQ.TheWrittenAnswer.Replace("\n", Environment.NewLine);
            }
            else if (storedQ.answerDetail is examProperties.answers.MultiChoice && ((type == EQuestionType.TYPE_MULTIPLECHOICE_1) || (type == EQuestionType.TYPE_MULTIPLECHOICE_MANY)))
            {
                examProperties.answers.MultiChoice mca = (examProperties.answers.MultiChoice)(storedQ.answerDetail);
                // Selected answers are matched to the stored options by exact text. Each selection
                // marks the first option with equal text, and a selection with no matching text is
                // ignored.
                foreach (ExamDll.Answer ipadAnswer in ipadQ.PossibleAnswers.Values)
                {
                    if (ipadAnswer.Selected)
                    {
                        for (int i = 0; i < mca.AnswerCount; i++)
                        {
                            if (ipadAnswer.TheAnswer.Equals(mca.getAnswer(i).Text))
                            {
                                mca.addUserAnswer(i);
                                break;
                            }
                        }
                    }
                }
            }
            string ansXML = examdata.client.examProperties.answers.AnswerUtils.generateXMLStrForStudent(storedQ);
            // Start time expressed as milliseconds since 1970, the same form UpdateClientState
            // sends.
            ulong startTime = examdata.client.examProperties.answers.AnswerUtils.ConvertDatetimeToMillisSince1970(ipadStartTime);
            // Time elapsed since GetIPADxmlFromID loaded the exam; the int cast below truncates
            // it, so 90.7 seconds is reported as 90.
            TimeSpan tsTime = (DateTime.Now - ipadStartTime);
            // Slot order must match UpdateClientState, because the feedback control reads both by
            // position. Question numbers are turned back into zero-based indexes with -1.
            string[] args = { 
                                null, // this gets message gets added in SendCommand
                                string.Format("{0}",examineeStr),//UserName
                                string.Format("{0}",_examID),//ExamID
                                string.Format("{0}",startTime), // startTime = 1/1/1970 UTC + 
                                string.Format("{0}",(int)(tsTime.TotalSeconds)),// examTimeTaken
                                string.Format("{0}",ipadExam.ExamComplete),//examFinished
                                SerializeHelper.getDelimitedStringFromIntList(null),//randomOrder
                                string.Format("{0}",ipadQ.QuestionNumber-1),//prevQuestion
                                string.Format("{0}",ipadExam.GetCurrentQuestion().QuestionNumber-1),//curQuestion
                                string.Format("{0}",0),//questTimeTaken
                                ansXML,//ansStudentXML
                                null,//name
								null,//ips
								null,//port
                            };
            feedbackctl.UpdateMessage(args);
            // Moves to the question now current in the reported exam, so the next response updates
            // that one.
            prevQID = ipadExam.CurrentQuestionArrayNumber;
        }

        /// <summary>
        /// Send A Command To The Server
        /// </summary>
        /// <param name="command">szCommand»param1@param2@param3@param4@param5@...</param>
        /// <param name="Callback">then this delegate is called when result ready</param>
        /// <param name="args">each string is sep by @</param>
        public string CommandToServer(string command, Delegate Callback, params string[] args)
        {
            // Refuses to run on a thread named "GUI" (ShowDesigner and UIStartExamTaker give the
            // UI thread that name). SendCommand blocks after this call, and its release arrives
            // through _parent.BeginInvoke, so blocking the UI thread would never return.
            if (_parent == null || (Thread.CurrentThread.Name != null && Thread.CurrentThread.Name == "GUI"))
            {
                Exception ex = new Exception("You're on the GUI Thread!!! This is bad!!! Exception");
                Log.LogMessage("exam.client.shell", LogLevel.Error,
                    "You're on the GUI Thread!!! This is bad!!! \n{0}"
                    , ex.ToString());
                throw ex;
            }
            Log.LogMessage("exam.client.shell", LogLevel.Normal, command);
            string AdditionalArguments = string.Empty;
            string szMessage = string.Empty;
            if (args != null)
            {
                // Arguments are joined with '@' (0x40) and prefixed with the command, e.g.
                // "GetExam" with {"5"} gives "GetExam@5". An empty params array gives "GetExam@";
                // only an explicit null produces the bare command.
                AdditionalArguments = string.Join(string.Format("{0}", (char) 0x40), args);
                szMessage = string.Join(string.Format("{0}", (char) 0x40), new string[] { command, AdditionalArguments });
            }
            else
            {
                szMessage = command;
            }
            if (szMessage.Length > 50)
            {
                Log.LogMessage("exam.client.shell", LogLevel.Debug, "MessageToSend to taltetra is " + szMessage.Substring(0, 50));
            }
            else
            {
                Log.LogMessage("exam.client.shell", LogLevel.Debug, "MessageToSend to taltetra is " + szMessage);
            }
            // Overwrites any earlier callback, so only this command's sender receives the next
            // responses.
            this.callback = Callback;
            if (this.MessageToSend != null)
            {
                // The handler's return value is passed back. SendCommand treats "FALSE" as "server
                // not available", and this method returns null when no handler is attached.
                if (command == "SendToStatusClient")
                    return this.MessageToSend(this, new ClientMessageEventArgs(ref szMessage, ConsoleID));
                else
                    return this.MessageToSend(this, new ClientMessageEventArgs(ref szMessage, "-1"));
            }
            return null;
        }

        public void instantCommandToServer(string command, params string[] args)
        {
            // Builds the same '@'-joined message as CommandToServer but registers no callback,
            // skips the UI-thread check and the SendCommand lock, and ignores the handler's return
            // value. It can therefore be sent while a SendCommand is still waiting.
            Log.LogMessage("exam.client.shell", LogLevel.Normal, "instant - " + command);
            string AdditionalArguments = string.Empty;
            string szMessage = string.Empty;
            if (args != null)
            {
                AdditionalArguments = string.Join(string.Format("{0}", (char)0x40), args);
                szMessage = string.Join(string.Format("{0}", (char)0x40), new string[] { command, AdditionalArguments });
            }
            else
            {
                szMessage = command;
            }
            if (szMessage.Length > 50)
            {
                Log.LogMessage("exam.client.shell", LogLevel.Debug, "MessageToSendINSTANT to taltetra is " + szMessage.Substring(0, 50));
            }
            else
            {
                Log.LogMessage("exam.client.shell", LogLevel.Debug, "MessageToSendINSTANT to taltetra is " + szMessage);
            }
            if (this.MessageToSend != null)
            {
                if (command == "SendToStatusClient")
                    this.MessageToSend(this, new ClientMessageEventArgs(ref szMessage, ConsoleID));
                else
                    this.MessageToSend(this, new ClientMessageEventArgs(ref szMessage, "-1"));
            }
        }


        /// <summary>
        /// when client has response from server
        /// </summary>
        /// <param name="szResult">server response message</param>
        private void CommandToServerResult(string szResult)
        {
            // Callback registered by SendCommand; CommandResponse runs it on the UI thread.
            if (szResult.Length > 50)
            {
                Log.LogMessage("exam.client.shell", LogLevel.Debug, "CommandResult is " + szResult.Substring(0, 50));
            }
            else
            {
                Log.LogMessage("exam.client.shell", LogLevel.Debug, "CommandResult is " + szResult);
            }
            // A reply is split on character 1: the first part names the command being answered and
            // the optional second part is its payload.
            string[] ResultArgs = szResult.Split(new char[1] { (char)1 });
            if (ResultArgs != null && ResultArgs.Length != 0)
            {
                // this has come direct from taltetra not as a result of SendCommand();
                if (ResultArgs[0].StartsWith("SendToStatusClient"))
                {
                    // Drops the leading command token and forwards the rest, e.g.
                    // "SendToStatusClient@bob@7" becomes {"bob","7"}.
                    string[] args = ResultArgs[0].Split('@');
                    string[] argsToUse = new string[args.Length - 1];
                    for (int i = 1; i < args.Length; i++)
                    {
                        argsToUse[i - 1] = args[i];
                    }
                    if (feedbackctl != null)
                        feedbackctl.UpdateMessage(argsToUse);
                    
                    // Also completes a SendToStatusClient that SendCommand is sending, although
                    // SendCommand already counts that command as delivered without a reply.
                    if (lastCommandSent == "SendToStatusClient")
                    {
                        Success = true;
                        mre.Set();
                    }
                    return;
                }
                else
                {
                    Log.LogMessage("exam.client.shell", LogLevel.Debug,
                        "return command={0} last command={1}"
                        , ResultArgs[0], lastCommandSent);

                    // Only an exact match with the pending command counts. A reply without a
                    // payload leaves CommandReturn as it was, which is normally null because
                    // SendCommand clears it after each use.
                    if (ResultArgs[0] == this.lastCommandSent)
                    {
                        if (ResultArgs.Length > 1)
                        {
                            CommandReturn = ResultArgs[1];
                        }
                        Success = true;
                        mre.Set();
                    }
                    else
                    {
                        // A reply for a different command wakes SendCommand with Success false, so
                        // its loop sends the command again until NumberOfRetries attempts are
                        // used.
                        Log.LogMessage("exam.client.shell", LogLevel.Debug,"poss ERROR set mre so command is retried");
                        Success = false;
                        mre.Set();
                    }
                }
            }
        }

        /// <summary>
        /// Sends a command with arguments and returns the result in a string assumes seperate Xml documents sep by ','
        /// </summary>
        /// <param name="szCommand">Command To use</param>
        /// <param name="args">command args</param>
        /// <returns>string containing return messages.</returns>
        private string SendCommand(string szCommand, params string[] args)
        {
            // The whole send, wait and read of CommandReturn happens inside this lock, so one
            // command's reply cannot be taken by another thread's call.
            lock (oLockSendCommand)
            {
                // Once Dispose has run, every call returns null without sending.
                if (disposed)
                {
                    return null;
                }
                // The lock lets the thread that holds it re-enter, so this check catches a
                // SendCommand started from inside another one that is still waiting for its reply.
                if (lastCommandSent != null)
                {
                    Log.LogMessage("exam.client.shell", LogLevel.Debug,
                        "This needs to be used in a serial fashion or it will go boom!... a bit like this but not so pretty! stack={0}", Environment.StackTrace);
                    throw new Exception("This needs to be used in a serial fashion or it will go boom!... a bit like this but not so pretty!");
                }
                // With no handler attached the result is an empty string rather than null. Numeric
                // callers such as AddExam then fail to parse it and return uint.MaxValue.
                if (MessageToSend == null)
                {
                    return string.Empty;
                }
                // Clears a signal left over from an earlier command so that WaitOne below does not
                // return before this command's reply arrives.
                mre.Reset();

                Success = false;
                lastCommandSent = szCommand;
                try
                {
                    for (int i = 0; i < NumberOfRetries && !Success; i++)
                    {
                        // A "FALSE" return from the handler uses up one of the three attempts. If
                        // all three return "FALSE", Success stays false and the method returns
                        // null.
                        if (CommandToServer(szCommand, new ServerCommandResponseDelegate(CommandToServerResult), args) == "FALSE")
                        {
                            Log.LogMessage("exam.client.shell", LogLevel.Debug, "server not available");
                            continue;
                        }
                        //these commands do not require a responce from the server so we do not need to wait for a responce.
                        if (szCommand != "DeployExam" && szCommand != "updateQuesion" && szCommand != "updateGrade" 
                            && szCommand != "updateFile" && szCommand != "updateExam" && szCommand != "SendToStatusClient")
                        {
                            Log.LogMessage("exam.client.shell", LogLevel.Debug, "Sent - waiting for responce from={0}", lastCommandSent);
                            // Waits with no timeout; only CommandToServerResult or Dispose can
                            // release it.
                            mre.WaitOne();
                            Log.LogMessage("exam.client.shell", LogLevel.Debug, "Sent Wait finished lastcommand={0}",lastCommandSent);
                        }
                        else
                        {
                            // The six commands listed above get no reply, so they count as
                            // delivered once the handler accepts them. The command strings must
                            // match their callers exactly, including "updateQuesion" as
                            // updateQuestion sends it, or the call waits for a reply.
                            Success = true;
                        }
                    }
                    Log.LogMessage("exam.client.shell", LogLevel.Debug, "responce received from={0}", lastCommandSent);
                }
                catch (Exception ex)
                {
                    Log.LogMessage("exam.client.clientshell", LogLevel.Debug,
                        "exception in clientshell.sendCommand error={0}", ex);
                    // Clears the busy flag before rethrowing, so later calls are not rejected as
                    // overlapping.
                    lastCommandSent = null;
                    throw ex;
                }
                if (!Success)
                {
                    // Reached when every attempt failed or got a reply for another command; the
                    // caller sees null.
                    Log.LogMessage("exam.client.clientshell", LogLevel.Debug,
                        "exception in clientshell.sendCommand \"could not send command to server\"");
                    lastCommandSent = null;
                    return null;
                }
                // The busy flag is cleared before returning, letting the next command through.
                lastCommandSent = null;
                if (CommandReturn != null)
                {
                    // The payload is handed out once and cleared, so a later command that gets no
                    // payload does not see this one's.
                    string ret = CommandReturn;
                    CommandReturn = null;
                    return ret;
                }
                return null;
            }
        }

        //! Got A message From The Server
        /*!
	    	param[szCommand] command»param1@param2@param3@...

        !*/
        public void CommandToClient(string szCommand)
        {
            List<string> CommandSet = new List<string>(szCommand.Split('@'));
            if (CommandSet.Count > 0)
            {
                string command = CommandSet[0].Split(new char[1] { (char)1 })[1];
                string[] args = null;
                if (CommandSet.Count > 1)
                {
                    // The remaining tokens become the arguments; with none, an empty array is
                    // passed instead of null.
                    args = CommandSet.GetRange(1, CommandSet.Count - 1).ToArray();
                    InternalCommandToClient(command, args);
                    return;
                }
                InternalCommandToClient(command, new string[0]);
            }
        }

        /// <summary>
        /// Handle a command sent from the server to this client
        /// </summary>
        /// <param name="Command">command name</param>
        /// <param name="args">command args</param>
        private void InternalCommandToClient(string Command, params string[] args)
        {
            // Command names not listed here are ignored.
            switch (Command)
            {
                case "SendExam":
                    // Exam loading pulls files over the network, so it runs on a pool thread
                    // rather than the thread that delivered the command.
                    ThreadPool.QueueUserWorkItem(new WaitCallback(StartExamTaker), args);
                    break;
                case "SendToStatusClient":
                    if (feedbackctl != null)
                        feedbackctl.UpdateMessage(args);
                    break;
                case "StopExam":
                    if (takerClient != null)
                        takerClient.stopExam();
                    break;
            }
        }
        
        /// <summary>
        /// Loads the binary exam file into the store that StartExamTaker built. It opens the exam
        /// only when an id was chosen, the store contains that exam, and no teacher window is set.
        /// </summary>
        public void InitLoadData(string filename)
        {
            if (examTakerStore != null && File.Exists(filename))
            {
                examTakerStore.PopulateFromBinFile(filename);
                if(examIDToStart!=UInt32.MaxValue && examTakerStore.getExam(examIDToStart) != null && teacherClient == null)
                    UIStartExamTaker(examTakerStore, examIDToStart);
            }
        }
       
        /// <summary>
        /// start designer
        /// </summary>
        public event delMessageToSend MessageToSend;
	#endregion

        /// <summary>
		/// Start designer
		/// </summary>
	    public void StartDesigner(Control parent)
	    {
            // Only an ExamWizardWindow parent is kept; with any other control, ShowDesigner finds
            // no window to start.
            if (parent is ExamWizardWindow)
            {
                des = parent as ExamWizardWindow;
            }
            // May take a while for getting data. Use thread to avoid blocking.
            // Ask mass store from server, when got, start designer.
            ThreadPool.QueueUserWorkItem(new WaitCallback(GetDesignerMassStore), new object());
	    }

        /// <summary>
        /// Get Mass store for designer
        /// </summary>
        /// <param name="dummy">Dummy for delegate</param>
        private void GetDesignerMassStore(object dummy)
        {
            Log.LogMessage("Exam.client.Designer", LogLevel.Debug, "getting mass store from server");
            // Runs on a pool thread, because building the store talks to the server, and
            // SendCommand refuses to run on the thread named "GUI".
            ClientExamMassStore MassStore = ClientExamMassStore.getClientExamMassStore(this,true);
            Log.LogMessage("Exam.client.Designer", LogLevel.Debug, "starting designer");
            // Control then moves to _parent's thread, where the designer window can be used.
            _parent.BeginInvoke(new Action<ClientExamMassStore>(ShowDesigner), new object[] { MassStore });
        }

        /// <summary>
        /// Show Designer after every thing prepared
        /// </summary>
        /// <param name="MassStore">store for designer</param>
        private void ShowDesigner(ClientExamMassStore MassStore)
        {
            // Names the UI thread so that CommandToServer can recognize and refuse it.
            if (Thread.CurrentThread.Name != "GUI")
                Thread.CurrentThread.Name = "GUI";
            if (des != null)
            {
                des.StartEditor(MassStore);
            }
            // Cleared after one use, so each StartDesigner call opens the editor at most once.
            des = null;
        }

        /// <summary>
        /// Read and cleared by Impersonate after the ImpersonateDialog handlers run, so a handler
        /// must fill these fields before it returns.
        /// </summary>
        public string ImpersonateResultStr = null;
        public WindowsImpersonationContext ImpersonateContext;

      

        /// <summary>
        /// Falls back to the static language resources when no shell exists yet; otherwise the
        /// LanguagePhrase event supplies the text.
        /// </summary>
        public static string getLanguagePhrase(string strToTranslate)
        {
            if (staticClientShell == null)
            {
                return LanguageResources.clsLanguageResources.GetPhraseStat(strToTranslate);
            }
            return staticClientShell.GetPhrase(strToTranslate);
        }

        public static ClientShell getCurClientShell()
        {
            return staticClientShell;
        }
        /// <summary>
        /// Call this method the instantiates the object of type ClientShell
        /// </summary>
        /// <param name="ClientName">name</param>
        /// <param name="UIParent">window</param>
        public static ClientShell getClientShell(string ClientName, Control UIParent, string _szUserName, string _strComputerName)
        {
            // Only the first call's arguments take effect; later calls return the existing
            // instance until Dispose clears it.
            if (staticClientShell == null)
            {
                staticClientShell = new ClientShell(ClientName, UIParent, _szUserName, _strComputerName);
            }
            return staticClientShell;
        }
       

        /// <summary>
        /// destroy UIs of exec client
        /// </summary>
        public void Dispose()
        {
            lastCommandSent = null;//prevents deadlocks
            Success = true;
            // The thread waiting in SendCommand wakes with Success true and, with no payload
            // pending, returns null.
            mre.Set();//be sure to set this before disposed set else the set never clears.
            // After this flag is set, SendCommand returns null at once without sending.
            disposed = true;
            staticClientShell = null;
        }
        #region Private Methods
        /// <summary>
        /// Setup the object of type ClientShell and initialize it, with the Client Name
        /// </summary>
        /// <param name="ClientName">name</param>
        /// <param name="UIParent">window</param>
        private ClientShell(string ClientName, Control UIParent, string _szUserName, string _strComputerName)
        {
            // Makes sure the send and receive folders used by file transfers exist before any
            // command runs.
            if (!Directory.Exists(StaticValues.FileSendPath))
            {
                Directory.CreateDirectory(StaticValues.FileSendPath);
            }
            if (!Directory.Exists(StaticValues.FileRecvPath))
            {
                Directory.CreateDirectory(StaticValues.FileRecvPath);
            }
            _parent = UIParent;
            Log.LogMessage("exam.client.shell", LogLevel.Normal, "Starting Exam Client {0}", ClientName);
            szClientName = ClientName;
            strUserName = _szUserName;
            strComputerName = _strComputerName;
        }

	    /// <summary>
	    /// Expects args[0] as the exam id, args[1] as the store XML and the file location separated
	    /// by character 2, and args[2] as the port. The store is built from the XML, the binary
	    /// exam file is pulled into the receive folder, and InitLoadData then opens the exam.
	    /// </summary>
	    private void StartExamTaker(Object szArrArgs)
        {
            string[] args = (string[])szArrArgs;
            if (args.Length > 2 && !string.IsNullOrEmpty(args[1]) && !string.IsNullOrEmpty(args[2]))
            {
                String[] FileArgs = args[1].Split(new char[] { (char)2 });
                if (FileArgs.Length == 2)
                {
                    string szLocalFile = FileArgs[0];
                    // The location part is '@'-separated; its first field is a comma-separated
                    // list of server addresses.
                    string[] fileinfo = FileArgs[1].Split(new char[] { (char)0x40 });
                    // int.Parse throws on a port that is not a number, and that exception ends
                    // this pool-thread work item.
                    int Port = int.Parse(args[2]);
                    String[] IPADDR = fileinfo[0].Split(new char[] { (char)0x2c });
                    if (szLocalFile != null)
                    {
                        examTakerStore = ClientExamMassStore.PopulateFromXMLStr(this, szLocalFile, false);
                        uint id;
                        if (examTakerStore != null && uint.TryParse(args[0], out id))
                        {
                            examIDToStart = id;
                        }
                        // Downloads the exam's binary data to exam.dat, which InitLoadData reads
                        // right after.
                        this.FilePull(Port, IPADDR, StaticValues.FileRecvPath + "exam.dat");
                    }
                }
            }
            // Runs even when the arguments were rejected; it then loads a leftover exam.dat only
            // if an earlier call already created examTakerStore.
            InitLoadData(StaticValues.FileRecvPath + "exam.dat");
        }

        /// <summary>
        /// The setter drops ipadStore when the control is removed, so IPadResponse stops handling
        /// responses from then on.
        /// </summary>
        public FeedbackCtrl feedbackctl
        {
            get
            {
                return _feedbackctl;
            }
            set
            {
                _feedbackctl = value;
                if (_feedbackctl == null)// this should never happen but just in case we need to make sure the student stuff is closed
                {
                    ipadStore = null;
                }
            }
        }

        private delegate void delUIStartExamTaker(ClientExamMassStore massStore,uint examID);
        /// <summary>
        /// Posts itself onto _parent's thread when called from another thread, since it creates and
        /// shows windows.
        /// </summary>
        private void UIStartExamTaker(ClientExamMassStore massStore, uint examID)
        {
            
            if (_parent.InvokeRequired)
            {
                _parent.BeginInvoke(new delUIStartExamTaker(UIStartExamTaker),new object[] { massStore,examID });
                return;
            }
	        // Names the UI thread so that CommandToServer refuses to block on it.
	        if (Thread.CurrentThread.Name != "GUI")
		        Thread.CurrentThread.Name = "GUI";

            // Without a feedback control, the exam opens in a single WindowExamTaker that replaces
            // any earlier one. With a feedback control, the exam is handed to that control
            // instead.
            if (feedbackctl == null)
            {
                if (takerClient != null)
                {
                    //we should only ever have 1 of these.
                    takerClient.Dispose();
                    takerClient = null;
                }
                try
                {
                    takerClient = new examlib.WindowExamTaker(massStore.getExam(examID), this);
                    takerClient.Show();
                }
                catch (Exception ex)
                {
                    // Creation errors are only logged; takerClient stays null, so Visible and Show
                    // then fall back to the teacher window.
                    Log.LogMessage("exam.client.shell", LogLevel.Error, "Exception : {0}",ex.ToString());
                }
            }
            else
            {
                feedbackctl.setDeployedExam(massStore, examID);
            }
        }
	    #endregion
        #region ClientMessageEventArgs Class
        /// <summary>
	    /// Message Event Args
	    /// </summary>
	    public class ClientMessageEventArgs : EventArgs
	    {
		    /// <summary>
		    /// Store The Message
		    /// </summary>
		    private string _szMessage;

            /// <summary>
            /// Store the id for the console.
            /// </summary>
            private string _consoleID = "-1";

		    /// <summary>
		    /// Constructor
		    /// </summary>
		    /// <param name="Message"></param>
		    public ClientMessageEventArgs(ref string Message, string ConsoleID)
		    {
			    // The message is passed by ref but only read; later changes to the caller's
			    // variable do not affect this object.
			    this._szMessage = Message;
                this._consoleID = ConsoleID;
		    }

		    /// <summary>
		    /// Create A Read Only Field For The Message
		    /// </summary>
		    public string Message
		    {
			    get { return this._szMessage; }
		    }

            /// <summary>
            /// Create A Read Only Field For The console ID
            /// </summary>
            public string ConsoleID
            {
                get { return this._consoleID; }
            }
	    }
	    #endregion
        /// <summary>
        /// Packs an examinee's progress into the positional status array and sends it as
        /// SendToStatusClient. The start time goes out as milliseconds since 1970, and the first
        /// slot is left null.
        /// </summary>
        public void UpdateClientState(String UserName, uint ExamID, DateTime startTime, int examTimeTaken, Boolean examFinished,
            List<int> randomOrder, int prevQuestion, int curQuestion, int questTimeTaken, String ansStudentXML,
            string name, string ips, string port)
        {

            ulong iStartTime = AnswerUtils.ConvertDatetimeToMillisSince1970(startTime);
            
            string[] args = { 
                                null, // this gets message gets added in SendCommand
                                string.Format("{0}",UserName),
                                string.Format("{0}",ExamID),
                                string.Format("{0}",iStartTime),
                                string.Format("{0}",examTimeTaken),
                                string.Format("{0}",examFinished),
                                SerializeHelper.getDelimitedStringFromIntList(randomOrder),
                                string.Format("{0}",prevQuestion),
                                string.Format("{0}",curQuestion),
                                string.Format("{0}",questTimeTaken),
                                ansStudentXML,
                                name,
                                ips,
                                port
                            };
            // Queued on a pool thread because SendCommand must not run on the UI thread and takes
            // the send lock.
            ThreadPool.QueueUserWorkItem(new WaitCallback(SendUpdateThreadSafe), args);            
        }

        /// <summary>
        /// Updates queued close together wait on SendCommand's lock and go out one after another.
        /// SendToStatusClient does not wait for a reply.
        /// </summary>
        private void SendUpdateThreadSafe(object threadstate)
        {
            string[] args = (string[]) threadstate;
            SendCommand("SendToStatusClient", args);
        }

	    #region Taltetra Commands To Server
	    /// <summary>
	    /// The exam taker window takes precedence; false when neither window exists.
	    /// </summary>
	    public bool Visible
	    {
		    get
		    {
                if (takerClient != null)
                    return takerClient.Visible;
                if (teacherClient != null)
                    return teacherClient.Visible;
                return false;
		    }
	    }

	    public void Hide()
	    {
            if (takerClient != null)
                takerClient.Hide();
            if (teacherClient != null)
                teacherClient.Hide();
	    }

        public void Show()
        {
            if (takerClient != null)
                takerClient.Show();
            if (teacherClient != null)
                teacherClient.Show();
        }

        public string ClientID
        {
            get { return szClientName; }
        }

	    /// <summary>
	    /// Get the Entire Mass Store
	    /// </summary>
	    /// <returns>Entire Mass Store</returns>
	    internal string GetMassStore()
	    {
            // Returns the raw reply, or null when no matching reply arrived.
            string szMassStore = SendCommand("GetMassStore");
            return szMassStore;
	    }

	    /// <summary>
	    /// Register The Quesstion at the Server end and retrieve the ID Number back
	    /// </summary>
	    /// <returns></returns>
	    internal uint AddGradeScheme()
	    {
		    // The server answers with the new id. A null or non-numeric reply fails TryParse and
		    // returns uint.MaxValue, which callers can test for.
		    uint tmp;
		    if (uint.TryParse(this.SendCommand("AddGradeScheme"), out tmp))
		    {
			    return tmp;
		    }
		    return uint.MaxValue;
	    }

	    /// <summary>
	    /// Register The Quesstion at the Server end and retrieve the ID Number back
	    /// </summary>
	    /// <returns></returns>
	    internal uint AddExam()
	    {
		    // Same id handling as AddGradeScheme: uint.MaxValue when the reply is not a number.
		    uint tmp;
		    if (uint.TryParse(this.SendCommand("AddExam"), out tmp))
		    {
			    return tmp;
		    }
		    return uint.MaxValue;
	    }

	    /// <summary>
	    /// Register The Quesstion at the Server end and retrieve the ID Number back
	    /// </summary>
	    /// <returns></returns>
	    internal uint AddQuestion()
	    {
		    // Same id handling as AddGradeScheme: uint.MaxValue when the reply is not a number.
		    uint tmp;
		    if (uint.TryParse(this.SendCommand("AddQuestion"), out tmp))
		    {
			    return tmp;
		    }
		    return uint.MaxValue;
	    }

	    
        /// <summary>
        /// called in exception if we need to cancel
        /// </summary>
        internal void CancelAddFile()
        {
            // Sent through the instant path, which bypasses SendCommand's lock and busy check, so
            // it can go out while another command is still waiting.
            instantCommandToServer("CancelFile");
        }

        /// <summary>
        /// sendFile stages the file and gets a transfer endpoint, and the AddFile message carries
        /// that information. A numeric reply becomes the item's new id; otherwise the item comes
        /// back with its id unchanged.
        /// </summary>
        internal AttachmentItem AddFile(AttachmentItem item)
	    {
		    // send the thumbnail and info across using the other port to file\
		    string[] fileinfo = sendFile(item.GetID(), item);
		    uint tmp;
		    if (uint.TryParse(this.SendCommand("AddFile", fileinfo), out tmp))
		    {
			    item.SetID(tmp);
                return item;
		    }
	        return item;
	    }

        /// <summary>
        /// Serialize an exam object to an Xml string.
        /// </summary>
        private string serializeExamObj(ITaltetraSerializer item)
        {
            // The object writes itself into the XmlTextWriter; closing the writer flushes it
            // before the buffer is read.
            StringWriter stringWriter = new StringWriter();
            XmlTextWriter xmlWriter = new XmlTextWriter(stringWriter);
            item.XmlSerialize(xmlWriter);
            xmlWriter.Close();
            return stringWriter.ToString();
        }

	    /// <summary>
	    /// This method is used to transmit the exam object in Xml format to the exam server.
	    /// </summary>
	    /// <param name="Index">index of array to insert</param>
	    internal void updateQuestion(uint curInd, Question updatedQuestion)
	    {
		    // Sent as "updateQuesion", which SendCommand treats as needing no reply; a different
		    // spelling would make the call wait for one.
		    string szSerializedObj = serializeExamObj(updatedQuestion);
            this.SendCommand("updateQuesion", string.Format("{0}",curInd), szSerializedObj);
	    }
        ///<summary>
        /// This method is used to change the current ExamDetail in Server(change by teacher in designer) 
        /// </summary>
        /// <param name="Index">Index of array to insert</param>
        /// <param name="updatedExam">an ExamDetail class containing the setting set by teacher in designer</param>
        internal void updateExam(uint curInd, ExamDetail updatedExam)
        {
            // updateExam is also sent without waiting for a reply.
            string szSerializedObj = serializeExamObj(updatedExam);
            this.SendCommand("updateExam", string.Format("{0}", curInd), szSerializedObj);
        }

	    /// <summary>
	    /// This method is used to transmit the exam object in Xml format to the exam server.
	    /// </summary>
	    /// <param name="Index">Index of array to insert</param>
	    internal void updateGrade(uint curInd, GradingScheme updatedGrade)
	    {
		    // updateGrade is also sent without waiting for a reply.
		    string szSerializedObj = serializeExamObj(updatedGrade);
            this.SendCommand("updateGrade", string.Format("{0}",curInd), szSerializedObj);
	    }

	    internal void updateFile(uint curInd, AttachmentItem attachmentItem)
	    {
            // Logs the raw data length, or null when the item holds no raw data.
            Log.LogMessage("exam.client.shell", LogLevel.Warning, "ClientShell.updateFile id={0} raw={1}", curInd, attachmentItem.rawFile != null ? "" + attachmentItem.rawFile.Length : null);
		    string[] fileinfo = sendFile(curInd, attachmentItem);
		    this.SendCommand("updateFile", fileinfo);
	    }
        /// <summary>
        /// Common functionality for read write attachment stuff.
        /// </summary>
        private string[] sendFile(uint curInd, AttachmentItem attachmentItem)
        {
            // Repeats until the GUID is non-empty; it names the staged file and is sent to
            // identify it.
            Guid guid = Guid.NewGuid();
            while (guid == Guid.Empty)
            {
                guid = Guid.NewGuid();
            }
            string szUuidOfFile = guid.ToString();

            if (!Directory.Exists(StaticValues.FileSendPath))
            {
                Directory.CreateDirectory(StaticValues.FileSendPath);
            }
            string fileStr = StaticValues.FileSendPath + szUuidOfFile;
            // The attachment's raw bytes are written under the send folder so that the transfer
            // can serve them.
            File.WriteAllBytes(fileStr, attachmentItem.rawFile);

            // The returned array lists the index, GUID, local port, address, file name, numeric
            // attachment type and "width,height", e.g. a 640 by 480 item gives "640,480".
            string[] fileinfo = SendExamDatFile(fileStr);
            //localport,IPAddr,fileName,attachtype
            return new string[] { 
                                    string.Format("{0}",curInd), 
                                        szUuidOfFile, 
                                        fileinfo[0], // localport
                                        fileinfo[1], // IPaddr
                                        attachmentItem.FileName, 
                                        string.Format("{0}",(int)attachmentItem.AttachType),
                                        string.Format("{0}{1}{2}",attachmentItem.size.Width,',',attachmentItem.size.Height)
                                };
        }

        /// <summary>
        /// Get Exam Summaries
        /// </summary>
        /// <returns></returns>
        internal List<Image> GetThumbnails(List<uint> ids)
        {
            // The id list is sent as one delimited string, and the reply is turned back into
            // images.
            return SerializeHelper.getImageList(this.SendCommand("GetThmb", SerializeHelper.getDelimitedStringFromuintList(ids)));
        }

        internal List<uint> getFileKeys()
        {
            string szKeys = this.SendCommand("GetFileKeys");
            return SerializeHelper.getuintListFromDelimitedString(szKeys);
        }

        internal Dictionary<uint,string> GetSummaryXMLOfType(AttachmentType t)
        {
            // The attachment type is sent as its integer value.
            return SerializeHelper.getDCT_uint_string(this.SendCommand("CMD_GetSummaryFilesOfType", string.Format("{0}", (int)t)));
        }

	    /// <summary>
	    /// These lookups return the raw reply text, or null when no matching reply arrived.
	    /// </summary>
	    internal string getQuestionById(uint index)
	    {
		    return this.SendCommand("GetQuest", string.Format("{0}",index));
	    }
        internal string removeQuestionById(uint index)
	    {
		    return this.SendCommand("RemQ", string.Format("{0}",index));
	    }

        internal string removeExamById(uint index)
        {
            return this.SendCommand("RemEx", string.Format("{0}", index));
        }

	    internal string removeGradeById(uint index)
	    {
            return this.SendCommand("RemGr", string.Format("{0}", index));
	    }

	    internal string removeFileById(uint id)
	    {
		    return this.SendCommand("RemoveFile", string.Format("{0}", id));
	    }

        internal string ServerContainsID(uint id)
        {
            return this.SendCommand("ServerContainsFile", string.Format("{0}", id));
        }

	    public string getExamById(uint index)
	    {
            return this.SendCommand("GetExam", string.Format("{0}", index));
	    }

	    internal string getGradeById(uint index)
	    {
		    return this.SendCommand("GetGrade", string.Format("{0}",index));
	    }

	    internal string getFileById(uint index)
	    {
		    return this.SendCommand("GetFile", string.Format("{0}",index));
	    }

	    internal void DeployExamWithID(uint index)
	    {
		    // DeployExam does not wait for a reply, so success is not reported.
		    this.SendCommand("DeployExam", string.Format("{0}", index));
	    }

	    internal Dictionary<uint, string> GetExamSummary()
	    {
		    Dictionary<uint, string> d = new Dictionary<uint, string>();

            // The reply is Base64 of UTF-8 text holding records separated by 0x1E, with fields
            // separated by © (0x00A9).
            string eSummary = this.SendCommand("GetExamSum");
            if (eSummary != null)
            {
                eSummary = Encoding.UTF8.GetString(Convert.FromBase64String(eSummary));
            
                foreach (string ex in eSummary.Split((char)0x1E))
                {
                    string[] fields = ex.Split((char)0x00A9);
                    uint key;
                    if (uint.TryParse(fields[0], out key))
                    {
                        // Everything after the key is joined back with ©, e.g. "12©Maths©Final"
                        // gives key 12 and "Maths©Final". Records whose key is not a number are
                        // skipped, and a repeated key makes Add throw.
                        string summary = string.Join("©", fields, 1, fields.Length - 1);
                        d.Add(key, summary);
                    }
                }
            }
		    return d;
	    }

	    internal Dictionary<uint, string> GetGradingSchemeSummaryList()
	    {
            Dictionary<uint, string> d = new Dictionary<uint, string>();
           
            string eSummary = this.SendCommand("GetGradingSummary");
            if (eSummary != null)
            {
                eSummary = Encoding.UTF8.GetString(Convert.FromBase64String(eSummary));

                foreach (string ex in eSummary.Split((char)0x1E))
                {
                    string[] fields = ex.Split((char)0x00A9);
                    uint key;
                    if (uint.TryParse(fields[0], out key))
                    {
                        // Only the second field is kept; any fields after it are dropped.
                        d.Add(key, fields[1]);
                    }
                }
            }
		    return d;
	    }
	    #endregion

        #region Object Member Functions
        #region Standard Object Methods

        public override bool Equals(object obj)
        {
            // Defers to the base class comparison.
            return base.Equals(obj);
        }
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
	    #endregion
        #endregion

        public string GetIPADxmlFromID(uint examID)
        {
            // Records the exam id that IPadResponse later reports against.
            _examID = examID;
            string fileinfo;
            fileinfo = fileinfo = this.SendCommand("GetDeployXML", string.Format("{0}",examID));
            if(fileinfo != null)
            {
                // A successful fetch replaces the session store, restarts the clock and returns to
                // the first question. A null reply returns null and leaves the previous session as
                // it was.
                ipadStore = ClientExamMassStore.PopulateFromXMLStr(this, fileinfo, false);
                ipadStartTime = DateTime.Now;
                prevQID = 0;
                return ConvertExamXMLtoOldFormat(ipadStore);
            }
            return null;
        }

        public bool isExamIPADCompatable(uint examID)
        {
            // False unless the reply parses as a boolean, e.g. "True" or "true".
            string isExamAvailbleStr = this.SendCommand("isExamIPADCompatible", string.Format("{0}", examID));
            bool isAvaible;
            if (isExamAvailbleStr != null && bool.TryParse(isExamAvailbleStr, out isAvaible))
            {
                return isAvaible;
            }
            return false;
        }

        private string ConvertExamXMLtoOldFormat(ClientExamMassStore store)
        {
            
            // Only the first exam in the store is converted.
            ExamDetail ex = store.getExam(store.getExamKeys()[0]);

            StringBuilder sb = new StringBuilder();

            XmlWriterSettings settings = new XmlWriterSettings();
            settings.OmitXmlDeclaration = false;

            // Create the XmlWriter object and write some content.
            XmlWriter writer = XmlWriter.Create(sb, settings);
            writer.WriteStartDocument();
            writer.WriteStartElement("Exam");
            writer.WriteElementString("ExamComplete",ex.IsExamFinished.ToString().ToLowerInvariant());
		    writer.WriteElementString("CurrentQuestionArrayNumber","-1");
            // The allowed time is divided by 60 and rounded up, e.g. 90 becomes 2.
            writer.WriteElementString("ExamDuration", ((int)Math.Ceiling((double)ex.TimeAllowed / 60)).ToString());
            writer.WriteElementString("ExamType", "EXAMTYPE_PERMARK");
		    writer.WriteStartElement("Questions");
		
		    // Only Essay and MultiChoice questions are written; others are skipped, but
		    // QuestionNumber still uses i+1, so numbers can have gaps.
		    for(int i =0; i < ex.GetNumberOfQuestions(); i++)
		    {
                Question q = ex.GetQuestionByIndexInThisExam(i);
                if (q.answerDetail is Essay || q.answerDetail is MultiChoice)
			    {
				    writer.WriteStartElement("Question");
                    if (q.answerDetail is Essay)
                    {
					    writer.WriteElementString("TheWrittenAnswer",((Essay)q.answerDetail).UserText);
					    writer.WriteElementString("QuestionType","TYPE_WRITTEN");
					    writer.WriteStartElement("PossibleAnswers");

					    Essay qa = q.answerDetail as Essay;
					    if(qa != null)
					    {
						    for(int j = 0; j < qa.CorrectAnswers.Count; j++)
						    {
							    string tmp = qa.CorrectAnswers[j];
							    writer.WriteStartElement("item");
							    writer.WriteStartElement("key");
							    // The key is written as the decimal value of 0x41+j, e.g. "65" for
							    // the first answer and "66" for the second.
							    writer.WriteElementString("char",(0x41+j).ToString());
							    writer.WriteEndElement();
							    writer.WriteStartElement("value");
							    writer.WriteStartElement("Answer");
							    writer.WriteElementString("TheAnswer",tmp);
							    writer.WriteElementString("IsCorrect","true");
							    writer.WriteElementString("Selected","false");
							    writer.WriteEndElement();
							    writer.WriteEndElement();
							    writer.WriteEndElement();
						    }
					    }
					    writer.WriteEndElement();
				    }
                    else if (q.answerDetail is MultiChoice)
				    {
                        MultiChoice qa = q.answerDetail as MultiChoice;
					    writer.WriteElementString("TheWrittenAnswer",string.Empty);
					    // A limit of one selection maps to the single-choice type; any other limit
					    // maps to the many-choice type.
					    if(qa.MaxToSelect == 1)
					    {
						    writer.WriteElementString("QuestionType","TYPE_MULTIPLECHOICE_1");
					    }
					    else
					    {
						    writer.WriteElementString("QuestionType","TYPE_MULTIPLECHOICE_MANY");
					    }
					    writer.WriteStartElement("PossibleAnswers");

					    if (qa != null)
					    {
						    for (int j = 0; j < qa.AnswerCount; j++)
						    {
							    Item tmp = qa.getAnswer(j);
							    writer.WriteStartElement("item");
							    writer.WriteStartElement("key");
							    writer.WriteElementString("char",(0x41+j).ToString());
							    writer.WriteEndElement();
							    writer.WriteStartElement("value");
							    writer.WriteStartElement("Answer");
							    writer.WriteElementString("TheAnswer",tmp.Text);
							    // The boolean is lower-cased, e.g. "true", to match the other
							    // boolean elements.
							    string tmp2 = string.Format("{0}",qa.CorrectAnswersContains(j)).ToLowerInvariant();
							    writer.WriteElementString("IsCorrect",tmp2);
							    writer.WriteElementString("Selected","false");
							    writer.WriteEndElement();
							    writer.WriteEndElement();
							    writer.WriteEndElement();
						    }
					    }
					    writer.WriteEndElement();
				    }
                    // A RichTextBox turns the plain question text into RTF for the TheQuestion
                    // element.
                    RichTextBox tbTempQDescript = new RichTextBox();
                    tbTempQDescript.Text = q.questionDetail.text;

				    writer.WriteElementString("TheQuestion",tbTempQDescript.Rtf);
				    writer.WriteElementString("QuestionNumber",(i+1).ToString());
                    writer.WriteElementString("Pass", "false");
                    writer.WriteEndElement();
			    }
		    }

		    writer.WriteEndElement();
		    // Both counts are written as -1.
		    writer.WriteElementString("NumQuestionsCorrect",(-1).ToString());
		    writer.WriteElementString("NumQuestionsPassed",(-1).ToString());
		
            writer.WriteEndElement(); 
            // Closing the writer flushes it into the StringBuilder before the text is read.
            writer.Close();
            return sb.ToString();
        }

        internal string GetWholeExamToExport(uint examID)
        {
            // The reply is split on character 2 into the store XML and an '@'-separated location
            // whose first field lists addresses and whose second field is the port.
            string[] exData = this.SendCommand("ReturnExamFile", string.Format("{0}", examID)).Split((char)0x2);
            string[] fileinfo = exData[1].Split((char)0x40);
            string[] IPADDR = fileinfo[0].Split((char)0x2C);
            int Port = int.Parse(fileinfo[1]);
            ClientExamMassStore examStore = ClientExamMassStore.PopulateFromXMLStr(this, exData[0], false);
            // The binary data is pulled into exam.dat in the send folder and then loaded into the
            // export store's file store.
            this.FilePull(Port, IPADDR, StaticValues.FileSendPath + "exam.dat");
            examStore.getFileStore().PopulateFromBinFile(StaticValues.FileSendPath + "exam.dat");

            // The export folder is deleted and recreated, so any earlier export is lost before the
            // new store and file store are saved there.
            if (Directory.Exists(StaticValues.StandAloneMassStoreDir))
            {
                Directory.Delete(StaticValues.StandAloneMassStoreDir, true);
            }
            Directory.CreateDirectory(StaticValues.StandAloneMassStoreDir);
            examStore.SaveNow(StaticValues.StandAloneMassStoreDir + StaticValues.MassStoreFileName);
            ((ClientFileStore)examStore.getFileStore()).SaveNow(StaticValues.StandAloneMassStoreDir + StaticValues.FileStoreName 
                + ExamConstVariables.taltetraExamFileStoreExt);
            return StaticValues.StandAloneMassStoreDir;
        }

        private delegate string delControlString(Control parent, string command, string filter);
        /// <summary>
        /// Re-enters on the control's thread with Invoke and waits for the dialog result. It
        /// returns null on cancel or for an unknown command, and for folder selection the filter
        /// text is used as the description.
        /// </summary>
        public static string showFileDialog(Control parent, string command, string filter)
        {
            if (parent.InvokeRequired)
            {
                return (string) parent.Invoke(new delControlString(showFileDialog),parent,command,filter);
            }
            
            switch (command)
            {
                case "User_Open":
                    OpenFileDialog od = new OpenFileDialog();
                    od.Filter = filter;
                    if (od.ShowDialog(parent) == DialogResult.OK)
                    {
                        return od.FileName;
                    }
                    break;
                case "User_Save":
                    SaveFileDialog sd = new SaveFileDialog();
                    sd.Filter = filter;
                    if (sd.ShowDialog(parent) == DialogResult.OK)
                    {
                        return sd.FileName;
                    }
                    break;
                case "User_SelectFolder":
                    FolderBrowserDialog fd = new FolderBrowserDialog();
                    fd.ShowNewFolderButton = true;
                    fd.RootFolder = Environment.SpecialFolder.MyComputer;
                    fd.Description = filter;
                    if (fd.ShowDialog(parent) == DialogResult.OK)
                    {
                        return fd.SelectedPath;
                    }
                    break;

            }
            return null;
        }

        public event EventHandler ImpersonateDialog;
       
        /// <summary>
        /// Raises ImpersonateDialog with the argument array as the sender, brings the open windows
        /// forward, then returns and clears the stored result that matches the command. For example
        /// "User_Open" returns ImpersonateResultStr, and an unknown command returns null.
        /// </summary>
        public object Impersonate(params object[] obj)
        {
            if (ImpersonateDialog != null)
            {
                ImpersonateDialog(obj, EventArgs.Empty);
            }
            if (teacherClient != null)
            {
                bringteachertofront();
            }
            if (takerClient != null)
            {
                bringstudenttofront();
            }
            if (feedbackctl != null)
            {
                bringfeedbacktofront();
            }
            object returnVal = null;
            // The first element must be the command string; the params array makes it obj[0] for
            // the callers shown here.
            switch ((string)((object[])obj)[0])
            {
                case "User_Open":
                case "User_Save":
                case "User_Run":
                case "User_SelectFolder":
                case "User_ImpDown":
                    returnVal = ImpersonateResultStr;
                    ImpersonateResultStr = null;
                    break;

                case "Imperosonate":
                case "UnImperosonate":
                    returnVal = ImpersonateContext;
                    ImpersonateContext = null;
                    break;
            }
            return returnVal;
        }

        private delegate void delEmpty();

        private void bringteachertofront()
        {
            if (teacherClient.InvokeRequired)
            {
                // Invoke runs the activation on the window's thread and waits for it to finish.
                teacherClient.Invoke(new delEmpty(bringteachertofront));
                return;
            }
            teacherClient.ParentForm.Activate();
        }

        private void bringstudenttofront()
        {
            if (takerClient.InvokeRequired)
            {
                takerClient.Invoke(new delEmpty(bringstudenttofront));
                return;
            }
            takerClient.Activate();
        }

        private void bringfeedbacktofront()
        {
            if (feedbackctl.InvokeRequired)
            {
                feedbackctl.Invoke(new delEmpty(bringfeedbacktofront));
                return;
            }
            if (feedbackctl.ParentForm != null)
            {
                feedbackctl.ParentForm.Activate();
            }
        }

        public delegate string delLanguageString(string str);
        public event delLanguageString LanguagePhrase;
        /// <summary>
        /// Without a LanguagePhrase handler, the text comes back untranslated.
        /// </summary>
        internal string GetPhrase(string p)
        {
            if (this.LanguagePhrase != null)
            {
                return this.LanguagePhrase(p);
            }
            else
            {
                return p;	
            }
	    }

        internal static Object imperosonateIfneeded()
        {
            if (staticClientShell != null)
            {
                // Returns whatever context the ImpersonateDialog handlers stored, or null when no
                // shell exists.
                return staticClientShell.Impersonate(new object[] { "Imperosonate" });
            }
            return null;
        }

        internal static void unimperosonateIfneeded(object impersonateContext)
        {
            if (impersonateContext != null && staticClientShell != null)
            {
                // Does nothing when no context was obtained or when the shell has been disposed.
                staticClientShell.Impersonate(new object[] { "UnImperosonate", impersonateContext });
            }
        }
    }
}
