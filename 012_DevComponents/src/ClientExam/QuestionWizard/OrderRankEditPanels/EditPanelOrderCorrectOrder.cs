/*
 * Provides the wizard step where the correct order of an order/rank question's answers is set by
 * dragging. After construction, init must be called with the answer and editor; it hands them to
 * the base panel and the embedded marking panel. From then on, each time the panel is shown it
 * sets the info text and switches the editor to the correct-answer view.
 */
using System;
using System.Windows.Forms;

namespace ClientExam.QuestionWizard.OrderRankEditPanels
{
    using examdata.client.examProperties.answers;
    using ClientExam.QuestionEditors.OrderRankUI;

    public partial class EditPanelOrderCorrectOrder : SuperEditPanel
    {
        private EditOrderRankCtrl _ctrl;
        private OrderRank _answer;

        public EditPanelOrderCorrectOrder()
        {
            InitializeComponent();
            this.DoubleBuffered = true;

            // Reading Handle creates the native window handle now, during construction.
            IntPtr p = this.Handle;
        }

        public void init(OrderRank answer, EditOrderRankCtrl ctrl)
        {
            base.init(answer, ctrl);
            editPanelGenericMark1.init(answer, ctrl);

            _ctrl = ctrl;
            _answer = answer;

            // The handler is attached here rather than in the constructor, so it never runs before
            // _ctrl is set.
            this.VisibleChanged += new EventHandler(EditPanelOrderCorrectOrder_VisibleChanged);
        }
        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Correct");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Correct Answers Re-Ordering");
        }

        #region Event handlers
        void EditPanelOrderCorrectOrder_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                InfoLabelText(
                      ClientShell.getLanguagePhrase("Create Correct Order") +
                      "\r\n" +
                      ClientShell.getLanguagePhrase("Drag an answer up or down to re-order")
                      );

                _ctrl.ViewOnly(AnswerView.Correct);
            }
        }
        #endregion
    }
}
