/*
 * Receives '@'-delimited command strings from clients, runs each against the shared
 * ServerExamMassStore singleton and its ServerFileStore, and returns the serialized reply.
 * ExamCommand splits the command name from its arguments and hands them to InternalCommand, which
 * switches on the name and calls the private helpers. Those helpers take the mass store's lockObj,
 * and the file store's lockObj where files are touched, always mass store before file store. Every
 * command restarts a one-shot discard timer. If no command arrives before it fires, the mass store
 * is reset, the send and receive folders are deleted and discardMe subscribers are notified.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using examdata.client;
using examdata.client.examProperties;
using stores;
using System.Xml.Serialization;
using utils;
using examdata;
using System.IO;
using System.Xml;
using System.Runtime.Remoting.Messaging;
using System.Timers;
using System.Drawing;
using serverstores;


namespace ServerExam
{
    /// <summary>
    /// Holds no store data of its own: all exam, question, grade and file state is read from the
    /// ServerExamMassStore singleton on each call, so several shells see the same data.
    /// </summary>
    public class ServerShell : ExamData.AbstractShell, IDisposable
    {
        /// <summary>
        /// Position of the command name in the '@'-split array; argsInd below is where the
        /// arguments start.
        /// </summary>
        private const int commandInd = 0;
        private const int argsInd = 1;
        /// <summary>
        /// Null until the first ExamCommand finishes; discardTimer_Elapsed tears it down and sets
        /// it back to null, so the next command builds a fresh one.
        /// </summary>
        private System.Timers.Timer discardTimer = null;
        /// <summary>
        /// Backing delegate for discardMe, changed only through the compare-exchange loops in the
        /// accessors and invoked from discardTimer_Elapsed.
        /// </summary>
        private EventHandler discardMeHandler;
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Raised with a null sender and null args once the discard timer has emptied the server
        /// side.
        /// </summary>
        public event EventHandler discardMe
        {
            add
            {
                // Lock-free add: read the current delegate, build the combined one, and publish it
                // only if no other thread replaced the field in between.
                EventHandler previous;
                EventHandler current = this.discardMeHandler;
                do
                {
                    previous = current;
                    EventHandler updated = (EventHandler)Delegate.Combine(previous, value);
                    // CompareExchange returns the field's value before the swap; if it differs
                    // from previous, another thread won the race and the loop retries from that
                    // newer delegate.
                    current = Interlocked.CompareExchange<EventHandler>(ref this.discardMeHandler, updated, previous);
                }
                while (current != previous);
            }
            remove
            {
                EventHandler previous;
                EventHandler current = this.discardMeHandler;
                do
                {
                    previous = current;
                    // Delegate.Remove yields null once the last handler is removed, which is what
                    // the null check before raising the event relies on.
                    EventHandler updated = (EventHandler)Delegate.Remove(previous, value);
                    current = Interlocked.CompareExchange<EventHandler>(ref this.discardMeHandler, updated, previous);
                }
                while (current != previous);
            }
        }

        /// <summary>
        /// creates the folders used to send and receive files
        /// </summary>
        public ServerShell()
            : base()
        {
            // InitializeComponent is empty, so construction amounts to making sure the two
            // transfer folders exist.
            InitializeComponent();
            // Both folders are deleted again by discardTimer_Elapsed; GetFileById re-creates the
            // send folder on demand, but this constructor is the only place the receive folder is
            // created.
            if (!Directory.Exists(StaticValues.FileSendPath))
            {
                Directory.CreateDirectory(StaticValues.FileSendPath);
            }
            if (!Directory.Exists(StaticValues.FileRecvPath))
            {
                Directory.CreateDirectory(StaticValues.FileRecvPath);
            }
        }
        /// <summary>
        /// ExamCommand receives the commands marshalled from the client 
        /// commands and args are packaged in a string like: 
        /// Command@argument1@argument2@...argumentN
        /// </summary>
        /// <param name="szCommand"></param>
        /// <returns></returns>
        public string ExamCommand(string szCommand)
        {
            Log.LogMessage("Exam.server.shell", LogLevel.FUNCTION_TRACE, "ExamCommand={0}", szCommand);
            // For example "GetQuest@5" splits into ["GetQuest", "5"], and "GetMassStore" with no
            // '@' splits into the single element ["GetMassStore"].
            String[] commandsAndArguments = szCommand.Split(new char[] { '@' });	
            String result = null;
            try
            {
                if (commandsAndArguments.Length > 0)
                {
                    // Stopping the timer keeps the discard from firing, and wiping the stores,
                    // while a command is being served.
                    if (this.discardTimer != null)
                    {
                        this.discardTimer.Stop();
                    }
                    String commandName = commandsAndArguments[commandInd];
                    String[] arguments = null;
                    string args = null;
                    string res = null;
                    // With arguments, InternalCommand gets an explicit array; without, it gets an
                    // empty params array, so cases that read args[0] throw and are caught below.
                    if (commandsAndArguments.Length > 1)
                    {
                        arguments = new String[commandsAndArguments.Length - 1];
                        //take all but the command into the args array 
                        try
                        {
                            // Copies elements 1..n-1 of the split array, so "GetQuest@5" yields
                            // arguments = ["5"].
                            System.Array.ConstrainedCopy(commandsAndArguments, argsInd, arguments, 0, commandsAndArguments.Length - 1);
                        }
                        catch (Exception e)
                        {
                            Log.LogMessage("exam.server.shell", LogLevel.FUNCTION_TRACE, "exception in Command constrainedCopy error={0}", e);
                        }               
                        args = InternalCommand(commandName, arguments);
                        // A null from InternalCommand is returned as is; this early return also
                        // skips the timer restart below, so the timer stays stopped until a later
                        // command gets that far.
                        if (args == null)
                        {
                            return null;
                        }
                        else
                        {
                            // The reply echoes the command name, then the char 1 separator, then
                            // the payload, e.g. "AddExam" + (char)1 + "42".
                            result = string.Format("{0}{1}{2}", commandName, (char)01, args);
                        }
                    }
                    else
                    {
                        res = InternalCommand(commandName);
                        if (res == null)
                        {
                            return (null);
                        }
                        else
                        {
                            result = string.Format("{0}{1}{2}", commandName, (char)01, res);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Log.LogMessage("Exam.server.shell", LogLevel.DEBUG_MESSAGE,
                    "Exception in exam command={0}", e.ToString());
            }
            // Built lazily on the first command and again after each discard; AutoReset false
            // means one Elapsed per Start.
            if (this.discardTimer == null)
            {
                this.discardTimer = new System.Timers.Timer();
                this.discardTimer.Elapsed += new ElapsedEventHandler(discardTimer_Elapsed);
                this.discardTimer.AutoReset = false;
                // Ten minutes; AutoReset is false, so the timer fires once per restart, and every
                // command restarts it from zero.
                this.discardTimer.Interval = StaticValues.ServerDiscardInterval;
            }
            Log.LogMessage("Exam.server.shell", utils.LogLevel.DEBUG_MESSAGE, "Start discard timer time={0} interval={1}", DateTime.Now.ToLongTimeString(), this.discardTimer.Interval);
            // Start after Stop begins a new interval, so the discard only fires after
            // ServerDiscardInterval with no completed command.
            this.discardTimer.Start();
            string ms = "";
            // Only the log line is shortened: a 100-character result logs its first 29 characters,
            // while the full result is returned.
            if (result == null || result.Length < 30)
            {
                ms = result;
            }
            else
            {
                ms = result.Substring(0, 29);
            }

            Log.LogMessage("Exam.server.shell", utils.LogLevel.FUNCTION_TRACE, "{0} returning={1}", szCommand, ms);

            return result;
        }

      

        /// <summary>
        /// Fires on a timer thread, concurrently with any command in progress on other threads,
        /// hence the three nested locks.
        /// </summary>
        void discardTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            Log.LogMessage("exam.server.shell", LogLevel.DEBUG_MESSAGE, "discard timer elapsed time={0}", DateTime.Now.ToLongTimeString());
            // Lock order is the static lock, then the mass store's lockObj, then the file store's
            // lockObj; the mass-before-file order matches ChangeStoreLocation and
            // DeployExamWithID.
            lock(serverstores.ServerExamMassStore.lockObjStatic)
            {
                ServerExamMassStore massStore = ServerExamMassStore.getServerExamMassStore();
                ServerFileStore fs = (ServerFileStore)(massStore.getFileStore());
                lock (massStore.lockObj)
                {
                    lock (fs.lockObj)
                    {
                        // The store is reset while its locks are still held, so no command can
                        // observe a half-cleared store.
                        ServerExamMassStore.resetMassStore();
                        // Folder deletion failures are swallowed so the timer teardown and the
                        // discardMe notification below still run.
                        try
                        {
                            if (Directory.Exists(StaticValues.FileRecvPath))
                            {
                                Directory.Delete(StaticValues.FileRecvPath, true);
                            }
                            if (Directory.Exists(StaticValues.FileSendPath))
                            {
                                Directory.Delete(StaticValues.FileSendPath, true);
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
                // Unsubscribing and closing the timer and setting the field to null makes the next
                // ExamCommand build a new timer rather than reuse this one.
                discardTimer.Stop();
                discardTimer.Elapsed -= discardTimer_Elapsed;
                discardTimer.Close();
                discardTimer = null;
                fs = null;
                massStore = null;
                // The local references to the old stores were cleared just above, so this
                // collection can reclaim the store objects that were reset.
                GC.Collect();
                // Subscribers are told the shell is empty only after the stores and folders are
                // gone.
                if (discardMeHandler != null)
                {
                    discardMeHandler(null, null);
                }
                Log.LogMessage("exam.server.shell", LogLevel.DEBUG_MESSAGE, "server side should be empty now");
                
            }

        }

        /// <summary>
        /// Here's where most of the event dispath takes part
        /// 
        /// also the path where user for which all generated commands occur
        /// </summary>
        /// <param name="szCommand"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public string InternalCommand(string szCommand, params string[] args)
        {
            // A null return means no reply payload: unknown commands, unparsable ids and the
            // update commands all end at the final return null, which ExamCommand passes straight
            // back.
            switch (szCommand)
            {
                case "GetMassStore":
                    
                    return GetMassStoreNoFileStore();

                // args[0] is read without a length check here and in several cases below; a
                // missing argument throws and ExamCommand turns that into a null reply.
                case "GetFile":
                    uint FileId;
                    if (uint.TryParse(args[0], out FileId))
                    {
                        return GetFileById(FileId);
                    }
                    break;
                // Returns the DeployExamWithID string unwrapped, whereas DeployExam below prefixes
                // it for the SendExam message.
                case "ReturnExamFile":
                    if (args.Length > 0)
                    {
                        uint examId;
                        if (uint.TryParse(args[0], out examId))
                        {
                            string examXML = this.DeployExamWithID(examId);                   
                            return examXML;
                        }
                    }
                    break;
                case "DeployExam":
                    if (args.Length > 0)
                    {
                        uint examId;
                        if (uint.TryParse(args[0], out examId))
                        {
                            string examXML = this.DeployExamWithID(examId);
                            // For exam 7 this yields "SendExam@7@" followed by the escaped store
                            // XML, the char 2 separator and the file share fields.
                            return string.Format("{0}{1}{2}{3}{4}", "SendExam", '@', examId, '@', examXML);                        
                        }
                    }
                    break;
                case "SendToStatusClient":
                    
                    if (args.Length > 0)
                    {
                        // Re-joins the arguments unchanged: "SendToStatusClient@a@b" returns
                        // "SendToStatusClient@a@b", which ExamCommand then prefixes with the
                        // command name and char 1.
                        return string.Format("{0}{1}{2}", "SendToStatusClient", '@', string.Join("@", args));
                    }
     
                    break;

                case "AddGradeScheme":
                    // Each Add case creates an empty item in the store and returns its new id as
                    // text, e.g. "42".
                    return "" + AddGradeScheme();
                    
                case "AddExam":
                    return "" + AddExam();

                case "AddQuestion":
                    return "" + AddQuestion();                    

                /*
                 * CMD_updateQuesion@<msgId, string> portion of Update command from Serialization routines
                 */
                case "updateQuesion":
                    // args[1] holds only the text up to the next '@', since ExamCommand splits on
                    // every '@', so the serialized question must not contain a raw '@'.
                    uint ind;

                    if (uint.TryParse(args[0], out  ind))
                        this.UpdateQuestion(ind, args[1]);
                    break;  // when we break we send a null string confirming the message is received
                /*
                 * CMD_updateExam@<msgId, string> portion of Update command for Exam Serialization
                 */
                case "updateExam":
                    uint ind1;

                    // Same argument layout and '@' restriction as updateQuesion, but the XML is
                    // read as an ExamDetail.
                    if (uint.TryParse(args[0], out  ind1))
                        this.UpdateExam(ind1, args[1]);
                    break;  // when we break we send a null string confirming the message is received

                /*
                 * update CMD_updateGrade@<msgId, string> 
                 */
                case "updateGrade":
                    uint ind2;

                    // Same layout again, with the XML read as a GradingScheme.
                    if (uint.TryParse(args[0], out  ind2))
                        this.UpdateGrade(ind2, args[1]);
                    break;  // when we break we send a null string confirming the message is received
                
                /*
                 * case of file update
                 */
                case "updateFile":

                    uint FileInd;

                    // Argument layout: id, receive file name (ext), comma-separated server file
                    // list, port, name, attachment type and the value passed on as szAssocEx.
                    if (uint.TryParse(args[0], out FileInd))
                    {
                        //get command params 
                        string ext = args[1];
                        string server_file = args[2];
                        string sz_portToUse = args[3];
                        string Name = args[4];
                        string attType = args[5];
                        string szAssocEx = args[6];

                        //pull the chunked file.dat
                        try
                        {
                            // Throws ArgumentException if the name points outside the receive
                            // folder; the catch below logs it and the case still returns null.
                            string recvPath = GetRecvFilePath(ext);
                            Log.LogMessage("exam.server.shell", LogLevel.FUNCTION_TRACE, "filePull");
                            // Pulls the listed parts over the given port into recvPath; int.Parse
                            // throws on a non-numeric port, which the same catch absorbs.
                            FilePull(int.Parse(sz_portToUse), server_file.Split(new char[] { ',' }), recvPath);
                            Log.LogMessage("exam.server.shell", LogLevel.FUNCTION_TRACE, "updatefromdat");
                            //update File
                            AttachmentItem item = ((ServerFileStore)(ServerExamMassStore.getServerExamMassStore().getFileStore())).UpdateFileFromDat(FileInd, recvPath, Name, attType, szAssocEx);
                            Log.LogMessage("exam.server.shell", LogLevel.FUNCTION_TRACE, "updatefile finished");
                            ((ServerFileStore)(ServerExamMassStore.getServerExamMassStore().getFileStore())).updateFile(item.GetID(), item);
                            //falls to bottom for break
                        }
                        catch (Exception e)
                        {
                            Log.LogMessage("exam.server.shell", LogLevel.FUNCTION_TRACE,
                                "updatefile error on filepull or updatefrom dat ex={0}", e.ToString());
                        }
                    }

                    break;  // when we break we send a null string confirming the message is received

                case "GetFileKeys":
                    return GetFileKeys();

                case "GetThmb":
                    // args[0] is a delimited list of file ids; the reply is the matching
                    // thumbnails encoded by SerializeHelper.
                    List<Image> lthb = GetThumbNails(SerializeHelper.getuintListFromDelimitedString(args[0]).ToArray());
                    return SerializeHelper.getImageListAsString(lthb);
   
                case "CMD_GetSummaryFilesOfType":
                    int iType;
                    if (int.TryParse(args[0], out iType))
                    {
                        // iType is passed unchecked to the file store, and the reply is its
                        // id-to-summary dictionary flattened by SerializeHelper.
                        return GetSummaryXMLOfType(iType);
                    }
                    break;


                case "GetQuest":
                    uint index;
                    if (!uint.TryParse(args[0], out index))
                    {
                        break;       /* failed to populate item, oh well! */
                    }
                    return getQuestionById(index);
                case "GetExam":
                    uint index1;
                    if (!uint.TryParse(args[0], out index1))
                    {
                        break;       /* failed to populate item, oh well! */
                    }
                    return getExamById(index1);
                case "GetDeployXML":
                    if (args.Length > 0)
                    {
                        uint examId;
                        if (uint.TryParse(args[0], out examId))
                        {
                            // Unlike DeployExam, this builds only the deployable store's XML: no
                            // exam.dat is written or sent and '@' is not escaped.
                            ServerExamMassStore examStoreDeployable = ServerExamMassStore.getNewExamMassStore();
                            ServerExamMassStore fullStore = ServerExamMassStore.getServerExamMassStore();
                            // The whole copy and serialization run under the mass store lock, so
                            // the exam cannot change while being copied.
                            lock (fullStore.lockObj)
                            {
                                examStoreDeployable.CopyNextIDs(fullStore);
                                examStoreDeployable.CopyWholeExam(fullStore.getExam(examId));
                                return utils.XMLSerialize.StringSerialize(examStoreDeployable, typeof(ServerExamMassStore), false, false);
                            }
                        }
                    }
                    break;
                case "isExamIPADCompatible":
                    if (args.Length > 0)
                    {
                        uint examId;
                        if (uint.TryParse(args[0], out examId))
                        {
                            ServerExamMassStore fullStore = ServerExamMassStore.getServerExamMassStore();
                            lock (fullStore.lockObj)
                            {
                                // Concatenation with "" gives "True" or "False"; a missing or
                                // unparsable id gives "False" through the return below.
                                return "" + isExamIpadCompatable(fullStore.getExam(examId));
                            }
                        }                    
                    }
                    return ("" + false);
                case "GetGrade":
                    {
                        uint ind5;
                        if (!uint.TryParse(args[0], out ind5))
                        {
                            break;       /* failed to populate item, oh well! */
                        }
                        return getGradeById(ind5);
                    }
                case "CancelFile":
                    // Only sets the flag and replies null; an AddFile that checks the flag
                    // afterwards clears it and returns "-1".
                    this.cancelAddFile = true;
                    break;
                /*
                 * case of file add (teacher)
                 */
                case "AddFile":

                    uint FileInd1;

                    // Argument layout differs from updateFile: id, receive file name, server file
                    // list, port, attachment type, client path and original file name.
                    if (uint.TryParse(args[0], out FileInd1))
                    {
                        //get command params 
                        string ext = args[1];
                        string server_file = args[2];
                        string sz_portToUse = args[3];
                        string t_att = args[4];
                        string clientOSFilePath = args[5];
                        string origOSfileName = args[6];
                        

                        //pull the chunked file.dat
                        try
                        {
                            // The flag is checked before the pull, after the pull and after the
                            // item is built; whichever check sees it set resets it and returns
                            // "-1" without adding anything.
                            if (this.cancelAddFile)
                            {
                                this.cancelAddFile = false;
                                return "-1";
                            }
                            string recvPath = GetRecvFilePath(ext);
                            Log.LogMessage("exam.server.shell", LogLevel.FUNCTION_TRACE, "filePull");
                            FilePull(int.Parse(sz_portToUse), server_file.Split(new char[] { ',' }), recvPath);

                            if (this.cancelAddFile)
                            {
                                this.cancelAddFile = false;
                                return "-1";
                            }
                            Log.LogMessage("exam.server.shell", LogLevel.FUNCTION_TRACE, "updatefromdat");
                            //update File
                            AttachmentItem item = ((ServerFileStore)(ServerExamMassStore.getServerExamMassStore().getFileStore())).UpdateFileFromDat(FileInd1, recvPath, t_att,
                                clientOSFilePath, origOSfileName);
                            if (this.cancelAddFile)
                            {
                                this.cancelAddFile = false;
                                return "-1";
                            }
                            Log.LogMessage("exam.server.shell", LogLevel.FUNCTION_TRACE, "updatefile finished");
                            //add actual file instad of update on an file not in store
                            return string.Format("{0}", ((ServerFileStore)(ServerExamMassStore.getServerExamMassStore().getFileStore())).addFile(item).GetID());
                        }
                        catch (Exception e)
                        {
                            Log.LogMessage("exam.server.shell", LogLevel.FUNCTION_TRACE,
                                "updatefile error on filepull or updatefrom dat ex={0}", e.ToString());
                        }
                    }

                    break;  // when we break we send a null string confirming the message is received

                case "GetGradingSummary":
                    return GetGradingSchemeSummaryList();

                case "GetExamSum":
                    return GetExamSummaryList();

                case "RemQ":
                    uint RQIndex;
                    // Unlike GetQuest, a bad id here returns "False" instead of null; the removal
                    // result text comes from the store.
                    if (!uint.TryParse(args[0], out RQIndex))
                        return bool.FalseString;       /* failed to populate item, oh well! */
                    return removeQuestionById(RQIndex);

                case "RemEx":
                    uint REIndex;
                    if (!uint.TryParse(args[0], out REIndex))
                        return bool.FalseString;       /* failed to populate item, oh well! */
                    return removeExamById(REIndex);

                case "RemGr":
                    uint RGIndex;
                    if (!uint.TryParse(args[0], out RGIndex))
                        return bool.FalseString;       /* failed to populate item, oh well! */
                    return removeGradeById(RGIndex);


                case "ServerContainsFile":
                    uint RIndex;
                    // Replies "True" if any question of any exam references the file id, otherwise
                    // "False".
                    if (!uint.TryParse(args[0], out RIndex))
                        return bool.FalseString;       /* failed to populate item, oh well! */
                    return serverContainsFile(RIndex);

 
                case "RemoveFile":
                    uint RFIndex;
                    if (!uint.TryParse(args[0], out RFIndex))
                        return bool.FalseString;       /* failed to populate item, oh well! */
                    // Removal runs under the mass store lock, and the store's result is returned
                    // as its ToString text.
                    ServerExamMassStore examStore = ServerExamMassStore.getServerExamMassStore();
                    lock (examStore.lockObj)
                    {
                        return examStore.getFileStore().removeFile(RFIndex).ToString();
                    }
                default:
                    break;
            }
            return null;
        }

        /// <summary>
        /// Accepts only a name that stays strictly inside the receive folder and returns the
        /// receive path joined with it.
        /// </summary>
        private static string GetRecvFilePath(string name)
        {
            string recvBase = StaticValues.FileRecvPath;
            // An empty or null receive path falls back to the current directory for the
            // containment check only.
            string baseDir = Path.GetFullPath(string.IsNullOrEmpty(recvBase) ? Directory.GetCurrentDirectory() : recvBase);
            if (!baseDir.EndsWith("" + Path.DirectorySeparatorChar))
            {
                baseDir = baseDir + Path.DirectorySeparatorChar;
            }
            // Precedence makes the condition (recvBase + name) == recvBase, true only for an empty
            // name; otherwise the Substring strips recvBase again and leaves just name to combine
            // with baseDir.
            string fullPath = Path.GetFullPath(Path.Combine(baseDir, recvBase + name == recvBase ? "" : (recvBase + name).Substring((recvBase ?? "").Length)));
            // With recvBase "C:\\recv\\", "a.dat" resolves to "C:\\recv\\a.dat" and passes, while
            // "..\\x" resolves to "C:\\x" and a rooted name replaces baseDir in Path.Combine; both
            // fail, as does an empty name.
            if (!fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) || fullPath.Length <= baseDir.Length)
            {
                throw new ArgumentException("file name is outside the receive folder", "name");
            }
            // The returned value is recvBase + name, not the normalized fullPath used for the
            // check.
            return recvBase + name;
        }

        private List<System.Drawing.Image> GetThumbNails(uint[] IDs)
        {
            return ServerExamMassStore.getServerExamMassStore().getFileStore().GetThumbnails(IDs);
        }

        private string removeQuestionById(uint idx)
        {
            return ServerExamMassStore.getServerExamMassStore().removeQuestion(idx);
        }

        private string removeExamById(uint idx)
        {
            return ServerExamMassStore.getServerExamMassStore().removeExam(idx);
        }

        private string removeGradeById(uint idx)
        {
            return ServerExamMassStore.getServerExamMassStore().removeGrade(idx);
        }

        /// <summary>
        /// Walks each exam's question ids and asks each question for the attachment; the first
        /// match returns early, still inside the lock.
        /// </summary>
        private string serverContainsFile(uint idx)
        {
            ServerExamMassStore examStore = ServerExamMassStore.getServerExamMassStore();
            lock (examStore.lockObj)
            {
                List<ExamDetail> exams = examStore.GetExamList();
                foreach(ExamDetail aExam in exams)
                {
                    foreach(uint qID in aExam.questionsStoreIndexIds)
                    {
                        if (examStore.getQuestion(qID).containsAttachmentID(idx))
                        {
                            return bool.TrueString;
                        }
                    }
                }
            }
            return bool.FalseString;

        }

        /// <summary>
        /// Copies the store's key array into a list because SerializeHelper's delimiter routine
        /// takes a List.
        /// </summary>
        private string GetFileKeys()
        {
            uint[] keys =  ServerExamMassStore.getServerExamMassStore().getFileStore().GetKeys();
            List<uint> keyList = new List<uint>(keys);
            return SerializeHelper.getDelimitedStringFromuintList(keyList);
        }

        private string GetSummaryXMLOfType(int iType)
        {
            Dictionary<uint,string> type_sums = ServerExamMassStore.getServerExamMassStore().getFileStore().GetSummaryXMLOfType(iType);
            return SerializeHelper.getstringFROM_Dct_uint_string(type_sums);
        }


        /// <summary>
        /// Rows are joined with the 0x1E character and fields with '©', then the text is
        /// Base64-encoded from UTF-8 so those characters survive the transport.
        /// </summary>
        private string GetGradingSchemeSummaryList()
        {
            /*
             * every list row will be result of id + © + title
             */

            StringBuilder gradeSystems = new StringBuilder();

            ServerExamMassStore examStore = ServerExamMassStore.getServerExamMassStore();
            lock (examStore.lockObj)
            {
                List<GradingScheme> gradingSchemes = examStore.getListSchemes();

                foreach (GradingScheme gs in gradingSchemes)
                {
                    if (gradeSystems.Length != 0)
                    {
                        gradeSystems.Append('\u001E');
                    }
                    // Schemes 3 "Pass" and 5 "Letters" give "3©Pass", then 0x1E, then "5©Letters"
                    // before encoding; an empty list encodes to "".
                    gradeSystems.Append(gs.GetID());
                    gradeSystems.Append('©');
                    gradeSystems.Append(gs.Name);

                }
            }
            string msgRet = gradeSystems.ToString();
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(msgRet));

        }

        /// <summary>
        /// Same row and field separators and encoding as the grading list, with five fields per
        /// exam.
        /// </summary>
        private string GetExamSummaryList()
        {
            StringBuilder gradeSystems = new StringBuilder();

            ServerExamMassStore examStore = ServerExamMassStore.getServerExamMassStore();
            lock (examStore.lockObj)
            {
                List<ExamDetail> exams = examStore.GetExamList();
                foreach (ExamDetail exam in exams)
                {
                    if (gradeSystems.Length != 0)
                    {
                        gradeSystems.Append('\u001E');
                    }
                    gradeSystems.Append(exam.GetID());
                    gradeSystems.Append('©');
                    gradeSystems.Append(exam.Name);
                    gradeSystems.Append('©');
                    // An exam is marked "Deployable" only when validate() returns OK.
                    gradeSystems.Append(exam.validate() == ValidateResult.OK ? "Deployable" : "NotDeployable");
                    gradeSystems.Append('©');
                    gradeSystems.Append(isExamIpadCompatable(exam));
                    gradeSystems.Append('©');
                    gradeSystems.Append(exam.TeacherUserName);
                }
            }
            string msgRet = gradeSystems.ToString();
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(msgRet));
        }

        /// <summary>
        /// A finished exam is never compatible; otherwise every question must have an Essay answer,
        /// or a MultiChoice answer that is not also a HotSpot.
        /// </summary>
        private bool isExamIpadCompatable(ExamDetail exam)
        {
            if (exam.IsExamFinished)
            {
                return false;
            }
            // An exam with no questions falls through the loop and counts as compatible.
            for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
            {
                Question aq = exam.GetQuestionByIndexInThisExam(i);

                if (!(aq.answerDetail is examdata.client.examProperties.answers.Essay ))
                {
                    if ((!(aq.answerDetail is examdata.client.examProperties.answers.MultiChoice)) || (aq.answerDetail is examdata.client.examProperties.answers.HotSpot))
                    {
                        return false;
                    }
                }               
            }
            return true;
        }


        /// <summary>
        /// force save is used for shutdown 
        /// </summary>
        public void ForceSave()
        {
            // Takes no locks itself; the store methods decide whether a write is needed.
            ServerExamMassStore massStore = ServerExamMassStore.getServerExamMassStore();
            massStore.ForceSerializeIfNeeded();
            ((ServerFileStore)(massStore.getFileStore())).ForceSerializeIfNeeded();
        }

        /// <summary>
        /// attempt to change the store location of the stores
        /// lock them down
        /// save them in the current locations
        /// update static values to the new location
        /// </summary>
        /// <param name="newLocation"></param>
        /// <returns>success or failure</returns>
        public bool ChangeStoreLocation(string newLocation)
        {
            Log.LogMessage("exam.server.shell", LogLevel.WARNING_MESSAGE,
                "STORELOCATION - change resource location new location={0}", newLocation);
            // Locks mass store then file store, the same order as the discard timer, so the whole
            // move runs with both stores held.
            ServerExamMassStore thes = ServerExamMassStore.getServerExamMassStore();
            ServerFileStore files = (ServerFileStore)(thes.getFileStore());
            lock (thes.lockObj)
            {
                lock (files.lockObj)
                {
                    Log.LogMessage("exam.server.shell", LogLevel.WARNING_MESSAGE,
                        "STORELOCATION - save to old location mass={0} file={1}",
                        StaticValues.MassStoreFile, StaticValues.FileStoreDirectory);
                    // Saving before any static path changes writes the current data to the old
                    // location, so it is intact even if the move fails.
                    thes.lockStoreAndSaveNow();
                    files.lockStoreAndSaveNow();
                    string oldLocation = StaticValues.StoresSaveLocation;
                    string oldMass = StaticValues.MassStoreFile;
                    string oldFile = StaticValues.FileStoreDirectory;

                    
                    try
                    {
                        
                        if (!Directory.Exists(newLocation))
                        {
                            Directory.CreateDirectory(newLocation);
                        }
                        Log.LogMessage("exam.server.massstore", LogLevel.WARNING_MESSAGE,
                "STORELOCATION - newlocation valid");
                
                        // Repoints the static paths first so the two saves below write to the new
                        // location.
                        SetStoreLocation(newLocation);
                        Log.LogMessage("exam.server.massstore", LogLevel.WARNING_MESSAGE,
                        "STORELOCATION - save to newlocation");
                        thes.lockStoreAndSaveNow();
                        files.lockStoreAndSaveNow();

                        return true;
                    }
                    catch (Exception e)
                    {
                        Log.LogMessage("exam.server.massstore", LogLevel.WARNING_MESSAGE,
                            "STORELOCATION - exception with new location, old restored to={0} ex={1}",
                            oldLocation, e.ToString());
                        // The old paths are restored and saved again, then both stores are reset
                        // so they are rebuilt from the old location on next use.
                        StaticValues.StoresSaveLocation = oldLocation;
                        StaticValues.MassStoreFile = oldMass;
                        StaticValues.FileStoreDirectory = oldFile;

                        thes.lockStoreAndSaveNow();
                        files.lockStoreAndSaveNow();

                        thes.resetFileStore();
                        ServerExamMassStore.resetMassStore();

                        return false;
                    }
                }
            }
        }


        /**
         * sets the savelocation and fixes it up to contain nessesary file delimiters 
         * **/
        public void SetStoreLocation(string savedLocation)
        {
            // "D:\\data" becomes "D:\\data\\", so the file names below append cleanly; a path that
            // already ends with the separator is kept as is.
            if (!savedLocation.EndsWith("" + Path.DirectorySeparatorChar))
            {
                savedLocation = savedLocation + Path.DirectorySeparatorChar;
            }
            StaticValues.StoresSaveLocation = savedLocation;
            StaticValues.MassStoreFile = StaticValues.StoresSaveLocation + StaticValues.MassStoreFileName;
            StaticValues.FileStoreDirectory = StaticValues.StoresSaveLocation + StaticValues.FileStoreName;

            Log.LogMessage("exam.server.shell", LogLevel.WARNING_MESSAGE,
                "storelocation set to={0} mass={1}", savedLocation, StaticValues.MassStoreFile);
        }


        /// <summary>
        /// given an new serialized xml question store at curInd
        /// </summary>
        /// <param name="curInd"></param>
        /// <param name="questStr"></param>
        private void UpdateQuestion(uint curInd, string questStr)
        {

            StringReader sr = new StringReader(questStr);
            XmlTextReader xr = new XmlTextReader(sr);
            // A null resolver stops the reader from fetching external DTDs or entities named in
            // the client's XML.
            xr.XmlResolver = null;
            // The question is built from the XML against the singleton store and then replaces
            // whatever is at curInd; no lock is taken here.
            Question q = new Question(ServerExamMassStore.getServerExamMassStore(), xr);
            ServerExamMassStore.getServerExamMassStore().updateQuestion(curInd, q);

        }

        /// <summary>
        /// update the grade scheme with a new xml serialized grade scheme
        /// </summary>
        /// <param name="curInd"></param>
        /// <param name="gradeStr"></param>
        private void UpdateGrade(uint curInd, string gradeStr)
        {
            StringReader sr = new StringReader(gradeStr);
            XmlTextReader xr = new XmlTextReader(sr);
            xr.XmlResolver = null;
            // Same pattern as UpdateQuestion, for a grading scheme.
            GradingScheme q = new GradingScheme(ServerExamMassStore.getServerExamMassStore(), xr);
            ServerExamMassStore.getServerExamMassStore().updateGrade(curInd,q);
        }

        /**
         * updateExam
         */
        private void UpdateExam(uint curInd, string examStr)
        {
            StringReader sr = new StringReader(examStr);
            XmlTextReader xr = new XmlTextReader(sr);
            xr.XmlResolver = null;
            // Same pattern as UpdateQuestion, for an exam.
            ExamDetail q = new ExamDetail(ServerExamMassStore.getServerExamMassStore(), xr);
            ServerExamMassStore.getServerExamMassStore().updateExam(curInd, q);
        }

        /// <summary>
        /// Gets the specified grading scheme based on its index.
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        private string getGradeById(uint index)
        {
            StringWriter xbuf = new StringWriter();
            XmlWriter xw = System.Xml.XmlWriter.Create(xbuf);

            // Only the lookup and serialization are locked; a missing scheme throws, and
            // ExamCommand turns that into null.
            lock (ServerExamMassStore.getServerExamMassStore().lockObj)
            {
                ServerExamMassStore.getServerExamMassStore().getGradeScheme(index).XmlSerialize(xw);
            }
            xw.Close();
            string ms_XML = xbuf.ToString();
            return ms_XML;
        }

        /// <summary>
        /// Gets the specified Exam based on its index.
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        private string getExamById(uint index)
        {
            StringWriter xbuf = new StringWriter();
            XmlWriter xw = System.Xml.XmlWriter.Create(xbuf);
            
            // Same as getGradeById; a missing exam throws rather than returning an empty string.
            lock (ServerExamMassStore.getServerExamMassStore().lockObj)
            {
                ServerExamMassStore.getServerExamMassStore().getExam(index).XmlSerialize(xw);
            }
            xw.Close();
            string ms_XML = xbuf.ToString();
            return ms_XML;
        }
        /// <summary>
        /// Gets the specified question based on its index. If there is no such question return empty string.
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        private string getQuestionById(uint index)
        {
            StringWriter xbuf = new StringWriter();
            XmlWriter xw = System.Xml.XmlWriter.Create(xbuf);

            Question question;

            // The null check happens inside the lock, so a missing question yields "" while a
            // present one is serialized before any removal can run.
            lock(ServerExamMassStore.getServerExamMassStore().lockObj)
            {
                   question = ServerExamMassStore.getServerExamMassStore().getQuestion(index);
                   if (question != null)
                   {
                       question.XmlSerialize(xw);
                   }
                   else
                   {
                       return string.Empty;
                   }
            }

            xw.Close();
            return xbuf.ToString();

        }



        /// <summary>
        /// exam shell methods that deal with stores are in there, passes through exam methods
        /// </summary>
        /// <returns></returns>
        private uint AddQuestion()
        {
                uint ret;
                // The new question is created and its id read under one lock, so concurrent adds
                // each get their own id.
                lock (ServerExamMassStore.getServerExamMassStore().lockObj)
                {
                    ret = ServerExamMassStore.getServerExamMassStore().AddQuestion().GetID();
                }
                return ret;
        }

        /// <summary>
        /// exam shell methods that deal with stores are in there, passes through exam methods
        /// </summary>
        /// <returns></returns>
        private uint AddExam()
        {
                uint ret;
                lock (ServerExamMassStore.getServerExamMassStore().lockObj)
                {
                    ret = ServerExamMassStore.getServerExamMassStore().AddExam().GetID();
                }
                return ret;
        }

        private uint AddGradeScheme()
        {
                uint ret;
                lock (ServerExamMassStore.getServerExamMassStore().lockObj)
                {
                    ret = ServerExamMassStore.getServerExamMassStore().AddGradeScheme().GetID();
                }
                return ret;
        }



        // pass it through to exam method
        private string DeployExamWithID(uint examId)
        {

            // first construct a new store 
            ServerExamMassStore examStoreDeployable = ServerExamMassStore.getNewExamMassStore();
            // Despite its name, fileStore here is the mass store; its file store is reached
            // through getFileStore().
            ServerExamMassStore fileStore = ServerExamMassStore.getServerExamMassStore();
            string ret = String.Empty;
            lock (fileStore.lockObj)
            {
                // The deployable store gets the next-id counters and a full copy of the exam, so
                // ids it later hands out do not collide with the full store.
                examStoreDeployable.CopyNextIDs(fileStore);
                examStoreDeployable.CopyWholeExam(fileStore.getExam(examId));
                ((ServerFileStore)fileStore.getFileStore()).createBinaryFileFromAttachments(new List<uint>(fileStore.getFileStore().GetKeys()), StaticValues.FileSendPath + "exam.dat");
                string fileshare;
                try
                {
                    // The returned share fields are joined with '@', e.g. ["x", "y"] gives "x@y",
                    // which becomes the trailing fields of the SendExam message.
                    fileshare = string.Join(string.Concat('@'), SendExamDatFile(StaticValues.FileSendPath + "exam.dat"));
                    // The exam XML and the file share parts are split by the 0x02 character. '@'
                    // separates the SendExam message's fields, so in the XML it goes as a
                    // character reference, which the student's XML reader reads back as '@'.
                    ret = utils.XMLSerialize.StringSerialize(examStoreDeployable, typeof(ServerExamMassStore), false, false).Replace("@", "&#64;") +
                                     (char)2 + fileshare;
                }
                catch (Exception)
                {
                    Log.LogMessage("exam.server.shell", LogLevel.ERROR_MESSAGE,
                        "Exception getting ExamDatFile for DeployExamWithID");
                    // Any failure in sending or serializing yields "", which ExamCommand still
                    // wraps as a non-null reply.
                    return "";
                }
                examStoreDeployable = null;
                return ret;

            }
        }
        /// <summary>
        /// get single file item from the store
        /// </summary>
        /// <param name="fileId"></param>
        private string GetFileById(uint fileId)
        {
            // A fresh GUID names the temp copy so concurrent requests never share a file; the loop
            // only guards against an all-empty GUID.
            Guid g = Guid.NewGuid();
            while (g == Guid.Empty)
            {
                g = Guid.NewGuid();
            }


            string GUIDfilePath = g.ToString();
            ServerFileStore store = (ServerFileStore)ServerExamMassStore.getServerExamMassStore().getFileStore();
            lock (store.lockObj)
            {
                // A missing id leaves ai null and throws in the log call below, before the try, so
                // ExamCommand replies null.
                AttachmentItem ai = store.getFileByID(fileId);
                
                Log.LogMessage("exam.server.shell", LogLevel.FUNCTION_DIVING,
                    "server getfilebyid id={0} raw={1}", 
                    fileId,
                    ai.rawFile == null ? null : ("" + ai.rawFile.Length));
                if (!Directory.Exists(StaticValues.FileSendPath))
                {
                    Directory.CreateDirectory(StaticValues.FileSendPath);
                }
                // The raw bytes are written outside the try, so write errors also propagate to
                // ExamCommand.
                File.WriteAllBytes(StaticValues.FileSendPath + GUIDfilePath, ai.rawFile);
                string[] fileshare;
                try  
                {
                    fileshare = SendExamDatFile(StaticValues.FileSendPath + GUIDfilePath);
                    // The temp name is set before serializing so the client can see which sent
                    // file belongs to this item.
                    ai.TempFileName = GUIDfilePath;
                    StringWriter rbuf = new StringWriter();
                    XmlWriter rw = XmlWriter.Create(rbuf);
                    ai.XmlSerialize(rw);
                    rw.Close();
                    // The reply is share field 0, share field 1 and the item XML joined with '^';
                    // it needs at least two share fields or it throws and returns "".
                    string fileShare = string.Join(string.Concat('^'), new string[] { fileshare[0], fileshare[1], rbuf.ToString() });
                    return fileShare;
                }
                catch (Exception)
                {
                    Log.LogMessage("exam.server.shell", LogLevel.ERROR_MESSAGE,
                        "Exception getting ExamDatFile for GetFileById");
                    return "";
                }
            }
        }

        /*
         * get only the mass file store in serialized form and serialize it back 
         * we dont want to copy all the paths and such to stress the socket 
         * filestore handled by client request
         */
        private string GetMassStoreNoFileStore()
        {
            // Only the core store data goes into an ExamMassStore element; files are fetched
            // separately through GetFile and GetFileKeys, and no lock is taken here.
            StringWriter sw = new StringWriter();
            XmlWriter xw = System.Xml.XmlWriter.Create(sw);
            xw.WriteStartElement("ExamMassStore");
            ServerExamMassStore.getServerExamMassStore().WriteCore(xw);
            xw.WriteEndElement();
            xw.Close();
            return sw.ToString();
        }

        /// <summary>
        /// Empty: the discard timer is closed only in discardTimer_Elapsed.
        /// </summary>
        void IDisposable.Dispose()
        {

        }

        private void InitializeComponent()
        {
        }
    }
}
