/*
 * Shows one exam question in a modal dialog, either as a read-only preview or for marking. The
 * constructor gives the question to the embedded QuestionAndAnswerControl. The chosen mode then
 * sets the title, the button captions and whether the mark drop-down is shown. In Mark mode the
 * drop-down lists whole marks from zero up to the question's maximum and starts on any saved mark.
 * Accept parses the chosen mark into newMark and closes with DialogResult.Yes, which is when a
 * caller should read newMark. Closing the form by any route shuts down the embedded display.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ClientExam
{
    public class QuestionPreviewAndMark : Form
    {
        /// <summary>
        /// Selects the constructor branch: preview hides the marking controls, and Mark shows them
        /// and locks the question display.
        /// </summary>
        public enum Type { preview, Mark };

        /// <summary>
        /// In Mark mode this starts as the stored mark, which is negative when none is saved. It is
        /// overwritten only when Accept parses a valid integer. In preview mode it is never
        /// assigned, so it keeps the int default of 0.
        /// </summary>
        public int newMark;

        public QuestionPreviewAndMark(examdata.client.examProperties.Question quest, Type displayType)
        {
            questionDisplay1 = new QuestionAndAnswerControl(false);
            InitializeComponent();
            DoubleBuffered = true;
            Icon = ClientExam.Properties.Resources.taltetraIcon;

            btnAccept.Text = ClientExam.ClientShell.getLanguagePhrase("Accept");
            btnReject.Text = ClientExam.ClientShell.getLanguagePhrase("Cancel");

            //show question
            questionDisplay1.QuestionToDisplay = quest;
            questionDisplay1.Visible = true;


            switch (displayType)
            {
                case Type.Mark:
                    {
                        Text = "Taltetra - " + ClientExam.ClientShell.getLanguagePhrase("Review / Mark");

                        //show mark          
                        newMark = quest.answerDetail.mark();

                        int maxmark = quest.answerDetail.maxMarks();

                        // A maximum below 1 leaves the drop-down list empty, with a one-row
                        // drop-down height.
                        if (maxmark < 1)
                        {
                            markBox.MaxDropDownItems = 1;
                            markBox.Items.Clear();
                            //no marks to show, question wasn't set up to award marks.
                        }
                        else
                        {
                            // One extra entry makes room for zero. A maximum of 3 gives maxmark 4,
                            // so the loop adds the items "0", "1", "2" and "3".
                            maxmark = maxmark + 1;
                            markBox.MaxDropDownItems = maxmark;
                            markBox.Items.Clear();
                            for (int mark = 0; mark < maxmark; mark++)
                            {
                                markBox.Items.Add(mark + "");
                            }
                        }

                        //if newMark is < zero then no mark has been saved.
                        if (newMark > -1)
                        {
                            // Preselecting the saved mark lets Accept succeed without a new
                            // choice. With no saved mark the box text is left as it is, and Accept
                            // asks for a mark unless one is chosen.
                            markBox.Text = newMark + "";
                        }
                        //lock users from changing question
                        questionDisplay1.lockDisplayForMarking(true);

                        //return yes/no and mark
                        btnAccept.Text = ClientExam.ClientShell.getLanguagePhrase("Accept");
                        // Reject closes the dialog through the Cancel DialogResult that
                        // InitializeComponent sets on it. Its click handler adds nothing to that.
                        btnReject.Visible = true;
                        markBox.Visible = true;
                    }
                    break;

                case Type.preview:
                    {

                        Text = "Taltetra - " + ClientExam.ClientShell.getLanguagePhrase("Preview");
                        // Clearing AcceptButton and using Close as CancelButton means both Enter
                        // and Esc reach the Close button. Its click handler closes the dialog
                        // without reading the hidden mark box.
                        this.AcceptButton = null;
                        this.CancelButton = btnAccept;

                        //what just for viewing?
                        btnAccept.Text = ClientExam.ClientShell.getLanguagePhrase("Close");
                        btnReject.Visible = false;
                        markBox.Visible = false;
                    }
                    break;
            }





        }

        private void btnAccept_Click(object sender, EventArgs e)
        {
            int number;

            // A hidden mark box means preview mode, so no mark is read and the dialog closes as
            // Cancel.
            if (!markBox.Visible)
            {
                DialogResult = DialogResult.Cancel;
                return;
            }

            // Text "3" sets newMark to 3 and DialogResult.Yes, and setting the result closes the
            // modal dialog. Text that is not an integer keeps the dialog open, shows the prompt
            // below and leaves newMark unchanged.
            if (int.TryParse(markBox.Text, out number))
            {
                newMark = number;
                DialogResult = DialogResult.Yes;
            }
            else
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(ClientExam.ClientShell.getLanguagePhrase("Please enter a mark for this answer to continue."), ClientExam.ClientShell.getLanguagePhrase("Enter An Exam Score"));

            }

        }

        private void btnReject_Click(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// This runs however the dialog closes, so the question display is shut down after Accept,
        /// Cancel, Esc or the window's close box alike.
        /// </summary>
        private void QuestionShower_FormClosed(object sender, FormClosedEventArgs e)
        {
            questionDisplay1.ControlShutDown();
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private DevComponents.DotNetBar.ButtonX btnAccept;
        private DevComponents.DotNetBar.ButtonX btnReject;
        private System.Windows.Forms.Panel panel1;
        private DevComponents.DotNetBar.Controls.ComboBoxEx markBox;
        private QuestionAndAnswerControl questionDisplay1;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.btnAccept = new DevComponents.DotNetBar.ButtonX();
            this.btnReject = new DevComponents.DotNetBar.ButtonX();
            this.panel1 = new System.Windows.Forms.Panel();
            this.markBox = new DevComponents.DotNetBar.Controls.ComboBoxEx();
            this.questionDisplay1 = new QuestionAndAnswerControl(false);
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnAccept
            // 
            this.btnAccept.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnAccept.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAccept.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnAccept.Location = new System.Drawing.Point(565, 3);
            this.btnAccept.Name = "btnAccept";
            this.btnAccept.Size = new System.Drawing.Size(75, 23);
            this.btnAccept.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnAccept.TabIndex = 1;
            this.btnAccept.Text = "Accept";
            this.btnAccept.Click += new System.EventHandler(this.btnAccept_Click);
            // 
            // btnReject
            // 
            this.btnReject.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnReject.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnReject.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnReject.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnReject.Location = new System.Drawing.Point(3, 3);
            this.btnReject.Name = "btnReject";
            this.btnReject.Size = new System.Drawing.Size(75, 23);
            this.btnReject.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnReject.TabIndex = 2;
            this.btnReject.Text = "Cancel";
            this.btnReject.Click += new System.EventHandler(this.btnReject_Click);
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.markBox);
            this.panel1.Controls.Add(this.btnAccept);
            this.panel1.Controls.Add(this.btnReject);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 571);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(643, 31);
            this.panel1.TabIndex = 4;
            // 
            // markBox
            // 
            this.markBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.markBox.DisplayMember = "Text";
            this.markBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.markBox.FormattingEnabled = true;
            this.markBox.ItemHeight = 14;
            this.markBox.Location = new System.Drawing.Point(485, 6);
            this.markBox.Name = "markBox";
            this.markBox.Size = new System.Drawing.Size(74, 20);
            this.markBox.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.markBox.TabIndex = 3;
            // 
            // questionDisplay1
            // 
            this.questionDisplay1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.questionDisplay1.BackColor = System.Drawing.Color.White;
            this.questionDisplay1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.questionDisplay1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.questionDisplay1.Location = new System.Drawing.Point(0, 0);
            this.questionDisplay1.Name = "questionDisplay1";
            this.questionDisplay1.QuestionToDisplay = null;
            this.questionDisplay1.Size = new System.Drawing.Size(643, 571);
            this.questionDisplay1.TabIndex = 25;
            // 
            // QuestionPreviewAndMark
            // 
            this.AcceptButton = this.btnAccept;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnReject;
            this.ClientSize = new System.Drawing.Size(643, 602);
            this.Controls.Add(this.questionDisplay1);
            this.Controls.Add(this.panel1);
            this.MinimumSize = new System.Drawing.Size(499, 522);
            this.Name = "QuestionPreviewAndMark";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "QuestionShower";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.QuestionShower_FormClosed);
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

    }
}
