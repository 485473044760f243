using System;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace ClientExam
{
    /// <summary>
    /// The wizard's first screen: edit exams, send an exam to the students, or follow the exam
    /// in progress. Each button raises its event with this control as sender. Stand-alone (no
    /// server, no students) offers editing only.
    /// </summary>
    public class SelectTaskCtrl : UserControl
    {
        private ClientShell _clientShell;
        private ExamWizardWindow _wizard;
        private bool _standAlone;

        private ButtonX btnEditExam;
        private ButtonX btnDeployExam;
        private ButtonX btnShowFeedback;

        public event EventHandler evEditExam;
        public event EventHandler evDeployExam;
        public event EventHandler evShowFeedback;

        public SelectTaskCtrl(ClientShell clientShell, ExamWizardWindow wizard, bool standAlone)
        {
            _clientShell = clientShell;
            _wizard = wizard;
            _standAlone = standAlone;
            InitializeComponent();

            btnEditExam.Text = ClientShell.getLanguagePhrase("Edit Exams");
            btnEditExam.Tooltip = ClientShell.getLanguagePhrase("Create new exams and questions, or change existing ones");
            btnDeployExam.Text = ClientShell.getLanguagePhrase("Deploy Exam");
            btnDeployExam.Tooltip = ClientShell.getLanguagePhrase("Send an exam to all ticked users");
            btnShowFeedback.Text = ClientShell.getLanguagePhrase("Show Feedback");
            btnShowFeedback.Tooltip = ClientShell.getLanguagePhrase("Follow the students' progress and mark their answers");

            btnDeployExam.Visible = !_standAlone;
            btnShowFeedback.Visible = !_standAlone;

            btnEditExam.Click += (s, e) =>
            {
                if (evEditExam != null) evEditExam(this, EventArgs.Empty);
                // With a server, the wizard waits for the store the shell fetches for it.
                if (!_standAlone && _clientShell != null) _clientShell.StartDesigner(_wizard);
            };
            btnDeployExam.Click += (s, e) => { if (evDeployExam != null) evDeployExam(this, EventArgs.Empty); };
            btnShowFeedback.Click += (s, e) => { if (evShowFeedback != null) evShowFeedback(this, EventArgs.Empty); };
            this.Layout += (s, e) => LayoutButtons();
        }

        /// <summary>
        /// The visible buttons sit side by side, centred.
        /// </summary>
        private void LayoutButtons()
        {
            ButtonX[] all = { btnEditExam, btnDeployExam, btnShowFeedback };
            int count = _standAlone ? 1 : 3;
            const int gap = 24;
            int width = btnEditExam.Width;
            int left = (this.ClientSize.Width - (count * width + (count - 1) * gap)) / 2;
            int top = (this.ClientSize.Height - btnEditExam.Height) / 2;
            foreach (ButtonX b in all)
            {
                if (_standAlone && b != btnEditExam) continue;
                b.Location = new Point(Math.Max(0, left), Math.Max(0, top));
                left += width + gap;
            }
        }

        private ButtonX NewTaskButton(string name, Image image, int tab)
        {
            ButtonX b = new ButtonX();
            b.AccessibleRole = AccessibleRole.PushButton;
            b.ColorTable = eButtonColor.OrangeWithBackground;
            b.Style = eDotNetBarStyle.StyleManagerControlled;
            b.Image = image;
            b.ImagePosition = eImagePosition.Top;
            b.Font = new Font("Microsoft Sans Serif", 12F);
            b.Name = name;
            b.Size = new Size(180, 140);
            b.TabIndex = tab;
            return b;
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.btnEditExam = NewTaskButton("btnEditExam", ClientExam.Properties.Resources.ExamDesign, 0);
            this.btnDeployExam = NewTaskButton("btnDeployExam", ClientExam.Properties.Resources.DeployExam, 1);
            this.btnShowFeedback = NewTaskButton("btnShowFeedback", ClientExam.Properties.Resources.show_current_exam, 2);
            this.Controls.Add(this.btnEditExam);
            this.Controls.Add(this.btnDeployExam);
            this.Controls.Add(this.btnShowFeedback);
            this.Name = "SelectTaskCtrl";
            this.Size = new Size(947, 537);
            this.ResumeLayout(false);
        }
    }
}
