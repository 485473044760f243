namespace LanviRo
{
    /// <summary>What MessageBox2Btns hands back: the first button, the second, or neither.</summary>
    public enum MessageResult
    {
        Btn1,
        Btn2,
        Cancel
    }

    /// <summary>Where MessageBox2Btns opens: centred on its parent, or just above the mouse.</summary>
    public enum StartingPosition
    {
        CenterParent,
        AboveMouse
    }
}
