/*
 * Holds the exams, questions and grading schemes of one exam context in three ID-keyed local
 * stores, with uint.MaxValue used throughout as the null ID. When a ClientShell is present, adds,
 * updates and removes are forwarded to the shell, and items missing locally are fetched from it as
 * XML and cached. Without a shell the store runs standalone: new IDs come from the local stores,
 * and changes are written to an XML file through SaveAllResources, but only while no user display
 * name is set. A process-wide instance, loaded under lockObj by getClientExamMassStore, is also
 * replaced by the standalone reload paths. Serialization goes through IXmlSerializable, and
 * helpers import exams under fresh IDs and convert the older exam format.
 */
using ClientExam;
using DevComponents.DotNetBar;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using ExamDll;
using stores;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using utils;
using Question = examdata.client.examProperties.Question;

namespace clientstores
{
    /// <summary>
    /// This is only to be used in a SINGLE EXAM CONTEXT
    /// if you send in a mass store that is for multiple exams
    /// it will find duplicates, they are being removed in a not great fashion, 
    /// and they will not be available to link to in referential piece, this classes behavior and intent 
    /// relies on the fact that client_computer1=answersheet references a single computer ONLY, and 
    /// teacher_computer references a single exam of physical file
    /// 
    /// the mass store is the central place to manage all of the exam data: questions answers etc,
    /// for the code to manipulate, for a single instance the interface {@link stores.IExamMassStore} is used
    /// This class MUST be synchronised as there should not be sameObject copies of any resource,
    /// ie only one question object for any give index,
    /// </summary>
    /// 

    [XmlRoot("ExamMassStore")]
    public class ClientExamMassStore : IExamMassStore, IXmlSerializable
    {
        /// <summary>
        /// Null selects the standalone branch in nearly every method; otherwise the shell is the
        /// source of IDs and the place each change is pushed to.
        /// </summary>
        private ClientShell _ClientShell;
        /// <summary>
        /// Gates SaveAllResources: only a store built with this flag true ever writes its file.
        /// </summary>
        private bool _StandAlone;

        /// <summary>
        /// The shared instance handed out by getClientExamMassStore; it is also replaced by
        /// refreshExam's standalone path and by SaveNow after a failed save.
        /// </summary>
        private static ClientExamMassStore massStore;
        
        /// <summary>
        /// Created on first use by getFileStore; code that touches this field directly calls
        /// getFileStore first when it is still null.
        /// </summary>
        internal ClientFileStore filestore;

        public ClientShell ClientShell
        {
            get { return _ClientShell; }
        }

        /// <summary>
        /// Loads the store under lockObj when a fresh copy is asked for or none is cached yet. If
        /// the shell returns null, the previous instance, which may itself be null, is returned
        /// unchanged.
        /// </summary>
        public static ClientExamMassStore getClientExamMassStore(ClientExam.ClientShell p_ClientShell, bool getFreshCopy)
        {
			lock (lockObj)
			{
			    if( getFreshCopy || massStore == null )
			    {
			        String massStoreData = p_ClientShell.GetMassStore();
			        if (massStoreData != null)
			        {
			            // Built with StandAlone false, so SaveAllResources on this instance never
			            // writes a file; the shell owns persistence.
			            massStore = PopulateFromXMLStr(p_ClientShell, massStoreData, false);
			        }
			    }
			}
            return massStore;
        }

        /// <summary>
        /// Forces the next getClientExamMassStore call to load again from the shell.
        /// </summary>
        public static void ClearMassStore()
        {
            massStore = null;
        }

        /// <summary>
        /// Creates a store with no shell, so every add, update and remove takes the standalone
        /// branch.
        /// </summary>
        internal static ClientExamMassStore newClientExamMassStore(bool StandAlone)
        {
            ClientExamMassStore cs = new ClientExamMassStore(null, StandAlone);
            return cs;
        }

        /// <summary>
        /// Local caches keyed by item ID; in shell mode they hold only what has been added, updated
        /// or fetched so far.
        /// </summary>
        private ClientStore<ExamDetail> exams = new ClientStore<ExamDetail>();
        private ClientStore<Question> questions = new ClientStore<Question>();
        private ClientStore<GradingScheme> grades = new ClientStore<GradingScheme>();

        /// <summary>
        /// Default standalone file; the StorePath setter replaces it and also moves the file
        /// store's directory.
        /// </summary>
        private String _storePath = StaticValues.StandAloneMassStoreDir + StaticValues.MassStoreFileName;

        /// <summary>
        /// Tests the answer's type against each known kind in turn and returns the first label that
        /// matches; any other type gets an empty string.
        /// </summary>
        public static String getUIStringForType(AnswerDetail ans)
        {
            if (ans is Attachment)
                return "Attach";
            if (ans is ColourPic)
                return "Paint Picture";
            if (ans is DragDrop)
                return "Drag Drop";
            if (ans is DropDown)
                return "Drop Down";
            if (ans is Essay)
                return "Essay";
            if (ans is HotSpot)
                return "Hot Spot";
            if (ans is Match)
                return "Match";
            if (ans is MultiChoice)
                return "Multiple Choice";
            if (ans is OrderRank)
                return "Order / Rank";

            return "";
        }

        /********************* INTERNAL FUNCTIONS *******************/

        private ClientExamMassStore(ClientExam.ClientShell p_clientshell, bool StandAlone)
        {
            // Neither argument is checked; a null shell is the standalone marker used by the rest
            // of the class.
            this._ClientShell = p_clientshell;
            this._StandAlone = StandAlone;
        }

        /// <summary>
        /// Leaves the shell null and the standalone flag false, which is the same as a standalone
        /// store that never saves.
        /// </summary>
        private ClientExamMassStore() { }

        internal ClientShell getClientShell()
        {
            return _ClientShell;
        }

        /// <summary>
        /// Once a name is set, the standalone branches become read-only: adds return null and
        /// updates and removes neither change the store nor save. The setter ignores null, so the
        /// name cannot be cleared through the property.
        /// </summary>
        String _UserName = null;
        public String UserDisplayName
        {
            set
            {
                if (value != null)
                    _UserName = value;
            }
            get
            {
                return _UserName;
            }
        }

        /// <summary>
        /// Builds the file store on first call with this store's shell and standalone flag, then
        /// returns the same object on every later call.
        /// </summary>
        public override IFileStore getFileStore()
        {
            if (filestore == null)
            {
                lock (ClientFileStore.lockObj)
                {
                    filestore = new ClientFileStore(_ClientShell, _StandAlone);
                }
            }
            return filestore;
        }

        /// <summary>
        /// Guards the load of the shared instance in getClientExamMassStore.
        /// </summary>
        public static object lockObj = new object();
        
        /********* INTERFACE FUNCTIONS *******/

        public override GradingScheme AddGradeScheme()
        {
            // In shell mode the shell allocates the ID and the new scheme is cached under it. In
            // standalone mode the next local ID is used and the file is saved. A standalone store
            // with a user name set returns null.
            if (_ClientShell != null)
            {
                // The shell's reply is converted to uint, so it must hold a value in uint's range
                // or the conversion throws.
                uint index = Convert.ToUInt32(_ClientShell.AddGradeScheme());
                GradingScheme grade = new GradingScheme(index, this);
                grades.updateItem(index, grade);
                Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "Grade Added {0}:{1} - SavingResources", grade.GetID(), grade.Name);
                return grade;
            }
            else
            {
                if (_UserName == null)
                {
                    uint nextID = grades.getNextID();
                    GradingScheme grade = new GradingScheme(nextID, this);
                    grades.updateItem(nextID, grade);
                    // Writes the file only when the store was built as standalone.
                    SaveAllResources();
                    return grade;
                }
                return null;
            }
        }

        /// <summary>
        /// In shell mode a null ID from the shell makes this return null after logging. Otherwise
        /// the exam is stamped with the shell's user and computer names before it is cached, so
        /// those fields are set even before any update.
        /// </summary>
        public override ExamDetail AddExam()
        {
            if (_ClientShell != null)
            {
                uint index = _ClientShell.AddExam();
                if (index == uint.MaxValue)
                {
                    Log.LogMessage("exam.client.massstore", LogLevel.ERROR, "ERROR AddExam called with curInd=nullID");
                    return null;
                }

                ExamDetail exam = new ExamDetail(index, this);
                exam.TeacherUserName = _ClientShell.strUserName;
                exam.TeacherComputer = _ClientShell.strComputerName;

                exams.updateItem(index, exam);
                Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "Exam Added {0}:{1} - SavingResources", exam.GetID(), exam.Name);
                return exam;
            }
            else
            {
                if (_UserName == null)
                {
                    uint nextID = exams.getNextID();
                    ExamDetail exam = new ExamDetail(nextID, this);
                    exams.updateItem(nextID, exam);
                    SaveAllResources();
                    return exam;
                }
                return null;
            }
        }

        /// <summary>
        /// Unlike AddExam, a null ID from the shell throws InvalidQuestionException. The standalone
        /// branch caches the question but does not save; the file only gains it on the next save,
        /// such as the one in updateQuestion.
        /// </summary>
        public override Question AddQuestion()
        {
            if (_ClientShell != null)
            {
                uint currentIndex = _ClientShell.AddQuestion();
                if (currentIndex == uint.MaxValue)
                {
                    Log.LogMessage("exam.client.massstore", LogLevel.ERROR, "ERROR updateQuestion called with curInd=nullID");
                    throw new InvalidQuestionException("add exam returned null id this is wrong");
                }
                Question question = new Question(currentIndex, this);
                questions.updateItem(currentIndex, question);
                Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "importQuestion Added {0}:{1} - SavingResources", question.GetID(), question.Name);
                return question;
            }
            else
            {
                if (_UserName == null)
                {
                    uint nextID = questions.getNextID();
                    Question question = new Question(nextID, this);
                    questions.updateItem(nextID, question);
                    return question;
                }
                return null;
            }
        }

        /// <summary>
        /// Caches the new object first, then either pushes it to the shell or saves the standalone
        /// file. The null ID is rejected before anything changes.
        /// </summary>
        public override void updateQuestion(uint curInd, Question updatedQuestion)
        {
            if (curInd == uint.MaxValue)
            {
                Log.LogMessage("exam.client.massstore", LogLevel.ERROR, "ERROR updateQuestion called with curInd=nullID");
                throw new InvalidQuestionException("updating a nullID question is invalid");
            }
            questions.updateItem(curInd, updatedQuestion);
            Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "importQuestion updated {0}:{1} - SavingResources", updatedQuestion.GetID(), updatedQuestion.Name);

            if (_ClientShell != null)
            {
                _ClientShell.updateQuestion(curInd, updatedQuestion);
            }
            else if (_UserName == null)
            {
                SaveAllResources();
            }
        }

        /// <summary>
        /// Same order as updateQuestion: reject the null ID, replace the cached exam, then push it
        /// to the shell or save standalone.
        /// </summary>
        public override void updateExam(uint curInd, ExamDetail updatedExam)
        {
            if (curInd == uint.MaxValue)
            {
                Log.LogMessage("exam.client.massstore", LogLevel.ERROR, "ERROR updateExam called with curInd=nullID");
                throw new InvalidExamException("updating a nullID question is invalid");
            }
            exams.updateItem(curInd, updatedExam);
            Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "importExam updated {0}:{1} - SavingResources", updatedExam.GetID(), updatedExam.Name);

            if (_ClientShell != null)
            {
                _ClientShell.updateExam(curInd, updatedExam);
            }
            else if (_UserName == null)
            {
                SaveAllResources();
            }
        }

        /// <summary>
        /// Unlike updateQuestion and updateExam, this accepts the null ID and caches the scheme
        /// under it.
        /// </summary>
        public override void updateGrade(uint curInd, GradingScheme updatedGrade)
        {
            grades.updateItem(curInd, updatedGrade);
            Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "importGrade updated {0}:{1} - SavingResources", updatedGrade.GetID(), updatedGrade.Name);

            if (_ClientShell != null)
            {
                _ClientShell.updateGrade(curInd, updatedGrade);
            }
            else
            {
                if (_UserName == null)
                {
                    SaveAllResources();
                }
            }
        }

        /// <summary>
        /// Returns the cached question if there is one. In shell mode a miss asks the shell for the
        /// question's XML, parses it and caches the result. A null or empty reply, the null ID, or
        /// standalone mode all yield null on a miss.
        /// </summary>
        public override Question getQuestion(uint index)
        {
            Question q = questions.getByID(index);
            if (q == null && index != uint.MaxValue && _ClientShell != null)
            {
                string data = _ClientShell.getQuestionById(index);
                if (!String.IsNullOrEmpty(data))
                {
                    StringReader stringReader = new StringReader(data);
                    XmlTextReader xmlreader = new XmlTextReader(stringReader);
                    // With no resolver, the reader does not fetch external DTDs or entities named
                    // in the shell's XML.
                    xmlreader.XmlResolver = null;
                    q = new Question(this, xmlreader);
                    // Cached under the requested index, not under the ID read from the XML.
                    questions.updateItem(index, q);
                }
            }
            return q;
        }

        /// <summary>
        /// In shell mode the local copy is dropped only when the shell's reply parses as the
        /// boolean true. Text that reads false or does not parse leaves the cache as it was. The
        /// null ID is ignored.
        /// </summary>
        public void removeQuestion(uint ID)
        {
            if (ID != uint.MaxValue)
            {
                if (_ClientShell != null)
                {
                    bool caughtExecptionRetVal = false;
                    if (bool.TryParse(_ClientShell.removeQuestionById(ID), out caughtExecptionRetVal))
                    {
                        if (caughtExecptionRetVal)
                        {
                            questions.removeItem(ID);
                        }
                    }
                }
                else
                {
                    // no exam context so a standalone load, it should bare some resemblance to the exam context,
                    // however we'll handle it as if we don't know
                    if (_UserName == null)
                    {
                        questions.removeItem(ID);
                        SaveAllResources();
                    }
                }
            }
        }

        /// <summary>
        /// In shell mode the exam's questions are deleted one by one before the exam. The first
        /// question the shell will not delete stops the method, so questions deleted before it stay
        /// deleted and the exam remains. If the exam cannot be found, only the exam delete is
        /// attempted.
        /// </summary>
        public void removeExam(uint ID)
        {
            if (ID != uint.MaxValue)
            {
                if (_ClientShell != null)
                {
                    // remove each of the questions
                    bool caughtExecptionRetVal = false;
                    // May fetch the exam from the shell if it is not cached, which is needed to
                    // learn its question IDs.
                    ExamDetail exam = getExam(ID);
                    if (exam != null)
                    {
                        for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
                        {
                            Question q = exam.GetQuestion(i);
                            if (q != null)
                            {
                                uint index = q.GetID();
                                if (bool.TryParse(_ClientShell.removeQuestionById(index), out caughtExecptionRetVal) && caughtExecptionRetVal != false)
                                {
                                    questions.removeItem(index);
                                }
                                else
                                {
                                    Log.LogMessage("Exam.client.massstore", LogLevel.DEBUG, "Cannot delete question {0}, So NOT deleting exam {1}", index, ID);
                                    // Returning here skips the exam delete below.
                                    return;
                                }
                            }
                        }
                    }

                    // remove the exam
                    if (bool.TryParse(_ClientShell.removeExamById(ID), out caughtExecptionRetVal))
                    {
                        if (caughtExecptionRetVal)
                        {
                            exams.removeItem(ID);
                        }
                    }
                }
                else
                {
                    // no exam context so a standalone load, it should bare some resemblance to the exam context,
                    // however we'll handle it as if we don't know
                    if (_UserName == null)
                    {
                        // In standalone mode the exam and its questions leave the local stores
                        // together and are saved once. Nothing changes if the exam is not found.
                        ExamDetail exam = getExam(ID);
                        if (exam != null)
                        {
                            for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
                            {
                                Question q = exam.GetQuestion(i);
                                if (q != null)
                                {
                                    questions.removeItem(q.GetID());
                                }
                            }
                            exams.removeItem(ID);
                            SaveAllResources();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Only shell mode removes anything; a standalone store keeps the scheme. The cache is
        /// cleared only when the shell's reply parses as true.
        /// </summary>
        public void removeGrade(uint ID)
        {
            if (ID != uint.MaxValue)
            {
                if (_ClientShell != null)
                {
                    bool caughtExecptionRetVal = false;
                    if (bool.TryParse(_ClientShell.removeGradeById(ID), out caughtExecptionRetVal) && caughtExecptionRetVal)
                    {
                        grades.removeItem(ID);
                    }
                }
            }
        }

        /// <summary>
        /// Same cache-then-shell lookup as getQuestion. Here only a null reply skips parsing; the
        /// parsed exam is cached under the requested index.
        /// </summary>
        public override ExamDetail getExam(uint index)
        {
            ExamDetail exam = exams.getByID(index);
            if (exam == null && index != uint.MaxValue && _ClientShell != null)
            {
                string data = _ClientShell.getExamById(index);
                if (data != null)
                {
                    StringReader stringReader = new StringReader(data);
                    XmlTextReader xmlreader = new XmlTextReader(stringReader);
                    xmlreader.XmlResolver = null;
                    exam = new ExamDetail(this, xmlreader);
                    exams.updateItem(index, exam);
                }
            }
            return exam;

        }

        /// <summary>
        /// Same cache-then-shell lookup as getExam, for grading schemes.
        /// </summary>
        public override GradingScheme getGradeScheme(uint index)
        {
            GradingScheme grade = grades.getByID(index);
            if (grade == null && index != uint.MaxValue && _ClientShell != null)
            {
                string data = _ClientShell.getGradeById(index);
                if (data != null)
                {
                    StringReader stringReader = new StringReader(data);
                    XmlTextReader xmlreader = new XmlTextReader(stringReader);
                    xmlreader.XmlResolver = null;
                    grade = new GradingScheme(this, xmlreader);
                    grades.updateItem(index, grade);
                }
            }
            return grade;
        }

        /// <summary>
        /// Returns the keys of exams held locally, not every exam the shell may know about.
        /// </summary>
        internal uint[] getExamKeys()
        {
            return exams.GetKeys();
        }

        internal uint[] getQuestionKeys()
        {
            return questions.GetKeys();
        }

        internal uint[] getGradeKeys()
        {
            return grades.GetKeys();
        }

        /// <summary>
        /// Setting the path also creates the file store if needed and points it at the file's
        /// directory with a trailing separator: a value of C:\data\mass.xml gives C:\data\ on
        /// Windows.
        /// </summary>
        internal string StorePath
        {
            get { return _storePath; }
            set
            {
                _storePath = value;
                ((ClientFileStore)getFileStore()).StorePath = Path.GetDirectoryName(value) + Path.DirectorySeparatorChar;
            }
        }

        /// <summary>
        /// Has no effect on shell-backed stores and non-standalone stores such as the one
        /// ConvertOldExamFormatToNew builds.
        /// </summary>
        public void SaveAllResources()
        {
            if (_StandAlone)
                SaveNow(_storePath);
        }

        /// <summary>
        /// Backs up any existing file, writes this store, then reads the result back to prove it
        /// parses. On failure it restores the backup, reloads it into the shared instance, and if
        /// that cannot be done it tells the user and exits the application.
        /// </summary>
        internal void SaveNow(string savePath)
        {
            bool backupCurrentFile = false;
            if (File.Exists(savePath))
                backupCurrentFile = true;

            String backupMassStore = null;
            if (backupCurrentFile)
            {
                // backup the old one
                backupMassStore = savePath.Substring(0, savePath.LastIndexOf(".")) + "Copy" + savePath.Substring(savePath.LastIndexOf("."));
                // Overwrites a backup left by an earlier save.
                File.Copy(savePath, backupMassStore, true);
                Log.LogMessage("exam.client.massstore", LogLevel.INFO, "Save Resources- backup old saves mass={0}", backupMassStore);
            }

            // keep the backup alive it will be cleared when the exam is closed

            //////////////////////////////////////////
            // save our new one and reload it
            try
            {
                // Written with this object's own type, so the file's layout is the one WriteXml
                // produces.
                XMLSerialize.FileSerialize(savePath, this, typeof(ClientExamMassStore), false, false);
                Log.LogMessage("exam.client.massstore", LogLevel.INFO, "save as standalone mass={0}", savePath);

                // force a reload                
                String massStoreData = File.ReadAllText(savePath);
                // The parsed copy is discarded; the call only makes sure the new file reads back,
                // and an exception here sends control to the restore path below.
                PopulateFromXMLStr(null, massStoreData, false);
                Log.LogMessage("exam.client.massstore", LogLevel.INFO, "standalone mass reloaded and IS valid");
            }
            catch (Exception ex)
            {
                // From here the file on disk is either the restored backup or, if there was no
                // backup, whatever the failed write left.
                Log.LogMessage("exam.client.massstore", LogLevel.INFO, "Exception saving mass store ex={0}", ex.ToString());

                if (backupCurrentFile)
                {
                    // restore the backup
                    try
                    {
                        // The backup is deleted only after it has been copied back; on a
                        // successful save it is kept.
                        File.Copy(backupMassStore, savePath, true);
                        Log.LogMessage("exam.client.massstore", LogLevel.INFO, "backup massstore has been restored");
                        File.Delete(backupMassStore);
                    }
                    catch (Exception innerex)
                    {
                        Log.LogMessage("exam.client.massstore", LogLevel.INFO, "exception restoring backup massstore ex={0}", innerex.ToString());

                        MessageBoxEx.Show(ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName, ClientShell.getLanguagePhrase("Invalid Exam Store"));
                        // Application.Exit asks the message loops to close and then returns, so
                        // execution still continues to the reload below.
                        Application.Exit();
                    }
                }

                // saving is complete now reload our app with the backup version
                String massStoreData = File.ReadAllText(savePath);
                try
                {
                    // The reloaded store has no shell and is marked standalone; it replaces the
                    // shared instance, not this object.
                    massStore = PopulateFromXMLStr(null, massStoreData, true);
                }
                catch (Exception ex2)
                {
                    Log.LogMessage("exam.client.massstore", LogLevel.INFO, "exception loading restored backup massstore ex={0}", ex2.ToString());
                    MessageBoxEx.Show(ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName, ClientShell.getLanguagePhrase("Invalid Exam Store"));
                    Application.Exit();
                }
            }
        }

        #region IXmlSerializable Members

        /// <summary>
        /// Returns null, the usual IXmlSerializable convention for types that write their own XML.
        /// </summary>
        public XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// use this function to copy the native parts of a multiexams over 
        /// the constructor form ExamDetail(reader) will read them in
        /// but should only call this when these obects don't already exist
        /// DO NOT USE THIS UNLESS YOU ARE SURE THIS IS WHAT YOU REALLY WANT TO DO         
        /// </summary>
        internal void CopyWholeExam(ExamDetail exam)
        {
            // The loop below uses the field directly, so the file store must exist before it runs.
            if( filestore == null) getFileStore();
            exams.updateItem(exam.GetID(), exam);
            // uint.MaxValue marks an exam with no grading scheme to apply; only a real one is
            // copied.
            if (exam.gradingToApplyID != uint.MaxValue)
            {
                grades.updateItem(exam.gradingToApplyID, exam.getGradingToApply());
            }

            // Each question and its attachments keep their existing IDs, so any item already
            // stored under the same ID is overwritten.
            for (int index = 0; index < exam.GetNumberOfQuestions(); index++)
            {
                Question q = exam.GetQuestionByIndexInThisExam(index);
                questions.updateItem(q.GetID(), q);

                QuestionDetail qd = q.questionDetail;
                for (int j = 0; j < qd.getNumOfAttachments(); j++)
                    filestore.updateFile(qd.getAttachmentID(j), qd.getAttachment(j));

                q.answerDetail.saveAttachmentToStore(filestore);
            }
        }

        /// <summary>
        /// Set by ReadXml when at least one question failed to load; other item kinds do not set
        /// it.
        /// </summary>
        private bool _errorWhileLoading = false;
        public bool errorWhileLoading
        {
            get { return _errorWhileLoading; }
        }

        /// <summary>
        /// Reads to the end of the document and dispatches on element name, building each item from
        /// its subtree and storing it under its own ID. A later item with the same ID replaces an
        /// earlier one. Elements with any other name, such as the ExamsList, QuestionList and
        /// GradeList wrappers that WriteXml emits, match no case and are stepped over.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            // Reset first, so the flag only describes the most recent read.
            _errorWhileLoading = false;
            while (reader.Read())
            {
                switch (reader.Name)
                {
                    case "Exam":
                    {
                        ExamDetail exam = new ExamDetail(this, reader.ReadSubtree());
                        exams.updateItem(exam.GetID(), exam);
                        Log.LogMessage("Exam.client.massstore", LogLevel.INFO, "importExam load id={0}", exam.GetID());
                        break;
                    }
                    case "Question":
                    {
                        Question question = new Question(this, reader.ReadSubtree());
                        // Invalid questions are left out of the store instead of stopping the
                        // load, so a partly bad file still opens.
                        if ( question.invalid )
                        {
                            Log.LogMessage("exam.client.massstore", LogLevel.INFO, "invalid question while loading");
                            _errorWhileLoading = true;
                        } else
                        {
                            questions.updateItem(question.GetID(), question);
                            Log.LogMessage("Exam.client.massstore", LogLevel.INFO, "importQuestion load id={0}", question.GetID());

                        }
                        
                        break;
                    }
                    case "GradingScheme":
                    {
                        GradingScheme grade = new GradingScheme(this, reader.ReadSubtree());
                        grades.updateItem(grade.GetID(), grade);
                        Log.LogMessage("Exam.client.massstore", LogLevel.INFO, "importGrade load id={0}", grade.GetID());
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Writes every locally stored exam, then every question, then every grading scheme, each
        /// inside a wrapper element whose ID attribute is the store key. That key can differ from
        /// the item's own ID when the item was cached under a requested index.
        /// </summary>
        public void WriteXml(XmlWriter writer)
        {
            foreach (uint exID in exams.GetKeys() )
            {
                ExamDetail ex = exams.getByID(exID);
                if (ex != null)
                {
                    writer.WriteStartElement("ExamsList");
                    string result = exID + "";
                    if (!String.IsNullOrEmpty(result))
                    {
                        writer.WriteAttributeString("ID", result);
                    }
                    if (ex != null)
                    {
                        ex.XmlSerialize(writer);
                    }
                    writer.WriteEndElement();
                }
            }
            foreach (uint queID in questions.GetKeys() )
            {
                Question que = questions.getByID(queID);
                if (que != null)
                {
                    writer.WriteStartElement("QuestionList");
                    string result = queID + "";
                    if (!String.IsNullOrEmpty(result))
                    {
                        writer.WriteAttributeString("ID", result);
                    }
                    if (que != null)
                    {
                        que.XmlSerialize(writer);
                    }
                    writer.WriteEndElement();
                }
            }
            foreach (uint gradeID in grades.GetKeys() )
            {
                GradingScheme grade = grades.getByID(gradeID);
                if (grade != null)
                {
                    writer.WriteStartElement("GradeList");
                    string result = gradeID + "";
                    if (!String.IsNullOrEmpty(result))
                    {
                        writer.WriteAttributeString("ID", result);
                    }
                    if (grade != null)
                    {
                        grade.XmlSerialize(writer);
                    }
                    writer.WriteEndElement();
                }
            }
        }

        /// <summary>
        /// Only shell mode can delete. It requires the shell's reply to parse as false, then
        /// refuses if any locally stored exam has a question that holds the attachment. It returns
        /// true only when the file store was asked to remove the file.
        /// </summary>
        internal bool removeFile(uint id)
        {
            if (id != uint.MaxValue)
            {
                if (_ClientShell != null)
                {
                    // determine whether we're allowed to delete the file
                    bool caughtExecptionRetVal = true;
                    // Both a reply of true and an unparseable reply keep the file.
                    if (bool.TryParse(_ClientShell.ServerContainsID(id), out caughtExecptionRetVal) && !caughtExecptionRetVal)
                    {
                        uint[] exams = getExamKeys();
                        foreach (uint ex in exams)
                        {
                            // Keys come from the same store, so each lookup finds an exam. Exams
                            // that are not cached locally are not checked.
                            ExamDetail exam = this.exams.getByID(ex);
                            for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
                            {
                                if (exam.GetQuestionByIndexInThisExam(i).containsAttachmentID(id))
                                {
                                    // the file is in an exam cannot delete it
                                    return false;
                                }
                            }
                        }

                        // the file is not used anywhere so we can delete it
                        getFileStore().removeFile(id);
                        // Reached only after every cached exam's questions were scanned without a
                        // match.
                        return true;
                    }
                }
            }
            return false;
        }

        #endregion

        /// <summary>
        /// Imports an exam as new items. Every question gets a fresh ID, and the exam's index list
        /// is rewritten to match before the exam itself is added. The teacher fields are read from
        /// _ClientShell when there is one.
        /// </summary>
        public uint ImportNewExam(ExamDetail importExam, bool isOldExam)
        {
            // clone the questions
            for (int i = 0; i < importExam.GetNumberOfQuestions(); i++)
            {
                // AddQuestion is used only to reserve a fresh ID. The imported question takes that
                // ID, and updateQuestion below replaces the placeholder with it.
                uint newQuestionId = AddQuestion().GetID();
                Question q = importExam.GetQuestionByIndexInThisExam(i);
                q.SetID(newQuestionId);
                // Keeps the exam's list of question IDs in the same position order as its
                // questions.
                importExam.questionsStoreIndexIds[i] = newQuestionId;

                // For a new exam, every attachment is copied into the file store under a new ID
                // and the question is pointed at the copy.
                if (!isOldExam)
                {
                    if (filestore == null) getFileStore();

                    QuestionDetail qd = q.questionDetail;
                    // The map lives for one question, so an attachment listed twice in that
                    // question is copied once. A file shared between two questions is still copied
                    // for each.
                    Dictionary<uint, uint> clonedAttachmentIds = new Dictionary<uint,uint>();
                    for (int j = 0; j < qd.getNumOfAttachments(); j++)
                    {
                        AttachmentItem item = qd.getAttachment(j);
                        if (clonedAttachmentIds.ContainsKey(item.GetID()))
                        {
                            qd.setAttachment(j, clonedAttachmentIds[item.GetID()]);
                        }
                        else
                        {
                            uint previousId = item.GetID();
                            AttachmentItem newFile = filestore.addFile(item);

                            clonedAttachmentIds.Add(previousId, newFile.GetID());
                            qd.setAttachment(j, newFile.GetID());
                        }
                    }
                    q.answerDetail.AddAttachmentToStoreAsNew(filestore);
                }
                // Replaces the placeholder in the cache and pushes the question to the shell, or
                // saves it standalone.
                updateQuestion(newQuestionId, q);
            }
            // The exam placeholder is handled the same way as the question placeholders: reserve
            // an ID, then overwrite it with the imported exam.
            uint index = AddExam().GetID();
            importExam.SetID(index);
            // Points the imported exam at this store so its question IDs resolve here.
            importExam.setMassStore(this);
            if (_ClientShell != null)
            {
                importExam.TeacherUserName = _ClientShell.strUserName;
                importExam.TeacherComputer = _ClientShell.strComputerName;
            }
            updateExam(index, importExam);

            // refresh the changes
            this.refreshExam(importExam.GetID());
            // In shell mode each refresh drops the cached copy and fetches what the shell now
            // holds. In standalone mode each refreshQuestion call re-reads the whole file.
            foreach (uint qStoreId in importExam.questionsStoreIndexIds)
                refreshQuestion(qStoreId);
            return index;
        }

        /********* STATIC HELPER FUNCTIONS ******************/

        public static ClientExamMassStore PopulateFromXMLStr(ClientShell clientshell, String serverStr, bool StandAlone)
        {
            // Builds a new store from the XML text without caching it as the shared instance.
            // Malformed XML surfaces as an exception from ReadXml.
            StringReader stringReader = new StringReader(serverStr);
            XmlTextReader xmlreader = new XmlTextReader(stringReader);
            xmlreader.XmlResolver = null;

            ClientExamMassStore localMassStore = new ClientExamMassStore(clientshell, StandAlone);
            localMassStore.ReadXml(xmlreader);
            return localMassStore;
        }

        //Convert the old exam file format to the new  client 
        public static ClientExamMassStore ConvertOldExamFormatToNew(String xmlStr, String examName)
        {
            // Builds a store with no shell and StandAlone false, so nothing is saved to disk
            // during the conversion. It creates one exam and adds one new question per old
            // question, in the old order.
            Exam oldExam = new Exam();
            oldExam.LoadSerialize(xmlStr);

            ClientExamMassStore masstore = new ClientExamMassStore(null, false);
            ExamDetail exam = masstore.AddExam();
            if (oldExam.ExamComplete)
                exam.finishExam();
            // The cast applies to the duration before it is scaled: a 45-minute duration becomes
            // 2700 seconds.
            exam.TimeAllowed = (int) oldExam.ExamDuration * 60; // convert from mins to secs

            int count = 0;
            foreach (ExamDll.Question q in oldExam.Questions)
            {
                examdata.client.examProperties.Question question = masstore.AddQuestion();
                // count is the question's position in the exam and advances once per old question.
                exam.AddQuestion(question, count);

                List<uint> attachments = new List<uint>();

                String questionTxt = "";
                bool failedToDecipher = true;
                // Only text that begins with the RTF header goes through the RichTextBox path;
                // anything else is used as it stands.
                if (q.TheQuestion.StartsWith(@"{\rtf"))
                {
                    try
                    {
                        //exception must be catchable
                        RichTextBox decipherRtf = new RichTextBox();
                        // An invalid RTF string throws here, which falls to the catch so the raw
                        // text is kept.
                        decipherRtf.Rtf = q.TheQuestion;
                        questionTxt = decipherRtf.Text;
                        decipherRtf = null;

                        List<RtfBitmapRipper.RawBitmapData> bitmaps = RtfBitmapRipper.RipBitmapsFromRtf(q.TheQuestion, Path.GetFileNameWithoutExtension(examName), q.QuestionNumber);
                        foreach (RtfBitmapRipper.RawBitmapData rbd in bitmaps)
                        {
                            AttachmentItem attachment = new AttachmentItem();
                            attachment.readInFile(rbd.filepath + rbd.filename);
                            attachment.FileName = rbd.filename;
                            attachment.size = new Size(rbd.imgWidth, rbd.imgHeight);
                            attachment.AttachType = AttachmentType.RAW_IMAGE;

                            // Each extracted bitmap is read from disk into a new attachment and
                            // stored; the returned ID links it to the question.
                            uint IndexID = masstore.getFileStore().addFile(attachment).GetID();
                            attachments.Add(IndexID);
                        }
                        failedToDecipher = false;
                    }
                    catch (Exception)
                    {
                        failedToDecipher = true;
                    }
                }
                // Covers both non-RTF text and RTF that could not be parsed.
                if (failedToDecipher)
                {
                    questionTxt = q.TheQuestion;
                }

                question.questionDetail = new QuestionDetail(masstore, questionTxt, attachments);

                // Only essay and single- or multiple-choice questions get an answer detail here;
                // other types keep whatever AddQuestion gave them.
                switch (q.QuestionType)
                {
                    case EQuestionType.ESSAY:
                        {
                            Essay essay = new Essay(null);
                            question.answerDetail = essay;
                            essay.UserText = q.TheWrittenAnswer;

                            // Every possible answer marked correct becomes one of the essay's
                            // accepted answers.
                            foreach (Answer a in q.PossibleAnswers.Values)
                            {
                                if (a.IsCorrect)
                                    essay.addCorrectAnswer(a.TheAnswer);
                            }
                            break;
                        }
                    case EQuestionType.CHOICE_SINGLE:
                    case EQuestionType.CHOICE_MULTIPLE:
                        {
                            MultiChoice multiChoice = new MultiChoice(null);
                            question.answerDetail = multiChoice;

                            int i = 0;
                            foreach (Answer a in q.PossibleAnswers.Values)
                            {
                                // Answers keep the old order through i, and each keeps its correct
                                // flag.
                                multiChoice.addAnswer(new examdata.client.examProperties.answers.Item(null, a.TheAnswer), i, a.IsCorrect);
                                i++;
                            }

                            // Single choice is capped at one selection; multiple choice is given
                            // 0.
                            if (q.QuestionType == EQuestionType.CHOICE_SINGLE)
                                multiChoice.MaxToSelect = 1;
                            else
                                multiChoice.MaxToSelect = 0;
                            break;
                        }
                }
                count++;
            }
            return masstore;
        }

        /// <summary>
        /// Loads the file store's contents from the given file, creating the file store first if
        /// needed.
        /// </summary>
        public void PopulateFromBinFile(string filename)
        {
            getFileStore().PopulateFromBinFile(filename);
        }

        /// <summary>
        /// In shell mode the shell supplies the summary. Otherwise it maps each locally stored
        /// scheme's own ID to its name; Dictionary.Add throws if two stored schemes report the same
        /// ID.
        /// </summary>
        public override Dictionary<uint, string> GetGradingSchemeSummaryList()
        {
            if (_ClientShell != null)
            {
                return _ClientShell.GetGradingSchemeSummaryList();
            }
            else
            {
                Dictionary<uint, String> result = new Dictionary<uint, string>();
                uint[] keys = grades.GetKeys();
                for (int i = 0; i < keys.Length; i++)
                {
                    GradingScheme grade = grades.getByID(keys[i]);
                    result.Add(grade.GetID(), grade.Name);
                }
                return result;
            }
        }

        /// <summary>
        /// In shell mode it drops the cached question and fetches it again from the shell. In
        /// standalone mode with no user name it reloads all exams, questions, grades and files of
        /// this instance from the store file. A failed reload tells the user and exits.
        /// </summary>
        internal void refreshQuestion(uint p)
        {
            if (_ClientShell != null)
            {
                questions.removeItem(p);
                getQuestion(p);
            }
            else
            {
                if (_UserName == null)
                {
                    // no exam context so a standalone load, it should bare some resemblance to the exam context,
                    // however we'll handle it as if we don't know
                    bool standaloneRefreshFailed = false;

                    if (_storePath != null)
                    {
                        // load from file
                        String data = File.ReadAllText(_storePath);
                        try
                        {
                            // All three stores are emptied first, so items no longer in the file
                            // do not survive the reload.
                            exams.resetMap();
                            questions.resetMap();
                            grades.resetMap();


                            StringReader stringReader = new StringReader(data);
                            XmlTextReader xmlreader = new XmlTextReader(stringReader);
                            xmlreader.XmlResolver = null;

                            this.ReadXml(xmlreader);

                            // The file store is reloaded only if it has already been created; it
                            // keeps its own path.
                            if (filestore != null)
                                filestore.populateFromBinFileWithExceptions(filestore.StorePath);

                        }
                        catch (Exception ex)
                        {
                            Log.LogMessage("exam.client.refreshQuestion", LogLevel.INFO, "error loading STANDALONE massstore or filestore ex={0}", ex.ToString());
                            standaloneRefreshFailed = true;
                        }
                    }
                    else
                    {
                        standaloneRefreshFailed = true;
                    }

                    if (standaloneRefreshFailed)
                    {
                        MessageBoxEx.Show(ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName, ClientShell.getLanguagePhrase("Invalid Exam Store"));
                        Application.Exit();
                    }
                }
            }
        }

        /// <summary>
        /// Same as refreshQuestion in shell mode. In standalone mode it loads the file into a new
        /// instance and makes that the shared one, leaving this object's contents as they were.
        /// </summary>
        internal void refreshExam(uint p)
        {
            if (_ClientShell != null)
            {
                exams.removeItem(p);
                getExam(p);
            }
            else
            {
                if (_UserName == null)
                {
                    // no exam context so a standalone load, it should bare some resemblance to the exam context,
                    // however we'll handle it as if we don't know
                    bool standaloneRefreshFailed = false;

                    if (_storePath != null)
                    {
                        // load from file
                        String data = File.ReadAllText(_storePath);
                        try
                        {
                            massStore = PopulateFromXMLStr(null, data, true);
                        }
                        catch (Exception ex)
                        {
                            Log.LogMessage("exam.client.refreshExam", LogLevel.INFO, "error loading STANDALONE massstore or filestore ex={0}", ex.ToString());
                            standaloneRefreshFailed = true;
                        }
                    }
                    else
                    {
                        standaloneRefreshFailed = true;
                    }

                    if (standaloneRefreshFailed)
                    {
                        MessageBoxEx.Show(ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName, ClientShell.getLanguagePhrase("Invalid Exam Store"));
                        Application.Exit();
                    }
                }
            }
        }

        /// <summary>
        /// A single scratch exam with the null ID. It is never put in the exams store, so WriteXml,
        /// the shell and the saves never see it.
        /// </summary>
        ExamDetail tmpExam = null;

        /// <summary>
        /// Replaces any previous scratch exam and stamps it with the shell's user and computer
        /// names when there is a shell.
        /// </summary>
        internal ExamDetail AddTmpExam()
        {
            tmpExam = new ExamDetail(uint.MaxValue, this);
            if (_ClientShell != null)
            {
                tmpExam.TeacherUserName = _ClientShell.strUserName;
                tmpExam.TeacherComputer = _ClientShell.strComputerName;
            }
            return tmpExam;
        }

        internal bool HasTmpExam()
        {
            return !(tmpExam == null);
        }

        internal ExamDetail GetTmpExam()
        {
            return tmpExam;
        }

        internal void resetTmpExam()
        {
            tmpExam = null;
        }

        /// <summary>
        /// Returns true as soon as one locally stored question has attachments. Keys come from the
        /// local store, so getQuestion answers from the cache.
        /// </summary>
        internal bool needsFileStore()
        {
            uint[] questionKeys = this.getQuestionKeys();
            
            foreach( uint key in questionKeys )
            {
                Question q = this.getQuestion(key);
                if (q != null && q.hasAttachments())
                    return true;
            }
            return false;
        }
    }
}
