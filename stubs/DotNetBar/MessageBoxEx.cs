// Stand-in for DevComponents.DotNetBar.MessageBoxEx: shows the WinForms message box with the
// given text, caption, buttons, icon and default button, and returns its result.
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
    public static class MessageBoxEx
    {
        public static bool EnableGlass { get; set; } = true;
        public static bool UseSystemLocalizedString { get; set; }
        public static bool ButtonsDividerVisible { get; set; } = true;

        public static DialogResult Show(string text, string caption) => MessageBox.Show(text ?? "", caption ?? "");
        public static DialogResult Show(IWin32Window owner, string text, string caption) => MessageBox.Show(owner, text ?? "", caption ?? "");
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons) => MessageBox.Show(text ?? "", caption ?? "", buttons);
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons) => MessageBox.Show(owner, text ?? "", caption ?? "", buttons);
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon) => MessageBox.Show(text ?? "", caption ?? "", buttons, icon);
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
            => MessageBox.Show(owner, text ?? "", caption ?? "", buttons, icon);
        /// <summary>The last argument asks for the box to stay on top: a message box with an owner already does.</summary>
        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton, bool topMost)
            => MessageBox.Show(owner, text ?? "", caption ?? "", buttons, icon, defaultButton);
    }
}
