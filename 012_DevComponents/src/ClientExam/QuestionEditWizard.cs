/*
 * Hosts the editor for one question of an exam: a worker thread loads the question, then the UI
 * thread builds a QuestionAndAnswerControl with a question edit panel and one edit panel per
 * answer part. Next and Previous move a stage index from -1 (the question text) through the answer
 * panels, swapping which editor sits in the bottom panel and which half of the display is shown.
 * Loading finishes asynchronously, so Save, Preview and stage changes do nothing until
 * _curQuestion and QACtrl exist. Time edits start a background check that raises the exam's
 * allowed time to the sum of its question times. ControlShutDown unhooks and disposes the editors.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using examdata.client.examProperties;
using clientstores;
using ClientExam.QuestionWizard;
using DevComponents.DotNetBar;

namespace ClientExam
{
    /// <summary>
    /// Edits the question at one index of an exam and raises SaveAndExitEvent when the user asks to
    /// save.
    /// </summary>
    public class QuestionEditWizard : UserControl
    {
        #region data

        private delegate void delDisplay();
        private delegate void invokeDel(object sender, EventArgs e);
        /// <summary>
        /// Index of the question within _exam, passed to GetQuestionByIndexInThisExam on the worker
        /// thread.
        /// </summary>
        private int _questID;
        internal ExamDetail _exam;
        /// <summary>
        /// Stage value for the question-text editor; answer panels use stages 0 to
        /// ansEditPanels.Length - 1.
        /// </summary>
        private const int stageQuestion = -1;
        /// <summary>
        /// Stays null until ThreadedLoadQuestion returns, which is what Save, Preview and
        /// VisibleChanged test to know loading has finished.
        /// </summary>
        internal Question _curQuestion;
        /// <summary>
        /// Form caption saved while this control is visible, so it can be put back when the control
        /// is hidden.
        /// </summary>
        private string oldTitle = string.Empty;
        private DevComponents.DotNetBar.LabelX _infoLabel;
        private QuestionAndAnswerControl QACtrl;
        private int curStage = stageQuestion;
        private examlib.UserControls.QuestionEditPanel QEditPanel;
        /// <summary>
        /// Filled from QACtrl.GetEditPanels in Display; null when the question has no answer
        /// editors.
        /// </summary>
        private SuperEditPanel[] ansEditPanels;
        #endregion

        #region construction

        public QuestionEditWizard(  ExamDetail exam, int QuestIdInExam,
                                    DevComponents.DotNetBar.LabelX InfoLabel )
        {
            this._exam = exam;
            this._questID = QuestIdInExam;
            this._infoLabel = InfoLabel;
            InitializeComponent();
            // Reading Handle creates the window handle now, so the worker thread's InvokeRequired
            // and BeginInvoke calls in Display can reach the UI thread even before the control is
            // shown.
            IntPtr forceCreationOfHandle = base.Handle;
            // Next and Previous get their captions from the edit panels in setStage, so the
            // designer text is cleared here.
            this.btnNext.Text = "";
            this.btnPrev.Text = "";
            this.btnPreview.Text = ClientShell.getLanguagePhrase("Preview");
            this.btnPreview.Tooltip = ClientShell.getLanguagePhrase("Click to Preview This Question and Answer as the User Would See it");
            this.btnSaveAndExit.Text = ClientShell.getLanguagePhrase("Save");
            this.btnSaveAndExit.Tooltip = ClientShell.getLanguagePhrase("Click to Save this Edit and go back to the Previous Screen");
            this.btnPreview.MouseUp += new MouseEventHandler(btnPreview_MouseUp);
            this.btnSaveAndExit.MouseUp += new MouseEventHandler(btnSaveAndExit_MouseUp);

            this.btnNext.MouseUp += new MouseEventHandler(btnNext_MouseUp);
            this.btnPrev.MouseUp += new MouseEventHandler(btnPrev_MouseUp);


            // start the thread to load up the question.
            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(ThreadedLoadQuestion), new object());

            this.VisibleChanged += new EventHandler(QuestionEditWizard_VisibleChanged);
        }

        void QuestionEditWizard_VisibleChanged(object sender, EventArgs e)
        {
            // On show, appends the UI string for the question's answer type to the form caption,
            // e.g. "Exam Editor" becomes "Exam Editor    -    " followed by that phrase; nothing
            // is appended before the question has loaded.
            if (this.Visible && this._curQuestion != null)
            {
                Form f = this.FindForm();
                this.oldTitle = f.Text;
                f.Text = f.Text + "    -    " + ClientShell.getLanguagePhrase( ClientExamMassStore.getUIStringForType(this._curQuestion.answerDetail ));
            }
            else
            {
                if (!string.IsNullOrEmpty(this.oldTitle))
                {
                    Form f = this.FindForm();
                    f.Text = this.oldTitle;
                    // Clearing the saved title stops a later hide from writing the caption back a
                    // second time.
                    oldTitle = null;
                }
            }
        }

        /// <summary>
        /// Unhooks every handler this control attached in Display before disposing the editors,
        /// then lets QACtrl shut itself down.
        /// </summary>
        public void ControlShutDown()
        {
            if (this.ansEditPanels != null)
            {
                foreach (SuperEditPanel ansCtrl in this.ansEditPanels)
                {
                    if (ansCtrl != null)
                    {
                        ansCtrl.ReDisplayEntireQuestion -= new EventHandler(ansCtrl_ReDisplayEntireQuestion);
                        ansCtrl.setInfoLabelText -= new EventHandler(setInfoLabelText);
                        // Hidden first, so its VisibleChanged handler leaves the step (Windows
                        // raises it as the window is destroyed, Mono does not).
                        ansCtrl.Hide();
                        ansCtrl.Dispose();
                    }
                }
                this.ansEditPanels = null;
            }
            if (this.QEditPanel != null)
            {
                this.QEditPanel.reDisplayQuestion -= new EventHandler(QEditPanel_reDisplayQuestion);
                this.QEditPanel.QuestTimeChanged -= new EventHandler(QEditPanel_QuestTimeChanged);
                this.QEditPanel.setInfoLabelText -= new EventHandler(setInfoLabelText);
                this.QEditPanel.Dispose();
                this.QEditPanel = null;
            }
            if (this.QACtrl != null)
            {
                this.QACtrl.ControlShutDown();
            }
        }


        /// <summary>
        /// separate thread routines.  This thread is to load the question from the exam while keeping the
        /// user interface at least a little responsive.
        /// </summary>
        /// <param name="obj"></param>
        private void ThreadedLoadQuestion(object obj)
        {
            // Runs on a thread-pool thread; Display then marshals itself onto the UI thread to
            // build the controls.
            this._curQuestion = this._exam.GetQuestionByIndexInThisExam(this._questID);

            Display();
        }
        #endregion

        #region display
        private void Display()
        {
            // Called first from the worker thread, so this re-posts the call to the UI thread and
            // returns; the second call builds the controls.
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delDisplay(Display));
                return;
            }

            // Create the object responsible for integrating with the user      
            this.QACtrl = new QuestionAndAnswerControl(true);
            this.QACtrl.Dock = DockStyle.Fill;
            this.Controls.Add(QACtrl);
            this.QACtrl.BringToFront();
            // QACtrl must hold the question before GetEditPanels is called below, since the answer
            // panels come from it.
            this.QACtrl.QuestionToDisplay = this._curQuestion;

            this.QEditPanel = new examlib.UserControls.QuestionEditPanel(this._curQuestion);
            this.QEditPanel.reDisplayQuestion += new EventHandler(QEditPanel_reDisplayQuestion);
            this.QEditPanel.QuestTimeChanged += new EventHandler(QEditPanel_QuestTimeChanged);
            this.QEditPanel.setInfoLabelText += new EventHandler(setInfoLabelText);

            this.ansEditPanels = this.QACtrl.GetEditPanels();

            // With no answer panels there is nothing to step to, so Next is disabled; setStage
            // then hides it.
            if (this.ansEditPanels == null)
            {
                this.btnNext.Enabled = false;
            }
            else
            {
                foreach (SuperEditPanel ansCtrl in this.ansEditPanels)
                {
                    ansCtrl.ReDisplayEntireQuestion += new EventHandler(ansCtrl_ReDisplayEntireQuestion);
                    ansCtrl.setInfoLabelText += new EventHandler(setInfoLabelText);
                }
            }
            // Starts on the question-text editor; setStage adds QEditPanel to pnlEdit and shows
            // only the question half of QACtrl.
            setStage(stageQuestion);
			this.Show();
        }

        void QEditPanel_QuestTimeChanged(object sender, EventArgs e)
        {
            // The recalculation sums the times of the exam's questions, so it is moved off the UI
            // thread.
            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(ThreadedRecalcExamTime), new object());
        }

        void QEditPanel_reDisplayQuestion(object sender, EventArgs e)
        {
            this.QACtrl.questionControl.Display();
        }

        /// <summary>
        /// The text arrives as the sender argument; only a non-empty string replaces the info
        /// label.
        /// </summary>
        void setInfoLabelText(object text, EventArgs e)
        {
            if (text is string && !string.IsNullOrEmpty((string)text))
            {
                this._infoLabel.Text = (string)text;
            }
        }

        void ansCtrl_ReDisplayEntireQuestion(object sender, EventArgs e)
        {
            // Answer panels may raise this off the UI thread, so the call is re-posted with the
            // same sender and arguments.
            if (this.InvokeRequired)
            {
                invokeDel del = new invokeDel(ansCtrl_ReDisplayEntireQuestion);
                object[] args = new object[2] { sender, e };
                this.BeginInvoke(del, args);
                return;
            }
            // Redraws both the question and the answers, since an answer edit can change what
            // either shows.
            this.QACtrl.questionControl.Display();
            this.QACtrl.AnswerDisplay();
        }


        #endregion

        #region navigation

        /// <summary>
        /// The buttons keep the stage in range: Previous is hidden on the question stage and Next
        /// is hidden on the last answer panel.
        /// </summary>
        private void btnNext_MouseUp(object sender, MouseEventArgs e)
        {
            setStage(this.curStage + 1);
        }

        private void btnPrev_MouseUp(object sender, MouseEventArgs e)
        {
            setStage(this.curStage - 1);
        }

        #endregion

        #region save / preview
        public event EventHandler SaveAndExitEvent = null;

        private void btnSaveAndExit_MouseUp(object sender, MouseEventArgs e)
        {
            // Raised only once the question has loaded and someone has subscribed; this control
            // passes itself as the sender.
            if (SaveAndExitEvent != null && this._curQuestion != null)
            {
                SaveAndExitEvent(this, EventArgs.Empty);
            }
        }

        private void btnPreview_MouseUp(object sender, MouseEventArgs e)
        {
            // Like Save, Preview waits until the question has loaded.
            if (this._curQuestion == null)
                return;
            // The preview gets a separate Question filled from the XML text of _curQuestion, not
            // the edited object itself.
            Question previewCopy = new Question(0, _curQuestion.answerDetail.massStore);
            string sqt = utils.SerializeHelper.generateXMLStr(this._curQuestion);
            utils.SerializeHelper.populateFromXML(sqt, previewCopy);

            QuestionPreviewAndMark preview = new QuestionPreviewAndMark(previewCopy, QuestionPreviewAndMark.Type.preview);
            preview.WindowState = System.Windows.Forms.FormWindowState.Maximized;
            preview.ShowDialog(this);
            // A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
            preview.Dispose();
            preview = null;
            previewCopy = null;
        }
        #endregion

        #region Sets the Edit Stage

        /// <summary>
        /// Sets which editing ctrl is active, if any.
        /// </summary>
        /// <param name="stage">index of the answer edit panel, -1 for the Question</param>
        public void setStage(int stage)
        {
            // Next and Previous do nothing until Display has built the editors.
            if (this.QACtrl == null)
                return;
            if (this.curStage < stageQuestion)
            {
                this.curStage = stageQuestion;
            }
            if (this.ansEditPanels == null)
            {
                this.curStage = stageQuestion;
                this.btnNext.Visible = false;
            }
            else
            {
                this.btnNext.Visible = true;
                // Sets Next to point at the first answer panel, which is correct for the question
                // stage; answer stages set their own text below.
                this.btnNext.Text = this.ansEditPanels[0].blurb();
                this.btnNext.Tooltip = ClientShell.getLanguagePhrase("Click to go to") + " " + this.ansEditPanels[0].ToolTipBlurb();

                if (this.curStage > this.ansEditPanels.Length - 1)
                {
                    this.curStage = this.ansEditPanels.Length - 1;
                }
            }

            this.btnPrev.Visible = true;
            
            if (this.QEditPanel != null)
            {
                // Every editor is hidden and pnlEdit emptied, so only the editor for the new stage
                // is left showing.
                this.QEditPanel.Visible = false;
            }
            if (this.ansEditPanels != null)
            {
                foreach (UserControl c in this.ansEditPanels)
                {
                    c.Visible = false;
                }
            }

            this.pnlEdit.Controls.Clear();
            switch (stage)
            {
                case stageQuestion:            // question edit panel
                    this.QACtrl.showOnlyQuestion();
                    this.pnlEdit.Controls.Add(this.QEditPanel);
                    this.QEditPanel.Show();
                    this.btnPrev.Visible = false;
                    break;
                default:            // an answer panel
                    this.QACtrl.showOnlyAnswer();
                    string clicktogoto = ClientShell.getLanguagePhrase("Click to go to") + " ";
                    
                    if (this.ansEditPanels != null &&
                        this.ansEditPanels.Length > stage && this.ansEditPanels[stage] != null)
                    {
                        this.ansEditPanels[stage].Dock = DockStyle.Fill;
                        this.pnlEdit.Controls.Add(this.ansEditPanels[stage]);
                        this.ansEditPanels[stage].Show();
                        // Previous leads back to the question text from the first answer panel and
                        // to the panel before otherwise; e.g. with three panels, stage 1 labels
                        // Previous with panel 0's blurb and Next with panel 2's.
                        if (stage == 0)
                        {
                            this.btnPrev.Text = ClientShell.getLanguagePhrase("Question");
                            this.btnPrev.Tooltip = clicktogoto + ClientShell.getLanguagePhrase("question text");
                        }
                        else
                        {
                            this.btnPrev.Text = this.ansEditPanels[stage - 1].blurb();
                            this.btnPrev.Tooltip = clicktogoto + this.ansEditPanels[stage - 1].ToolTipBlurb();
                        }
                    }
                    // On the last panel (stage 2 of three) there is no further step, so Next is
                    // hidden.
                    if (stage == this.ansEditPanels.Length - 1)
                    {
                        this.btnNext.Visible = false;
                    }
                    else
                    {
                        this.btnNext.Text = this.ansEditPanels[stage + 1].blurb();
                        this.btnNext.Tooltip = clicktogoto + this.ansEditPanels[stage + 1].ToolTipBlurb();
                    }
                    break;
            }
            // Recorded last so that Next and Previous step from the stage just shown.
            this.curStage = stage;
        }
        #endregion

        #region exam time calculations/ updates

        private delegate void delEmpty();
        private void ThreadedRecalcExamTime(object obj)
        {
            int timeAllow = this._exam.TimeAllowed;
            // A TimeAllowed of -1 means the exam has no time limit, so there is nothing to compare
            // against.
            if (timeAllow == -1)
            {
                return;         // unlimited time, no changes nec.
            }
            int totalQtime = ExamDetail.getTotalQuestionTimesForExam(this._exam);
            
            // The allowed time is only ever raised here, never lowered: e.g. 30 allowed with
            // question times totalling 45 becomes 45 and the user is told, while 60 allowed stays
            // 60.
            if (timeAllow < totalQtime)
            {
                this._exam.TimeAllowed = totalQtime;
                this.TellUserExamtimeUpdated();
            }
        }

        private void TellUserExamtimeUpdated()
        {
            if (this.InvokeRequired)
            {
                // Invoke, not BeginInvoke, so the worker thread waits until the message box is
                // closed.
                this.Invoke(new delEmpty(TellUserExamtimeUpdated));
                return;
            }
            DevComponents.DotNetBar.MessageBoxEx.Show( this,
                ClientShell.getLanguagePhrase("This increases the total time for all timed questions, so we have increased the total exam time to match."),
                ClientShell.getLanguagePhrase("Time Allowed For Exam"),
                 MessageBoxButtons.OK);
        }
        #endregion

        #region Component Designer generated code

        private System.ComponentModel.IContainer components = null;
        private DevComponents.DotNetBar.PanelEx pnlBottom;
        private DevComponents.DotNetBar.PanelEx pnlSaveAndPreview;
        private DevComponents.DotNetBar.ButtonX btnPreview;
        private DevComponents.DotNetBar.ButtonX btnSaveAndExit;
        private DevComponents.DotNetBar.PanelEx pnlEdit;
        private DevComponents.DotNetBar.ButtonX btnPrev;
        private DevComponents.DotNetBar.ButtonX btnNext;

        protected override void Dispose(bool disposing)
        {
            // Only the designer's components container is disposed here; the editors are released
            // in ControlShutDown.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.pnlBottom = new DevComponents.DotNetBar.PanelEx();
            this.pnlEdit = new DevComponents.DotNetBar.PanelEx();
            this.pnlSaveAndPreview = new DevComponents.DotNetBar.PanelEx();
            this.btnSaveAndExit = new DevComponents.DotNetBar.ButtonX();
            this.btnPrev = new DevComponents.DotNetBar.ButtonX();
            this.btnNext = new DevComponents.DotNetBar.ButtonX();
            this.btnPreview = new DevComponents.DotNetBar.ButtonX();
            this.pnlBottom.SuspendLayout();
            this.pnlSaveAndPreview.SuspendLayout();
            this.SuspendLayout();
            // 
            // pnlBottom
            // 
            this.pnlBottom.Controls.Add(this.pnlEdit);
            this.pnlBottom.Controls.Add(this.pnlSaveAndPreview);
            this.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.pnlBottom.Location = new System.Drawing.Point(0, 502);
            this.pnlBottom.Name = "pnlBottom";
            this.pnlBottom.Size = new System.Drawing.Size(1079, 109);
            this.pnlBottom.TabIndex = 3;
            // 
            // pnlEdit
            // 
            this.pnlEdit.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pnlEdit.Location = new System.Drawing.Point(0, 0);
            this.pnlEdit.Margin = new System.Windows.Forms.Padding(0);
            this.pnlEdit.Name = "pnlEdit";
            this.pnlEdit.Size = new System.Drawing.Size(833, 109);
            this.pnlEdit.TabIndex = 1;
            // 
            // pnlSaveAndPreview
            // 
            this.pnlSaveAndPreview.Controls.Add(this.btnSaveAndExit);
            this.pnlSaveAndPreview.Controls.Add(this.btnPrev);
            this.pnlSaveAndPreview.Controls.Add(this.btnNext);
            this.pnlSaveAndPreview.Controls.Add(this.btnPreview);
            this.pnlSaveAndPreview.Dock = System.Windows.Forms.DockStyle.Right;
            this.pnlSaveAndPreview.Location = new System.Drawing.Point(833, 0);
            this.pnlSaveAndPreview.Margin = new System.Windows.Forms.Padding(0);
            this.pnlSaveAndPreview.Name = "pnlSaveAndPreview";
            this.pnlSaveAndPreview.Size = new System.Drawing.Size(246, 109);
            this.pnlSaveAndPreview.TabIndex = 0;
            // 
            // btnSaveAndExit
            // 
            this.btnSaveAndExit.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnSaveAndExit.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnSaveAndExit.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnSaveAndExit.Location = new System.Drawing.Point(126, 75);
            this.btnSaveAndExit.Name = "btnSaveAndExit";
            this.btnSaveAndExit.Size = new System.Drawing.Size(116, 30);
            this.btnSaveAndExit.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnSaveAndExit.TabIndex = 0;
            this.btnSaveAndExit.Text = "Save";
            // 
            // btnPrev
            // 
            this.btnPrev.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnPrev.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnPrev.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnPrev.Image = ClientExam.Properties.Resources.previous;
            this.btnPrev.ImageFixedSize = new System.Drawing.Size(26, 26);
            this.btnPrev.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btnPrev.Location = new System.Drawing.Point(5, 5);
            this.btnPrev.Name = "btnPrev";
            this.btnPrev.Size = new System.Drawing.Size(116, 65);
            this.btnPrev.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnPrev.TabIndex = 3;
            this.btnPrev.Text = "Previous";
            // 
            // btnNext
            // 
            this.btnNext.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnNext.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnNext.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnNext.Image = ClientExam.Properties.Resources.next;
            this.btnNext.ImageFixedSize = new System.Drawing.Size(26, 26);
            this.btnNext.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btnNext.Location = new System.Drawing.Point(126, 5);
            this.btnNext.Name = "btnNext";
            this.btnNext.Size = new System.Drawing.Size(116, 65);
            this.btnNext.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnNext.TabIndex = 2;
            this.btnNext.Text = "image d'arriere-plan";
            // 
            // btnPreview
            // 
            this.btnPreview.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnPreview.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnPreview.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnPreview.Location = new System.Drawing.Point(5, 75);
            this.btnPreview.Name = "btnPreview";
            this.btnPreview.Size = new System.Drawing.Size(116, 30);
            this.btnPreview.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnPreview.TabIndex = 1;
            this.btnPreview.Text = "Preview";
            // 
            // QuestionEditWizard
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.pnlBottom);
            this.Name = "QuestionEditWizard";
            this.Size = new System.Drawing.Size(1079, 611);
            this.pnlBottom.ResumeLayout(false);
            this.pnlSaveAndPreview.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
    } // end class
} // namespace
