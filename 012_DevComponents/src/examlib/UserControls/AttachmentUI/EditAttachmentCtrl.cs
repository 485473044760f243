namespace examlib.UserControls.AttachmentUI
{
    /// <summary>
    /// Teacher-side file-attachment control. An attachment answer is always marked by hand, so
    /// there is nothing to set up beyond the question text: it has no answer panels (null), and
    /// what is typed into it while previewing is saved as the answer's template.
    /// </summary>
    public class EditAttachmentCtrl : AttachmentControl, IEditMode
    {
        ClientExam.QuestionWizard.SuperEditPanel[] IEditMode.GetEditPanels()
        {
            return null;
        }

        protected override void AnswerChanged()
        {
            _question.updateMeInStore();
        }
    }
}
