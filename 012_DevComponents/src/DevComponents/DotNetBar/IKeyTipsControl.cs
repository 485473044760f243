using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
    /// <summary>
    /// Represents interface to the controls that support KeyTips.
    /// </summary>
    [ComVisible (true)]
    public interface IKeyTipsControl
    {
        /// <summary>
        /// Gets or sets whether key tips are visible.
        /// </summary>
        bool ShowKeyTips { get; set; }
        /// <summary>
        /// Gets whether key code is for the item displayed in the popup or sub-popup menu.
        /// </summary>
        bool ProcessMnemonicEx (char charCode);
        /// <summary>
        /// Sets the KeyTips characters stack on the control.
        /// </summary>
        string KeyTipsKeysStack { get; set; }
    }
}
