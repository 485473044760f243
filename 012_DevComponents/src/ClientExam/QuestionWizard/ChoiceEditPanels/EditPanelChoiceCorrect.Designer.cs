namespace ClientExam.QuestionWizard.ChoiceEditPanels
{
    partial class EditPanelChoiceCorrect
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
            this.labChoices = new System.Windows.Forms.Label();
            this.btnMaxChoices = new DevComponents.DotNetBar.ButtonX();
            this.numMaxChoices = new System.Windows.Forms.NumericUpDown();
            this.editPanelGenericMark1 = new EditPanelGenericMark();
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).BeginInit();
            this.SuspendLayout();
            // 
            // labChoices
            // 
            this.labChoices.AutoSize = true;
            this.labChoices.Location = new System.Drawing.Point(8, 5);
            this.labChoices.Name = "labChoices";
            this.labChoices.Size = new System.Drawing.Size(68, 13);
            this.labChoices.TabIndex = 19;
            this.labChoices.Text = "Max Choices";
            // 
            // btnMaxChoices
            // 
            this.btnMaxChoices.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnMaxChoices.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnMaxChoices.Location = new System.Drawing.Point(117, 3);
            this.btnMaxChoices.Name = "btnMaxChoices";
            this.btnMaxChoices.Size = new System.Drawing.Size(115, 20);
            this.btnMaxChoices.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnMaxChoices.TabIndex = 18;
            this.btnMaxChoices.Text = "Unlimited Choices";
            // 
            // numMaxChoices
            // 
            this.numMaxChoices.Enabled = false;
            this.numMaxChoices.Location = new System.Drawing.Point(238, 3);
            this.numMaxChoices.Name = "numMaxChoices";
            this.numMaxChoices.Size = new System.Drawing.Size(39, 20);
            this.numMaxChoices.TabIndex = 17;
            // 
            // editPanelGenericMark1
            // 
            this.editPanelGenericMark1.AutoSize = true;
            this.editPanelGenericMark1.Location = new System.Drawing.Point(8, 29);
            this.editPanelGenericMark1.MinimumSize = new System.Drawing.Size(302, 62);
            this.editPanelGenericMark1.Name = "editPanelGenericMark1";
            this.editPanelGenericMark1.Size = new System.Drawing.Size(322, 64);
            this.editPanelGenericMark1.TabIndex = 20;
            // 
            // EditPanelChoiceCorrect
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.editPanelGenericMark1);
            this.Controls.Add(this.numMaxChoices);
            this.Controls.Add(this.labChoices);
            this.Controls.Add(this.btnMaxChoices);
            this.Name = "EditPanelChoiceCorrect";
            this.Size = new System.Drawing.Size(496, 193);
            ((System.ComponentModel.ISupportInitialize)(this.numMaxChoices)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Label labChoices;
        private DevComponents.DotNetBar.ButtonX btnMaxChoices;
        private System.Windows.Forms.NumericUpDown numMaxChoices;
        private EditPanelGenericMark editPanelGenericMark1;
    }
}
