/*
 * Edits the list of keywords or phrases that an essay response is checked for, shown one per node
 * in an AdvTree with in-place cell editing. init must run after construction: it stores the Essay
 * answer and its edit control, initialises the embedded mark panel and hooks VisibleChanged. Each
 * time the panel is shown, the tree is rebuilt from CorrectAnswers. After that, the add, remove
 * and edit actions change the tree and the answer's list side by side and call SaveOnly, without
 * rebuilding the tree.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ClientExam.QuestionWizard.EssayEditPanels
{
    public class EditPanelEssayCorrectLines : SuperEditPanel
    {
        private examlib.UserControls.EssayUI.EditEssayCtrl _ctrl;
        private examdata.client.examProperties.answers.Essay _answer;

        private System.ComponentModel.IContainer components = null;
        private DevComponents.DotNetBar.LabelX labKeywords;
        private DevComponents.DotNetBar.ButtonX btnRemove;
        private DevComponents.DotNetBar.ButtonX btnAdd;
        private EditPanelGenericMark editPanelGenericMark1;
        private DevComponents.AdvTree.AdvTree advKeywords;
        private DevComponents.AdvTree.NodeConnector nodeConnector1;
        private DevComponents.DotNetBar.ElementStyle elementStyle1;

        public EditPanelEssayCorrectLines()
        {
            InitializeComponent();
            this.DoubleBuffered = true;

            //this line forces the original class constructor to run (otherwise you get null reference in INIT!)
            var s = this.Handle;
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("KeyWords");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Keyword / Phrase Setup");
        }

        /// <summary>
        /// Keeps typed references in _answer and _ctrl for the handlers below; the VisibleChanged
        /// handler attached at the end reads _answer, so it only starts running once init has been
        /// called.
        /// </summary>
        public void init(examdata.client.examProperties.answers.Essay answer, examlib.UserControls.EssayUI.EditEssayCtrl ctrl)
        {
            base.init(answer, ctrl);
            editPanelGenericMark1.init(answer, ctrl);

            this._answer = answer;
            this._ctrl = ctrl;

            this.labKeywords.Text = ClientShell.getLanguagePhrase("KeyWords");
            btnAdd.Text = ClientShell.getLanguagePhrase("Add");
            btnRemove.Text = ClientShell.getLanguagePhrase("Remove");

            this.VisibleChanged += new EventHandler(EditPanelEssayCorrectLines_VisibleChanged);
        }

        void EditPanelEssayCorrectLines_VisibleChanged(object sender, EventArgs e)
        {
            if (Visible)
            {
                // The tree is rebuilt from scratch on every show, so it always starts out matching
                // CorrectAnswers; each node's Tag holds its list index at build time, so three
                // keywords give Tags 0, 1 and 2.
                this.advKeywords.Nodes.Clear();
                for (int i = 0; i < _answer.CorrectAnswers.Count; i++)
                {
                    DevComponents.AdvTree.Node n = new DevComponents.AdvTree.Node(_answer.CorrectAnswers[i]);
                    n.Tag = i;
                    this.advKeywords.Nodes.Add(n);
                }

                // Switches the essay control to its Keywords view while this panel is showing.
                _ctrl.ViewOnly(examlib.UserControls.EssayUI.AnswerView.Keywords);

                InfoLabelText(ClientShell.getLanguagePhrase("Add All Keywords / Phrases,") + "\r\n" +
                              ClientShell.getLanguagePhrase("each Keyword / Phrase is checked for in the responce"));
            }
        }

        private void btnAdd_Click(object sender, EventArgs e)
        {
            AddKeyword();
        }

        /// <summary>
        /// Reuses an existing blank node before adding a new one, so Add does not create a second
        /// blank node while one already exists.
        /// </summary>
        private void AddKeyword()
        {
            //if an empty node exists, select it and edit it
            foreach (DevComponents.AdvTree.Node n in this.advKeywords.Nodes)
            {
                if (string.IsNullOrEmpty(n.Text))
                {
                    this.advKeywords.SelectedNode = n;
                    n.BeginEdit();
                    return;
                }
            }
            //add and edit the node
            _answer.addCorrectAnswer("");
            DevComponents.AdvTree.Node node = new DevComponents.AdvTree.Node("");
            node.Tag = _answer.CorrectAnswers.Count - 1;
            this.advKeywords.Nodes.Add(node);
            this.advKeywords.SelectedNode = node;
            node.BeginEdit();
            SaveOnly();
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            // Acts only on a selected node whose Tag is an int, which both rebuilt and newly added
            // nodes have.
            if (advKeywords.SelectedNode != null && advKeywords.SelectedNode.Tag != null && advKeywords.SelectedNode.Tag is int)
            {
                // The answer entry is removed by matching the node's text, not by its Tag index;
                // the tree node is removed at the tree's selected index.
                _answer.removeCorrectAnswer(advKeywords.SelectedNode.Text);
                advKeywords.Nodes.RemoveAt(advKeywords.SelectedIndex);
                SaveOnly();
            }
        }

        private void advKeywords_AfterCellEdit(object sender, DevComponents.AdvTree.CellEditEventArgs e)
        {
            // An edit is stored as removing the old cell text and then adding the new text, not as
            // an in-place change to the list entry.
            _answer.removeCorrectAnswer(e.Cell.Text);
            _answer.addCorrectAnswer(e.NewText);
            SaveOnly();
        }

        private void advKeywords_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            if (advKeywords.SelectedNode == null)
            {//this doesnt work!!
                AddKeyword();
            }
            else
            {//this does, cant get single mouseclick to start edit -  the node receives mouse double clicks (seen in debug) 
                advKeywords.SelectedNode.BeginEdit();
            }
        }

        private void advKeywords_NodeMouseDown(object sender, DevComponents.AdvTree.TreeNodeMouseEventArgs e)
        {
            // Looks up the cell at a fixed x of 11 on the pressed row. Editing starts only if that
            // cell is already selected, so the first press selects a row and a later press on the
            // same row edits it.
            DevComponents.AdvTree.Cell c = advKeywords.GetCellAt(11, e.Y);
            if (c != null && c.IsSelected)
            {
                c.Parent.BeginEdit();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout; CellEdit enables the in-place editing that raises AfterCellEdit, and
        /// DoubleClickTogglesNode is off so that a double-click does not expand or collapse nodes.
        /// </summary>
        private void InitializeComponent()
        {
            this.labKeywords = new DevComponents.DotNetBar.LabelX();
            this.btnRemove = new DevComponents.DotNetBar.ButtonX();
            this.btnAdd = new DevComponents.DotNetBar.ButtonX();
            this.editPanelGenericMark1 = new EditPanelGenericMark();
            this.advKeywords = new DevComponents.AdvTree.AdvTree();
            this.nodeConnector1 = new DevComponents.AdvTree.NodeConnector();
            this.elementStyle1 = new DevComponents.DotNetBar.ElementStyle();
            ((System.ComponentModel.ISupportInitialize)(this.advKeywords)).BeginInit();
            this.SuspendLayout();
            // 
            // labKeywords
            // 
            this.labKeywords.AutoSize = true;
            this.labKeywords.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.labKeywords.Location = new System.Drawing.Point(17, 8);
            this.labKeywords.Name = "labKeywords";
            this.labKeywords.Size = new System.Drawing.Size(56, 15);
            this.labKeywords.TabIndex = 8;
            this.labKeywords.Text = "Key Words";
            // 
            // btnRemove
            // 
            this.btnRemove.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnRemove.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnRemove.Location = new System.Drawing.Point(8, 70);
            this.btnRemove.Name = "btnRemove";
            this.btnRemove.Size = new System.Drawing.Size(75, 32);
            this.btnRemove.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnRemove.TabIndex = 6;
            this.btnRemove.Text = "Remove";
            this.btnRemove.Click += new System.EventHandler(this.btnRemove_Click);
            // 
            // btnAdd
            // 
            this.btnAdd.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnAdd.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            this.btnAdd.Location = new System.Drawing.Point(8, 30);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(75, 32);
            this.btnAdd.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.btnAdd.TabIndex = 7;
            this.btnAdd.Text = "Add";
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // editPanelGenericMark1
            // 
            this.editPanelGenericMark1.Location = new System.Drawing.Point(300, 8);
            this.editPanelGenericMark1.MinimumSize = new System.Drawing.Size(302, 62);
            this.editPanelGenericMark1.Name = "editPanelGenericMark1";
            this.editPanelGenericMark1.Size = new System.Drawing.Size(302, 62);
            this.editPanelGenericMark1.TabIndex = 10;
            // 
            // advKeywords
            // 
            this.advKeywords.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline;
            this.advKeywords.AllowDrop = true;
            this.advKeywords.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)));
            this.advKeywords.BackColor = System.Drawing.SystemColors.Window;
            this.advKeywords.BackgroundStyle.Class = "TreeBorderKey";
            this.advKeywords.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.advKeywords.CellEdit = true;
            this.advKeywords.ColumnsVisible = false;
            this.advKeywords.DoubleClickTogglesNode = false;
            this.advKeywords.DragDropEnabled = false;
            this.advKeywords.DragDropNodeCopyEnabled = false;
            this.advKeywords.ExpandWidth = 5;
            this.advKeywords.HotTracking = true;
            this.advKeywords.LicenseKey = "YOUR-ADVTREE-LICENSE-KEY";
            this.advKeywords.Location = new System.Drawing.Point(92, 8);
            this.advKeywords.MultiNodeDragCountVisible = false;
            this.advKeywords.MultiNodeDragDropAllowed = false;
            this.advKeywords.Name = "advKeywords";
            this.advKeywords.NodesConnector = this.nodeConnector1;
            this.advKeywords.NodeStyle = this.elementStyle1;
            this.advKeywords.PathSeparator = ";";
            this.advKeywords.SelectionBoxStyle = DevComponents.AdvTree.eSelectionStyle.FullRowSelect;
            this.advKeywords.Size = new System.Drawing.Size(200, 95);
            this.advKeywords.Styles.Add(this.elementStyle1);
            this.advKeywords.TabIndex = 11;
            this.advKeywords.Text = "advTree1";
            this.advKeywords.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.advKeywords_MouseDoubleClick);
            this.advKeywords.AfterCellEdit += new DevComponents.AdvTree.CellEditEventHandler(this.advKeywords_AfterCellEdit);
            this.advKeywords.NodeMouseDown += new DevComponents.AdvTree.TreeNodeMouseEventHandler(this.advKeywords_NodeMouseDown);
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
            // EditPanelEssayCorrectLines
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.advKeywords);
            this.Controls.Add(this.editPanelGenericMark1);
            this.Controls.Add(this.labKeywords);
            this.Controls.Add(this.btnRemove);
            this.Controls.Add(this.btnAdd);
            this.Name = "EditPanelEssayCorrectLines";
            this.Size = new System.Drawing.Size(730, 109);
            ((System.ComponentModel.ISupportInitialize)(this.advKeywords)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
