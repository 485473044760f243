namespace ClientExam.QuestionWizard.OrderRankEditPanels
{
    partial class EditPanelOrderCorrectOrder
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private EditPanelGenericMark editPanelGenericMark1;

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
            this.editPanelGenericMark1 = new ClientExam.QuestionWizard.EditPanelGenericMark();
            this.SuspendLayout();
            // 
            // editPanelGenericMark1
            // 
            this.editPanelGenericMark1.AutoSize = true;
            this.editPanelGenericMark1.Location = new System.Drawing.Point(8, 8);
            this.editPanelGenericMark1.MinimumSize = new System.Drawing.Size(302, 62);
            this.editPanelGenericMark1.Name = "editPanelGenericMark1";
            this.editPanelGenericMark1.Size = new System.Drawing.Size(306, 64);
            this.editPanelGenericMark1.TabIndex = 9;
            // 
            // EditPanelOrderCorrectOrder
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.editPanelGenericMark1);
            this.Name = "EditPanelOrderCorrectOrder";
            this.Size = new System.Drawing.Size(743, 94);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
