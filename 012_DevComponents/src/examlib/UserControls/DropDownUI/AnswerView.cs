namespace examlib.UserControls.DropDownUI
{
    /// <summary>
    /// The views of the drop-down editor: the candidate view, or editing the answers.
    /// </summary>
    public enum AnswerView { None, Answers }
}
