using System.Collections.Generic;
using System.Windows.Forms;
using DevComponents.DotNetBar;

using examdata.client.examProperties;
using ClientExam;

namespace examlib.UserControls
{
    public partial class PrintDisplay : UserControl
    {
        private ExamDetail _ExamToDisplay;

        public PrintDisplay()
        {
            InitializeComponent();
        }

        #region public methods

        // display
        // this sets the question list to display and creates a generic question display box to show it in
        // the object of this show the same format and positioning as when seen during the exam
        public ExamDetail ExamToDisplay
        {
            get
            {
                return _ExamToDisplay;
            }
            set
            {
                // A null value is ignored, so the current exam stays shown.
                if (value != null)
                {
                    _ExamToDisplay = value;
                    UpdateLayout();
                    Display();
                }
            }
        }

        /// <summary>
        /// Lays out every question as a centred label with the question below it, in one column, 8
        /// pixels apart. Calls from other threads are sent to the UI thread.
        /// </summary>
        public void UpdateLayout()
        {
            if (InvokeRequired)
            {
                BeginInvoke(new InvokeDelegate(UpdateLayout));
                return;
            }

            if (ExamToDisplay != null)
            {
                listPanel.Controls.Clear();
                questionsItems.Clear();
                listPanel.SuspendLayout();
                this.SuspendLayout();

                // logic here:
                //    for each question add a label and the question below it,
                //    both centered on half the width of the list panel
                int columnWidth = listPanel.Size.Width / 2;
                int curY = 8;
                for (int i = 0; i < ExamToDisplay.GetNumberOfQuestions(); i++)
                {
                    //add a label for a question
                    LabelX labelStr = new LabelX();
                    // Question numbers start at 0.
                    labelStr.Text = string.Format("{0} {1}", ClientShell.getLanguagePhrase("Question"), i);
                    labelStr.AutoSize = true;
                    labelStr.Visible = true;
                    int fromCenter = columnWidth - labelStr.Size.Width / 2;
                    if (fromCenter < 0)
                        fromCenter = 0;
                    labelStr.Location = new System.Drawing.Point(fromCenter, curY);
                    curY += labelStr.Size.Height + 8;

                    //add the question below
                    QuestionDisplay newQuestion = new QuestionDisplay();
                    newQuestion.TabIndex = i;
                    newQuestion.QuestionToDisplay = ExamToDisplay.SetQuestion(i);
                    fromCenter = columnWidth - newQuestion.Size.Width / 2;
                    if (fromCenter < 0)
                        fromCenter = 0;
                    newQuestion.Location = new System.Drawing.Point(fromCenter, curY);
                    curY += newQuestion.Size.Height + 8;

                    questionsItems.Add(newQuestion);
                    listPanel.Controls.Add(labelStr);
                    listPanel.Controls.Add(newQuestion);
                }

                listPanel.ResumeLayout();
                this.ResumeLayout();
                Invalidate();
            }
        }


        //after the question list is displayed and possibly modified (edit or apply answers)
        //show it for the client
        //allow for other controls to change the display of one question by, for one thing, calling display on the list
        public void Display()
        {
            if (InvokeRequired)
            {
                BeginInvoke(new InvokeDelegate(Display));
                return;
            }

            if (ExamToDisplay != null)
            {
                listPanel.Focus();
            }
        }

        #endregion

        #region closing stuff

        /// <summary>
        /// Shuts down every question display before the panel is cleared.
        /// </summary>
        public void ControlShutDown()
        {
            if (questionsItems != null)
                foreach (QuestionDisplay q in questionsItems)
                    q.ControlShutDown();

            listPanel.Controls.Clear();
        }

        #endregion

        #region handlers

        public void listPanel_MouseWheel(object sender, MouseEventArgs e)
        {
        }

        private List<QuestionDisplay> questionsItems = new List<QuestionDisplay>();
        public delegate void InvokeDelegate();
        #endregion

    }
}
