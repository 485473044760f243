using System.Windows.Forms;

namespace examlib.UserControls.EssayUI
{
    /// <summary>
    /// User control with no child controls. AutoScaleMode None stops it from being rescaled by font
    /// or DPI changes.
    /// </summary>
    public class HTMLEditor : UserControl
    {
        public HTMLEditor()
        {
            InitializeComponent();
        }


        #region ---------------------------- VISUAL Component Designer stuff below ------------------------
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
        }
        #endregion
        #endregion
    }
}
