namespace ClientExam.QuestionWizard.OrderRankEditPanels
{
    partial class EditPanelOrderStartOrder
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private DevComponents.DotNetBar.Controls.CheckBoxX chkRandom;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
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
            this.chkRandom = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.SuspendLayout();
            // 
            // chkRandom
            // 
            this.chkRandom.AutoSize = true;
            this.chkRandom.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkRandom.CheckBoxPosition = DevComponents.DotNetBar.eCheckBoxPosition.Right;
            this.chkRandom.Location = new System.Drawing.Point(8, 8);
            this.chkRandom.Name = "chkRandom";
            this.chkRandom.Size = new System.Drawing.Size(118, 15);
            this.chkRandom.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkRandom.TabIndex = 0;
            this.chkRandom.Text = "Randomize At Start";
            this.chkRandom.CheckedChanged += new System.EventHandler(this.chkRandom_CheckedChanged);
            // 
            // EditPanelOrderStartOrder
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.chkRandom);
            this.Name = "EditPanelOrderStartOrder";
            this.Size = new System.Drawing.Size(154, 150);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

    }
}
