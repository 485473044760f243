namespace LanviRo
{
    partial class SharpContactDisplay
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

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
            this.lblImg = new System.Windows.Forms.Label();
            this.lblName = new DevComponents.DotNetBar.LabelX();
            this.lblDesc = new DevComponents.DotNetBar.LabelX();
            this.lblCheck = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.line1 = new DevComponents.DotNetBar.Controls.Line();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // lblImg
            // 
            this.lblImg.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.lblImg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lblImg.Location = new System.Drawing.Point(1, 1);
            this.lblImg.Name = "lblImg";
            this.lblImg.Size = new System.Drawing.Size(93, 76);
            this.lblImg.TabIndex = 0;
            this.lblImg.Click += new System.EventHandler(this.lblCheck_Click);
            // 
            // lblName
            // 
            this.lblName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblName.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblName.Location = new System.Drawing.Point(100, 0);
            this.lblName.Name = "lblName";
            this.lblName.Size = new System.Drawing.Size(206, 18);
            this.lblName.TabIndex = 1;
            this.lblName.Text = "DisplayName char30";
            this.lblName.Click += new System.EventHandler(this.lblCheck_Click);
            // 
            // lblDesc
            // 
            this.lblDesc.AutoSize = true;
            this.lblDesc.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblDesc.Location = new System.Drawing.Point(0, 0);
            this.lblDesc.MaximumSize = new System.Drawing.Size(206, 0);
            this.lblDesc.Name = "lblDesc";
            this.lblDesc.Size = new System.Drawing.Size(97, 15);
            this.lblDesc.TabIndex = 2;
            this.lblDesc.Text = "Description char 34";
            this.lblDesc.TextLineAlignment = System.Drawing.StringAlignment.Near;
            this.lblDesc.WordWrap = true;
            this.lblDesc.Click += new System.EventHandler(this.lblCheck_Click);
            // 
            // lblCheck
            // 
            this.lblCheck.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.lblCheck.Image = LanviRo.Properties.Resources.CheckTick;
            this.lblCheck.Location = new System.Drawing.Point(312, 12);
            this.lblCheck.Name = "lblCheck";
            this.lblCheck.Size = new System.Drawing.Size(60, 54);
            this.lblCheck.TabIndex = 3;
            this.lblCheck.Click += new System.EventHandler(this.lblCheck_Click);
            // 
            // panel1
            // 
            this.panel1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.panel1.AutoScroll = true;
            this.panel1.Controls.Add(this.lblDesc);
            this.panel1.Location = new System.Drawing.Point(100, 23);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(204, 54);
            this.panel1.TabIndex = 4;
            this.panel1.Click += new System.EventHandler(this.lblCheck_Click);
            // 
            // line1
            // 
            this.line1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.line1.Location = new System.Drawing.Point(100, 3);
            this.line1.Name = "line1";
            this.line1.Size = new System.Drawing.Size(206, 32);
            this.line1.TabIndex = 5;
            this.line1.Text = "line1";
            // 
            // SharpContactDisplay
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Transparent;
            this.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.lblCheck);
            this.Controls.Add(this.lblName);
            this.Controls.Add(this.lblImg);
            this.Controls.Add(this.line1);
            this.Name = "SharpContactDisplay";
            this.Size = new System.Drawing.Size(375, 78);
            this.Click += new System.EventHandler(this.lblCheck_Click);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Label lblCheck;
        public System.Windows.Forms.Label lblImg;
        public DevComponents.DotNetBar.LabelX lblName;
        public DevComponents.DotNetBar.LabelX lblDesc;
        private System.Windows.Forms.Panel panel1;
        private DevComponents.DotNetBar.Controls.Line line1;
    }
}
