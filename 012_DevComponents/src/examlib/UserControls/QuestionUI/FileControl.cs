using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using ClientExam;
using examdata.client.examProperties;
using examlib.Usercontrols;

namespace examlib.UserControls.QuestionUI
{
    /// <summary>
    /// The drop-down list of a question's attached files beside the question text. Clicking a
    /// file offers to open or save it. In edit mode each file also has a remove button; a removal
    /// changes the question and raises refreshDisplay so the editor saves and redraws it.
    /// </summary>
    public class FileControl : UserControl
    {
        private const int RowHeight = 28;
        private const int MaxRows = 6;

        private Question _question;
        private bool _inEdit;
        private FlowLayoutPanel _list;

        public event EventHandler refreshDisplay;

        public FileControl()
        {
            _list = new FlowLayoutPanel();
            _list.Dock = DockStyle.Fill;
            _list.FlowDirection = FlowDirection.TopDown;
            _list.WrapContents = false;
            _list.AutoScroll = true;
            this.Controls.Add(_list);
            this.BorderStyle = BorderStyle.FixedSingle;
            this.BackColor = Color.White;
        }

        public void setInEdit(bool inEdit)
        {
            _inEdit = inEdit;
        }

        /// <summary>
        /// Lists the question's attachments; null empties the list. The list's size becomes
        /// MaximumSize, which the question display gives the control when it opens it.
        /// </summary>
        public void setFiles(Question question)
        {
            _question = question;
            _list.Controls.Clear();
            List<AttachmentItem> files = (question == null || question.questionDetail == null)
                ? new List<AttachmentItem>() : question.questionDetail.getAttachmentlist();
            int width = Math.Max(this.MinimumSize.Width, 243);
            for (int i = 0; i < files.Count; i++)
            {
                AttachmentItem item = files[i];
                if (item == null) continue;
                Panel row = new Panel();
                row.Size = new Size(width - SystemInformation.VerticalScrollBarWidth - 8, RowHeight - 4);
                Button open = new Button();
                open.Text = item.FileName;
                open.TextAlign = ContentAlignment.MiddleLeft;
                open.Tag = item;
                open.Dock = DockStyle.Fill;
                open.Click += open_Click;
                row.Controls.Add(open);
                if (_inEdit)
                {
                    Button remove = new Button();
                    remove.Text = "X";
                    remove.Width = 28;
                    remove.Dock = DockStyle.Right;
                    remove.Tag = i;
                    new ToolTip().SetToolTip(remove, ClientShell.getLanguagePhrase("Remove Attachment"));
                    remove.Click += remove_Click;
                    row.Controls.Add(remove);
                }
                _list.Controls.Add(row);
            }
            int rows = Math.Max(1, Math.Min(files.Count, MaxRows));
            this.MaximumSize = new Size(width, Math.Max(this.MinimumSize.Height, rows * RowHeight + 4));
        }

        private void open_Click(object sender, EventArgs e)
        {
            AttachmentItem item = ((Control)sender).Tag as AttachmentItem;
            if (item != null)
                DrawingUtils.RunOrSaveFile(this, item);
        }

        private void remove_Click(object sender, EventArgs e)
        {
            if (_question == null) return;
            _question.questionDetail.removeAttachment((int)((Control)sender).Tag);
            setFiles(_question);
            this.Size = this.MaximumSize;
            if (refreshDisplay != null)
                refreshDisplay(this, EventArgs.Empty);
        }

        public void ControlShutDown()
        {
            _list.Controls.Clear();
            _question = null;
        }
    }
}
