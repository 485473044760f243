namespace examlib.UserControls.Draggable
{
    /// <summary>
    /// What a draggable item stands for: part of the background, an answer to drag, an answer
    /// placed on its correct location, or one the student placed.
    /// </summary>
    public enum DraggableType
    {
        BACKGROUND,
        ANSWER,
        CORRECT,
        USER
    }
}
