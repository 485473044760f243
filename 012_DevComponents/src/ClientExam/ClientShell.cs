/*
 * Relays commands between this client's exam windows and a server, and turns commands from the
 * server into UI actions. To send, SendCommand locks, records the command and raises MessageToSend
 * through CommandToServer as "command@arg1@arg2". It then blocks on mre until
 * CommandToServerResult, reached through CommandResponse on the parent control's thread, matches
 * the echoed command and stores the return value. Incoming text goes through CommandToClient,
 * which can pull a deployed exam and open a taker window or hand it to the feedback control. One
 * shared instance is kept in staticClientShell, and iPad exams are converted to and from an older
 * XML layout.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Remoting;
using System.Text;
using System.Threading;
using System.IO;
using System.Windows.Forms;
using System.Drawing;
using System.Security.Principal;
using ExamDll;
using System.Xml;

using utils;
using examlib;
using stores;
using clientstores;
using ExamData;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;

namespace ClientExam
{
    /// <summary>
    /// this class handles all IO with the shell to the server
    /// </summary>
    /// 
    public class ClientShell : AbstractShell
    {
        /// <summary>
        /// Event data for MessageToSend: the '@'-joined message plus the console id it is meant
        /// for. The constructor only reads its ref argument, so the caller's string is never
        /// changed.
        /// </summary>
        public class ClientMessageEventArgs : EventArgs
        {
            private string _szMessage = null;
            private string _consoleID = "-1";

            public ClientMessageEventArgs(
                ref string Message, string ConsoleID)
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

        #region global vars
        
        /// <summary>
        /// Upper bound on the sends one SendCommand call makes before it gives up and returns null.
        /// </summary>
        private const int NumberOfRetries = 3;
        /// <summary>
        /// SendCommand holds this lock for the whole send-and-wait, so threads calling it are
        /// queued and only one command waits for a reply at a time.
        /// </summary>
        private System.Object oLockSendCommand = new System.Object();
        /// <summary>
        /// The exam-taking window; UIStartExamTaker disposes it and opens a new one whenever an
        /// exam arrives and no feedback control is set.
        /// </summary>
        private WindowExamTaker takerClient = null;
        public string szClientName = string.Empty;
        public string strUserName = string.Empty;
        public string strComputerName = string.Empty;
        /// <summary>
        /// Sent as the console id only with "SendToStatusClient" messages; every other command goes
        /// out with "-1".
        /// </summary>
        public string ConsoleID = string.Empty;
        private ExamWizardWindow teacherClient = null;
        /// <summary>
        /// UI control whose BeginInvoke carries replies and designer start-up onto its thread;
        /// CommandToServer refuses to send while it is null.
        /// </summary>
        private Control _parent = null;
        private bool disposed = false;

        /// <summary>
        /// the shell calls back to the caller - this should be on the GUI thread
        /// </summary>
        private System.Delegate callback;

        /// <summary>
        /// Starts unset; SendCommand resets it before each send and waits on it, and
        /// CommandToServerResult or Dispose sets it to release the wait.
        /// </summary>
        private ManualResetEvent mre = new ManualResetEvent(false);

        /// <summary>
        /// Exam id that InitLoadData opens once exam.dat is loaded; uint.MaxValue means none has
        /// been received.
        /// </summary>
        private uint examIDToStart = uint.MaxValue;

        /// <summary>
        /// Index of the iPad question whose answer the next IPadResponse reads; GetIPADxmlFromID
        /// resets it to 0 and each response moves it to the question the iPad now shows.
        /// </summary>
        private int prevQID = -1;
        #endregion global vars

        /// <summary>
        /// This receives any responces sent by the server 
        /// thay are not related to a command. 
        /// It should be Invoked of the GUI thread
        /// </summary>
        /// <param name="szResponse"></param>
        public void CommandResponse(ref string szResponse)
        {
            // With no callback yet or no parent control, the reply is dropped and no waiting
            // SendCommand is released by it.
            if (callback != null)
            {    
                if (_parent != null)
                {
                    // Only the first 20 characters of the reply are logged.
                    Log.LogMessage("exam.client.shell", LogLevel.Verbose, "taltetra messageToSend responce={0} callback={1}\n\tinvoke listlen={2} list={3}",
                        (szResponse.Length <= 20 ? szResponse : szResponse.Substring(0, 20)), callback.Method + " " + callback.Target, callback.GetInvocationList().Length, callback.GetInvocationList());

                    // Posts the reply to the parent's thread and returns at once; the stored
                    // delegate is called with the string as its single argument. Because each
                    // CommandToServer call replaces callback, the reply goes to the delegate of
                    // the most recent send.
                    _parent.BeginInvoke(callback, new object[] { szResponse });
                }                
            }
        }

        /// <summary>
        /// Turns one serialized iPad exam into a status update for the feedback control, recording
        /// the answer to question prevQID. It does nothing until GetIPADxmlFromID has filled
        /// ipadStore, or after feedbackctl has been set to null.
        /// </summary>
        public void IPadResponse(ref string szResponse, string examineeStr)
        {
            if (ipadStore == null)
                return;

            ExamDll.Exam ipadExam = new ExamDll.Exam();
            ipadExam.LoadSerialize(szResponse);

            // q1 is filled from the XML of the stored question q2, and the iPad's answers are
            // written into q1, not into the object held by ipadStore.
            examdata.client.examProperties.Question q1 = new examdata.client.examProperties.Question(0, null);
            examdata.client.examProperties.Question q2 = ipadStore.getExam(_examID).GetQuestionByIndexInThisExam(prevQID);

            string xmlQ1 = utils.SerializeHelper.generateXMLStr(q2);
            utils.SerializeHelper.populateFromXML(xmlQ1, q1);
            q2 = null;
            
            // prevQID is the question the iPad showed at the previous response, so this is the one
            // the student has just left.
            ExamDll.Question ipadQuestion = ipadExam.Questions[prevQID];
            ExamDll.EQuestionType type = ipadQuestion.QuestionType;
            // Answers are copied only when the iPad type and the stored answer type agree;
            // otherwise q1 is sent with its stored answers unchanged.
            if (type == ExamDll.EQuestionType.TYPE_WRITTEN &&
                    q1.answerDetail is Essay)
            {
                Essay essayQ = (Essay)q1.answerDetail;
                // The iPad text uses bare "\n" line ends; they become Environment.NewLine for the
                // local essay box.
                essayQ.UserText = ipadQuestion.TheWrittenAnswer.Replace("\n", System.Environment.NewLine);
            }
            else if (q1.answerDetail is MultiChoice && 
                            (type == ExamDll.EQuestionType.TYPE_MULTIPLECHOICE_MANY || 
                                type == ExamDll.EQuestionType.TYPE_MULTIPLECHOICE_1))
            {
                MultiChoice multiQ = (MultiChoice)q1.answerDetail;
                // Selected iPad answers are matched by exact text, not position: each one adds the
                // index of the first item with the same text. A selected answer whose text matches
                // no item is ignored.
                foreach (ExamDll.Answer a in ipadQuestion.PossibleAnswers.Values)
                {
                    if (a.Selected)
                    {
                        for (int i = 0; i < multiQ.AnswerCount; i++)
                        {
                            if (a.TheAnswer.Equals(multiQ.getAnswer(i).Text))
                            {
                                multiQ.addUserAnswer(i);
                                break;
                            }
                        }
                    }
                }
            }

            //now ready to package and send
            string szAns = AnswerUtils.generateXMLStrForStudent(q1);
            // Fields follow the layout listed in UpdateClientState. Time taken counts from
            // GetIPADxmlFromID in whole seconds, so 90.7 seconds gives "90". Question numbers are
            // written 1-based by ConvertExamXMLtoOldFormat, so iPad number 3 becomes "2". No
            // random order, per-question time or address fields are sent.
            ulong begin = AnswerUtils.ConvertDatetimeToMillisSince1970(ipadStartTime);
            TimeSpan timeSoFar = DateTime.Now - ipadStartTime;
            string[] param = new string[] {
                    null, string.Format("{0}", examineeStr),
                string.Format("{0}", _examID),
                string.Format("{0}", begin),
                string.Format("{0}", (int)timeSoFar.TotalSeconds),
                string.Format("{0}", ipadExam.ExamComplete),
                SerializeHelper.getDelimitedStringFromIntList(null),
                string.Format("{0}", ipadQuestion.QuestionNumber - 1),
                string.Format("{0}", ipadExam.GetCurrentQuestion().QuestionNumber - 1),
                string.Format("{0}", 0),
                szAns,
                null,
                null,
                null
                };

            // The update goes straight to the local feedback control, not through the server.
            feedbackctl.UpdateMessage(param);

            // Remembers the question the iPad is on now, so the next response reads that one.
            prevQID = ipadExam.CurrentQuestionArrayNumber;
        }

        /// <summary>
        /// Formats a command and raises MessageToSend, returning the handler's string; "FALSE" is
        /// read by SendCommand as server not available. It refuses the thread named "GUI" because
        /// the reply is delivered with BeginInvoke on the parent's thread, so a send that then
        /// waited there could never see its reply.
        /// </summary>
        public string CommandToServer(String command, Delegate Callback,
            params string[] args)
        {
            if (_parent == null ||
                    (Thread.CurrentThread.Name != null &&
                    Thread.CurrentThread.Name == "GUI"))
            {
                Exception ex = new Exception("You're on the GUI" +
                    " Thread!!! This is bad!!! Exception");
                Log.LogMessage("exam.client.shell", LogLevel.Error,
                    "You're on the GUI Thread!!! This is bad!!! \n{0}", ex.ToString());
                throw (ex);
            }

            Log.LogMessage("exam.client.shell", LogLevel.Verbose,
                command);
            //maybe eventually the shell will use XML for the messages
            String strArguments = String.Empty;
            String szMessageToSend = String.Empty;
            
            if (args != null)
            {
                // Builds "command@arg1@arg2", e.g. "GetQuest" with "5" gives "GetQuest@5". An
                // empty args array still adds the separator, so "GetMassStore" goes out as
                // "GetMassStore@", and null arguments are joined as empty text.
                strArguments = string.Join(string.Format("{0}", '@'), args);

                szMessageToSend = string.Join(string.Format("{0}", '@'),
                     new string[] { command, strArguments });
            }
            else
            {
                szMessageToSend = command;
            }
            
            // Only the first 50 characters are logged.
            if (szMessageToSend.Length > 50)
            {
                Log.LogMessage("exam.client.shell", LogLevel.Comms,
                    "MessageToSend to taltetra is "
                    + szMessageToSend.Substring(0, 50));
            }
            else
            {
                Log.LogMessage("exam.client.shell", LogLevel.Comms,
                    "MessageToSend to taltetra is "
                    + szMessageToSend);
            }

            // Stored before raising the event so that a reply arriving during the send already
            // finds its delegate.
            callback = Callback;

            // With several handlers attached, the value returned is that of the last one invoked;
            // with none, null is returned.
            if (_messageToSend != null)
            {
                if (command == "SendToStatusClient")
                    return _messageToSend(this,
                        new ClientMessageEventArgs(
                            ref szMessageToSend, ConsoleID));
                else
                    return _messageToSend(this,
                        new ClientMessageEventArgs(
                            ref szMessageToSend, "-1"));
            }
            return null;
        }

        /// <summary>
        /// Sends like CommandToServer but skips the GUI-thread check, keeps the stored callback,
        /// ignores the result and takes no lock, so it can go out while another thread is blocked
        /// in SendCommand.
        /// </summary>
        public void instantCommandToServer(String command,
            params string[] args)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Verbose,
                "instant - " + command);
            //maybe eventually the shell will use XML for the messages
            String strArguments = String.Empty;
            String szMessageToSend = String.Empty;

            if (args != null)
            {
                strArguments = string.Join(string.Format("{0}",'@'), args);

                szMessageToSend = string.Join(string.Format("{0}",'@'),
                     new string[] { command, strArguments });
            }
            else
            {
                szMessageToSend = command;
            }

            if (szMessageToSend.Length > 50)
            {
                Log.LogMessage("exam.client.shell", LogLevel.Comms,
                    "MessageToSendINSTANT to taltetra is "
                    + szMessageToSend.Substring(0, 50));
            }
            else
            {
                Log.LogMessage("exam.client.shell", LogLevel.Comms,
                    "MessageToSendINSTANT to taltetra is "
                    + szMessageToSend);
            }

            if (_messageToSend != null)
            {
                if (command == "SendToStatusClient")
                    _messageToSend(this,
                        new ClientMessageEventArgs(
                            ref szMessageToSend, ConsoleID));
                else
                    _messageToSend(this,
                        new ClientMessageEventArgs(
                            ref szMessageToSend, "-1"));                
            }
        }

        /// <summary>
        /// Reply callback for SendCommand. The reply holds '\x01'-separated fields: the echoed
        /// command and then its return value, so "AddExam\x01 17" sets CommandReturn to "17". Each
        /// path sets mre, so a waiting SendCommand wakes whether the reply matched or not.
        /// </summary>
        private void CommandToServerResult(String szResult)
        {
            if (szResult.Length > 50)
            {
                Log.LogMessage("exam.client.shell", LogLevel.Comms,
                    "CommandResult is " + szResult.Substring(0, 50));
            }
            else
            {
                Log.LogMessage("exam.client.shell", LogLevel.Comms,
                    "CommandResult is " + szResult);
            }

            String[] Result = szResult.Split('\x01');
            if (Result != null && Result.Length > 0)
            {                
                // A status update arriving as a reply is forwarded rather than matched. The text
                // after the first '@' becomes the field array, so "SendToStatusClient@@bob@7"
                // gives ["", "bob", "7"], keeping field 0 empty as UpdateClientState's layout
                // expects.
                if (Result[0].StartsWith("SendToStatusClient"))
                {
                    string[] delim = Result[0].Split('@');
                    string[] mineDelim = new string[delim.Length - 1];
                    for (int i = 1; i < delim.Length; i++)
                        mineDelim[i - 1] = delim[i];

                    if (feedbackctl != null)
                        feedbackctl.UpdateMessage(mineDelim);

                    Success = true;
                    // Setting the event with nobody waiting leaves it set, but SendCommand resets
                    // it before each send, so a stray set does not release a later wait early.
                    mre.Set();
                    return;
                }

                Log.LogMessage("exam.client.shell", LogLevel.Verbose,
"return command={0} last command={1}",
    Result[0], lastCommandSent);
                // The echoed name must equal the bare command, with no arguments. A reply with no
                // second field leaves CommandReturn unchanged, so SendCommand normally returns
                // null.
                if (Result[0] == lastCommandSent)
                {
                    if (Result.Length > 1)
                        CommandReturn = Result[1];
                    Success = true;
                    mre.Set();
                    return;
                }
                else
                {
                    Log.LogMessage("exam.client.shell", LogLevel.Comms,
                        "poss ERROR set mre so command is retried");
                    // A reply for another command wakes SendCommand with Success false, so its
                    // loop sends the command again while retries remain.
                    Success = false;
                    mre.Set();
                }
            }
        }

        /// <summary>
        /// Non-null only while SendCommand is running; SendCommand uses it to detect overlapping
        /// use and CommandToServerResult matches replies against it.
        /// </summary>
        private String lastCommandSent = null;
        /// <summary>
        /// Reply value held until SendCommand takes it and clears it.
        /// </summary>
        private String CommandReturn = null;
        private Boolean Success = false;

        /// <summary>
        /// Handlers that carry messages to the server; CommandToServer returns the value they
        /// return.
        /// </summary>
        delMessageToSend _messageToSend;
        /// <summary>
        /// message sent to server to be passed to other clients
        /// </summary>
        public event delMessageToSend MessageToSend
        {
            // Lock-free add: reads the current list, builds the combined list, and stores it only
            // if the field is still the list that was read; otherwise it retries with the newer
            // list, so concurrent adds and removes do not drop handlers.
            add
            {
                delMessageToSend oldhandler;
                delMessageToSend temp = _messageToSend;

                // Explicit implementation of thread-safe
                // event accessors.
                do
                {
                    oldhandler = temp;
                    delMessageToSend newhandler =
                        (delMessageToSend)Delegate.Combine(oldhandler, value);

                    temp = System.Threading.Interlocked.CompareExchange(
                        ref _messageToSend, newhandler, oldhandler);
                } while (temp != oldhandler);
            }
            // Same compare-exchange loop as add, removing the handler instead.
            remove
            {
                delMessageToSend oldhandler;
                delMessageToSend temp = _messageToSend;

                // Explicit implementation of thread-safe
                // event accessors.
                do
                {
                    oldhandler = temp;
                    delMessageToSend newhandler =
                        (delMessageToSend)Delegate.Remove(oldhandler, value);

                    temp = System.Threading.Interlocked.CompareExchange(
                        ref _messageToSend, newhandler, oldhandler);
                } while (temp != oldhandler);
            }
        }

        /// <summary>
        /// Sends a command and blocks the calling thread until the reply arrives. Returns null when
        /// disposed or after every try fails, "" when no handler is attached, and otherwise the
        /// reply's value or null.
        /// </summary>
        private String SendCommand(String szCommand, params String[] args)
        {
            lock (oLockSendCommand)
            {
                if (disposed) return null;
                //something bad has happened if we're in here
                if (lastCommandSent != null)
                {
                    Log.LogMessage("exam.client.shell", LogLevel.Verbose,
                        "This needs to be used in a serial fashion"
                            + " or it will go boom!... a bit like this"
                            +" but not so pretty! stack={0}", System.Environment.StackTrace);
                    throw (new Exception(
                        "This needs to be used in a serial fashion or it will go" +
                        " boom!... a bit like this but not so pretty!"));
                }

                if (_messageToSend == null)
                {
                    return (string.Empty);
                }

                mre.Reset();
                Success = false;
                lastCommandSent = szCommand;
                            
                try
                {
                    // At most NumberOfRetries sends, stopping once Success is true. A "FALSE"
                    // result counts as a failed try and is not waited for.
                    for (int i = 0; i < NumberOfRetries && !Success; i++)
                    {
                        mre.Reset();
                        String Ret = CommandToServer(szCommand,
                            new ServerCommandResponseDelegate(CommandToServerResult), args);

                        if (Ret == "FALSE")
                        {
                            Log.LogMessage("exam.client.shell", LogLevel.Comms,
                                "server not available");
                        }
                        else
                        {
                            // These commands expect no reply: they count as sent at once, and
                            // continue ends the loop because Success is now true. "updateQuesion"
                            // must stay spelled as updateQuestion sends it.
                            switch (szCommand)
                            {
                                case "DeployExam":
                                case "updateQuesion":
                                case "updateGrade":
                                case "updateFile":
                                case "updateExam":
                                case "SendToStatusClient":
                                    Success = true;
                                    continue;
                            }

                            Log.LogMessage("exam.client.shell", LogLevel.Verbose,
                                "Sent - waiting for responce from={0}"
                                , lastCommandSent);
                            // No timeout: the thread stays here until CommandToServerResult or
                            // Dispose sets the event.
                            mre.WaitOne();
                            Log.LogMessage("exam.client.shell", LogLevel.Verbose,
                                "Sent Wait finished lastcommand={0}",
                                 lastCommandSent);
                        }
                    }
                    Log.LogMessage("exam.client.shell", LogLevel.Verbose,
                        "responce received from={0}",
                         lastCommandSent);
                }
                catch (Exception ex)
                {
                    Log.LogMessage("exam.client.clientshell", LogLevel.Verbose,
                        "exception in clientshell.sendCommand error={0}",
                        ex);
                    // Cleared before rethrowing so the next SendCommand is not rejected as
                    // overlapping.
                    lastCommandSent = null;
                    throw (ex);
                }
                if (Success == false)
                {
                    Log.LogMessage("exam.client.clientshell", LogLevel.Comms,
                        "exception in clientshell.sendCommand \"could not send command to server\"");
                    lastCommandSent = null;
                    return (null);
                }
                lastCommandSent = null;
                // Hands the reply over and clears it so the next command cannot see it.
                if (CommandReturn != null)
                {             
                    String Ret = CommandReturn;
                    CommandReturn = null;
                    return (Ret);
                }
                return (null);
            }
        }

        /// <summary>
        /// Recieve commands from the server
        /// </summary>
        /// <param name="szCommand"></param>
        public void CommandToClient(String szCommand)
        {
            List<string> InternalCommand = new List<string>(szCommand.Split('@'));
            if (InternalCommand.Count > 0)
            {
                String CommandOnly = InternalCommand[0].Split('\x01')[1];
                string[] args = null;
                if (InternalCommand.Count > 1)
                {
                    // Everything after the first '@' piece becomes args; with no arguments an
                    // empty array is passed.
                    args = InternalCommand.GetRange(1,
                        InternalCommand.Count-1).ToArray();
                    InternalCommandToClient(CommandOnly, args);
                }
                else
                    InternalCommandToClient(CommandOnly, new string[] { });
            }
        }

        private void InternalCommandToClient(String Command, params String[] args)
        {
            // Unknown command names are ignored.
            switch (Command)
            {
                case "SendExam":
                    // Run on the thread pool because StartExamTaker pulls a file over the network
                    // before anything is shown.
                    ThreadPool.QueueUserWorkItem(
                        new WaitCallback(StartExamTaker), args);
                    break;
                case "SendToStatusClient":
                    if (feedbackctl != null)
                        feedbackctl.UpdateMessage(args);
                    break;
                case "StopExam":
                    // A taker window that has closed has no exam left to stop.
                    if (takerClient != null && !takerClient.IsDisposed)
                        takerClient.stopExam();                    
                    break;
            }
        }

        /// <summary>
        /// Loads the binary attachment data into the exam-taker store and opens the exam chosen by
        /// SendExam if the store has it. It does nothing when no store has been built or the file
        /// is missing, and it opens nothing while teacherClient is set.
        /// </summary>
        public void InitLoadData(string filename)
        {
            if (examTakerStore != null)
            {
                if (File.Exists(filename))
                {
                    examTakerStore.PopulateFromBinFile(filename);

                    if (examIDToStart != uint.MaxValue &&
                        examTakerStore.getExam(examIDToStart) != null)
                    {
                        if (teacherClient == null)
                            UIStartExamTaker(examTakerStore, examIDToStart);
                    }
                }
            }
        }

        /// <summary>
        /// The mass store is fetched on a pool thread, since SendCommand must not block the GUI
        /// thread, and ShowDesigner then runs on the parent's thread. The store is fetched even if
        /// parent is not an ExamWizardWindow, but then nothing is shown.
        /// </summary>
        public void StartDesigner(Control parent)
        {
            if (parent is ExamWizardWindow)
            {
                des = parent as ExamWizardWindow;
            }
            ThreadPool.QueueUserWorkItem(new WaitCallback(GetDesignerMassStore), new object());
        }

        private ExamWizardWindow des = null;

        private void GetDesignerMassStore(object dummy)
        {
            Log.LogMessage("Exam.client.Designer",
                LogLevel.Comms, "getting mass store from server");
            ClientExamMassStore MassStore =
                ClientExamMassStore.getClientExamMassStore(this, true);
            Log.LogMessage("Exam.client.Designer",
                LogLevel.Comms, "starting designer");
            // _parent must be set; BeginInvoke moves the editor start onto the parent control's
            // thread.
            _parent.BeginInvoke(new Action<ClientExamMassStore>(ShowDesigner), new object[] { MassStore });
        }

        private void ShowDesigner(ClientExamMassStore MassStore)
        {
            // Naming the thread "GUI" lets CommandToServer recognize and refuse sends made from
            // it.
            if (Thread.CurrentThread.Name != "GUI")
                Thread.CurrentThread.Name = "GUI";
            if (des != null)
            {
                des.StartEditor(MassStore);
            }
            // Cleared so each StartDesigner call opens the editor at most once.
            des = null;
        }

        /// <summary>
        /// The single shared instance; set by getClientShell and cleared by Dispose.
        /// </summary>
        private static ClientShell staticClientShell = null;

        /// <summary>
        /// Without a shell the static resource lookup is used; with one, the LanguagePhrase event
        /// decides, and the phrase comes back unchanged when no handler is attached.
        /// </summary>
        public static string getLanguagePhrase(string strToTranslate)
        {
            if (staticClientShell == null)
                return RenreZo.clsLanguageResources.GetPhraseStat(strToTranslate);
            else
                return staticClientShell.GetPhrase(strToTranslate);
        }

        public static ClientShell getCurClientShell()
        {
            return staticClientShell;
        }

        /// <summary>
        /// Only the first call's arguments are used; later calls return the existing shell until
        /// Dispose clears it.
        /// </summary>
        public static ClientShell getClientShell(String ClientName,
            Control UIParent, string _szUserName, string _strComputerName)
        {
            if (staticClientShell == null)
            {
                staticClientShell = new ClientShell(ClientName,
                    UIParent, _szUserName, _strComputerName);
            }

            return staticClientShell;
        }

        private ClientShell(String ClientName, Control UIParent, string _szUserName,
            string _strComputerName)
        {

            // Both transfer folders are created up front so sendFile and the file pulls have
            // somewhere to write.
            if (!Directory.Exists(StaticValues.FileSendPath))
                Directory.CreateDirectory(StaticValues.FileSendPath);

            if (!Directory.Exists(StaticValues.FileRecvPath))
                Directory.CreateDirectory(StaticValues.FileRecvPath);

            _parent = UIParent;

            Log.LogMessage("exam.client.shell", LogLevel.Comms,
                "Starting Exam Client {0}",
                ClientName);

            szClientName = ClientName;

            strUserName = _szUserName;
            strComputerName = _strComputerName;
        }

        /// <summary>
        /// Releases a thread blocked in SendCommand: Success is set true and mre is set, so it
        /// leaves its loop and returns null. The disposed flag makes every later SendCommand return
        /// null at once.
        /// </summary>
        public void Dispose()
        {
            lastCommandSent = null;
            Success = true;
            mre.Set();
            
            disposed = true;
            staticClientShell = null;
        }

        private clientstores.ClientExamMassStore examTakerStore = null;
        
        /// <summary>
        /// Handles SendExam, whose arguments are [exam id, exam XML '\x02' address list, port].
        /// InitLoadData runs even when the arguments are short or empty, loading whatever exam.dat
        /// is already in the receive folder into the current store.
        /// </summary>
        private void StartExamTaker(object szArrArgs)
        {
            string[] szArr = (string[])szArrArgs;

            if (szArr.Length > 2 &&
                !string.IsNullOrEmpty(szArr[1]) &&
                !string.IsNullOrEmpty(szArr[2]))
            {
                uint ipadExamID;
                string[] fileArgs = szArr[1].Split('\x02');
                if (fileArgs.Length == 2)
                {
                    string examxml = fileArgs[0];
                    // The message was already split on '@', so this piece holds no '@' and
                    // nameNport[0] is the whole comma-separated address list; the port comes from
                    // the next argument instead.
                    string[] nameNport = fileArgs[1].Split('@');
                    int port = int.Parse(szArr[2]);
                    string[] ips = nameNport[0].Split(',');
                    if (examxml != null)
                    {
                        examTakerStore = ClientExamMassStore.PopulateFromXMLStr(this, examxml, false);
                        // examIDToStart changes only when the store was built and the id parses;
                        // otherwise the previous id is kept.
                        if (examTakerStore != null && uint.TryParse(szArr[0], out ipadExamID))
                        {
                            examIDToStart = ipadExamID;
                        }

                        // FilePull gets the port, the comma-split addresses and the local path to
                        // write.
                        FilePull(port, ips, StaticValues.FileRecvPath + "exam.dat");
                    }
                }
            }

            InitLoadData(StaticValues.FileRecvPath + "exam.dat");
        }
        #region feedback
        private FeedbackCtrl _feedbackctl = null;
        /// <summary>
        /// Exam deployed for an iPad; GetIPADxmlFromID fills it and IPadResponse reads from it.
        /// </summary>
        private ClientExamMassStore ipadStore = null;
        private uint _examID;
        private DateTime ipadStartTime;

        /// <summary>
        /// While set, deployed exams go to this control instead of a taker window. Setting it to
        /// null also drops ipadStore, so IPadResponse then does nothing.
        /// </summary>
        public FeedbackCtrl feedbackctl
        {
            get { return _feedbackctl; }
            set
            {
                _feedbackctl = value;
                if (_feedbackctl == null)
                    ipadStore = null;
            }
        }

        private delegate void delUIStartExamTaker(ClientExamMassStore massStore, uint examID);

        /// <summary>
        /// Re-posts itself to the parent's thread when called from another one, then returns.
        /// Errors while opening the taker window are logged, not thrown.
        /// </summary>
        private void UIStartExamTaker(ClientExamMassStore massStore, uint examID)
        {
            if (_parent.InvokeRequired)
            {
                _parent.BeginInvoke(new delUIStartExamTaker(UIStartExamTaker), 
                    new object[] { massStore, examID });
                return;
            }

            if (Thread.CurrentThread.Name != "GUI")
                Thread.CurrentThread.Name = "GUI";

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
                    Log.LogMessage("exam.client.shell", LogLevel.Error,
                       "Exception : {0}", ex.ToString());
                }
            }
            else
                feedbackctl.setDeployedExam(massStore, examID);
        }
        
        /// <summary>
        /// Packs the student's state into the status message and sends it without waiting. Work
        /// goes to the thread pool because CommandToServer refuses the GUI thread, which lets GUI
        /// code call this.
        /// </summary>
        public void UpdateClientState(string UserName, uint ExamID,
                                     DateTime startTime, int examTimeTaken,
                                     bool examFinished,
                                     List<int> randomOrder,
                                     int prevQuestion, int curQuestion,
                                     int questTimeTaken,
                                     string ansStudentXML, string name,
                                     string ips, string port)
        {
            //the status message has the following layout:
            //0 = unused
            //1= userName
            //2=ExamID
            //3= begin
            //4= timespent
            //5=Complete
            //6= pos[i] delimited numbers
            //7=prevQuestion
            //8=current question
            //9=questiontimetaken
            //10= xmlanswer
            //11=name
            //12=ips
            //13=port

            ulong begin = AnswerUtils.ConvertDatetimeToMillisSince1970(startTime);
            string[] args = new string[] {
                null, string.Format("{0}", UserName),
                string.Format("{0}", ExamID),
                string.Format("{0}", begin),
                string.Format("{0}", examTimeTaken),
                string.Format("{0}", examFinished),
                SerializeHelper.getDelimitedStringFromIntList(randomOrder),
                string.Format("{0}", prevQuestion),
                string.Format("{0}", curQuestion),
                string.Format("{0}", questTimeTaken),
                ansStudentXML,
                name, ips, port
                };

            ThreadPool.QueueUserWorkItem(
                new WaitCallback(SendUpdateThreadSafe), args);
        }

        /// <summary>
        /// "SendToStatusClient" is in SendCommand's no-reply list, so the pool thread returns after
        /// the first send that is not refused.
        /// </summary>
        private void SendUpdateThreadSafe(object threadstate)
        {
            SendCommand("SendToStatusClient", (string[])threadstate);
        }
        #endregion feedback
        /// <summary>
        /// true when visible
        /// </summary>
        public bool Visible
        {
            // The taker window's state is reported first; the teacher window is checked only when
            // there is no taker window.
            get
            {
                if (takerClient != null)
                    return takerClient.Visible;
                if (teacherClient != null)
                    return teacherClient.Visible;
                return (false);
            }
        }

        public void Hide()
        {
            if (takerClient != null)
                takerClient.Hide();
            if (teacherClient != null)
                teacherClient.Hide();
        }

        public void Show()
        {
            if (takerClient != null)
                takerClient.Show();
            if (teacherClient != null)
                teacherClient.Show();
        }

        public String ClientID
        {
            get { return szClientName; }
        }

        /// <summary>
        /// Returns the raw reply, or null when the command could not be completed.
        /// </summary>
        internal string GetMassStore()
        {
            return (SendCommand("GetMassStore"));
        }

        /// <summary>
        /// Returns uint.MaxValue when the reply is missing or not a number; a reply of "17" gives
        /// 17.
        /// </summary>
        internal uint AddGradeScheme()
        {
            uint addId;
            if (uint.TryParse(SendCommand("AddGradeScheme"),
                out addId))
            {
                return (addId);
            }
            else return uint.MaxValue;
        }

        internal uint AddExam()
        {
            uint addId;
            if (uint.TryParse(SendCommand("AddExam"),
                out addId))
            {
                return (addId);
            }
            else return uint.MaxValue;
        }

        internal uint AddQuestion()
        {
            string sentVal = SendCommand("AddQuestion");
            uint addId;
            if (uint.TryParse(sentVal,
                out addId))
            {
                return (addId);
            }
            else return uint.MaxValue;
        }

        internal void CancelAddFile()
        {
            instantCommandToServer("CancelFile");
        }

        /// <summary>
        /// Uploads the file through sendFile and then registers it. A numeric reply becomes the
        /// item's id; otherwise the item comes back with the id it had.
        /// </summary>
        internal AttachmentItem AddFile(AttachmentItem item)
        {
            string[] param = sendFile(item.GetID(), item);

            uint addId;
            if (uint.TryParse(SendCommand("AddFile", param), out addId))
            {
                item.SetID(addId);
                return (item);
            }
            else
                return item;
        }

        private string serializeExamObj(ITaltetraSerializer item)
        {
            // Writes the object's own XML into a string.
            StringWriter strStream = new StringWriter();
            XmlTextWriter xDoc = new XmlTextWriter(strStream);
            item.XmlSerialize(xDoc);
            xDoc.Close();
            // '@' separates the message's fields, so it goes as a character reference, which
            // the server's XML reader reads back as '@'.
            return (strStream.ToString().Replace("@", "&#64;"));
        }

        internal void updateQuestion(uint curInd, examdata.client.examProperties.Question updatedQuestion)
        {
            // Sends "updateQuesion", which SendCommand treats as needing no reply.
            SendCommand("updateQuesion",
                String.Format("{0}", curInd),
                serializeExamObj(updatedQuestion)
                );
        }

        internal void updateExam(uint curInd, ExamDetail updatedExam)
        {
            SendCommand("updateExam",
                String.Format("{0}", curInd),
                serializeExamObj(updatedExam)
                );
        }

        internal void updateGrade(uint curInd, GradingScheme updatedGrade)
        {
            SendCommand("updateGrade",
                String.Format("{0}", curInd),
                serializeExamObj(updatedGrade)
                );
        }

        internal void updateFile(uint curInd, AttachmentItem attachmentItem)
        {
            // Logs the byte count of the file, or null when it has no data.
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.updateFile id={0} raw={1}"
                , curInd, (attachmentItem.rawFile==null?null:"" + attachmentItem.rawFile.Length));

            string[] param = sendFile(curInd, attachmentItem);

            SendCommand("updateFile", param);
        }

        /// <summary>
        /// Writes the attachment under a fresh GUID name in the send folder and offers it through
        /// SendExamDatFile, whose first two results go into the parameters. The array is [id,
        /// stored name, those two values, original file name, attachment type as a number,
        /// "width,height"], e.g. a 640 by 480 item gives "640,480".
        /// </summary>
        private string[] sendFile(uint curInd, AttachmentItem attachmentItem)
        {
            Guid fileId = Guid.NewGuid();
            // Guid.Empty is refused so the name is never all zeros.
            while (fileId.Equals(Guid.Empty))
            {
                fileId = Guid.NewGuid();
            }

            string fileName = fileId.ToString();

            //save it temporarily so we can send it
            if (!Directory.Exists(StaticValues.FileSendPath))
                Directory.CreateDirectory(StaticValues.FileSendPath);

            File.WriteAllBytes(StaticValues.FileSendPath + fileName,
                    attachmentItem.rawFile);

            string[] PullSettouFromServerSendTheServerOurFile =
                SendExamDatFile(StaticValues.FileSendPath + fileName);

            string[] param = new string[] {
                                String.Format("{0}", curInd), fileName,
                                PullSettouFromServerSendTheServerOurFile[0],
                                PullSettouFromServerSendTheServerOurFile[1],
                                attachmentItem.FileName, String.Format("{0}", (int)attachmentItem.AttachType),
                                String.Format("{0}{1}{2}",attachmentItem.size.Width, ',', attachmentItem.size.Height)
                        };

            return (param);
        }

        internal List<Image> GetThumbnails(List<uint> ids)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.GetThmb");
            // The ids go as one delimited argument, and the reply is decoded into images by
            // SerializeHelper.
            return (SerializeHelper.getImageList(
                SendCommand("GetThmb",
                SerializeHelper.getDelimitedStringFromuintList(ids))
                ));
        }

        internal List<uint> getFileKeys()
        {
            return (SerializeHelper.getuintListFromDelimitedString(
                SendCommand("GetFileKeys")));
        }

        internal Dictionary<uint, string> GetSummaryXMLOfType(AttachmentType t)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.GetExamSum");
            // The attachment type is sent as its integer value.
            return (SerializeHelper.getDCT_uint_string(SendCommand("CMD_GetSummaryFilesOfType"
                , string.Format("{0}", (int)t))));
        }

        internal string getQuestionById(uint index)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.GetQuest"
                ,index);
            //have to return empty
            return (SendCommand("GetQuest",
                String.Format("{0}", index)));
        }

        internal string removeQuestionById(uint index)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.RemQ", index);
            return (SendCommand("RemQ",
                String.Format("{0}", index)));
        }

        internal string removeExamById(uint index)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.RemEx", index);
            return (SendCommand("RemEx",
                String.Format("{0}", index)));
        }

        internal string removeGradeById(uint index)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.RemGr", index);
            return (SendCommand("RemGr",
                String.Format("{0}", index)));
        }

        internal string removeFileById(uint id)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.removeFileById", id);
            return (SendCommand("RemoveFile",
                String.Format("{0}", id)));
                //"false" or "true"
        }

        internal string ServerContainsID(uint id)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.ServerContainsID", id);
            return (SendCommand("ServerContainsFile",
                String.Format("{0}", id)));
                //"false" or "true"
        }

        public string getExamById(uint index)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.GetExam", index);
            return (SendCommand("GetExam",
                String.Format("{0}", index)));
        }

        internal string getGradeById(uint index)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.GetGrade", index);
            return (SendCommand("GetGrade",
                String.Format("{0}", index)));
        }

        internal string getFileById(uint index)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.GetFile", index);
            return (SendCommand("GetFile",
                String.Format("{0}", index)));
        }

        /// <summary>
        /// "DeployExam" needs no reply, so this returns as soon as the send is not refused.
        /// </summary>
        internal void DeployExamWithID(uint index)
        {
            Log.LogMessage("exam.client.shell", LogLevel.Debug, "ClientShell.DeployExam", index);
            SendCommand("DeployExam",
                String.Format("{0}", index));
        }

        /// <summary>
        /// The reply is Base64 of UTF-8 text: records split by '\x1e', fields by '©'. The first
        /// field is the id and the rest are joined back with '©', so "4©Midterm©2 hours" gives 4
        /// mapped to "Midterm©2 hours". Records whose id does not parse are skipped, and a null
        /// reply gives an empty dictionary.
        /// </summary>
        internal Dictionary<uint, string> GetExamSummary()
        {
            Dictionary<uint, String> returnVal = new
                Dictionary<uint, string>();
            string data = SendCommand("GetExamSum");
            if (data != null)
            {
                data = Encoding.UTF8.GetString(
                    Convert.FromBase64String(data));
                String[] Summaries = data.Split('\x1e');
                foreach (String Sum in Summaries)
                {
                    String[] Splitted = Sum.Split('©');
                    uint key;
                    if (uint.TryParse(Splitted[0], out key))
                    {
                        String val = string.Join("" + '©', Splitted, 1,
                            Splitted.Length - 1);
                        returnVal.Add(key, val);
                    }
                }
            }
            return returnVal;
        }

        /// <summary>
        /// Same format as GetExamSummary, but only the second field is kept, so "3©A©B" gives 3
        /// mapped to "A".
        /// </summary>
        internal Dictionary<uint, string> GetGradingSchemeSummaryList()
        {
            Dictionary<uint, String> returnVal = new
                Dictionary<uint, string>();
            string data = SendCommand("GetGradingSummary");

            if (data != null)
            {
                data = Encoding.UTF8.GetString(
                    Convert.FromBase64String(data));
                String[] Summaries = data.Split('\x1e');
                foreach (String Sum in Summaries)
                {
                    String[] Splitted = Sum.Split('©');
                    uint key;
                    if (uint.TryParse(Splitted[0], out key))
                        returnVal.Add(key, Splitted[1]);
                }
            }
            return returnVal;
        }

        public override bool Equals(object obj)
        {
            return base.Equals(obj);
        }


        /// <summary>
        /// Fetches the deployment XML, keeps it as ipadStore and starts the iPad session clock at
        /// question 0, then returns the old-format XML for the iPad. _examID is set even when the
        /// reply is null; in that case null is returned and the previous ipadStore is kept.
        /// </summary>
        public string GetIPADxmlFromID(uint examID)
        {
            _examID = examID;

            String data = SendCommand("GetDeployXML",
                    string.Format("{0}", examID));

            String xmlDeploy = data;

            if (xmlDeploy != null)
            {
                ipadStore = ClientExamMassStore.PopulateFromXMLStr(this, xmlDeploy, false);
                ipadStartTime = DateTime.Now;
                prevQID = 0;
                return ConvertExamXMLtoOldFormat(ipadStore);
            }
            else
                return null;
        }

        /// <summary>
        /// True only when the reply parses as the Boolean true; a null or unparseable reply gives
        /// false.
        /// </summary>
        public bool isExamIPADCompatable(uint examID)
        {
            string data = SendCommand("isExamIPADCompatible",
                    string.Format("{0}", examID));

            bool isExamForIPad;
            if (data != null && bool.TryParse(data, out isExamForIPad))
                return isExamForIPad;
            else
                return false;
        }

        /// <summary>
        /// Builds the older XML layout from the first exam in the store. Only essay and
        /// multiple-choice questions are written; each answer is written unselected, and the
        /// whole-exam counts are -1.
        /// </summary>
        private string ConvertExamXMLtoOldFormat(ClientExamMassStore store)
        {
            ExamDetail exam = store.getExam(store.getExamKeys()[0]);

            StringBuilder st = new StringBuilder();
            XmlWriterSettings xws = new XmlWriterSettings();
            xws.OmitXmlDeclaration = false;
            
            XmlWriter xw = XmlWriter.Create(st, xws);
            xw.WriteStartDocument();
            
            xw.WriteStartElement("Exam");

            xw.WriteElementString("ExamComplete", exam.IsExamFinished.ToString().ToLowerInvariant());

            xw.WriteElementString("CurrentQuestionArrayNumber", "-1");
            // Minutes rounded up: a TimeAllowed of 5430 gives 90.5, written as 91.
            xw.WriteElementString("ExamDuration",
                ((int)Math.Ceiling(exam.TimeAllowed / 60d)).ToString());
            xw.WriteElementString("ExamType", "EXAMTYPE_PERMARK");

            xw.WriteStartElement("Questions");

            for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
            {
                examdata.client.examProperties.Question quest = exam.GetQuestionByIndexInThisExam(i);
                
                // Skipped questions still use up their index, so numbers can have gaps: the
                // question at index 2 after a skipped index 1 is numbered 3.
                if (!(quest.answerDetail is Essay) && 
                        !(quest.answerDetail is MultiChoice))
                    continue;

                xw.WriteStartElement("Question");

                if (quest.answerDetail is Essay)
                {
                    // The essay's current text becomes the written answer, and each stored correct
                    // answer is listed as a possible answer marked correct.
                    xw.WriteElementString("TheWrittenAnswer", (quest.answerDetail as Essay).UserText);
                    xw.WriteElementString("QuestionType", 
                        "TYPE_WRITTEN");
                    xw.WriteStartElement("PossibleAnswers");
                    Essay Written = (quest.answerDetail as Essay);
                    if (Written != null)
                        for (int j = 0; j < Written.CorrectAnswers.Count; j++)
                        {
                            string item = Written.CorrectAnswers[j];
                            xw.WriteStartElement("item");
                            xw.WriteStartElement("key");
                            // The key text is the number 65 + j written in decimal, so answers are
                            // keyed 65, 66, 67 and so on.
                            xw.WriteElementString("char", "" + (65 + j));
                            xw.WriteEndElement();
                            xw.WriteStartElement("value");
                            xw.WriteStartElement("Answer");
                            xw.WriteElementString("TheAnswer", item);
                            xw.WriteElementString("IsCorrect", "true");
                            xw.WriteElementString("Selected", "false");
                            xw.WriteEndElement();//Answer
                            xw.WriteEndElement();
                            xw.WriteEndElement();
                        }
                    xw.WriteEndElement();
                }
                else if (quest.answerDetail is MultiChoice)
                {
                    MultiChoice MC = (quest.answerDetail as MultiChoice);
                    xw.WriteElementString("TheWrittenAnswer", String.Empty);
                    // A limit of one selection marks single-choice; any other limit marks multiple
                    // selections.
                    if (MC.MaxToSelect == 1)
                        xw.WriteElementString("QuestionType",
                        "TYPE_MULTIPLECHOICE_1");
                    else
                        xw.WriteElementString("QuestionType",
                            "TYPE_MULTIPLECHOICE_MANY");

                    xw.WriteStartElement("PossibleAnswers");
                    //possible answers
                    for (int j = 0; MC != null && j < MC.AnswerCount; j++)
                    {
                        examdata.client.examProperties.answers.Item item = MC.getAnswer(j);
                        xw.WriteStartElement("item");

                        xw.WriteStartElement("key");
                        xw.WriteElementString("char", "" + (65 + j));
                        xw.WriteEndElement();
                        xw.WriteStartElement("value");
                        xw.WriteStartElement("Answer");
                        xw.WriteElementString("TheAnswer", item.Text);
                        // Boolean text is lower-cased to "true" or "false".
                        string isAns = string.Format("{0}",
                            MC.CorrectAnswersContains(j)).ToLowerInvariant();
                        xw.WriteElementString("IsCorrect", isAns);
                        xw.WriteElementString("Selected", "false");
                        xw.WriteEndElement();//Answer
                        xw.WriteEndElement();
                        xw.WriteEndElement();
                    }
                    xw.WriteEndElement(); //PossibleAnswers
                }

                // The plain question text is placed in a RichTextBox to get its RTF form, which is
                // what TheQuestion carries.
                System.Windows.Forms.RichTextBox questRTB = new System.Windows.Forms.RichTextBox();
                questRTB.Text = quest.questionDetail.text;
                
                string questRTF = questRTB.Rtf;

                xw.WriteElementString("TheQuestion", questRTF);
                xw.WriteElementString("QuestionNumber", ""+(i+1));
                xw.WriteElementString("Pass", "false");
                xw.WriteEndElement();//Question
            }

            xw.WriteEndElement(); //Questions
            xw.WriteElementString("NumQuestionsCorrect", ""+-1);
            xw.WriteElementString("NumQuestionsPassed", "" + -1);
            xw.WriteEndElement();
            xw.Close();

            string strXml = st.ToString();
            
            return strXml;
        }

        internal string GetWholeExamToExport(uint examID)
        {
            string data = SendCommand("ReturnExamFile",
                    string.Format("{0}", examID));
            // The reply is xml\x02ips@port, and ips is comma-separated. A null reply gives null.
            if (data == null)
            {
                return null;
            }
            // The port here is the part after '@', because this reply was not split on '@' before
            // it arrived, unlike the SendExam arguments.
            string[] xmlExamandDownLoad = data.Split('\x02');
            string[] nameNport = xmlExamandDownLoad[1].Split('@');
            string[] ips = nameNport[0].Split(',');
            int port = int.Parse(nameNport[1]);

            ClientExamMassStore store = ClientExamMassStore.
                    PopulateFromXMLStr(this,
                        xmlExamandDownLoad[0], false);

            // Pulled into the receive folder, as the other pulls are: the teacher's own server
            // sends exam.dat from the send folder, and the receiver can't open that file for
            // writing while the server reads it, so the pull would wait out its whole time.
            FilePull(port, ips, StaticValues.FileRecvPath + "exam.dat");
            store.getFileStore().PopulateFromBinFile(StaticValues.FileRecvPath + "exam.dat");

            // The stand-alone folder is removed with its contents and recreated, so it holds only
            // this exam's store and files.
            if (Directory.Exists(StaticValues.StandAloneMassStoreDir))
                Directory.Delete(StaticValues.StandAloneMassStoreDir, true);

            Directory.CreateDirectory(StaticValues.StandAloneMassStoreDir);

            store.SaveNow(
                StaticValues.StandAloneMassStoreDir +
                StaticValues.MassStoreFileName);

            ((ClientFileStore)store.getFileStore()).SaveNow(
                StaticValues.StandAloneMassStoreDir +
                StaticValues.FileStoreName +
                ExamConstVariables.taltetraExamFileStoreExt);

            return StaticValues.StandAloneMassStoreDir;
        }

        private delegate string delControlString(Control parent, string command, string filter);

        #region ImpersonateResult
        public event EventHandler ImpersonateDialog;

        public string ImpersonateResultStr = null;
        public WindowsImpersonationContext ImpersonateContext = null;

        /// <summary>
        /// Shows an open, save or folder dialog on the parent's thread; Invoke blocks the caller
        /// until the dialog closes. Unknown commands and cancelled dialogs give null, and for
        /// folders the filter text becomes the dialog's description.
        /// </summary>
        public static string showFileDialog(Control parent, string command, string filter)
        {
            if (parent.InvokeRequired)
            {   //call yourself back on the gui thread
                return (string)parent.Invoke(
                    new delControlString(showFileDialog), //return type & name
                    new object[] { parent, command, filter });    //parameters
            }
            switch (command)
            {
                
                case "User_Open":
                    OpenFileDialog fileDlg = new OpenFileDialog();
                    fileDlg.Filter = filter;
                    if (fileDlg.ShowDialog(parent) == DialogResult.OK)
                    {
                        return (fileDlg.FileName);
                    }
                    break;
                case "User_Save":
                    SaveFileDialog fileDlg2 = new SaveFileDialog();
                    fileDlg2.Filter = filter;
                    if (fileDlg2.ShowDialog(parent) == DialogResult.OK)
                    {
                        return (fileDlg2.FileName);
                    }
                    break;
                case "User_SelectFolder":
                    
                    FolderBrowserDialog folDlg3 = new FolderBrowserDialog();
                    folDlg3.ShowNewFolderButton = true;
                    folDlg3.RootFolder = Environment.SpecialFolder.MyComputer;
                    folDlg3.Description = filter;
                    if (folDlg3.ShowDialog(parent) == DialogResult.OK)
                    {
                        return folDlg3.SelectedPath;
                    }
                    break;
            }
            return (null);
        }

        /// <summary>
        /// ImpersonateDialog handlers get the argument array as sender and are expected to fill
        /// ImpersonateResultStr or ImpersonateContext before returning. The stored value is then
        /// returned and cleared, so each value is handed out once. obj[0] must be a string; other
        /// command names return null.
        /// </summary>
        public object Impersonate(params object[] obj)
        {
            if (ImpersonateDialog != null)
                ImpersonateDialog(obj, EventArgs.Empty);

            if (teacherClient != null)
                bringteachertofront();

            // A taker window that has closed stays referenced until the next exam replaces it.
            if (takerClient != null && !takerClient.IsDisposed)
                bringstudenttofront();

            if (_feedbackctl != null)
                bringfeedbacktofront();

            object tempVal = null;

            switch ((string)obj[0])
            {
                case "User_Open":
                case "User_Run":
                case "User_Save":
                case "User_SelectFolder":
                case "User_ImpDown":
                    tempVal = this.ImpersonateResultStr;
                    this.ImpersonateResultStr = null;
                    break;

                // These spellings must match what imperosonateIfneeded and unimperosonateIfneeded
                // send.
                case "Imperosonate":
                    tempVal = this.ImpersonateContext;
                    this.ImpersonateContext = null;
                    break;
                case "UnImperosonate":
                    tempVal = this.ImpersonateContext;
                    this.ImpersonateContext = null;
                    break;
            }

            return tempVal;
        }
        #endregion ImpersonateResult

        #region bring wind to front stuff
        private delegate void delEmpty();

        /// <summary>
        /// Invoke blocks until the activation has run on the window's thread.
        /// </summary>
        private void bringteachertofront()
        {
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
            if (_feedbackctl.InvokeRequired)
            {
                _feedbackctl.Invoke(new delEmpty(bringfeedbacktofront));
                return;
            }

            // The feedback control may not sit on a form, in which case nothing is activated.
            if (_feedbackctl.ParentForm != null)
                _feedbackctl.ParentForm.Activate();
        }
        #endregion

        public delegate string delLanguageString(string str);

        /// <summary>
        /// With several handlers attached, GetPhrase returns the last one's result.
        /// </summary>
        public event delLanguageString LanguagePhrase;

        internal string GetPhrase(string p)
        {
            if (LanguagePhrase != null)
                return (LanguagePhrase(p));

            return (p);
        }

        /// <summary>
        /// Returns the impersonation context handed out by the shell, or null without a shell; pass
        /// it to unimperosonateIfneeded afterwards.
        /// </summary>
        internal static object imperosonateIfneeded()
        {
            if (ClientShell.staticClientShell !=null)
                return ClientShell.staticClientShell.Impersonate(
                    new object[] { "Imperosonate" });

            return (null);                    
        }

        /// <summary>
        /// The context reaches ImpersonateDialog handlers as the second element of the sender
        /// array; Impersonate itself reads only the first element.
        /// </summary>
        internal static void unimperosonateIfneeded(object impersonateContext)
        {
            if (impersonateContext !=null && ClientShell.staticClientShell != null)
                ClientShell.staticClientShell.Impersonate(
                    new object[] { "UnImperosonate", impersonateContext });
        }
    }
}
