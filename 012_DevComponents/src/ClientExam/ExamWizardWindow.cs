/*
 * Runs a form-based wizard that shows one stage control at a time inside panelDynamic: choosing a
 * task, picking and editing exams and questions, deploying an exam, and following an exam in
 * progress. The private state field records the current stage. SetWizardStateAndHeaderHelpText is
 * the one place that clears the panel, sets that stage, writes the header text, shows or hides the
 * back button and inserts the new controls. goBackAStep undoes one stage and asks whether to save
 * changed exams or questions, and FormClosing calls it repeatedly until the task screen is
 * reached. Store work such as adding, refreshing, removing and exporting is queued on the thread
 * pool, and UI updates are marshalled back with Invoke or BeginInvoke.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using examdata.client.examProperties;
using examlib;
using examlib.UserControls;
using RenreZo;
using clientstores;
using LanviRo;
using DevComponents.DotNetBar;

namespace ClientExam 
{
	/// <summary>
	/// Each stage control is created lazily by a create method that hooks its events. A matching
	/// close method unhooks those events, disposes the control and nulls its field, so a later
	/// create builds a fresh control.
	/// </summary>
	public class ExamWizardWindow : Office2007Form
	{
		/// <summary>
		/// Names the control that panelDynamic is showing. goBackAStep, the header switch and the
		/// FormClosing loop all branch on these values.
		/// </summary>
		public enum WizardStage
		{
			Undefined,
			SelectTask,
			ExamAndQuestionSelector,
			AddQuestionSelector,
			AddExistingQuestion,
			GradeEdit,
			ExamProperties,
			DeployExam,
			ExamDeployed,
			EditExamQuestion,
		}

		/// <summary>
		/// Starts at Undefined and is changed only inside SetWizardStateAndHeaderHelpText. Because
		/// of this, a marshalled call changes it later, not at the moment of the call.
		/// </summary>
		private WizardStage state = WizardStage.Undefined;
		private ClientShell _clientShell;
		/// <summary>
		/// Stays null until StartEditor or the selector's massStoreLoad event supplies a store. The
		/// exam-editing branches read it without a null check, so they rely on one of those having
		/// run first.
		/// </summary>
		private ClientExamMassStore _massStore = null;
		/// <summary>
		/// Decides three things: whether editing opens the selector at once or waits behind a
		/// please-wait form, whether massStoreLoad is hooked, and whether a running exam blocks
		/// closing.
		/// </summary>
		private bool _standAlone;

		/// <summary>
		/// Convenience overload that builds the wizard in non-standalone mode.
		/// </summary>
		public ExamWizardWindow(Control parentForm, ClientShell clientShell) : this(parentForm, clientShell, false) { }

		public ExamWizardWindow(Control parentForm, ClientShell clientShell, bool StandAlone) : base()
		{
			// While this is true, leaving the exam selector asks whether to save a changed exam.
			// It is cleared when the user discards exam-property edits during a close, so the next
			// back step in the same close does not ask again.
			SaveExam = true;
			_standAlone = StandAlone;
			_clientShell = clientShell;
			this.InitializeComponent();
			this.Text = "Taltetra - " + ClientShell.getLanguagePhrase("Exam Wizard");
			this.Icon = ClientExam.Properties.Resources.taltetraIcon;
			// Reading Handle forces the window handle to exist. Without a handle, InvokeRequired
			// and BeginInvoke would not work for callbacks that arrive from worker threads before
			// the form is shown.
			IntPtr handle = this.Handle;
			btnBACK.Tooltip = ClientShell.getLanguagePhrase("Press to go back to Previous screen") + ",\r\n" + ClientShell.getLanguagePhrase("If you made any changes you can choose to keep or undo them.");
			btnBACK.Click += new EventHandler(btnBACK_Click);

			// The wizard opens on the task selection stage. The back button stays hidden there.
			CreateSelectTaskWindow();
			SetWizardStateAndHeaderHelpText(WizardStage.SelectTask, new Control[] { ctrlSelectTask });
		}

		/// <summary>
		/// Ignores goBackAStep's result. Only FormClosing uses it to decide whether to cancel the
		/// close.
		/// </summary>
		private void btnBACK_Click(object sender, EventArgs e)
		{
		    goBackAStep();
		}

        /// <summary>
        /// Handle the different windows back buttons pressed
        /// </summary>
        /// <returns> true if the user chose to stay in the question editor, otherwise false </returns>
        private bool goBackAStep()
        {
            utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.Backend, "goBackAStep state={0}", state.ToString());
            // Each case shows the previous stage's control and disposes the current one. A case
            // that returns without changing state (for example after Cancel) leaves the wizard
            // where it was, and FormClosing reads that as a reason to stop closing.
            switch (state)
            {
                // Undefined and SelectTask are the first stages, so going back closes the window.
                // FormClosing's loop stops before these states and never reaches this Close call.
                case WizardStage.Undefined:
                    this.Close();
                    break;
                case WizardStage.SelectTask:
                    this.Close();
                    break;
                case WizardStage.ExamAndQuestionSelector:
                    // Asks only when an exam is selected, that exam has unsaved changes, and
                    // SaveExam has not been cleared during this close.
                    if (ctrlSelector.examCurrent != null && ctrlSelector.examCurrent.changed && SaveExam)
                    {
                        // Btn1 (Yes) saves. Btn2 (No) falls through and leaves without saving.
                        // Cancel returns with state unchanged.
                        MessageResult dr = MessageBox2Btns.Show(this, ClientShell.getLanguagePhrase("Do you want to Save your changes?"), "Taltetra - " + ClientShell.getLanguagePhrase("Save Exam"), ClientShell.getLanguagePhrase("Yes"),ClientShell.getLanguagePhrase("No"),true);
                        {
                            if (dr == MessageResult.Btn1)
                            {
                                // Saved with no completion callback, because the selector that
                                // would be refreshed is disposed just below.
                                ctrlSelector.examCurrent.UpdateExamInStoreUIThreadSafe(null);
                            }
                            else if (dr == MessageResult.Cancel)
                            {
                                return false;
                            }
                        }
                    }
                    // The selector is unhooked and disposed before the task screen replaces it, so
                    // none of its handlers remain attached to a discarded control.
                    CloseExamAndQuestSelHandlers();
                    CreateSelectTaskWindow();
                    SetWizardStateAndHeaderHelpText(WizardStage.SelectTask, new Control[] { this.ctrlSelectTask });
                    break;
                // state changed to a new question to add is being selected
                case WizardStage.AddQuestionSelector:
                    // createExamAndQuestSelector reuses the selector if it still exists. The type
                    // selector is disposed only after the panel swap has removed it from view.
                    createExamAndQuestSelector();
                    SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new Control [] { ctrlSelector});
                    closeQuestTypeSelector();
                    break;
                // A question has been selected, exit
                case WizardStage.AddExistingQuestion:
                    // Returns from picking an existing question to the question-type selector.
                    createQuestTypeSelector();  
                    SetWizardStateAndHeaderHelpText(WizardStage.AddQuestionSelector, new Control[] { questSelector });
                    break;
                // No action, so state stays at GradeEdit. During a close this counts as a step
                // that did not advance, and the close is cancelled.
                case WizardStage.GradeEdit:
                    break;

                // exam is in edit just go back to Exam selector
                case WizardStage.ExamProperties:
                    // uint.MaxValue means no stored exam is selected, so the edit panel holds the
                    // store's temporary (not yet added) exam. That case is handled in the else
                    // branch.
                    uint iTmpIDToUpdate = ctrlSelector.uiExamProperties;
                    if ( iTmpIDToUpdate != uint.MaxValue )
                    {
                        ExamDetail oTmpExamToUpdate = _massStore.getExam(iTmpIDToUpdate);
                        if ( oTmpExamToUpdate.changed )
                        {
                            MessageResult dr = MessageBox2Btns.Show(this, ClientShell.getLanguagePhrase("Do you want to Save your changes?"), "Taltetra - " + ClientShell.getLanguagePhrase("Save Exam"), ClientShell.getLanguagePhrase("Yes"),ClientShell.getLanguagePhrase("No"),true);
                            switch (dr)
                            {
                                case MessageResult.Btn1:
                                    // Yes writes the exam to the store and passes the tree-refresh
                                    // handler as the callback.
                                    oTmpExamToUpdate.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
                                    break;
                                case MessageResult.Btn2:
                                    // No while the form is open: a pool thread reloads the exam
                                    // from the store to drop the edits, and
                                    // RefreshExamShowEAndQSelector then closes the panel and shows
                                    // the selector. That worker makes the transition, so this
                                    // method returns here.
                                    if (!closingForm)
                                    {
                                        System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(RefreshExamShowEAndQSelector), oTmpExamToUpdate);
                                        return false;
                                    }
                                    else
                                    {
                                        // No during a close: FormClosing needs state to change
                                        // before goBackAStep returns, so the selector is shown
                                        // synchronously. SaveExam is cleared so the selector stage
                                        // does not ask again.
                                        SaveExam = false;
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
                        ExamDetail x = _massStore.GetTmpExam();
                        // The temporary exam is cleared unless the prompt is cancelled, so it is
                        // not offered again. On "Yes" it is still added, because the local
                        // reference is kept.
                        if (!x.changed) _massStore.resetTmpExam();
                        if (x.changed)
                        {
                            MessageResult dr = MessageBox2Btns.Show(this, ClientShell.getLanguagePhrase("Would you like to save this edit?"), "Taltetra - " + ClientShell.getLanguagePhrase("Save Exam"), ClientShell.getLanguagePhrase("Yes"),ClientShell.getLanguagePhrase("No"),true);
                            if (dr != MessageResult.Cancel) _massStore.resetTmpExam();
                            switch (dr)
                            {
                                case MessageResult.Btn1:
                                    // Yes: ThreadedAddExam adds the temporary exam to the store on
                                    // a pool thread, using the local reference kept above.
                                    System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(ThreadedAddExam), x);
                                    break;
                                case MessageResult.Btn2:
                                    if (!closingForm)
                                    {
                                        // The discarded temporary exam is handed to the refresh
                                        // path. That path reloads by the exam's ID and then
                                        // returns to the selector.
                                        System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(RefreshExamShowEAndQSelector), x);
                                        return false;
                                    }
                                    else
                                    {
                                        SaveExam = false;
                                        closingFrmShowExamSelector();
                                    }
                                    break;
                                case MessageResult.Cancel:
                                    return false;
                            }
                        }
                    }
                    // Every path that did not return ends here. The edit panel is disposed first,
                    // and then the selector is shown again or created again.
                    closeExamEditPanel();
                    showExamAndQuestionSelector();

                    break;
                // exam being deployed just go back to task selector
                case WizardStage.DeployExam:
                    // If no deploy control exists, nothing happens and state stays at DeployExam.
                    if (ctrlDeploy != null)
                    {
                        CreateSelectTaskWindow();
                        SetWizardStateAndHeaderHelpText(WizardStage.SelectTask, new Control[] { this.ctrlSelectTask });
                        closeDeployExamCtrl();
                    }
                    break;
                // exam has been sent to all Tickedusers and is inprogress go back to task selector
                case WizardStage.ExamDeployed:
                    // closeFeedbackWindow keeps the feedback control while an exam is in progress.
                    // Only when it was released is the task control rebuilt from scratch;
                    // otherwise an existing task control is reused.
                    closeFeedbackWindow();
                    if ( feedbackctl == null ) CloseSelectTaskCtrl();
                    CreateSelectTaskWindow();
                    SetWizardStateAndHeaderHelpText(WizardStage.SelectTask, new Control[] { this.ctrlSelectTask} );
                    break;
                case WizardStage.EditExamQuestion:
                        Question questionToUpdate = null;
                        ExamDetail examToUpdate = null;
                        // The question editor owns the exam and the current question being edited,
                        // and those are the objects that get saved.
                        if (questionWizard != null)
                        {
                            examToUpdate = questionWizard._exam;
                            questionToUpdate = questionWizard._curQuestion;
                        }
                        bool noExit = false;
                        // An unchanged question skips the prompt and goes straight to tearing down
                        // the editor.
                        if (questionToUpdate.changed)
                        {
                            MessageResult dr = MessageBox2Btns.Show(this, ClientShell.getLanguagePhrase("Would you like to save this edit?"), "Taltetra - " + ClientShell.getLanguagePhrase("Save Exam"), ClientShell.getLanguagePhrase("Yes"),ClientShell.getLanguagePhrase("No"),true);
                            switch (dr)
                            {
                                case MessageResult.Btn1:
                                    // Yes saves the question and its exam first and only then
                                    // validates. An invalid question is therefore already stored
                                    // when the user is asked whether to leave anyway.
                                    questionToUpdate.UpdateQuestionInStoreUIThreadSafe(Event_selectorRefreshQuestion);
                                    examToUpdate.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
                                    ValidateResult vr = questionToUpdate.Validate();
                                    if ( vr != ValidateResult.OK )
                                    {
                                        string rMsg = "";
                                        // Converts the validation result into a message. Any other
                                        // non-OK value leaves rMsg empty, so only the question
                                        // text is shown.
                                        switch (vr)
                                        {
                                            case ValidateResult.NoQuestionText:
                                                rMsg = ClientShell.getLanguagePhrase("There is no Question Text");
                                                break;
                                            case ValidateResult.NoCorrectAnswers:
                                                rMsg = ClientShell.getLanguagePhrase("There are no Correct Answers Defined and MarkLater is Not checked");
                                                break;
                                            case ValidateResult.NotEnoughAnswers:
                                                rMsg = ClientShell.getLanguagePhrase("There are not enough answers for the question type.");
                                                break;
                                        }
                                        DialogResult draskExit = MessageBoxEx.Show(this, rMsg + ClientShell.getLanguagePhrase("Would you Like To Exit Editing Anyway?"), ClientShell.getLanguagePhrase("Question is Not Deployable"), MessageBoxButtons.YesNo);
                                        // Answering anything but Yes keeps the editor open. The
                                        // method then returns true, which ends FormClosing's loop
                                        // and cancels the close.
                                        if (draskExit != DialogResult.Yes)
                                        {
                                            noExit = true;
                                        }
                                    }
                                    break;
                                case MessageResult.Btn2:
                                    // No while the form is open reloads the question from the
                                    // store on a pool thread, and GetRefreshedQList then shows the
                                    // selector. There is no return here, so the editor is also
                                    // torn down below.
                                    if (!closingForm)
                                    {
                                        System.Threading.ThreadPool.QueueUserWorkItem(GetRefreshedQList, questionToUpdate);
                                    }
                                    break;
                                // Cancel leaves the editor open with state unchanged.
                                case MessageResult.Cancel:
                                    return false;
                            }
                        }
                        if (!noExit)
                        {
                            if (questionWizard != null)
                            {
                                // SaveAndExitEvent is unhooked before ControlShutDown and Dispose,
                                // so btnEndQuestionEdit_Click is no longer wired to a control that
                                // is being destroyed.
                                questionWizard.SaveAndExitEvent -= new EventHandler(this.btnEndQuestionEdit_Click);
                                questionWizard.ControlShutDown();
                                if (!questionWizard.IsDisposed) questionWizard.Dispose();
                                questionWizard = null;
                            }
                            // Reuses the selector if one exists; otherwise builds one on the
                            // current _massStore.
                            createExamAndQuestSelector();
                            SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new Control[] { ctrlSelector });
                        }
                        else
                        {
                            // The only true result, meaning the user chose to stay in the question
                            // editor.
                            return true;
                        }
                    break;
            }
            utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.Backend, "goBackAStep DONE");
            return false;
        }

        /// <summary>
        /// Used only on the closing path. When called on the UI thread, showExamAndQuestionSelector
        /// sets the stage at once, so FormClosing sees it change.
        /// </summary>
        private void closingFrmShowExamSelector()
        {
            showExamAndQuestionSelector();
        }

        /// <summary>
        /// create feedbackwindow, but only if needed
        /// </summary>
        private void createFeedbackCtrl(List<string> iTickedUsers)
        {
            // If a feedback control already exists, iTickedUsers is ignored and the existing
            // control is kept.
            if (feedbackctl == null)
            {
                feedbackctl = new FeedbackCtrl(_clientShell, iTickedUsers,lblInformation );
                feedbackctl.Dock = DockStyle.Fill;
                feedbackctl.closeFeedbackControl += feedbackctl_closeFeedbackControl;
                feedbackctl.EndExam += new EventHandler(feedbackctrl_CloseExam);
                // The control is also published on _clientShell.feedbackctl. closeFeedbackWindow
                // clears that reference before disposing the control.
                if ( _clientShell != null ) _clientShell.feedbackctl = feedbackctl;
            }
        }

        /// <summary>
        /// Re-raised from the feedback control's EndExam, passing on the original sender and
        /// arguments.
        /// </summary>
        public event EventHandler EndExam;

        private void feedbackctrl_CloseExam(object sender, EventArgs args)
        {
            if (this.EndExam != null)
            {
                this.EndExam(sender, args);
            }
        }

        /// <summary>
        /// Set true in the constructor and false only on the discard-during-close paths of the
        /// ExamProperties step.
        /// </summary>
        private bool SaveExam;

        private void closeFeedbackWindow()
        {
            // A running exam keeps its feedback control, so that leaving the stage does not
            // destroy it. ctrlSelectTask_evShowFeedback can then show the same control again.
            if (feedbackctl != null && !feedbackctl.examInProgress)
            {
                feedbackctl.closeFeedbackControl -= feedbackctl_closeFeedbackControl;
                feedbackctl.EndExam -= new EventHandler(feedbackctrl_CloseExam);
                if (_clientShell != null) _clientShell.feedbackctl = null;
                // Handlers and the shell reference are removed before shutdown and Dispose, and
                // the field is nulled so createFeedbackCtrl builds a new control next time.
                feedbackctl.shutdown();
                feedbackctl.Dispose();
                feedbackctl = null;
                GC.Collect();
            }
        }

        private void createExamEditPanel(ExamDetail ex)
        {
            // If a panel already exists it is reused and ex is ignored, so closeExamEditPanel must
            // run before a different exam can be edited.
            if (pnlExamProperties == null)
            {
                pnlExamProperties = new ExamEditPanel(ex, _massStore);
                pnlExamProperties.Dock = DockStyle.Fill;
                pnlExamProperties.BringToFront();
                pnlExamProperties.evFinish += new EventHandler(pnlExamProperties_evFinish);
            }
        }

        private void closeExamEditPanel()
        {
            if (pnlExamProperties == null) return;
            // Uses synchronous Invoke, so the panel is already disposed when a worker thread such
            // as RefreshExamShowEAndQSelector goes on to its next step.
            if (pnlExamProperties.InvokeRequired)
            {
                pnlExamProperties.Invoke(new delEmpty(closeExamEditPanel));
                return;
            }
            pnlExamProperties.evFinish -= new EventHandler(pnlExamProperties_evFinish);
            pnlExamProperties.Dispose();
            pnlExamProperties = null;
        }

        private void createDeployExamCtrl()
        {
            // Creates the deploy control once and listens for evDeployed to pass the chosen exam
            // upward.
            if (ctrlDeploy == null)
            {
                ctrlDeploy = new DeployExamCtrl(this, _clientShell);
                ctrlDeploy.Dock = DockStyle.Fill;
                ctrlDeploy.evDeployed += (ctrlDeploy_evDeployed);
            }
        }

        private void closeDeployExamCtrl()
        {
            // Unhooks and disposes the deploy control. It is called both when deployment is
            // abandoned and after ExamDeploySent.
            if (ctrlDeploy != null)
            {
                ctrlDeploy.evDeployed -= (ctrlDeploy_evDeployed);
                ctrlDeploy.Dispose();
                ctrlDeploy = null;
            }
        }

        private void CreateSelectTaskWindow()
        {
            // The task control is given _standAlone, so its choices can reflect the mode this
            // wizard was opened in.
            if (ctrlSelectTask == null)
            {
                ctrlSelectTask = new SelectTaskCtrl(_clientShell, this, _standAlone);
                ctrlSelectTask.Dock = DockStyle.Fill;
                ctrlSelectTask.evShowFeedback += (ctrlSelectTask_evShowFeedback);
                ctrlSelectTask.evDeployExam += (ctrlSelectTask_evDeployExam);
                ctrlSelectTask.evEditExam += (ctrlSelectTask_evEditExam);
            }
        }

        private void CloseSelectTaskCtrl()
        {
            if (ctrlSelectTask != null)
            {
                ctrlSelectTask.evShowFeedback -= (ctrlSelectTask_evShowFeedback);
                ctrlSelectTask.evDeployExam -= (ctrlSelectTask_evDeployExam);
                ctrlSelectTask.evEditExam -= (ctrlSelectTask_evEditExam);
                ctrlSelectTask.Dispose();
                ctrlSelectTask = null;
            }
        }

        /// <summary>
        /// Centres the wait form using half the panel size minus half the form size. For example, a
        /// 947x537 panel and a 300x100 form give (473-150, 268-50) = (323, 218). StartEditor closes
        /// it.
        /// </summary>
        private void createPleaseWaitForm()
        {
            waitFrm = new FrmPleaseWait();
            waitFrm.Location = new Point(panelDynamic.Width / 2 - waitFrm.Width / 2, panelDynamic.Height / 2 - waitFrm.Height / 2);
            waitFrm.BringToFront();
            waitFrm.Show(this);
        }

        private void closePleaseWaitForm()
        {
            if (waitFrm != null)
            {
                waitFrm.Dispose();
                waitFrm = null;
            }
        }

        /// <summary>
        /// The two refresh handler fields are created together with the selector and cleared when
        /// it closes. A save made while no selector exists therefore passes a null callback.
        /// </summary>
        private void createExamAndQuestSelector()
        {
            if (ctrlSelector == null)
            {
                // !!! windows control - must create in UI thread!
                ctrlSelector = new EditorWizard.ExamAndQuestionSelector(_massStore);
                // massStoreLoad is hooked only in standalone mode, where the store is chosen from
                // inside the selector rather than passed to StartEditor.
                if (_standAlone)
                {
                    ctrlSelector.massStoreLoad += new EventHandler(ctrlSelector_massStoreLoad);
                }
                ctrlSelector.Dock = DockStyle.Fill;
                ctrlSelector.BringToFront();
                ctrlSelector.evAddQuestion += new EventHandler(ctrlSelector_evAddQuestion);
                ctrlSelector.evDeleteQuestion += new EventHandler(ctrlSelector_evDeleteQuestion);
                ctrlSelector.evEditExam += new EventHandler(ctrlSelector_evEditExam);
                ctrlSelector.evEditQuestion += new EventHandler(ctrlSelector_evEditQuestion);
                ctrlSelector.ExportExam += new EventHandler(ctrlSelector_ExportExam);
                event_SelectorRefreshExamTree = new EventHandler(this.CurrentExam_evExamHasBeenUpdatedInStore);
                Event_selectorRefreshQuestion = new EventHandler(q_evQuestionHasBeenUpdatedInStore);
            }
        }

        /// <summary>
        /// Mirrors createExamAndQuestSelector event for event, including the standalone-only
        /// massStoreLoad.
        /// </summary>
        private void CloseExamAndQuestSelHandlers()
        {
            if (ctrlSelector != null)
            {
                if (_standAlone)
                {
                    ctrlSelector.massStoreLoad -= new EventHandler(ctrlSelector_massStoreLoad);
                }
                ctrlSelector.evAddQuestion -= new EventHandler(ctrlSelector_evAddQuestion);
                ctrlSelector.evDeleteQuestion -= new EventHandler(ctrlSelector_evDeleteQuestion);
                ctrlSelector.evEditExam -= new EventHandler(ctrlSelector_evEditExam);
                ctrlSelector.evEditQuestion -= new EventHandler(ctrlSelector_evEditQuestion);
                ctrlSelector.ExportExam -= new EventHandler(ctrlSelector_ExportExam);
                ctrlSelector.Dispose();
                ctrlSelector = null;
                event_SelectorRefreshExamTree = null;
                Event_selectorRefreshQuestion = null;
            }
        }

        /// <summary>
        /// The type selector is given the store, the shell and this window, and reports the user's
        /// choice through QuestionSelected.
        /// </summary>
        private void createQuestTypeSelector()
        {
            if (questSelector == null)
            {
                questSelector = new examlib.UserControls.QuestionTypeSelector(_massStore, _clientShell, this);
                questSelector.Dock = DockStyle.Fill;
                questSelector.QuestionSelected += questSelector_QuestionSelected;
            }
        }

        /// <summary>
        /// Returns at once if there is no type selector; otherwise unhooks QuestionSelected and
        /// disposes it.
        /// </summary>
        private void closeQuestTypeSelector()
        {
            if (questSelector == null) return;
            questSelector.QuestionSelected -= (questSelector_QuestionSelected);
            questSelector.Dispose();
            questSelector = null;
        }

        /// <summary>
        /// BeginInvoke lets pool-thread callers such as RefreshExamDisplayExamEdit open the editor
        /// without blocking.
        /// </summary>
        private void showExamEditor(ExamDetail ex)
        {
            if (InvokeRequired)
            {
                this.BeginInvoke(new delExamParam(showExamEditor), ex);
                return;
            }
            createExamEditPanel(ex);
            SetWizardStateAndHeaderHelpText(WizardStage.ExamProperties, new Control[] { pnlExamProperties });
        }

        /// <summary>
        /// Runs on a pool thread. The exam is reloaded from the store first, so the editor opens on
        /// the stored version and not on the discarded edits.
        /// </summary>
        private void RefreshExamDisplayExamEdit(Object objExam)
        {
            this.RefreshExam(objExam);
            showExamEditor((ExamDetail)objExam);
        }

        /// <summary>
        /// Reloads the exam by ID into _massStore and then asks the selector, if present, to redraw
        /// its tree.
        /// </summary>
        private void RefreshExam(Object objExam)
        {
            ExamDetail oTmp = (ExamDetail)objExam;
            _massStore.refreshExam(oTmp.GetID());
            if (ctrlSelector != null)
                ctrlSelector.refreshExamTree();
        }

        /// <summary>
        /// The order matters. The panel is disposed synchronously, then the store is reloaded, and
        /// then the selector is shown through BeginInvoke.
        /// </summary>
        private void RefreshExamShowEAndQSelector(Object objExam)
        {
            closeExamEditPanel();
            this.RefreshExam(objExam);
            showExamAndQuestionSelector();
        }

        /// <summary>
        /// Runs on a pool thread after a discarded question edit. It reloads the question by ID,
        /// refreshes the selector's question display and returns to the selector stage.
        /// </summary>
        private void GetRefreshedQList(Object objQuest)
        {
            Question q = (Question)objQuest;
            _massStore.refreshQuestion(q.GetID());
            if (ctrlSelector != null)
                ctrlSelector.UpdateQuestionDisplay();
            showExamAndQuestionSelector();
        }

        /// <summary>
        /// Marshals to the UI thread, then reuses or creates the selector and makes it the current
        /// stage.
        /// </summary>
        private void showExamAndQuestionSelector()
        {
            if (InvokeRequired)
            {
                this.BeginInvoke(new delEmpty(showExamAndQuestionSelector));
                return;
            }
            createExamAndQuestSelector();
            SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new Control[] { ctrlSelector });
        }

        /// <summary>
        /// In standalone mode the selector raises this event with the loaded store as sender. Any
        /// other sender type is ignored and _massStore is left unchanged.
        /// </summary>
        void ctrlSelector_massStoreLoad(object massStore, EventArgs e)
        {
            if (massStore is ClientExamMassStore)
            {
                _massStore = massStore as ClientExamMassStore;
                updateInfoLabel(ClientShell.getLanguagePhrase("Please Add / Select an Exam, Then Add / Select a Question") + "\r\n" + ClientShell.getLanguagePhrase("(You can Drag Questions to re-order them)"));
            }
        }

        /// <summary>
        /// Marshals with synchronous Invoke so label updates from worker threads take effect in
        /// order.
        /// </summary>
        private void updateInfoLabel(string text)
        {
            if (lblInformation.InvokeRequired)
            {
                lblInformation.Invoke(new RenreZo.clsUtils.delString(updateInfoLabel), new object[] { text });
                return;
            }
            lblInformation.Text = text;
        }



        #region ctrlSelector Events

        void ctrlSelector_ExportExam(object sender, EventArgs e)
        {
            // uint.MaxValue means no exam is chosen for export. In that case the buttons are not
            // disabled and no work is queued.
            if (ctrlSelector.examToExport != uint.MaxValue)
            {
                // stop the buttons being clicked until this has finished!
                ctrlSelector.exportImportStart();
                System.Threading.ThreadPool.QueueUserWorkItem(ThreadedExportExam, ctrlSelector.examToExport);
            }
        }

        /// <summary>
        /// Runs on a pool thread. The whole exam is written to a source folder, copied into a
        /// folder named after the exam under the user's chosen directory, and the source is then
        /// deleted. If the user cancels, the source is deleted right away.
        /// </summary>
        private void ThreadedExportExam(Object obj)
        {
            if (obj is uint)
            {
                try
                {
                    // The shell prepares the exam export and returns the folder that holds it.
                    string source = _clientShell.GetWholeExamToExport((uint)obj);
                    utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.Serialize, "exam export Opening FolderDialog saved to={0}", source);
                    string target = null;
                    // With a shell the folder path comes from Impersonate("User_SelectFolder");
                    // otherwise it comes from ClientShell.showFileDialog. A null or empty result
                    // is treated as a cancel.
                    if (_clientShell != null)
                    {
                        target = (string)_clientShell.Impersonate("User_SelectFolder");
                    }
                    else
                    {
                        target = ClientShell.showFileDialog(this, "User_SelectFolder", ClientShell.getLanguagePhrase("Please Select a Folder to export the exam to"));
                    }
                    if (!String.IsNullOrEmpty(target))
                    {
                        string message;
                        string caption;
                        try
                        {
                            // Adds a trailing separator so that the exam name becomes a subfolder.
                            // For example, "C:\Exports" plus exam "Maths" becomes
                            // "C:\Exports\Maths\" rather than "C:\ExportsMaths\".
                            if (!target.EndsWith(System.IO.Path.DirectorySeparatorChar + ""))
                            {
                                target = target + System.IO.Path.DirectorySeparatorChar;
                            }
                            target = target + _massStore.getExam(ctrlSelector.examToExport).Name + System.IO.Path.DirectorySeparatorChar;

                            bool deleteSource = false;
                            // The token covers only the directory creation and the copy. The
                            // finally block releases it even when copying throws, and the source
                            // is deleted after it has been released.
                            object oToken = ClientShell.imperosonateIfneeded();
                            try
                            {
                                if (!System.IO.Directory.Exists(target))
                                {
                                    System.IO.Directory.CreateDirectory(target);
                                }
                                // copy files from source to target.
                                if (!target.Equals(source))
                                {

                                    LanviRo.clsUtils.CopyFilesRecursively(new System.IO.DirectoryInfo(source),
                                                     new System.IO.DirectoryInfo(target));
                                    deleteSource = true;
                                }
                            }
                            finally
                            {
                                ClientShell.unimperosonateIfneeded(oToken);
                            }
                            if (deleteSource)
                            {
                                //delete source
                                System.IO.Directory.Delete(source, true);
                            }
                            message = ClientShell.getLanguagePhrase("Successfully Exported Exam");
                            caption = ClientShell.getLanguagePhrase("Success");
                        }
                        catch (Exception e)
                        {
                            utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.Critical, "exam export error on copying to user defined directory={0} error={1}", target, e.ToString());
                            message = ClientShell.getLanguagePhrase("Error while Exporting Exam");
                            caption = ClientShell.getLanguagePhrase("Error");
                        }
                        // A single box reports either outcome. showMessageBox blocks this worker
                        // until the user dismisses it.
                        showMessageBox(message, caption);
                    }
                    else
                    {
                        // cancelled so remove temp directory
                        System.IO.Directory.Delete(source, true);
                    }
                }
                catch (Exception f)
                {
                    utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.Serialize, "exception with FolderDialog finished ex=" + f.ToString());
                }
                // Ends the export started by exportImportStart in ctrlSelector_ExportExam, on both
                // the success path and the error path.
                ctrlSelector.exportImportEnd(_clientShell != null);
                utils.Log.LogMessage("exam.client.wizard", utils.LogLevel.Serialize, "export FolderDialog finished");
            }
        }

        /// <summary>
        /// Uses synchronous Invoke, so a worker thread waits until the box has been closed.
        /// </summary>
        internal void showMessageBox(string text, string caption)
        {
            if (this.InvokeRequired)
            {
                this.Invoke(new delStringString(showMessageBox), text, caption);
                return;
            }
            MessageBoxEx.Show(this, text, caption);
        }

        void ctrlSelectTask_evEditExam(object sender, EventArgs e)
        {
            // enter the exam editor
            if (sender is SelectTaskCtrl)
            {
                CloseSelectTaskCtrl();
                if (_standAlone)
                {
                    // Standalone mode opens the selector with no store. One is supplied later
                    // through massStoreLoad.
                    StartEditor(null);
                    // Replaces the header text that StartEditor has just set through
                    // SetWizardStateAndHeaderHelpText.
                    lblInformation.Text = ClientShell.getLanguagePhrase("Please click 'Open' to open an exported Exam File, or 'New' to define a new Exam File");
                }
                else
                {
                    // Outside standalone mode the wizard waits behind this form until StartEditor
                    // is called with a store.
                    createPleaseWaitForm();
                }
            }
        }

        void ctrlSelectTask_evDeployExam(object sender, EventArgs e)
        {
            // Marshals the event to the UI thread before any controls are swapped.
            if (InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(ctrlSelectTask_evDeployExam), new object[] { sender, e } ); 
                return;
            }

            // Swaps the task control for the deploy control. The ticked users arrive later through
            // ExamDeploySent.
            if (sender is SelectTaskCtrl)
            {
                CloseSelectTaskCtrl();
                createDeployExamCtrl();
                SetWizardStateAndHeaderHelpText(WizardStage.DeployExam, new Control[] { this.ctrlDeploy });
            }
        }

        void ctrlSelectTask_evShowFeedback(object sender, EventArgs e)
        {
            // show the exam feedback
            if (InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(ctrlSelectTask_evShowFeedback), new object[] { sender, e });
                return;
            }

            // An existing feedback control means an exam is still in progress, so that control is
            // shown again. The task control is left in place, and only a deploy control is
            // discarded.
            if (feedbackctl != null)
            {
                SetWizardStateAndHeaderHelpText(WizardStage.ExamDeployed, new Control[] { this.feedbackctl });
                closeDeployExamCtrl();
                return;
            }
            CloseSelectTaskCtrl();
            // With no exam running, a new feedback control is created with a null user list.
            createFeedbackCtrl(null);
            SetWizardStateAndHeaderHelpText(WizardStage.ExamDeployed, new Control[] { this.feedbackctl });
        }

        void ctrlDeploy_evDeployed(object sender, EventArgs e)
        {
            // called from ctrlDeploy
            if (InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(ctrlDeploy_evDeployed), new object[] { sender, e });
                return;
            }
            // pass the selected exam up
            if (ctrlDeploy != null && evDeploy != null)
            {
                evDeploy(this, new DeployEventArgs(ctrlDeploy.examToDeploy));
            }
        }

        /// <summary>
        /// Subscribers are removed in FormClosing when the window is allowed to close.
        /// </summary>
        public event delObjDeployeventargs evDeploy;

        #endregion

        #region Editor methods


        /// <summary>
        /// Public entry point for supplying the store. An existing selector keeps the store it was
        /// created with, because only createExamAndQuestSelector passes _massStore to it.
        /// </summary>
        public void StartEditor(ClientExamMassStore ClientMassStore)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<ClientExamMassStore>(StartEditor), ClientMassStore);
                return;
            }
            _massStore = ClientMassStore;
            createExamAndQuestSelector();
            this.SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new Control[] { ctrlSelector });
            closePleaseWaitForm();
        }

        void ctrlSelector_evEditExam(object sender, EventArgs e)
        {
                if (this.InvokeRequired)
                {
                    this.BeginInvoke(new delObjEventargs(ctrlSelector_evEditExam), new object[] { sender, e });
                    return;
                }

                // uint.MaxValue selects the store's temporary exam instead of a stored one. If
                // neither exists, nothing opens.
                uint iTmpIDToUpdate = ctrlSelector.uiExamProperties;
                ExamDetail oTmpExamToUpdate = null;
                if (iTmpIDToUpdate != uint.MaxValue)
                {
                    oTmpExamToUpdate = _massStore.getExam(iTmpIDToUpdate);
                }
                else
                {
                    oTmpExamToUpdate = _massStore.GetTmpExam();
                }
                if (oTmpExamToUpdate != null)
                {
                    // check if changed and save if required
                    if (oTmpExamToUpdate.changed)
                    {
                        MessageResult dr = MessageBox2Btns.Show(this, ClientShell.getLanguagePhrase("Do you want to Save your changes?"), "Taltetra - " + ClientShell.getLanguagePhrase("Save Exam"), ClientShell.getLanguagePhrase("Yes"),ClientShell.getLanguagePhrase("No"),true);
                        switch (dr)
                        {
                            // Yes saves the selector's current exam without a callback and then
                            // opens the property editor.
                            case MessageResult.Btn1:
                                ctrlSelector.examCurrent.UpdateExamInStoreUIThreadSafe(null);        
                                break;
                            case MessageResult.Cancel:
                                return;
                            // No: a pool thread reloads the current exam, and
                            // RefreshExamDisplayExamEdit opens the editor on the reloaded copy.
                            // The method returns here so the editor is not opened twice.
                            default:
                                System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(RefreshExamDisplayExamEdit), ctrlSelector.examCurrent);
                                return;
                        }
                    }
                    showExamEditor(oTmpExamToUpdate);
                }
        }

        /// <summary>
        /// Called when the property panel reports that it is finished. It saves and then returns to
        /// the selector without asking.
        /// </summary>
        void pnlExamProperties_evFinish(object sender, EventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(pnlExamProperties_evFinish), new object[] { sender, e });
                return;
            }
            uint iTmpIDToUpdate = ctrlSelector.uiExamProperties;
            if (iTmpIDToUpdate != uint.MaxValue)
            {
                ExamDetail oTmpExamToUpdate = _massStore.getExam(iTmpIDToUpdate);
                // A stored exam is written back, and the exam tree is refreshed through the
                // callback.
                oTmpExamToUpdate.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
            }
            else
            {
                if (_massStore.HasTmpExam())
                {
                    // save to store
                    ExamDetail oTmpExam = _massStore.GetTmpExam();
                    // The temporary slot is cleared before the exam is queued, so the same
                    // temporary exam is not found and added again.
                    _massStore.resetTmpExam();
                    System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(ThreadedAddExam), oTmpExam);
                }
            }
            // The selector is shown before the panel is disposed, so the panel is already out of
            // panelDynamic when it is destroyed.
            this.SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new Control[] { ctrlSelector });
            closeExamEditPanel();
        }

        /// <summary>
        /// Pool-thread worker. AddExam creates a new store record, whose ID is copied onto the
        /// temporary exam before the exam's contents are written over that record.
        /// </summary>
        private void ThreadedAddExam(Object examObj)
        {
            ExamDetail oTmpExam = examObj as ExamDetail;
            if (oTmpExam != null)
            {
                ExamDetail oStoreExam = _massStore.AddExam();
                // A null record or an ID of uint.MaxValue counts as failure, and the temporary
                // exam is then dropped without a message.
                if (oStoreExam != null && oStoreExam.GetID() != uint.MaxValue)
                {
                    oTmpExam.SetID(oStoreExam.GetID());
                    oTmpExam.updateMeInStore();
                    oTmpExam.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
                }
            }
        }

        /// <summary>
        /// Callback run after an exam update in the store. It redraws the tree only if a selector
        /// still exists.
        /// </summary>
        private void CurrentExam_evExamHasBeenUpdatedInStore(object sender, EventArgs e)
        {
            if (ctrlSelector != null)
            {
                ctrlSelector.refreshExamTree();
            }
        }

        /// <summary>
        /// Paint the page
        /// </summary>
        private void pTemp_Paint(object sender, PaintEventArgs e)
        {
            // Fills a rectangle the size of the whole window with the theme's dark colour. The
            // brush is disposed when the using block ends.
            using (Brush brush = new SolidBrush(examdata.Theme.DarkBackColour))
                e.Graphics.FillRectangle(brush, 0, 0, Width, Height);
        }

        #endregion

        #region questionSelector events

        /// <summary>
        /// Marshals to the UI thread, then shows the question-type selector on top of the current
        /// exam.
        /// </summary>
        void ctrlSelector_evAddQuestion(object sender, EventArgs e)
        {
            if (InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(ctrlSelector_evAddQuestion), new object[] { sender, e } ); 
                return;
            }
            utils.Log.LogMessage("Exam.client.designer", utils.LogLevel.UI, "Add Question");
            createQuestTypeSelector();
            SetWizardStateAndHeaderHelpText(WizardStage.AddQuestionSelector, new Control[] { questSelector });
        }

        void questSelector_QuestionSelected(object sender, EventArgs e)
        {
                        if (InvokeRequired)
                        {
                            this.BeginInvoke(new delObjEventargs(questSelector_QuestionSelected), new object[] { sender, e });
                            return;
                        }

                        utils.Log.LogMessage("Exam.client.designer", utils.LogLevel.UI, "Question Selected");
                        // The chosen question is read before the panel is cleared and before the
                        // type selector is disposed at the end of this method.
                        Question questToAdd = questSelector.SelectedQuestion;
                        panelDynamic.Controls.Clear();
                        if (ctrlSelector != null)
                        {
                            if (ctrlSelector.examCurrent != null) // should always happen but just in case
                            {
                                // Appends at index equal to the current count. With 3 questions
                                // the new one goes to position 3, and GetNumberOfQuestions() - 1 =
                                // 3 then opens it in the editor.
                                ctrlSelector.examCurrent.AddQuestion(questToAdd, ctrlSelector.examCurrent.GetNumberOfQuestions());
                                ctrlSelector.examCurrent.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
                                ctrlSelector.UpdateQuestionDisplay();
                                displayQuestionInEdit(ctrlSelector.examCurrent.GetNumberOfQuestions() - 1);
                            }
                            else
                            {
                                MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("There was an error attaching the new question to an exam, Please exit exam and try again."), ClientShell.getLanguagePhrase("Error adding question"));
                                utils.Log.LogMessage("exam.client.examwizardwindow", utils.LogLevel.Backend, "no Exam to add new question to stack=\n{0}", Environment.StackTrace);
                                // remove it in case we are here because someone deleted the class but we stil kept an id in there
                                System.Threading.WaitCallback wCallback = (e3) => removeQuestionThreaded(questToAdd.GetID());
                                ThreadPool.QueueUserWorkItem(wCallback);
                            }
                        }
                        // Runs on both paths, so the type selector never survives a selection.
                        closeQuestTypeSelector();
        }

        private void removeQuestionThreaded(uint id)
        {
            _massStore.removeQuestion(id);
        }


        /// <summary>
        /// iQuestionToEdit is a position in the current exam, and -1 means none is chosen. This may
        /// run on the raising thread because displayQuestionInEdit marshals.
        /// </summary>
        void ctrlSelector_evEditQuestion(object sender, EventArgs e)
        {
            // simple UI interface to Question List
            if (ctrlSelector.iQuestionToEdit != -1)
            {
                displayQuestionInEdit(ctrlSelector.iQuestionToEdit);
            }
        }

        /// <summary>
        /// The position and the current exam are read here, on the raising thread, and passed to
        /// the worker as a two-element array.
        /// </summary>
        void ctrlSelector_evDeleteQuestion(object sender, EventArgs e)
        {
            System.Threading.WaitCallback wCallback = new System.Threading.WaitCallback(ThreadedRemoveQuestionFromMassStore);
            ThreadPool.QueueUserWorkItem(wCallback, new object[] { ctrlSelector.iQuestionToDelete, ctrlSelector.examCurrent });
        }

        /// <summary>
        /// remove a question from the MassStore and from the Exam it is attached to.
        /// after this the display should engage update thread to collect further changes
        /// </summary>
        /// <param name="obj">question position and the exam it is attached to</param>
        private void ThreadedRemoveQuestionFromMassStore(Object obj)
        {
            // Any other argument shape, or a null exam, makes the call do nothing.
            Object[] oTmp = obj as Object[];
            if ( oTmp != null && oTmp.Length == 2 && oTmp[0] is int )
            {
                int index = (int) oTmp[0];
                ExamDetail ed = oTmp[1] as ExamDetail;
                if ( ed != null )
                {
                    // The ID is read before RemoveQuestionAtPos, so that the store record can
                    // still be removed by ID afterwards.
                    uint id = ed.GetQuestion(index).GetID();
                    ed.RemoveQuestionAtPos(index);
                    _massStore.removeQuestion(id);
                    ed.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
                    updateCtrlSelectorDisplay(id);
                }
            }
        }

        /// <summary>
        /// Marshals with BeginInvoke and refreshes the selector's question display; the argument is
        /// not read.
        /// </summary>
        private void updateCtrlSelectorDisplay(Object oDummy)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<Object>(updateCtrlSelectorDisplay), new object[] { oDummy });
                return;
            }
            ctrlSelector.UpdateQuestionDisplay();
        }

        /// <summary>
        /// questID is the question's position in the selector's current exam. A new editor is built
        /// on every call and assigned to questionWizard.
        /// </summary>
        private void displayQuestionInEdit(int questID)
        {
            if (InvokeRequired)
            {
                this.BeginInvoke(new Action<int>( this.displayQuestionInEdit), new object[] { questID} );
                return;
            }
            questionWizard = new QuestionEditWizard(ctrlSelector.examCurrent, questID, this.lblInformation);
            questionWizard.Dock = DockStyle.Fill;
            // The editor's save-and-exit button is routed to btnEndQuestionEdit_Click, which is
            // unhooked again when the editor is torn down.
            questionWizard.SaveAndExitEvent += new EventHandler(btnEndQuestionEdit_Click);
            SetWizardStateAndHeaderHelpText(WizardStage.EditExamQuestion, new Control[] { questionWizard });
        }


        /// <summary>
        /// User has decided to end editing of the question
        /// </summary>
        void btnEndQuestionEdit_Click(object sender, EventArgs e)
        {
                            if (InvokeRequired)
                            {
                                this.BeginInvoke(new delObjEventargs(btnEndQuestionEdit_Click), new object[] { sender, e } ); 
                                return;
                            }
                        ExamDetail exam = questionWizard._exam;
                        Question curQ = questionWizard._curQuestion;
                        // With no current question nothing is saved and the editor stays open.
                        if (curQ == null) return;
                        curQ.UpdateQuestionInStoreUIThreadSafe(Event_selectorRefreshQuestion);
                        exam.UpdateExamInStoreUIThreadSafe(event_SelectorRefreshExamTree);
                        bool exitEdit = false;

                        ValidateResult vr = curQ.Validate();
                        if (vr != ValidateResult.OK)
                        {
                            string rMsg = "";
                            switch (vr)
                            {
                                case ValidateResult.NoQuestionText:
                                    rMsg = ClientShell.getLanguagePhrase("There is no Question Text");
                                    break;
                                case ValidateResult.NoCorrectAnswers:
                                    rMsg = ClientShell.getLanguagePhrase("There are no Correct Answers Defined and MarkLater is Not checked,");
                                    break;
                                case ValidateResult.NotEnoughAnswers:
                                    rMsg = ClientShell.getLanguagePhrase("There are not enough answers for the question type.");
                                    break;
                            }
                            // rMsg and the follow-up question are joined by a space. For an
                            // unlisted result rMsg is empty and only the question is shown.
                            DialogResult draskExit = MessageBoxEx.Show(this, rMsg + " " + ClientShell.getLanguagePhrase("Would you Like To Exit Editing Anyway?"), ClientShell.getLanguagePhrase("Question is Not Deployable"), MessageBoxButtons.YesNo);
                            if (draskExit == DialogResult.Yes)
                            {
                                exitEdit = true;
                            }
                        }
                        else
                        {
                            exitEdit = true;
                        }
                        // Tear-down matches goBackAStep's: unhook, shut down, dispose, null, and
                        // then return to the selector.
                        if (exitEdit)
                        {
                            if (questionWizard != null)
                            {
                                questionWizard.SaveAndExitEvent -= new EventHandler(btnEndQuestionEdit_Click);
                                questionWizard.ControlShutDown();
                                if (!questionWizard.IsDisposed) questionWizard.Dispose();
                                questionWizard = null;
                            }
                            SetWizardStateAndHeaderHelpText(WizardStage.ExamAndQuestionSelector, new Control[] { ctrlSelector });
                        }
        }

        /// <summary>
        /// Callback run after a question update in the store. It refreshes the question list if the
        /// selector exists.
        /// </summary>
        private void q_evQuestionHasBeenUpdatedInStore(object sender, EventArgs e)
        {
            if (ctrlSelector != null)
            {
                ctrlSelector.UpdateQuestionDisplay();
            }
        }
        #endregion

        #region feedback Events

        /// <summary>
        /// Public entry called with the users the exam was sent to. The deploy control is disposed
        /// and the feedback stage is shown.
        /// </summary>
        public void ExamDeploySent(List<string> iTickedUsers)
        {
            if (InvokeRequired)
            {
                this.BeginInvoke(new delListstring(ExamDeploySent), new object[] { iTickedUsers } ); 
                return;
            }
            this.closeDeployExamCtrl();
            // If a feedback control already exists, iTickedUsers is ignored and the existing
            // control is shown.
            createFeedbackCtrl(iTickedUsers);
            SetWizardStateAndHeaderHelpText(WizardStage.ExamDeployed, new Control[] { this.feedbackctl });
        }

        /// <summary>
        /// user has closed the exam, need to clear display if complete
        /// </summary>
        void feedbackctl_closeFeedbackControl(object sender, EventArgs e)
        {
            if (InvokeRequired)
            {
                this.BeginInvoke(new delObjEventargs(feedbackctl_closeFeedbackControl), new object[] { sender, e });
                return;
            }
            btnBACK_Click(sender, e);
        }

        #endregion

        /// <summary>
        /// Marshals through panelDynamic with BeginInvoke, so a call from a worker thread returns
        /// before state changes.
        /// </summary>
        public void SetWizardStateAndHeaderHelpText(WizardStage State, Control[] CurrentControls)
        {
            if (panelDynamic.InvokeRequired)
            {
                panelDynamic.BeginInvoke(new delSetWizardStateAndHeaderHelpText(SetWizardStateAndHeaderHelpText), new object[] { State, CurrentControls } ); 
                return;
            }
            panelDynamic.SuspendLayout();
            // Removes the previous stage's controls without disposing them. The fields still hold
            // them for their close methods.
            panelDynamic.Controls.Clear();
            state = State;
            String thisHeader = "";
            switch (state)
            {
                case WizardStage.Undefined:
                    thisHeader = ClientShell.getLanguagePhrase("Exam System");
                    break;
                case WizardStage.SelectTask:
                        thisHeader = ClientShell.getLanguagePhrase("Select which Task you wish to perform");
                    break;
                case WizardStage.ExamAndQuestionSelector:
                    thisHeader = ClientShell.getLanguagePhrase("Please Add / Select an Exam, Then Add / Select a Question") + "\r\n" + ClientShell.getLanguagePhrase("(You can Drag Questions to re-order them)");
                    break;
                case WizardStage.AddQuestionSelector:
                    thisHeader = ClientShell.getLanguagePhrase("Please select the type of question to add, or Click 'ExistingQuestion' to select one from all current questions.");
                    break;
                case WizardStage.AddExistingQuestion:
                    thisHeader = ClientShell.getLanguagePhrase( "Please select a question to add");
                    break;
                case WizardStage.GradeEdit:
                    thisHeader = ClientShell.getLanguagePhrase( "Change the Grades and boundaries");
                    break;
                case WizardStage.ExamProperties:
                    thisHeader = ClientShell.getLanguagePhrase( "Change the properties of this exam");
                    break;
                case WizardStage.DeployExam:
                    thisHeader = ClientShell.getLanguagePhrase( "Select an exam to send and hit deploy. It will be sent to all ticked users.");
                    break;
                case WizardStage.ExamDeployed:
                    thisHeader = ClientShell.getLanguagePhrase( "Exam in Progress.");
                    break;
                case WizardStage.EditExamQuestion:
                    thisHeader = ClientShell.getLanguagePhrase( "Edit the question and answer panels. Hit preview to see how it will look to the user");
                    break;
            }
            this.lblInformation.Text = thisHeader;

            // Back is hidden on SelectTask and Undefined, where goBackAStep would close the
            // window.
            this.btnBACK.Visible = (state != WizardStage.SelectTask && state != WizardStage.Undefined);
            CurrentWizardControls = CurrentControls;
            if (CurrentControls != null && CurrentControls.Length > 0)
            {
                this.panelDynamic.Controls.AddRange(CurrentControls);
                foreach (Control control in CurrentControls)
                {
                    // Reading Handle creates each control's handle, so later Invoke or BeginInvoke
                    // calls on it from worker threads have a handle to use.
                    IntPtr temp = control.Handle;
                    control.BringToFront();
                }
            }
            panelDynamic.ResumeLayout();
        }

        /// <summary>
        /// True only while FormClosing is walking back. It switches the "No" answers in goBackAStep
        /// to their synchronous paths.
        /// </summary>
        private bool closingForm;
        
        private void ExamWizardWindow_FormClosing(object sender, FormClosingEventArgs e)
        {
            closingForm = true;

            // Closing walks the wizard back one stage at a time, so every open editor gets its
            // save prompt. goBackAStep returns true only when the user chooses to stay in the
            // question editor, which ends the walk and cancels the close.
            while (state != WizardStage.SelectTask && state != WizardStage.Undefined)
            {
                WizardStage stateBefore = state;
                // If a step leaves state unchanged (Cancel, GradeEdit or a missing deploy
                // control), the loop would repeat forever, so the close is cancelled.
                if (goBackAStep() || state == stateBefore)
                {
                    closingForm = false;
                    e.Cancel = true;
                    return;
                }
            }
            // Outside standalone mode, a running exam blocks closing and the feedback stage is
            // brought back into view.
            if (!_standAlone && feedbackctl != null && feedbackctl.examInProgress == true)
            {
                closingForm = false;
                e.Cancel = true;
                SetWizardStateAndHeaderHelpText(WizardStage.ExamDeployed, new Control[] { feedbackctl });
                MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("Exam in Progress."), ClientShell.getLanguagePhrase("please click End Exam to be able to close."), MessageBoxButtons.OK);
            } 
            else
            {
                // Once closing is allowed, the shared store is cleared through the static
                // ClearMassStore, and evDeploy subscribers are dropped.
                ClientExamMassStore.ClearMassStore();
                evDeploy = null;
            }
        }

        /// <summary>
        /// Created by createFeedbackCtrl and kept across stages while its exam is in progress.
        /// </summary>
        private FeedbackCtrl feedbackctl;
        private SelectTaskCtrl ctrlSelectTask;

        private DeployExamCtrl ctrlDeploy;

        /// <summary>
        /// Exists only between ctrlSelectTask_evEditExam and StartEditor in non-standalone mode.
        /// </summary>
        FrmPleaseWait waitFrm;

        /// <summary>
        /// The central exam and question list. Most editing stages read examCurrent and the
        /// position fields from it.
        /// </summary>
        ClientExam.EditorWizard.ExamAndQuestionSelector ctrlSelector;
        ExamEditPanel pnlExamProperties;
        /// <summary>
        /// Set and cleared together with ctrlSelector and passed as the callback for exam saves.
        /// </summary>
        private EventHandler event_SelectorRefreshExamTree;
        QuestionTypeSelector questSelector; //Edit to add QuestionTypeSelector
        private Control[] CurrentWizardControls;

        /// <summary>
        /// The current question editor, or null. goBackAStep and btnEndQuestionEdit_Click dispose
        /// it and null it.
        /// </summary>
        QuestionEditWizard questionWizard;
        private EventHandler Event_selectorRefreshQuestion;

        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Delegate types used to marshal calls to the UI thread with Invoke and BeginInvoke.
        /// </summary>
        private delegate void delStringString(String text, String caption);

        private delegate void delString(String storeloc);

        private delegate void delEmpty();

        public delegate void delObjEventargs(object sender, EventArgs e);
        public delegate void delObjDeployeventargs(object sender, DeployEventArgs e);
        private delegate void delListstring(List<string> iTickedUsers);
        public delegate void delSetWizardStateAndHeaderHelpText(WizardStage State, Control[] CurrentControls);
        private delegate void delExamParam(ExamDetail ex);


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// This method is required for Windows Forms designer support.
        /// Do not change the contents of this method with the code editor.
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
            this.pnlHeader.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.CenterLeft;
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
            this.btnBACK.Image = global::ClientExam.Properties.Resources.previous;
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

		#endregion

		/// <summary>
		/// Header strip: the back button docked left and lblInformation filling the rest. The label
		/// is also handed to the feedback and question editor controls.
		/// </summary>
		internal DevComponents.DotNetBar.PanelEx pnlHeader;
		internal DevComponents.DotNetBar.LabelX lblInformation;
		/// <summary>
		/// The only host for stage controls. SetWizardStateAndHeaderHelpText clears it and refills
		/// it on every stage change.
		/// </summary>
		private DevComponents.DotNetBar.PanelEx panelDynamic;
		/// <summary>
		/// Its Click handler is attached in the constructor, not in InitializeComponent.
		/// </summary>
		private DevComponents.DotNetBar.ButtonX btnBACK;
	}
}
