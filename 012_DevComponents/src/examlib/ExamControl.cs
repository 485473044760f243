/*
 * Runs one exam inside a WinForms control. The start button calls start(), which orders the
 * questions, starts a one-second exam timer and shows question 0. The Next and Previous buttons,
 * the number strip and the IExamDesign methods all lead to setQuestion. setQuestion saves the time
 * spent on the current question, reports it to the server through sendUpdate, and then shows the
 * chosen question with its own one-second timer. Both timers tick off the UI thread, so bar and
 * lock updates go back to it through Invoke. When a limit runs out, the question or whole exam is
 * locked and an update is sent. finish() stops both timers, sends the final update, shuts the
 * display down and raises closeHandler.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml.Serialization;
using System.IO;
using System.ComponentModel;
using System.Timers;

using utils;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;

using examlib.Usercontrols;

using LanviRo;



namespace examlib
{
    /// <summary>
    /// User control to encapsulate the capability to administer an exam,
    /// and display the results of that exam interactively.
    /// 
    /// This could be used to create an application that functions as an exam
    /// administer entirely self contained.
    /// 
    /// Or this control can be integrated into a larger exam client application, which
    /// for example would include additional methods for transmitting the results back
    /// to a central server or database.
    /// </summary>
    public class ExamControl : UserControl, examlib.UserControls.IExamDesign
    {
        
        /// <summary>
        /// The exam being taken; it supplies the question list, order, time limits and start time,
        /// and receives the elapsed exam time. It is set through CurrentExam, and start,
        /// setQuestion, sendUpdate and the timer handlers all read it without a null check, so it
        /// must be assigned first.
        /// </summary>
        private ExamDetail exDetail;

        //timer to record time for the exam overall
        private System.Timers.Timer examTimer = new System.Timers.Timer();
        //timer to record time for each question
        private System.Timers.Timer questTimer = new System.Timers.Timer();

        /// <summary>
        /// Raised at the end of finish(), after the last update has been sent and the control shut
        /// down, with Cancel set to true in the event args.
        /// </summary>
        public event CancelEventHandler closeHandler;

        /// <summary>
        /// Used by sendUpdate to upload attachment files and push the exam state; when it is null,
        /// sendUpdate sends nothing.
        /// </summary>
        public ClientExam.ClientShell _clientShell;

        /// <summary>
        /// Index of the question on screen, -1 until start() calls setQuestion(0). It is reported
        /// to the server as the current question, and it still holds the old index when setQuestion
        /// sends its update.
        /// </summary>
        private int iQuestionNumber=-1;
        /// <summary>
        /// When the current question's clock counts as having started. setQuestion sets it back by
        /// the seconds already spent, so DateTime.Now minus StartTime is the question's total time
        /// across visits.
        /// </summary>
        private DateTime StartTime;
        /// <summary>
        /// True only while setQuestion moves the number strip itself, so the strip's
        /// SelectionChanged handler does not call setQuestion a second time.
        /// </summary>
        private bool QSlideSetting = false;

        /// <summary>
        /// Constructor takes the client shell used to talk to the server
        /// </summary>
        /// <param name="clientShell"></param>
        public ExamControl(ClientExam.ClientShell clientShell)
            : base()
        {
            // The question display is built here, not in InitializeComponent, and added to
            // MiddlePanel only after InitializeComponent has run, because MiddlePanel does not
            // exist before then.
            _clientShell = clientShell;

			questionDisplay1 = new ClientExam.QuestionAndAnswerControl(false);
			questionDisplay1.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			questionDisplay1.BorderStyle = BorderStyle.FixedSingle;
			questionDisplay1.Name = "questionDisplay1";
			questionDisplay1.TabIndex = 10;
			this.BackColor = examdata.Theme.ArrowBackColor;
			InitializeComponent();
			questionDisplay1.Dock = DockStyle.Fill;
			MiddlePanel.Controls.Add(questionDisplay1);
			
			//hiding the panel that displays when exam time is up.
			BlockPanel.Text = ClientExam.ClientShell.getLanguagePhrase("Exam Timed Out");
			//
            btnPrev.Text = ClientExam.ClientShell.getLanguagePhrase("Previous");
            btnNext.Text = ClientExam.ClientShell.getLanguagePhrase("Next");
            btnFinish.Text = ClientExam.ClientShell.getLanguagePhrase("Finish");

            // BlockPanel is docked to fill the control and brought to the front, so when LockExam
            // shows it, it sits over the whole exam panel.
            BlockPanel.BringToFront();
            BlockPanel.Visible = false;

                    
            // set colours
            QuestProgressBar.ForeColor = examdata.Theme.QuestProgressForeColor;
            QuestProgressBar.BackColor = examdata.Theme.QuestProgressBackColor;
            QuestProgressBar.TextColor = examdata.Theme.QuestProgressTextColor;

            ExamProgressBar.ForeColor = examdata.Theme.ExamProgressForeColor;
            ExamProgressBar.BackColor = examdata.Theme.ExamProgressBackColor;
            ExamProgressBar.TextColor = examdata.Theme.ExamProgressTextColor;

            lblExamTimer.ForeColor = examdata.Theme.ExamProgressForeColor;
            lblQuestTimer.ForeColor = examdata.Theme.QuestProgressForeColor;

            // Starting look: start button and number strip shown, question display hidden until
            // start() runs; the CurrentExam setter later hides the bottom panel and strip again.
            showBottomPanel(true);
            qNumberDisplay1.Visible = true;
            btnStart.Visible = true;
            questionDisplay1.Visible = false;

            // monitor the Visible property changes
            QuestProgressBar.VisibleChanged += ProgressVisibleChanged;
            // Showing or hiding either bar changes how the bottom row is laid out, so each change
            // reruns the resize layout.
            ExamProgressBar.VisibleChanged += ProgressVisibleChanged;

            // Lays out the start button and bars for the initial size, before any Resize event has
            // fired.
            ExamControl_Resize(this, EventArgs.Empty);

        }

        #region Delegates and Events (2)

        // Delegates (2) 

        //to call lock the exam from a different thread.
        private delegate void delEmpty();

        /// <summary>
        /// Invoke blocks the timer thread until the panel is shown on the UI thread. The control
        /// is asked, not the hidden panel: under Mono a control whose window is not made yet
        /// never requires an invoke, and the panel's window would be made on the timer thread,
        /// where nothing draws it.
        /// </summary>
        private void LockExam()
        {
            if (this.InvokeRequired)
            {
                this.Invoke(new delEmpty(LockExam));
            }
            else
            {
                BlockPanel.Visible = true;
            }
        }

        /// <summary>
        /// True while the timed-out cover is showing, which updateExamProgress turns on when the
        /// exam time runs out.
        /// </summary>
        public bool ExamLocked
        {
            get
            {
                return BlockPanel.Visible;
            }
        }

        //calls from a different thread.
        private void UnLockExam()
        {
            // Hides the timed-out cover, re-entering itself on the UI thread through Invoke when
            // called from another thread.
            if (BlockPanel.InvokeRequired)
            {
                BlockPanel.Invoke(new delEmpty(UnLockExam));
            }
            else
            {
                BlockPanel.Visible = false;
            }
        }

        #endregion Delegates and Events

        #region Methods

        private void showBottomPanel(bool show)
        {
            BottomPanel.Visible = show;
        }

        private void btnStart_MouseUp(object sender, MouseEventArgs e)
        {
            start();
        }

        private void btnFinish_MouseUp(object sender, MouseEventArgs e)
        {
            // The exam ends only when the first button, labelled Yes, is chosen in the
            // confirmation box.
            if (MessageBox2Btns.Show(this, ClientExam.ClientShell.getLanguagePhrase("Are you sure you wish to end the exam?"), ClientExam.ClientShell.getLanguagePhrase("Finish"), ClientExam.ClientShell.getLanguagePhrase("Yes"), ClientExam.ClientShell.getLanguagePhrase("No"), false, StartingPosition.AboveMouse) == MessageResult.Btn1)
            {
                finish();
            }
        }

        private void btnNext_MouseUp(object sender, MouseEventArgs e)
        {
            // When going back is allowed the move happens at once; otherwise the student must
            // confirm, since the question cannot be reopened. The || short-circuits, so the box
            // appears only when going back is not allowed.
            if (exDetail.IsAllowedToGoBack || MessageBox2Btns.Show(
                this,
                string.Concat(
                    ClientExam.ClientShell.getLanguagePhrase("Are you sure you have completed this question?"),
                    "\r\n",
                    ClientExam.ClientShell.getLanguagePhrase("As you cannot come back to it later.")),
                ClientExam.ClientShell.getLanguagePhrase("Next"),
                ClientExam.ClientShell.getLanguagePhrase("Yes"),
                ClientExam.ClientShell.getLanguagePhrase("No"),
                false,
                StartingPosition.AboveMouse)
                    == MessageResult.Btn1)
            {
                next();
            }
        }

        private void btnPrev_MouseUp(object sender, MouseEventArgs e)
        {
            prev();
        }

        private void next()
        {
            // setQuestion ignores an index past the last question, so Next on the last question
            // does nothing.
            setQuestion(iQuestionNumber + 1);
        }

        private void prev()
        {
            // On question 0 this asks for index -1, which setQuestion rejects.
            setQuestion(iQuestionNumber - 1);
        }

        // attempt to persist the state of the exam
        private void finish()
        {
            //redundancy, the timers are already stopped at this stage, but incase this was ever called elsewhere..
            closeQuestionTimer();
            // Stopping the exam timer stores the final exam time before sendUpdate reads
            // getTimeTaken, and the update goes out before close() shuts the question display
            // down.
            closeExamTimer();

            // send final update to server
            sendUpdate(true, -1);

            // close down question timers, and files etc
            this.close();

            // raise close event
            if (closeHandler != null)
                closeHandler(this, new CancelEventArgs(true));

        }

        /// <summary>
        /// Notify server that the client has reached a certain kind of exam state.
        /// 
        /// e.g., question finished, exam finished, etc
        /// </summary>
        /// <param name="examFinished"></param>
        /// <param name="nextQuestionID"></param>
        private void sendUpdate(bool examFinished, int nextQuestionID)
        {
            // Without a client shell, nothing is sent. When no question is on screen, the answer
            // XML, time taken and file names stay at "", -1 and null.
            if (_clientShell != null)
            {
                string _strCurrentAnswerXML = "";
                int timeTaken = -1;
                string sFileAttached = null;
                string sClientFile = null;
                string sServerFile = null;

                if (this.questionDisplay1.QuestionToDisplay != null)
                {
                    // '@' separates the status message's fields; as a character reference the
                    // teacher's XML reader reads it back as '@'.
                    _strCurrentAnswerXML = AnswerUtils.generateXMLStrForStudent(this.questionDisplay1.QuestionToDisplay).Replace("@", "&#64;");
                    timeTaken = this.questionDisplay1.QuestionToDisplay.getTimeTaken();

                    // Only an Attachment answer that actually holds a file is uploaded. Its bytes
                    // are written to the send folder under a new GUID name, that file is sent
                    // through the client shell, and the GUID plus the two strings returned go with
                    // the state update.
                    if (questionDisplay1.QuestionToDisplay.answerDetail is Attachment && ((Attachment)questionDisplay1.QuestionToDisplay.answerDetail).attachment!=null)
                    {
                        Guid gNew = Guid.NewGuid();
                        while (gNew == Guid.Empty) gNew = Guid.NewGuid();
                        string sNew = gNew.ToString();

                        // The send folder is created on first use.
                        if (!Directory.Exists(StaticValues.FileSendPath))
                            Directory.CreateDirectory(StaticValues.FileSendPath);

                        File.WriteAllBytes(StaticValues.FileSendPath + sNew, ((Attachment)questionDisplay1.QuestionToDisplay.answerDetail).attachment.rawFile);
                        string[] _strResult = _clientShell.SendExamDatFile(StaticValues.FileSendPath + sNew);

                        sFileAttached = sNew;
                        sClientFile = _strResult[0];
                        sServerFile = _strResult[1];


                    }
                }

                utils.Log.LogMessage("Exam.client.taker", utils.LogLevel.Verbose, "student sending update user={0} curQuest={1} finished={2}", exDetail.UserName, iQuestionNumber, examFinished);
                // The user is identified as user name and computer name joined by '~'. The current
                // index is still the question being left, and nextQuestionID is the one about to
                // be shown, or -1 when the exam is finishing.
                _clientShell.UpdateClientState(this._clientShell.strUserName + "~" + this._clientShell.strComputerName,
                        this.exDetail.GetID(),
                        this.exDetail.StartTime,
                        this.exDetail.getTimeTaken(),
                        examFinished,
                        this.exDetail.getRandomOrder(),
                        iQuestionNumber,
                        nextQuestionID,
                        timeTaken,
                        _strCurrentAnswerXML,
                        sFileAttached,
                       sClientFile,
                       sServerFile);
            }
        }

        /// <summary>
        /// get string representation of how many questions are unanswered.
        /// </summary>
        /// <returns></returns>
        private string getUnanswered()
        {
            return "N/A";
        }

        /// <summary>
        /// get string representation of how many marks have been scored.
        /// </summary>
        /// <returns></returns>
        private string getScore()
        {
            return "N/A";
        }

        /// <summary>
        /// get string representation of the percentage of marks scored.
        /// </summary>
        /// <returns></returns>
        private string getPercent()
        {
            return "N/A";
        }

        /// <summary>
        /// get string representation of the grade based on the percentage and the grade system.
        /// </summary>
        /// <returns></returns>
        private string getGrade()
        {
            return "N/a";
        }

        /// <summary>
        /// get string representation of the number of questions answered incorrectly.
        /// </summary>
        /// <returns></returns>
        private string getWrong()
        {
            return "N/A";
        }

        /// <summary>
        /// get string representation of the number of questions answered correctly.
        /// </summary>
        /// <returns></returns>
        private string getCorrect()
        {
            return "N/A";
        }

        /// <summary>
        /// get string representation of the number of marks left yet to be marked.
        /// </summary>
        /// <returns></returns>
        private string getLeftToMark()
        {
            return "N/A";
        }

        /// <summary>
        /// set the display to a particular question number
        /// </summary>
        /// <param name="iQ"></param>
        private void setQuestion(int iQ)
        {
            // An index outside 0 to count-1 is ignored entirely: no time is saved and no update
            // sent. For example, with 5 questions, setQuestion(5) and setQuestion(-1) both do
            // nothing.
            if ((iQ >= 0) && (iQ < exDetail.GetNumberOfQuestions()))
            {
                //HERE STORE THE ANSWERS FOR THAT CURRENT QUESTION
                closeQuestionTimer();

                // Sent after the old question's time is saved but before iQuestionNumber changes,
                // so the server gets the answer and time of the question being left together with
                // the index of the next one.
                sendUpdate(false, iQ);

                // set member variables based on current question
                iQuestionNumber = iQ;

                // get current question from exDetail.
                examdata.client.examProperties.Question curQuestion = exDetail.SetQuestion(iQ);

                // A TimeAllowed of 0 or more is a per-question limit; -1 means no limit and hides
                // the question bar and its label. With a limit of 0 the check below is always
                // true, so the question opens locked.
                bool showQuestion = true;
                int TimeUserSpentOnQuestion = curQuestion.getTimeTaken();
                if (curQuestion.answerDetail.TimeAllowed >= 0)
                {
                    this.lblQuestTimer.Text = ClientExam.ClientShell.getLanguagePhrase("Question Time Left");
                    this.QuestProgressBar.bDisplayWarningColors = true;
                    // MaxValue is one more than the limit, so the bar is not full until the limit
                    // has passed; for example, a 60-second limit gives MaxValue 61.
                    this.QuestProgressBar.MaxValue = curQuestion.answerDetail.TimeAllowed + 1;
                    QuestProgressBar.Visible = true;
                    lblQuestTimer.Visible = true;

                    //if the user has finished the question before, deal with it here now.
                    if (curQuestion.answerDetail.TimeAllowed <= TimeUserSpentOnQuestion)
                    {
                        // The time is already used up, for example 60 allowed and 75 spent. The
                        // question is shown locked with its bar at the time spent and no timer
                        // running, so showQuestion is cleared.
                        QuestProgressBar.Text = "Question FINISHED";
                        QuestProgressBar.Value = TimeUserSpentOnQuestion;
                        questTimer.Stop();
                        questionDisplay1.QuestionToDisplay = curQuestion;
                        questionDisplay1.LockQuestion();
                        showQuestion = false;
                    }
                }
                else if (curQuestion.answerDetail.TimeAllowed == -1)
                {
                    QuestProgressBar.Visible = false;
                    lblQuestTimer.Visible = false;
                }

                if (showQuestion)
                {
                    questionDisplay1.QuestionToDisplay = curQuestion;
                    // start track new time from where that question was started 0, or ever since if the
                    // user reopens the exam to finish it
                    this.StartTime = DateTime.Now.AddSeconds(-TimeUserSpentOnQuestion);
                    questTimer.Interval = 1000;	// 1 second
                    questTimer.AutoReset = true;

                    // add new handle to timer, removing any earlier one first
                    questTimer.Elapsed -= new ElapsedEventHandler(questTimer_Tick);
                    // Removing before adding keeps a single handler however often setQuestion
                    // runs, so each tick updates the bar once.
                    questTimer.Elapsed += new ElapsedEventHandler(questTimer_Tick);

                    // Draws the bar straight away instead of waiting a second for the first tick.
                    updateQuestProgress();

                    questTimer.Start();
                }
                UpdateEnumerationButtons();


                // we know iQuestionNumber has been corrected already
                this.QSlideSetting = true;
                // Setting SelectedQuestion raises SelectionChanged; with QSlideSetting true the
                // handler ignores it, so setQuestion is not re-entered.
                qNumberDisplay1.SelectedQuestion = iQuestionNumber;
                this.QSlideSetting = false;
            }
        }

        /// <summary>
        /// when one question finishes, ie window change to another question, where the time runs out, or the exam is finished
        /// </summary>
        private void closeQuestionTimer()
        {
            // Acts only while the question timer runs. A locked or timed-out question, whose timer
            // has already stopped, therefore keeps the time recorded for it and is not overwritten
            // here.
            if (questTimer.Enabled)
            {
                questTimer.Stop();

                this.QuestProgressBar.Visible = false;
                this.QuestProgressBar.Value = 0;
                this.QuestProgressBar.Text = string.Empty;


                //now find out how much time was taken, and store this.
                TimeSpan ts = DateTime.Now - this.StartTime;
                // Seconds are truncated. Because StartTime was set back by the earlier time, this
                // is the total across visits; for example, 40 s earlier plus 25 s now stores 65.
                questionDisplay1.QuestionToDisplay.setTimeTaken((int)ts.TotalSeconds);
            }
        }

        /// <summary>
        /// when the exam is over (finished, or time run out)
        /// </summary>
        private void closeExamTimer()
        {
            if (examTimer.Enabled)
            {
                examTimer.Stop();

                this.ExamProgressBar.Visible = false;
                lblExamTimer.Visible = false;
                this.ExamProgressBar.Value = 0;
                this.ExamProgressBar.Text = string.Empty;


                //now set the total time taken for the exam.
                TimeSpan ts = DateTime.Now - exDetail.StartTime;
                // Stores the whole seconds elapsed since exDetail.StartTime as the exam's time
                // taken.
                exDetail.setTimeTaken((int)ts.TotalSeconds);
            }
        }

        /// <summary>
        /// check whether to enable and disable relevant buttons.
        /// </summary>
        private void UpdateEnumerationButtons()
        {
            // Next is enabled while a later question exists. With 5 questions, index 3 gives 5 >
            // 4, so it is enabled; index 4 gives 5 > 5, so it is disabled.
            this.btnNext.Enabled = (exDetail.GetNumberOfQuestions() > (iQuestionNumber + 1));

            btnFinish.Enabled = true;
            // Previous needs both a question before this one and permission to go back.
            this.btnPrev.Enabled = ((iQuestionNumber != 0) && exDetail.IsAllowedToGoBack);

        }

        /// <summary>
        /// start the exam
        /// </summary>
        private void start()
        {
            // hide and show appropriate panels
            this.btnStart.Visible = false;

            this.showBottomPanel(true);
            this.qNumberDisplay1.Visible = true;
            this.questionDisplay1.Visible = true;

            this.qNumberDisplay1.NumberOfQuestions = exDetail.GetNumberOfQuestions();


            // setting whether the admin allows users to go back to a previous question.
            qNumberDisplay1.bAllowNumberSelection = exDetail.IsAllowedToGoBack;

            //now looking at whether the order of the questions are random.
            if (exDetail.QuestionOrder == ExamDetail.Order.Random)
            {
                // Reorders the questions before startExam and before the first setQuestion, so
                // index 0 is the first question of the new order.
                exDetail.RandomizeOrder();
            }

            // Called before the timer starts and before setQuestion(0), whose update sends
            // exDetail.StartTime to the server.
            exDetail.startExam();

            // if there's no back button allowed, then set the prev button to not visible
            if (!exDetail.IsAllowedToGoBack)
            {
                btnPrev.Visible = false;
            }
            else
            {
                btnPrev.Visible = true;
            }

            // set up a timer for this too - for timeout event etc
            // only if a limit is set
            if (exDetail.TimeAllowed > 0)
            {
                // A positive limit shows the exam bar and -1 hides it. A limit of 0 takes neither
                // branch, so the bar keeps its previous visibility.
                this.lblExamTimer.Text = ClientExam.ClientShell.getLanguagePhrase("Exam Time Left");
                // let the user miss the 'last' second 
                this.ExamProgressBar.MaxValue = exDetail.TimeAllowed + 1;
                ExamProgressBar.Visible = true;
                lblExamTimer.Visible = true;
            }
            else if (exDetail.TimeAllowed == -1)
            {
                ExamProgressBar.Visible = false;
                lblExamTimer.Visible = false;
            }

            // configure timer - interval is in milliseconds
            examTimer.Interval = 1000;	// 1 second
            // AutoReset is left at its default, which for System.Timers.Timer is true, so the tick
            // repeats every second until Stop.
            examTimer.Elapsed += new ElapsedEventHandler(examTimer_Tick);

            // Draws the exam bar at once, before the first tick.
            updateExamProgress();

            examTimer.Start();
            // Shows the first question. Since iQuestionNumber is still -1, the update sent there
            // reports -1 as current and 0 as next.
            setQuestion(0);
        }

        /// <summary>
        /// raised when a second elapses during the exam
        /// </summary>
        private void examTimer_Tick(object sender, System.EventArgs e)
        {
            // System.Timers.Timer raises Elapsed on a thread-pool thread, not the UI thread, which
            // is why the bar updates go through Invoke.
            updateExamProgress();
        }

        /// <summary>
        /// if a limit is set, then iterate the progress bar
        /// </summary>
        private void updateExamProgress()
        {
            string txt = null;
            int val = -1;

            // The time taken is recomputed from exDetail.StartTime on every tick rather than
            // counted, so late ticks do not make it drift.
            TimeSpan ts = DateTime.Now - exDetail.StartTime;
            // update exam 'time taken'
            exDetail.setTimeTaken((int)ts.TotalSeconds);

            // With -1, meaning no limit, only the time taken is stored; txt and val stay unset, so
            // the bar is left as it is.
            if (exDetail.TimeAllowed != -1)
            {
                if (exDetail.TimeAllowed > 0)
                {
                    TimeSpan ts2 = new TimeSpan(0, 0, exDetail.TimeAllowed);

                    txt = string.Format("{0} of {1}",
                        DrawingUtils.GetFormattedTimeSpanString(ts),
                        DrawingUtils.GetFormattedTimeSpanString(ts2));

                    val = (int)ts.TotalSeconds;

                    TimeSpan tsLeft = ts2 - ts;

                    // For example, with a 600-second limit, 600.4 s elapsed gives a tsLeft of -0.4
                    // s and ends the exam; 599.9 s does not.
                    if (tsLeft.TotalSeconds < 0)
                    {
                        txt = "studentExam FINISHED";
                        // record that the time ran out
                        exDetail.setTimeTaken(exDetail.TimeAllowed);

                        examTimer.Stop();
                        questTimer.Stop();

                        // Both timers are stopped first so no further ticks run. LockExam blocks
                        // this timer thread until the cover is shown, and then the final update is
                        // sent from this thread.
                        LockExam();

                        // send final update to server
                        sendUpdate(true, -1);
                    }
                }
            }

            updateExamProgressBar(txt, val);
        }

        /// <summary>
        /// called from different thread
        /// </summary>
        private delegate void delStringInt(string txt, int val);

        private void updateExamProgressBar(string text, int value)
        {
            // Invoke re-enters this method on the UI thread with the same arguments. There, a null
            // text or a value below 0 leaves that part of the bar unchanged.
            if (this.ExamProgressBar.InvokeRequired)
            {
                ExamProgressBar.Invoke(new delStringInt(updateExamProgressBar), new object[] { text, value });
            }
            else
            {
                if (text != null)
                    ExamProgressBar.Text = text;
                if (value > -1)
                    ExamProgressBar.Value = value;

                ExamProgressBar.Invalidate();
            }
        }

        /// <summary>
        /// raised when a second elapses for the current question
        /// </summary>
        private void questTimer_Tick(object sender, System.EventArgs e)
        {
            updateQuestProgress();
        }

        /// <summary>
        /// if a limit is set, then iterate the progress bar
        /// </summary>
        private void updateQuestProgress()
        {
            // The timer runs on its own thread, so a tick can still arrive after the control is
            // disposed; it then does nothing.
            if (this.IsDisposed)
            {
                return;
            }

            string txt = null;
            int val = -1;

            // Measured from the StartTime that setQuestion set back, so the result includes
            // earlier visits to this question.
            TimeSpan ts = DateTime.Now - this.StartTime;


            // With no limit, the bar text shows only the elapsed time and no value, and the time
            // is still recorded on the question.
            if (questionDisplay1.QuestionToDisplay.answerDetail.TimeAllowed == -1)
            {
                txt = DrawingUtils.GetFormattedTimeSpanString(ts);

                // record updated question time
                this.questionDisplay1.QuestionToDisplay.setTimeTaken((int)ts.TotalSeconds);
            }
            else if (this.questionDisplay1.QuestionToDisplay.answerDetail.TimeAllowed > 0)
            {
                TimeSpan ts2 = new TimeSpan(0, 0, questionDisplay1.QuestionToDisplay.answerDetail.TimeAllowed);

                txt = string.Format("{0} of {1}",
                    DrawingUtils.GetFormattedTimeSpanString(ts),
                    DrawingUtils.GetFormattedTimeSpanString(ts2));

                val = (int)ts.TotalSeconds;

                // record updated question time
                this.questionDisplay1.QuestionToDisplay.setTimeTaken((int)ts.TotalSeconds);

                // For example, with a 60-second limit, 61.2 s elapsed gives -1.2 s. The time is
                // capped at 60, the timer stops and the question is locked.
                TimeSpan tsLeft = ts2 - ts;

                if (tsLeft.TotalSeconds < 0)
                {
                    txt = "Question FINISHED";
                    this.questionDisplay1.QuestionToDisplay.setTimeTaken(questionDisplay1.QuestionToDisplay.answerDetail.TimeAllowed);

                    questTimer.Stop();

                    // The question stays on screen but locked. The update below names the same
                    // index as both current and next, since the student has not moved on.
                    questionDisplay1.LockQuestion();

                    // send update to server of locked question
                    sendUpdate(false, iQuestionNumber);
                }
            }

            updateQuestProgressBar(txt, val);
        }

        /// <summary>
        /// called from different thread - used to invoke itself on the correct thread
        /// </summary>
        public void updateQuestProgressBar(string text, int value)
        {
            // Marshals to the UI thread unless the bar has been disposed. Otherwise the else
            // branch applies the text and value, where a null text or a negative value leaves that
            // part unchanged.
            if (QuestProgressBar.InvokeRequired && !QuestProgressBar.IsDisposed)
            {
                QuestProgressBar.Invoke(new delStringInt(updateQuestProgressBar), new object[] { text, value });
            }
            else
            {
                if (text != null)
                    QuestProgressBar.Text = text;
                if (value > -1)
                    QuestProgressBar.Value = value;

                QuestProgressBar.Invalidate();
            }
        }

        public examdata.client.examProperties.ExamDetail CurrentExam
        {
            get { return exDetail; }
            set
            {
                // Assigning an exam returns the control to its pre-start look, with only the start
                // button showing until start() runs.
                exDetail = value;

                showBottomPanel(false);
                qNumberDisplay1.Visible = false;
                questionDisplay1.Visible = false;

                btnStart.Visible = true;
            }
        }

        // Explicit Implementations 
        void examlib.UserControls.IExamDesign.Next()
        {
            next();
        }

        // Explicit Implementations 
        void examlib.UserControls.IExamDesign.Previous()
        {
            prev();
        }

        // Explicit Implementations 
        void examlib.UserControls.IExamDesign.SetQuestion(int i)
        {
            this.setQuestion(i);
        }

        // Explicit Implementations 
        void examlib.UserControls.IExamDesign.AppendQuestion(examdata.client.examProperties.Question q)
        {
            // Appends by inserting at a position equal to the current question count.
            exDetail.AddQuestion(q, exDetail.GetNumberOfQuestions());
        }

        // Explicit Implementations 
        void examlib.UserControls.IExamDesign.DeleteQuestion(int iPos)
        {
            exDetail.RemoveQuestionAtPos(iPos);
        }

        // Explicit Implementations 
        examdata.client.examProperties.Question examlib.UserControls.IExamDesign.getCurQuestion()
        {
            return this.questionDisplay1.QuestionToDisplay;
        }

        /// <summary>
        /// stop the timers and prepare to exit the control (and possibly thereafter the parent app)
        /// </summary>
        public void close()
        {
            // Each running timer gets one last update, so the stored times are current, and is
            // then stopped; after that the question display is shut down. When called from
            // finish(), both timers are already stopped, so only the shutdown runs.
            if (examTimer != null)
            {
                if (examTimer.Enabled)
                {
                    // force an update on the timer
                    updateExamProgress();
                    examTimer.Stop();
                }
            }

            if (questTimer != null)
            {
                if (questTimer.Enabled)
                {
                    // force an update on the timer
                    updateQuestProgress();
                    questTimer.Stop();
                }
            }

            questionDisplay1.ControlShutDown();
        }

        #endregion Methods

        private void qNumberDisplay1_SelectionChanged(object sender, EventArgs e)
        {
            // Ignored while setQuestion itself moves the strip. Otherwise the chosen number goes
            // straight to setQuestion, without the confirmation that the Next button asks for.
            if (!QSlideSetting)
                setQuestion(qNumberDisplay1.SelectedQuestion);
        }

        private void ProgressVisibleChanged(object sender, EventArgs e)
        {
            ExamControl_Resize(sender, e);
        }

        /// <summary>
        /// scale the start exam button
        /// </summary>
        private void ExamControl_Resize(object sender, EventArgs e)
        {
            int radius = 0;
            if (this.Width > this.Height)
            {
                radius = this.Height;
            }
            else
            {
                radius = this.Width;
            }

            radius = (int)(radius * 0.5);

            // Centres the start button in the control using the current sizes.
            btnStart.Location = new Point((this.Width / 2) - (btnStart.Width / 2), (this.Height / 2) - (btnStart.Height / 2));
            btnStart.Invalidate();

            questionDisplay1.Width = this.Width;
            
            
            //make the progress bars 40% the width of the screen.
            float actWidth=questionDisplay1.Width*0.4f;
            
            // The 40% share is split 55/45 between the exam and question bars. For example, a
            // 1000-pixel-wide display gives 400, so 220 for the exam bar and 180 for the question
            // bar.
            float examWidth=actWidth*0.55f;
            float questWidth=actWidth-examWidth;

            // The question bar starts 8 pixels in when the exam bar is hidden. Otherwise nextLeft
            // becomes 8 plus the exam bar's right edge, for example 8 + 228 = 236 for a 220-wide
            // bar at x = 8.
            int nextLeft=8;
            if (ExamProgressBar.Visible)
            {
                //if the progress bar is ridiculously small, made it the min size, otherwise use 40%
                if (examWidth<ExamProgressBar.MinimumSize.Width)
                {
                    // Below the minimum width, 180 in the designer, the bar takes its full minimum
                    // size, which also resets its height. Widths above the 366 maximum are held
                    // back by the control's MaximumSize.
                    ExamProgressBar.Size=ExamProgressBar.MinimumSize;
                }
                else
                {
                    ExamProgressBar.Size = new Size((int)examWidth, ExamProgressBar.Height);
                }
                this.lblExamTimer.Size=new Size(ExamProgressBar.Width, lblExamTimer.Height);
                ExamProgressBar.Location=new Point(8, ExamProgressBar.Top);
                // Each label keeps its bar's width and sits directly above it, so the two move
                // together.
                lblExamTimer.Location=new Point(8, ExamProgressBar.Top-lblExamTimer.Height);
                nextLeft+=ExamProgressBar.Right;
            }


            //if the progress bar is ridiculously small, made it the min size, otherwise use 40%
            if (questWidth<QuestProgressBar.MinimumSize.Width)
            {
                // Same minimum-size rule as for the exam bar, applied whether or not the question
                // bar is visible.
                QuestProgressBar.Size=QuestProgressBar.MinimumSize;
            }
            else
            {
                QuestProgressBar.Size = new Size((int)questWidth, QuestProgressBar.Height);
            }
            this.lblQuestTimer.Size=new Size(QuestProgressBar.Width, lblQuestTimer.Height);
            QuestProgressBar.Location=new Point(nextLeft,QuestProgressBar.Top);
            lblQuestTimer.Location=new Point(nextLeft,QuestProgressBar.Top-lblQuestTimer.Height);
        }


        /// <summary>
        /// Used to stop the exam from another app domain
        /// </summary>
        internal void stopExam()
        {
            // Runs the same shutdown as the Finish button, but without asking for confirmation.
            finish();
        }

        private void btnStart_MouseEnter(object sender, EventArgs e)
        {
            btnStart.Image = ClientExam.Properties.Resources.StartExam300x300active;
        }

        private void btnStart_MouseLeave(object sender, EventArgs e)
        {
            btnStart.Image = ClientExam.Properties.Resources.StartExam300x300normal;
        }

        private void btnPrev_MouseLeave(object sender, EventArgs e)
        {

        }

        private void btnPrev_MouseEnter(object sender, EventArgs e)
        {
            btnPrev.Image = ClientExam.Properties.Resources.Previous40x40;
        }

        private void btnNext_MouseLeave(object sender, EventArgs e)
        {

        }

        private void btnNext_MouseEnter(object sender, EventArgs e)
        {
            btnNext.Image = ClientExam.Properties.Resources.Next40x40;
        }

        private void btnFinish_MouseLeave(object sender, EventArgs e)
        {
            btnFinish.Image = ClientExam.Properties.Resources.Finish40x40;
        }

        private void btnFinish_MouseEnter(object sender, EventArgs e)
        {

        }


        #region Windows Form Designer generated code

        // Fields (1) 
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        // Methods (2) 
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.BottomPanel = new DevComponents.DotNetBar.PanelEx();
            this.lblQuestTimer = new DevComponents.DotNetBar.LabelX();
            this.lblExamTimer = new DevComponents.DotNetBar.LabelX();
            this.QuestProgressBar = new examlib.UserControls.Progress();
            this.ExamProgressBar = new examlib.UserControls.Progress();
            this.MiddlePanel = new DevComponents.DotNetBar.PanelEx();
            this.ExamPanel = new DevComponents.DotNetBar.PanelEx();
            this.qNumberDisplay1 = new examlib.UserControls.QNumberDisplay();
            this.btnStart = new System.Windows.Forms.Button();
            this.btnFinish = new System.Windows.Forms.Button();
            this.btnNext = new System.Windows.Forms.Button();
            this.btnPrev = new System.Windows.Forms.Button();
            this.BlockPanel = new System.Windows.Forms.Button();
            this.BottomPanel.SuspendLayout();
            this.MiddlePanel.SuspendLayout();
            this.ExamPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // BottomPanel
            // 
            this.BottomPanel.CanvasColor = System.Drawing.SystemColors.Control;
            this.BottomPanel.Controls.Add(this.lblQuestTimer);
            this.BottomPanel.Controls.Add(this.lblExamTimer);
            this.BottomPanel.Controls.Add(this.QuestProgressBar);
            this.BottomPanel.Controls.Add(this.ExamProgressBar);
            this.BottomPanel.Controls.Add(this.btnFinish);
            this.BottomPanel.Controls.Add(this.btnNext);
            this.BottomPanel.Controls.Add(this.btnPrev);
            this.BottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.BottomPanel.Location = new System.Drawing.Point(0, 420);
            this.BottomPanel.Name = "BottomPanel";
            this.BottomPanel.Size = new System.Drawing.Size(595, 78);
            this.BottomPanel.TabIndex = 11;
            // 
            // lblQuestTimer
            // 
            this.lblQuestTimer.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblQuestTimer.Location = new System.Drawing.Point(198, 4);
            this.lblQuestTimer.Name = "lblQuestTimer";
            this.lblQuestTimer.Size = new System.Drawing.Size(180, 17);
            this.lblQuestTimer.TabIndex = 16;
            this.lblQuestTimer.Text = "Question Time Left";
            this.lblQuestTimer.TextAlignment = System.Drawing.StringAlignment.Center;
            // 
            // lblExamTimer
            // 
            this.lblExamTimer.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.lblExamTimer.Location = new System.Drawing.Point(12, 4);
            this.lblExamTimer.Name = "lblExamTimer";
            this.lblExamTimer.Size = new System.Drawing.Size(160, 17);
            this.lblExamTimer.TabIndex = 15;
            this.lblExamTimer.Text = "Exam Time Left";
            this.lblExamTimer.TextAlignment = System.Drawing.StringAlignment.Center;
            // 
            // QuestProgressBar
            // 
            this.QuestProgressBar.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.QuestProgressBar.bDisplayWarningColors = true;
            this.QuestProgressBar.ForeWarnColor = System.Drawing.Color.Red;
            this.QuestProgressBar.Location = new System.Drawing.Point(198, 24);
            this.QuestProgressBar.MaximumSize = new System.Drawing.Size(366, 24);
            this.QuestProgressBar.MaxValue = 100;
            this.QuestProgressBar.MinimumSize = new System.Drawing.Size(180, 24);
            this.QuestProgressBar.Name = "QuestProgressBar";
            this.QuestProgressBar.Size = new System.Drawing.Size(180, 24);
            this.QuestProgressBar.TabIndex = 14;
            this.QuestProgressBar.TextColor = System.Drawing.SystemColors.ControlText;
            this.QuestProgressBar.Value = 99;
            this.QuestProgressBar.Visible = false;
            // 
            // ExamProgressBar
            // 
            this.ExamProgressBar.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.ExamProgressBar.bDisplayWarningColors = false;
            this.ExamProgressBar.ForeWarnColor = System.Drawing.Color.Red;
            this.ExamProgressBar.Location = new System.Drawing.Point(12, 24);
            this.ExamProgressBar.MaximumSize = new System.Drawing.Size(366, 24);
            this.ExamProgressBar.MaxValue = 100;
            this.ExamProgressBar.MinimumSize = new System.Drawing.Size(180, 24);
            this.ExamProgressBar.Name = "ExamProgressBar";
            this.ExamProgressBar.Size = new System.Drawing.Size(180, 24);
            this.ExamProgressBar.TabIndex = 13;
            this.ExamProgressBar.TextColor = System.Drawing.SystemColors.ControlText;
            this.ExamProgressBar.Value = 0;
            // 
            // MiddlePanel
            // 
            this.MiddlePanel.CanvasColor = System.Drawing.SystemColors.Control;
            this.MiddlePanel.Controls.Add(this.btnStart);
            this.MiddlePanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.MiddlePanel.Location = new System.Drawing.Point(0, 48);
            this.MiddlePanel.Name = "MiddlePanel";
            this.MiddlePanel.Size = new System.Drawing.Size(595, 372);
            this.MiddlePanel.TabIndex = 17;
            // 
            // ExamPanel
            // 
            this.ExamPanel.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.ExamPanel.Controls.Add(this.MiddlePanel);
            this.ExamPanel.Controls.Add(this.qNumberDisplay1);
            this.ExamPanel.Controls.Add(this.BottomPanel);
            this.ExamPanel.Location = new System.Drawing.Point(0, 0);
            this.ExamPanel.Name = "ExamPanel";
            this.ExamPanel.Size = new System.Drawing.Size(595, 498);
            this.ExamPanel.TabIndex = 19;
            // 
            // qNumberDisplay1
            // 
            this.qNumberDisplay1.bAllowNumberSelection = true;
            this.qNumberDisplay1.Dock = System.Windows.Forms.DockStyle.Top;
            this.qNumberDisplay1.Location = new System.Drawing.Point(0, 0);
            this.qNumberDisplay1.MinimumSize = new System.Drawing.Size(100, 48);
            this.qNumberDisplay1.Name = "qNumberDisplay1";
            this.qNumberDisplay1.NumberOfQuestions = 0;
            this.qNumberDisplay1.SelectedQuestion = 0;
            this.qNumberDisplay1.Size = new System.Drawing.Size(595, 48);
            this.qNumberDisplay1.TabIndex = 15;
            this.qNumberDisplay1.SelectionChanged += new System.EventHandler(this.qNumberDisplay1_SelectionChanged);
            // 
            // btnStart
            // 
            this.btnStart.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnStart.BackColor = System.Drawing.Color.Transparent;
            this.btnStart.FlatAppearance.BorderSize = 0;
            this.btnStart.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnStart.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnStart.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnStart.Image = global::ClientExam.Properties.Resources.start_greyed_out_128px;
            this.btnStart.Location = new System.Drawing.Point(134, 35);
            this.btnStart.Name = "btnStart";
            this.btnStart.Size = new System.Drawing.Size(300, 300);
            this.btnStart.TabIndex = 14;
            this.btnStart.UseVisualStyleBackColor = false;
            this.btnStart.Visible = false;
            this.btnStart.MouseEnter += new System.EventHandler(this.btnStart_MouseEnter);
            this.btnStart.MouseLeave += new System.EventHandler(this.btnStart_MouseLeave);
            this.btnStart.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnStart_MouseUp);
            // 
            // btnFinish
            // 
            this.btnFinish.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnFinish.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnFinish.BackColor = System.Drawing.Color.Transparent;
            this.btnFinish.FlatAppearance.BorderSize = 0;
            this.btnFinish.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnFinish.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnFinish.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnFinish.Image = global::ClientExam.Properties.Resources.finish;
            this.btnFinish.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnFinish.Location = new System.Drawing.Point(528, 8);
            this.btnFinish.Name = "btnFinish";
            this.btnFinish.Size = new System.Drawing.Size(64, 64);
            this.btnFinish.TabIndex = 12;
            this.btnFinish.Text = "Finish";
            this.btnFinish.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnFinish.UseVisualStyleBackColor = false;
            this.btnFinish.MouseEnter += new System.EventHandler(this.btnFinish_MouseEnter);
            this.btnFinish.MouseLeave += new System.EventHandler(this.btnFinish_MouseLeave);
            this.btnFinish.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnFinish_MouseUp);
            // 
            // btnNext
            // 
            this.btnNext.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnNext.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnNext.BackColor = System.Drawing.Color.Transparent;
            this.btnNext.Enabled = false;
            this.btnNext.FlatAppearance.BorderSize = 0;
            this.btnNext.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnNext.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnNext.Image = global::ClientExam.Properties.Resources.next;
            this.btnNext.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnNext.Location = new System.Drawing.Point(458, 8);
            this.btnNext.Name = "btnNext";
            this.btnNext.Size = new System.Drawing.Size(64, 64);
            this.btnNext.TabIndex = 11;
            this.btnNext.Text = "Next";
            this.btnNext.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnNext.UseVisualStyleBackColor = false;
            this.btnNext.MouseEnter += new System.EventHandler(this.btnNext_MouseEnter);
            this.btnNext.MouseLeave += new System.EventHandler(this.btnNext_MouseLeave);
            this.btnNext.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnNext_MouseUp);
            // 
            // btnPrev
            // 
            this.btnPrev.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnPrev.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnPrev.BackColor = System.Drawing.Color.Transparent;
            this.btnPrev.Enabled = false;
            this.btnPrev.FlatAppearance.BorderSize = 0;
            this.btnPrev.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnPrev.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnPrev.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnPrev.Image = global::ClientExam.Properties.Resources.previous;
            this.btnPrev.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnPrev.Location = new System.Drawing.Point(388, 8);
            this.btnPrev.Name = "btnPrev";
            this.btnPrev.Size = new System.Drawing.Size(64, 64);
            this.btnPrev.TabIndex = 10;
            this.btnPrev.Text = "Previous";
            this.btnPrev.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnPrev.UseVisualStyleBackColor = false;
            this.btnPrev.MouseEnter += new System.EventHandler(this.btnPrev_MouseEnter);
            this.btnPrev.MouseLeave += new System.EventHandler(this.btnPrev_MouseLeave);
            this.btnPrev.MouseUp += new System.Windows.Forms.MouseEventHandler(this.btnPrev_MouseUp);
            // 
            // BlockPanel
            // 
            this.BlockPanel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.BlockPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.BlockPanel.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(163)))), ((int)(((byte)(170)))), ((int)(((byte)(174)))));
            this.BlockPanel.FlatAppearance.BorderSize = 0;
            this.BlockPanel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(163)))), ((int)(((byte)(170)))), ((int)(((byte)(174)))));
            this.BlockPanel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(163)))), ((int)(((byte)(170)))), ((int)(((byte)(174)))));
            this.BlockPanel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.BlockPanel.Font = new System.Drawing.Font("Microsoft Sans Serif", 24F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.BlockPanel.ForeColor = System.Drawing.SystemColors.ControlLightLight;
            this.BlockPanel.Image = global::ClientExam.Properties.Resources.TimedOut800x800;
            this.BlockPanel.Location = new System.Drawing.Point(0, 0);
            this.BlockPanel.Name = "BlockPanel";
            this.BlockPanel.Size = new System.Drawing.Size(595, 498);
            this.BlockPanel.TabIndex = 18;
            this.BlockPanel.Text = "Exam Timed Out";
            this.BlockPanel.UseVisualStyleBackColor = false;
            this.BlockPanel.Visible = false;
            // 
            // ExamControl
            // 
            this.AutoSize = true;
            this.Controls.Add(this.ExamPanel);
            this.Controls.Add(this.BlockPanel);
            this.MinimumSize = new System.Drawing.Size(595, 498);
            this.Name = "ExamControl";
            this.Size = new System.Drawing.Size(595, 498);
            this.Resize += new System.EventHandler(this.ExamControl_Resize);
            this.BottomPanel.ResumeLayout(false);
            this.MiddlePanel.ResumeLayout(false);
            this.ExamPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Created in the constructor rather than in InitializeComponent, and added to MiddlePanel
        /// there.
        /// </summary>
        private ClientExam.QuestionAndAnswerControl questionDisplay1;
        private DevComponents.DotNetBar.PanelEx BottomPanel;
        private examlib.UserControls.Progress ExamProgressBar;
        private System.Windows.Forms.Button btnFinish;
        private System.Windows.Forms.Button btnNext;
        private System.Windows.Forms.Button btnPrev;
        private System.Windows.Forms.Button btnStart;
        /// <summary>
        /// Row of question numbers along the top; picking one leads to setQuestion through
        /// SelectionChanged.
        /// </summary>
        private examlib.UserControls.QNumberDisplay qNumberDisplay1;
        private DevComponents.DotNetBar.PanelEx MiddlePanel;
        /// <summary>
        /// Although a Button, it serves as the full-size cover that LockExam shows when the exam
        /// time runs out.
        /// </summary>
        private System.Windows.Forms.Button BlockPanel;
        private DevComponents.DotNetBar.PanelEx ExamPanel;
        private examlib.UserControls.Progress QuestProgressBar;
        private DevComponents.DotNetBar.LabelX lblQuestTimer;
        private DevComponents.DotNetBar.LabelX lblExamTimer;

        #endregion

    }

}
