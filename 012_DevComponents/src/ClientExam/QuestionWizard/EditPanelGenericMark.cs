/*
 * Edits how an answer is marked, using a mark-later check box, a must-get-all-correct check box
 * and a marks-per-item count from 1 to 99. Each time the panel becomes visible it copies the
 * values from answerDetail with loading set, so the change handlers only adjust visibility and
 * neither write back nor save. Later user changes write straight into answerDetail and call
 * SaveOnly. MarksPerItem holds either the count or StaticValues.MARKSPERITEM_ALLNEEDED.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using examdata.client.examProperties.answers;
using examlib.UserControls;
using examdata.client.examProperties;
using DevComponents.DotNetBar.Controls;

namespace ClientExam.QuestionWizard
{
    public class EditPanelGenericMark : SuperEditPanel
    {
        private IContainer components;
        private Label lblMarksPerItem;
        private NumericUpDown numMarksPerItem;
        private CheckBoxX chkMarkLater;
        private CheckBoxX chkMarkAllNeeded;

        public override void init(AnswerDetail Answer, CustomUserControl ctrl)
        {
            base.init(Answer, ctrl);
            this.VisibleChanged += new EventHandler(EditPanelChoiceCorrect_VisibleChanged);
        }

        public EditPanelGenericMark()
        {
            InitializeComponent();

            lblMarksPerItem.Text = ClientShell.getLanguagePhrase("Marks Per Correct Item");
            chkMarkAllNeeded.Text = ClientShell.getLanguagePhrase("Must get all correct");
            chkMarkLater.Text = ClientShell.getLanguagePhrase("Turn Auto-Marking Off and Mark Manually after the exam.");
        }

        void EditPanelChoiceCorrect_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                loading = true;

                chkMarkLater.Checked = answerDetail.MarkLater;
                // The sentinel value means all needed; any other value goes into the number box,
                // whose Value setter throws ArgumentOutOfRangeException outside 1 to 99.
                chkMarkAllNeeded.Checked = answerDetail.MarksPerItem == examdata.StaticValues.MARKSPERITEM_ALLNEEDED;

                if (!chkMarkAllNeeded.Checked)
                    numMarksPerItem.Value = answerDetail.MarksPerItem;

                loading = false;
            }
        }

        private void chkMarkLater_CheckedChanged(object sender, EventArgs e)
        {
            if (!loading)
            {
                answerDetail.MarkLater = chkMarkLater.Checked;
                SaveOnly();
            }

            // Runs while loading too, so visibility follows the loaded values: mark later hides
            // the other controls, otherwise the count shows only while all-needed is off.
            chkMarkAllNeeded.Visible = !chkMarkLater.Checked;

            if (chkMarkLater.Checked)
            {
                numMarksPerItem.Visible = false;
                lblMarksPerItem.Visible = false;
            }
            else
            {
                numMarksPerItem.Visible = !chkMarkAllNeeded.Checked;
                lblMarksPerItem.Visible = !chkMarkAllNeeded.Checked;
            }
        }

        private void chkMarkAllNeeded_CheckedChanged(object sender, EventArgs e)
        {
            if (!loading)
            {
                if (chkMarkAllNeeded.Checked)
                    answerDetail.MarksPerItem = examdata.StaticValues.MARKSPERITEM_ALLNEEDED;
                else
                    answerDetail.MarksPerItem = (int)numMarksPerItem.Value;

                SaveOnly();

            }
            numMarksPerItem.Visible = !chkMarkAllNeeded.Checked;
            lblMarksPerItem.Visible = !chkMarkAllNeeded.Checked;

        }

        private void numMarksPerItem_ValueChanged(object sender, EventArgs e)
        {
            if (!loading)
            {
                answerDetail.MarksPerItem = (int)numMarksPerItem.Value;
                SaveOnly();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.lblMarksPerItem = new System.Windows.Forms.Label();
            this.numMarksPerItem = new System.Windows.Forms.NumericUpDown();
            this.chkMarkLater = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkMarkAllNeeded = new DevComponents.DotNetBar.Controls.CheckBoxX();
            ((System.ComponentModel.ISupportInitialize)(this.numMarksPerItem)).BeginInit();
            this.SuspendLayout();
            // 
            // lblMarksPerItem
            // 
            this.lblMarksPerItem.AutoSize = true;
            this.lblMarksPerItem.Location = new System.Drawing.Point(49, 43);
            this.lblMarksPerItem.Name = "lblMarksPerItem";
            this.lblMarksPerItem.Size = new System.Drawing.Size(115, 13);
            this.lblMarksPerItem.TabIndex = 22;
            this.lblMarksPerItem.Text = "Marks Per Correct Item";
            // 
            // numMarksPerItem
            // 
            this.numMarksPerItem.Location = new System.Drawing.Point(218, 41);
            this.numMarksPerItem.Maximum = new decimal(new int[] {
            99,
            0,
            0,
            0});
            this.numMarksPerItem.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numMarksPerItem.Name = "numMarksPerItem";
            this.numMarksPerItem.Size = new System.Drawing.Size(34, 20);
            this.numMarksPerItem.TabIndex = 21;
            this.numMarksPerItem.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numMarksPerItem.ValueChanged += new System.EventHandler(this.numMarksPerItem_ValueChanged);
            // 
            // chkMarkLater
            // 
            this.chkMarkLater.AutoSize = true;
            this.chkMarkLater.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkMarkLater.Location = new System.Drawing.Point(0, 0);
            this.chkMarkLater.Name = "chkMarkLater";
            this.chkMarkLater.Size = new System.Drawing.Size(303, 15);
            this.chkMarkLater.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkMarkLater.TabIndex = 20;
            this.chkMarkLater.Text = "Turn Auto-Marking Off and Mark Manually after the exam.";
            this.chkMarkLater.TextColor = System.Drawing.SystemColors.ControlText;
            this.chkMarkLater.CheckedChanged += new System.EventHandler(this.chkMarkLater_CheckedChanged);
            // 
            // chkMarkAllNeeded
            // 
            this.chkMarkAllNeeded.AutoSize = true;
            this.chkMarkAllNeeded.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkMarkAllNeeded.Location = new System.Drawing.Point(27, 21);
            this.chkMarkAllNeeded.Name = "chkMarkAllNeeded";
            this.chkMarkAllNeeded.Size = new System.Drawing.Size(115, 15);
            this.chkMarkAllNeeded.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkMarkAllNeeded.TabIndex = 24;
            this.chkMarkAllNeeded.Text = "Must get all correct";
            this.chkMarkAllNeeded.TextColor = System.Drawing.SystemColors.ControlText;
            this.chkMarkAllNeeded.CheckedChanged += new System.EventHandler(this.chkMarkAllNeeded_CheckedChanged);
            // 
            // EditPanelGenericMark
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.chkMarkAllNeeded);
            this.Controls.Add(this.lblMarksPerItem);
            this.Controls.Add(this.numMarksPerItem);
            this.Controls.Add(this.chkMarkLater);
            this.MinimumSize = new System.Drawing.Size(302, 62);
            this.Name = "EditPanelGenericMark";
            this.Size = new System.Drawing.Size(302, 62);
            ((System.ComponentModel.ISupportInitialize)(this.numMarksPerItem)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
