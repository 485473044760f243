using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using ClientExam;
using clientstores;
using DevComponents.DotNetBar;
using examdata.client.examProperties;
using utils;

namespace examlib.UserControls
{
    /// <summary>
    /// The wizard's "add a question" screen: one button per question type, and 'Existing
    /// Question', which lists every question in the store. A type makes a new question of that
    /// type in the store; a stored question is copied under a new ID, so each exam owns its own
    /// questions. Either way SelectedQuestion is set and QuestionSelected raised. The store is
    /// written on the pool, never on the GUI thread.
    /// </summary>
    public class QuestionTypeSelector : UserControl
    {
        private ClientExamMassStore _store;
        private ExamWizardWindow _wizard;
        private FlowLayoutPanel pnlTypes;
        private Panel pnlExisting;
        private ListView lvExisting;
        private volatile bool _adding;

        public Question SelectedQuestion;

        public event EventHandler QuestionSelected;

        public QuestionTypeSelector(ClientExamMassStore massStore, ClientShell clientShell, ExamWizardWindow wizard)
        {
            _store = massStore;
            _wizard = wizard;
            InitializeComponent();
        }

        /// <summary>
        /// Each type as its store name, the label the editor shows for it and its icon.
        /// </summary>
        private static object[][] Types()
        {
            return new object[][] {
                new object[] { "MultiChoice", "Multiple Choice", ClientExam.Properties.Resources.multichoice },
                new object[] { "DragDrop", "Drag Drop", ClientExam.Properties.Resources.dragdrop },
                new object[] { "DropDown", "Drop Down", ClientExam.Properties.Resources.dropdown },
                new object[] { "Essay", "Essay", ClientExam.Properties.Resources.essay },
                new object[] { "HotSpot", "Hot Spot", ClientExam.Properties.Resources.hotspot },
                new object[] { "Match", "Match", ClientExam.Properties.Resources.match },
                new object[] { "OrderRank", "Order / Rank", ClientExam.Properties.Resources.orderrank },
                new object[] { "ColourPic", "Paint Picture", ClientExam.Properties.Resources.colourpic },
                new object[] { "Attach", "Attach", ClientExam.Properties.Resources.attach },
            };
        }

        private ButtonX NewButton(string name, string text, Image image)
        {
            ButtonX b = new ButtonX();
            b.AccessibleRole = AccessibleRole.PushButton;
            b.ColorTable = eButtonColor.OrangeWithBackground;
            b.Style = eDotNetBarStyle.StyleManagerControlled;
            b.Image = image;
            b.ImagePosition = eImagePosition.Top;
            b.Name = name;
            b.Text = ClientShell.getLanguagePhrase(text);
            b.Size = new Size(140, 110);
            b.Margin = new Padding(8);
            return b;
        }

        private void btnType_Click(object sender, EventArgs e)
        {
            string typeName = (string)((Control)sender).Tag;
            StartAdd(delegate
            {
                Question q = _store.AddQuestion();
                q.questionDetail = new QuestionDetail(_store);
                q.answerDetail = Question.getAnswer(_store, typeName);
                return q;
            });
        }

        private void btnExisting_Click(object sender, EventArgs e)
        {
            lvExisting.BeginUpdate();
            lvExisting.Items.Clear();
            foreach (uint id in _store.getQuestionKeys())
            {
                Question q = _store.getQuestion(id);
                if (q == null || q.answerDetail == null) continue;
                ListViewItem item = new ListViewItem(new string[] {
                    ClientExamMassStore.getUIStringForType(q.answerDetail), q.Name ?? "" });
                item.Tag = q;
                lvExisting.Items.Add(item);
            }
            lvExisting.EndUpdate();
            _wizard.SetWizardStateAndHeaderHelpText(ExamWizardWindow.WizardStage.AddExistingQuestion, new Control[] { pnlExisting });
        }

        private void lvExisting_DoubleClick(object sender, EventArgs e)
        {
            if (lvExisting.SelectedItems.Count != 1) return;
            Question source = (Question)lvExisting.SelectedItems[0].Tag;
            StartAdd(delegate
            {
                Question q = _store.AddQuestion();
                uint id = q.GetID();
                SerializeHelper.populateFromXML(SerializeHelper.generateXMLStr(source), q);
                q.SetID(id);
                return q;
            });
        }

        /// <summary>
        /// Makes the question on the pool, saves it, and raises QuestionSelected; one at a time.
        /// </summary>
        private void StartAdd(Func<Question> make)
        {
            if (_adding) return;
            _adding = true;
            this.Cursor = Cursors.WaitCursor;
            ThreadPool.QueueUserWorkItem(delegate
            {
                Question q = null;
                try
                {
                    q = make();
                    q.updateMeInStore();
                    _store.updateQuestion(q.GetID(), q);
                }
                catch (Exception ex)
                {
                    Log.LogMessage("exam.client.questtypeselector", LogLevel.Error, "adding question failed: {0}", ex.ToString());
                    q = null;
                }
                Added(q);
            });
        }

        private void Added(Question q)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<Question>(Added), q);
                return;
            }
            _adding = false;
            this.Cursor = Cursors.Default;
            if (q == null)
            {
                MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("There was an error adding the question."), ClientShell.getLanguagePhrase("Error adding question"));
                return;
            }
            SelectedQuestion = q;
            if (QuestionSelected != null)
                QuestionSelected(this, EventArgs.Empty);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && pnlExisting != null && !pnlExisting.IsDisposed)
                pnlExisting.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.pnlTypes = new FlowLayoutPanel();
            this.pnlTypes.Dock = DockStyle.Fill;
            this.pnlTypes.AutoScroll = true;
            this.pnlTypes.Padding = new Padding(16);
            foreach (object[] t in Types())
            {
                ButtonX b = NewButton("btn" + t[0], (string)t[1], (Image)t[2]);
                b.Tag = t[0];
                b.Click += new EventHandler(btnType_Click);
                this.pnlTypes.Controls.Add(b);
            }
            ButtonX existing = NewButton("btnExistingQuestion", "Existing Question", ClientExam.Properties.Resources.storedquestion);
            existing.Click += new EventHandler(btnExisting_Click);
            this.pnlTypes.Controls.Add(existing);

            this.lvExisting = new ListView();
            this.lvExisting.Name = "lvExisting";
            this.lvExisting.Dock = DockStyle.Fill;
            this.lvExisting.View = View.Details;
            this.lvExisting.FullRowSelect = true;
            this.lvExisting.MultiSelect = false;
            this.lvExisting.Columns.Add(ClientShell.getLanguagePhrase("Type"), 120);
            this.lvExisting.Columns.Add(ClientShell.getLanguagePhrase("Question"), 500);
            this.lvExisting.DoubleClick += new EventHandler(lvExisting_DoubleClick);
            this.pnlExisting = new Panel();
            this.pnlExisting.Name = "pnlExisting";
            this.pnlExisting.Dock = DockStyle.Fill;
            this.pnlExisting.Controls.Add(this.lvExisting);

            this.Controls.Add(this.pnlTypes);
            this.Name = "QuestionTypeSelector";
            this.Size = new Size(947, 537);
            this.ResumeLayout(false);
        }
    }
}
