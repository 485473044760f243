/*
 * Lists exams as rows in a tree and reports the one the user picks for deployment. The constructor
 * queues a thread-pool job that fetches the exam summary into _exams, then hands off to
 * UpdateDisplay, which rebuilds the tree on the parent control's UI thread, either at once or
 * after the parent's HandleCreated event fires. The show-all checkbox re-runs UpdateDisplay over
 * the same cached _exams without fetching again. Clicking the send button stores the selected
 * row's id in examToDeploy and then raises evDeployed, so handlers read that field.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;

using utils;

namespace examlib
{
    public class DeployExamCtrl : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Delegate type used to re-post UpdateDisplay through BeginInvoke.
        /// </summary>
        private delegate void delUpdateDisplay();

        /// <summary>
        /// Set just before evDeployed is raised and holds the last exam chosen; it stays 0 until a
        /// deploy happens.
        /// </summary>
        public uint examToDeploy;
        /// <summary>
        /// Row text that the send button refuses to deploy.
        /// </summary>
        private static string StrExam = "Exams";

        private ClientExam.ClientShell _clientShell;

        System.Windows.Forms.Control _parent;

        /// <summary>
        /// Maps exam id to summary string; written by the pool thread and read on the UI thread. It
        /// is null until the fetch returns, or if the fetch yields null.
        /// </summary>
        private Dictionary<uint, string> _exams;

        private System.ComponentModel.IContainer components;
        private DevComponents.DotNetBar.ButtonX btnExamTaker;
        private DevComponents.AdvTree.AdvTree DeployTree;
        private DevComponents.AdvTree.NodeConnector nodeConnector1;
        private DevComponents.DotNetBar.ElementStyle elementStyle1;
        private DevComponents.DotNetBar.PanelEx panelEx1;
        private DevComponents.AdvTree.ColumnHeader ExamName;
        private DevComponents.AdvTree.ColumnHeader Valid;
        private DevComponents.DotNetBar.Controls.CheckBoxX chkShowAllExam;

        public event EventHandler evDeployed;

        public DeployExamCtrl(System.Windows.Forms.Control parentForm, ClientExam.ClientShell clientShell)
        {
            _parent = parentForm;
            _clientShell = clientShell;

            // Controls are created before their texts are set and before the fetch is queued,
            // because the fetch can reach UpdateDisplay, which touches DeployTree and
            // chkShowAllExam.
            InitializeComponent();
            this.chkShowAllExam.Text = ClientExam.ClientShell.getLanguagePhrase("Show All Exams");
            this.btnExamTaker.Text = ClientExam.ClientShell.getLanguagePhrase("Send Exam");

            utils.Log.LogMessage("exam.client.deployTeacher", LogLevel.UI, "getting store");
            System.Threading.ThreadPool.QueueUserWorkItem(threadedGetExamSummary);
        }

        private void threadedGetExamSummary(object oDummy)
        {
            _exams = _clientShell.GetExamSummary();
            utils.Log.LogMessage("exam.client.deployTeacher", LogLevel.Comms, "Exam Summary loaded");
            // This runs on the pool thread. UpdateDisplay moves itself onto the parent's UI thread
            // before it touches the tree. Until the parent has a window handle the update waits
            // for HandleCreated instead.
            if (!_parent.IsHandleCreated)
            {
                _parent.HandleCreated += parent_HandleCreated;
                // Checking again after subscribing covers a handle created between the first check
                // and the subscription, when the event would already have fired and the update
                // would never run. If the handle exists now, the handler is removed so the update
                // runs exactly once, here.
                if (!_parent.IsHandleCreated)
                {
                    return;
                }
                _parent.HandleCreated -= parent_HandleCreated;
            }
            this.UpdateDisplay();
        }

        private void parent_HandleCreated(object sender, EventArgs e)
        {
            // Unsubscribes first so the update runs once per subscription.
            _parent.HandleCreated -= parent_HandleCreated;
            UpdateDisplay();
        }

        private void UpdateDisplay()
        {
            // Marshals onto the parent's thread and returns; the posted call re-enters this
            // method, where InvokeRequired is then false.
            if (_parent.InvokeRequired)
            {
                _parent.BeginInvoke(new delUpdateDisplay(UpdateDisplay));
                return;
            }

            utils.Log.LogMessage("exam.client.deployTeacher", LogLevel.UI, "updating Teacher Exams View");
            // Clears before the null check, so a refresh with no data leaves an empty tree.
            DeployTree.Nodes.Clear();

            if (_exams != null)
            {
                DeployTree.BeginUpdate();
                foreach (uint id in _exams.Keys)
                {
                    string item = _exams[id];
                    if (item != null)
                    {
                        // Each summary holds fields separated by '©': title, deployability flag,
                        // iPad boolean text, and optionally the owner's user name. Items with
                        // fewer than three fields are skipped. Example:
                        // "Algebra©Deployable©True©teacher1" gives a row "Algebra", "Deployable",
                        // "iPad Compatible", shown when show-all is checked or the current user is
                        // teacher1.
                        string[] arrDet = item.Split('©');
                        if (arrDet.Length > 2)
                        {
                            // Without show-all, a fourth field matching strUserName is required,
                            // so three-field items appear only under show-all.
                            if (chkShowAllExam.Checked || (arrDet.Length > 3 && arrDet[3].Equals(_clientShell.strUserName)))
                            {
                                DevComponents.AdvTree.Node newNode = new DevComponents.AdvTree.Node();
                                newNode.Tag = id;
                                string strTitle = arrDet[0];
                                // Line breaks become spaces so the title stays on one row.
                                strTitle = strTitle.Replace('\r', ' ');
                                strTitle = strTitle.Replace('\n', ' ');
                                newNode.Text = strTitle;
                           
                                string strDeployable = ClientExam.ClientShell.getLanguagePhrase("Deployable");
                                // Only the exact text "NotDeployable" marks a row as not
                                // deployable; any other value, including empty, shows as
                                // deployable.
                                if ("NotDeployable" == arrDet[1])
                                {
                                    strDeployable = ClientExam.ClientShell.getLanguagePhrase("Not Deployable");
                                }

                                DevComponents.AdvTree.Cell cellValid = new DevComponents.AdvTree.Cell(strDeployable);
                                newNode.Cells.Add(cellValid);

                                bool bIPad = false;
                                // An unparseable or false value gives an empty third cell, so
                                // every row gets the same number of cells.
                                if (Boolean.TryParse(arrDet[2], out bIPad) && bIPad)
                                {
                                    newNode.Cells.Add(new DevComponents.AdvTree.Cell(ClientExam.ClientShell.getLanguagePhrase("iPad Compatible")));
                                }
                                else
                                {
                                    newNode.Cells.Add(new DevComponents.AdvTree.Cell(""));
                                }
                                DeployTree.Nodes.Add(newNode);
                            }
                        }
                    }
                }
                DeployTree.EndUpdate();
            }
            else
            {
                utils.Log.LogMessage("exam.client.deployTeacher", LogLevel.UI, "LocalStore is null");
            }
        }

        private void btnExamTaker_Click(object sender, EventArgs e)
        {
            if (DeployTree.SelectedNode != null)
            {
                // Deployability is read back from the row's cell text, so this comparison relies
                // on UpdateDisplay writing the same localized "Deployable" phrase.
                if (DeployTree.SelectedNode.Text != StrExam && DeployTree.SelectedNode.Cells[1].Text == ClientExam.ClientShell.getLanguagePhrase("Deployable"))
                {
                    // Tag holds the boxed uint id set in UpdateDisplay; any other type is logged
                    // instead of deployed.
                    if (DeployTree.SelectedNode.Tag is UInt32)
                    {
                        this.examToDeploy = (UInt32)DeployTree.SelectedNode.Tag;
                        utils.Log.LogMessage("exam.client.deployTeacher", LogLevel.UI, "Deploying exam={0}", examToDeploy);
                        if (evDeployed != null)
                        {
                            evDeployed(this, new EventArgs());
                        }
                    }
                    else
                    {
                        utils.Log.LogMessage("exam.client.deployTeacher", LogLevel.UI, "Deploy exam button, Tag isNot uint={0}", DeployTree.SelectedNode.Tag.GetType());
                    }
                }
            }
        }

        private void chkShowAllExam_CheckedChanged(object sender, EventArgs e)
        {
            // Refilters the cached _exams. If the fetch has not finished, the tree is cleared and
            // a null-store message is logged.
            UpdateDisplay();
        }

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
            this.chkShowAllExam.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.chkShowAllExam.AutoSize = true;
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
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.panelEx1);
            this.DoubleBuffered = true;
            this.Name = "DeployExamCtrl";
            this.Size = new System.Drawing.Size(380, 202);
            ((System.ComponentModel.ISupportInitialize)(this.DeployTree)).EndInit();
            this.panelEx1.ResumeLayout(false);
            this.panelEx1.PerformLayout();
            this.ResumeLayout(false);

        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
