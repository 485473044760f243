/*
 * Provides the define step of the drop-down question wizard, hosting the shared marking panel.
 * After init has supplied the answer and editor control, becoming visible shows instructions,
 * shows the editor and switches it to its answers view. Becoming hidden hides the editor. The
 * visibility handler is attached only in init, so the panel does nothing on visibility changes
 * before then.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

using examdata.client.examProperties;
using examlib.UserControls.DropDownUI;
using examdata.client.examProperties.answers;

namespace ClientExam.QuestionWizard.DropDownEditPanels
{
    public class EditPanelDropDownCorrect : SuperEditPanel
    {

        private EditDropDownCtrl         _ctrl            = null;
        private examdata.client.examProperties.answers.DropDown _answer    = null;
        private IContainer components;
        private EditPanelGenericMark editPanelGenericMark1;

        public EditPanelDropDownCorrect()
        {
            InitializeComponent();

            DoubleBuffered = true;
            // Reading Handle creates the native window handle on the constructing thread; the
            // value is not kept.
            IntPtr drag = Handle;
        }


        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Define");
        }
        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Add and Edit Answers, and select Correct Answers");
        }
        public void init(examdata.client.examProperties.answers.DropDown answer, EditDropDownCtrl ctrl)
        {
            base.init(answer, ctrl);
            // Marking settings are bound to the same answer and control as this panel.
            editPanelGenericMark1.init(answer, ctrl);
            _answer = answer;
            _ctrl = ctrl;
            this.VisibleChanged += new EventHandler(EditPanelDropDownCorrect_VisibleChanged);
        }

        void EditPanelDropDownCorrect_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                InfoLabelText(
                    ClientShell.getLanguagePhrase("Type the text you want and Double Click any words you want to be Drop Downs")
                    + "\r\n"
                    + ClientShell.getLanguagePhrase("Click the button to show all Answer Options,")
                    + "\r\n"
                    + ClientShell.getLanguagePhrase("Select 'MarkLater' if you want to mark by hand after the exam, or the number of marks to be given per correct answer.")
                    );

                // The editor is shown before its view is chosen and hidden in the else branch, so
                // it is visible only while this step is.
                _ctrl.show();
                _ctrl.ViewOnly(examlib.UserControls.DropDownUI.AnswerView.Answers);
            }
            else
            {
                _ctrl.hide();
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
            this.editPanelGenericMark1 = new ClientExam.QuestionWizard.EditPanelGenericMark();
            this.SuspendLayout();
            // 
            // editPanelGenericMark1
            // 
            this.editPanelGenericMark1.Location = new System.Drawing.Point(8, 8);
            this.editPanelGenericMark1.MinimumSize = new System.Drawing.Size(302, 62);
            this.editPanelGenericMark1.Name = "editPanelGenericMark1";
            this.editPanelGenericMark1.Size = new System.Drawing.Size(302, 62);
            this.editPanelGenericMark1.TabIndex = 0;
            // 
            // EditPanelDropDownCorrect
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.editPanelGenericMark1);
            this.Name = "EditPanelDropDownCorrect";
            this.Size = new System.Drawing.Size(586, 113);
            this.ResumeLayout(false);

        }
    }
}
