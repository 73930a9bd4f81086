/*
 * Keeps one process-wide store of exams, questions and grading schemes, saves it as XML and
 * reloads it at startup. getServerExamMassStore builds the shared instance under a static lock. It
 * reads the store file through ReadXml, or starts empty after backing up a file that fails to
 * load. Each add, update and remove changes the in-memory stores under the instance lock and then
 * calls flagNeedsSaving, which delays writes through a one-shot timer. A save copies the old file
 * aside, writes through WriteCore and reloads the result to prove it parses; on failure it
 * restores the copy and clears the shared instance.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using utils;
using System.IO;
using examdata;
using System.Xml.Schema;
using examdata.client.examProperties;
using System.Timers;
using stores;
using System.Collections.Generic;

/*
 * singleton for server 
 * serialized to store and recovered on server start
 * */
namespace serverstores
{
    /// <summary>
    /// Implements IXmlSerializable, so serialization goes through ReadXml and WriteXml, with
    /// xmlRoot as the root element name.
    /// </summary>
    [XmlRoot(xmlRoot)]
    public class ServerExamMassStore : IExamMassStore, IXmlSerializable
    {
        public const string xmlRoot = "ExamMassStore";
      
        /// <summary>
        /// The shared instance. It is null until first requested, and again after resetMassStore or
        /// a failed save, which makes the next getServerExamMassStore reload from disk.
        /// </summary>
        private static ServerExamMassStore massStore = null;

        /// <summary>
        /// Created and read from disk on first use by getServerFileStore; resetFileStore clears it
        /// so the next access reads again.
        /// </summary>
        private ServerFileStore _filestore = null;

        /// <summary>
        /// Guards creation and clearing of massStore, separately from each instance's lockObj, so
        /// no instance is needed to take it.
        /// </summary>
        public static object lockObjStatic = new Object();

        /// <summary>
        /// The whole check-and-create runs under lockObjStatic, so concurrent first callers all
        /// receive the same instance.
        /// </summary>
        public static ServerExamMassStore getServerExamMassStore()
        {
            lock (lockObjStatic)
            {
                if (massStore == null)
                {
                    bool loadedOk = false;
                    if (File.Exists(StaticValues.MassStoreFile))
                    {
                        try
                        {
                            // If the file exists but fails to load, the exception is logged and
                            // both stores are copied to timestamped backups before an empty store
                            // takes over, so the unreadable data survives the next save.
                            massStore = FromSerialized();
                            Log.LogMessage("exam.server.massstore", LogLevel.l4, "server massstore xml loaded");
                            loadedOk = true;
                        }
                        catch (Exception e)
                        {
                            Log.LogMessage("exam.server.massstore", LogLevel.l4, "Exception loading massstore ex={0}", e.ToString());
                            ServerExamMassStore.BackupStoresWithDate();
                            loadedOk = false;
                        }
                    }
                    if (!loadedOk)
                    {
                        // Creates the folder for the store file so the first save has somewhere to
                        // write.
                        Directory.CreateDirectory(Path.GetDirectoryName(StaticValues.MassStoreFile));
                        massStore = new ServerExamMassStore();
                        Log.LogMessage("exam.server.massstore", LogLevel.l4, "server massstore created");
                    }
                }
            }
            return massStore;
        }

        /// <summary>
        /// Copies the store file and the files in the file store directory to names stamped with
        /// the current time as yyyyMMddHHmmss. The store path must contain the store extension, or
        /// LastIndexOf gives -1 and Substring throws. Every exception is logged and swallowed so
        /// startup continues.
        /// </summary>
        private static void BackupStoresWithDate()
        {
            try
            {
                string massStoreBackupFile = StaticValues.MassStoreFile.Substring(0, StaticValues.MassStoreFile.LastIndexOf(ExamConstVariables.taltetraExamStoreExt)) + "Backup" + DateTime.Now.ToString("yyyyMMddHHmmss") + ExamConstVariables.taltetraExamStoreExt;
                File.Copy(StaticValues.MassStoreFile, massStoreBackupFile, true);
                string fileStoreBackup = StaticValues.FileStoreDirectory + "Backup" + DateTime.Now.ToString("yyyyMMddHHmmss") + Path.DirectorySeparatorChar;
                Directory.CreateDirectory(fileStoreBackup);
                // GetFiles lists only top-level files, so subdirectories of the file store are not
                // backed up.
                foreach (var item in Directory.GetFiles(StaticValues.FileStoreDirectory))
                {
                    File.Copy(item, fileStoreBackup + Path.GetFileName(item), true);
                }
                Log.LogMessage("exam.server.masstore", LogLevel.l4, "backup of massstore and filestore complete massstore={0} filestore={1}", massStoreBackupFile, fileStoreBackup);
            }
            catch (Exception e)
            {
                Log.LogMessage("exam.server.masstore", LogLevel.l4, "Exception backing up stores with date ex={0}", e.ToString());
            }
        }

        /// <summary>
        /// Builds a separate instance that is not stored in massStore.
        /// </summary>
        public static ServerExamMassStore getNewExamMassStore()
        {
            return new ServerExamMassStore();
        }

        /// <summary>
        /// Dropping the reference makes the next getServerExamMassStore load the file again or
        /// create a new store.
        /// </summary>
        public static void resetMassStore()
        {
            massStore = null;
        }
        // locks and saves
        public object lockObj = new Object();

        /// <summary>
        /// Each store is keyed by uint ID. NextID is the ID the Add methods allocate and the upper
        /// bound the update methods accept.
        /// </summary>
        ServerStore<ExamDetail> exams = new ServerStore<ExamDetail>();
        ServerStore<Question> questions = new ServerStore<Question>();
        ServerStore<GradingScheme> grades = new ServerStore<GradingScheme>();
        /// <summary>
        /// One-shot timer that flagNeedsSaving restarts on every change.
        /// </summary>
        Timer saveTimer = new Timer();

        /// <summary>
        /// Private: other code gets instances through getServerExamMassStore, getNewExamMassStore
        /// or FromSerialized.
        /// </summary>
        private ServerExamMassStore()
        {
        }

        public void resetFileStore()
        {
            _filestore = null;
        }

        public override IFileStore getFileStore()
        {
            return getServerFileStore();
        }


        /// <summary>
        /// Creates the file store lazily and reads its contents once; this check is not under any
        /// lock.
        /// </summary>
        private ServerFileStore getServerFileStore()
        {
            if (_filestore == null)
            {
                _filestore = new ServerFileStore();
                _filestore.InitialRead();
            }
            return _filestore;
        }


        /// <summary>
        /// Reading NextID and adding the item happen under one lock, so two concurrent adds do not
        /// see a half-updated store. Logging and scheduling the save happen after release.
        /// </summary>
        public override GradingScheme AddGradeScheme()
        {
            GradingScheme NewGradeScheme;
            lock (lockObj)
            {
                NewGradeScheme = new GradingScheme(grades.NextID, this);
                grades.addItem(NewGradeScheme);
            }

            Log.LogMessage("exam.server.massstore", LogLevel.l8, "Grade Added {0}:{1} - SavingResources", NewGradeScheme.GetID(), NewGradeScheme.Name);
            flagNeedsSaving();

            return NewGradeScheme;
        }
        /// <summary>
        /// Same pattern as AddGradeScheme, using the exam store's NextID.
        /// </summary>
        public override ExamDetail AddExam()
        {
            ExamDetail NewExam;
            lock (lockObj)
            {
                NewExam = new ExamDetail(exams.NextID, this);
                exams.addItem(NewExam);
            }

            Log.LogMessage("exam.server.massstore", LogLevel.l8, "Exam Added {0}:{1} - SavingResources", NewExam.GetID(), NewExam.Name);
            flagNeedsSaving();

            return NewExam;
        }


        /// <summary>
        /// Same pattern as AddGradeScheme, using the question store's NextID.
        /// </summary>
        public override Question AddQuestion()
        {
            Question NewQuestion;
            lock (lockObj)
            {
                NewQuestion = new Question(questions.NextID, this);
                questions.addItem(NewQuestion);
            }

            Log.LogMessage("exam.server.massstore", LogLevel.l8, "Question Added {0}:{1} - SavingResources", NewQuestion.GetID(), NewQuestion.Name);
            flagNeedsSaving();

            return NewQuestion;
        }

        /*
         * these updates assume the item already exists
         * */
        public override void updateQuestion(uint curInd, global::examdata.client.examProperties.Question updatedQuestion)
        {
            // Rejects IDs never allocated. With NextID 5, curInd 5 is logged and ignored, while
            // curInd 4 replaces whatever is stored under 4.
            if (curInd >= questions.NextID)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.l2, "ERROR updateQuestion called with curInd={0} higher than nextID={1}", curInd, questions.NextID);
                return;
            }
            lock (lockObj)
            {
                // The store key is curInd; the ID held inside updatedQuestion is not compared with
                // it.
                questions.updateItem(curInd, updatedQuestion);
            }

            Log.LogMessage("exam.server.massstore", LogLevel.l8, "question Updated {0}:{1} - SavingResources", updatedQuestion.GetID(), updatedQuestion.Name);
            flagNeedsSaving();
        }

        public override void updateGrade(uint curInd, global::examdata.client.examProperties.GradingScheme updatedGrade)
        {
            // Same bound check as updateQuestion, against the grade store's NextID.
            if (curInd >= grades.NextID)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.l2, "ERROR updateGrade called with curInd={0} higher than nextID={1}", curInd, grades.NextID);
                return;
            }
            lock (lockObj)
            {
                grades.updateItem(curInd, updatedGrade);
            }

            Log.LogMessage("exam.server.massstore", LogLevel.l8, "grade Updated {0}:{1} - SavingResources", updatedGrade.GetID(), updatedGrade.Name);
            flagNeedsSaving();
        }

        public override void updateExam(uint curInd, global::examdata.client.examProperties.ExamDetail updatedExam)
        {
            // Same bound check as updateQuestion, against the exam store's NextID.
            if (curInd >= exams.NextID)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.l2, "ERROR updateExam called with curInd={0} higher than nextID={1}", curInd, exams.NextID);
                return;
            }
            lock (lockObj)
            {
                exams.updateItem(curInd, updatedExam);
            }

            Log.LogMessage("exam.server.massstore", LogLevel.l8, "exam Updated {0}:{1} - SavingResources", updatedExam.GetID(), updatedExam.Name);
            flagNeedsSaving();
        }


        /// <summary>
        /// Only the lookup is locked; use of the returned object afterwards is not.
        /// </summary>
        public override global::examdata.client.examProperties.Question getQuestion(uint index)
        {
            lock (lockObj)
            {
                return questions.getByID(index); ;
            }
        }

        public override global::examdata.client.examProperties.ExamDetail getExam(uint index)
        {
            lock (lockObj)
            {
                return exams.getByID(index);
            }
        }

        public override global::examdata.client.examProperties.GradingScheme getGradeScheme(uint index)
        {
            lock (lockObj)
            {
                return grades.getByID(index);
            }
        }

        /// <summary>
        /// Builds a snapshot list under the lock, so callers can iterate it while other threads
        /// change the store.
        /// </summary>
        public List<GradingScheme> getListSchemes()
        {
            var retList = new List<GradingScheme>();
            lock (lockObj)
            {
                foreach (uint key in grades.GetKeys())
                {
                    var gradScheme = this.grades.getByID(key);
                    retList.Add(gradScheme);
                }
            }
            return retList;
        }

        public List<ExamDetail> GetExamList()
        {
            var retList = new List<ExamDetail>();
            lock (lockObj)
            {
                foreach (uint key in this.exams.GetKeys())
                {
                    retList.Add(this.exams.getByID(key));
                }
            }
            return retList;
        }


        /// <summary>
        /// The lock and loadingStore are set on a first, empty instance. The variable is then
        /// replaced by the instance the deserializer returns, and that one is handed back with
        /// loadingStore false. File and parse exceptions reach the caller; getServerExamMassStore
        /// and SaveResourcesNow both catch them.
        /// </summary>
        public static ServerExamMassStore FromSerialized()
        {
            var ServerMassStore = new ServerExamMassStore();
            lock (ServerMassStore.lockObj)
            {
                ServerMassStore.loadingStore = true;
                Log.LogMessage("exam.server.massstore", LogLevel.l4, "loading massstore from={0}", StaticValues.MassStoreFile);

                ServerMassStore = (ServerExamMassStore)XMLSerialize.FileDeserialize(StaticValues.MassStoreFile, typeof(ServerExamMassStore), false, false);


                Log.LogMessage("exam.server.massstore", LogLevel.l4, "massstore loaded ");
                ServerMassStore.loadingStore = false;
            }
            return ServerMassStore;
        }

        /// <summary>
        /// When true, flagNeedsSaving returns at once so loading does not schedule a save.
        /// </summary>
        Boolean loadingStore = false;

        /// <summary>
        /// Time of the first change in the current burst; it caps how long a save can be postponed.
        /// </summary>
        DateTime saveFirstRequest;

        /// <summary>
        /// Each call restarts a 30-second one-shot timer, so the save comes 30 seconds after the
        /// last change. A call more than 30 minutes after the burst's first change saves at once
        /// instead. Example: with a change every 10 seconds from time 0, the timer keeps being
        /// pushed back, and the first call after minute 30 saves on the calling thread.
        /// </summary>
        public void flagNeedsSaving()
        {
            if (loadingStore)
            {
                return;
            }
            // The handler is attached only while the timer is idle, and SaveResources detaches it
            // after each timed save.
            if (!saveTimer.Enabled)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.l4, "mass saveTimer init");
                saveFirstRequest = DateTime.Now;
                // With AutoReset false, Elapsed fires once per Start instead of repeating.
                saveTimer.AutoReset = false;
                saveTimer.Elapsed += new ElapsedEventHandler(SaveResources);
            }
            // Stopping before Start makes the countdown begin again from the full interval.
            saveTimer.Stop();
            saveTimer.Interval = 30000;
            saveTimer.Start();

            Log.LogMessage("exam.server.massstore", LogLevel.l4, "mass saveTimer started {0}", DateTime.Now);
            if (DateTime.Now - saveFirstRequest > TimeSpan.FromMinutes(30))
            {
                saveTimer.Stop();
                lockStoreAndSaveNow();
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread when the timer fires. The new delegate compares equal to
        /// the attached one because its target and method match, so the removal takes effect.
        /// </summary>
        private void SaveResources(object sender, ElapsedEventArgs e)
        {
            lockStoreAndSaveNow();
            saveTimer.Elapsed -= new System.Timers.ElapsedEventHandler(SaveResources);
        }

        /// <summary>
        /// Saves at once if a timed save is pending, and does nothing when no change is waiting.
        /// </summary>
        public void ForceSerializeIfNeeded()
        {
            if (saveTimer != null && saveTimer.Enabled)
            {
                saveTimer.Stop();
                lockStoreAndSaveNow();
            }
        }

        /// <summary>
        /// Holds lockObj for the whole save, so no store changes while it is being written.
        /// </summary>
        public void lockStoreAndSaveNow()
        {
            lock (lockObj)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.l4, "savetime elapsed - SerializeMassStore");
                SaveResourcesNow();
            }
        }

        /// <summary>
        /// Copies the current file to a "Copy" file, writes the new one, then reads it back. If the
        /// write or the read-back throws, the copy is restored and deleted, and the shared instance
        /// is cleared so the next request rebuilds from the restored file. After a successful save
        /// the copy is left in place.
        /// </summary>
        private void SaveResourcesNow()
        {
            bool oldFileExists = false;
            if (File.Exists(StaticValues.MassStoreFile))
            {
                oldFileExists = true;
            }
            string backupFile = null;
            if (oldFileExists)
            {
                // For a store path made of a base name plus the store extension, the copy is the
                // base name plus "Copy" plus the extension. This copy runs outside the try, so its
                // failure reaches the caller.
                backupFile = StaticValues.MassStoreFile.Substring(0, StaticValues.MassStoreFile.LastIndexOf(ExamConstVariables.taltetraExamStoreExt)) + "Copy" + ExamConstVariables.taltetraExamStoreExt;
                File.Copy(StaticValues.MassStoreFile, backupFile, true);
                Log.LogMessage("exam.server.massstore", LogLevel.l4, "Save Resources- backup old saves mass={0}", backupFile);
            }
            try
            {
                XMLSerialize.FileSerialize(StaticValues.MassStoreFile, this, typeof(ServerExamMassStore), false, false);

                Log.LogMessage("exam.server.massstore", LogLevel.l4, "Save Resources- serverMassStore XML saved to={0}", StaticValues.MassStoreFile);

                // The reloaded instance is discarded; the call only proves the written file can be
                // read back.
                FromSerialized();
                Log.LogMessage("exam.server.massstore", LogLevel.l4, "masstore reloaded and IS valid");
            }
            catch (Exception e)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.l4, "Exception saving stores ex={0}", e.ToString());
                if (oldFileExists)
                {
                    try
                    {
                        File.Copy(backupFile, StaticValues.MassStoreFile, true);
                        Log.LogMessage("exam.server.massstore", LogLevel.l4, "backup stores have been restored");
                        File.Delete(backupFile);
                    }
                    catch (Exception ex)
                    {
                        Log.LogMessage("exam.server.massstore", LogLevel.l4, "exception restoring backup files ex={0}", ex.ToString());
                    }
                }
                // Takes the static lock so this does not race a concurrent getServerExamMassStore.
                lock (ServerExamMassStore.lockObjStatic)
                {
                    ServerExamMassStore.massStore = null;
                }
            }
        }

        #region Serialization

        /// <summary>
        /// Saves first so the copied file holds the current state, then replaces any file at
        /// newPath with the file named by StaticValues.MassStoreFileName.
        /// </summary>
        internal void copyEntireStore(string newPath)
        {
            lockStoreAndSaveNow();
            if (File.Exists(newPath))
            {
                File.Delete(newPath);
            }
            File.Copy(StaticValues.MassStoreFileName, newPath);
        }

        /// <summary>
        /// Returning null means no schema is supplied.
        /// </summary>
        public XmlSchema GetSchema()
        {
            return null;
        }


        /// <summary>
        /// Walks every node. On an ExamsList, QuestionList or GradeList node, it walks that list's
        /// children, and each matching item is built from a subtree of the outer reader. Items are
        /// stored by their own ID, and NextID is raised above the highest loaded ID so later adds
        /// never reuse one: NextID 2 and a loaded ID 3 give NextID 4. The names must match those
        /// WriteCore writes.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            while (reader.Read())
            {
                switch (reader.Name)
                {
                    case "ExamsList":
                        // Disposing the subtree reader leaves the outer reader on the list's end
                        // element, so the outer loop moves on to the next list.
                        using (XmlReader SubExamReader = reader.ReadSubtree())
                        {
                            do
                            {
                                if (SubExamReader.Name == "Exam")
                                {
                                    var eDetail = new global::examdata.client.examProperties.ExamDetail(this, reader.ReadSubtree());
                                    lock (lockObj)
                                    {
                                        if (exams.NextID <= eDetail.GetID())
                                        {
                                            exams.NextID = eDetail.GetID() + 1; // somehow nextid has become less than an existing key
                                        }
                                        exams.updateItem(eDetail.GetID(), eDetail);
                                        Log.LogMessage("exam.server.massstore", LogLevel.l4, "exam load id={0} nextid={1}", eDetail.GetID(), exams.NextID);
                                    }
                                }
                            } while (SubExamReader.Read());
                        }
                        break;
                    case "QuestionList":
                        using (XmlReader SubQuestionReader = reader.ReadSubtree())
                        {
                            do
                            {
                                if (SubQuestionReader.Name == "Question")
                                {
                                    var Question = new global::examdata.client.examProperties.Question(this, reader.ReadSubtree());
                                    // Questions that their constructor marks invalid are skipped,
                                    // so they neither enter the store nor raise NextID.
                                    if (Question.invalid)
                                    {
                                        Log.LogMessage("exam.server.massstore", LogLevel.l4, "invalid question while loading ignoring");
                                    }
                                    else
                                    {
                                        lock (lockObj)
                                        {
                                            if (questions.NextID <= Question.GetID())
                                            {
                                                questions.NextID = Question.GetID() + 1; // somehow nextid has become less than an existing key
                                            }
                                            questions.updateItem(Question.GetID(), Question);
                                            Log.LogMessage("exam.server.massstore", LogLevel.l4, "question load id={0} nextid={1}", Question.GetID(), questions.NextID);
                                        }
                                    }
                                }
                            } while (SubQuestionReader.Read());
                        }
                        break;
                    case "GradeList":
                        using (XmlReader SubGradeReader = reader.ReadSubtree())
                        {
                            do
                            {
                                if (SubGradeReader.Name == "GradingScheme")
                                {
                                    var GradingScheme = new global::examdata.client.examProperties.GradingScheme(this, reader.ReadSubtree());
                                    lock (lockObj)
                                    {
                                        if (grades.NextID <= GradingScheme.GetID())
                                        {
                                            grades.NextID = GradingScheme.GetID() + 1; // somehow nextid has become less than an existing key
                                        }
                                        grades.updateItem(GradingScheme.GetID(), GradingScheme);
                                        Log.LogMessage("exam.server.massstore", LogLevel.l4, "grade load id={0} nextid={1}", GradingScheme.GetID(), grades.NextID);
                                    }
                                }
                            } while (SubGradeReader.Read());
                        }
                        break;
                }
            }
        }


        /// <summary>
        /// Delegates to WriteCore, which does the actual writing.
        /// </summary>
        public void WriteXml(XmlWriter writer)
        {
            this.WriteCore(writer);
        }


        /// <summary>
        /// Writes ExamsList, QuestionList and GradeList in that order, each holding the
        /// serialization of every non-null item. All three are written under one lock, so a save
        /// sees a single consistent state.
        /// </summary>
        public void WriteCore(XmlWriter writer)
        {
            lock (lockObj)
            {
                writer.WriteStartElement("ExamsList");
                foreach (uint key in exams.GetKeys())
                {
                    var examDetail = (this.exams.getByID(key) as ExamDetail);
                    if (examDetail != null)
                    {
                        if (examDetail != null)
                        {
                            examDetail.XmlSerialize(writer);
                        }
                    }
                }
                writer.WriteEndElement();

                writer.WriteStartElement("QuestionList");
                foreach (uint key in questions.GetKeys())
                {
                    var question = (this.questions.getByID(key) as Question);
                    if (question != null)
                    {
                        if (question != null)
                        {
                            question.XmlSerialize(writer);
                        }
                    }
                }
                writer.WriteEndElement();

                writer.WriteStartElement("GradeList");
                foreach (uint key in grades.GetKeys())
                {
                    var grade = (this.grades.getByID(key) as GradingScheme);
                    if (grade != null)
                    {
                        if (grade != null)
                        {
                            grade.XmlSerialize(writer);
                        }
                    }
                }
                writer.WriteEndElement();
            }
        }

        #endregion

        /// <summary>
        /// Copies the three ID counters, and the file store's counter, from another instance, so
        /// items added here continue that store's numbering. No lock is taken.
        /// </summary>
        internal void CopyNextIDs(ServerExamMassStore ServerMassStore)
        {
            exams.NextID = ServerMassStore.exams.NextID;
            questions.NextID = ServerMassStore.questions.NextID;
            grades.NextID = ServerMassStore.grades.NextID;

            getServerFileStore().CopyNextID(ServerMassStore.getServerFileStore());
        }

        /// <summary>
        /// Stores an exam with its grading scheme, questions and attachments under their existing
        /// IDs, replacing any items already stored under those IDs. A gradingToApplyID of
        /// uint.MaxValue means no scheme is copied. No save is scheduled and NextID is unchanged.
        /// </summary>
        public void CopyWholeExam(ExamDetail exam)
        {
            lock (lockObj)
            {
                exams.updateItem(exam.GetID(), exam);
                if (exam.gradingToApplyID != uint.MaxValue)
                {
                    grades.updateItem(exam.gradingToApplyID, exam.getGradingToApply());
                }
                for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
                {
                    var question = exam.GetQuestionByIndexInThisExam(i);
                    questions.updateItem(question.GetID(), question);
                    var details = question.questionDetail;
                    for (int j = 0; j < details.getNumOfAttachments(); j++)
                    {
                        // Each question's attachments go to the file store under their own
                        // attachment IDs.
                        getFileStore().updateFile(details.getAttachmentID(j), details.getAttachment(j));
                    }
                    question.answerDetail.saveAttachmentToStore(getFileStore());
                }
            }
        }



        /// <summary>
        /// uint.MaxValue means no item and returns "False". Any other index returns "True" after
        /// removeItem, whatever that finds.
        /// </summary>
        public string removeQuestion(uint index)
        {
            if (index == uint.MaxValue)
            {
                return bool.FalseString;
            }
            lock (lockObj)
            {
                questions.removeItem(index);
                flagNeedsSaving();
            }
            return bool.TrueString;
        }

        /// <summary>
        /// Removes each question the exam refers to, then the exam, so deleting an exam also
        /// deletes its questions from the shared store. getExam and removeQuestion take lockObj
        /// again, which the reentrant lock allows.
        /// </summary>
        public string removeExam(uint index)
        {
            if (index == uint.MaxValue)
            {
                return bool.FalseString;
            }

            lock (lockObj)
            {

                ExamDetail ed = getExam(index);
                if (ed != null)
                {
                    for (int i = 0; i < ed.GetNumberOfQuestions(); i++)
                    {
                        // A missing question keeps the uint.MaxValue sentinel and is skipped.
                        uint questIndex = uint.MaxValue;

                        var q = ed.GetQuestion(i);
                        if (q != null)
                        {
                            questIndex = q.GetID();
                        }
                        if (questIndex != uint.MaxValue)
                        {
                            removeQuestion(questIndex);
                        }
                    }
                }
                exams.removeItem(index);
                flagNeedsSaving();
            }
            return bool.TrueString;
        }

        /// <summary>
        /// Same sentinel handling as removeQuestion, for the grade store.
        /// </summary>
        public string removeGrade(uint index)
        {
            if (index == uint.MaxValue)
            {
                return bool.FalseString;
            }
            lock (lockObj)
            {
                grades.removeItem(index);
                flagNeedsSaving();
            }
            return bool.TrueString;
        }

        /// <summary>
        /// Maps each scheme ID to its name; getListSchemes takes lockObj again inside the held
        /// lock.
        /// </summary>
        public override Dictionary<uint, string> GetGradingSchemeSummaryList()
        {
            lock (lockObj)
            {
                var retList = new Dictionary<uint, string>();
                foreach (GradingScheme grad in getListSchemes())
                {
                    retList.Add(grad.GetID(), grad.Name);
                }
                return retList;
            }
        }
    }
}
