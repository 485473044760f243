using System;
using System.Drawing;
using System.Windows.Forms;
using ClientExam;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.Usercontrols;

namespace examlib.UserControls.AttachmentUI
{
    /// <summary>
    /// Answer control for file-attachment questions: the student chooses a file, which becomes
    /// the answer's attachment, and may add a comment. The file can be opened or saved again from
    /// the control (the teacher does so when marking). Once answers are locked nothing changes.
    /// </summary>
    public class AttachmentControl : CustomUserControl
    {
        protected Attachment _answer;
        protected bool progChange = false;
        private bool _markingView;
        private string howToString = ClientShell.getLanguagePhrase("Choose a file to hand in, and add a comment if you wish.");

        protected Label lblFile;
        protected Button btnChoose;
        protected Button btnOpen;
        protected Label lblComment;
        protected TextBox txtComment;

        public AttachmentControl()
        {
            this.InitializeComponent();
            btnChoose.Text = ClientShell.getLanguagePhrase("Choose File...");
            btnOpen.Text = ClientShell.getLanguagePhrase("Open / Save");
            lblComment.Text = ClientShell.getLanguagePhrase("Comment");
        }

        internal override string HowToStr()
        {
            return howToString;
        }

        protected override void setQuestionToDisplay(Question value)
        {
            if (value != null && value.answerDetail is Attachment)
            {
                this._question = value;
                this._answer = (Attachment)_question.answerDetail;
                UpdateLayout();
                this.Display();
            }
        }

        protected override void DisplayControl()
        {
            progChange = true;
            this.BackColor = _answer.BackColor;
            this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            this.ForeColor = _answer.ForeColor;
            txtComment.Text = _answer.comment ?? "";
            ShowFile();
            progChange = false;
            OnLayoutAnswerControl(new object(), EventArgs.Empty);
        }

        private void ShowFile()
        {
            bool hasFile = _answer != null && _answer.attachment != null;
            lblFile.Text = hasFile ? _answer.attachment.FileName : ClientShell.getLanguagePhrase("No file chosen");
            btnOpen.Enabled = hasFile && _answer.attachment.rawFile != null;
            btnChoose.Enabled = !_markingView;
            txtComment.ReadOnly = _markingView;
        }

        private void btnChoose_Click(object sender, EventArgs e)
        {
            if (LockedNoMoreAnswers || _answer == null) return;
            string file = DrawingUtils.openFile(ClientShell.getLanguagePhrase("All Files") + "|*.*", ClientShell.getCurClientShell());
            if (string.IsNullOrEmpty(file)) return;
            _answer.attachment = AttachmentItem.GetSoloAttachItem(AttachmentType.FILE, file);
            AnswerChanged();
            ShowFile();
        }

        private void btnOpen_Click(object sender, EventArgs e)
        {
            if (_answer != null && _answer.attachment != null && _answer.attachment.rawFile != null)
                DrawingUtils.RunOrSaveFile(this, _answer.attachment);
        }

        private void txtComment_TextChanged(object sender, EventArgs e)
        {
            if (progChange || LockedNoMoreAnswers || _answer == null) return;
            _answer.comment = txtComment.Text;
            AnswerChanged();
        }

        /// <summary>
        /// Called after the student changes the answer; the editor saves the question here.
        /// </summary>
        protected virtual void AnswerChanged()
        {
        }

        internal override void lockDisplayforMarking(bool lockDisplay)
        {
            _markingView = lockDisplay;
            howToString = ClientShell.getLanguagePhrase("Open the handed-in file to mark it.");
            if (_answer != null) ShowFile();
        }

        protected override void ControlShutDown()
        {
            txtComment.TextChanged -= this.txtComment_TextChanged;
        }

        private void InitializeComponent()
        {
            this.lblFile = new Label();
            this.btnChoose = new Button();
            this.btnOpen = new Button();
            this.lblComment = new Label();
            this.txtComment = new TextBox();
            this.SuspendLayout();
            this.btnChoose.Location = new Point(8, 8);
            this.btnChoose.Size = new Size(120, 28);
            this.btnChoose.Name = "btnChoose";
            this.btnChoose.Click += new EventHandler(btnChoose_Click);
            this.btnOpen.Location = new Point(136, 8);
            this.btnOpen.Size = new Size(100, 28);
            this.btnOpen.Name = "btnOpen";
            this.btnOpen.Click += new EventHandler(btnOpen_Click);
            this.lblFile.Location = new Point(244, 8);
            this.lblFile.Size = new Size(300, 28);
            this.lblFile.TextAlign = ContentAlignment.MiddleLeft;
            this.lblFile.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.lblFile.Name = "lblFile";
            this.lblComment.Location = new Point(8, 44);
            this.lblComment.Size = new Size(200, 20);
            this.lblComment.Name = "lblComment";
            this.txtComment.Location = new Point(8, 66);
            this.txtComment.Size = new Size(536, 120);
            this.txtComment.Multiline = true;
            this.txtComment.ScrollBars = ScrollBars.Vertical;
            this.txtComment.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.txtComment.Name = "txtComment";
            this.txtComment.TextChanged += new EventHandler(txtComment_TextChanged);
            this.Controls.Add(this.btnChoose);
            this.Controls.Add(this.btnOpen);
            this.Controls.Add(this.lblFile);
            this.Controls.Add(this.lblComment);
            this.Controls.Add(this.txtComment);
            this.Name = "AttachmentControl";
            this.Size = new Size(552, 194);
            this.ResumeLayout(false);
        }
    }
}
