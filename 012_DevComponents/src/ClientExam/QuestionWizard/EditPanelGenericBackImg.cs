/*
 * Edits a question's optional background image from a single toggle button. The constructor passes
 * the answer and its control to the base init, builds the button, and labels it from the answer's
 * current image ID, where uint.MaxValue marks that no image is set. Clicking the button either
 * picks an image through an attachment dialog or resets the ID to uint.MaxValue. Each change
 * relabels the button and calls RecalcSaveAndReDrawAnswer. Whenever the panel becomes visible, it
 * updates the info label and asks the answer control to show its background panel.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ClientExam.QuestionWizard
{
    public class EditPanelGenericBackImg : ClientExam.QuestionWizard.SuperEditPanel
    {
        private System.ComponentModel.IContainer components = null;
        private DevComponents.DotNetBar.ButtonX btnBackground;

        public EditPanelGenericBackImg(examdata.client.examProperties.AnswerDetail answer, examlib.UserControls.CustomUserControl ctrl)
        {
            base.init(answer, ctrl);

            InitializeComponent();

            // Overrides the designer position of (3, 3).
            btnBackground.Location = new Point(8, 8);
            // The button text names the next action: with an image set it offers to clear it,
            // otherwise to add one.
            if (answerDetail.getBackgroundImageID() != uint.MaxValue)
            {
                btnBackground.Text = ClientShell.getLanguagePhrase("Clear Background Image");
            }
            else
            {
                btnBackground.Text = ClientShell.getLanguagePhrase("Add Background Image");
            }

            this.VisibleChanged += new EventHandler(EditPanelGenericBackImg_VisibleChanged);
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Background Image");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Background Image");
        }

        void EditPanelGenericBackImg_VisibleChanged(object sender, EventArgs e)
        {
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Add A Background Image (Optional)"));

                answerControl.showPanelForBackground();
            }
        }

        /// <summary>
        /// Works as a toggle driven by the stored image ID, so the button text set here and in the
        /// constructor has to stay in step with that ID.
        /// </summary>
        private void btnBackground_Click(object sender, EventArgs e)
        {
            //image4 : user can add their own messy diagram
            if (answerDetail.getBackgroundImageID() == uint.MaxValue)
            {
                examlib.UserControls.EditAttachSelectDialog mediaDialog = new examlib.UserControls.EditAttachSelectDialog(this,
                    answerDetail.massStore, examdata.client.examProperties.AttachmentType.IMAGE);
                // Reading Handle makes the dialog create its window handle before ShowDialog runs.
                var b = mediaDialog.Handle;
                // Only an OK result stores the chosen FileID; cancelling leaves the ID at
                // uint.MaxValue and the button text unchanged.
                if (mediaDialog.ShowDialog(this) == DialogResult.OK)
                {
                    answerDetail.setBackgroundImage(mediaDialog.FileID);
                    btnBackground.Text = ClientShell.getLanguagePhrase("Clear Background Image");
                    this.RecalcSaveAndReDrawAnswer();
                }
            }
            else
            {
                // Clearing needs no dialog: writing uint.MaxValue back puts the panel in its
                // no-image state.
                answerDetail.setBackgroundImage(uint.MaxValue);
                btnBackground.Text = ClientShell.getLanguagePhrase("Add Background Image");
                this.RecalcSaveAndReDrawAnswer();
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
        /// Designer layout; the constructor replaces the placeholder text and location set here.
        /// </summary>
        private void InitializeComponent()
        {
            this.btnBackground = new DevComponents.DotNetBar.ButtonX();
            this.SuspendLayout();
            // 
            // btnBackground
            // 
            this.btnBackground.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnBackground.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnBackground.Location = new System.Drawing.Point(3, 3);
            this.btnBackground.Name = "btnBackground";
            this.btnBackground.Size = new System.Drawing.Size(162, 23);
            this.btnBackground.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnBackground.TabIndex = 1;
            this.btnBackground.Text = "Set Background";
            this.btnBackground.Click += new System.EventHandler(this.btnBackground_Click);
            // 
            // EditPanelGenericBackImg
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.btnBackground);
            this.Name = "EditPanelGenericBackImg";
            this.Size = new System.Drawing.Size(764, 525);
            this.ResumeLayout(false);
        }
    }
}
