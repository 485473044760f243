namespace examlib.UserControls
{
    partial class PrintDisplay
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
            this.listPanel = new System.Windows.Forms.Panel();
            this.SuspendLayout();
            // 
            // listPanel
            // 
            this.listPanel.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.listPanel.AutoScroll = true;
            this.listPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.listPanel.Location = new System.Drawing.Point(4, 4);
            this.listPanel.Name = "listPanel";
            this.listPanel.Size = new System.Drawing.Size(662, 674);
            this.listPanel.TabIndex = 0;
            this.listPanel.Text = "panelEx1";
            this.listPanel.MouseWheel += new System.Windows.Forms.MouseEventHandler(this.listPanel_MouseWheel);
            // 
            // PrintDisplay
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Controls.Add(this.listPanel);
            this.Name = "PrintDisplay";
            this.Size = new System.Drawing.Size(669, 681);
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Panel listPanel;
    }
}
