/*
 * Provides the correct-answer step of the drag-and-drop question wizard. It embeds the shared
 * marking panel. Once init has supplied the answer and editor control, it reacts to becoming
 * visible by showing instructions and switching the editor to its correct-answer view. The
 * visibility handler is attached only in init, so visibility changes before init do nothing.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using examdata.client.examProperties.answers;
using ClientExam.QuestionEditors.DragDropUI;
using examlib.UserControls;
using examdata.client.examProperties;
using ClientExam.QuestionWizard;

namespace ClientExam.QuestionWizard.DragDropEditPanels
{
    public class EditPanelDragDropCorrect : SuperEditPanel
    {

        private EditDragDropCtrl         _ctrl       = null;
        private examdata.client.examProperties.answers.DragDrop _answer     = null;
        private IContainer components;
        private EditPanelGenericMark editPanelGenericMark1;

        public EditPanelDragDropCorrect()
        {
            InitializeComponent();
            DoubleBuffered = true;

            // Reading Handle creates the native window handle now, on the thread running the
            // constructor; the value itself is not kept.
            IntPtr drag = Handle;
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Correct Answers");
        }
        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Creating Correct Answers");
        }

        public void init(examdata.client.examProperties.answers.DragDrop answer, EditDragDropCtrl ctrl)
        {
            base.init(answer, ctrl);
            // The embedded marking panel gets the same answer and control, so its settings edit
            // the same answer as this panel.
            this.editPanelGenericMark1.init(answer, ctrl);
            _answer = answer;
            _ctrl = ctrl;
            this.VisibleChanged += new EventHandler(EditPanelDragDropCorrect_VisibleChanged);
        }

        void EditPanelDragDropCorrect_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                InfoLabelText(
                    ClientShell.getLanguagePhrase("Set Correct Answer by-")
                    + "\r\n"
                    + ClientShell.getLanguagePhrase("Dragging an Answer (Black Outline) onto any Result Location (Blue Outline),")
                    + "\r\n"
                    + ClientShell.getLanguagePhrase("To Delete - right click any Result Location (Blue Outline) and click Delete.")
                    );
                // Restricts the editor to its correct-answer view; hiding the panel leaves the
                // view as it is.
                _ctrl.ViewOnly(AnswerView.Correct);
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
            this.editPanelGenericMark1.Size = new System.Drawing.Size(316, 69);
            this.editPanelGenericMark1.TabIndex = 0;
            // 
            // EditPanelDragDropCorrect
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.editPanelGenericMark1);
            this.Name = "EditPanelDragDropCorrect";
            this.Size = new System.Drawing.Size(353, 100);
            this.ResumeLayout(false);

        }
    }
}
