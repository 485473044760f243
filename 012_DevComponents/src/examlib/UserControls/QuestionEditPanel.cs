/*
 * Shows the per-question settings under the question text: a time limit that can be switched to
 * unlimited and, for some answer types, an attachment button. A limit of -1 means unlimited.
 * setupTimingDisplay turns a limit into the button text, TimingState and the time box state.
 * setupTimingButtons also writes the limit to the question, saves it and raises QuestTimeChanged.
 * bUpdating keeps changes made in code to the time box from being saved back.
 */
using System;
using System.Windows.Forms;

namespace examlib.UserControls
{
    using examdata.client.examProperties;
    using DevComponents.DotNetBar;
    using ClientExam;
    using examlib.UserControls;

    public partial class QuestionEditPanel : UserControl
    {
        /// <summary>
        /// Whether the time box is disabled (UNLIMIT, limit -1) or in use (TIME).
        /// </summary>
        private enum State 
        {
            UNLIMIT,
            TIME
        };

        /// <summary>
        /// True while setupTimingDisplay sets the time box, so tcTimeAllowed_ValueChanged ignores
        /// that change.
        /// </summary>
        private bool bUpdating = false;
        private Question _quest = null;

        public event EventHandler setInfoLabelText;
                       
        public QuestionEditPanel(Question quest)
        {
            // Fallback limit. It is shown when a stored limit is 0 or below but not -1, and it is
            // restored when leaving unlimited if no positive limit was seen.
            PrevTimeAllowed = 90;

            _quest = quest;
            InitializeComponent();
            
            this.DoubleBuffered = true;

            // The time box holds seconds, so 43200 is twelve hours.
            tcTimeAllowed.Maximum = examdata.StaticValues.MaxSecsPerQuestion;

            btnTiming.Text = ClientShell.getLanguagePhrase("Unlimited Time");
            lblTime.Text = ClientShell.getLanguagePhrase("Time Limit");

            // Placed after the label text is translated, so the buttons follow the label's actual
            // width.
            btnTiming.Left = lblTime.Right + 8;
            tcTimeAllowed.Left = btnTiming.Right + 8;

            btnAttach.Text = ClientShell.getLanguagePhrase("Add Attachment");
            btnAttach.Tooltip = ClientShell.getLanguagePhrase("Click to add an attachment to this question (e.g. Video or Audio)");
            lblAttachDesc.Text = ClientShell.getLanguagePhrase("Attach a file to the answer. (e.g. Video or Audio)");

            setupTimingDisplay(_quest.answerDetail.TimeAllowed);

            // Only these answer types set the attachment visibility here; any other name keeps the
            // designer's setting.
            string className = Question.getNameFromAnswer(_quest.answerDetail);
            switch (className)
            {
                case "Attach":
                case "DropDown":
                case "Essay":
                case "MultiChoice":
                case "OrderRank":
                    {
                        btnAttach.Visible = true;
                        lblAttachDesc.Visible = true;
                        break;
                    }

                case "ColourPic":
                case "DragDrop":
                case "HotSpot":
                case "Match":
                    {
                        btnAttach.Visible = false;
                        lblAttachDesc.Visible = false;
                        break;
                    }
            }

            this.VisibleChanged += new EventHandler(QuestionEditPanel_VisibleChanged);
        }

        void QuestionEditPanel_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                if (setInfoLabelText != null)
                {
                    string sInfo = ClientShell.getLanguagePhrase("Type in your Question, and set any Time Limit (Optional)");
                    if (btnAttach.Visible == true)
                    {
                        sInfo = String.Format("{0}\n{1}", ClientShell.getLanguagePhrase("Type in your Question, and set any Time Limit (Optional)"), ClientShell.getLanguagePhrase("Add any attachments you want as part of the question"));
                    }
                    // The info text is passed as the sender, not in the EventArgs, so listeners
                    // must read it from sender.
                    setInfoLabelText(sInfo, EventArgs.Empty);
                }
                if (reDisplayQuestion != null)
                {
                    reDisplayQuestion(this, EventArgs.Empty);
                }
            }
        }

        public event EventHandler QuestTimeChanged;

        #region Event Handlers
        private void tcTimeAllowed_ValueChanged(object sender, EventArgs e)
        {
            if (bUpdating == false)
            {
                TimeBox  ctrl = sender as TimeBox;
                if (ctrl != null)
                {
                    // Reached only when the change did not come from setupTimingDisplay. The box
                    // value becomes the question's limit and is saved before listeners are told.
                    _quest.answerDetail.TimeAllowed = (int)ctrl.Value;
                    _quest.updateMeInStore();
                    if (QuestTimeChanged != null)
                    {
                        QuestTimeChanged(this, EventArgs.Empty);
                    }
                }
            }
        }

        private void btnTiming_Click(object sender, EventArgs e)
        {
            // A positive limit is remembered so that switching to unlimited and back restores it.
            // With 120 stored, the first click keeps 120 and sets -1; the second finds -1, still
            // holds 120 and restores it.
            if (_quest.answerDetail.TimeAllowed > 0)
                PrevTimeAllowed = _quest.answerDetail.TimeAllowed;

            switch (TimingState)
            {
                case State.UNLIMIT:
                    setupTimingButtons(PrevTimeAllowed);
                    break;

                case State.TIME:
                    setupTimingButtons(-1);
                    break;
            }
        }

        #endregion

        #region Util
        private void setupTimingButtons(int TimeAllowed)
        {
            setupTimingDisplay(TimeAllowed);
            
            // Unlike setupTimingDisplay, this writes the limit into the question and saves it
            // before raising QuestTimeChanged.
            _quest.answerDetail.TimeAllowed = TimeAllowed;
            _quest.answerDetail.updateMeInStore();
            if (QuestTimeChanged != null)
            {
                QuestTimeChanged(this, EventArgs.Empty);
            }
        }

        private void setupTimingDisplay(int TimeAllowed)
        {
            switch(TimeAllowed)
            {
                case -1:
                    {
                        TimingState = State.UNLIMIT;
                        btnTiming.Text = ClientShell.getLanguagePhrase("Unlimited Time");
                        tcTimeAllowed.Enabled = false;
                        break;
                    }

                default:
                    {
                        TimingState = State.TIME;
                        btnTiming.Text = ClientShell.getLanguagePhrase("Time Limit");
                        bUpdating = true;
                        // A limit of 0 or below, other than -1, shows PrevTimeAllowed: 0 shows 90
                        // on a new panel. The stored limit is not changed here.
                        tcTimeAllowed.Value = (TimeAllowed <= 0) ? PrevTimeAllowed : TimeAllowed;
                        bUpdating = false;
                        tcTimeAllowed.Enabled = true;
                        break;
                    }
            }
        }
        #endregion

        #region Vars
        private State TimingState;
        private int PrevTimeAllowed;
        #endregion

		public event EventHandler reDisplayQuestion;

		private void btnAttach_Click(object sender, EventArgs e)
		{
            // Allowed only while the question has fewer than 70 attachments; at 70 or more the
            // dialog is not opened.
            if (_quest.questionDetail.getNumOfAttachments() < 70)
            {

                EditAttachSelectDialog selFile = new EditAttachSelectDialog(this, _quest.answerDetail.massStore, examdata.client.examProperties.AttachmentType.ANY);
                IntPtr p = selFile.Handle;
                if (selFile.ShowDialog(this) == DialogResult.OK)
                {
                    // addAttachment returns false for a file already attached; the question is
                    // still redisplayed and saved in that case.
                    if (!_quest.questionDetail.addAttachment(selFile.FileID))
                    {
                        DevComponents.DotNetBar.MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("The Selected Attachment Is already attached to this Question."),
                                                                        ClientShell.getLanguagePhrase("Duplicate"),
                                                                        MessageBoxButtons.OK);
                    }
                    if(reDisplayQuestion != null)
                    {
                        reDisplayQuestion(this, EventArgs.Empty);
                    }
                                        
                    _quest.updateMeInStore();
                }
            }
            else
            {
                MessageBox.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."), ClientShell.getLanguagePhrase("Maximum Items Reached"), MessageBoxButtons.OK);
            }
            
		}
    }
}
