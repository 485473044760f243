/*
 * Hosts a PrintDisplay showing one exam detail in a form with beginning, previous, next and finish
 * buttons. The constructor localizes the title and button texts, shows the form owned by the given
 * parent, then hands the exam to PrintDisplay1 and enables the finish button.
 */
using System;
using System.Windows.Forms;

using System.ComponentModel;

namespace examlib
{
    /// <summary>
    /// Form to host the exam taker control - this form is for testing only
    /// </summary>
    public class WindowExamTakerStraight : DevComponents.DotNetBar.Office2007Form
    {
        private ClientExam.ClientShell _clientShell;
        /// <summary>
        /// Exam passed to the constructor and given to PrintDisplay1.
        /// </summary>
        private examdata.client.examProperties.ExamDetail det;

        private System.ComponentModel.IContainer components;
        private examlib.UserControls.PrintDisplay PrintDisplay1;
        private DevComponents.DotNetBar.ButtonX btnBeginning;
        private DevComponents.DotNetBar.ButtonX btnPrev;
        private DevComponents.DotNetBar.ButtonX btnNext;
        private DevComponents.DotNetBar.ButtonX btnFinish;

        public WindowExamTakerStraight(examdata.client.examProperties.ExamDetail exam, System.Windows.Forms.Control parentForm, ClientExam.ClientShell service)
        {
            _clientShell = service;
            InitializeComponent();
            this.Text = "Taltetra - " + ClientExam.ClientShell.getLanguagePhrase("Exam Taker");
            this.Icon = ClientExam.Properties.Resources.taltetraIcon;
            this.btnBeginning.Text = ClientExam.ClientShell.getLanguagePhrase("Beginning");
            this.btnPrev.Text = ClientExam.ClientShell.getLanguagePhrase("Previous");
            this.btnNext.Text = ClientExam.ClientShell.getLanguagePhrase("Next");
            this.btnFinish.Text = ClientExam.ClientShell.getLanguagePhrase("Finish");

            // The form is already shown, owned by parentForm, when PrintDisplay1 receives the
            // exam. As an owned form it stays above its owner and minimizes with it.
            this.Show(parentForm);
            this.det = exam;
            this.PrintDisplay1.ExamToDisplay = det;

            // Finish starts disabled in InitializeComponent and is enabled here only after the
            // exam has been assigned.
            UpdateEnumerationButtons();
        }

        private void btnNext_Click(object sender, EventArgs e)
        {
                        
        }

        private void btnPrev_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Enable the finish button
        /// </summary>
        private void UpdateEnumerationButtons()
        {
            this.btnFinish.Enabled = true;
        }


        private void btnBeginning_Click(object sender, EventArgs e)
        {
            
        }

        private void TestWindowExamTaker_Resize(object sender, EventArgs e)
        {

        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.btnBeginning = new DevComponents.DotNetBar.ButtonX();
            this.btnPrev = new DevComponents.DotNetBar.ButtonX();
            this.btnNext = new DevComponents.DotNetBar.ButtonX();
            this.btnFinish = new DevComponents.DotNetBar.ButtonX();
            this.PrintDisplay1 = new examlib.UserControls.PrintDisplay();
            this.SuspendLayout();
            // 
            // btnBeginning
            // 
            this.btnBeginning.AccessibleRole = System.Windows.Forms.AccessibleRole.Text;
            this.btnBeginning.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnBeginning.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnBeginning.Enabled = false;
            this.btnBeginning.Location = new System.Drawing.Point(41, 397);
            this.btnBeginning.Name = "btnBeginning";
            this.btnBeginning.Size = new System.Drawing.Size(109, 25);
            this.btnBeginning.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnBeginning.TabIndex = 4;
            this.btnBeginning.Text = "beginning";
            this.btnBeginning.Click += new System.EventHandler(this.btnBeginning_Click);
            // 
            // btnPrev
            // 
            this.btnPrev.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnPrev.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnPrev.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnPrev.Enabled = false;
            this.btnPrev.Location = new System.Drawing.Point(195, 397);
            this.btnPrev.Name = "btnPrev";
            this.btnPrev.Size = new System.Drawing.Size(109, 25);
            this.btnPrev.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnPrev.TabIndex = 5;
            this.btnPrev.Text = "previous";
            this.btnPrev.Click += new System.EventHandler(this.btnPrev_Click);
            // 
            // btnNext
            // 
            this.btnNext.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnNext.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnNext.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnNext.Enabled = false;
            this.btnNext.Location = new System.Drawing.Point(337, 397);
            this.btnNext.Name = "btnNext";
            this.btnNext.Size = new System.Drawing.Size(109, 25);
            this.btnNext.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnNext.TabIndex = 6;
            this.btnNext.Text = "Next";
            this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
            // 
            // btnFinish
            // 
            this.btnFinish.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnFinish.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnFinish.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnFinish.Enabled = false;
            this.btnFinish.Location = new System.Drawing.Point(513, 397);
            this.btnFinish.Name = "btnFinish";
            this.btnFinish.Size = new System.Drawing.Size(109, 25);
            this.btnFinish.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnFinish.TabIndex = 7;
            this.btnFinish.Text = "Finish";
            // 
            // PrintDisplay1
            // 
            this.PrintDisplay1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.PrintDisplay1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.PrintDisplay1.ExamToDisplay = null;
            this.PrintDisplay1.Location = new System.Drawing.Point(133, 13);
            this.PrintDisplay1.Name = "PrintDisplay1";
            this.PrintDisplay1.Size = new System.Drawing.Size(562, 378);
            this.PrintDisplay1.TabIndex = 3;
            // 
            // WindowExamTakerStraight
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(705, 434);
            this.Controls.Add(this.btnFinish);
            this.Controls.Add(this.btnNext);
            this.Controls.Add(this.btnPrev);
            this.Controls.Add(this.btnBeginning);
            this.Controls.Add(this.PrintDisplay1);
            this.DoubleBuffered = true;
            this.Name = "WindowExamTakerStraight";
            this.Text = "WindowExamTaker";
            this.Resize += new System.EventHandler(this.TestWindowExamTaker_Resize);
            this.ResumeLayout(false);

        }
    }
}
