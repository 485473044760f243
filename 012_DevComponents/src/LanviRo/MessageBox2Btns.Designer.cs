namespace LanviRo
{
    partial class MessageBox2Btns : DevComponents.DotNetBar.Office2007Form
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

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

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MessageBox2Btns));
            this.btnOne = new DevComponents.DotNetBar.ButtonX();
            this.btnTwo = new DevComponents.DotNetBar.ButtonX();
            this.lbltext = new DevComponents.DotNetBar.LabelX();
            this.SuspendLayout();
            // 
            // btnOne
            // 
            this.btnOne.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnOne.AutoSize = true;
            this.btnOne.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnOne.DialogResult = System.Windows.Forms.DialogResult.Yes;
            this.btnOne.Location = new System.Drawing.Point(43, 69);
            this.btnOne.Name = "btnOne";
            this.btnOne.Size = new System.Drawing.Size(75, 23);
            this.btnOne.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnOne.TabIndex = 0;
            this.btnOne.Text = "Open";
            this.btnOne.Click += new System.EventHandler(this.btnBtn1_Click);
            // 
            // btnTwo
            // 
            this.btnTwo.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnTwo.AutoSize = true;
            this.btnTwo.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnTwo.DialogResult = System.Windows.Forms.DialogResult.No;
            this.btnTwo.Location = new System.Drawing.Point(138, 69);
            this.btnTwo.Name = "btnTwo";
            this.btnTwo.Size = new System.Drawing.Size(75, 23);
            this.btnTwo.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnTwo.TabIndex = 1;
            this.btnTwo.Text = "Save";
            this.btnTwo.Click += new System.EventHandler(this.btnBtn2_Click);
            // 
            // lbltext
            // 
            this.lbltext.AutoSize = true;
            // 
            // 
            // 
            this.lbltext.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lbltext.Location = new System.Drawing.Point(8, 8);
            this.lbltext.Name = "lbltext";
            this.lbltext.PaddingBottom = 6;
            this.lbltext.PaddingTop = 6;
            this.lbltext.Size = new System.Drawing.Size(228, 27);
            this.lbltext.TabIndex = 2;
            this.lbltext.Text = "Do you want to Open or Save the attachment?";
            this.lbltext.TextAlignment = System.Drawing.StringAlignment.Center;
            this.lbltext.WordWrap = true;
            // 
            // MessageBox2Btns
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(256, 110);
            this.Controls.Add(this.lbltext);
            this.Controls.Add(this.btnTwo);
            this.Controls.Add(this.btnOne);
            this.EnableGlass = false;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "MessageBox2Btns";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Taltetra - Open or Save";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private DevComponents.DotNetBar.ButtonX btnOne;
        private DevComponents.DotNetBar.ButtonX btnTwo;
        private DevComponents.DotNetBar.LabelX lbltext;
    }
}
