namespace examlib.UserControls
{
    /// <summary>
    /// An answer control that can be edited: it hands the question wizard the panels, in order,
    /// that edit its answer.
    /// </summary>
    public interface IEditMode
    {
        ClientExam.QuestionWizard.SuperEditPanel[] GetEditPanels();
    }
}
