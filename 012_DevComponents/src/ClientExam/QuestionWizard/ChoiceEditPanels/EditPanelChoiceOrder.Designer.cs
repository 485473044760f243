namespace ClientExam.QuestionWizard.ChoiceEditPanels
{
    partial class EditPanelChoiceOrder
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
            this.SuspendLayout();
            // 
            // EditPanelChoiceOrder
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "EditPanelChoiceOrder";
            this.Size = new System.Drawing.Size(448, 240);
            this.ResumeLayout(false);
        }
    }
}
