/*
 * Keeps a cache of exams, questions and grading schemes keyed by uint ID, and works in one of two
 * modes. With a ClientShell, every add, update, remove and cache miss is sent to the shell, and
 * the local maps only mirror the shell's answers. Without a shell, and while no user display name
 * is set, IDs come from the local maps, and SaveAllResources writes the whole store to an XML file
 * when the store is standalone. uint.MaxValue means "no ID" throughout. A static instance, built
 * from the shell's XML under lockObj, is shared by callers of getClientExamMassStore.
 */
using ClientExam;
using ExamDll;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using examdata;
using stores;
using utils;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using Question = examdata.client.examProperties.Question;
namespace clientstores
{
    /// <summary>
    /// Implements IXmlSerializable by hand: WriteXml wraps each item in a list element carrying its
    /// ID, and ReadXml rebuilds items from the element names it meets.
    /// </summary>
    [XmlRoot(ElementName = "ExamMassStore")]
    public class ClientExamMassStore : IExamMassStore, IXmlSerializable
    {
        /// <summary>
        /// Guards the check-and-reload of the shared static instance in getClientExamMassStore.
        /// </summary>
        public static object lockObj = new object();
        /// <summary>
        /// When non-null, the store runs in shell mode, and every change or cache miss goes through
        /// this shell.
        /// </summary>
        private ClientShell _ClientShell;

        /// <summary>
        /// Only when true does SaveAllResources write to disk; stores built with false keep all
        /// changes in memory.
        /// </summary>
        private bool _StandAlone;

        /// <summary>
        /// Shared instance handed out by getClientExamMassStore; refreshExam and SaveNow's recovery
        /// path also replace it.
        /// </summary>
        private static ClientExamMassStore massStore;

        /// <summary>
        /// Created on first use by getFileStore; CopyWholeExam and ImportNewExam call getFileStore
        /// first so this field is set before they use it.
        /// </summary>
        internal ClientFileStore filestore = null;

        /// <summary>
        /// Each map is keyed by the item's uint ID and acts as a cache in shell mode and as the
        /// only copy in local mode.
        /// </summary>
        private ClientStore<ExamDetail> exams = new ClientStore<ExamDetail>();
        private ClientStore<Question> questions = new ClientStore<Question>();
        private ClientStore<GradingScheme> grades = new ClientStore<GradingScheme>();

        /// <summary>
        /// Default save location for standalone stores, used by SaveAllResources and by the reloads
        /// in refreshQuestion and refreshExam.
        /// </summary>
        private string _storePath = StaticValues.StandAloneMassStoreDir + StaticValues.MassStoreFileName;

        /// <summary>
        /// While this is null and there is no shell, the local add, update and remove paths run;
        /// once set, they return null or do nothing.
        /// </summary>
        private string _UserName = null;

        public ClientShell ClientShell
        {
            get { return _ClientShell; }

        }


        /// <summary>
        /// Returns the shared store, rebuilding it from the shell's XML when a fresh copy is asked
        /// for or none exists yet. If the shell returns null, the previous instance is kept, which
        /// can itself still be null.
        /// </summary>
        public static ClientExamMassStore getClientExamMassStore(ClientShell p_ClientShell, bool getFreshCopy)
        {
            lock (lockObj)
            {
                // The check runs inside the lock, so two concurrent first calls produce one fetch
                // and one parse rather than two.
                if (getFreshCopy || massStore == null)
                {
                    string serverStr = p_ClientShell.GetMassStore();

                    if (serverStr != null)
                    {
                        // Built with StandAlone false, so a store obtained this way never writes
                        // to disk itself.
                        massStore = PopulateFromXMLStr(p_ClientShell, serverStr, false);
                    }

                }
            }

            return massStore;

        }

        /// <summary>
        /// Drops the shared instance, so the next getClientExamMassStore call fetches again even
        /// when getFreshCopy is false.
        /// </summary>
        public static void ClearMassStore()
        {

            massStore = null;

        }

        /// <summary>
        /// Creates a store with no shell, which therefore uses the local ID and save paths.
        /// </summary>
        internal static ClientExamMassStore newClientExamMassStore(bool StandAlone)
        {
            return new ClientExamMassStore(null, StandAlone);
        }


        /// <summary>
        /// Only reachable from the factory methods in this class; the parameterless constructor
        /// used by XML serialization leaves the shell null and StandAlone false.
        /// </summary>
        private ClientExamMassStore(ClientShell p_clientshell, bool StandAlone)
        {
            _ClientShell = p_clientshell;
            _StandAlone = StandAlone;
        }

        //used for XML serialize only
        private ClientExamMassStore()
        {
        }

        internal ClientShell getClientShell()
        {
            return _ClientShell;
        }


        /// <summary>
        /// The setter ignores null, so once a name is set it cannot be cleared, and the local add,
        /// update and remove paths stay switched off for this instance.
        /// </summary>
        public string UserDisplayName
        {
            get { return _UserName; }
            set { if (value != null) _UserName = value; }
        }

        /// <summary>
        /// Creates the file store on first call from the current shell and StandAlone flag, then
        /// returns the same instance after that.
        /// </summary>
        public override IFileStore getFileStore()
        {
            if (filestore == null)
            {
                lock (ClientFileStore.lockObj)
                {
                    filestore = new ClientFileStore(_ClientShell, _StandAlone);
                }
            }
            return filestore;
        }

        /// <summary>
        /// Maps an answer's runtime type to its display label, and returns an empty string for any
        /// type not listed.
        /// </summary>
        public static string getUIStringForType(AnswerDetail ans)
        {
            if (ans is examdata.client.examProperties.answers.Attachment) return "Attach";
            if (ans is examdata.client.examProperties.answers.ColourPic) return "Paint Picture";
            if (ans is examdata.client.examProperties.answers.DragDrop) return "Drag Drop";
            if (ans is examdata.client.examProperties.answers.DropDown) return "Drop Down";
            if (ans is examdata.client.examProperties.answers.Essay) return "Essay";
            if (ans is examdata.client.examProperties.answers.HotSpot) return "Hot Spot";
            if (ans is examdata.client.examProperties.answers.Match) return "Match";
            if (ans is examdata.client.examProperties.answers.MultiChoice) return "Multiple Choice";
            if (ans is examdata.client.examProperties.answers.OrderRank) return "Order / Rank";
            return "";
        }

        /// <summary>
        /// In shell mode the shell allocates the ID and nothing is saved locally. In local mode the
        /// next free ID from the grade map is used and the whole store is saved. With no shell and
        /// a user name set, it returns null.
        /// </summary>
        public override GradingScheme AddGradeScheme()
        {
            if (_ClientShell != null)
            {
                // The shell's result is converted to uint without a uint.MaxValue check, unlike
                // the AddExam and AddQuestion paths.
                uint resultInd = Convert.ToUInt32(_ClientShell.AddGradeScheme());

                GradingScheme exam = new GradingScheme(resultInd, this);
                grades.updateItem(resultInd, exam);
                Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "Grade Added {0}:{1} - SavingResources", exam.GetID(), exam.Name);
                return exam;
            }
            else if (_UserName == null)
            {
                uint curInd = grades.getNextID();
                GradingScheme exam = new GradingScheme(curInd, this);
                grades.updateItem(curInd, exam);
                SaveAllResources();
                return exam;
            }

            return null;
        }


        /// <summary>
        /// Allocates an exam ID, creates an empty exam under it and caches it. In shell mode it
        /// returns null when the shell answers uint.MaxValue, and the teacher user and computer
        /// names are copied from the shell.
        /// </summary>
        public override examdata.client.examProperties.ExamDetail AddExam()
        {
            if (_ClientShell != null)
            {
                uint resultInd = _ClientShell.AddExam();

                if (resultInd == uint.MaxValue)
                {
                    Log.LogMessage("exam.client.massstore", LogLevel.SEVERE, "ERROR AddExam called with curInd=nullID");
                    return null;
                }

                ExamDetail exam = new ExamDetail(resultInd, this);
                exam.TeacherUserName = _ClientShell.strUserName;
                exam.TeacherComputer = _ClientShell.strComputerName;
                exams.updateItem(resultInd, exam);
                Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "Exam Added {0}:{1} - SavingResources", exam.GetID(), exam.Name);
                return exam;
            }
            else if (_UserName == null)
            {
                // Local mode takes the next free ID from the exam map and saves immediately, so
                // the new empty exam is on disk before the caller edits it.
                uint curInd = exams.getNextID();
                ExamDetail exam = new ExamDetail(curInd, this);
                exams.updateItem(curInd, exam);
                SaveAllResources();
                return exam;
            }

            return null;

        }

        /// <summary>
        /// Like AddExam, but a uint.MaxValue ID from the shell throws InvalidQuestionException
        /// instead of returning null.
        /// </summary>
        public override examdata.client.examProperties.Question AddQuestion()
        {
            if (_ClientShell != null)
            {
                uint resultInd = _ClientShell.AddQuestion();

                if (resultInd == uint.MaxValue)
                {
                    Log.LogMessage("exam.client.massstore", LogLevel.SEVERE, "ERROR updateQuestion called with curInd=nullID");
                    throw new InvalidQuestionException("add exam returned null id this is wrong", null);
                }

                Question exam = new Question(resultInd, this);
                questions.updateItem(resultInd, exam);
                Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "importQuestion Added {0}:{1} - SavingResources", exam.GetID(), exam.Name);
                return exam;
            }
            else if (_UserName == null)
            {
                // No save happens on this local path; ImportNewExam follows every AddQuestion with
                // updateQuestion, and that call saves.
                uint curInd = questions.getNextID();
                Question exam = new Question(curInd, this);
                questions.updateItem(curInd, exam);
                return exam;
            }

            return null;
        }

        /// <summary>
        /// The cache is updated before the shell is called, so if the shell call throws, the local
        /// copy already holds the new version.
        /// </summary>
        public override void updateQuestion(uint curInd, Question updatedQuestion)
        {

            // uint.MaxValue marks an unassigned question, for example one never added through
            // AddQuestion, and storing it would put an entry under the "no ID" key.
            if (curInd == uint.MaxValue)
            {
                Log.LogMessage("exam.client.massstore", LogLevel.SEVERE, "ERROR updateQuestion called with curInd=nullID");
                throw new InvalidQuestionException("updating a nullID question is invalid", null);
            }

            questions.updateItem(curInd, updatedQuestion);
            Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "importQuestion updated {0}:{1} - SavingResources", updatedQuestion.GetID(), updatedQuestion.Name);

            if (_ClientShell != null)
            {
                _ClientShell.updateQuestion(curInd, updatedQuestion);
            }
            else if (_UserName == null)
            {
                SaveAllResources();
            }

        }

        /// <summary>
        /// Same order as updateQuestion: reject the "no ID" value, update the cache, then send to
        /// the shell or save locally.
        /// </summary>
        public override void updateExam(uint curInd, ExamDetail updatedExam)
        {
            if (curInd == uint.MaxValue)
            {
                Log.LogMessage("exam.client.massstore", LogLevel.SEVERE, "ERROR updateExam called with curInd=nullID");
                throw new InvalidExamException("updating a nullID question is invalid", null);
            }


            exams.updateItem(curInd, updatedExam);
            Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "importExam updated {0}:{1} - SavingResources", updatedExam.GetID(), updatedExam.Name);

            if (_ClientShell != null)
            {
                _ClientShell.updateExam(curInd, updatedExam);
            }
            else if (_UserName == null)
            {
                SaveAllResources();
            }
        }

        /// <summary>
        /// Unlike the exam and question updates, this does not check for uint.MaxValue before
        /// writing the grade map.
        /// </summary>
        public override void updateGrade(uint curInd, GradingScheme updatedGrade)
        {
            grades.updateItem(curInd, updatedGrade);
            Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "importGrade updated {0}:{1} - SavingResources", updatedGrade.GetID(), updatedGrade.Name);

            if (_ClientShell != null)
            {
                _ClientShell.updateGrade(curInd, updatedGrade);
            }
            else if (_UserName == null)
            {
                SaveAllResources();
            }
        }

        /// <summary>
        /// Reads through the cache. On a miss in shell mode it asks the shell for the question's
        /// XML, parses it into a Question and caches it. It returns null when the shell has
        /// nothing, and for uint.MaxValue.
        /// </summary>
        public override examdata.client.examProperties.Question getQuestion(uint index)
        {

            Question exam = questions.getByID(index);
            if (exam == null && index != uint.MaxValue && _ClientShell != null)
            {
                string examXml = _ClientShell.getQuestionById(index);
                if (!string.IsNullOrEmpty(examXml))
                {
                    XmlTextReader xmlExamReader = new XmlTextReader(new StringReader(examXml));
                    // Clearing the resolver stops the reader from fetching external DTDs or
                    // entities named in the returned XML.
                    xmlExamReader.XmlResolver = null;
                    exam = new Question(this, xmlExamReader);
                    questions.updateItem(index, exam);
                }
            }

            return exam;
        }

        /// <summary>
        /// In shell mode the question leaves the cache only when the shell's string reply parses as
        /// "true"; any other reply leaves both copies in place. In local mode it is removed and the
        /// store saved.
        /// </summary>
        public void removeQuestion(uint ID)
        {
            if (ID != uint.MaxValue)
            {
                if (_ClientShell != null)
                {
                    bool success = false;
                    if (bool.TryParse(_ClientShell.removeQuestionById(ID), out success) && success)
                    {
                        questions.removeItem(ID);
                    }
                }
                else if (_UserName == null)
                {
                    questions.removeItem(ID);
                    SaveAllResources();
                }
            }
        }

        /// <summary>
        /// Removes the exam's questions before the exam itself, so that no questions are left
        /// without an exam.
        /// </summary>
        public void removeExam(uint ID)
        {
            if (ID != uint.MaxValue)
            {
                if (_ClientShell != null)
                {
                    bool success = false;
                    ExamDetail ed = getExam(ID);
                    if (ed != null)
                    {
                        for (int i = 0; i < ed.GetNumberOfQuestions(); i++)
                        {
                            Question q = ed.GetQuestion(i);
                            if (q != null)
                            {
                                uint qID = q.GetID();
                                if (bool.TryParse(_ClientShell.removeQuestionById(qID), out success) && success)
                                {
                                    questions.removeItem(qID);
                                }
                                else
                                {
                                    // Returning here keeps the exam, but any questions of this
                                    // exam removed earlier in the loop stay removed on both sides.
                                    Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "Cannot delete question {0}, So NOT deleting exam {1}", qID, ID);
                                    return;
                                }
                            }
                        }

                    }
                    // Reached even when getExam returned null, so the shell is still asked to
                    // remove an exam that could not be fetched.
                    if (bool.TryParse(_ClientShell.removeExamById(ID), out success) && success)
                    {
                        exams.removeItem(ID);
                    }
                }
                else if (_UserName == null)
                {
                    // Local mode saves only when the exam was found; an unknown ID changes nothing
                    // and writes nothing.
                    ExamDetail ed = getExam(ID);
                    if (ed != null)
                    {
                        for (int i = 0; i < ed.GetNumberOfQuestions(); i++)
                        {
                            Question q = ed.GetQuestion(i);
                            if (q != null)
                            {
                                questions.removeItem(q.GetID());
                            }
                        }
                        exams.removeItem(ID);
                        SaveAllResources();
                    }
                }
            }
        }

        /// <summary>
        /// Only acts in shell mode. With no shell, the grade is left in place and nothing is saved.
        /// </summary>
        public void removeGrade(uint ID)
        {
            if (ID != uint.MaxValue)
            {
                if (_ClientShell != null)
                {
                    bool success = false;
                    // The cached grade is dropped whenever the shell's reply parses as a boolean,
                    // whether it parses as true or false.
                    if (bool.TryParse(_ClientShell.removeGradeById(ID), out success))
                    {
                        grades.removeItem(ID);
                    }
                }
            }
        }

        /// <summary>
        /// Same read-through as getQuestion, except that an empty XML string from the shell is
        /// still passed to the ExamDetail parser; only null skips it.
        /// </summary>
        public override ExamDetail getExam(uint index)
        {

            ExamDetail exam = exams.getByID(index);
            if (exam == null && index != uint.MaxValue && _ClientShell != null)
            {
                string examXml = _ClientShell.getExamById(index);
                if (examXml != null)
                {
                    XmlTextReader xmlExamReader = new XmlTextReader(new StringReader(examXml));
                    xmlExamReader.XmlResolver = null;
                    exam = new ExamDetail(this, xmlExamReader);
                    exams.updateItem(index, exam);
                }
            }

            return exam;
        }

        /// <summary>
        /// Read-through for grading schemes, with the same null-only check on the shell's XML as
        /// getExam.
        /// </summary>
        public override GradingScheme getGradeScheme(uint index)
        {
            GradingScheme grade = grades.getByID(index);
            if (grade == null && index != uint.MaxValue && _ClientShell != null)
            {
                string gradeXml = _ClientShell.getGradeById(index);
                if (gradeXml != null)
                {
                    XmlTextReader xmlGradeReader = new XmlTextReader(new StringReader(gradeXml));
                    xmlGradeReader.XmlResolver = null;
                    grade = new GradingScheme(this, xmlGradeReader);
                    grades.updateItem(index, grade);
                }
            }

            return grade;
        }

        /// <summary>
        /// Returns the IDs currently in the local map; in shell mode that is only what has been
        /// cached so far.
        /// </summary>
        internal uint[] getExamKeys()
        {
            return exams.GetKeys();

        }

        internal uint[] getQuestionKeys()
        {
            return questions.GetKeys();
        }

        internal uint[] getGradeKeys()
        {
            return grades.GetKeys();
        }

        /// <summary>
        /// Setting the path also points the file store at the same directory. For example,
        /// "dir/store.xml" makes the file store path "dir" followed by the platform separator. The
        /// file store is created first if needed.
        /// </summary>
        internal String StorePath
        {
            set
            {
                _storePath = value;
                ClientFileStore f = (ClientFileStore)getFileStore();
                f.StorePath = Path.GetDirectoryName(value) + Path.DirectorySeparatorChar;
            }
            get
            {
                return _storePath;
            }
        }

        /// <summary>
        /// Does nothing unless the store was built as standalone, so shell-backed stores and
        /// converted stores never write here.
        /// </summary>
        public void SaveAllResources()
        {
            if (_StandAlone)
            {
                SaveNow(_storePath);
            }
        }

        /// <summary>
        /// Writes the whole store to savePath as XML, keeping a backup of any existing file. The
        /// new file is read back and parsed to prove it loads, and on any failure the backup is
        /// restored.
        /// </summary>
        internal void SaveNow(string savePath)
        {
            bool fileExists = false;
            if (File.Exists(savePath))
            {
                fileExists = true;
            }
            string fileCopy = null;

            if (fileExists)
            {
                // Adds "Copy" before the last dot, so "store.xml" becomes "storeCopy.xml". The
                // path must contain a dot, or the negative index makes Substring throw before
                // anything is written.
                fileCopy = savePath.Substring(0, savePath.LastIndexOf(".")) + "Copy" + savePath.Substring(savePath.LastIndexOf("."));
                File.Copy(savePath, fileCopy, true); //Overwrite previous $$TEMP MassStore file.
                Log.LogMessage("exam.client.massstore", LogLevel.INFO, "Save Resources- backup old saves mass={0}", fileCopy);
            }

            try
            {
                XMLSerialize.FileSerialize(savePath, this, typeof(ClientExamMassStore), false, false);
                Log.LogMessage("exam.client.massstore", LogLevel.INFO, "save as standalone mass={0}", savePath);

                // The parsed result is thrown away; the read-back only checks that the file just
                // written can be loaded again.
                string massStr = File.ReadAllText(savePath);
                PopulateFromXMLStr(null, massStr, false);
                Log.LogMessage("exam.client.massstore", LogLevel.INFO, "standalone mass reloaded and IS valid");

            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.client.massstore", LogLevel.INFO, "Exception saving mass store ex={0}", ex.ToString());
                if (fileExists)
                {
                    try
                    {
                        // After a successful restore the backup is deleted. On a normal save the
                        // backup stays on disk until the next save overwrites it.
                        File.Copy(fileCopy, savePath, true);
                        Log.LogMessage("exam.client.massstore", LogLevel.INFO, "backup massstore has been restored");
                        File.Delete(fileCopy);
                    }
                    catch (Exception e)
                    {
                        Log.LogMessage("exam.client.massstore", LogLevel.INFO, "exception restoring backup massstore ex={0}", e.ToString());
                        // Unrecoverable: the file on disk may be the failed write, so the user is
                        // told and the application exits.
                        MessageBoxEx.Show(ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName, ClientShell.getLanguagePhrase("Invalid Exam Store"));
                        Application.Exit();
                    }
                }

                //restore from backup
                string massStr = File.ReadAllText(savePath);
                try
                {
                    // Replaces the shared static instance with the restored contents, not this
                    // instance; callers holding this object keep their in-memory state.
                    massStore = PopulateFromXMLStr(null, massStr, true);
                }
                catch (Exception e2)
                {
                    Log.LogMessage("exam.client.massstore", LogLevel.INFO, "exception loading restored backup massstore ex={0}", e2.ToString());
                    MessageBoxEx.Show(ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName, ClientShell.getLanguagePhrase("Invalid Exam Store"));
                    Application.Exit();
                }
            }
        }

        /// <summary>
        /// Returns null as IXmlSerializable allows; the element layout is decided entirely by
        /// ReadXml and WriteXml.
        /// </summary>
        public XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Puts an already built exam, its grading scheme, its questions and their attachments into
        /// this store's maps and file store under their existing IDs. Nothing is sent to a shell
        /// and nothing is saved.
        /// </summary>
        internal void CopyWholeExam(ExamDetail exam)
        {
            if (filestore == null)
            {
                getFileStore();
            }
            exams.updateItem(exam.GetID(), exam);
            // The grading scheme is copied only when the exam names one; uint.MaxValue means none.
            if (exam.gradingToApplyID != uint.MaxValue)
            {
                grades.updateItem(exam.gradingToApplyID, exam.getGradingToApply());
            }
            for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
            {
                Question question = exam.GetQuestionByIndexInThisExam(i);
                questions.updateItem(question.GetID(), question);
                QuestionDetail qd = question.questionDetail;
                for (int j = 0; j < qd.getNumOfAttachments(); j++)
                {
                    filestore.updateFile(qd.getAttachmentID(j), qd.getAttachment(j));
                }
                // Attachments held by the question text go in through updateFile above, while the
                // answer part writes its own attachments through this call.
                question.answerDetail.saveAttachmentToStore(filestore);
            }
        }

        /// <summary>
        /// Set when ReadXml skips at least one invalid question, and reset at the start of every
        /// ReadXml.
        /// </summary>
        private bool _errorWhileLoading = false;
        public bool errorWhileLoading { get { return _errorWhileLoading; } }

        /// <summary>
        /// Walks every node of the reader and builds an item from the subtree of each element named
        /// Exam, Question or GradingScheme. Other names, including the list wrappers that WriteXml
        /// writes, fall through the switch. Items are added to the maps without clearing them
        /// first, so same IDs overwrite and other entries remain.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            _errorWhileLoading = false;
            while (reader.Read())
            {

                String nodeName = reader.Name;
                switch (nodeName)
                {
                    case "Exam":
                        ExamDetail exam = new ExamDetail(this, reader.ReadSubtree());
                        exams.updateItem(exam.GetID(), exam);
                        Log.LogMessage("Exam.client.massstore", LogLevel.INFO, "importExam load id={0}", exam.GetID());
                        break;
                    case "Question":
                        // A question marked invalid after parsing is left out of the map, and the
                        // load carries on with the next node.
                        Question q = new Question(this, reader.ReadSubtree());
                        if (q.invalid)
                        {
                            Log.LogMessage("exam.client.massstore", LogLevel.INFO, "invalid question while loading");
                            _errorWhileLoading = true;
                            continue;
                        }
                        questions.updateItem(q.GetID(), q);
                        Log.LogMessage("Exam.client.massstore", LogLevel.INFO, "importQuestion load id={0}", q.GetID());
                        break;
                    case "GradingScheme":
                        GradingScheme grade = new GradingScheme(this, reader.ReadSubtree());
                        grades.updateItem(grade.GetID(), grade);
                        Log.LogMessage("Exam.client.massstore", LogLevel.INFO, "importGrade load id={0}", grade.GetID());
                        break;
                }
            }
        }

        /// <summary>
        /// Writes exams, then questions, then grading schemes. Each item sits in an ExamsList,
        /// QuestionList or GradeList element whose ID attribute is the map key, around the item's
        /// own serialization.
        /// </summary>
        public void WriteXml(XmlWriter writer)
        {

            foreach (uint ind in exams.GetKeys())
            {
                ExamDetail exam = exams.getByID(ind);
                if (exam != null)
                {
                    writer.WriteStartElement("ExamsList");
                    // A uint's ToString is never null or empty, so the ID attribute is always
                    // written.
                    string temp = ind.ToString() ?? "";
                    if (!string.IsNullOrEmpty(temp))
                    {
                        writer.WriteAttributeString("ID", temp);
                    }
                    if (exam != null)
                    {
                        exam.XmlSerialize(writer);
                    }
                    writer.WriteEndElement();
                }
            }

            foreach (uint ind in questions.GetKeys())
            {
                Question question = questions.getByID(ind);
                if (question != null)
                {
                    writer.WriteStartElement("QuestionList");
                    string temp = ind.ToString() ?? "";
                    if (!string.IsNullOrEmpty(temp))
                    {
                        writer.WriteAttributeString("ID", temp);
                    }
                    if (question != null)
                    {
                        question.XmlSerialize(writer);
                    }
                    writer.WriteEndElement();

                }
            }
            foreach (uint ind in grades.GetKeys())
            {
                GradingScheme grade = grades.getByID(ind);
                if (grade != null)
                {
                    writer.WriteStartElement("GradeList");
                    string temp = ind.ToString() ?? "";
                    if (!string.IsNullOrEmpty(temp))
                    {
                        writer.WriteAttributeString("ID", temp);
                    }
                    if (grade != null)
                    {
                        grade.XmlSerialize(writer);
                    }
                    writer.WriteEndElement();

                }
            }
        }

        /// <summary>
        /// Deletes an attachment from the file store only in shell mode, only when the shell's
        /// reply parses as "false" for this ID, and only when no cached exam's question still
        /// refers to it. It returns true only when the file was removed.
        /// </summary>
        internal bool removeFile(uint id)
        {
            if (id != uint.MaxValue && _ClientShell != null)
            {
                bool result = true;
                if (bool.TryParse(_ClientShell.ServerContainsID(id), out result) && result == false)
                {
                    uint[] exKeys = exams.GetKeys();
                    foreach (uint elem in exKeys)
                    {
                        ExamDetail ed = exams.getByID(elem);
                        // Only exams already in the local cache are checked, so a reference from
                        // an exam that was never fetched does not block the removal.
                        for (int i = 0; i < ed.GetNumberOfQuestions(); i++)
                        {
                            if (ed.GetQuestionByIndexInThisExam(i).containsAttachmentID(id))
                            {
                                return false;
                            }
                        }
                    }
                    getFileStore().removeFile(id);
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Copies an exam from elsewhere into this store under fresh IDs. Each question gets a new
        /// ID from AddQuestion and is written over the placeholder, then the exam gets an ID from
        /// AddExam and is written over that placeholder. Both are then reloaded so the cache
        /// matches the shell or the saved file. It returns the new exam ID.
        /// </summary>
        public uint ImportNewExam(ExamDetail importExam, bool isOldExam)
        {
            uint resultInd;

            for (int i = 0; i < importExam.GetNumberOfQuestions(); i++)
            {
                uint qId = AddQuestion().GetID();
                Question q = importExam.GetQuestionByIndexInThisExam(i);
                q.SetID(qId);
                //Update question references to the new question indecies
                importExam.questionsStoreIndexIds[i] = qId;
                // When isOldExam is true, attachments keep their IDs and nothing is added to the
                // file store.
                if (!isOldExam)
                {
                    if (filestore == null)
                    {
                        getFileStore();
                    }
                    QuestionDetail qd = q.questionDetail;
                    // Built fresh for each question, so an attachment listed twice in one question
                    // is stored once and both slots get the same new ID. The same attachment in
                    // two different questions is stored twice.
                    Dictionary<uint, uint> attachmentMap = new Dictionary<uint, uint>();
                    for (int j = 0; j < qd.getNumOfAttachments(); j++)
                    {
                        AttachmentItem ai = qd.getAttachment(j);
                        if (attachmentMap.ContainsKey(ai.GetID()))
                        {
                            qd.setAttachment(j, attachmentMap[ai.GetID()]);
                        }
                        else
                        {
                            uint oldID = ai.GetID();
                            AttachmentItem newAi = filestore.addFile(ai);
                            attachmentMap.Add(oldID, newAi.GetID());
                            qd.setAttachment(j, newAi.GetID());
                        }
                    }
                    q.answerDetail.AddAttachmentToStoreAsNew(filestore);
                }
                // Overwrites the empty question that AddQuestion stored under qId; in local mode
                // this is also the save for that question.
                updateQuestion(qId, q);
            }
            resultInd = AddExam().GetID();
            importExam.SetID(resultInd);
            // Points the exam at this store, so later lookups of its questions and grading go
            // through this instance.
            importExam.setMassStore(this);

            if (_ClientShell != null)
            {
                importExam.TeacherUserName = _ClientShell.strUserName;
                importExam.TeacherComputer = _ClientShell.strComputerName;
            }
            updateExam(resultInd, importExam);
            // In shell mode this evicts and re-fetches the exam. In local standalone mode it
            // replaces the shared static store from the saved file.
            refreshExam(importExam.GetID());

            foreach (uint qId in importExam.questionsStoreIndexIds)
            {
                refreshQuestion(qId);
            }
            return resultInd;
        }

        /// <summary>
        /// Builds a new store from an XML string with the given shell and standalone flag. The
        /// result keeps the default store path and is not set as the shared instance.
        /// </summary>
        public static ClientExamMassStore PopulateFromXMLStr(ClientShell clientshell, string serverStr, bool StandAlone)
        {

            XmlTextReader xmlReader = new XmlTextReader(new StringReader(serverStr));
            xmlReader.XmlResolver = null;
            ClientExamMassStore exMas = new ClientExamMassStore(clientshell, StandAlone);
            exMas.ReadXml(xmlReader);
            return exMas;
        }

        /// <summary>
        /// Converts an exam in the older ExamDll format into a new store with no shell and
        /// StandAlone false, so the AddExam and AddQuestion calls below keep everything in memory.
        /// The caller must save or copy the result to keep it.
        /// </summary>
        public static ClientExamMassStore ConvertOldExamFormatToNew(string xmlStr, String examName)
        {

            Exam exam = new Exam();
            exam.LoadSerialize(xmlStr);

            ClientExamMassStore exams = new ClientExamMassStore(null, false);
            ExamDetail ed = exams.AddExam();
            if (exam.ExamComplete)
            {
                ed.finishExam();
            }
            // Multiplies the old duration by 60; an ExamDuration of 45 gives a TimeAllowed of
            // 2700.
            ed.TimeAllowed = exam.ExamDuration * 60;
            int i = 0;
            foreach (ExamDll.Question q in exam.Questions)
            {
                examdata.client.examProperties.Question newQ = exams.AddQuestion();
                // The post-increment keeps the old question order: the first question goes in at
                // position 0, the next at 1, and so on.
                ed.AddQuestion(newQ, i++);

                List<uint> attachmentList = new List<uint>();
                string questionString = "";
                bool bAsString = true;
                // RTF text is turned into plain text, and its embedded bitmaps become image
                // attachments. If any step throws, the raw question string is used instead.
                if (q.TheQuestion.StartsWith("{\\rtf"))
                {
                    try
                    {
                        RichTextBox rtb = new RichTextBox();
                        rtb.Rtf = q.TheQuestion;
                        questionString = rtb.Text;

                        // The exam name without its extension and the question number are passed
                        // to the ripper for the files it extracts.
                        List<RtfBitmapRipper.RawBitmapData> bitmapArray = RtfBitmapRipper.RipBitmapsFromRtf(q.TheQuestion, Path.GetFileNameWithoutExtension(examName), q.QuestionNumber);
                        foreach (RtfBitmapRipper.RawBitmapData rbmp in bitmapArray)
                        {
                            examdata.client.examProperties.AttachmentItem ai = new examdata.client.examProperties.AttachmentItem();
                            ai.readInFile(rbmp.filepath + rbmp.filename);
                            ai.FileName = rbmp.filename;
                            ai.size = new Size(rbmp.imgWidth, rbmp.imgHeight);
                            ai.AttachType = examdata.client.examProperties.AttachmentType.IMAGE;
                            attachmentList.Add(exams.getFileStore().addFile(ai).GetID());
                        }
                        bAsString = false;
                    }
                    catch (Exception)
                    {
                        // Attachments added before the failure stay in the file store and in
                        // attachmentList, so the question can keep images even though its text
                        // falls back to the raw RTF.
                        bAsString = true;
                    }

                }
                if (bAsString)
                {
                    questionString = q.TheQuestion;
                }
                newQ.questionDetail = new QuestionDetail(exams, questionString, attachmentList);

                EQuestionType qType = q.QuestionType;
                switch (qType)
                {
                    // Written answers become an Essay seeded with the student's text, and every
                    // answer marked correct is added as an accepted answer.
                    case EQuestionType.TYPE_WRITTEN:
                        Essay essay = new Essay(null);
                        newQ.answerDetail = essay;
                        essay.UserText = q.TheWrittenAnswer;
                        foreach (Answer ans in q.PossibleAnswers.Values)
                        {
                            if (ans.IsCorrect)
                            {
                                essay.addCorrectAnswer(ans.TheAnswer);
                            }
                        }
                        break;
                    case EQuestionType.TYPE_MULTIPLECHOICE_MANY:
                    case EQuestionType.TYPE_MULTIPLECHOICE_1:
                        MultiChoice multiChoice = new MultiChoice(null);
                        newQ.answerDetail = multiChoice;
                        int count = 0;
                        foreach (Answer ans in q.PossibleAnswers.Values)
                        {
                            multiChoice.addAnswer(new Item(null, ans.TheAnswer), count, ans.IsCorrect);
                            count++;
                        }
                        // MaxToSelect is 1 for single-answer questions and 0 for the many-answer
                        // type. Other old question types get no answer detail here.
                        if (qType == EQuestionType.TYPE_MULTIPLECHOICE_1)
                        {
                            multiChoice.MaxToSelect = 1;
                        }
                        else
                        {
                            multiChoice.MaxToSelect = 0;
                        }

                        break;


                }
            }
            return exams;
        }

        /// <summary>
        /// Loads the file store's contents from the given file through the file store.
        /// </summary>
        public void PopulateFromBinFile(String filename)
        {
            ((ClientFileStore)getFileStore()).PopulateFromBinFile(filename);
        }

        /// <summary>
        /// In shell mode the shell supplies the ID-to-name list; otherwise it is built from the
        /// local grade map, keyed by each scheme's own ID.
        /// </summary>
        public override Dictionary<uint, string> GetGradingSchemeSummaryList()
        {
            if (_ClientShell != null)
            {
                return _ClientShell.GetGradingSchemeSummaryList();
            }
            Dictionary<uint, string> gradingList = new Dictionary<uint, string>();
            uint[] keys = grades.GetKeys();
            for (int i = 0; i < keys.Length; i++)
            {
                GradingScheme gs = grades.getByID(keys[i]);
                gradingList.Add(gs.GetID(), gs.Name);
            }
            return gradingList;
        }

        /// <summary>
        /// In shell mode this evicts the question and re-fetches it from the shell. In local mode
        /// it clears all three maps, reloads this instance from the file at _storePath and reloads
        /// the file store too. A failed parse shows a message and exits the application.
        /// </summary>
        internal void refreshQuestion(uint p)
        {
            if (_ClientShell != null)
            {
                questions.removeItem(p);
                getQuestion(p);
            }
            else if (_UserName == null)
            {
                bool error = false;
                if (_storePath != null)
                {
                    // This read happens before the try, so a missing or unreadable file throws to
                    // the caller instead of reaching the message box.
                    string massStr = File.ReadAllText(_storePath);
                    try
                    {
                        // The maps are cleared first because ReadXml only adds to them; without
                        // this, items deleted from the file would stay cached.
                        exams.resetMap();
                        questions.resetMap();
                        grades.resetMap();

                        XmlTextReader xmlReader = new XmlTextReader(new StringReader(massStr));
                        xmlReader.XmlResolver = null;
                        ReadXml(xmlReader);

                        if (filestore != null)
                        {
                            filestore.populateFromBinFileWithExceptions(filestore.StorePath);
                        }
                    }
                    catch (Exception ex)
                    {
                        Log.LogMessage("exam.client.refreshQuestion", LogLevel.INFO, "error loading STANDALONE massstore or filestore ex={0}", ex.ToString());
                        error = true;
                    }
                }
                else
                {
                    error = true;
                }
                if (error)
                {
                    MessageBoxEx.Show(ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName, ClientShell.getLanguagePhrase("Invalid Exam Store"));
                    Application.Exit();
                }
            }
        }

        /// <summary>
        /// In shell mode it works like refreshQuestion for one exam. In local mode it does not
        /// touch this instance's maps: it parses the saved file into a new standalone store and
        /// makes that the shared static instance.
        /// </summary>
        internal void refreshExam(uint p)
        {
            if (_ClientShell != null)
            {
                exams.removeItem(p);
                getExam(p);
            }
            else if (_UserName == null)
            {
                bool error = false;
                if (_storePath != null)
                {
                    string massStr = File.ReadAllText(_storePath);
                    try
                    {
                        massStore = PopulateFromXMLStr(null, massStr, true);
                    }
                    catch (Exception ex)
                    {
                        Log.LogMessage("exam.client.refreshExam", LogLevel.INFO, "error loading STANDALONE massstore or filestore ex={0}", ex.ToString());
                        error = true;
                    }
                }
                else
                {
                    error = true;
                }
                if (error)
                {
                    MessageBoxEx.Show(ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName, ClientShell.getLanguagePhrase("Invalid Exam Store"));
                    Application.Exit();
                }
            }

        }

        /// <summary>
        /// One scratch exam kept outside the maps under the "no ID" value, so the update and remove
        /// methods reject it until it is imported. AddTmpExam replaces any earlier one.
        /// </summary>
        private ExamDetail tmpExam = null;
        internal ExamDetail AddTmpExam()
        {
            tmpExam = new ExamDetail(uint.MaxValue, this);

            if (_ClientShell != null)
            {
                tmpExam.TeacherUserName = _ClientShell.strUserName;
                tmpExam.TeacherComputer = _ClientShell.strComputerName;
            }

            return tmpExam;
        }

        internal bool HasTmpExam()
        {
            return tmpExam != null;
        }

        internal ExamDetail GetTmpExam()
        {
            return tmpExam;
        }

        internal void resetTmpExam()
        {
            tmpExam = null;
        }

        /// <summary>
        /// Returns true as soon as a question with attachments is found. In shell mode getQuestion
        /// may fetch each question from the shell, but only keys already cached are visited.
        /// </summary>
        internal bool needsFileStore()
        {
            foreach (uint q in getQuestionKeys())
            {
                Question question = getQuestion(q);
                if (question != null && question.hasAttachments())
                {
                    return true;
                }
            }
            return false;
        }


    }


}
