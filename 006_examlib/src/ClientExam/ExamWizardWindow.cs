/*
 * A Windows Forms wizard that shows one step control at a time in panelDynamic and moves the user
 * between exam tasks: choosing a task, deploying an exam, watching feedback, and editing exams and
 * their questions. Each step control is built lazily by a create method that wires its events and
 * torn down by a matching close method that unhooks and disposes it.
 * SetWizardStateAndHeaderHelpText records the current stage, swaps the panel contents and sets the
 * header text. goBackAStep is the back transition for every stage, asking whether to save pending
 * changes first. Store work runs on thread-pool threads and returns to the UI thread through
 * Invoke or BeginInvoke.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using LanviRo;
using ClientExam.EditorWizard;
using examlib;
using clientstores;
using TaltetraCommon;
using examlib.UserControls;
using examdata;
using examdata.client.examProperties;

namespace ClientExam
{
    /// <summary>
    /// Form hosting the wizard; which child control is live is tracked by the nullable control
    /// fields below, and each one is non-null only between its create and close call.
    /// </summary>
    public class ExamWizardWindow : DevComponents.DotNetBar.Office2007Form
    {
        #region privDeclarations
        /// <summary>
        /// Current wizard stage; written only by SetWizardStateAndHeaderHelpText and read by
        /// goBackAStep, the Back button visibility and the closing loop.
        /// </summary>
        private WizardStage state;
        private ClientShell _clientShell;
        /// <summary>
        /// Exam store used by the editor steps; it stays null until StartEditor or, in stand-alone
        /// mode, the selector's massStoreLoad event supplies one.
        /// </summary>
        private ClientExamMassStore _massStore;
        /// <summary>
        /// Stand-alone mode changes three things: editing starts without a store, the selector's
        /// massStoreLoad event is wired, and closing is not blocked by a running exam.
        /// </summary>
        private bool _standAlone;

        private FeedbackCtrl feedbackctl;
        private DeployExamCtrl ctrlDeploy;
        private SelectTaskCtrl ctrlSelectTask;
        private FrmPleaseWait waitFrm;
        private ExamAndQuestionSelector ctrlSelector;
        private examlib.ExamEditPanel pnlExamProperties;
        /// <summary>
        /// Callback passed to UpdateExamInStoreUIThreadSafe so the exam tree redraws after a save;
        /// created with the selector and set back to null when the selector is closed.
        /// </summary>
        private EventHandler event_SelectorRefreshExamTree;
        private QuestionTypeSelector questSelector;
        private QuestionEditWizard questionWizard;
        /// <summary>
        /// Same lifetime as the exam-tree callback, but refreshes the question list after a
        /// question is saved.
        /// </summary>
        private EventHandler Event_selectorRefreshQuestion;
        /// <summary>
        /// Controls most recently placed in panelDynamic by SetWizardStateAndHeaderHelpText.
        /// </summary>
        private System.Windows.Forms.Control[] CurrentWizardControls;
        /// <summary>
        /// Set while FormClosing walks back through the stages; in that mode a No answer in
        /// goBackAStep returns to the selector at once instead of queueing a store refresh that
        /// would finish later.
        /// </summary>
        private bool closingForm = false;

        private System.ComponentModel.IContainer components = null;
        internal DevComponents.DotNetBar.PanelEx pnlHeader;
        internal DevComponents.DotNetBar.LabelX lblInformation;
        private DevComponents.DotNetBar.PanelEx panelDynamic;
        private DevComponents.DotNetBar.ButtonX btnBACK;

        /// <summary>
        /// Delegate types used to re-post these methods onto the UI thread with Invoke or
        /// BeginInvoke, each matching the signature of the method it wraps.
        /// </summary>
        public delegate void delSetWizardStateAndHeaderHelpText(WizardStage State, System.Windows.Forms.Control[] CurrentControls);
        private delegate void delEmpty();
        private delegate void delString(string storeloc);
        private delegate void delStringString(string text, string caption);
        public delegate void delObjEventargs(object sender, EventArgs e);
        public delegate void delObjDeployeventargs(object sender, DeployEventArgs e);
        private delegate void delExamParam(ExamDetail ex);
        private delegate void delListstring(List<string> iTickedUsers);
        #endregion

        /// <summary>
        /// Convenience constructor that opens the wizard in non-stand-alone mode.
        /// </summary>
        public ExamWizardWindow(Control parentForm, ClientShell clientShell)
            :this(parentForm, clientShell, false)
        {
        }

        /// <summary>
        /// Builds the form, sets a translated title and icon, wires the Back button and opens on
        /// the SelectTask step.
        /// </summary>
        public ExamWizardWindow(Control parentForm, ClientShell clientShell, bool StandAlone)
        {
            // SaveExam starts true so the selector step asks about unsaved exam changes;
            // goBackAStep sets it false while the form is closing after the user has declined to
            // save.
            SaveExam = true;
            _standAlone = StandAlone;
            _clientShell = clientShell;
            InitializeComponent();

            this.Text = "Taltetra - " + ClientShell.getLanguagePhrase("Exam Wizard");
            this.Icon = ClientExam.Properties.Resources.taltetraIcon;
            IntPtr h = this.Handle;     // This is to get the 'Handle' created on loading, so that it can be used outside of the UI Thread.
            btnBACK.Tooltip = ClientShell.getLanguagePhrase("Press to go back to Previous screen") + ",\r\n"
                + ClientShell.getLanguagePhrase("If you made any changes you can choose to keep or undo them.");
            btnBACK.Click += new EventHandler(btnBACK_Click);
            // The task selector must exist before it is handed to SetWizardStateAndHeaderHelpText,
            // which adds it to the panel.
            CreateSelectTaskWindow();
            SetWizardStateAndHeaderHelpText(WizardStage.SelectTask, new Control[] { ctrlSelectTask });
        }

        /// <summary>
        /// Gates the save prompt in the ExamAndQuestionSelector branch of goBackAStep.
        /// </summary>
        private bool SaveExam;
        /// <summary>
        /// Raised when the feedback control reports the exam has ended; this form only relays the
        /// feedback control's event to its own subscribers.
        /// </summary>
        public event EventHandler EndExam;
        private void feedbackctrl_CloseExam(object sender, EventArgs args)
        {
            if (EndExam != null)
                EndExam(sender,args);
        }

        /// <summary>
        /// Back button handler; the bool from goBackAStep is ignored here and only matters to the
        /// closing loop.
        /// </summary>
        private void btnBACK_Click(object sender, EventArgs e)
        {
            goBackAStep();
        }

        /// <summary>
        /// Leaves the current stage for the previous one, disposing controls that could hold
        /// pending edits. It returns true only when the question editor stays open after a failed
        /// validation; every other path returns false, including Cancel (stage unchanged) and the
        /// paths that queue a store refresh whose completion changes the stage later.
        /// </summary>
        private bool goBackAStep()
        {

            utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.TRACE, "goBackAStep state={0}", state.ToString());
            switch (state)
            {
                //these ones need to close the ctrls because they could have pending changes.
                case WizardStage.AddExistingQuestion:
                    // From the existing-question list, Back returns to the question-type selector.
                    createQuestTypeSelector();
                    SetWizardStateAndHeaderHelpText(WizardStage.AddQuestionSelector, new System.Windows.Forms.Control[] { questSelector });
                    break;
                case WizardStage.DeployExam:
                    // With no deploy control nothing changes; otherwise the task selector is shown
                    // first and only then is the deploy control disposed, after it has left the
                    // panel.
                    if (ctrlDeploy != null)
                    {
                        CreateSelectTaskWindow();
                        SetWizardStateAndHeaderHelpText(WizardStage.SelectTask, new System.Windows.Forms.Control[] { ctrlSelectTask });
                        closeDeployExamCtrl();
                    }
                    break;
                case WizardStage.ExamAndQuestionSelector:
                    // The prompt appears only when there is a current exam, it has unsaved changes
                    // and SaveExam is still true; Yes saves with no refresh callback because the
                    // selector is disposed just after.
                    if (ctrlSelector.examCurrent != null && ctrlSelector.examCurrent.changed && SaveExam)
                    {
                        MessageResult mr = MessageBox2Btns.Show(this, ClientShell.getLanguagePhrase("Do you want to Save your changes?"), "Taltetra - " + ClientShell.getLanguagePhrase("Save Exam"), ClientShell.getLanguagePhrase("Yes"), ClientShell.getLanguagePhrase("No"), true);
                        if (mr == MessageResult.btnReturn1)
                        {
                            ctrlSelector.examCurrent.UpdateExamInStoreUIThreadSafe(null);
                        }
                        else if (mr == MessageResult.Cancel)
                            return false;
                    }
                    // No, Yes and the no-change case all reach here: the selector is unhooked and
                    // disposed, which also drops both refresh callbacks.
                    CloseExamAndQuestSelHandlers();
                    CreateSelectTaskWindow();
                    SetWizardStateAndHeaderHelpText(WizardStage.SelectTask, new System.Windows.Forms.Control[] { ctrlSelectTask });
                    break;
                case WizardStage.ExamProperties:
                    // uint.MaxValue is the selector's marker for no stored exam, in which case the
                    // exam being edited is the store's temporary (not yet added) exam.
                    uint uiExamID = ctrlSelector.uiExamProperties;
                    if (uiExamID != uint.MaxValue)
                    {
                        ExamDetail ex = _massStore.getExam(uiExamID);
                        if (ex.changed)
                        {
                           
                            MessageResult mr = MessageBox2Btns.Show(this, ClientShell.getLanguagePhrase("Do you want to Save your changes?"), "Taltetra - " + ClientShell.getLanguagePhrase("Save Exam"), ClientShell.getLanguagePhrase("Yes"), ClientShell.getLanguagePhrase("No"), true);
                            switch (mr)
                            {
                                case MessageResult.btnReturn1:
                                    // Yes saves the stored exam and passes the tree callback so
                                    // the selector redraws once the store has it.
                                    ex.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
                                    break;
                                case MessageResult.btnReturn2:
                                    // On No outside closing, the exam is reloaded from the store
                                    // on a pool thread; RefreshExamShowEAndQSelector then closes
                                    // the edit panel and shows the selector itself, so this method
                                    // returns without touching the controls.
                                    if (!closingForm)
                                    {
                                        ThreadPool.QueueUserWorkItem(RefreshExamShowEAndQSelector, ex);
                                        return false;
                                    }
                                    else
                                    {
                                        // During closing there is no asynchronous reload; further
                                        // save prompts are turned off and the selector is shown at
                                        // once so the closing loop sees the stage change.
                                        this.SaveExam = false;
                                        closingFrmShowExamSelector();
                                    }
                                    break;
                                case MessageResult.Cancel:
                                    return false;                                    
                            }

                        }
                    }
                    else if (_massStore.HasTmpExam())
                    {
                        // The temporary exam is taken out of the store before the prompt; Yes then
                        // hands it to ThreadedAddExam, which gives it a real ID in the store.
                        ExamDetail tmpex = _massStore.GetTmpExam();
                        _massStore.resetTmpExam();
                        if (tmpex.changed)
                        {
                            MessageResult mr = MessageBox2Btns.Show(this, ClientShell.getLanguagePhrase("Would you like to save this edit?"), "Taltetra - " + ClientShell.getLanguagePhrase("Save Exam"), ClientShell.getLanguagePhrase("Yes"), ClientShell.getLanguagePhrase("No"), true);
                            switch (mr)
                            {
                                case MessageResult.btnReturn1:
                            ThreadPool.QueueUserWorkItem(ThreadedAddExam, tmpex);
                                    break;
                                case MessageResult.btnReturn2:
                                    if(!closingForm)
                                    {
                                        // Mirrors the stored-exam No path: reload on a pool
                                        // thread, which then shows the selector, and return
                                        // without changing the stage here.
                                        ThreadPool.QueueUserWorkItem(RefreshExamShowEAndQSelector, tmpex);
                                        return false;
                                    }
                                    else
                                    {
                                        this.SaveExam = false;
                                        closingFrmShowExamSelector();
                                    }
                                    break;
                                case MessageResult.Cancel:
                                    return false;
                            }
                        }
                    }
                    // Reached after Yes, after the closing-mode No, or when nothing changed:
                    // dispose the properties panel, then show the selector (created only if
                    // absent).
                    closeExamEditPanel();
                    showExamAndQuestionSelector();
                    break;
                case WizardStage.SelectTask:
                    // Back from the first stage closes the window, which runs
                    // ExamWizardWindow_FormClosing.
                    this.Close();
                    break;
                case WizardStage.Undefined:
                    this.Close();
                    break;
                case WizardStage.EditExamQuestion:
                    // The exam and question come from the open question editor; both stay null if
                    // no editor exists.
                    Question curQ = null;
                    ExamDetail exam = null;
                    if (questionWizard != null)
                    {
                        exam = questionWizard._exam;
                        curQ = questionWizard._curQuestion;
                    }
                    bool bExit = false;
                    // A changed question triggers the save prompt; an unchanged one goes straight
                    // to the teardown below.
                    if (curQ.changed)
                    {

                        MessageResult mr = MessageBox2Btns.Show(this, ClientShell.getLanguagePhrase("Would you like to save this edit?"), "Taltetra - " + ClientShell.getLanguagePhrase("Save Exam"), ClientShell.getLanguagePhrase("Yes"), ClientShell.getLanguagePhrase("No"), true);
                        switch (mr)
                        {
                            case MessageResult.btnReturn1:
                                // Yes saves the question and its exam first and validates
                                // afterwards, so an invalid question is still stored; validation
                                // only decides whether the editor closes.
                                curQ.UpdateQuestionInStoreUIThreadSafe(Event_selectorRefreshQuestion);
                                exam.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
                                ValidateResult vr = curQ.Validate();
                                if (vr != ValidateResult.Good)
                                {
                                    // For any other ValidateResult the reason text stays empty and
                                    // only the exit question is shown.
                                    string sMSgBX = "";
                                    switch (vr)
                                    {
                                        case ValidateResult.MissingAnAnswer:
                                            sMSgBX = ClientShell.getLanguagePhrase("There are not enough answers for the question type.");
                                            break;
                                        case ValidateResult.MissingCorrectAnswer:
                                            sMSgBX = ClientShell.getLanguagePhrase("There are no Correct Answers Defined and MarkLater is Not checked,");
                                            break;
                                        case ValidateResult.MissingQuestionText:
                                            sMSgBX = ClientShell.getLanguagePhrase("There is no Question Text");
                                            break;
                                    } 
                                    // Here bExit true keeps the editor open: answering anything
                                    // but Yes skips the teardown and makes the method return true,
                                    // which also stops the closing loop.
                                    if (DevComponents.DotNetBar.MessageBoxEx.Show(this, sMSgBX + " - "+ ClientShell.getLanguagePhrase("Would you like to exit editing anyway?"), ClientShell.getLanguagePhrase("Question is Not Deployable"), MessageBoxButtons.YesNo) != DialogResult.Yes)
                                        bExit = true;
                                }
                                break;
                            case MessageResult.btnReturn2:
                                if (!closingForm)
                                {
                                    // On No outside closing, the question is reloaded from the
                                    // store on a pool thread to drop the edits; unlike the exam
                                    // branches this does not return, so the editor is still torn
                                    // down below.
                                    ThreadPool.QueueUserWorkItem(GetRefreshedQList, curQ);
                                }
                                break;
                            case MessageResult.Cancel:
                                return false;
                        }
                    }
                    // Teardown order: unhook the save event, let the editor shut down, dispose it
                    // if it has not already disposed itself, then show the selector.
                    if (!bExit)
                    {
                        if (questionWizard != null)
                        {
                            questionWizard.SaveAndExitEvent -= new System.EventHandler(btnEndQuestionEdit_Click);
                            questionWizard.ControlShutDown();
                            if (!questionWizard.IsDisposed)
                                questionWizard.Dispose();
                            questionWizard = null;
                        }
                        createExamAndQuestSelector();
                        SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new System.Windows.Forms.Control[] { ctrlSelector });
                    }
                    else
                        return true;
                    break;
                case WizardStage.ExamDeployed:
                    // closeFeedbackWindow does nothing while an exam is in progress, so the
                    // feedback control survives and can be recalled from the task selector.
                    closeFeedbackWindow();
                    // Only after the feedback control is really gone is any old task selector
                    // disposed, so CreateSelectTaskWindow builds a fresh one.
                    if (feedbackctl == null)
                        CloseSelectTaskCtrl();
                    CreateSelectTaskWindow();
                    SetWizardStateAndHeaderHelpText(WizardStage.SelectTask, new System.Windows.Forms.Control[] { ctrlSelectTask });
                    break;
                case WizardStage.AddQuestionSelector:
                    // The selector is shown before the type selector is disposed, so the panel
                    // never holds a disposed control.
                    createExamAndQuestSelector();
                    SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new System.Windows.Forms.Control[] { ctrlSelector });
                    closeQuestTypeSelector();
                    break;
            }
            utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.TRACE, "goBackAStep DONE");
            return false;
        }

        /// <summary>
        /// Closing-mode path back to the exam selector, used by goBackAStep after a No answer.
        /// </summary>
        private void closingFrmShowExamSelector()
        {
            showExamAndQuestionSelector();
        }
        /// <summary>
        /// Creates the feedback control once; iTickedUsers comes from ExamDeploySent, or is null
        /// when feedback is reopened from the task selector.
        /// </summary>
        private void createFeedbackCtrl(List<string> iTickedUsers)
        {
            if (feedbackctl == null)
            {
                feedbackctl = new FeedbackCtrl(_clientShell, iTickedUsers, lblInformation);
                feedbackctl.Dock = DockStyle.Fill;
                feedbackctl.closeFeedbackControl += new System.EventHandler(feedbackctl_closeFeedbackControl);

                feedbackctl.EndExam += new System.EventHandler(feedbackctrl_CloseExam);
                // The client shell is given the same instance so it can reach the feedback control
                // while it lives; closeFeedbackWindow clears that reference.
                if (_clientShell != null)
                    _clientShell.feedbackctl = feedbackctl;


            }
        }
        /// <summary>
        /// A running exam keeps its feedback control alive; otherwise events are unhooked, the
        /// shell reference cleared, the control shut down and disposed, and a garbage collection
        /// forced.
        /// </summary>
        private void closeFeedbackWindow()
        {
            if (feedbackctl != null && !feedbackctl.examInProgress)
            {
                feedbackctl.closeFeedbackControl -= new System.EventHandler(feedbackctl_closeFeedbackControl);
                feedbackctl.EndExam -= new System.EventHandler(feedbackctrl_CloseExam);
                if (_clientShell != null)
                    _clientShell.feedbackctl = null;
                feedbackctl.shutdown();
                feedbackctl.Dispose();
                feedbackctl = null;
                GC.Collect();
            }
        }
        /// <summary>
        /// Builds the properties panel only if none exists, so while one is open a different exam
        /// passed in is ignored and the existing panel is reused.
        /// </summary>
        private void createExamEditPanel(ExamDetail ex)
        {
            if (pnlExamProperties == null)
            {
                pnlExamProperties = new examlib.ExamEditPanel(ex, _massStore);
                pnlExamProperties.Dock = DockStyle.Fill;
                pnlExamProperties.BringToFront();
                pnlExamProperties.evFinish += new System.EventHandler(pnlExamProperties_evFinish);
               
            }
        }
        /// <summary>
        /// Can be reached from a pool thread through RefreshExamShowEAndQSelector; Invoke is
        /// synchronous, so the panel is gone before that worker goes on to refresh the exam.
        /// </summary>
        private void closeExamEditPanel()
        {
            if (pnlExamProperties == null)
                return;
            if (pnlExamProperties.InvokeRequired)
            {
                pnlExamProperties.Invoke(new delEmpty(closeExamEditPanel));
            }
            else
            {
                pnlExamProperties.evFinish -= new System.EventHandler(pnlExamProperties_evFinish);
                pnlExamProperties.Dispose();
                pnlExamProperties = null;
            }
        }
        /// <summary>
        /// Builds the deploy control once and listens for its deployed event, which is forwarded as
        /// evDeploy.
        /// </summary>
        private void createDeployExamCtrl()
        {
            if (ctrlDeploy == null)
            {
                ctrlDeploy = new DeployExamCtrl(this, _clientShell);
                ctrlDeploy.Dock = DockStyle.Fill;
                ctrlDeploy.evDeployed += new System.EventHandler(ctrlDeploy_evDeployed);
            }
        }
        /// <summary>
        /// Unhooks and disposes the deploy control; safe to call when none exists.
        /// </summary>
        private void closeDeployExamCtrl()
        {
            if (ctrlDeploy != null)
            {
                ctrlDeploy.evDeployed -= new System.EventHandler(ctrlDeploy_evDeployed);
                ctrlDeploy.Dispose();
                ctrlDeploy = null;
            }
        }
        /// <summary>
        /// Builds the task selector once and subscribes to its three task events: feedback, deploy
        /// and edit.
        /// </summary>
        private void CreateSelectTaskWindow()
        {
            if (ctrlSelectTask == null)
            {
                ctrlSelectTask = new SelectTaskCtrl(_clientShell, this,_standAlone);
                ctrlSelectTask.Dock = DockStyle.Fill;
                ctrlSelectTask.evShowFeedback += new System.EventHandler(ctrlSelectTask_evShowFeedback);
                ctrlSelectTask.evDeployExam += new System.EventHandler(ctrlSelectTask_evDeployExam);
                ctrlSelectTask.evEditExam += new System.EventHandler(ctrlSelectTask_evEditExam);
            }

        }
        /// <summary>
        /// Every event wired in CreateSelectTaskWindow is removed here before disposal, so a
        /// disposed selector cannot call back into this form.
        /// </summary>
        private void CloseSelectTaskCtrl()
        {
            if (ctrlSelectTask != null)
            {
                ctrlSelectTask.evShowFeedback -= new System.EventHandler(ctrlSelectTask_evShowFeedback);
                ctrlSelectTask.evDeployExam -= new System.EventHandler(ctrlSelectTask_evDeployExam);
                ctrlSelectTask.evEditExam -= new System.EventHandler(ctrlSelectTask_evEditExam);
                ctrlSelectTask.Dispose();
                ctrlSelectTask = null;
            }
        }
        /// <summary>
        /// Centres the wait form using panelDynamic's size with integer division: a 947-wide panel
        /// and a 300-wide form give x = 473 - 150 = 323. It is shown modeless and owned by this
        /// form, and StartEditor closes it.
        /// </summary>
        private void createPleaseWaitForm()
        {
            waitFrm = new FrmPleaseWait();
            waitFrm.Location = new System.Drawing.Point(panelDynamic.Width / 2 - waitFrm.Width / 2, panelDynamic.Height / 2 - waitFrm.Height / 2);
            waitFrm.BringToFront();
            waitFrm.Show(this);

        }
        /// <summary>
        /// Disposes the wait form if one is showing; StartEditor calls this even when no wait form
        /// exists.
        /// </summary>
        private void closePleaseWaitForm()
        {
            if (waitFrm != null)
            {
                waitFrm.Dispose();
                waitFrm = null;
            }
        }
        /// <summary>
        /// Builds the exam and question selector once, over whatever _massStore holds at that
        /// moment (null in stand-alone mode until a store is loaded), and creates the two refresh
        /// callbacks with it.
        /// </summary>
        private void createExamAndQuestSelector()
        {
            if (ctrlSelector == null)
            {
                ctrlSelector = new ExamAndQuestionSelector(_massStore);
                if (_standAlone)
                    ctrlSelector.massStoreLoad += new EventHandler(ctrlSelector_massStoreLoad);
                ctrlSelector.Dock = DockStyle.Fill;
                ctrlSelector.BringToFront();
                ctrlSelector.evAddQuestion += new System.EventHandler(ctrlSelector_evAddQuestion);
                ctrlSelector.evDeleteQuestion += new System.EventHandler(ctrlSelector_evDeleteQuestion);
                ctrlSelector.evEditExam += new System.EventHandler(ctrlSelector_evEditExam);
                ctrlSelector.evEditQuestion += new System.EventHandler(ctrlSelector_evEditQuestion);
                ctrlSelector.ExportExam += new System.EventHandler(ctrlSelector_ExportExam);
                event_SelectorRefreshExamTree = new System.EventHandler(CurrentExam_evExamHasBeenUpdatedInStore);
                Event_selectorRefreshQuestion = new System.EventHandler(q_evQuestionHasBeenUpdatedInStore);

            }
        }
        /// <summary>
        /// Unhooks exactly the events wired in createExamAndQuestSelector, disposes the selector
        /// and drops the refresh callbacks, so later saves run without a tree refresh.
        /// </summary>
        private void CloseExamAndQuestSelHandlers()
        {
            if (ctrlSelector != null)
            {
                if (_standAlone)
                    ctrlSelector.massStoreLoad -= new EventHandler(this.ctrlSelector_massStoreLoad);
                
                ctrlSelector.evAddQuestion -= new System.EventHandler(ctrlSelector_evAddQuestion);
                ctrlSelector.evDeleteQuestion -= new System.EventHandler(ctrlSelector_evDeleteQuestion);
                ctrlSelector.evEditExam -= new System.EventHandler(ctrlSelector_evEditExam);
                ctrlSelector.evEditQuestion -= new System.EventHandler(ctrlSelector_evEditQuestion);
                ctrlSelector.ExportExam -= new System.EventHandler(ctrlSelector_ExportExam);
                ctrlSelector.Dispose();
                ctrlSelector = null;
                event_SelectorRefreshExamTree = null;
                Event_selectorRefreshQuestion = null;
            }
        }
        /// <summary>
        /// Builds the question-type selector once and listens for the chosen question.
        /// </summary>
        private void createQuestTypeSelector()
        {
            if (questSelector == null)
            {
                questSelector = new QuestionTypeSelector(_massStore, _clientShell,this);
                questSelector.Dock = DockStyle.Fill;
                questSelector.QuestionSelected += new System.EventHandler(questSelector_QuestionSelected);
            }
        }
        /// <summary>
        /// Unhooks and disposes the question-type selector; safe to call when none exists.
        /// </summary>
        private void closeQuestTypeSelector()
        {
            if (questSelector != null)
            {
                questSelector.QuestionSelected -= new System.EventHandler(questSelector_QuestionSelected);
                questSelector.Dispose();
                questSelector = null;
            }
        }

        /// <summary>
        /// Callable from a pool thread: it re-posts itself to the UI thread before creating the
        /// properties panel and switching to the ExamProperties stage.
        /// </summary>
        private void showExamEditor(ExamDetail ex)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delExamParam(showExamEditor), ex);
                return;
            }
           
            createExamEditPanel(ex);
            SetWizardStateAndHeaderHelpText(WizardStage.ExamProperties, new Control[] { pnlExamProperties });
        }

        /// <summary>
        /// Pool-thread work for the No answer in ctrlSelector_evEditExam: reload the exam from the
        /// store to drop the edits, then open the properties editor on it.
        /// </summary>
        private void RefreshExamDisplayExamEdit(object objExam)
        {
            RefreshExam(objExam);
            showExamEditor((ExamDetail)objExam);
        }
        /// <summary>
        /// Reloads the exam with the same ID from the store and redraws the exam tree if the
        /// selector exists; it runs on whichever thread calls it.
        /// </summary>
        private void RefreshExam(object objExam)
        {
            ExamDetail ex = (ExamDetail)objExam;
            _massStore.refreshExam(ex.GetID());
            if(ctrlSelector != null)
                ctrlSelector.refreshExamTree();
        }
        /// <summary>
        /// Pool-thread work for the No answer when leaving exam properties: close the panel on the
        /// UI thread, reload the exam, then show the selector.
        /// </summary>
        private void RefreshExamShowEAndQSelector(object objExam)
            {
            closeExamEditPanel();
            RefreshExam(objExam);
            showExamAndQuestionSelector();
        }
        /// <summary>
        /// Pool-thread work that reloads one question by ID to discard edits, redraws the question
        /// list and shows the selector.
        /// </summary>
        private void GetRefreshedQList(object objQuest)
        {
            Question q = (Question)objQuest;
            _massStore.refreshQuestion(q.GetID());
            if (ctrlSelector != null)
            {
                ctrlSelector.UpdateQuestionDisplay();
            }
            showExamAndQuestionSelector();
        }
        /// <summary>
        /// Callable from any thread; it re-posts itself to the UI thread before creating the
        /// selector and switching stage.
        /// </summary>
        private void showExamAndQuestionSelector()
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delEmpty(showExamAndQuestionSelector));
                return;
            }
            createExamAndQuestSelector();
            SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new Control[] { ctrlSelector });
        }

        /// <summary>
        /// The selector raises this with the store as the sender; only a ClientExamMassStore is
        /// accepted, and it becomes the store used by the editor steps.
        /// </summary>
        void ctrlSelector_massStoreLoad(object massStore, EventArgs e)
        {
            if (massStore is ClientExamMassStore)
            {
                _massStore = (ClientExamMassStore)massStore;
                updateInfoLabel(ClientShell.getLanguagePhrase("Please Add / Select an Exam, Then Add / Select a Question") + "\r\n" + ClientShell.getLanguagePhrase("(You can Drag Questions to re-order them)"));
            }
        }
        /// <summary>
        /// Sets the header text, marshalling synchronously to the UI thread when called from
        /// elsewhere.
        /// </summary>
        private void updateInfoLabel(string text)
        {
            if (lblInformation.InvokeRequired)
            {
                lblInformation.Invoke(new TaltetraCommon.clsUtils.delString(updateInfoLabel), text);
                return;
            }
            lblInformation.Text = text;
        }

        /// <summary>
        /// uint.MaxValue means no exam is chosen for export; exportImportStart runs before the work
        /// is queued and ThreadedExportExam calls exportImportEnd when it finishes.
        /// </summary>
        void ctrlSelector_ExportExam(object sender, EventArgs e)
        {
            if (ctrlSelector.examToExport != uint.MaxValue)
            {
                ctrlSelector.exportImportStart();
                ThreadPool.QueueUserWorkItem(ThreadedExportExam, ctrlSelector.examToExport);
            }
        }

        /// <summary>
        /// Pool-thread export: get the exam's files at storeLocation (only with a client shell),
        /// ask for a target folder, copy the files into a subfolder named after the exam, then
        /// delete the source folder. Choosing no folder deletes the source folder instead.
        /// </summary>
        private void ThreadedExportExam(object obj)
        {
            if (obj is uint)
            {
                string storeLocation = _clientShell != null ? _clientShell.GetWholeExamToExport((uint)obj) : null;

                utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.DEBUG, "exam export Opening FolderDialog saved to={0}", storeLocation);
                try
                {
                    string path = null;
                    if (_clientShell != null)
                        path = (string)_clientShell.Impersonate("User_SelectFolder");
                    else
                        path=ClientShell.showFileDialog(this, "User_SelectFolder", ClientShell.getLanguagePhrase("Please Select a Folder to export the exam to"));
                    if (!string.IsNullOrEmpty(path))
                    {
                        string stSuccessfulExportMessage, stTitle;
                        try
                        {
                            // The separator is appended once before the exam name: a chosen
                            // "D:\Exports" with exam "Math" becomes "D:\Exports\Math\".
                            if (!path.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
                                path += System.IO.Path.DirectorySeparatorChar;
                            path += _massStore.getExam(ctrlSelector.examToExport).Name + System.IO.Path.DirectorySeparatorChar;
                            //check copying
                            bool bExportCopy = false;

                            // Creating the folder and copying run under the impersonation helper,
                            // which is undone in finally even if the copy throws; deleting the
                            // source happens afterwards, outside it.
                            object impersonation = ClientShell.imperosonateIfneeded();
                            try
                            {
                                if (!System.IO.Directory.Exists(path))
                                    System.IO.Directory.CreateDirectory(path);

                                // If the target already is the store location nothing is copied,
                                // and bExportCopy stays false so the source folder is kept.
                                if (!path.Equals(storeLocation))
                                {
                                    LanviRo.clsUtils.CopyFilesRecursively(new System.IO.DirectoryInfo(storeLocation), new System.IO.DirectoryInfo(path));
                                    bExportCopy = true;
                                }
                            }
                            finally
                            {
                                ClientShell.unimperosonateIfneeded(impersonation);
                            }
                            if (bExportCopy)
                            {
                                System.IO.Directory.Delete(storeLocation, true);
                            }

                            stSuccessfulExportMessage = ClientShell.getLanguagePhrase("Successfully Exported Exam");
                            stTitle = ClientShell.getLanguagePhrase("Success");
                        }
                        catch (Exception e)
                        {
                            utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.WARN, "exam export error on copying to user defined directory={0} error={1}", path, e.ToString());
                            stSuccessfulExportMessage = ClientShell.getLanguagePhrase("Error while Exporting Exam");
                            stTitle = ClientShell.getLanguagePhrase("Error");
                        }
                        // Runs on the pool thread; showMessageBox marshals to the UI thread and
                        // blocks this worker until the box is closed.
                        showMessageBox(stSuccessfulExportMessage, stTitle);

                    }
                    else
                    {

                        // No folder chosen: the exported files are removed from storeLocation.
                        System.IO.Directory.Delete(storeLocation, true);

                    }
                }
                catch (Exception e)
                {
                    utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.DEBUG, "exception with FolderDialog finished ex=" + e.ToString());
                }
                ctrlSelector.exportImportEnd(_clientShell != null);
                utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.DEBUG, "export FolderDialog finished");
            }
        }

        /// <summary>
        /// Shows a message box on the UI thread; Invoke is synchronous, so a calling worker waits
        /// for the user to dismiss it.
        /// </summary>
        internal void showMessageBox(string text, string caption)
        {
            if (this.InvokeRequired)
            {
                this.Invoke(new delStringString(showMessageBox), new object[] { text, caption });
                return;
            }
            DevComponents.DotNetBar.MessageBoxEx.Show(this, text, caption);
        }

        /// <summary>
        /// Editing from the task selector: in stand-alone mode the editor opens with no store until
        /// the user opens or creates an exam file; otherwise a wait form is shown until the host
        /// calls StartEditor with a loaded store.
        /// </summary>
        private void ctrlSelectTask_evEditExam(object sender, EventArgs e)
        {
            if (sender is SelectTaskCtrl)
            {
                CloseSelectTaskCtrl();
                if (_standAlone)
                {
                    StartEditor(null);
                    lblInformation.Text = ClientShell.getLanguagePhrase("Please click 'Open' to open an exported Exam File, or 'New' to define a new Exam File");
                }
                else
                    createPleaseWaitForm();
            }
        }

        /// <summary>
        /// Replaces the task selector with the deploy control, re-posting to the UI thread first if
        /// needed.
        /// </summary>
        private void ctrlSelectTask_evDeployExam(object sender, EventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(ctrlSelectTask_evDeployExam), new object[] { sender, e });
                return;
            }

            if (sender is SelectTaskCtrl)
            {
                CloseSelectTaskCtrl();
                createDeployExamCtrl();
                SetWizardStateAndHeaderHelpText(WizardStage.DeployExam, new Control[] { ctrlDeploy });
            }
        }

        /// <summary>
        /// Re-posts to the UI thread, then shows feedback, reusing an existing feedback control if
        /// one survived an earlier Back.
        /// </summary>
        private void ctrlSelectTask_evShowFeedback(object sender, EventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(ctrlSelectTask_evShowFeedback), new object[] { sender, e });
                return;
            }
            //for recalling an already deployed exam (if you exited out of the feedback)
            if (feedbackctl != null)
            {
                SetWizardStateAndHeaderHelpText(WizardStage.ExamDeployed, new Control[] { feedbackctl });
                closeDeployExamCtrl();
            }
            else 
            {
                CloseSelectTaskCtrl();
                createFeedbackCtrl(null);
                SetWizardStateAndHeaderHelpText(WizardStage.ExamDeployed, new Control[] { feedbackctl });
            }
        }
        /// <summary>
        /// Forwards the deploy control's result as evDeploy carrying the exam to deploy; the wizard
        /// itself does not change stage here.
        /// </summary>
        private void ctrlDeploy_evDeployed(object sender, EventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(ctrlDeploy_evDeployed), new object[] { sender, e });
                return;
            }
            if (ctrlDeploy != null && evDeploy != null)
            {
                evDeploy(this, new DeployEventArgs(ctrlDeploy.examToDeploy));                
            }
        }
        /// <summary>
        /// Raised with DeployEventArgs for the exam chosen in the deploy control; cleared when the
        /// form closes.
        /// </summary>
        public event delObjDeployeventargs evDeploy;
        /// <summary>
        /// Public entry that opens the exam and question selector over the given store (null in
        /// stand-alone mode) and removes any wait form; it re-posts itself to the UI thread.
        /// </summary>
        public void StartEditor(ClientExamMassStore ClientMassStore)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new System.Action<ClientExamMassStore>(StartEditor), ClientMassStore);
                return;
            }
            _massStore = ClientMassStore;
            createExamAndQuestSelector();
            SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new Control[] { ctrlSelector });
            closePleaseWaitForm();
        }


        /// <summary>
        /// Opens exam properties for the stored exam the selector points at, or for the temporary
        /// exam when none is selected. A changed exam prompts first: Yes saves and continues, No
        /// reloads on a pool thread which then opens the editor, Cancel does nothing.
        /// </summary>
        private void ctrlSelector_evEditExam(object sender, EventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(ctrlSelector_evEditExam), new object[] { sender, e });
                return;
            }

                uint uiExamID = ctrlSelector.uiExamProperties;
            ExamDetail ex = null;
                if (uiExamID != uint.MaxValue)
            {
                ex = _massStore.getExam(uiExamID);
                }
                else
                {
                ex = _massStore.GetTmpExam();
                }
            if (ex != null)
            {
                if (ex.changed)
                {

                    MessageResult mr = MessageBox2Btns.Show(this, ClientShell.getLanguagePhrase("Do you want to Save your changes?"), "Taltetra - " + ClientShell.getLanguagePhrase("Save Exam"), ClientShell.getLanguagePhrase("Yes"), ClientShell.getLanguagePhrase("No"), true);
                    if (mr == MessageResult.btnReturn1)
                    {
                        // Yes saves ctrlSelector.examCurrent, while the exam passed to
                        // showExamEditor below is the one looked up from the store.
                        ctrlSelector.examCurrent.UpdateExamInStoreUIThreadSafe(null);
                    }
                    else if (mr == MessageResult.Cancel)
                        return;
                    else
                    {
                        ThreadPool.QueueUserWorkItem(RefreshExamDisplayExamEdit, ctrlSelector.examCurrent);
                        return;
                    }

                }
                showExamEditor(ex);
            }
            
        }

        /// <summary>
        /// Finishing exam properties saves the stored exam with a tree refresh, or adds the
        /// temporary exam through ThreadedAddExam; the selector is shown before the panel is
        /// disposed.
        /// </summary>
        private void pnlExamProperties_evFinish(object sender, EventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(pnlExamProperties_evFinish), new object[] { sender, e });
                return;
            }

            uint UiExamID = ctrlSelector.uiExamProperties;
            if (UiExamID != uint.MaxValue)
            {
                _massStore.getExam(UiExamID).UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
            }
            else if (_massStore.HasTmpExam())
            {
                ExamDetail tmpex = _massStore.GetTmpExam();
                _massStore.resetTmpExam();
                ThreadPool.QueueUserWorkItem(ThreadedAddExam, tmpex);
            }
            SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new Control[] { ctrlSelector });
            closeExamEditPanel();
        }

        /// <summary>
        /// Pool-thread add: the store creates a new exam and its ID is copied onto the edited exam,
        /// which is then written back under that ID and saved with a tree refresh. A null result or
        /// an ID of uint.MaxValue saves nothing.
        /// </summary>
        private void ThreadedAddExam(object examObj)
        {
            ExamDetail ex = examObj as ExamDetail;
            if (ex != null)
            {
                ExamDetail exNew = _massStore.AddExam();
                if ((exNew != null) && (exNew.GetID() != uint.MaxValue))
                {
                    ex.SetID(exNew.GetID());
                    ex.updateMeInStore();
                    ex.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
                }
            }
        }

        /// <summary>
        /// Save callback for exams: redraws the exam tree if the selector still exists.
        /// </summary>
        void CurrentExam_evExamHasBeenUpdatedInStore(object sender, EventArgs e)
        {
            if (ctrlSelector != null)
            {
                ctrlSelector.refreshExamTree();
            }
        }

        /// <summary>
        /// Fills a form-sized rectangle with the theme's dark background colour; the brush is
        /// released by the using block.
        /// </summary>
        private void pTemp_Paint(object sender, PaintEventArgs e)
        {
            using (System.Drawing.Brush br = new System.Drawing.SolidBrush(Theme.DarkBackColour))
                e.Graphics.FillRectangle(br, 0, 0, this.Width, this.Height);
        }

        /// <summary>
        /// Re-posts to the UI thread, then shows the question-type selector.
        /// </summary>
        void ctrlSelector_evAddQuestion(object sender, EventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(ctrlSelector_evAddQuestion), new object[] { sender, e });
                return;
            }
            utils.Log.LogMessage("Exam.client.designer", utils.LogLevel.DEBG, "Add Question");
            createQuestTypeSelector();
            SetWizardStateAndHeaderHelpText(WizardStage.AddQuestionSelector, new Control[] { questSelector });
        }

        /// <summary>
        /// Appends the chosen question at the end of the current exam, saves the exam and opens the
        /// editor on it. With 3 questions the new one goes in at position 3, the count becomes 4,
        /// and the editor opens position 3.
        /// </summary>
        void questSelector_QuestionSelected(object sender, EventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(questSelector_QuestionSelected), new object[] { sender, e });
                return;
            }
            utils.Log.LogMessage("Exam.client.designer", utils.LogLevel.DEBG, "Question Selected");
            Question questToAdd = questSelector.SelectedQuestion;
            // The panel is emptied before the exam is changed; the editor or the error path
            // decides what shows next.
            panelDynamic.Controls.Clear();
            if (ctrlSelector != null)
            {
                if (ctrlSelector.examCurrent != null)
                {
                    ctrlSelector.examCurrent.AddQuestion(questToAdd, ctrlSelector.examCurrent.GetNumberOfQuestions());
                    ctrlSelector.examCurrent.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
                    ctrlSelector.UpdateQuestionDisplay();
                    displayQuestionInEdit(ctrlSelector.examCurrent.GetNumberOfQuestions() - 1);
                }
                else
                {
                    
                    DevComponents.DotNetBar.MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("There was an error attaching the new question to an exam, Please exit exam and try again."), ClientShell.getLanguagePhrase("Error adding question"));
                    utils.Log.LogMessage("exam.client.examwizardwindow", utils.LogLevel.TRACE, "no Exam to add new question to stack=\n{0}", Environment.StackTrace);
                    //remove from QuestionList.
                    ThreadPool.QueueUserWorkItem((example) => { removeQuestionThreaded(questToAdd.GetID()); } );
                }
            }
            // The type selector is disposed on both paths, after the panel was already cleared
            // above.
            closeQuestTypeSelector();
        }
        /// <summary>
        /// Removes one question from the store by ID; runs on a pool thread.
        /// </summary>
        private void removeQuestionThreaded(uint id)
        {
            _massStore.removeQuestion(id);
        }

        /// <summary>
        /// -1 means no question is chosen for editing.
        /// </summary>
        void ctrlSelector_evEditQuestion(object sender, EventArgs e)
        {
            if (ctrlSelector.iQuestionToEdit != -1)
                displayQuestionInEdit(ctrlSelector.iQuestionToEdit);
        }

        /// <summary>
        /// Position and exam are captured now, at click time, because the pool thread runs later
        /// and the selector may have moved on.
        /// </summary>
        void ctrlSelector_evDeleteQuestion(object sender, EventArgs e)
        {
            ThreadPool.QueueUserWorkItem(ThreadedRemoveQuestionFromMassStore, 
                new object[]
                {
                    ctrlSelector.iQuestionToDelete,
                    ctrlSelector.examCurrent
                });
        }
        /// <summary>
        /// Checks the packed arguments, then reads the question's ID before removing it from the
        /// exam, since the position no longer points at it afterwards. It removes from the exam,
        /// then the store, saves the exam, and refreshes the list on the UI thread.
        /// </summary>
        private void ThreadedRemoveQuestionFromMassStore(object obj)
        {
            object[] ohandle = obj as object[];
            if (ohandle != null && ohandle.Length == 2 && ohandle[0] is int)
            {
                int ipos = (int)ohandle[0];
                ExamDetail ex = ohandle[1] as ExamDetail;
                if (ex != null)
                {
                    uint id = ex.GetQuestion(ipos).GetID();
                    ex.RemoveQuestionAtPos(ipos);
                    _massStore.removeQuestion(id);
                    ex.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
                    updateCtrlSelectorDisplay(id);
                }
            }
        }
        /// <summary>
        /// The argument is not used; it only lets the method fit System.Action&lt;object&gt; for
        /// BeginInvoke.
        /// </summary>
        private void updateCtrlSelectorDisplay(object oDummy)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new System.Action<object>(updateCtrlSelectorDisplay), oDummy);
                return;
            }
            ctrlSelector.UpdateQuestionDisplay();
        }
        /// <summary>
        /// questID is a position in the current exam (callers pass iQuestionToEdit or count - 1); a
        /// new editor is built for it on every call and shown as the EditExamQuestion stage.
        /// </summary>
        private void displayQuestionInEdit(int questID)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new System.Action<int>(displayQuestionInEdit), questID);
                return;
            }  
            questionWizard = new QuestionEditWizard(ctrlSelector.examCurrent, questID, lblInformation);
            questionWizard.Dock = DockStyle.Fill;
            questionWizard.SaveAndExitEvent += new System.EventHandler(btnEndQuestionEdit_Click);
            SetWizardStateAndHeaderHelpText(WizardStage.EditExamQuestion, new Control[] { questionWizard });
        }

        /// <summary>
        /// Save and exit from the question editor: the question and exam are always saved first,
        /// then validated. Here bExit true means leave the editor, which happens when validation
        /// passes or the user agrees to exit anyway; the existing selector instance is shown again.
        /// </summary>
        void btnEndQuestionEdit_Click(object sender, EventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(btnEndQuestionEdit_Click), new object[] { sender, e });
                return;
            }
            ExamDetail exam = questionWizard._exam;
            Question curQ = questionWizard._curQuestion;
            // Without a current question there is nothing to save and the editor stays open.
            if (curQ == null)
                return;
            curQ.UpdateQuestionInStoreUIThreadSafe(Event_selectorRefreshQuestion);
            exam.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);

            bool bExit = false;
            ValidateResult vr = curQ.Validate();
            if (vr != ValidateResult.Good)
            {
                string sMSgBX = "";
                switch (vr)
                {
                    case ValidateResult.MissingAnAnswer:
                        sMSgBX = ClientShell.getLanguagePhrase("There are not enough answers for the question type.");
                        break;
                    case ValidateResult.MissingCorrectAnswer:
                        sMSgBX = ClientShell.getLanguagePhrase("There are no Correct Answers Defined and MarkLater is Not checked,");
                        break;
                    case ValidateResult.MissingQuestionText:
                        sMSgBX = ClientShell.getLanguagePhrase("There is no Question Text");
                        break;
                }
                // On Yes the editor is torn down below; any other answer leaves it open with its
                // saved, invalid question.
                DialogResult dr = DevComponents.DotNetBar.MessageBoxEx.Show(this, sMSgBX + " - " + ClientShell.getLanguagePhrase("Would you like to exit editing anyway?"), ClientShell.getLanguagePhrase("Question is Not Deployable"), MessageBoxButtons.YesNo);
                if (dr == DialogResult.Yes)
                    bExit = true;
            }
            else
                bExit = true;
            if (bExit)
            {
                if (questionWizard != null)
                {
                    questionWizard.SaveAndExitEvent -= new System.EventHandler(btnEndQuestionEdit_Click);
                    questionWizard.ControlShutDown();
                    if(!questionWizard.IsDisposed)
                        questionWizard.Dispose();
                    questionWizard = null;
                }

                SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new Control[] { ctrlSelector });
            }
        }

        /// <summary>
        /// Save callback for questions: redraws the question list if the selector still exists.
        /// </summary>
        void q_evQuestionHasBeenUpdatedInStore(object sender, EventArgs e)
        {
            if (ctrlSelector != null)
            {
                ctrlSelector.UpdateQuestionDisplay();
            }
        }

        #region StateMachine
        /// <summary>
        /// Stages of the wizard; SetWizardStateAndHeaderHelpText gives each one a help text and
        /// goBackAStep picks its back target.
        /// </summary>
        public enum WizardStage {Undefined, SelectTask, ExamAndQuestionSelector, AddQuestionSelector, AddExistingQuestion,GradeEdit,ExamProperties,DeployExam,ExamDeployed,EditExamQuestion}

        /// <summary>
        /// Public entry after an exam has been sent: it replaces the deploy control with feedback
        /// for the ticked users, re-posting to the UI thread first.
        /// </summary>
        public void ExamDeploySent(List<string> iTickedUsers)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delListstring(ExamDeploySent), iTickedUsers);
                return;
            }

            closeDeployExamCtrl();
            createFeedbackCtrl(iTickedUsers);
            SetWizardStateAndHeaderHelpText(WizardStage.ExamDeployed, new Control[] { feedbackctl });

        }

        /// <summary>
        /// Closing the feedback control is treated exactly like pressing Back.
        /// </summary>
        private void feedbackctl_closeFeedbackControl(object sender, EventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(feedbackctl_closeFeedbackControl), new object[] { sender,e });
                return;
            }
            this.btnBACK_Click(sender, e);
        }

        /// <summary>
        /// Only place that changes the stage: it empties panelDynamic, sets the header text and
        /// Back visibility, and adds the given controls. Removed controls are not disposed here;
        /// the close methods do that. It re-posts to the UI thread when needed.
        /// </summary>
        public void SetWizardStateAndHeaderHelpText(WizardStage State, System.Windows.Forms.Control[] CurrentControls)
        {
            if (panelDynamic.InvokeRequired)
            {
                panelDynamic.BeginInvoke(new delSetWizardStateAndHeaderHelpText(SetWizardStateAndHeaderHelpText), State, CurrentControls);
                return;
            }
            panelDynamic.SuspendLayout();


            panelDynamic.Controls.Clear();
            state = State;
            string sHelpContext = "";
            switch (state)
            {
                case WizardStage.AddExistingQuestion:
                    sHelpContext = ClientShell.getLanguagePhrase("Please select a question to add");
                    break;
                case WizardStage.AddQuestionSelector:
                    sHelpContext = ClientShell.getLanguagePhrase("Please select the type of question to add, or Click 'ExistingQuestion' to select one from all current questions.");
                    break;
                case WizardStage.DeployExam:
                    sHelpContext = ClientShell.getLanguagePhrase("Select an exam to send and hit deploy. It will be sent to all ticked users.");
                    break;
                case WizardStage.EditExamQuestion:
                    sHelpContext = ClientShell.getLanguagePhrase("Edit the question and answer panels. Hit preview to see how it will look to the user");
                    break;
                case WizardStage.ExamAndQuestionSelector:
                    sHelpContext = ClientShell.getLanguagePhrase("Please Add / Select an Exam, Then Add / Select a Question") + "\r\n" + ClientShell.getLanguagePhrase("(You can Drag Questions to re-order them)");
                    break;
                case WizardStage.ExamDeployed:
                    sHelpContext = ClientShell.getLanguagePhrase("Exam in Progress.");
                    break;
                case WizardStage.ExamProperties:
                    sHelpContext = ClientShell.getLanguagePhrase("Change the properties of this exam");
                    break;
                case WizardStage.GradeEdit:
                    sHelpContext = ClientShell.getLanguagePhrase("Change the Grades and boundaries");
                    break;
                case WizardStage.SelectTask:
                    sHelpContext = ClientShell.getLanguagePhrase("Select which Task you wish to perform");
                    break;
                case WizardStage.Undefined:
                    sHelpContext = ClientShell.getLanguagePhrase("Exam System");
                    break;
            }
            lblInformation.Text = sHelpContext;
            // Back is hidden on the first stage and on Undefined, where goBackAStep would close
            // the window.
            btnBACK.Visible = (state != WizardStage.SelectTask && state != WizardStage.Undefined);
            CurrentWizardControls = CurrentControls;
            if (CurrentControls != null)
            {
                // Null adds nothing and leaves the panel empty; CurrentWizardControls still
                // records the null.
                panelDynamic.Controls.AddRange(CurrentControls);
                foreach (Control cntrl in CurrentControls)
                {
                    // Reading Handle makes sure each control's window handle exists, so its own
                    // Invoke and InvokeRequired work from other threads.
                    IntPtr h = cntrl.Handle;
                    cntrl.BringToFront();
                }
            }
            panelDynamic.ResumeLayout();
        }

        private void ExamWizardWindow_FormClosing(object sender, FormClosingEventArgs e)
        {
            //close down all areas because the Editor didn't correctly reset before, the editor still thought it was open
            //while opening it again.
            closingForm = true;
            // Walks back one stage at a time until the first stage; a true result (question editor
            // kept open) stops the walk early.
            while(state != WizardStage.SelectTask && state!= WizardStage.Undefined)
            {
                if (goBackAStep())
                    break;
            }
            // A running exam in hosted mode cancels the close: the flag is reset, feedback is
            // shown again and the user is told to end the exam first.
            if (!_standAlone && feedbackctl != null && feedbackctl.examInProgress)
            {
                closingForm = false;
                e.Cancel = true;
                SetWizardStateAndHeaderHelpText(WizardStage.ExamDeployed, new Control[] { feedbackctl });
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("Exam in Progress."), ClientShell.getLanguagePhrase("please click End Exam to be able to close."), MessageBoxButtons.OK);
            }
            else
            {
                // When the close goes ahead, the shared mass store is cleared and evDeploy
                // subscribers are dropped.
                ClientExamMassStore.ClearMassStore();
                evDeploy = null;
            }
        }
        #endregion

        /// <summary>
        /// Disposes designer components, then the base form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout: a 69-pixel header docked at the top, holding the 40-pixel Back button
        /// on the left and the help label filling the rest, above panelDynamic filling the
        /// remaining client area; the constructor later overrides the title and icon set here.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ExamWizardWindow));
            this.pnlHeader = new DevComponents.DotNetBar.PanelEx();
            this.lblInformation = new DevComponents.DotNetBar.LabelX();
            this.btnBACK = new DevComponents.DotNetBar.ButtonX();
            this.panelDynamic = new DevComponents.DotNetBar.PanelEx();
            this.pnlHeader.SuspendLayout();
            this.SuspendLayout();
            // 
            // pnlHeader
            // 
            this.pnlHeader.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.pnlHeader.CanvasColor = System.Drawing.SystemColors.Control;
            this.pnlHeader.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.pnlHeader.Controls.Add(this.lblInformation);
            this.pnlHeader.Controls.Add(this.btnBACK);
            this.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top;
            this.pnlHeader.Location = new System.Drawing.Point(0, 0);
            this.pnlHeader.Name = "pnlHeader";
            this.pnlHeader.Size = new System.Drawing.Size(947, 69);
            this.pnlHeader.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.pnlHeader.Style.BackColor1.Color = System.Drawing.Color.White;
            this.pnlHeader.Style.BackColor2.Color = System.Drawing.Color.White;
            this.pnlHeader.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.Tile;
            this.pnlHeader.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.pnlHeader.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.pnlHeader.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.pnlHeader.Style.GradientAngle = 90;
            this.pnlHeader.TabIndex = 27;
            // 
            // lblInformation
            // 
            this.lblInformation.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblInformation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblInformation.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblInformation.Location = new System.Drawing.Point(40, 0);
            this.lblInformation.Name = "lblInformation";
            this.lblInformation.PaddingLeft = 20;
            this.lblInformation.PaddingRight = 20;
            this.lblInformation.Size = new System.Drawing.Size(907, 69);
            this.lblInformation.TabIndex = 0;
            this.lblInformation.Text = "lblInformation";
            this.lblInformation.WordWrap = true;
            // 
            // btnBACK
            // 
            this.btnBACK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnBACK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnBACK.Dock = System.Windows.Forms.DockStyle.Left;
            this.btnBACK.Image = ClientExam.Properties.Resources.previous;
            this.btnBACK.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btnBACK.Location = new System.Drawing.Point(0, 0);
            this.btnBACK.Name = "btnBACK";
            this.btnBACK.Size = new System.Drawing.Size(40, 69);
            this.btnBACK.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnBACK.TabIndex = 2;
            // 
            // panelDynamic
            // 
            this.panelDynamic.CanvasColor = System.Drawing.SystemColors.Control;
            this.panelDynamic.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.panelDynamic.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelDynamic.Location = new System.Drawing.Point(0, 69);
            this.panelDynamic.Name = "panelDynamic";
            this.panelDynamic.Size = new System.Drawing.Size(947, 537);
            this.panelDynamic.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.panelDynamic.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.panelDynamic.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.panelDynamic.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.panelDynamic.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.panelDynamic.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.panelDynamic.Style.GradientAngle = 90;
            this.panelDynamic.TabIndex = 28;
            // 
            // ExamWizardWindow
            // 
            this.ClientSize = new System.Drawing.Size(947, 606);
            this.Controls.Add(this.panelDynamic);
            this.Controls.Add(this.pnlHeader);
            this.DoubleBuffered = true;
            this.EnableGlass = false;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MinimumSize = new System.Drawing.Size(416, 337);
            this.Name = "ExamWizardWindow";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.ExamWizardWindow_FormClosing);
            this.pnlHeader.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
