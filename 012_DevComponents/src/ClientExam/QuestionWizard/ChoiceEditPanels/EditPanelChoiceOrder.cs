/*
 * Panel for reordering a multiple-choice answer's options, with no controls of its own. Each time
 * it becomes visible it shows the drag instructions in the info label and switches the editing
 * control to its order view.
 */
using System;

using examdata.client.examProperties.answers;
using examlib.UserControls.MultiChoiceUI;

namespace ClientExam.QuestionWizard.ChoiceEditPanels
{
    public partial class EditPanelChoiceOrder : SuperEditPanel
    {
        private EditMultiChoice _ctrl;
        private MultiChoice _answer;

        /// <summary>
        /// Unlike the correct-answers panel, this panel receives the answer and control through its
        /// constructor, and base.init runs before the designer layout.
        /// </summary>
        public EditPanelChoiceOrder( MultiChoice answer, EditMultiChoice ctrl)
        {
            base.init(answer, ctrl);
            _ctrl = ctrl;
            _answer = answer;
            InitializeComponent();

            this.VisibleChanged += EditPanelChoiceOrder_VisibleChanged;
        }


        public override String blurb()
        {
            return ClientShell.getLanguagePhrase("Order Answers");
        }

        public override String ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Re-Order Answers");
        }




        private void EditPanelChoiceOrder_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Start Order")+" - "+ClientShell.getLanguagePhrase("Drag an answer up or down to re-order them") );
                _ctrl.ViewOnly(AnswerView.Order);
            }
        }


    } // cls EditPanelChoiceOrder

} // nSpace ClientExam.QuestionWizard.ChoiceEditPanels
