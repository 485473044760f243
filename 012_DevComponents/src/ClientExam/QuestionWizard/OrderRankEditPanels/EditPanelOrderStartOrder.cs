/*
 * Provides the wizard step where the starting order of an order/rank question is set by dragging,
 * with a checkbox to randomize it at start. The constructor takes the answer and editor, hands
 * them to the base panel and sets the checkbox from the stored flag. Each time the panel is shown
 * it sets the info text and switches the editor to the start-order view. Toggling the checkbox
 * writes the flag and saves the answer.
 */
using System;
using System.Windows.Forms;

namespace ClientExam.QuestionWizard.OrderRankEditPanels
{
    using examdata.client.examProperties.answers;
    using ClientExam.QuestionEditors.OrderRankUI;

    public partial class EditPanelOrderStartOrder : SuperEditPanel
    {
        private EditOrderRankCtrl _ctrl;
        private OrderRank _answer;

        public EditPanelOrderStartOrder(OrderRank answer, EditOrderRankCtrl ctrl) 
        {
            base.init(answer, ctrl);

            _ctrl = ctrl;
            // _answer is set before InitializeComponent wires chkRandom_CheckedChanged, so the
            // handler always has an answer to write to.
            _answer = answer;

            InitializeComponent();
		
            // Reading Handle creates the window handle during construction.
            IntPtr p = this.Handle;
		
            this.DoubleBuffered = true;

            chkRandom.Text = ClientShell.getLanguagePhrase("Randomize At Start");
            chkRandom.Checked = _answer.RandomizeAtStart;
            this.VisibleChanged += new EventHandler(EditPanelOrderStartOrder_VisibleChanged);
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Start Order");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Start Order Re-Ordering");
        }

        #region Event Handlers
        
        void EditPanelOrderStartOrder_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                InfoLabelText(
                    ClientShell.getLanguagePhrase("Create Starting Order") +
                    "\r\n" +
                    ClientShell.getLanguagePhrase("Drag an answer up or down to re-order")
                    );

                _ctrl.ViewOnly(AnswerView.StartOrder);
            }
        }

        private void chkRandom_CheckedChanged(object sender, EventArgs e)
        {
            _answer.RandomizeAtStart = chkRandom.Checked;
            // The flag is saved as soon as it changes, with no separate save step.
            _answer.updateMeInStore();
        }

        #endregion
    }
}
