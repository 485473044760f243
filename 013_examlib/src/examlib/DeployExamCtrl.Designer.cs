namespace examlib
{
    partial class DeployExamCtrl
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
            this.btnExamTaker = new DevComponents.DotNetBar.ButtonX();
            this.DeployTree = new DevComponents.AdvTree.AdvTree();
            this.ExamName = new DevComponents.AdvTree.ColumnHeader();
            this.Valid = new DevComponents.AdvTree.ColumnHeader();
            this.nodeConnector1 = new DevComponents.AdvTree.NodeConnector();
            this.elementStyle1 = new DevComponents.DotNetBar.ElementStyle();
            this.panelEx1 = new DevComponents.DotNetBar.PanelEx();
            this.chkShowAllExam = new DevComponents.DotNetBar.Controls.CheckBoxX();
            ((System.ComponentModel.ISupportInitialize)(this.DeployTree)).BeginInit();
            this.panelEx1.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnExamTaker
            // 
            this.btnExamTaker.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnExamTaker.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnExamTaker.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnExamTaker.Location = new System.Drawing.Point(229, 24);
            this.btnExamTaker.Name = "btnExamTaker";
            this.btnExamTaker.Size = new System.Drawing.Size(140, 83);
            this.btnExamTaker.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnExamTaker.TabIndex = 1;
            this.btnExamTaker.Text = "Deploy Exam";
            this.btnExamTaker.Click += new System.EventHandler(this.btnExamTaker_Click);
            // 
            // DeployTree
            // 
            this.DeployTree.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline;
            this.DeployTree.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.DeployTree.BackColor = System.Drawing.SystemColors.Window;
            this.DeployTree.BackgroundStyle.Class = "TreeBorderKey";
            this.DeployTree.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.DeployTree.Columns.Add(this.ExamName);
            this.DeployTree.Columns.Add(this.Valid);
            this.DeployTree.ColumnsVisible = false;
            this.DeployTree.DragDropEnabled = false;
            this.DeployTree.DragDropNodeCopyEnabled = false;
            this.DeployTree.DropAsChildOffset = 0;
            this.DeployTree.ExpandWidth = 5;
            this.DeployTree.GridColumnLines = false;
            this.DeployTree.Indent = 5;
            this.DeployTree.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.DeployTree.Location = new System.Drawing.Point(3, 3);
            this.DeployTree.MultiNodeDragCountVisible = false;
            this.DeployTree.MultiNodeDragDropAllowed = false;
            this.DeployTree.Name = "DeployTree";
            this.DeployTree.NodesConnector = this.nodeConnector1;
            this.DeployTree.NodeStyle = this.elementStyle1;
            this.DeployTree.PathSeparator = ";";
            this.DeployTree.Size = new System.Drawing.Size(220, 196);
            this.DeployTree.Styles.Add(this.elementStyle1);
            this.DeployTree.TabIndex = 10;
            this.DeployTree.Text = "advTree1";
            // 
            // ExamName
            // 
            this.ExamName.Name = "ExamName";
            this.ExamName.Text = "Exam Name";
            this.ExamName.Width.Absolute = 150;
            // 
            // Valid
            // 
            this.Valid.Name = "Valid";
            this.Valid.Text = "Valid";
            this.Valid.Width.Absolute = 150;
            // 
            // nodeConnector1
            // 
            this.nodeConnector1.LineColor = System.Drawing.SystemColors.ControlText;
            // 
            // elementStyle1
            // 
            this.elementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.elementStyle1.Name = "elementStyle1";
            this.elementStyle1.TextColor = System.Drawing.SystemColors.ControlText;
            // 
            // panelEx1
            // 
            this.panelEx1.CanvasColor = System.Drawing.SystemColors.Control;
            this.panelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.panelEx1.Controls.Add(this.chkShowAllExam);
            this.panelEx1.Controls.Add(this.DeployTree);
            this.panelEx1.Controls.Add(this.btnExamTaker);
            this.panelEx1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelEx1.Location = new System.Drawing.Point(0, 0);
            this.panelEx1.Name = "panelEx1";
            this.panelEx1.Size = new System.Drawing.Size(380, 202);
            this.panelEx1.Style.Alignment = System.Drawing.StringAlignment.Center;
            this.panelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.panelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.panelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine;
            this.panelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder;
            this.panelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText;
            this.panelEx1.Style.GradientAngle = 90;
            this.panelEx1.TabIndex = 11;
            // 
            // chkShowAllExam
            // 
            this.chkShowAllExam.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.chkShowAllExam.AutoSize = true;
            this.chkShowAllExam.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkShowAllExam.Location = new System.Drawing.Point(229, 3);
            this.chkShowAllExam.Name = "chkShowAllExam";
            this.chkShowAllExam.Size = new System.Drawing.Size(102, 15);
            this.chkShowAllExam.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.chkShowAllExam.TabIndex = 11;
            this.chkShowAllExam.Text = "Show All Exams";
            this.chkShowAllExam.CheckedChanged += new System.EventHandler(this.chkShowAllExam_CheckedChanged);
            // 
            // DeployExamCtrl
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Controls.Add(this.panelEx1);
            this.DoubleBuffered = true;
            this.Name = "DeployExamCtrl";
            this.Size = new System.Drawing.Size(380, 202);
            ((System.ComponentModel.ISupportInitialize)(this.DeployTree)).EndInit();
            this.panelEx1.ResumeLayout(false);
            this.panelEx1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private DevComponents.DotNetBar.ButtonX btnExamTaker;
        private DevComponents.AdvTree.AdvTree DeployTree;
        private DevComponents.AdvTree.NodeConnector nodeConnector1;
        private DevComponents.DotNetBar.ElementStyle elementStyle1;
        private DevComponents.DotNetBar.PanelEx panelEx1;
        private DevComponents.AdvTree.ColumnHeader ExamName;
        private DevComponents.AdvTree.ColumnHeader Valid;
        private DevComponents.DotNetBar.Controls.CheckBoxX chkShowAllExam;
    }
}
