/*
 * Shows one exam's settings (title, creator, back-navigation, manual marking, question order and
 * time limit) and writes every change straight back to the exam object, calling updateMeInStore
 * after each one. The constructor fills the controls from the exam before it attaches the change
 * handlers, so loading the values does not trigger any writes. Timing switches between an
 * unlimited state (TimeAllowed of -1) and a timed state, and remembers the last positive limit so
 * it can be restored. The Save button only checks that the title is not empty and raises evFinish,
 * because the handlers have already stored every edit.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using ClientExam;

using System.Data.OleDb;
using stores;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;

namespace examlib
{
    /// <summary>
    /// A GUI that allows admins and teachers to view detail of an existing Exam.
    /// </summary>
    /// <remarks>
    /// Create a new ExamEditPanel using an existing Exam.
    /// </remarks>
    public class ExamEditPanel : System.Windows.Forms.UserControl
    {
        #region Declaractions
        private System.Windows.Forms.TextBox tbExamTitle;
        private LabelX labExamTitle;
        private CheckBoxX chkAllowedBack;
        private CheckBoxX chkIsMarkLater;
        private CheckBoxX chkRandomOrder;
        private ButtonX btnTiming;
        private LabelX labTimeAllowed;
        private examlib.UserControls.TimeBox numTimeAllowed;
        private LabelX lblGradingScheme;
        private ComboBoxEx comboGradeScheme;
        internal System.Collections.Generic.Dictionary<uint, string> schemes;
        private ButtonX btnFinish;
        private ButtonX btnNewGrade;
        private ButtonX btnEditGrade;
        private LabelX lblTeachUserName;

        private static string[] truetypesize = { "14", "16", "18", "20", "22", "24", "26", "28", "36", "48", "72" };
        private examdata.client.examProperties.ExamDetail _exam; //The local copy of the exam for this GUI to edit.
        private IExamMassStore _massStore; //The mass extended property store for this exam.
        private enum State { //Different timing states.
            UNLIMIT,
            TIME
        }
        /// <summary>
        /// Set only by setupTimingButtons and read by btnTiming_Click to decide which way to
        /// toggle, so it always matches whether the exam's TimeAllowed is -1.
        /// </summary>
        private State TimingState;
        /// <summary>
        /// If the exam has never had a positive limit, switching timing on starts at 90.
        /// </summary>
        private int PrevTimeAllowed = 90; //Remember the previous time allowed for when they turn timing off and back on again.

        // Required designer variable.
        private System.ComponentModel.IContainer components = null;
        #endregion

        #region Constructor & Dispose
        /// <summary>
        /// Create a new ExamEditPanel using an existing Exam.
        /// </summary>
        /// <param name="exam">The exam to edit.</param>
        /// <param name="massStore">The dictionary of extended properties for this exam.</param>
        public ExamEditPanel(examdata.client.examProperties.ExamDetail exam, IExamMassStore massStore)
        {
            _massStore = massStore;
            _exam = exam;
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            // Do not remove the following line. If it has been removed then the screen updates keep marking the user padding with blackwhite lines
            this.DoubleBuffered = true;
            // Reading Handle makes the control create its window handle here in the constructor,
            // not when it is first shown.
            IntPtr m_hWnd = this.Handle;

            // InitializeComponent has already added the grading controls to Controls, hidden and
            // disabled. Nulling these fields only drops the code's references to them, so any
            // later code that uses these fields will get a null.
            lblGradingScheme = null;
            comboGradeScheme = null;
            btnEditGrade = null;
            btnNewGrade = null;

            //Set Button text depending on localized language.
            btnFinish.Text = ClientShell.getLanguagePhrase("Save");
            btnFinish.Tooltip =ClientShell.getLanguagePhrase("Click to Save this Edit and go back to the Previous Screen");
            //Set content of form depending on the exam.
            tbExamTitle.Text = _exam.Name;
            labTimeAllowed.Text = ClientShell.getLanguagePhrase("Time Allowed For Exam");
            numTimeAllowed.Text = String.Empty;
            chkAllowedBack.Text = ClientShell.getLanguagePhrase("Allow Students to go back to previous question(s)");
            chkIsMarkLater.Text = ClientShell.getLanguagePhrase("Turn Auto-Marking Off and Mark Manually after the exam.");
            chkRandomOrder.Text = ClientShell.getLanguagePhrase("Randomise the order of questions for each student at the start of the exam");
            btnTiming.Text = ClientShell.getLanguagePhrase("Unlimited Time");
            labExamTitle.Text = ClientShell.getLanguagePhrase("Exam Title");
            lblTeachUserName.Text = ClientShell.getLanguagePhrase("Created By") + ":" + _exam.TeacherUserName;
            chkAllowedBack.Checked = _exam.IsAllowedToGoBack;
            chkIsMarkLater.Checked = _exam.IsMarkLater;
            // Only Order.Random ticks the box. Any other order is shown unchecked.
            chkRandomOrder.Checked = (_exam.QuestionOrder == examdata.client.examProperties.ExamDetail.Order.Random);
            // This call can still write to the store at load time if the value read back from the
            // time box differs from the exam's stored time.
            setupTimingButtons(exam.TimeAllowed);

            //Hookup event actions.
            tbExamTitle.TextChanged += new EventHandler(this.textBox1_TextChanged);
            chkAllowedBack.CheckedChanged += new EventHandler(this.chkAllowedBack_CheckedChanged);
            chkIsMarkLater.CheckedChanged += new EventHandler(this.chkIsMarkLater_CheckedChanged);
            chkRandomOrder.CheckedChanged += new EventHandler(this.chkRandomOrder_CheckedChanged);
            btnTiming.Click += new EventHandler(this.btnTiming_Click);
            btnFinish.Click += new EventHandler(btnFinish_Click);
            numTimeAllowed.ValueChanged += new EventHandler(numTimeAllowed_ValueChanged);
        }
        #endregion


        #region Event Processes
        #region Exam is edited
        /// <summary>
        /// Exam title is edittted!
        /// </summary>
        private void textBox1_TextChanged(object sender, EventArgs e)
        {
            if (_exam != null)
            {
                // The title is stored on every keystroke, not once when editing finishes.
                _exam.Name = tbExamTitle.Text;
                _exam.updateMeInStore();
            }
        }
        /// <summary>
        /// Is student allowed to jump back to previous questions state is editted.
        /// </summary>
        private void chkAllowedBack_CheckedChanged(object sender, EventArgs e)
        {
            // Each checkbox handler sets one property and persists it right away. No changes are
            // batched.
            _exam.IsAllowedToGoBack = chkAllowedBack.Checked;
            _exam.updateMeInStore();
        }
        /// <summary>
        /// Is this exam marked later state is editted.
        /// </summary>
        private void chkIsMarkLater_CheckedChanged(object sender, EventArgs e)
        {
            _exam.IsMarkLater = chkIsMarkLater.Checked;
            _exam.updateMeInStore();
        }
        /// <summary>
        /// Is this exam questions shuffled at start.
        /// </summary>
        private void chkRandomOrder_CheckedChanged(object sender, EventArgs e)
        {
            // Unticking always writes Straight. An exam loaded with any other order becomes
            // Straight after the box is toggled on and off.
            _exam.QuestionOrder = chkRandomOrder.Checked ? examdata.client.examProperties.ExamDetail.Order.Random : examdata.client.examProperties.ExamDetail.Order.Straight;
            _exam.updateMeInStore();
        }
        #endregion
        #region Timing Button is Pressed.
        /// <summary>
        /// Setup the timing button based on the TimeAllowed (-1 for unlimited).
        /// </summary>
        /// <param name="TimeAllowed">Valid values: -1 for unlimited time</param>
        private void setupTimingButtons(int TimeAllowed)
        {
            // The time box stays disabled unless the timed branch below runs.
            numTimeAllowed.Enabled = false;
            // -1 is the marker for no time limit.
            if (TimeAllowed == -1) //Timing is off?
            {
                TimingState = State.UNLIMIT;
                btnTiming.Text = ClientShell.getLanguagePhrase("Unlimited Time");
            }
            else //Timing is on.
            {
                TimingState = State.TIME;
                btnTiming.Text = ClientShell.getLanguagePhrase("Time Limit");
                // Reading the value back means the exam records what the time box actually holds,
                // if the box adjusts the number it was given.
                numTimeAllowed.Value = TimeAllowed;
                TimeAllowed = (int)numTimeAllowed.Value;
                numTimeAllowed.Enabled = true;

            }
            //Tell exam object it has been updated.
            if (_exam.TimeAllowed != TimeAllowed)
            {
                _exam.TimeAllowed = TimeAllowed;
                _exam.updateMeInStore();
            }
        }

        /// <summary>
        ///   Event fires when time option is toggled (eg: On and unlimited)
        /// </summary>
        private void btnTiming_Click(object sender, EventArgs e)
        {
            //Remember the previous time allowed for restoration purposes
            if (_exam.TimeAllowed > 0)
                PrevTimeAllowed = _exam.TimeAllowed;
            //Toggle the time allowed.
            switch (TimingState)
            {
                // Restores the remembered limit. For example, an exam at 45 toggled to unlimited
                // first saves 45 into PrevTimeAllowed and stores -1, and toggling back restores
                // 45.
                case State.UNLIMIT:
                    setupTimingButtons(PrevTimeAllowed);
                    break;
                case State.TIME:
                    // Before this point the click handler has already copied any positive current
                    // limit into PrevTimeAllowed, so switching off never loses it.
                    setupTimingButtons(-1);
                    break;
            }
        }
        #endregion
        #region Number Time Allowed is Changed.
        /// <summary>
        /// Changing time allowed proceedure.
        /// </summary>
        private void numTimeAllowed_ValueChanged(object sender, EventArgs e)
        {
            // If the sender is not a TimeBox, nothing is stored.
            examlib.UserControls.TimeBox box = sender as examlib.UserControls.TimeBox;
            if (box != null)
            {
                int exam_time_allowed = (int)box.Value;
                // The sum of the per-question times, used as the lower bound the exam length
                // should meet.
                int time_added = examdata.client.examProperties.ExamDetail.getTotalQuestionTimesForExam(_exam);
                // For example, with the box at 30 and questions totalling 40, the user is asked.
                // Yes raises the exam and the box to 40, and No keeps 30 even though it is shorter
                // than the questions.
                if (exam_time_allowed < time_added)
                {
                    if (DevComponents.DotNetBar.MessageBoxEx.Show(this,
                        ClientShell.getLanguagePhrase("The total time for all questions in the exam is more than what has been allocated for the exam length. Would you like to set the exam length to the total time of all questions?")
                                      , ClientShell.getLanguagePhrase("Timing Error"), MessageBoxButtons.YesNo) == System.Windows.Forms.DialogResult.Yes)
                    {
                        _exam.TimeAllowed = time_added;
                        box.Value = time_added;
                        _exam.updateMeInStore();
                    }
                    else
                    {
                        _exam.TimeAllowed = exam_time_allowed;
                        _exam.updateMeInStore();
                    }
                }
                else
                {
                    // A length equal to or longer than the question total is stored as entered.
                    _exam.TimeAllowed = exam_time_allowed;
                    _exam.updateMeInStore();
                }
            }
        }
        #endregion
        #region Finish/Exit/Back Button has been pressed.
        /// <summary>
        ///  Finish the exam edit
        /// </summary>
        public event EventHandler evFinish;

        /// <summary>
        ///  Button to save and exit.
        /// </summary>
        private void btnFinish_Click(object sender, EventArgs e)
        {
            // An empty title blocks finishing and turns the field red. tbExamTitle_TextChanged
            // clears the red once text is typed again.
            if (string.IsNullOrEmpty(tbExamTitle.Text))
            {
                tbExamTitle.BackColor = Color.FromArgb(255,80,80);
            }
            else 
            if (evFinish != null)
            {
                // Raised only when the title is non-empty and something has subscribed. The panel
                // saves nothing here, because each edit was already stored by its handler.
                evFinish(this, new EventArgs());
            }
        }

        /// <summary>
        /// Remove bg highlight if text in 
        /// </summary>
        private void tbExamTitle_TextChanged(object sender, EventArgs e)
        {
            // This handler only removes the highlight. Emptying the field does not turn it red;
            // only the Save button does that.
            if (tbExamTitle.TextLength > 0)
            {
                tbExamTitle.BackColor = System.Drawing.SystemColors.Window;
            }
        }
        #endregion
        #endregion

        #region Component Designer generated code
        #region Dispose
        /// <summary>
        /// Disposes the designer's component container when called from Dispose, then lets the base
        /// class release the control and its children.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
        #endregion
        #region InitializeComponent
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.tbExamTitle = new System.Windows.Forms.TextBox();
            this.labExamTitle = new DevComponents.DotNetBar.LabelX();
            this.chkAllowedBack = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkIsMarkLater = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkRandomOrder = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.btnTiming = new DevComponents.DotNetBar.ButtonX();
            this.labTimeAllowed = new DevComponents.DotNetBar.LabelX();
            this.comboGradeScheme = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.lblGradingScheme = new DevComponents.DotNetBar.LabelX();
            this.btnFinish = new DevComponents.DotNetBar.ButtonX();
            this.btnNewGrade = new DevComponents.DotNetBar.ButtonX();
            this.btnEditGrade = new DevComponents.DotNetBar.ButtonX();
            this.lblTeachUserName = new DevComponents.DotNetBar.LabelX();
            this.numTimeAllowed = new examlib.UserControls.TimeBox();
            this.SuspendLayout();
            // 
            // tbExamTitle
            // 
            this.tbExamTitle.Location = new System.Drawing.Point(24, 42);
            this.tbExamTitle.Name = "tbExamTitle";
            this.tbExamTitle.Size = new System.Drawing.Size(379, 20);
            this.tbExamTitle.TabIndex = 0;
            this.tbExamTitle.TextChanged += new System.EventHandler(this.tbExamTitle_TextChanged);
            // 
            // labExamTitle
            // 
            this.labExamTitle.AutoSize = true;
            // 
            // 
            // 
            this.labExamTitle.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.labExamTitle.Location = new System.Drawing.Point(13, 22);
            this.labExamTitle.Name = "labExamTitle";
            this.labExamTitle.Size = new System.Drawing.Size(54, 15);
            this.labExamTitle.TabIndex = 1;
            this.labExamTitle.Text = "Exam Title";
            // 
            // chkAllowedBack
            // 
            this.chkAllowedBack.AutoSize = true;
            // 
            // 
            // 
            this.chkAllowedBack.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkAllowedBack.Checked = true;
            this.chkAllowedBack.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkAllowedBack.CheckValue = "Y";
            this.chkAllowedBack.Location = new System.Drawing.Point(24, 102);
            this.chkAllowedBack.Name = "chkAllowedBack";
            this.chkAllowedBack.Size = new System.Drawing.Size(263, 15);
            this.chkAllowedBack.TabIndex = 2;
            this.chkAllowedBack.Text = "Allow Students to go back to previous question(s)";
            // 
            // chkIsMarkLater
            // 
            this.chkIsMarkLater.AutoSize = true;
            // 
            // 
            // 
            this.chkIsMarkLater.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkIsMarkLater.Location = new System.Drawing.Point(24, 125);
            this.chkIsMarkLater.Name = "chkIsMarkLater";
            this.chkIsMarkLater.Size = new System.Drawing.Size(300, 15);
            this.chkIsMarkLater.TabIndex = 3;
            this.chkIsMarkLater.Text = "Turn Auto-Marking Off and Mark Manually after the exam";
            // 
            // chkRandomOrder
            // 
            this.chkRandomOrder.AutoSize = true;
            // 
            // 
            // 
            this.chkRandomOrder.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkRandomOrder.Location = new System.Drawing.Point(24, 148);
            this.chkRandomOrder.Name = "chkRandomOrder";
            this.chkRandomOrder.Size = new System.Drawing.Size(383, 15);
            this.chkRandomOrder.TabIndex = 5;
            this.chkRandomOrder.Text = "Randomise the order of questions for each student at the start of the exam";
            // 
            // btnTiming
            // 
            this.btnTiming.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnTiming.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnTiming.Location = new System.Drawing.Point(24, 206);
            this.btnTiming.Name = "btnTiming";
            this.btnTiming.Size = new System.Drawing.Size(96, 20);
            this.btnTiming.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnTiming.TabIndex = 19;
            this.btnTiming.Text = "Unlimited Time";
            // 
            // labTimeAllowed
            // 
            this.labTimeAllowed.AutoSize = true;
            // 
            // 
            // 
            this.labTimeAllowed.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.labTimeAllowed.Location = new System.Drawing.Point(13, 185);
            this.labTimeAllowed.Name = "labTimeAllowed";
            this.labTimeAllowed.Size = new System.Drawing.Size(119, 15);
            this.labTimeAllowed.TabIndex = 18;
            this.labTimeAllowed.Text = "Time Allowed For Exam";
            // 
            // comboGradeScheme
            // 
            this.comboGradeScheme.DisplayMember = "Text";
            this.comboGradeScheme.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.comboGradeScheme.Enabled = false;
            this.comboGradeScheme.FormattingEnabled = true;
            this.comboGradeScheme.ItemHeight = 14;
            this.comboGradeScheme.Location = new System.Drawing.Point(32, 347);
            this.comboGradeScheme.Name = "comboGradeScheme";
            this.comboGradeScheme.Size = new System.Drawing.Size(217, 20);
            this.comboGradeScheme.TabIndex = 21;
            this.comboGradeScheme.Visible = false;
            // 
            // lblGradingScheme
            // 
            this.lblGradingScheme.AutoSize = true;
            // 
            // 
            // 
            this.lblGradingScheme.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblGradingScheme.Enabled = false;
            this.lblGradingScheme.Location = new System.Drawing.Point(24, 326);
            this.lblGradingScheme.Name = "lblGradingScheme";
            this.lblGradingScheme.Size = new System.Drawing.Size(85, 15);
            this.lblGradingScheme.TabIndex = 22;
            this.lblGradingScheme.Text = "Grading Scheme";
            this.lblGradingScheme.Visible = false;
            // 
            // btnFinish
            // 
            this.btnFinish.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnFinish.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnFinish.Location = new System.Drawing.Point(277, 237);
            this.btnFinish.Name = "btnFinish";
            this.btnFinish.Size = new System.Drawing.Size(130, 30);
            this.btnFinish.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnFinish.TabIndex = 23;
            this.btnFinish.Text = "F";
            // 
            // btnNewGrade
            // 
            this.btnNewGrade.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnNewGrade.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnNewGrade.Enabled = false;
            this.btnNewGrade.Location = new System.Drawing.Point(336, 347);
            this.btnNewGrade.Name = "btnNewGrade";
            this.btnNewGrade.Size = new System.Drawing.Size(75, 20);
            this.btnNewGrade.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnNewGrade.TabIndex = 24;
            this.btnNewGrade.Text = "New";
            this.btnNewGrade.Visible = false;
            // 
            // btnEditGrade
            // 
            this.btnEditGrade.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnEditGrade.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnEditGrade.Enabled = false;
            this.btnEditGrade.Location = new System.Drawing.Point(255, 347);
            this.btnEditGrade.Name = "btnEditGrade";
            this.btnEditGrade.Size = new System.Drawing.Size(75, 20);
            this.btnEditGrade.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnEditGrade.TabIndex = 25;
            this.btnEditGrade.Text = "Edit";
            this.btnEditGrade.Visible = false;
            // 
            // lblTeachUserName
            // 
            this.lblTeachUserName.AutoSize = true;
            // 
            // 
            // 
            this.lblTeachUserName.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblTeachUserName.Location = new System.Drawing.Point(43, 68);
            this.lblTeachUserName.Name = "lblTeachUserName";
            this.lblTeachUserName.Size = new System.Drawing.Size(125, 15);
            this.lblTeachUserName.TabIndex = 26;
            this.lblTeachUserName.Text = "Created By: <username>";
            // 
            // numTimeAllowed
            // 
            this.numTimeAllowed.Enabled = false;
            this.numTimeAllowed.Location = new System.Drawing.Point(132, 206);
            this.numTimeAllowed.Name = "numTimeAllowed";
            this.numTimeAllowed.Size = new System.Drawing.Size(91, 20);
            this.numTimeAllowed.TabIndex = 17;
            this.numTimeAllowed.Text = "00:00:00";
            this.numTimeAllowed.Value = 0L;
            // 
            // ExamEditPanel
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Controls.Add(this.lblTeachUserName);
            this.Controls.Add(this.btnEditGrade);
            this.Controls.Add(this.btnNewGrade);
            this.Controls.Add(this.btnFinish);
            this.Controls.Add(this.lblGradingScheme);
            this.Controls.Add(this.comboGradeScheme);
            this.Controls.Add(this.btnTiming);
            this.Controls.Add(this.labTimeAllowed);
            this.Controls.Add(this.numTimeAllowed);
            this.Controls.Add(this.chkRandomOrder);
            this.Controls.Add(this.chkIsMarkLater);
            this.Controls.Add(this.chkAllowedBack);
            this.Controls.Add(this.labExamTitle);
            this.Controls.Add(this.tbExamTitle);
            this.Name = "ExamEditPanel";
            this.Padding = new System.Windows.Forms.Padding(10);
            this.Size = new System.Drawing.Size(501, 399);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
        #endregion
    }
}
