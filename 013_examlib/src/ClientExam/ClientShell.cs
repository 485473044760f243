/*
 * Bridges the exam windows and a message channel to the server. Outgoing commands are '@'-joined
 * strings raised through the MessageToSend event. Replies arrive through CommandResponse, which
 * queues the stored callback onto the UI control's thread. SendCommand runs one request/reply
 * exchange at a time under a lock, blocking a worker thread on a ManualResetEvent until
 * CommandToServerResult matches the reply to the pending command or three attempts are used.
 * Commands pushed to the client enter through CommandToClient; SendExam rebuilds a store, pulls
 * the exam data file and opens the exam on the UI thread. One static instance serves the
 * translation and impersonation helpers, and the iPad path converts a deployed exam to an older
 * XML layout and turns learner responses into status-update fields.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;

using ExamData;
using examlib;
using clientstores;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using RenreZo;
using utils;

namespace ClientExam
{
    /// <summary>
    /// The constructor is private; getClientShell creates the single instance kept in
    /// staticClientShell, and Dispose clears it so the next getClientShell builds a new one.
    /// </summary>
    public class ClientShell : AbstractShell
    {
        /// <summary>
        /// Carries a fully joined command string and the console it is addressed to;
        /// CommandToServer passes ConsoleID only for SendToStatusClient and "-1" for every other
        /// command.
        /// </summary>
        public class ClientMessageEventArgs : EventArgs
        {
            private String _szMessage = null;
            private string _consoleID = "-1";
            public ClientMessageEventArgs(ref string Message, string ConsoleID)
            {
                _szMessage = Message;
                _consoleID = ConsoleID;
            }
            public string Message
            {
                get { return _szMessage; }
            }
            public string ConsoleID
            {
                get { return _consoleID; }
            }
        }

        #region learner client variables
        /// <summary>
        /// Maximum number of sends SendCommand makes when the handler returns "FALSE" or a reply
        /// answers a different command.
        /// </summary>
        private const int NumberOfRetries = 3;

        /// <summary>
        /// Exam-taker window; UIStartExamTaker disposes any previous one before creating the next,
        /// and Visible, Hide, Show and Impersonate act on it.
        /// </summary>
        private WindowExamTaker takerClient = null;
        /// <summary>
        /// While this is non-null, InitLoadData does not start an exam taker.
        /// </summary>
        private ExamWizardWindow teacherClient = null;

        //Delegate function for sending commands and receiving results back from server to update UI.
        Delegate callback = null;
        /// <summary>
        /// Zero-based index into the iPad exam of the question the next IPadResponse records;
        /// GetIPADxmlFromID resets it to 0 and each IPadResponse moves it to the learner's current
        /// question.
        /// </summary>
        int prevQID = -1;

        #region ForSendCommandOnly
        /// <summary>
        /// Held for a whole SendCommand exchange so only one request/reply is outstanding; the
        /// fields below hold that exchange's state and are written by CommandToServerResult on the
        /// UI thread.
        /// </summary>
        private object oLockSendCommand = new object();

        /// <summary>
        /// Value segment of a matching reply; SendCommand returns it and resets it to null.
        /// </summary>
        string CommandReturn = null;
        /// <summary>
        /// Set by CommandToServerResult, or at once for commands that get no reply, to end
        /// SendCommand's attempt loop.
        /// </summary>
        bool Success = false;
        /// <summary>
        /// Name of the command being awaited, null when no exchange is in progress; a reply whose
        /// first segment differs counts as a failed attempt.
        /// </summary>
        string lastCommandSent = null;
        /// <summary>
        /// Manual-reset, so a Set that lands before WaitOne is not lost; SendCommand resets it
        /// before every attempt.
        /// </summary>
        ManualResetEvent mre = new ManualResetEvent(false);
        #endregion

        /// <summary>
        /// UI control used to marshal replies and window creation to its thread; CommandToServer
        /// refuses to send while it is null.
        /// </summary>
        System.Windows.Forms.Control _parent = null;
        #endregion

        /// <summary>
        /// Designer window captured by StartDesigner and consumed once by ShowDesigner.
        /// </summary>
        ExamWizardWindow des = null;

        #region ClientExam Specific Variables
        public string szClientName = string.Empty;
        public string strUserName = string.Empty;
        public string strComputerName = string.Empty;
        /// <summary>
        /// uint.MaxValue means no exam was requested; StartExamTaker sets it from the SendExam
        /// arguments, and InitLoadData starts an exam only when it is set and found in the store.
        /// </summary>
        private UInt32 examIDToStart = uint.MaxValue;
        #endregion

        #region MassStore Send Commands
        /// <summary>
        /// Store rebuilt from the XML sent with SendExam; InitLoadData fills its binary data from
        /// the pulled exam.dat.
        /// </summary>
        ClientExamMassStore examTakerStore = null;
        #endregion

        //Staitic Shell for static functions to be called
        static ClientShell staticClientShell = null;

		/// <summary>
		/// Checked at the start of SendCommand so no new exchange begins after Dispose.
		/// </summary>
		private bool disposed = false;

        /// <summary>
        /// Sent as the target console only for SendToStatusClient commands.
        /// </summary>
        public string ConsoleID = string.Empty;

        /// <summary>
        /// Function that processes command received by server
        /// </summary>
        /// <param name="szCommand"></param>
        public void CommandResponse(ref string szResponse)
        {
            // A reply is dropped when no callback is stored or there is no UI parent. The delegate
            // is whichever one the latest CommandToServer stored; SendCommand always stores
            // CommandToServerResult.
            if (callback != null && _parent != null)
            {
                Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "taltetra messageToSend responce={0} callback={1}\n\tinvoke listlen={2} list={3}", 
                    szResponse.Length > 20 ? szResponse.Substring(0, 20) : szResponse, 
                    callback.Method + " " + callback.Target,
                    callback.GetInvocationList().Length, callback.GetInvocationList());
                // BeginInvoke queues the callback on _parent's thread and returns at once; because
                // replies are processed on that thread, SendCommand's waiting thread cannot be
                // that thread.
                _parent.BeginInvoke(callback, new object[] { szResponse });
            }
           
        }

        FeedbackCtrl _feedbackctl = null;
        /// <summary>
        /// Setting this to null also drops ipadStore, which makes IPadResponse return at once;
        /// while it is set, UIStartExamTaker hands deployed exams to it instead of opening a taker
        /// window.
        /// </summary>
        public FeedbackCtrl feedbackctl { 
            get
            {
                return _feedbackctl;
            }
            set
            {
                _feedbackctl = value;
                if (_feedbackctl == null)
                {
                    ipadStore = null;
                }
            }
        }

        /// <summary>
        /// Store built by GetIPADxmlFromID for the exam answered on the iPad path; _examID and
        /// ipadStartTime belong to the same exam and are written together there.
        /// </summary>
        ClientExamMassStore ipadStore = null;
        UInt32 _examID = 0;
        DateTime ipadStartTime;
        /// <summary>
        /// Records the answer for the question at prevQID. It reloads the learner's exam from
        /// szResponse, clones the matching stored question, copies the written text or selected
        /// choices into the clone, and passes a status-field array straight to feedbackctl in
        /// UpdateClientState's layout. It returns early when ipadStore is null.
        /// </summary>
        public void IPadResponse(ref string szResponse, string examineeStr)
        {
            if (ipadStore == null)
            {
                return;
            }
            // Parsed from the serialized learner exam; its Questions are indexed from zero, while
            // QuestionNumber starts at 1.
            ExamDll.Exam curLearnerExam = new ExamDll.Exam();
            curLearnerExam.LoadSerialize(szResponse);

            // The stored question is copied through an XML round-trip into a fresh Question, so
            // the answers written below go into the copy and the question held in ipadStore stays
            // as loaded.
            Question studentQ = new Question(0, null);
            Question theQuestion = ipadStore.getExam(_examID).GetQuestionByIndexInThisExam(prevQID);
            string questionStr = SerializeHelper.generateXMLStr(theQuestion);
            SerializeHelper.populateFromXML(questionStr, studentQ);
            theQuestion = null;// The client version is one smaller so need to preserve information
            ExamDll.Question ipadQuestion = curLearnerExam.Questions[prevQID]; // question is zero indexed
            ExamDll.EQuestionType t = ipadQuestion.QuestionType;
            // Written answers are taken only when both sides agree the question is an essay; "\n"
            // from the learner becomes Environment.NewLine, so "a\nb" becomes "a\r\nb" on Windows.
            if (t == ExamDll.EQuestionType.TYPE_WRITTEN && studentQ.answerDetail is Essay)
            {
                ((Essay)studentQ.answerDetail).UserText = ipadQuestion.TheWrittenAnswer.Replace("\n", Environment.NewLine);
            }
            else if (studentQ.answerDetail is MultiChoice)
            {
                // Choices are matched by text, not position: each selected learner answer marks
                // the first choice in mc with equal Text, so two choices with identical text both
                // map to the first. A selected answer with no matching text is ignored.
                if (t == ExamDll.EQuestionType.TYPE_MULTIPLECHOICE_1 || t == ExamDll.EQuestionType.TYPE_MULTIPLECHOICE_MANY)
                {
                    MultiChoice mc = (MultiChoice)studentQ.answerDetail;
                    foreach (ExamDll.Answer a in ipadQuestion.PossibleAnswers.Values)
                    {
                        {
                            if( a.Selected)
                            {
                                for(int i=0;i<mc.AnswerCount;i++)
                                {
                                    if (a.TheAnswer.Equals(mc.getAnswer(i).Text))
                                    {
                                        mc.addUserAnswer(i);
                                        // only happens once
                                        break;
                                    }
                                }
                            }
                        }
                    }

                }
            }

            // Serializes only the learner's side of the answer for the status message.
            string ansStudentXML = AnswerUtils.generateXMLStrForStudent(studentQ);

            // Both values are measured from ipadStartTime, set when the exam XML was fetched;
            // elapsed time is truncated to whole seconds, so 90.7 s becomes 90.
            ulong startTime = AnswerUtils.ConvertDatetimeToMillisSince1970(ipadStartTime);
            TimeSpan diffTime = DateTime.Now - ipadStartTime;
            // Field order matches UpdateClientState: index 0 null, then examinee, exam ID, start
            // time, seconds taken and finished flag. An empty random order follows, then the
            // answered and current question numbers made zero-based by subtracting 1, question
            // time 0 and the answer XML. The last three fields are null.
            string[] args = new string[] {
                null, // randomly generated key should be generated
                string.Format("{0}", examineeStr),
                string.Format("{0}", _examID),
                string.Format("{0}",startTime ),
                string.Format("{0}",(int)diffTime.TotalSeconds),
                string.Format("{0}", curLearnerExam.ExamComplete),
                SerializeHelper.getDelimitedStringFromIntList(null),
                string.Format("{0}",ipadQuestion.QuestionNumber -1 ),
                string.Format("{0}",curLearnerExam.GetCurrentQuestion().QuestionNumber -1 ),
                string.Format("{0}",0), // set later on in server store
                ansStudentXML, // set later on in server store
                null,
                null,
                null,
                };
            feedbackctl.UpdateMessage(args);
            // The next response is recorded against the question the learner is on now.
            prevQID = curLearnerExam.CurrentQuestionArrayNumber;
        }

        /// <summary>
        /// Function that sends command to Server
        /// </summary>
        /// <param name="szCommand"></param>
        public string CommandToServer(string command, Delegate Callback, params string[] args)
        {
            // Refuses to run without a UI parent or on the thread named "GUI", a name given by
            // ShowDesigner and UIStartExamTaker. SendCommand blocks its caller until a reply that
            // CommandResponse queues onto _parent's thread, so waiting here would block the very
            // thread that must process the reply.
            if (_parent == null ||
                Thread.CurrentThread.Name != null && Thread.CurrentThread.Name == "GUI")
            {
                Exception e = new Exception("You're on the GUI Thread!!! This is bad!!! Exception");
                Log.LogMessage("exam.client.shell", LogLevel.loglevel_1_errors, "You're on the GUI Thread!!! This is bad!!! \n{0}", e.ToString());
                throw e;
            }
            Log.LogMessage("exam.client.shell", LogLevel.loglevel_3_functionparameters, command);
            string argStr = string.Empty;
            string szCommand = string.Empty;
            if (args != null)
            {
                // Command and arguments are joined with '@', so "GetExam" with {"7"} becomes
                // "GetExam@7", and a null argument becomes an empty field. A call with no
                // arguments passes an empty array, giving "GetMassStore@" with a trailing
                // separator; only an explicit null array sends the bare command.
                argStr = string.Join(string.Format("{0}", '@'), args);
                szCommand = string.Join(string.Format("{0}", '@'), new string[] { command, argStr });
            }
            else
            {
                szCommand = command;
            }
            // Logged text is capped at 50 characters, since arguments can carry whole serialized
            // objects.
            if (szCommand.Length > 50)
            {
                Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "MessageToSend to taltetra is " + szCommand.Substring(0, 50));
            }
            else
            {
                Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "MessageToSend to taltetra is " + szCommand);
            }
            // Stored for CommandResponse; the next CommandToServer replaces it.
            callback = Callback;
            
            // The handler's string goes back to the caller, and SendCommand treats "FALSE" as the
            // server not being reached. With several handlers attached, C# returns the last one's
            // result; with none, null is returned.
            if (MessageToSend != null)
            {
                if (command == "SendToStatusClient")
                {
                    return MessageToSend(this, new ClientMessageEventArgs(ref szCommand, ConsoleID));
                }

                return MessageToSend(this, new ClientMessageEventArgs(ref szCommand, "-1"));
            }
            return null;
        }

        /// <summary>
        /// Call whenyou don't care about the sucess of a command
        /// 
        /// e.g. ImpFT.FTServerCopy
        /// </summary>
        public void instantCommandToServer(string command, params string[] args )
        {
            //if server is listening, it should be responding to your command ASAP.
            Log.LogMessage("exam.client.shell", LogLevel.loglevel_3_functionparameters, "instant - " + command);
            // Uses the same '@' framing as CommandToServer, but it neither replaces the stored
            // callback nor checks the calling thread, and it ignores the handler's return value,
            // so no reply is awaited.
            string argStr = string.Empty;
            string szCommand  = string.Empty;
            if(args != null){
                argStr = string.Join(string.Format("{0}", '@'), args);
                szCommand = string.Join(string.Format("{0}", '@'),new string[]{command,argStr});
            }else{
                szCommand = command;
            }
            if(szCommand.Length > 50){
                Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "MessageToSendINSTANT to taltetra is " + szCommand.Substring(0, 50));
            }else{
                Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "MessageToSendINSTANT to taltetra is " + szCommand);
            }
            if(MessageToSend != null){
                if (command == "SendToStatusClient")
                {
                    MessageToSend(this, new ClientMessageEventArgs(ref szCommand, ConsoleID));
                    return;
                }

                MessageToSend(this, new ClientMessageEventArgs(ref szCommand, "-1"));
            }
        }

        /// <summary>
        /// Function that processes results of the command sent and launches relevant window
        /// </summary>
        /// <param name="szResult"></param>
        void CommandToServerResult(string szResult)
        {
            if (szResult.Length > 50)
            {
                Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "CommandResult is " + szResult.Substring(0, 50));
            }
            else
            {
                Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "CommandResult is " + szResult);
            }
            string[] szArr = szResult.Split('\u0001');
            if (szArr != null && szArr.Length > 0)
            {
                // A status message is handled whatever command is pending: the fields after the
                // first '@' go to feedbackctl, so "SendToStatusClient@a@b" gives {"a","b"}. It
                // also releases any waiting SendCommand as successful.
                if (szArr[0].StartsWith("SendToStatusClient"))
                {
                    string[] parts = szArr[0].Split('@');
                    string[] newParts = new string[parts.Length - 1];
                    for (int i = 1; i < parts.Length; i++)
                    {
                        newParts[i - 1] = parts[i];
                    }
                    if (feedbackctl != null)
                    {
                        feedbackctl.UpdateMessage(newParts);
                    }
                    Success = true;
                    mre.Set();
                }
                else
                {
                    Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "return command={0} last command={1}",
                        szArr[0], lastCommandSent);
                    // A reply for another command counts as a failed attempt; setting the event
                    // still wakes SendCommand so its loop can send again.
                    if (szArr[0] == lastCommandSent)
                    {
                        if (szArr.Length > 1)
                        {
                            CommandReturn = szArr[1];
                        }
                        Success = true;
                        mre.Set();
                    }
                    else
                    {
                        Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "poss ERROR set mre so command is retried");
                        Success = false;
                        mre.Set();
                    }
                }
            }
        }
		
        /// <summary>
        /// Common Function For SendCommand To Server..
        ///  (Assuming your command is not one of 
        ///   the commands which spawns a new window
        ///  upon receiving a result from server)
        ///  e.g  AddQuestion, RemoveQuestion, etc.
        /// </summary>
        /// <param name="szCommand"></param>
        /// <returns></returns>
        private string SendCommand(string szCommand, params string[] args)
        {
            // The whole exchange runs under the lock, so callers on other threads wait here until
            // it ends. It returns null when disposed, when every attempt fails, or when the reply
            // carried no value, and an empty string when nothing handles MessageToSend.
            lock (oLockSendCommand)
            {
                if(disposed){
                    return null;
                }
                // The lock is re-entrant for the thread that owns it, so a non-null value here
                // means this thread already has a SendCommand in progress; the nested call is
                // rejected instead of overwriting the pending exchange.
                if (lastCommandSent != null)
                {
                    Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "This needs to be used in a serial fashion or it will go boom!... a bit like this but not so pretty! stack={0}",Environment.StackTrace);
                    throw new Exception("This needs to be used in a serial fashion or it will go boom!... a bit like this but not so pretty!");
                }
                if (MessageToSend == null)
                {
                    return string.Empty;
                }

                mre.Reset();
                Success = false;
                lastCommandSent = szCommand;
                try
                {
                    
                    // Each attempt resets the event first so an earlier Set cannot end this wait.
                    // Attempts stop once Success is true or NumberOfRetries is reached; a "FALSE"
                    // return skips the wait but still uses an attempt, so three in a row end in
                    // failure.
                    for (int i = 0; i < NumberOfRetries && Success == false; i++)
                    {
                        mre.Reset();
                        string wait = CommandToServer(szCommand, new ServerCommandResponseDelegate(CommandToServerResult), args);
                        if (wait == "FALSE")
                        {
                            // the taltetra server is not available
                            Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "server not available");
                            continue;
                        }
                        // These commands get no reply, so a completed send counts as success; the
                        // names must match exactly, including "updateQuesion" as sent by
                        // updateQuestion. Every other command waits without a timeout until
                        // CommandToServerResult or Dispose sets the event.
                        switch (szCommand)
                        {
                            case "DeployExam":
                            case "updateQuesion":
                            case "updateGrade":
                            case "updateFile":
                            case "updateExam":
                            case "SendToStatusClient":
                                Success = true;
                                break;
                            default:
                                Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "Sent - waiting for responce from={0}", lastCommandSent);
                                mre.WaitOne();
                                Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "Sent Wait finished lastcommand={0}", lastCommandSent);
                                break;
                        }
                    }
                    Log.LogMessage("exam.client.shell", LogLevel.loglevel_4_functionenterexit, "responce received from={0}", lastCommandSent);
                }
                catch (Exception e)
                {
                    // lastCommandSent is cleared before rethrowing so the next SendCommand is not
                    // rejected.
                    Log.LogMessage("exam.client.clientshell", LogLevel.loglevel_4_functionenterexit, "exception in clientshell.sendCommand error={0}", e);
                    lastCommandSent = null;
                    throw e;
                }

                if (Success == false)
                {
                    Log.LogMessage("exam.client.clientshell", LogLevel.loglevel_4_functionenterexit, "exception in clientshell.sendCommand \"could not send command to server\"");
                    lastCommandSent = null;
                    return null;
                }

                lastCommandSent = null;
                // The value is handed out once and then cleared, so a later exchange without a
                // value does not return it.
                if (CommandReturn != null)
                {
                    string sz = CommandReturn;
                    CommandReturn = null;
                    return sz;
                }

                return null;
            }
        }

        /// <summary>
        /// Function that processes commands received by the client exam taker browser
        /// </summary>
        /// <param name="szCommand"></param>
        public void CommandToClient(string szCommand)
        {
            List<string> szArr = new List<string>(szCommand.Split('@'));
            if(szArr.Count > 0){
                string cmd = szArr[0].Split('\u0001')[1];
                string[] args = null;
                if(szArr.Count > 1){
                    args = szArr.GetRange(1,szArr.Count - 1).ToArray();
                    InternalCommandToClient(cmd,args);
                }else{
                    InternalCommandToClient(cmd);
                }
            }
        }

        /// <summary>
        /// SendExam moves to a pool thread so the file pull in StartExamTaker does not run on the
        /// calling thread. StopExam does nothing when no taker window exists, and an unknown
        /// command does nothing.
        /// </summary>
        void InternalCommandToClient(string Command, params string[] args)
        {
            switch (Command)
            {
                case "SendExam":
                    ThreadPool.QueueUserWorkItem(new WaitCallback(StartExamTaker), args);
                    break;
                case "SendToStatusClient":
                    if(feedbackctl != null){
                        feedbackctl.UpdateMessage(args);
                    }
                    break;
                case "StopExam":
                    if (takerClient != null)
                        takerClient.stopExam();
                    break;
            }
        }

        /// <summary>
        /// Keeps parent only when it is an ExamWizardWindow; otherwise the store is still fetched,
        /// but ShowDesigner has no window to start.
        /// </summary>
        public void StartDesigner(Control parent)
        {
            if (parent is ExamWizardWindow)
            {
                des = parent as ExamWizardWindow;
            }
            // do time consuming stuff on another thread
            ThreadPool.QueueUserWorkItem(new WaitCallback(GetDesignerMassStore), new object());
        }

        /// <summary>
        /// Runs on a pool thread, then marshals the fetched store to _parent's thread; the dummy
        /// argument is unused.
        /// </summary>
        private void GetDesignerMassStore(object dummy)
        {
            Log.LogMessage("Exam.client.Designer", LogLevel.loglevel_4_functionenterexit, "getting mass store from server");
            ClientExamMassStore MassStore = ClientExamMassStore.getClientExamMassStore(this, true);
            Log.LogMessage("Exam.client.Designer", LogLevel.loglevel_4_functionenterexit, "starting designer");
            _parent.BeginInvoke(new Action<ClientExamMassStore>(ShowDesigner), new object[] { MassStore });

        }
        private void ShowDesigner(ClientExamMassStore MassStore)
        {
            // Naming the UI thread "GUI" is what lets CommandToServer recognise and reject calls
            // made from it.
            if (System.Threading.Thread.CurrentThread.Name != "GUI")
            {
                System.Threading.Thread.CurrentThread.Name = "GUI";
            }

            if (des != null)
            {
                des.StartEditor(MassStore);
            }

            // Cleared so a later ShowDesigner without a new StartDesigner starts nothing.
            des = null;
        }

        /// <summary>
        ///  to get string in different language from server - not null
        /// </summary>
        /// <param name="strToTranslate"></param>
        /// <returns></returns>
        public static String getLanguagePhrase(String strToTranslate)
        {
            // Before any shell exists the static resource table answers; afterwards GetPhrase uses
            // the LanguagePhrase handler or returns the input unchanged.
            if (staticClientShell == null)
                return clsLanguageResources.GetPhraseStat(strToTranslate);
            return staticClientShell.GetPhrase(strToTranslate);
        }

        /// <summary>
        /// to get current ClientShell object for using other resources
        /// </summary>
        /// <returns>current ClientShell object</returns>
        public static ClientShell getCurClientShell()
        {
            return staticClientShell;
        }


        public delegate string delLanguageString(string str);

        /// <summary>
        /// The arguments are used only on the first call; later calls return the existing instance,
        /// whatever they pass, until Dispose clears it.
        /// </summary>
        public static ClientShell getClientShell(string ClientName, Control UIParent, string _szUserName, string _strComputerName)
        {
            
            if (staticClientShell == null)
            {
                staticClientShell = new ClientShell(ClientName, UIParent, _szUserName, _strComputerName);
            }
            return staticClientShell;
        }

        /// <summary>
        /// Creates the send and receive folders used for file transfer, so later writes there find
        /// their directories.
        /// </summary>
        private ClientShell(string ClientName, Control UIParent, string _szUserName, string _strComputerName)
        {
            // create local directories if needed
            if (!Directory.Exists(StaticValues.FileSendPath))
            {
                Directory.CreateDirectory(StaticValues.FileSendPath);
            }
            if (!Directory.Exists(StaticValues.FileRecvPath))
            {
                Directory.CreateDirectory(StaticValues.FileRecvPath);
            }
            _parent = UIParent;
            Log.LogMessage("exam.client.shell", LogLevel.loglevel_3_functionparameters, "Starting Exam Client {0}", ClientName);
            szClientName = ClientName;
            strUserName = _szUserName;
            strComputerName = _strComputerName;
        }

        private void StartExamTaker(object szArrArgs)
        {
            string[] szArr = (string[])szArrArgs;
            if (szArr.Length > 2 && !string.IsNullOrEmpty(szArr[1]) && !string.IsNullOrEmpty(szArr[2]))
            {
                string[] size = szArr[1].Split('\u0002'); 
                if (size.Length == 2)
                {
                    string masterStoreStr = size[0];
                    string[] fileKeys = size[1].Split('@'); 
                    int taltetraFileHandle = int.Parse(szArr[2]);
                    string[] keys = fileKeys[0].Split(',');

                   

                    if (masterStoreStr != null)
                    {
                        examTakerStore = ClientExamMassStore.PopulateFromXMLStr(this, masterStoreStr, false);

                        // need to remember the ID of exam to start as we can pull single exam down for taltetra export
                        if( examTakerStore != null)
                        {
                            uint newIDToStart;
                            // An ID that does not parse leaves the previous examIDToStart in
                            // place.
                            if( UInt32.TryParse(szArr[0], out newIDToStart))
                            {
                                examIDToStart = newIDToStart;
                            }
                        }

                        FilePull(taltetraFileHandle, keys, StaticValues.FileRecvPath + "exam.dat");
                    }

                }
            }

            // Runs even when the arguments did not match, so a store from an earlier SendExam is
            // reloaded from the existing exam.dat.
            InitLoadData(StaticValues.FileRecvPath + "exam.dat");
        }

        /// <summary>
        /// Loads the exam binary data into examTakerStore and starts the exam only when the
        /// requested ID exists and no teacher window is open; nothing happens if the store or the
        /// file is missing.
        /// </summary>
        public void InitLoadData(string filename)
        {

            if (examTakerStore != null && File.Exists(filename))
            {
                // read from file

                examTakerStore.PopulateFromBinFile(filename);

                // start the test
                if (examIDToStart != uint.MaxValue && examTakerStore.getExam(examIDToStart) != null
                    && teacherClient == null)
                {
                    uint examID = examIDToStart;
                    UIStartExamTaker(examTakerStore, examID);
                }
            }
        }

        delegate void delUIStartExamTaker(ClientExamMassStore massStore, uint examID);

        /// <summary>
        /// Re-posts itself to _parent's thread when called from elsewhere, so window creation and
        /// feedbackctl access happen on the UI thread. With a feedback control the exam is handed
        /// to it and no window opens. Otherwise any existing taker window is disposed and replaced,
        /// and a failure to build the new one is logged rather than thrown.
        /// </summary>
        private void UIStartExamTaker(ClientExamMassStore massStore, uint examID)
        {
            if (_parent.InvokeRequired)
            {
                _parent.BeginInvoke(new delUIStartExamTaker(UIStartExamTaker), new object[] { massStore, examID });
                return;
            }
            if (System.Threading.Thread.CurrentThread.Name != "GUI")
            {
                System.Threading.Thread.CurrentThread.Name = "GUI";
            }
            if (feedbackctl == null)
            {
                if (takerClient != null)
                {
                    takerClient.Dispose();
                    takerClient = null;
                }
                try
                {
                    takerClient = new WindowExamTaker(massStore.getExam(examID), this);
                    takerClient.Show();
                }
                catch (Exception ex)
                {
                    Log.LogMessage("exam.client.shell", LogLevel.loglevel_1_errors, "Exception : {0}", ex.ToString());
                }
            }
            else
            {
                feedbackctl.setDeployedExam(massStore,examID);
            }
        }

        /// <summary>
        /// Handlers deliver the command text and return a string; SendCommand reads "FALSE" from it
        /// as the server not being reached.
        /// </summary>
        public event delMessageToSend MessageToSend;

        //Update clientstate
        public void UpdateClientState(string UserName, uint ExamID, DateTime startTime,
            int examTimeTaken, bool examFinished, List<int> randomOrder, int prevQuestion,
            int curQuestion, int questTimeTaken, string ansStudentXML, string name, string ips, string port)
        {
            // Converts the start time to milliseconds since 1970 and packs the state into fourteen
            // status fields. Index 0 stays null, which string.Join in CommandToServer sends as an
            // empty field.
            ulong startTimeMS = examdata.client.examProperties.answers.AnswerUtils.ConvertDatetimeToMillisSince1970(startTime);
            string[] szArr = new string[] {
                null,
                string.Format("{0}",UserName),
                string.Format("{0}",ExamID),
                string.Format("{0}",startTimeMS ),
                string.Format("{0}",examTimeTaken),
                string.Format("{0}",examFinished),
                SerializeHelper.getDelimitedStringFromIntList(randomOrder),
                string.Format("{0}",prevQuestion),
                string.Format("{0}",curQuestion),
                string.Format("{0}",questTimeTaken),
                ansStudentXML,
                name,
                ips,
                port};

            // Sent from a pool thread because CommandToServer rejects the GUI thread;
            // SendToStatusClient is one of the commands that does not wait for a reply.
            ThreadPool.QueueUserWorkItem(new WaitCallback(SendUpdateThreadSafe), szArr);
        }

        private void SendUpdateThreadSafe(object threadstate)
        {
            SendCommand("SendToStatusClient", ((string[])threadstate));
        }

        /// <summary>
        /// The taker window takes precedence over the teacher window; the result is false when
        /// neither exists.
        /// </summary>
        public bool Visible
        {
            get
            {
                if (takerClient != null)
                {
                    return takerClient.Visible;
                }
                if (teacherClient != null)
                {
                    return teacherClient.Visible;
                }
                return false;
            }
        }

        public void Hide()
        {
            if (takerClient != null)
            {
                takerClient.Hide();
            }
            if (teacherClient != null)
            {
                teacherClient.Hide();
            }
        }

        public void Show()
        {
            if (takerClient != null)
            {
                takerClient.Show();
            }
            if (teacherClient != null)
            {
                teacherClient.Show();
            }
        }

        public String ClientID
        {
            get
            {
                return szClientName;
            }
        }

        internal String GetMassStore()
        {
            return SendCommand("GetMassStore");
        }

        /// <summary>
        /// uint.MaxValue signals that no key came back, including when SendCommand returned null;
        /// AddExam and AddQuestion follow the same rule.
        /// </summary>
        internal UInt32 AddGradeScheme()
        {
            UInt32 newKey;
            string result = SendCommand("AddGradeScheme");
            if (UInt32.TryParse(result, out newKey))
            {
                return newKey;
            } 
            return uint.MaxValue;
        }

        internal UInt32 AddExam()
        {
            UInt32 newKey;
            string result = SendCommand("AddExam");
            if (UInt32.TryParse(result, out newKey))
            {
                return newKey;
            } 
            return uint.MaxValue;
        }

        internal UInt32 AddQuestion()
        {
            UInt32 newKey;
            string result = SendCommand("AddQuestion");
            if (UInt32.TryParse(result, out newKey))
            {
                return newKey;
            } 
            return uint.MaxValue;
        }

        /// <summary>
        /// Fire-and-forget: nothing waits for the server to acknowledge the cancel.
        /// </summary>
        internal void CancelAddFile(){
            instantCommandToServer("CancelFile");
        }

        /// <summary>
        /// sendFile uploads the bytes under the item's current ID before AddFile is sent. The item
        /// gets the server's new ID only when the reply parses; otherwise it is returned unchanged.
        /// </summary>
        internal AttachmentItem AddFile(AttachmentItem item)
        {
            string[] cmdArg = sendFile(item.GetID(), item);

            uint newKey = item.GetID();
            string result = SendCommand("AddFile", cmdArg);
            if (UInt32.TryParse(result, out newKey))
            {
                item.SetID(newKey);
                return item;
            }
            return item;
        }

        // serialize to string as well so can be sent to rapid file socket
        private string serializeExamObj(ITaltetraSerializer item)
        {
            StringWriter writer = new StringWriter();
            XmlTextWriter xmlWriter = new XmlTextWriter(writer);
            item.XmlSerialize(xmlWriter);
            xmlWriter.Close();
            // '@' separates the message's fields, so it goes as a character reference, which
            // the server's XML reader reads back as '@'.
            return writer.ToString().Replace("@", "&#64;");
        }

        /// <summary>
        /// Sent under the command name "updateQuesion", which SendCommand treats as having no
        /// reply, so this returns without confirmation.
        /// </summary>
        internal void updateQuestion(UInt32 curInd, Question updatedQuestion)
        {
            string[] cmdArg = new string[] {
                string.Format("{0}",curInd),
                serializeExamObj(updatedQuestion)
            };

            SendCommand("updateQuesion", cmdArg);
        }

        /// <summary>
        /// Like updateQuestion, the serialized object goes as the second '@' field and no reply is
        /// awaited; updateGrade works the same way.
        /// </summary>
        internal void updateExam(UInt32 curInd, ExamDetail updatedExam)
        {
            string[] cmdArg = new string[] {
                string.Format("{0}",curInd),
                serializeExamObj(updatedExam)
            };

            SendCommand("updateExam", cmdArg);
        }

        internal void updateGrade(UInt32 curInd, GradingScheme updatedGrade)
        {

            string[] cmdArg = new string[] {
                string.Format("{0}",curInd),
                serializeExamObj(updatedGrade)
            };

            SendCommand("updateGrade", cmdArg);
        }

        internal void updateFile(UInt32 curInd, AttachmentItem attachmentItem)
        {
            Log.LogMessage("exam.client.shell", LogLevel.loglevel_2_keywarnings, "ClientShell.updateFile id={0} raw={1}",
                                    curInd, attachmentItem.rawFile == null ? null : "" + attachmentItem.rawFile.Length);

            // The bytes are uploaded before updateFile is sent, and no reply is awaited.
            string[] cmdArg = sendFile(curInd, attachmentItem);

            SendCommand("updateFile", cmdArg);

        }

        /// <summary>
        /// Writes the attachment bytes to a GUID-named file in the send folder and hands that path
        /// to the base class upload. It returns seven fields: ID, GUID name, the two returned keys,
        /// file name, attachment type as a number, and size as "width,height", so 640 by 480 gives
        /// "640,480".
        /// </summary>
        private string[] sendFile(UInt32 curInd, AttachmentItem attachmentItem)
        {
            Guid fileName = Guid.NewGuid();

            while (fileName == Guid.Empty) // in case we are very unlucky with guid creation
            {
                fileName = Guid.NewGuid();
            }
            string guidFileName = fileName.ToString();
            // Checked again so the write below finds the folder even if it no longer exists.
            if (!Directory.Exists(StaticValues.FileSendPath))
            {
                Directory.CreateDirectory(StaticValues.FileSendPath);
            }
            File.WriteAllBytes(StaticValues.FileSendPath + guidFileName, attachmentItem.rawFile);

            string[] keys = base.SendExamDatFile(StaticValues.FileSendPath + guidFileName);

            // send up the file
            string[] cmdArg = new string[] { 
                string.Format("{0}",curInd),
                guidFileName,
                keys[0],
                keys[1],
                attachmentItem.FileName,
                string.Format("{0}",(int)attachmentItem.AttachType),
                string.Format("{0}{1}{2}",attachmentItem.size.Width, ',' , attachmentItem.size.Height)
            };

            return cmdArg;
        }

        internal List<Image> GetThumbnails(List<uint> ids)
        {
            string[] cmdArg = new string[] {
                SerializeHelper.getDelimitedStringFromuintList(ids)
            };

            // The ID list goes as one delimited field, and SerializeHelper decodes the reply into
            // images.
            string result = SendCommand("GetThmb", cmdArg);
            return SerializeHelper.getImageList(result);
        }

        internal List<uint> getFileKeys()
        {
            string result = SendCommand("GetFileKeys");

            return SerializeHelper.getuintListFromDelimitedString(result);
        }

        internal Dictionary<uint, string> GetSummaryXMLOfType(AttachmentType t)
        {
            string[] cmdArg = new string[] {
                string.Format("{0}",(int)t)
            };

            string result = SendCommand("CMD_GetSummaryFilesOfType", cmdArg);
            return SerializeHelper.getDCT_uint_string(result);
            
        }

        /// <summary>
        /// Each lookup and removal from here to getFileById sends one ID as its only argument and
        /// returns the server's raw reply, or null on failure.
        /// </summary>
        internal string getQuestionById(uint index)
        {
            string[] cmdArr = new string[]{
                string.Format("{0}",index)
            };
            return SendCommand("GetQuest", cmdArr);
        }

        internal string removeQuestionById(UInt32 index)
        {
            string[] cmdArg = new string[] {
                string.Format("{0}",index)
            };

            return SendCommand("RemQ", cmdArg);
        }

        internal string removeExamById(UInt32 index)
        {
            string[] cmdArg = new string[] {
                string.Format("{0}",index)
            };
            return SendCommand("RemEx", cmdArg);
        }
        internal string removeGradeById(UInt32 index)
        {

            string[] cmdArg = new string[] {
                string.Format("{0}",index)
            };
            return SendCommand("RemGr", cmdArg);
        }
        internal string removeFileById(uint id)
        {
            string[] cmdArg = new string[] {
                string.Format("{0}",id)
            };

            // this call stays in images folder as this is the master - no need for FilePull
            return SendCommand("RemoveFile", cmdArg);
        }
        internal string ServerContainsID(uint id)
        {
            string[] cmdArg = new string[] {
                string.Format("{0}",id )
            };
            return SendCommand("ServerContainsFile", cmdArg);
        }
        public string getExamById(UInt32 index)
        {
            string[] cmdArg = new string[] {
                string.Format("{0}",index)
            };
            return SendCommand("GetExam", cmdArg);
        }
        internal string getGradeById(UInt32 index)
        {
            string[] cmdArg = new string[] {
                string.Format("{0}",index)
            };
            return SendCommand("GetGrade", cmdArg);
        }
        internal string getFileById(uint index)
        {
            string[] cmdArg = new string[] {
                string.Format("{0}",index )
            };
            return SendCommand("GetFile", cmdArg);
        }
        internal void DeployExamWithID(UInt32 index)
        {
            string[] cmdArg = new string[] {
                string.Format("{0}",index)
            };

            // DeployExam has no reply, so this returns as soon as the message is handed to
            // MessageToSend.
            SendCommand("DeployExam", cmdArg);
        }
        internal Dictionary<uint, string> GetExamSummary()
        {
            Dictionary<uint, string> ret = new Dictionary<uint, string>();
            string lst = SendCommand("GetExamSum");
            if (lst != null)
            {
                lst = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(lst));
                string[] allStr = lst.Split('\u001E');
                uint key;
                foreach (string pairStr in allStr)
                {
                    string[] pair = pairStr.Split('©');
                    if (UInt32.TryParse(pair[0], out key))
                    {
                        // Joining the remaining parts puts back any '©' inside the value, so
                        // "5©Math©Final" yields key 5 and value "Math©Final". A record whose first
                        // part is not a number, such as an empty trailing record, is skipped, and
                        // Dictionary.Add throws if a key appears twice.
                        string val = string.Join("" + '©', pair, 1, pair.Length - 1);
                        ret.Add(key, val);
                    }
                }
            }
            return ret;
        }

        internal Dictionary<uint, string> GetGradingSchemeSummaryList()
        {
            Dictionary<uint, string> ret = new Dictionary<uint, string>();
            string lst = SendCommand("GetGradingSummary");
            if (lst != null)
            {
                lst = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(lst));
                string[] allStr = lst.Split('\u001E');
                uint key;
                foreach (string pairStr in allStr)
                {
                    string[] pair = pairStr.Split('©');
                    if (UInt32.TryParse(pair[0], out key))
                    {
                        // Only the text between the first and second '©' is kept, so "5©A©B"
                        // stores "A".
                        ret.Add(key, pair[1]);
                    }
                }
            }
            return ret;
        }

        public override bool Equals(object obj)
        {
            return base.Equals(obj);
        }


        /// <summary>
        /// Starts an iPad session: it remembers the exam ID, builds ipadStore from the deployment
        /// XML, starts the clock, points prevQID at the first question and returns the exam in the
        /// older XML layout. When the server returns nothing, the result is null and the earlier
        /// ipadStore stays.
        /// </summary>
        public string GetIPADxmlFromID(uint examID)
        {
            _examID = examID;
            string masterStoreStr = SendCommand("GetDeployXML", new string[] { string.Format("{0}", examID) });
            if (masterStoreStr != null)
            {
                ipadStore = ClientExamMassStore.PopulateFromXMLStr(this, masterStoreStr, false);
                ipadStartTime = DateTime.Now;
                prevQID = 0;
                return ConvertExamXMLtoOldFormat(ipadStore);
            }
            return null;

        }


        public bool isExamIPADCompatable(uint examID)
        {
            // The result is false for a null or non-boolean reply.
            string compatable = SendCommand("isExamIPADCompatible", new string[] { string.Format("{0}", examID) });

            bool isCompatableResult;
            if (compatable != null && bool.TryParse(compatable, out isCompatableResult))
            {
                return isCompatableResult;
            }
            return false;
        }
        /// <summary>
        /// this function can now be replaced by IPAD code which can directly Parse the new ExamXML
        /// </summary>
        private string ConvertExamXMLtoOldFormat(ClientExamMassStore store)
        {
            // Only the first exam key of the store is converted.
            ExamDetail exam = store.getExam(store.getExamKeys()[0]);
            StringBuilder st = new StringBuilder();
            XmlWriterSettings xmlSettings = new XmlWriterSettings();
            xmlSettings.OmitXmlDeclaration = false;
            System.Xml.XmlWriter xw = System.Xml.XmlWriter.Create(st, xmlSettings);


            xw.WriteStartDocument();
            xw.WriteStartElement("Exam");

            xw.WriteElementString("ExamComplete", (exam.IsExamFinished + "").ToLowerInvariant());
            xw.WriteElementString("CurrentQuestionArrayNumber", "-1");
            // The duration is rounded up to whole units of 60, so a TimeAllowed of 125 gives
            // ceil(2.08) = 3.
            xw.WriteElementString("ExamDuration", ((int)Math.Ceiling(exam.TimeAllowed / 60.0)) + "");
            xw.WriteElementString("ExamType", "EXAMTYPE_PERMARK");

            xw.WriteStartElement("Questions");
            for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
            {
                Question q = exam.GetQuestionByIndexInThisExam(i);
                // Questions other than essay and multiple choice are left out, but QuestionNumber
                // still uses the position in the exam, so the numbers can skip; dropping the
                // second question gives 1, 3.
                if (!(q.answerDetail is Essay) && !(q.answerDetail is MultiChoice))
                    continue;



                xw.WriteStartElement("Question");

                if (q.answerDetail is Essay)
                {
                    xw.WriteElementString("TheWrittenAnswer", ((Essay)q.answerDetail).UserText);
                    xw.WriteElementString("QuestionType", "TYPE_WRITTEN");
                    xw.WriteStartElement("PossibleAnswers");
                    Essay e = q.answerDetail as Essay;
                    if (e != null)
                    {
                        // Each accepted essay answer is listed as a lettered, correct, unselected
                        // choice; keys run 'A', 'B', 'C' from j.
                        for (int j = 0; j < e.CorrectAnswers.Count; j++)
                        {
                            string ans = e.CorrectAnswers[j];
                            xw.WriteStartElement("item");
                            {
                                xw.WriteStartElement("key");
                                {
                                    xw.WriteElementString("char", (char)('A' + j) + "");
                                }
                                xw.WriteEndElement();

                                xw.WriteStartElement("value");
                                {
                                    xw.WriteStartElement("Answer");
                                    {
                                        xw.WriteElementString("TheAnswer", ans);
                                        xw.WriteElementString("IsCorrect", "true");
                                        xw.WriteElementString("Selected", "false");
                                    }
                                    xw.WriteEndElement();
                                }
                                xw.WriteEndElement();
                            }
                            xw.WriteEndElement();
                        }
                    }
                    xw.WriteEndElement();
                }
                else if (q.answerDetail is MultiChoice)
                {
                    MultiChoice mc = q.answerDetail as MultiChoice;
                    xw.WriteElementString("TheWrittenAnswer", string.Empty);
                    // A MaxToSelect of exactly 1 gives the single-answer type; any other value
                    // gives the multiple-answer type.
                    if (mc.MaxToSelect == 1)
                    {
                        xw.WriteElementString("QuestionType", "TYPE_MULTIPLECHOICE_1");
                    }
                    else
                    {
                        xw.WriteElementString("QuestionType", "TYPE_MULTIPLECHOICE_MANY");
                    }
                    xw.WriteStartElement("PossibleAnswers");
                    if (mc != null)
                    {
                        for (int j = 0; j < mc.AnswerCount; j++)
                        {
                            Item ans = mc.getAnswer(j);
                            xw.WriteStartElement("item");
                            {
                                xw.WriteStartElement("key");
                                {
                                    xw.WriteElementString("char", (char)('A' + j) + "");
                                }
                                xw.WriteEndElement();

                                xw.WriteStartElement("value");
                                {
                                    xw.WriteStartElement("Answer");
                                    {
                                        xw.WriteElementString("TheAnswer", ans.Text);
                                        // bool.ToString gives "True" or "False", which is lowered
                                        // to the XML boolean spelling.
                                        string isCorrect = (mc.CorrectAnswersContains(j) + "").ToLowerInvariant();
                                        xw.WriteElementString("IsCorrect", isCorrect);
                                        xw.WriteElementString("Selected", "false");
                                    }
                                    xw.WriteEndElement();
                                }
                                xw.WriteEndElement();
                            }
                            xw.WriteEndElement();
                        }
                    }
                    xw.WriteEndElement();

                }

                // The plain question text is turned into RTF by letting a RichTextBox produce its
                // Rtf property.
                System.Windows.Forms.RichTextBox rtb = new System.Windows.Forms.RichTextBox();
                rtb.Text = q.questionDetail.text;
                string rtfText = rtb.Rtf;

                xw.WriteElementString("TheQuestion", rtfText);
                xw.WriteElementString("QuestionNumber", (i + 1) + "");
                xw.WriteElementString("Pass", "false");
                xw.WriteEndElement();

            }
            xw.WriteEndElement();

            xw.WriteElementString("NumQuestionsCorrect", (-1) + "");
            xw.WriteElementString("NumQuestionsPassed", (-1) + "");
            xw.WriteEndElement();
            xw.Close();
            string result = st.ToString();
            return result;
        }


        internal string GetWholeExamToExport(uint examID)
        {
            string examXMl = SendCommand("ReturnExamFile", new string[] { string.Format("{0}", examID) });
            if (examXMl == null)
            {
                return null;
            }
            string[] allArgs = examXMl.Split('\u0002');
            string[] fileKeys = allArgs[1].Split('@');
            string[] keys = fileKeys[0].Split(',');
            int taltetraFileHandle = int.Parse(fileKeys[1]);

            ClientExamMassStore massStore = ClientExamMassStore.PopulateFromXMLStr(this, allArgs[0], false);
            FilePull(taltetraFileHandle, keys, StaticValues.FileSendPath + "exam.dat");

            // read binary into master store
            massStore.getFileStore().PopulateFromBinFile(StaticValues.FileSendPath + "exam.dat");

            // The export folder is deleted with its contents and recreated, so only the two stores
            // saved below end up in it.
            if (Directory.Exists(StaticValues.StandAloneMassStoreDir))
            {
                Directory.Delete(StaticValues.StandAloneMassStoreDir, true);
            }

            Directory.CreateDirectory(StaticValues.StandAloneMassStoreDir);


            massStore.SaveNow(StaticValues.StandAloneMassStoreDir + StaticValues.MassStoreFileName);
            ((ClientFileStore)massStore.getFileStore()).SaveNow(StaticValues.StandAloneMassStoreDir + StaticValues.FileStoreName + ExamConstVariables.taltetraExamFileStoreExt);


            return StaticValues.StandAloneMassStoreDir;
        }

        delegate string delControlString(Control parent, string command, string filter);
        public static string showFileDialog(Control parent, string command, string filter)
        {
            // Invoke runs the call on parent's thread and waits, so the chosen path reaches a
            // worker-thread caller.
            if (parent.InvokeRequired)
            {
                return (string)parent.Invoke(new delControlString(showFileDialog), parent, command, filter);
            }
            // Returns null on cancel or for an unrecognised command; for folder selection the
            // filter text becomes the dialog's description.
            switch (command)
            {
                case "User_Open":
                    System.Windows.Forms.OpenFileDialog o = new System.Windows.Forms.OpenFileDialog();
                    
                    o.Filter = filter;
                    if (o.ShowDialog(parent) == System.Windows.Forms.DialogResult.OK)
                    {
                        return o.FileName;
                    }
                    break;
                case "User_Save":
                    System.Windows.Forms.SaveFileDialog s = new System.Windows.Forms.SaveFileDialog();
                    s.Filter = filter;
                    if (s.ShowDialog(parent) == System.Windows.Forms.DialogResult.OK)
                        return s.FileName;
                    break;
                case "User_SelectFolder":
					System.Windows.Forms.FolderBrowserDialog f = new System.Windows.Forms.FolderBrowserDialog();
            		f.ShowNewFolderButton = true;
            		f.RootFolder = System.Environment.SpecialFolder.MyComputer;
            		f.Description = filter;
            		if (f.ShowDialog(parent) == System.Windows.Forms.DialogResult.OK)
            		{
                		return f.SelectedPath; 
            		}
					break;
            }
            return null;
        }

        #region Impersonate dialogs
        /// <summary>
        /// Impersonate raises this event, then returns and clears ImpersonateResultStr or
        /// ImpersonateContext, so these fields carry the outcome of the handling.
        /// </summary>
        public event EventHandler ImpersonateDialog;
        public string ImpersonateResultStr = null;
        public System.Security.Principal.WindowsImpersonationContext ImpersonateContext = null;
      
        /// <summary>
        /// obj must be an object array whose first element names the request. The dialog-style
        /// names return the string result, "Imperosonate" and "UnImperosonate" return the context,
        /// and any other name returns null. Each result is handed out once and reset.
        /// </summary>
        public object Impersonate(object obj)
        {
            if (ImpersonateDialog != null)
            {
                ImpersonateDialog(obj, EventArgs.Empty);
            }
            // bring my dialog to the front
            if (teacherClient != null)
            {
                bringteachertofront();
            }
            if (takerClient != null)
            {
                bringstudenttofront();
            }
            if (feedbackctl != null)
            {
                bringfeedbacktofront();
            }


            object tempVal = null;
            switch ((string)((object[])obj)[0])
            {
                case "User_Open":
                case "User_Run":
                case "User_Save":
                case "User_SelectFolder":
                case "User_ImpDown":
                    tempVal = ImpersonateResultStr;
                    ImpersonateResultStr = null;
                    break;
                case "Imperosonate":
                case "UnImperosonate":
                    tempVal = ImpersonateContext;
                    ImpersonateContext = null;
                    break;
            }
            return tempVal;
        }

        delegate void delEmpty();
        private void bringteachertofront()
        {
            // Invoke blocks until the activation has run on the window's own thread; the other two
            // bring-to-front methods work the same way.
            if (teacherClient.InvokeRequired)
            {
                teacherClient.Invoke(new delEmpty(bringteachertofront));
                return;
            }
            teacherClient.ParentForm.Activate();
        }
        private void bringstudenttofront()
        {
            if (takerClient.InvokeRequired)
            {
                takerClient.Invoke(new delEmpty(bringstudenttofront));
                return;
            }
            takerClient.Activate();
        }
        private void bringfeedbacktofront()
        {
            if (feedbackctl.InvokeRequired)
            {
                feedbackctl.Invoke(new delEmpty(bringfeedbacktofront));
                return;
            }
            // A feedback control not hosted on a form has nothing to activate.
            if (feedbackctl.ParentForm != null)
            {
                feedbackctl.ParentForm.Activate();
            }
        }
        #endregion
        /// <summary>
        ///  for GUI only, called from other thread
        /// </summary>
        public event delLanguageString LanguagePhrase;

        /// <summary>
        ///  get translation, not null
        /// </summary>
        /// <param name="p"></param>
        /// <returns></returns>
        internal string GetPhrase(string p)
        {
            // Without a handler the input comes back unchanged.
            if (LanguagePhrase != null)
            {
                return LanguagePhrase(p);
            }
            return p;
        }


        internal static object imperosonateIfneeded()
        {
            // The result is null when no shell exists; otherwise it is the context Impersonate
            // hands back, which is later passed to unimperosonateIfneeded.
            if (staticClientShell != null)
            {
                return staticClientShell.Impersonate(new object[] { "Imperosonate" });
            }
            return null;
        }

        internal static void unimperosonateIfneeded(object impersonateContext)
        {
            // A null context means nothing was impersonated, so no request is raised.
            if (impersonateContext != null)
            {
                if (staticClientShell != null)
                {
                    staticClientShell.Impersonate(new object[] { "UnImperosonate", impersonateContext });
                }
            }
        }

        public void Dispose()
        {
			// Wakes a SendCommand blocked in WaitOne by marking success and setting the event,
			// blocks new exchanges through disposed, and clears the static instance so
			// getClientShell and the static helpers no longer reach this object.
			lastCommandSent = null; 
			Success = true;
			mre.Set();
			disposed = true;
            staticClientShell = null;
        }
    }
}
