/*
 * Holds the base classes for question wizard edit panels. SuperEditPanel keeps the answer being
 * edited and the control that draws it, raises events so a host can set its info label or redraw
 * the whole question, and offers helpers to save and redraw the answer.
 * EditPanelGenericAddAndScroll adds an Add button and a scrolling panel, and rebuilds the panel's
 * contents from the controls a subclass returns from generateControls.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;

using DevComponents.DotNetBar;
using examlib.Usercontrols;
using examlib.UserControls;
using examdata.client.examProperties;

namespace ClientExam.QuestionWizard
{
    public class SuperEditPanel : UserControl
    {
        protected bool loading = false;

        protected CustomUserControl answerControl;
        protected AnswerDetail answerDetail;

        /// <summary>
        /// Must be called before any save or redraw helper, since they all use these two fields.
        /// </summary>
        public virtual void init(AnswerDetail answer, CustomUserControl ctrl) {
            answerDetail = answer;
            answerControl = ctrl;
            return;
        }

        public SuperEditPanel() {
            this.DoubleBuffered = true;
            return;
        }

        public virtual string blurb() {
            return string.Empty;
        }
        public virtual string ToolTipBlurb()
        {
            return string.Empty;
        }

        #region Forced SetInfoLabelText
        public event EventHandler setInfoLabelText;
        /// <summary>
        /// The text is passed as the sender of the event, not in its arguments.
        /// </summary>
        protected void InfoLabelText(string txt) {
            if (setInfoLabelText != null) {
                setInfoLabelText(txt, new EventArgs());
            }
        }
        #endregion

        #region Force Question Display Redisplay
        public event EventHandler ReDisplayEntireQuestion;
        /// <summary>
        /// Saves first so the redrawn question shows the stored state.
        /// </summary>
        protected void SaveAndRedisplayQuestion() {
            SaveOnly();
            if (ReDisplayEntireQuestion != null) {
                ReDisplayEntireQuestion(this, new EventArgs());
            }
            return;
        }
        #endregion

        #region Force ReDisplay Answer
        /// <summary>
        /// Runs calcMinSize and the save on a thread pool thread, and only the Display call is then
        /// marshaled back to the UI thread.
        /// </summary>
        protected virtual void RecalcSaveAndReDrawAnswer() {
            ThreadPool.QueueUserWorkItem(ThreadedReCalcMinSizeAndDisplayAnswer, new object());
        }

        private void ThreadedReCalcMinSizeAndDisplayAnswer(object obj) {
            answerControl.calcMinSize();
            this.saveAndReDisplayAnswer();
        }

        protected void saveAndReDisplayAnswer() {
            SaveOnly();
            redisplayAnswer();
        }

        protected void redisplayAnswer() {
            // When called off the UI thread, the method calls itself again through BeginInvoke and
            // returns straight away.
            if (this.InvokeRequired) {
                this.BeginInvoke(new DELredisplayAnswer(redisplayAnswer));
                return;
            }
            answerControl.Display();
        }

        protected void SaveOnly() {
            answerDetail.updateMeInStore();
        }
        #endregion

        #region Delegates
        delegate void DELredisplayAnswer();
        #endregion
    }

    public abstract class EditPanelGenericAddAndScroll : SuperEditPanel
    {
        private System.ComponentModel.IContainer components;

        protected ButtonX btnAdd;
        protected DoubleBufferedPanel scrollPnl;

        /// <summary>
        /// init runs before InitializeComponent, and subclass constructors set the real button text
        /// after this one finishes.
        /// </summary>
        public EditPanelGenericAddAndScroll(AnswerDetail answer, CustomUserControl ctrl) : base() {
            init(answer, ctrl);
            InitializeComponent();

            btnAdd.Text = "GenericAdd";

            VisibleChanged += new EventHandler(EditPanelGenericAddAndScroll_VisibleChanged);
        }

        public abstract void controlVisibleChanged();

        /// <summary>
        /// The Add click handler is attached when the panel becomes visible and detached when it is
        /// hidden, then the subclass's controlVisibleChanged runs.
        /// </summary>
        void EditPanelGenericAddAndScroll_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                btnAdd.Click += new EventHandler(btnAdd_Click);
            }
            else
            {
                btnAdd.Click -= new EventHandler(btnAdd_Click);
            }
            controlVisibleChanged();

            
        }
        protected abstract void btnAdd_Click(object sender, EventArgs e);

        protected abstract List<Control> generateControls();

        /// <summary>
        /// New controls are built before the old ones are removed, and the old ones are disposed
        /// only after the swap so their handles are released.
        /// </summary>
        protected void InitControls()
        {
            List<Control> ctrls = new List<Control>();
            
            ctrls.AddRange(generateControls());

            List<Control> todisp = new List<Control>();
            foreach (Control ctrl in scrollPnl.Controls)
                todisp.Add(ctrl);

            scrollPnl.SuspendLayout();
            scrollPnl.Controls.Clear();
            scrollPnl.Controls.AddRange(ctrls.ToArray());
            scrollPnl.ResumeLayout();

            foreach (Control ctrl in todisp)
            {
                ctrl.Dispose();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Places the Add button down the left side and the auto-scrolling panel to its right,
        /// anchored so it stretches with the control.
        /// </summary>
        private void InitializeComponent()
        {
            this.btnAdd = new DevComponents.DotNetBar.ButtonX();
            this.scrollPnl = new DoubleBufferedPanel();
            this.SuspendLayout();
            // 
            // btnAdd
            // 
            this.btnAdd.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnAdd.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.btnAdd.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnAdd.Location = new System.Drawing.Point(8, 8);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(54, 134);
            this.btnAdd.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnAdd.TabIndex = 1;
            this.btnAdd.Text = "Add Generic";
            // 
            // scrollPnl
            // 
            this.scrollPnl.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.scrollPnl.AutoScroll = true;
            this.scrollPnl.Location = new System.Drawing.Point(71, 8);
            this.scrollPnl.Name = "scrollPnl";
            this.scrollPnl.Size = new System.Drawing.Size(323, 134);
            this.scrollPnl.TabIndex = 2;
            // 
            // EditPanelGenericAddAndScroll
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.DoubleBuffered = true;
            this.Controls.Add(this.scrollPnl);
            this.Controls.Add(this.btnAdd);
            this.Name = "EditPanelGenericAddAndScroll";
            this.Size = new System.Drawing.Size(394, 150);
            this.ResumeLayout(false);

        }
    }
   
}
