namespace examlib.UserControls.MultiChoiceUI
{
    partial class MultiChoiceCtrl
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // MultiChoiceCtrl
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Name = "MultiChoiceCtrl";
            this.Size = new System.Drawing.Size(481, 411);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
