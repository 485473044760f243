namespace examlib.UserControls {
    partial class QuestionEditPanel {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private TimeBox tcTimeAllowed;
        private DevComponents.DotNetBar.ButtonX btnTiming;
        private System.Windows.Forms.Label lblTime;
        private DevComponents.DotNetBar.ButtonX btnAttach;
        private DevComponents.DotNetBar.LabelX lblAttachDesc;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(QuestionEditPanel));
            this.btnTiming = new DevComponents.DotNetBar.ButtonX();
            this.lblTime = new System.Windows.Forms.Label();
            this.btnAttach = new DevComponents.DotNetBar.ButtonX();
            this.tcTimeAllowed = new examlib.UserControls.TimeBox();
            this.lblAttachDesc = new DevComponents.DotNetBar.LabelX();
            this.SuspendLayout();
            // 
            // btnTiming
            // 
            this.btnTiming.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnTiming.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            resources.ApplyResources(this.btnTiming, "btnTiming");
            this.btnTiming.Name = "btnTiming";
            this.btnTiming.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnTiming.Click += new System.EventHandler(this.btnTiming_Click);
            // 
            // lblTime
            // 
            resources.ApplyResources(this.lblTime, "lblTime");
            this.lblTime.Name = "lblTime";
            // 
            // btnAttach
            // 
            this.btnAttach.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnAttach.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnAttach.Image = global::ClientExam.Properties.Resources.attachment;
            resources.ApplyResources(this.btnAttach, "btnAttach");
            this.btnAttach.Name = "btnAttach";
            this.btnAttach.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnAttach.Click += new System.EventHandler(this.btnAttach_Click);
            // 
            // tcTimeAllowed
            // 
            resources.ApplyResources(this.tcTimeAllowed, "tcTimeAllowed");
            this.tcTimeAllowed.Name = "tcTimeAllowed";
            this.tcTimeAllowed.Value = ((long)(0));
            this.tcTimeAllowed.ValueChanged += new System.EventHandler(this.tcTimeAllowed_ValueChanged);
            // 
            // lblAttachDesc
            // 
            resources.ApplyResources(this.lblAttachDesc, "lblAttachDesc");
            this.lblAttachDesc.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblAttachDesc.Name = "lblAttachDesc";
            // 
            // QuestionEditPanel
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            resources.ApplyResources(this, "$this");
            this.Controls.Add(this.lblAttachDesc);
            this.Controls.Add(this.btnAttach);
            this.Controls.Add(this.btnTiming);
            this.Controls.Add(this.lblTime);
            this.Controls.Add(this.tcTimeAllowed);
            this.Name = "QuestionEditPanel";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
