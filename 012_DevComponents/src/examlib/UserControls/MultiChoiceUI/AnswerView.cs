namespace examlib.UserControls.MultiChoiceUI
{
    /// <summary>
    /// The views of the multi-choice editor: the choices, their order, the correct ones.
    /// </summary>
    public enum AnswerView { None, Order, Correct }
}
