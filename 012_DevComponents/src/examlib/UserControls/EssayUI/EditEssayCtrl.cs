/*
 * Edit-mode form of the essay control: it supplies the edit panels for an essay question and, on
 * each user edit, copies the text into the answer and asks the question to store itself again.
 */
using System;

namespace examlib.UserControls.EssayUI
{
    public class EditEssayCtrl : EssayControl, IEditMode
    {
        /// <summary>
        /// Reached only through an IEditMode reference; returns the correct-lines panel, set up
        /// through init, followed by the answer skeleton panel, both bound to the same answer and
        /// to this control.
        /// </summary>
        ClientExam.QuestionWizard.SuperEditPanel[] IEditMode.GetEditPanels()
        {
            ClientExam.QuestionWizard.EssayEditPanels.EditPanelEssayCorrectLines ctrl = new ClientExam.QuestionWizard.EssayEditPanels.EditPanelEssayCorrectLines();
            ctrl.init(_answer, this);

            ClientExam.QuestionWizard.SuperEditPanel[] ret = new ClientExam.QuestionWizard.SuperEditPanel[2];
            ret[0] = ctrl;
            ret[1] = new ClientExam.QuestionWizard.EssayEditPanels.EditPanelEssayAnswerSkeleten(_answer, this);
            return ret;
        }

        #region editing functions
        public EditEssayCtrl()
        {
            AddHandlers();
        }
        private void AddHandlers()
        {
            EssayTextBox.TextChanged += this.EssayTextBox_TextChanged;
        }

        private void EssayTextBox_TextChanged(object sender, EventArgs e)
        {
            // progChange is true while the base DisplayControl loads text, so loading does not
            // trigger a store update.
            if (!this.progChange)
            {
                _answer.UserText = this.EssayTextBox.Text;
                ItemUpdate();
            }
        }

        //Changes between view modes of the essay control
        internal void ViewOnly(AnswerView val)
        {
            // Keywords makes the text read-only, which is what lets the base DisplayControl
            // highlight keywords; Template makes it editable again, and other values change
            // nothing.
            switch (val)
            {
                case AnswerView.Keywords:
                    this.EssayTextBox.ReadOnly = true;
                    break;
                case AnswerView.Template:
                    this.EssayTextBox.ReadOnly = false;
                    break;
            }//switch
        }//ViewOnly

        private void RemoveHandlers()
        {
            EssayTextBox.TextChanged -= this.EssayTextBox_TextChanged;
        }//RemoveHandlers
        #endregion


        protected override void ControlShutDown()
        {
        }

        private void ItemUpdate()
        {
            _question.updateMeInStore();
        }

    }
}
