/*
 * Provides the template step of the essay question wizard. The constructor passes the answer and
 * editor control to the base, creates the window handle and attaches a visibility handler.
 * Whenever the panel becomes visible, the editor switches to its template view and the instruction
 * text is shown.
 */
using System;
using System.ComponentModel;
using examdata.client.examProperties.answers;
using examlib.UserControls;
using examlib.UserControls.EssayUI;

namespace ClientExam.QuestionWizard.EssayEditPanels
{
    public class EditPanelEssayAnswerSkeleten : SuperEditPanel
    {
        private EditEssayCtrl _ctrl = null;
        private IContainer components;

        public EditPanelEssayAnswerSkeleten(Essay answer, EditEssayCtrl ctrl)
            : base()
        {
            // Unlike the other panels, init runs inside the constructor, before
            // InitializeComponent, so no separate init call is needed.
            base.init(answer, ctrl);
            _ctrl = ctrl;
            InitializeComponent();

            IntPtr drag = Handle;
            this.VisibleChanged += new EventHandler(EditPanelEssayAnswerSkeleten_VisibleChanged);
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Template");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Template Setup");
        }

        void EditPanelEssayAnswerSkeleten_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                _ctrl.ViewOnly(AnswerView.Template);
                InfoLabelText(ClientShell.getLanguagePhrase("Type in any Template / Starting text."));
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
            this.SuspendLayout();
            // 
            // EditPanelEssayAnswerSkeleten
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "EditPanelEssayAnswerSkeleten";
            this.Size = new System.Drawing.Size(652, 386);
            this.ResumeLayout(false);

        }
    }
}
