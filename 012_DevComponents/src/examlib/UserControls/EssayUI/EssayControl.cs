/*
 * Shows an essay answer in a rich text box that fills the control and copies what the user types
 * into the answer's UserText. setQuestionToDisplay accepts only questions whose detail is an
 * Essay, keeps the question and answer, and calls UpdateLayout and Display. The progChange flag
 * marks text set by the code itself, so the text-changed handlers here and in derived classes skip
 * it. When the box is read-only, as after lockDisplayforMarking(true), each correct keyword in the
 * shown text is highlighted in yellow.
 */
using ClientExam;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.Usercontrols;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using utils;

namespace examlib.UserControls.EssayUI
{
    public class EssayControl : CustomUserControl
    {
        protected Essay _answer;
        protected RichTextBox EssayTextBox;
        protected bool progChange = false;
        /// <summary>
        /// Hint for the user; lockDisplayforMarking replaces it with the marking hint.
        /// </summary>
        private string howToString = ClientShell.getLanguagePhrase("Type your answer below.");
        #region ------------------ constructor ------------------
        public EssayControl()
        {
            this.InitializeComponent();
            EssayTextBox.Text = ClientShell.getLanguagePhrase("<Type Answer Here>");
        }//EssayControl
        #endregion

        #region --------------------- Event Handlers --------------------
        internal override string HowToStr()
        {
            return howToString;
        }

        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
        }
        #endregion

        #region --------------------- DISPLAY/LAYOUT support functions ------------------
        /// <summary>
        /// Null questions and questions of another kind are ignored, leaving the earlier question
        /// displayed.
        /// </summary>
        protected override void setQuestionToDisplay(Question value)
        {
            if (value != null)
            {
                if (value.answerDetail is Essay)
                {
                    this._question = value;
                    this._answer = (Essay)_question.answerDetail;
                    UpdateLayout();
                    this.Display();
                }
            }
        }

        protected override void UpdateLayoutControl()
        {
            //does nothing at the moment
            if (this.QuestionToDisplay != null)
            { }
        }

        protected override void DisplayControl()
        {
            progChange = true;

            this.BackColor = _answer.BackColor;
            this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            this.EssayTextBox.Font = this.Font;
            this.EssayTextBox.ForeColor = _answer.ForeColor;
            this.MinimumSize = new Size(0, 0);
            EssayTextBox.Text = _answer.UserText;
            // Highlighting happens only for read-only text, so lockDisplayforMarking or ViewOnly
            // has to run before DisplayControl for keywords to show.
            if (EssayTextBox.ReadOnly)
                highlightKeyWords();

            // Attached after the text is loaded; ControlShutDown detaches it.
            EssayTextBox.TextChanged += this.EssayTextBox_TextChanged;

            progChange = false;

            // The designer sets HideSelection to false, so the last highlighted keyword would stay
            // visibly selected; selecting nothing at the start clears that and puts the caret at
            // the top.
            this.ActiveControl = EssayTextBox;
            EssayTextBox.Select(0, 0);
            OnLayoutAnswerControl(new object(), EventArgs.Empty);
        }
        //event handler for text change event
        private void EssayTextBox_TextChanged(object sender, EventArgs e)
        {
            // Edits are not copied once answers are locked.
            if (!LockedNoMoreAnswers && !progChange)
                _answer.UserText = EssayTextBox.Text;
        }
        #endregion

        protected override void ControlShutDown()
        {
            EssayTextBox.TextChanged -= this.EssayTextBox_TextChanged;
        }

        #region --------------------- marking display support functions (display correct answers) ------------------
        internal override void lockDisplayforMarking(bool lockDisplay)
        {
            EssayTextBox.ReadOnly = lockDisplay;
            // The hint changes whatever the value of lockDisplay.
            howToString = ClientShell.getLanguagePhrase("The correct keywords are highlighted in yellow.");
        }

        private void highlightKeyWords()
        {
            if (string.IsNullOrEmpty(EssayTextBox.Text))
                return;
            int start, end;

            // Matching uses String.IndexOf, so it is case-sensitive and also finds keywords inside
            // longer words. Hits do not overlap: with text "cat concat" and keyword "cat", hits
            // are at 0 and 7, after which start is 10 and the loop ends.
            foreach (string s in _answer.CorrectAnswers)
            {
                // An empty keyword has nothing to highlight.
                if (s.Length == 0)
                    continue;
                start = 0;
                while (start < this.EssayTextBox.Text.Length)
                {
                    start = EssayTextBox.Text.IndexOf(s, start);
                    if (start == -1)
                        break;
                    end = s.Length;
                    EssayTextBox.SelectionStart = start;
                    EssayTextBox.SelectionLength = end;
                    EssayTextBox.SelectionBackColor = Color.Yellow;

                    start += end;
                }
            }
        }
        #endregion


        #region ---------------------------- VISUAL Component Designer stuff below ------------------------
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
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
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.EssayTextBox = new System.Windows.Forms.RichTextBox();
            this.SuspendLayout();
            // 
            // EssayTextBox
            // 
            this.EssayTextBox.AcceptsTab = true;
            this.EssayTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
            this.EssayTextBox.HideSelection = false;
            this.EssayTextBox.Location = new System.Drawing.Point(0, 0);
            this.EssayTextBox.Multiline = true;
            this.EssayTextBox.Name = "EssayTextBox";
            this.EssayTextBox.Size = new System.Drawing.Size(1233, 713);
            this.EssayTextBox.TabIndex = 0;
            this.EssayTextBox.Text = "<Type Answer Here>";
            // 
            // EssayControl
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Controls.Add(this.EssayTextBox);
            this.Dock = System.Windows.Forms.DockStyle.Fill;
            this.MinimumSize = new System.Drawing.Size(235, 130);
            this.Name = "EssayControl";
            this.Size = new System.Drawing.Size(1233, 713);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
        #endregion
    }
}
