using System;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using clientstores;
using DevComponents.DotNetBar;
using examdata.client.examProperties;
using examlib.Usercontrols;
using utils;

namespace ClientExam.EditorWizard
{
    /// <summary>
    /// The editor's main screen: the store's exams on the left, the chosen exam's questions on
    /// the right. The buttons raise the wizard's events (add, edit, delete a question; edit the
    /// exam's properties; export) after setting the member the wizard reads; exams are added,
    /// deleted and imported here. Questions are reordered by dragging. Store calls that may go
    /// to the server run on the pool, never on the GUI thread. Stand-alone, the store is opened
    /// or created from a file and handed to the wizard through massStoreLoad.
    /// </summary>
    public class ExamAndQuestionSelector : UserControl
    {
        private ClientExamMassStore _store;
        private bool _standAlone;
        private bool _busy;

        /// <summary>The exam whose questions are listed, or null.</summary>
        public ExamDetail examCurrent;
        /// <summary>The exam to edit the properties of; uint.MaxValue for the store's new exam.</summary>
        public uint uiExamProperties = uint.MaxValue;
        /// <summary>The exam to export; uint.MaxValue for none.</summary>
        public uint examToExport = uint.MaxValue;
        public int iQuestionToEdit = -1;
        public int iQuestionToDelete = -1;

        public event EventHandler massStoreLoad;
        public event EventHandler evAddQuestion;
        public event EventHandler evDeleteQuestion;
        public event EventHandler evEditExam;
        public event EventHandler evEditQuestion;
        public event EventHandler ExportExam;

        private ListView lvExams;
        private ListView lvQuestions;
        private FlowLayoutPanel pnlExamButtons;
        private FlowLayoutPanel pnlQuestionButtons;
        private ButtonX btnOpen, btnNew, btnNewExam, btnExamProperties, btnDeleteExam, btnExport, btnImport;
        private ButtonX btnAddQuestion, btnEditQuestion, btnDeleteQuestion;
        private SplitContainer split;

        public ExamAndQuestionSelector(ClientExamMassStore massStore)
        {
            _store = massStore;
            _standAlone = massStore == null;
            InitializeComponent();
            btnOpen.Visible = btnNew.Visible = _standAlone;
            btnImport.Visible = btnExport.Visible = !_standAlone;
            refreshExamTree();
        }

        #region display

        /// <summary>
        /// Lists the store's exams again, keeping the current one chosen. Safe from any thread.
        /// </summary>
        public void refreshExamTree()
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action(refreshExamTree));
                return;
            }
            if (this.IsDisposed) return;
            lvExams.BeginUpdate();
            lvExams.Items.Clear();
            if (_store != null)
            {
                foreach (uint id in _store.getExamKeys())
                {
                    ExamDetail exam = _store.getExam(id);
                    if (exam == null) continue;
                    ListViewItem item = new ListViewItem(new string[] {
                        exam.Name ?? "", "" + exam.GetNumberOfQuestions(), Deployable(exam) });
                    item.Tag = id;
                    lvExams.Items.Add(item);
                    if (examCurrent != null && examCurrent.GetID() == id)
                    {
                        examCurrent = exam;
                        item.Selected = true;
                    }
                }
            }
            lvExams.EndUpdate();
            UpdateQuestionDisplay();
        }

        /// <summary>The Deployable column's text: "Yes" when the exam validates.</summary>
        private static string Deployable(ExamDetail exam)
        {
            return exam.validate() == ValidateResult.OK ? ClientShell.getLanguagePhrase("Yes") : ClientShell.getLanguagePhrase("No");
        }

        /// <summary>
        /// Lists the current exam's questions again. Safe from any thread.
        /// </summary>
        public void UpdateQuestionDisplay()
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action(UpdateQuestionDisplay));
                return;
            }
            if (this.IsDisposed) return;
            int selected = lvQuestions.SelectedIndices.Count > 0 ? lvQuestions.SelectedIndices[0] : -1;
            lvQuestions.BeginUpdate();
            lvQuestions.Items.Clear();
            if (examCurrent != null)
            {
                // Its questions decide whether the exam is deployable: its row says so again.
                foreach (ListViewItem exam in lvExams.Items)
                    if ((uint)exam.Tag == examCurrent.GetID())
                        exam.SubItems[2].Text = Deployable(examCurrent);
                for (int i = 0; i < examCurrent.GetNumberOfQuestions(); i++)
                {
                    Question q = examCurrent.GetQuestionByIndexInThisExam(i);
                    string type = q == null ? "" : ClientExamMassStore.getUIStringForType(q.answerDetail);
                    string text = (q == null || q.questionDetail == null) ? "" : q.questionDetail.text;
                    ListViewItem item = new ListViewItem(new string[] { "" + (i + 1), type, text });
                    item.Tag = i;
                    lvQuestions.Items.Add(item);
                }
                if (selected >= 0 && selected < lvQuestions.Items.Count)
                    lvQuestions.Items[selected].Selected = true;
            }
            lvQuestions.EndUpdate();
            EnableButtons();
        }

        private void EnableButtons()
        {
            bool haveStore = _store != null && !_busy;
            bool haveExam = haveStore && examCurrent != null;
            bool haveQuestion = haveExam && lvQuestions.SelectedIndices.Count == 1;
            btnOpen.Enabled = btnNew.Enabled = !_busy;
            btnNewExam.Enabled = haveStore;
            btnImport.Enabled = haveStore;
            btnExamProperties.Enabled = btnDeleteExam.Enabled = btnExport.Enabled = haveExam;
            btnAddQuestion.Enabled = haveExam;
            btnEditQuestion.Enabled = btnDeleteQuestion.Enabled = haveQuestion;
        }

        /// <summary>
        /// Turns the buttons off while an export or import runs.
        /// </summary>
        public void exportImportStart()
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action(exportImportStart));
                return;
            }
            _busy = true;
            this.Cursor = Cursors.WaitCursor;
            EnableButtons();
        }

        /// <summary>
        /// Turns the buttons back on; refresh lists the store's exams again.
        /// </summary>
        public void exportImportEnd(bool refresh)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<bool>(exportImportEnd), refresh);
                return;
            }
            if (this.IsDisposed) return;
            _busy = false;
            this.Cursor = Cursors.Default;
            if (refresh)
                refreshExamTree();
            else
                EnableButtons();
        }

        #endregion

        #region exams

        private void lvExams_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (lvExams.SelectedItems.Count == 1 && _store != null)
            {
                uint id = (uint)lvExams.SelectedItems[0].Tag;
                if (examCurrent == null || examCurrent.GetID() != id)
                {
                    examCurrent = _store.getExam(id);
                    UpdateQuestionDisplay();
                }
            }
            EnableButtons();
        }

        private void btnNewExam_Click(object sender, EventArgs e)
        {
            // The new exam waits in the store as its temporary exam; the wizard adds it when its
            // properties are saved.
            ExamDetail exam = _store.AddTmpExam();
            // Not marked changed: the wizard would ask to save the exam it is about to open.
            exam.Name = ClientShell.getLanguagePhrase("New Exam");
            uiExamProperties = uint.MaxValue;
            if (evEditExam != null)
                evEditExam(this, EventArgs.Empty);
        }

        private void btnExamProperties_Click(object sender, EventArgs e)
        {
            if (examCurrent == null) return;
            uiExamProperties = examCurrent.GetID();
            if (evEditExam != null)
                evEditExam(this, EventArgs.Empty);
        }

        private void btnDeleteExam_Click(object sender, EventArgs e)
        {
            if (examCurrent == null) return;
            if (MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("Delete the exam and its questions?") + "\r\n" + examCurrent.Name,
                    ClientShell.getLanguagePhrase("Delete Exam"), MessageBoxButtons.YesNo) != DialogResult.Yes)
                return;
            uint id = examCurrent.GetID();
            examCurrent = null;
            exportImportStart();
            ThreadPool.QueueUserWorkItem(delegate
            {
                try { _store.removeExam(id); }
                catch (Exception ex) { Log.LogMessage("exam.client.selector", LogLevel.Error, "delete exam failed: {0}", ex.ToString()); }
                exportImportEnd(true);
            });
        }

        private void btnExport_Click(object sender, EventArgs e)
        {
            if (examCurrent == null) return;
            examToExport = examCurrent.GetID();
            if (ExportExam != null)
                ExportExam(this, EventArgs.Empty);
        }

        /// <summary>
        /// Adds to the store the exams of an exported exam store (.IES, with its file store beside
        /// it) or of an old-format .exam file.
        /// </summary>
        private void btnImport_Click(object sender, EventArgs e)
        {
            string file = DrawingUtils.openFile(ClientShell.getLanguagePhrase("Exam Files") + "|*" + ExamConstVariables.taltetraExamStoreExt +
                ";*" + ExamConstVariables.TaltetraOldExamSaveExt, _store.ClientShell);
            if (string.IsNullOrEmpty(file)) return;
            exportImportStart();
            ThreadPool.QueueUserWorkItem(delegate
            {
                try
                {
                    string xml = File.ReadAllText(file);
                    bool oldFormat = file.EndsWith(ExamConstVariables.TaltetraOldExamSaveExt, StringComparison.OrdinalIgnoreCase);
                    ClientExamMassStore imported;
                    if (oldFormat)
                        imported = ClientExamMassStore.ConvertOldExamFormatToNew(xml, Path.GetFileName(file));
                    else
                    {
                        imported = ClientExamMassStore.PopulateFromXMLStr(null, xml, true);
                        imported.StorePath = file;
                    }
                    foreach (uint id in imported.getExamKeys())
                        _store.ImportNewExam(imported.getExam(id), oldFormat);
                }
                catch (Exception ex)
                {
                    Log.LogMessage("exam.client.selector", LogLevel.Error, "import failed: {0}", ex.ToString());
                    ShowMessage(ClientShell.getLanguagePhrase("Error while Importing Exam"), ClientShell.getLanguagePhrase("Error"));
                }
                exportImportEnd(true);
            });
        }

        private void ShowMessage(string text, string caption)
        {
            if (this.InvokeRequired)
            {
                this.Invoke(new Action<string, string>(ShowMessage), text, caption);
                return;
            }
            MessageBoxEx.Show(this, text, caption);
        }

        #endregion

        #region stand-alone store

        private void btnOpen_Click(object sender, EventArgs e)
        {
            string file = DrawingUtils.openFile(ClientShell.getLanguagePhrase("Exam Files") + "|*" + ExamConstVariables.taltetraExamStoreExt, null);
            if (string.IsNullOrEmpty(file)) return;
            try
            {
                ClientExamMassStore store = ClientExamMassStore.PopulateFromXMLStr(null, File.ReadAllText(file), true);
                store.StorePath = file;
                LoadStore(store);
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.client.selector", LogLevel.Error, "open store failed: {0}", ex.ToString());
                MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + examdata.StaticValues.FileStoreName,
                    ClientShell.getLanguagePhrase("Invalid Exam Store"));
            }
        }

        private void btnNew_Click(object sender, EventArgs e)
        {
            using (SaveFileDialog dlg = new SaveFileDialog())
            {
                dlg.Title = "Taltetra - " + ClientShell.getLanguagePhrase("New");
                dlg.Filter = ClientShell.getLanguagePhrase("Exam Files") + "|*" + ExamConstVariables.taltetraExamStoreExt;
                dlg.FileName = examdata.StaticValues.MassStoreFileName;
                if (dlg.ShowDialog(this) != DialogResult.OK) return;
                ClientExamMassStore store = ClientExamMassStore.newClientExamMassStore(true);
                store.StorePath = dlg.FileName;
                store.SaveAllResources();
                LoadStore(store);
            }
        }

        private void LoadStore(ClientExamMassStore store)
        {
            _store = store;
            examCurrent = null;
            if (massStoreLoad != null)
                massStoreLoad(store, EventArgs.Empty);
            refreshExamTree();
        }

        #endregion

        #region questions

        private void btnAddQuestion_Click(object sender, EventArgs e)
        {
            if (examCurrent != null && evAddQuestion != null)
                evAddQuestion(this, EventArgs.Empty);
        }

        private void btnEditQuestion_Click(object sender, EventArgs e)
        {
            if (lvQuestions.SelectedIndices.Count != 1) return;
            iQuestionToEdit = lvQuestions.SelectedIndices[0];
            if (evEditQuestion != null)
                evEditQuestion(this, EventArgs.Empty);
        }

        private void btnDeleteQuestion_Click(object sender, EventArgs e)
        {
            if (lvQuestions.SelectedIndices.Count != 1) return;
            if (MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("Delete the selected question?"),
                    ClientShell.getLanguagePhrase("Delete Question"), MessageBoxButtons.YesNo) != DialogResult.Yes)
                return;
            iQuestionToDelete = lvQuestions.SelectedIndices[0];
            if (evDeleteQuestion != null)
                evDeleteQuestion(this, EventArgs.Empty);
        }

        private void lvQuestions_ItemDrag(object sender, ItemDragEventArgs e)
        {
            lvQuestions.DoDragDrop(e.Item, DragDropEffects.Move);
        }

        private void lvQuestions_DragOver(object sender, DragEventArgs e)
        {
            e.Effect = e.Data.GetDataPresent(typeof(ListViewItem)) ? DragDropEffects.Move : DragDropEffects.None;
        }

        /// <summary>
        /// Moves the dragged question to where it is dropped (the end, below the last one) and
        /// saves the exam's new order.
        /// </summary>
        private void lvQuestions_DragDrop(object sender, DragEventArgs e)
        {
            ListViewItem dragged = e.Data.GetData(typeof(ListViewItem)) as ListViewItem;
            if (dragged == null || examCurrent == null) return;
            Point p = lvQuestions.PointToClient(new Point(e.X, e.Y));
            ListViewItem target = lvQuestions.GetItemAt(p.X, p.Y);
            MoveQuestion((int)dragged.Tag, target == null ? examCurrent.GetNumberOfQuestions() - 1 : (int)target.Tag);
        }

        private void MoveQuestion(int from, int to)
        {
            if (from == to || from < 0 || to < 0) return;
            examCurrent.MoveQuestion(from, to);
            examCurrent.updateMeInStore();
            examCurrent.UpdateExamInStoreUIThreadSafe(null);
            UpdateQuestionDisplay();
            lvQuestions.SelectedIndices.Clear();
            lvQuestions.Items[to].Selected = true;
        }

        #endregion

        private ButtonX NewButton(string name, Image image, EventHandler click)
        {
            ButtonX b = new ButtonX();
            b.AccessibleRole = AccessibleRole.PushButton;
            b.ColorTable = eButtonColor.OrangeWithBackground;
            b.Style = eDotNetBarStyle.StyleManagerControlled;
            b.Image = image;
            b.Name = name;
            b.Size = new Size(130, 32);
            b.Click += click;
            return b;
        }

        private static ListView NewList(string name)
        {
            ListView lv = new ListView();
            lv.Name = name;
            lv.Dock = DockStyle.Fill;
            lv.View = View.Details;
            lv.FullRowSelect = true;
            lv.MultiSelect = false;
            lv.HideSelection = false;
            return lv;
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.lvExams = NewList("lvExams");
            this.lvExams.Columns.Add(ClientShell.getLanguagePhrase("Exam"), 200);
            this.lvExams.Columns.Add(ClientShell.getLanguagePhrase("Questions"), 70);
            this.lvExams.Columns.Add(ClientShell.getLanguagePhrase("Deployable"), 80);
            this.lvExams.SelectedIndexChanged += new EventHandler(lvExams_SelectedIndexChanged);
            this.lvExams.DoubleClick += new EventHandler(btnExamProperties_Click);

            this.lvQuestions = NewList("lvQuestions");
            this.lvQuestions.Columns.Add("#", 40);
            this.lvQuestions.Columns.Add(ClientShell.getLanguagePhrase("Type"), 110);
            this.lvQuestions.Columns.Add(ClientShell.getLanguagePhrase("Question"), 300);
            this.lvQuestions.AllowDrop = true;
            this.lvQuestions.ItemDrag += new ItemDragEventHandler(lvQuestions_ItemDrag);
            this.lvQuestions.DragOver += new DragEventHandler(lvQuestions_DragOver);
            this.lvQuestions.DragDrop += new DragEventHandler(lvQuestions_DragDrop);
            this.lvQuestions.SelectedIndexChanged += (s, e) => EnableButtons();
            this.lvQuestions.DoubleClick += new EventHandler(btnEditQuestion_Click);

            this.btnOpen = NewButton("btnOpen", ClientExam.Properties.Resources.FolderOpen.ToBitmap(), btnOpen_Click);
            this.btnOpen.Text = ClientShell.getLanguagePhrase("Open");
            this.btnNew = NewButton("btnNew", ClientExam.Properties.Resources.DocumentEdit, btnNew_Click);
            this.btnNew.Text = ClientShell.getLanguagePhrase("New");
            this.btnNewExam = NewButton("btnNewExam", ClientExam.Properties.Resources.ExamDesign, btnNewExam_Click);
            this.btnNewExam.Text = ClientShell.getLanguagePhrase("Add Exam");
            this.btnExamProperties = NewButton("btnExamProperties", ClientExam.Properties.Resources.DocumentEdit, btnExamProperties_Click);
            this.btnExamProperties.Text = ClientShell.getLanguagePhrase("Exam Properties");
            this.btnDeleteExam = NewButton("btnDeleteExam", ClientExam.Properties.Resources.DeleteImage, btnDeleteExam_Click);
            this.btnDeleteExam.Text = ClientShell.getLanguagePhrase("Delete Exam");
            this.btnExport = NewButton("btnExport", ClientExam.Properties.Resources.next, btnExport_Click);
            this.btnExport.Text = ClientShell.getLanguagePhrase("Export Exam");
            this.btnImport = NewButton("btnImport", ClientExam.Properties.Resources.previous, btnImport_Click);
            this.btnImport.Text = ClientShell.getLanguagePhrase("Import Exam");
            this.btnAddQuestion = NewButton("btnAddQuestion", ClientExam.Properties.Resources.storedquestion, btnAddQuestion_Click);
            this.btnAddQuestion.Text = ClientShell.getLanguagePhrase("Add Question");
            this.btnEditQuestion = NewButton("btnEditQuestion", ClientExam.Properties.Resources.DocumentEdit, btnEditQuestion_Click);
            this.btnEditQuestion.Text = ClientShell.getLanguagePhrase("Edit Question");
            this.btnDeleteQuestion = NewButton("btnDeleteQuestion", ClientExam.Properties.Resources.DeleteImage, btnDeleteQuestion_Click);
            this.btnDeleteQuestion.Text = ClientShell.getLanguagePhrase("Delete Question");

            this.pnlExamButtons = new FlowLayoutPanel();
            this.pnlExamButtons.Dock = DockStyle.Bottom;
            this.pnlExamButtons.Height = 76;
            this.pnlExamButtons.Controls.AddRange(new Control[] { btnOpen, btnNew, btnNewExam, btnExamProperties, btnDeleteExam, btnExport, btnImport });
            this.pnlQuestionButtons = new FlowLayoutPanel();
            this.pnlQuestionButtons.Dock = DockStyle.Bottom;
            this.pnlQuestionButtons.Height = 76;
            this.pnlQuestionButtons.Controls.AddRange(new Control[] { btnAddQuestion, btnEditQuestion, btnDeleteQuestion });

            this.split = new SplitContainer();
            this.split.Dock = DockStyle.Fill;
            this.split.Panel1.Controls.Add(this.lvExams);
            this.split.Panel1.Controls.Add(this.pnlExamButtons);
            this.split.Panel2.Controls.Add(this.lvQuestions);
            this.split.Panel2.Controls.Add(this.pnlQuestionButtons);
            this.Controls.Add(this.split);
            this.Name = "ExamAndQuestionSelector";
            this.Size = new Size(947, 537);
            this.split.Size = this.Size;
            this.split.SplitterDistance = 470;
            this.ResumeLayout(false);
        }
    }
}
