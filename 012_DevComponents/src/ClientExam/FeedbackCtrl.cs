using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using clientstores;
using DevComponents.DotNetBar;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using utils;

namespace ClientExam
{
    /// <summary>
    /// The teacher's view of a deployed exam. Each student's status messages (SendToStatusClient,
    /// the 14-field layout of ClientShell.UpdateClientState) move their row on: the question they
    /// are on, the time spent, finished. The answer sent with each message is kept per question;
    /// double-clicking an answer opens it for marking, and the mark given replaces the automatic
    /// one. End Exam asks the host (EndExam) to stop the exam on every machine.
    /// </summary>
    public class FeedbackCtrl : UserControl
    {
        /// <summary>
        /// What is known of one student.
        /// </summary>
        private class StudentState
        {
            public string user;
            public ListViewItem row;
            public int curQuestion = -1;
            public int timeSpent;
            public bool complete;
            public List<int> order;
            public Dictionary<int, string> answers = new Dictionary<int, string>();
            public Dictionary<int, int> marks = new Dictionary<int, int>();
            public Dictionary<int, int> times = new Dictionary<int, int>();
            public Dictionary<int, string> files = new Dictionary<int, string>();
        }

        private ClientShell _clientShell;
        private LabelX _infoLabel;
        private ClientExamMassStore _store;
        private uint _examID = uint.MaxValue;
        private bool _examInProgress;
        private readonly Dictionary<string, StudentState> _students = new Dictionary<string, StudentState>();

        private ListView lvStudents;
        private ListView lvAnswers;
        private ButtonX btnEndExam;
        private ButtonX btnClose;
        private Panel pnlButtons;
        private SplitContainer split;

        public event EventHandler closeFeedbackControl;
        public event EventHandler EndExam;

        public FeedbackCtrl(ClientShell clientShell, List<string> tickedUsers, LabelX infoLabel)
        {
            _clientShell = clientShell;
            _infoLabel = infoLabel;
            InitializeComponent();

            lvStudents.Columns.Add(ClientShell.getLanguagePhrase("Student"), 200);
            lvStudents.Columns.Add(ClientShell.getLanguagePhrase("Question"), 90);
            lvStudents.Columns.Add(ClientShell.getLanguagePhrase("Time"), 90);
            lvStudents.Columns.Add(ClientShell.getLanguagePhrase("Status"), 110);
            lvStudents.Columns.Add(ClientShell.getLanguagePhrase("Mark"), 80);
            lvAnswers.Columns.Add(ClientShell.getLanguagePhrase("Question"), 300);
            lvAnswers.Columns.Add(ClientShell.getLanguagePhrase("Time"), 90);
            lvAnswers.Columns.Add(ClientShell.getLanguagePhrase("Mark"), 120);
            btnEndExam.Text = ClientShell.getLanguagePhrase("End Exam");
            btnClose.Text = ClientShell.getLanguagePhrase("Close");

            // Exams sent to ticked users are running from now on; without users this only shows
            // what comes in.
            if (tickedUsers != null)
            {
                foreach (string user in tickedUsers)
                    GetStudent(user);
                _examInProgress = tickedUsers.Count > 0;
            }
            btnEndExam.Enabled = _examInProgress;
        }

        /// <summary>
        /// True from the deploy until End Exam; the wizard keeps the control while it is.
        /// </summary>
        public bool examInProgress
        {
            get { return _examInProgress; }
        }

        /// <summary>
        /// The exam the students were sent, from which their answers are read for marking.
        /// </summary>
        public void setDeployedExam(ClientExamMassStore massStore, uint examID)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<ClientExamMassStore, uint>(setDeployedExam), massStore, examID);
                return;
            }
            _store = massStore;
            _examID = examID;
            _examInProgress = true;
            btnEndExam.Enabled = true;
            ExamDetail exam = Exam;
            if (exam != null && _infoLabel != null)
                _infoLabel.Text = ClientShell.getLanguagePhrase("Exam in Progress.") + " " + exam.Name;
            // Status that came before the exam is counted and marked now.
            foreach (StudentState st in _students.Values)
                UpdateRow(st);
            RefreshAnswers();
        }

        private ExamDetail Exam
        {
            get { return (_store == null || _examID == uint.MaxValue) ? null : _store.getExam(_examID); }
        }

        /// <summary>
        /// One status message: [1] user, [2] exam id, [3] begin, [4] exam time spent, [5] finished,
        /// [6] question order, [7] question left, [8] question now on, [9] time on the question
        /// left, [10] its answer XML, [11] the file sent with it, [12] that file's addresses and
        /// [13] its port.
        /// </summary>
        public void UpdateMessage(string[] args)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<string[]>(UpdateMessage), new object[] { args });
                return;
            }
            if (this.IsDisposed || args == null || args.Length < 10 || string.IsNullOrEmpty(args[1]))
                return;

            StudentState st = GetStudent(args[1]);
            int n;
            if (int.TryParse(args[4], out n)) st.timeSpent = n;
            bool done;
            if (bool.TryParse(args[5], out done)) st.complete = done;
            List<int> order = string.IsNullOrEmpty(args[6]) ? null : SerializeHelper.getIntListFromDelimitedString(args[6]);
            if (order != null && order.Count > 0) st.order = order;
            if (int.TryParse(args[8], out n)) st.curQuestion = n;

            int prevQ;
            if (int.TryParse(args[7], out prevQ) && prevQ >= 0 && !string.IsNullOrEmpty(args[10]))
            {
                int questIndex = ExamPosition(st, prevQ);
                st.answers[questIndex] = args[10];
                st.marks.Remove(questIndex);
                if (int.TryParse(args[9], out n)) st.times[questIndex] = n;
                int port;
                if (args.Length > 13 && !string.IsNullOrEmpty(args[11]) && int.TryParse(args[13], out port))
                    PullAnswerFile(st, questIndex, args[11], args[12], port);
            }
            UpdateRow(st);
            if (lvStudents.SelectedItems.Count == 1 && lvStudents.SelectedItems[0].Tag == st)
                RefreshAnswers();
        }

        /// <summary>
        /// The student's screen position of a question, taken through their question order to
        /// the position in the exam.
        /// </summary>
        private static int ExamPosition(StudentState st, int screenPos)
        {
            if (st.order != null && screenPos < st.order.Count)
                return st.order[screenPos];
            return screenPos;
        }

        /// <summary>
        /// A file answer is offered by the student's machine once; it is fetched at once into
        /// the receive folder, off the UI thread.
        /// </summary>
        private void PullAnswerFile(StudentState st, int questIndex, string name, string ips, int port)
        {
            if (_clientShell == null) return;
            string path = StaticValues.FileRecvPath + name;
            ThreadPool.QueueUserWorkItem(delegate
            {
                try
                {
                    if (!Directory.Exists(StaticValues.FileRecvPath))
                        Directory.CreateDirectory(StaticValues.FileRecvPath);
                    _clientShell.FilePull(port, (ips ?? "").Split(','), path);
                    lock (st.files) st.files[questIndex] = path;
                }
                catch (Exception ex)
                {
                    Log.LogMessage("exam.client.feedback", LogLevel.Error, "answer file pull failed: {0}", ex.ToString());
                }
            });
        }

        private StudentState GetStudent(string user)
        {
            StudentState st;
            if (!_students.TryGetValue(user, out st))
            {
                st = new StudentState();
                st.user = user;
                st.row = new ListViewItem(new string[] { user.Replace('~', ' '), "", "", ClientShell.getLanguagePhrase("Waiting"), "" });
                st.row.Tag = st;
                _students[user] = st;
                lvStudents.Items.Add(st.row);
            }
            return st;
        }

        private void UpdateRow(StudentState st)
        {
            ExamDetail exam = Exam;
            int count = exam == null ? 0 : exam.GetNumberOfQuestions();
            st.row.SubItems[1].Text = st.curQuestion < 0 ? "" :
                (count > 0 ? string.Format("{0} / {1}", st.curQuestion + 1, count) : "" + (st.curQuestion + 1));
            st.row.SubItems[2].Text = examlib.Usercontrols.DrawingUtils.GetFormattedTimeSpanString(TimeSpan.FromSeconds(st.timeSpent));
            st.row.SubItems[3].Text = st.complete ? ClientShell.getLanguagePhrase("Finished") : ClientShell.getLanguagePhrase("In Progress");
            st.row.ForeColor = st.complete ? Color.DarkGreen : SystemColors.WindowText;
            int total = 0;
            bool any = false;
            for (int i = 0; i < count; i++)
            {
                int mark = MarkOf(st, i);
                if (mark >= 0) { total += mark; any = true; }
            }
            st.row.SubItems[4].Text = any ? "" + total : "";
        }

        /// <summary>
        /// The teacher's mark where one was given, else the automatic mark of the answer
        /// (negative when it waits for marking or was not answered).
        /// </summary>
        private int MarkOf(StudentState st, int questIndex)
        {
            int mark;
            if (st.marks.TryGetValue(questIndex, out mark))
                return mark;
            Question q = AnsweredQuestion(st, questIndex);
            return q == null ? StaticValues.MARK_UNANSWERED : q.answerDetail.mark();
        }

        /// <summary>
        /// A copy of the exam's question with the student's answer filled in, or null.
        /// </summary>
        private Question AnsweredQuestion(StudentState st, int questIndex)
        {
            string xml;
            ExamDetail exam = Exam;
            if (exam == null || !st.answers.TryGetValue(questIndex, out xml) || questIndex >= exam.GetNumberOfQuestions())
                return null;
            try
            {
                Question source = exam.GetQuestionByIndexInThisExam(questIndex);
                Question q = new Question(source.GetID(), _store);
                SerializeHelper.populateFromXML(SerializeHelper.generateXMLStr(source), q);
                AnswerUtils.populateFromStudentXML(xml, q);
                string file;
                lock (st.files) st.files.TryGetValue(questIndex, out file);
                Attachment att = q.answerDetail as Attachment;
                if (att != null && att.attachment != null && file != null && File.Exists(file))
                    att.attachment.rawFile = File.ReadAllBytes(file);
                return q;
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.client.feedback", LogLevel.Error, "answer could not be read: {0}", ex.ToString());
                return null;
            }
        }

        private void RefreshAnswers()
        {
            lvAnswers.Items.Clear();
            if (lvStudents.SelectedItems.Count != 1) return;
            StudentState st = (StudentState)lvStudents.SelectedItems[0].Tag;
            ExamDetail exam = Exam;
            if (exam == null) return;
            for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
            {
                Question q = exam.GetQuestionByIndexInThisExam(i);
                string text = (q == null || q.questionDetail == null) ? "" : q.questionDetail.text;
                string mark;
                if (!st.answers.ContainsKey(i))
                    mark = ClientShell.getLanguagePhrase("Not Answered");
                else
                {
                    int m = MarkOf(st, i);
                    mark = m >= 0 ? "" + m : ClientShell.getLanguagePhrase("Needs Marking");
                }
                int time;
                ListViewItem item = new ListViewItem(new string[] { (i + 1) + ". " + text, st.times.TryGetValue(i, out time) ?
                    examlib.Usercontrols.DrawingUtils.GetFormattedTimeSpanString(TimeSpan.FromSeconds(time)) : "", mark });
                item.Tag = i;
                lvAnswers.Items.Add(item);
            }
        }

        private void lvAnswers_DoubleClick(object sender, EventArgs e)
        {
            if (lvStudents.SelectedItems.Count != 1 || lvAnswers.SelectedItems.Count != 1) return;
            StudentState st = (StudentState)lvStudents.SelectedItems[0].Tag;
            int questIndex = (int)lvAnswers.SelectedItems[0].Tag;
            Question q = AnsweredQuestion(st, questIndex);
            if (q == null) return;
            int mark;
            if (st.marks.TryGetValue(questIndex, out mark))
                q.answerDetail.setMark(mark);
            using (QuestionPreviewAndMark dlg = new QuestionPreviewAndMark(q, QuestionPreviewAndMark.Type.Mark))
            {
                if (dlg.ShowDialog(this) == DialogResult.Yes)
                {
                    st.marks[questIndex] = dlg.newMark;
                    UpdateRow(st);
                    RefreshAnswers();
                }
            }
        }

        private void btnEndExam_Click(object sender, EventArgs e)
        {
            if (MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("End the exam for all students?"),
                    ClientShell.getLanguagePhrase("End Exam"), MessageBoxButtons.YesNo) != DialogResult.Yes)
                return;
            _examInProgress = false;
            btnEndExam.Enabled = false;
            if (EndExam != null)
                EndExam(this, EventArgs.Empty);
            if (closeFeedbackControl != null)
                closeFeedbackControl(this, EventArgs.Empty);
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            if (closeFeedbackControl != null)
                closeFeedbackControl(this, EventArgs.Empty);
        }

        /// <summary>
        /// Forgets the students and the exam before the control is disposed.
        /// </summary>
        public void shutdown()
        {
            _students.Clear();
            lvStudents.Items.Clear();
            lvAnswers.Items.Clear();
            _store = null;
        }

        private void InitializeComponent()
        {
            this.split = new SplitContainer();
            this.lvStudents = new ListView();
            this.lvAnswers = new ListView();
            this.pnlButtons = new Panel();
            this.btnEndExam = new ButtonX();
            this.btnClose = new ButtonX();
            this.SuspendLayout();

            foreach (ListView lv in new ListView[] { lvStudents, lvAnswers })
            {
                lv.Dock = DockStyle.Fill;
                lv.View = View.Details;
                lv.FullRowSelect = true;
                lv.MultiSelect = false;
                lv.HideSelection = false;
            }
            this.lvStudents.Name = "lvStudents";
            this.lvStudents.SelectedIndexChanged += (s, e) => RefreshAnswers();
            this.lvAnswers.Name = "lvAnswers";
            this.lvAnswers.DoubleClick += new EventHandler(lvAnswers_DoubleClick);

            this.split.Dock = DockStyle.Fill;
            this.split.Orientation = Orientation.Horizontal;
            this.split.Panel1.Controls.Add(this.lvStudents);
            this.split.Panel2.Controls.Add(this.lvAnswers);

            this.btnEndExam.ColorTable = eButtonColor.OrangeWithBackground;
            this.btnEndExam.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btnEndExam.Image = ClientExam.Properties.Resources.finish;
            this.btnEndExam.Name = "btnEndExam";
            this.btnEndExam.Size = new Size(120, 40);
            this.btnEndExam.Dock = DockStyle.Right;
            this.btnEndExam.Click += new EventHandler(btnEndExam_Click);
            this.btnClose.ColorTable = eButtonColor.OrangeWithBackground;
            this.btnClose.Style = eDotNetBarStyle.StyleManagerControlled;
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new Size(120, 40);
            this.btnClose.Dock = DockStyle.Left;
            this.btnClose.Click += new EventHandler(btnClose_Click);
            this.pnlButtons.Dock = DockStyle.Bottom;
            this.pnlButtons.Height = 44;
            this.pnlButtons.Padding = new Padding(2);
            this.pnlButtons.Controls.Add(this.btnEndExam);
            this.pnlButtons.Controls.Add(this.btnClose);

            this.Controls.Add(this.split);
            this.Controls.Add(this.pnlButtons);
            this.Name = "FeedbackCtrl";
            this.Size = new Size(947, 537);
            this.ResumeLayout(false);
        }
    }
}
