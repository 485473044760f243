namespace ClientExam.QuestionWizard.ColorPicEditPanels
{
    partial class EditPanelColorPicPalette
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

        private void InitializeComponent()
        {
            this.btnPaletteRemove = new DevComponents.DotNetBar.ButtonX();
            this.btnAddToPalette = new DevComponents.DotNetBar.ButtonX();
            this.colorBlock1 = new examlib.UserControls.PaintControls.ColorBlock();
            this.chkText = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.chkFill = new DevComponents.DotNetBar.Controls.CheckBoxX();
            this.colorCombControl1 = new DevComponents.DotNetBar.ColorPickers.ColorCombControl();
            this.colorDialog1 = new System.Windows.Forms.ColorDialog();
            this.SuspendLayout();
            // 
            // btnPaletteRemove
            // 
            this.btnPaletteRemove.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnPaletteRemove.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnPaletteRemove.Location = new System.Drawing.Point(178, 48);
            this.btnPaletteRemove.Name = "btnPaletteRemove";
            this.btnPaletteRemove.Size = new System.Drawing.Size(92, 32);
            this.btnPaletteRemove.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnPaletteRemove.TabIndex = 12;
            this.btnPaletteRemove.Text = "Remove From Palette";
            // 
            // btnAddToPalette
            // 
            this.btnAddToPalette.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnAddToPalette.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnAddToPalette.Location = new System.Drawing.Point(178, 8);
            this.btnAddToPalette.Name = "btnAddToPalette";
            this.btnAddToPalette.Size = new System.Drawing.Size(92, 32);
            this.btnAddToPalette.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnAddToPalette.TabIndex = 11;
            this.btnAddToPalette.Text = "Add To Palette";
            // 
            // colorBlock1
            // 
            this.colorBlock1.color = System.Drawing.Color.FromArgb(0, 0, 0, 0);
            this.colorBlock1.Location = new System.Drawing.Point(120, 9);
            this.colorBlock1.Name = "colorBlock1";
            this.colorBlock1.Size = new System.Drawing.Size(50, 70);
            this.colorBlock1.TabIndex = 10;
            this.colorBlock1.Click += new System.EventHandler(this.colorBlock1_Click);
            // 
            // chkText
            // 
            this.chkText.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkText.Location = new System.Drawing.Point(278, 41);
            this.chkText.Name = "chkText";
            this.chkText.Size = new System.Drawing.Size(187, 23);
            this.chkText.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkText.TabIndex = 9;
            this.chkText.Text = "Enable Text";
            // 
            // chkFill
            // 
            this.chkFill.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkFill.Location = new System.Drawing.Point(278, 12);
            this.chkFill.Name = "chkFill";
            this.chkFill.Size = new System.Drawing.Size(187, 23);
            this.chkFill.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkFill.TabIndex = 8;
            this.chkFill.Text = "Enable Fill";
            // 
            // colorCombControl1
            // 
            this.colorCombControl1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left)));
            this.colorCombControl1.Location = new System.Drawing.Point(-86, -9);
            this.colorCombControl1.Name = "colorCombControl1";
            this.colorCombControl1.Size = new System.Drawing.Size(288, 252);
            this.colorCombControl1.TabIndex = 7;
            this.colorCombControl1.Text = "colorCombControl1";
            // 
            // colorDialog1
            // 
            this.colorDialog1.FullOpen = true;
            // 
            // EditPanelColorPicPalette
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.btnPaletteRemove);
            this.Controls.Add(this.btnAddToPalette);
            this.Controls.Add(this.colorBlock1);
            this.Controls.Add(this.chkText);
            this.Controls.Add(this.chkFill);
            this.Controls.Add(this.colorCombControl1);
            this.Name = "EditPanelColorPicPalette";
            this.Size = new System.Drawing.Size(688, 228);
            this.ResumeLayout(false);
        }

        private DevComponents.DotNetBar.ButtonX btnPaletteRemove;
        private DevComponents.DotNetBar.ButtonX btnAddToPalette;
        private examlib.UserControls.PaintControls.ColorBlock colorBlock1;
        private DevComponents.DotNetBar.Controls.CheckBoxX chkText;
        private DevComponents.DotNetBar.Controls.CheckBoxX chkFill;
        private DevComponents.DotNetBar.ColorPickers.ColorCombControl colorCombControl1;
        private System.Windows.Forms.ColorDialog colorDialog1;
    }
}
