/*
 * Hosts one exam question above its answer widget, with a splitter between them and a full-size
 * "timed out" overlay that can cover both. Setting QuestionToDisplay hides the overlay, passes the
 * question to the question view and calls UpdateLayout. UpdateLayout gets an answer widget from
 * ControlManager (the edit or the normal variant, chosen by the constructor flag), wires it to
 * this control and puts it in AnswerPan. From then on, scroll, lock, marking and shutdown calls
 * are forwarded to that widget, and its LayoutAnswerControl event drives the centring in
 * LayoutAnswer.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using ExamClient.UserControls;
using examlib.UserControls;
using examlib;
using examdata;
using ClientExam.QuestionWizard;
using DevComponents.DotNetBar;



namespace ClientExam {
    public class QuestionAndAnswerControl : UserControl {
        public QuestionDisplay questionControl;
        private examdata.client.examProperties.Question _questionToDisplay;
        protected CustomUserControl answerControl;
        public delegate void InvokeDelegate();
        private bool EditMode ;
        private System.ComponentModel.IContainer components;
        internal examlib.UserControls.HotSpotUI.MyPanel AnswerPan;
        protected DevComponents.DotNetBar.ExpandableSplitter expandableSplitter2;
        private System.Windows.Forms.Button QuestBlocker;
        private DevComponents.DotNetBar.LabelX lblAnswerDescription;

        /// <summary>
        /// InitializeComponent must run first because the rest of the constructor uses the
        /// designer-created splitter, overlay and label.
        /// </summary>
        public QuestionAndAnswerControl(bool _editmode) {
            EditMode = _editmode;
            this.InitializeComponent();
            this.DoubleBuffered = true;
            if (!EditMode) {
                this.questionControl = new QuestionDisplay();
            } else {
                this.questionControl = new QuestionEditors.QuestionUI.EQuestionDisplay();
            }
            this.questionControl.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.questionControl.BackColor = System.Drawing.Color.White;
            this.questionControl.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.questionControl.Dock = System.Windows.Forms.DockStyle.Top;
            this.questionControl.Location = new System.Drawing.Point(0, 0);
            this.questionControl.Name = "questionControl";
            this.questionControl.QuestionToDisplay = null;
            this.questionControl.Size = new System.Drawing.Size(950, 430);
            this.questionControl.TabIndex = 16;
            // Added last, so it is docked first and sits above the splitter, with AnswerPan
            // filling the space that remains.
            this.Controls.Add(this.questionControl);
            
            // Reading Handle forces the window handle to be created, so InvokeRequired and
            // BeginInvoke work before the control is shown.
            IntPtr handle = this.Handle;

            QuestBlocker.Text = ClientShell.getLanguagePhrase("Question Timed Out");
           
            this.expandableSplitter2.BackColor = examdata.Theme.Splitter1Colour;
            this.expandableSplitter2.BackColor2 = examdata.Theme.Splitter2Colour;
            this.expandableSplitter2.HotBackColor = examdata.Theme.SplitterOverGradient1Colour;
            this.expandableSplitter2.HotBackColor2 = examdata.Theme.SplitterOverGradient2Colour;
            this.BackColor = examdata.Theme.BackColour;
            this.QuestBlocker.Visible = false;
            // Keeps the overlay on top of every sibling, so once it is shown it covers the
            // question, the splitter and the answer area.
            this.QuestBlocker.BringToFront();

            if (_editmode) {
                lblAnswerDescription.Visible = false;
            }
            this.expandableSplitter2.Visible = true;
            // Collapsing the splitter hides the question view.
            this.expandableSplitter2.ExpandableControl = questionControl; 
            this.questionControl.setDivide += new EventHandler(questionControl_setDivide);
        }

       

        public examdata.client.examProperties.Question QuestionToDisplay {
            get {
                return this._questionToDisplay;
            }
            set {
                // A null value is ignored and the previous question stays in place, so
                // ControlShutDown is the only way to clear it.
                if (value != null) {
                    this.UnLockQuestion();
                this._questionToDisplay = value;
                this.questionControl.QuestionToDisplay = value;
                this.UpdateLayout();
                }
            }
        }

        private void questionControl_setDivide(object sender, EventArgs e) {
            // The +3 leaves room for the border, and the result is capped at 200: a 150 px panel
            // gives 153, while a 300 px panel gives 303, which becomes 200.
            int splitPosition = this.questionControl.questionPanel.Height + 3;
            if (splitPosition > 200) {
                splitPosition = 200;
            }
            this.expandableSplitter2.SplitPosition = splitPosition;
        }

        public ClientExam.QuestionWizard.SuperEditPanel[] GetEditPanels() {
            if (this.answerControl != null && this.answerControl is examlib.UserControls.IEditMode) {
                return ((examlib.UserControls.IEditMode)this.answerControl).GetEditPanels();
            }
            // Null when there is no answer widget or it does not implement IEditMode, so callers
            // must check for it.
            return null;
        }

        public void UpdateLayout() {
            if (this.InvokeRequired) {
                // BeginInvoke is asynchronous, so a call from another thread returns before the
                // layout has changed.
                this.BeginInvoke(new QuestionAndAnswerControl.InvokeDelegate(this.UpdateLayout));
                return;
            }
            if (this.QuestionToDisplay != null) {
                if (this.answerControl != null) {
                    this.answerControl.Hide();
                }
                this.AnswerPan.Controls.Remove(this.answerControl);
                CustomUserControl cUC;
                if (EditMode) {
                    cUC = ControlManager.GetEditControl(this.QuestionToDisplay.answerDetail,this);
                } else {
                    cUC = ControlManager.GetControl(this.QuestionToDisplay.answerDetail,this);
                }
                
                if (cUC != null) {
                    if (!cUC.Created) {
                        cUC.CreateControl();
                    }
                    // The old widget is shut down only when the new one is a different type. If
                    // ControlManager returns null, the previous widget stays as answerControl and
                    // is added again with the new question.
                    if ((this.answerControl != null) && (cUC.GetType() != this.answerControl.GetType())) {
                        this.answerControl.ShutDown();
                    }
                    answerControl = cUC;
                    lblAnswerDescription.Text = answerControl.HowToStr();
                }
                
                if (answerControl != null) {
                    this.answerControl.setParent(this);
                    this.answerControl.LayoutAnswerControl += new EventHandler(answerControl_LayoutAnswerControl);
                    this.answerControl.QuestionToDisplay = this.QuestionToDisplay;
                    this.AnswerPan.Controls.Add(answerControl);
                    this.lblAnswerDescription.Dock = DockStyle.Top;
                    answerControl.BringToFront();
                    this.AnswerPan.AutoScroll = true;
                    AnswerPan.AutoScrollMargin = new System.Drawing.Size(8, 8);
                    answerControl.Location = new System.Drawing.Point(3,3);
                    this.ActiveControl = answerControl;
                    // Scrolls the panel back to the description label, so each new question opens
                    // at the top of the answer area.
                    AnswerPan.ScrollControlIntoView(lblAnswerDescription);
                } 
            } 
        }

        public int WidthAnswer {
            get {
                // The 16 px is a margin for the scrollbar and padding: a 950 px panel gives 934.
                return AnswerPan.Width - 16;
            }
        }

        public int HeightAnswer {
            get {
                // With a 591 px panel and the 23 px label, this gives 591 - 23 - 16 = 552.
                return AnswerPan.Height - lblAnswerDescription.Height - 16;
            }
        }

        void answerControl_LayoutAnswerControl(object sender, EventArgs e) {
                LayoutAnswer();
        }

        private void LayoutAnswer() {
            if (lblAnswerDescription.Visible) {
                lblAnswerDescription.Width = AnswerPan.Width - 16;
            }

            if (!EditMode) {
                if (AnswerPan != null)
                    if (answerControl != null) {
                        // Centres the widget horizontally: with a 950 px panel and a 600 px
                        // widget, x = 475 - 300 = 175.
                        int x = (AnswerPan.Width / 2) - (answerControl.Width / 2);
                        if (x < 8) {
                            
                            // A widget wider than the panel gives a negative or tiny x (a 1000 px
                            // widget gives -25). In that case it is pinned 8 px from the display
                            // rectangle's left edge, which moves with the horizontal scroll.
                            x = AnswerPan.DisplayRectangle.Location.X + 8;
                        }
                        // Places the widget 8 px below the label (23 + 8 = 31 for a label at the
                        // top), or 8 px from the top when the label is hidden.
                        answerControl.Location = new System.Drawing.Point(x, ((!lblAnswerDescription.Visible) ? 0 : (lblAnswerDescription.Bottom)) + 8);
                    }
            }
            AnswerPan.AutoScroll = true;
        }

        public void showOnlyQuestion() {
            this.expandableSplitter2.AnimationTime = 0;
            this.expandableSplitter2.Expanded = true;
            this.AnswerPan.Visible = false;
            this.expandableSplitter2.Visible = false;
            this.expandableSplitter2.MinExtra = 0;
            this.expandableSplitter2.MaximumSize = new Size(1, 1);
            this.expandableSplitter2.Height = 0;
            // A split position equal to the full height gives the question all the space, now that
            // the answer panel and splitter are hidden.
            this.expandableSplitter2.SplitPosition = this.Height;
        }

        public void showOnlyAnswer() {
            this.expandableSplitter2.AnimationTime = 0;
            this.AnswerPan.Visible = true;
            // Collapsing the splitter hides the question view, because it is the splitter's
            // ExpandableControl.
            this.expandableSplitter2.Expanded = false;
            this.expandableSplitter2.Visible = false;
            this.expandableSplitter2.SplitPosition = 0;   
            this.AnswerDisplay();
        }

        public void AnswerDisplay() {
                        
                if (this.answerControl != null) {
                    // Display loads the background image on a pool thread and calls the widget's
                    // DisplayControl back on the UI thread.
                    this.answerControl.Display();
                } 
                   
        }

        public void ControlShutDown() {
            if (this.answerControl != null) {
                this.answerControl.ShutDown();
            }
            this.questionControl.ControlShutDown();
            this._questionToDisplay = null;
        }

        /// <summary>
        /// LockAnswer runs on the UI thread after the marshal check, so it runs once per call,
        /// and only when an answer widget exists.
        /// </summary>
        internal void LockQuestion() {
            if (this.InvokeRequired ) {
                // Invoke is synchronous, unlike the BeginInvoke in UpdateLayout, so the overlay is
                // visible and the widget is locked before a call from another thread returns.
                this.Invoke(new delEmpty(this.LockQuestion));
                return;
            }
            this.QuestBlocker.Visible = true;
            if (this.answerControl != null) {
                this.answerControl.LockAnswer();
                this.answerControl.lockDisplayforMarking(true);
            }
            // Moving focus to the overlay stops keyboard input from reaching the answer widget.
            this.ActiveControl = QuestBlocker;
        }

        internal void UnLockQuestion() {
            // Only hides the overlay and leaves the widget's lock flag and marking state as they
            // are. It does not marshal, so it must be called on the UI thread.
            this.QuestBlocker.Visible = false;
        }

        internal void lockDisplayForMarking(bool lockDisplay) {
            // Disables the question view while marking is on and enables it again when marking is
            // off.
            questionControl.Enabled = !lockDisplay;
            if (answerControl != null) {
                answerControl.lockDisplayforMarking(lockDisplay);
                // The instruction text is read again because a widget's HowToStr may depend on its
                // lock state.
                lblAnswerDescription.Text = answerControl.HowToStr();
            }
        }

        

       
        private void QuestionAndAnswerControl_SizeChanged(object sender, EventArgs e) {
            // Auto-scroll stays off during the resize redisplay until LayoutAnswer or UpdateLayout
            // turns it back on.
            this.AnswerPan.AutoScroll = false;
            AnswerDisplay();
        }

        private delegate void delEmpty();

        private void AnswerPan_Scroll(object sender, ScrollEventArgs e) {
            if (this.answerControl != null) {
                // Lets the answer widget react to the panel's scrolling.
                this.answerControl.OnScroll(sender,e);
            }
        }

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.expandableSplitter2 = new DevComponents.DotNetBar.ExpandableSplitter();
            this.QuestBlocker = new System.Windows.Forms.Button();
            this.AnswerPan = new examlib.UserControls.HotSpotUI.MyPanel();
            this.lblAnswerDescription = new DevComponents.DotNetBar.LabelX();
            this.AnswerPan.SuspendLayout();
            this.SuspendLayout();
            // 
            // expandableSplitter2
            // 
            this.expandableSplitter2.BackColor = System.Drawing.Color.BlueViolet;
            this.expandableSplitter2.BackColor2 = System.Drawing.Color.Lime;
            this.expandableSplitter2.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.None;
            this.expandableSplitter2.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.None;
            this.expandableSplitter2.Dock = System.Windows.Forms.DockStyle.Top;
            this.expandableSplitter2.ExpandFillColor = System.Drawing.Color.FromArgb(0, 45, 150);
            this.expandableSplitter2.ExpandFillColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.expandableSplitter2.ExpandLineColor = System.Drawing.SystemColors.ControlText;
            this.expandableSplitter2.ExpandLineColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.expandableSplitter2.GripDarkColor = System.Drawing.SystemColors.ControlText;
            this.expandableSplitter2.GripDarkColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.expandableSplitter2.GripLightColor = System.Drawing.Color.FromArgb(223, 237, 254);
            this.expandableSplitter2.GripLightColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.expandableSplitter2.HotBackColor = System.Drawing.Color.FromArgb(254, 142, 75);
            this.expandableSplitter2.HotBackColor2 = System.Drawing.Color.FromArgb(255, 207, 139);
            this.expandableSplitter2.HotBackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground2;
            this.expandableSplitter2.HotBackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground;
            this.expandableSplitter2.HotExpandFillColor = System.Drawing.Color.FromArgb(0, 45, 150);
            this.expandableSplitter2.HotExpandFillColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.expandableSplitter2.HotExpandLineColor = System.Drawing.SystemColors.ControlText;
            this.expandableSplitter2.HotExpandLineColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.expandableSplitter2.HotGripDarkColor = System.Drawing.Color.FromArgb(0, 45, 150);
            this.expandableSplitter2.HotGripDarkColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.expandableSplitter2.HotGripLightColor = System.Drawing.Color.FromArgb(223, 237, 254);
            this.expandableSplitter2.HotGripLightColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.expandableSplitter2.Location = new System.Drawing.Point(0, 0);
            this.expandableSplitter2.Name = "expandableSplitter2";
            this.expandableSplitter2.Size = new System.Drawing.Size(950, 10);
            this.expandableSplitter2.TabIndex = 18;
            this.expandableSplitter2.TabStop = false;
            // 
            // QuestBlocker
            // 
            this.QuestBlocker.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.QuestBlocker.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.QuestBlocker.BackColor = System.Drawing.Color.FromArgb(163, 170, 174);
            this.QuestBlocker.FlatAppearance.BorderSize = 0;
            this.QuestBlocker.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(163, 170, 174);
            this.QuestBlocker.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(163, 170, 174);
            this.QuestBlocker.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.QuestBlocker.Font = new System.Drawing.Font("Microsoft Sans Serif", 24F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.QuestBlocker.ForeColor = System.Drawing.SystemColors.ControlLightLight;
            this.QuestBlocker.Image = global::ClientExam.Properties.Resources.TimedOut800x800;
            this.QuestBlocker.Location = new System.Drawing.Point(0, 0);
            this.QuestBlocker.Name = "QuestBlocker";
            this.QuestBlocker.Size = new System.Drawing.Size(950, 601);
            this.QuestBlocker.TabIndex = 22;
            this.QuestBlocker.Text = "Question Timed Out";
            this.QuestBlocker.UseVisualStyleBackColor = false;
            this.QuestBlocker.Visible = false;
            // 
            // AnswerPan
            // 
            this.AnswerPan.AutoScroll = true;
            this.AnswerPan.Controls.Add(this.lblAnswerDescription);
            this.AnswerPan.Dock = System.Windows.Forms.DockStyle.Fill;
            this.AnswerPan.Location = new System.Drawing.Point(0, 10);
            this.AnswerPan.Name = "AnswerPan";
            this.AnswerPan.Size = new System.Drawing.Size(950, 591);
            this.AnswerPan.TabIndex = 17;
            this.AnswerPan.Scroll += new System.Windows.Forms.ScrollEventHandler(this.AnswerPan_Scroll);
            // 
            // lblAnswerDescription
            // 
            this.lblAnswerDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblAnswerDescription.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblAnswerDescription.Location = new System.Drawing.Point(0, 0);
            this.lblAnswerDescription.Name = "lblAnswerDescription";
            this.lblAnswerDescription.Size = new System.Drawing.Size(950, 23);
            this.lblAnswerDescription.TabIndex = 0;
            this.lblAnswerDescription.Text = "labelX1";
            this.lblAnswerDescription.TextAlignment = System.Drawing.StringAlignment.Center;
            // 
            // QuestionAndAnswerControl
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Controls.Add(this.QuestBlocker);
            this.Controls.Add(this.AnswerPan);
            this.Controls.Add(this.expandableSplitter2);
            this.Name = "QuestionAndAnswerControl";
            this.Size = new System.Drawing.Size(950, 601);
            this.SizeChanged += new System.EventHandler(this.QuestionAndAnswerControl_SizeChanged);
            this.AnswerPan.ResumeLayout(false);
            this.ResumeLayout(false);
        }
        
    }
}
