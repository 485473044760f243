/*
 * Turns the read-only question view into an editor by hiding the inherited label and showing a
 * multiline text box whose edits are written back to the question and saved to its store. Display
 * sizes the text panel and, when the question has attachments, shows a disabled file button with
 * an hourglass, then queues getAttachlistThreaded on the thread pool. DisplayAttach, which may be
 * called from another thread, is marshaled to the UI thread and repeats the layout with the final
 * button image, visibility and enabled state. The progchange flag stops programmatic text loads
 * from being saved back as edits.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;

using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;

using ClientExam;

using examlib;
using examlib.UserControls;
using examdata;
using examdata.client;
using examdata.client.examProperties;

namespace ClientExam.QuestionEditors.QuestionUI
{
    public class EQuestionDisplay : QuestionDisplay
    {
        private System.ComponentModel.IContainer components;
        private TextBoxX txtEditText;
        /// <summary>
        /// Set to true only while the code itself assigns txtEditText.Text, so textbox_TextChanged
        /// can tell loading apart from user typing.
        /// </summary>
        private bool progchange;

        public EQuestionDisplay() : base() {
            InitializeComponent();

            // Reading Handle forces the window handle to exist, which InvokeRequired and
            // BeginInvoke in DisplayAttach depend on.
            IntPtr h = Handle;
            DoubleBuffered = true;

            txtEditText.Font = QuestionTextLabel.Font;
            txtEditText.ForeColor = Theme.ForeColour;
            txtEditText.WatermarkText = ClientShell.getLanguagePhrase("Enter Question Text Here");
            txtEditText.TextChanged += new EventHandler(textbox_TextChanged);
        }

        /// <summary>
        /// Copies the typed text into the question detail and saves it on every keystroke, unless
        /// the change came from Display or DisplayAttach or no question is set.
        /// </summary>
        private void textbox_TextChanged(object sender, EventArgs e) {
            if (!progchange && QuestionToDisplay != null)
            {
                QuestionToDisplay.questionDetail.text = txtEditText.Text;
                QuestionToDisplay.updateMeInStore();
            }
        }

        public override void Display() {
            if (QuestionToDisplay != null) {
                hideFileControl();

                bool hasAttach = false;
                questionPanel.Dock = DockStyle.Fill;
                // The hourglass and disabled button stand in until DisplayAttach has the real
                // attachment list.
                if (QuestionToDisplay.questionDetail.getNumOfAttachments() > 0 ) {
                    hasAttach = true;
                    btnFile.Enabled = false;
                    btnFile.Image = btnFile.Image = ClientExam.Properties.Resources.Hourglass;
                }

                int filesize = getButtonWidth(hasAttach);

                questionPanel.Dock = System.Windows.Forms.DockStyle.Fill;
                // The text panel fills the question panel less an 8px margin and the file button
                // column, e.g. a 400x200 panel with a 50px button width gives 342x184.
                pnlQuestionTxt.Size = new System.Drawing.Size(questionPanel.Width - 8 - filesize, questionPanel.Height - 16);
                // Guarded so loading the stored text does not trigger a save through
                // textbox_TextChanged.
                progchange = true;
                txtEditText.Text = QuestionToDisplay.questionDetail.text;
                progchange = false;

                int y = 8;
                if (hasAttach) {
                    btnFile.Location = new System.Drawing.Point(questionPanel.Width - filesize + 8, y);
                    y += 8 + btnFile.Size.Height;
                }
                else {
                    // With no attachments the file button is treated as unchecked.
                    btnFileChecked = false;
                }

                pnlQuestionTxt.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
                pnlQuestionTxt.Location = new System.Drawing.Point(8, 8);
                if (hasAttach) {
                    btnFile.Visible = true;
                }
                ThreadPool.QueueUserWorkItem(getAttachlistThreaded);

            }
            else {
                // With no question set, the hidden label is just cleared and the text box keeps
                // its contents.
                QuestionTextLabel.Text = string.Empty;
            }
        }

        /// <summary>
        /// Finishes the layout once the attachment list is known, running on the UI thread via
        /// BeginInvoke when called from a worker thread.
        /// </summary>
        protected override void DisplayAttach(List<AttachmentItem> listAttach) {
            if (this.InvokeRequired) {
                this.BeginInvoke(new delDisplayAttach(DisplayAttach), listAttach);
            }
            else {
                // The control may have been disposed before the queued call runs, so nothing is
                // touched in that case.
                if (!IsDisposed) {
                    bool hasAttach = false;
                    bool hasAnything = false;
                    if (listAttach.Count > 0) {
                        hasAttach = true;
                        hasAnything = true;
                        btnFile.Image = ClientExam.Properties.Resources.attachment;
                    }

                    int filesize = getButtonWidth(hasAttach);

                    questionPanel.Dock = System.Windows.Forms.DockStyle.Fill;
                    pnlQuestionTxt.Size = new System.Drawing.Size(questionPanel.Width - 8 - filesize, questionPanel.Height - 16);
                    progchange = true;
                    txtEditText.Text = QuestionToDisplay.questionDetail.text;
                    progchange = false;

                    int y = 8;
                    if (hasAttach) {
                        btnFile.Location = new System.Drawing.Point(questionPanel.Width - filesize + 8, y);
                        y += 8 + btnFile.Size.Height;
                    }
                    else {
                        btnFileChecked = false;
                    }

                    pnlQuestionTxt.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
                    pnlQuestionTxt.Location = new System.Drawing.Point(8, 8);
                    if (hasAttach) {
                        btnFile.Visible = true;
                    }
                    else {
                        btnFile.Visible = false;
                    }

                    // hasAnything is set together with hasAttach, so the button is enabled exactly
                    // when at least one attachment exists.
                    if (hasAnything) {
                        btnFile.Enabled = true;
                    }
                    else {
                        btnFile.Enabled = false;
                    }
                }
            }
        }

        /// <summary>
        /// Reads btnFileChecked before the base handler runs: when unchecked, the file view enters
        /// edit mode and its refreshDisplay is hooked so attachment changes save and redraw this
        /// question; when checked, it leaves edit mode and the hook is removed if the view is
        /// visible.
        /// </summary>
        protected override void btnFile_MouseUp(object sender, MouseEventArgs e)
        {
            if (!btnFileChecked)
            {
                fileDisplay.setInEdit(true);
                fileDisplay.refreshDisplay += new EventHandler(fileDisplay_refreshDisplay);
            }
            else
            {
                if (fileDisplay.Visible)
                {
                    fileDisplay.refreshDisplay -= new EventHandler(fileDisplay_refreshDisplay);
                }
                fileDisplay.setInEdit(false);
            }
            base.btnFile_MouseUp(sender, e);
        }

        private void fileDisplay_refreshDisplay(object sender, EventArgs e)
        {
            ItemUpdate();
        }

        /// <summary>
        /// Saves the question and lays it out again so attachment changes from the file view
        /// appear.
        /// </summary>
        private void ItemUpdate()
        {
            QuestionToDisplay.updateMeInStore();
            Display();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Hides and disables the inherited label and docks the text box over the whole text panel
        /// in its place.
        /// </summary>
        private void InitializeComponent() {
            this.txtEditText = new DevComponents.DotNetBar.Controls.TextBoxX();
            this.questionPanel.SuspendLayout();
            this.pnlQuestionTxt.SuspendLayout();
            this.SuspendLayout();
            // 
            // QuestionTextLabel
            // 
            this.QuestionTextLabel.Enabled = false;
            this.QuestionTextLabel.Visible = false;
            // 
            // pnlQuestionTxt
            // 
            this.pnlQuestionTxt.Controls.Add(this.txtEditText);
            this.pnlQuestionTxt.Controls.SetChildIndex(this.QuestionTextLabel, 0);
            this.pnlQuestionTxt.Controls.SetChildIndex(this.txtEditText, 0);
            // 
            // txtEditText
            // 
            this.txtEditText.AcceptsReturn = true;
            this.txtEditText.AcceptsTab = true;
            this.txtEditText.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend;
            this.txtEditText.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.AllSystemSources;
            this.txtEditText.Border.Class = "TextBoxBorder";
            this.txtEditText.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.txtEditText.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtEditText.Location = new System.Drawing.Point(0, 0);
            this.txtEditText.Multiline = true;
            this.txtEditText.Name = "txtEditText";
            this.txtEditText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtEditText.Size = new System.Drawing.Size(200, 100);
            this.txtEditText.TabIndex = 0;
            this.txtEditText.WatermarkBehavior = DevComponents.DotNetBar.eWatermarkBehavior.HideNonEmpty;
            // 
            // EQuestionDisplay
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "EQuestionDisplay";
            this.questionPanel.ResumeLayout(false);
            this.questionPanel.PerformLayout();
            this.pnlQuestionTxt.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
