namespace examlib.UserControls.EssayUI
{
    /// <summary>
    /// The views of the essay editor: the marking keywords, or the answer template.
    /// </summary>
    public enum AnswerView { Keywords, Template }
}
