/*
 * Keeps a client-side cache of exams, questions and grading schemes, keyed by uint IDs. The cache
 * is backed either by a remote ClientShell or by one local XML file with a file store for
 * attachments. Most operations branch on _ClientShell. With a shell, the server issues IDs and
 * receives changes, and cache misses are fetched and cached. Without a shell and with no user
 * name, IDs come from the local maps and changes are saved through SaveAllResources, which writes
 * only for a standalone store. Without a shell but with a user name, adds return null, removals do
 * nothing and updates stay in memory. ReadXml and WriteXml let the whole store round-trip through
 * one XML document; SaveNow relies on that, with a backup and a reload check, and uint.MaxValue
 * serves as the null ID throughout.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Drawing;
using utils;
using examdata;
using examdata.client;
using examProperties = examdata.client.examProperties;
using stores;
using clientstores;
using System.Windows.Forms;
using DevComponents.DotNetBar;

namespace clientstores
{
    /// <summary>
    /// The XmlRoot attribute gives the root element name "ExamMassStore" when XmlSerializer handles
    /// this type; the child elements inside it come from WriteXml and ReadXml below.
    /// </summary>
    [XmlRootAttribute("ExamMassStore")]
    public class ClientExamMassStore : IExamMassStore, IXmlSerializable
    {
        /// <summary>
        /// Remote shell that issues IDs and holds the server copy. When it is null, the store works
        /// from its own maps and, if standalone, from the XML file at _storePath.
        /// </summary>
        private ClientExam.ClientShell _ClientShell;
        public ClientExam.ClientShell ClientShell
        { get { return _ClientShell; } }

        /// <summary>
        /// SaveAllResources writes to disk only when this is true; it is also passed to the
        /// ClientFileStore created by getFileStore.
        /// </summary>
        private bool _StandAlone;
        /// <summary>
        /// Shared instance handed out by getClientExamMassStore; SaveNow and the shell-less branch
        /// of refreshExam also replace it with a store parsed from disk.
        /// </summary>
        private static ClientExamMassStore massStore;
        /// <summary>
        /// Created lazily by getFileStore; methods that touch attachments call getFileStore first
        /// when it is still null.
        /// </summary>
        internal ClientFileStore filestore;
        /// <summary>
        /// Set through UserDisplayName. A non-null value switches the shell-less branches into a
        /// mode where adds return null, removals do nothing and updates are not saved.
        /// </summary>
        private string _UserName;
        /// <summary>
        /// Reset at the start of each ReadXml and set when a question element fails to load;
        /// exposed through errorWhileLoading.
        /// </summary>
        private bool _errorWhileLoading;

        /// <summary>
        /// Guards the check-and-load of massStore in getClientExamMassStore.
        /// </summary>
        public static object lockObj = new object();


        /// <summary>
        /// Private, so instances come only from the static factories in this class; the three maps
        /// and _storePath are filled by their field initializers before this body runs.
        /// </summary>
        private ClientExamMassStore(ClientExam.ClientShell p_clientshell, bool StandAlone)
        {
            _ClientShell = p_clientshell;
            _StandAlone = StandAlone;
        }

        /// <summary>
        /// Leaves the shell null and _StandAlone false, so a store built this way works only on its
        /// own maps and SaveAllResources never writes from it.
        /// </summary>
        private ClientExamMassStore()
        {

        }

        /// <summary>
        /// Held apart from the exams map, so it is neither written by WriteXml nor found by
        /// getExam.
        /// </summary>
        private examProperties.ExamDetail tmpExam;
        /// <summary>
        /// This saves the exam internally but doesnt send it to be saved to disk yet
        /// </summary>
        /// <returns></returns>
        internal examProperties.ExamDetail AddTmpExam()
        {
            // uint.MaxValue is the null ID used across this class and marks the exam as not yet
            // stored; a second call replaces any earlier temporary exam.
            tmpExam = new examProperties.ExamDetail(uint.MaxValue, this);

            if (_ClientShell != null)
            {
                tmpExam.TeacherUserName = _ClientShell.strUserName;
                tmpExam.TeacherComputer = _ClientShell.strComputerName;
            }

            return tmpExam;
        }
        
        internal bool HasTmpExam()
        {
            return !(tmpExam==null);
        }

        internal examProperties.ExamDetail GetTmpExam()
        {
            return tmpExam;
        }

        internal void resetTmpExam()
        {
            tmpExam = null;
        }


        /// <summary>
        /// Returns the cached shared store unless getFreshCopy is set or none exists yet. In that
        /// case it asks the shell for the whole store as XML and parses it with StandAlone false.
        /// If the shell returns null, the previous value is returned unchanged, and that value may
        /// itself be null.
        /// </summary>
        public static ClientExamMassStore getClientExamMassStore(ClientExam.ClientShell p_ClientShell, bool getFreshCopy)
        {
            lock (ClientExamMassStore.lockObj)
            {
                if (getFreshCopy || massStore == null)
                {
                    String XMLMassString = p_ClientShell.GetMassStore();

                    if (XMLMassString != null)
                    {
                        massStore = ClientExamMassStore.PopulateFromXMLStr(p_ClientShell, XMLMassString, false);
                    }
                }
            }

            return massStore;
        }


        /// <summary>
        /// Clears the shared instance so the next getClientExamMassStore call reloads from the
        /// shell; this assignment does not take lockObj.
        /// </summary>
        public static void ClearMassStore()
        {
            massStore = null;
        }


        /// <summary>
        /// Builds a store with no shell. With StandAlone true, adds and updates save to _storePath;
        /// otherwise they only change memory.
        /// </summary>
        internal static ClientExamMassStore newClientExamMassStore(bool StandAlone)
        {
            ClientExamMassStore store = new ClientExamMassStore(null, StandAlone);
            return store;
        }


        internal ClientExam.ClientShell getClientShell()
        {
            return _ClientShell;
        }

        public string UserDisplayName
        {
            get { return _UserName; }
            // Null is ignored. Once a user name is set it cannot be cleared through this property,
            // and the store stays in the no-editing mode described at _UserName.
            set
            {
                if (value != null)
                {
                    _UserName = value;
                }
            }
        }



        /// <summary>
        /// Creates the file store on first use, with the same shell and standalone flag. The null
        /// check runs before ClientFileStore.lockObj is taken and is not repeated inside it.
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
        /// Maps an answer to its display label by testing its runtime type in turn. The first
        /// matching type wins, and null or any other type gives an empty string.
        /// </summary>
        public static String getUIStringForType(examProperties.AnswerDetail ans)
        {

            if (ans is examdata.client.examProperties.answers.Attachment)
                return "Attach";

            if (ans is examdata.client.examProperties.answers.ColourPic)
                return "Paint Picture";

            if (ans is examdata.client.examProperties.answers.DragDrop)
                return "Drag Drop";

            if (ans is examdata.client.examProperties.answers.DropDown)
                return "Drop Down";

            if (ans is examdata.client.examProperties.answers.Essay)
                return "Essay";

            if (ans is examdata.client.examProperties.answers.HotSpot)
                return "Hot Spot";

            if (ans is examdata.client.examProperties.answers.Match)
                return "Match";

            if (ans is examdata.client.examProperties.answers.MultiChoice)
                return "Multiple Choice";

            if (ans is examdata.client.examProperties.answers.OrderRank)
                return "Order / Rank";


            return "";
        }






        /// <summary>
        /// Local caches keyed by ID. With a shell they hold only the items fetched or created so
        /// far; without one they are the full contents of the store.
        /// </summary>
        private ClientStore<examProperties.ExamDetail> exams = new ClientStore<examProperties.ExamDetail>();
        private ClientStore<examProperties.Question> questions = new ClientStore<examProperties.Question>();
        private ClientStore<examProperties.GradingScheme> grades = new ClientStore<examProperties.GradingScheme>();

        /// <summary>
        /// With a shell, the server issues the ID and the new scheme is cached but not sent back.
        /// Without a shell and without a user name, the next local ID is used and the store is
        /// saved at once. Otherwise null is returned.
        /// </summary>
        public override examProperties.GradingScheme AddGradeScheme()
        {
            if (_ClientShell != null)
            {
                uint id = _ClientShell.AddGradeScheme();

                examProperties.GradingScheme newGrade = new examProperties.GradingScheme(id, this);

                grades.updateItem(id, newGrade);

                Log.LogMessage("Exam.client.massstore", LogLevel.Info,
                    "Grade Added {0}:{1} - SavingResources", newGrade.GetID(), newGrade.Name);

                return newGrade;
            }
            else
            {

                if (_UserName == null)
                {
                    uint index = grades.getNextID();
                    examProperties.GradingScheme exam = new examProperties.GradingScheme(index, this);

                    grades.updateItem(index, exam);

                    this.SaveAllResources();

                    return exam;
                }
                else
                {
                    //would need to get the reference from the server really
                    //but we dont edit for these purposes anyway
                    return null;
                }

            }
        }




        /// <summary>
        /// Same three-way branch as AddGradeScheme. Here a server ID of uint.MaxValue is logged and
        /// answered with null, and the teacher's name and computer are stamped from the shell.
        /// </summary>
        public override examProperties.ExamDetail AddExam()
        {
            if (_ClientShell != null)
            {
                uint id = _ClientShell.AddExam();

                if (id == uint.MaxValue)
                {
                    Log.LogMessage("exam.client.massstore", LogLevel.Error, "ERROR AddExam called with curInd=nullID");
                    return null;
                }

                examProperties.ExamDetail newExam = new examProperties.ExamDetail(id, this);
                newExam.TeacherUserName = _ClientShell.strUserName;
                newExam.TeacherComputer = _ClientShell.strComputerName;

                exams.updateItem(id, newExam);

                Log.LogMessage("Exam.client.massstore", LogLevel.Info,
                    "Exam Added {0}:{1} - SavingResources", newExam.GetID(), newExam.Name);

                return newExam;
            }
            else
            {
                // The local branch sets no teacher details and saves the whole store straight
                // away.
                if (_UserName == null)
                {
                    uint index = exams.getNextID();
                    examProperties.ExamDetail exam = new examProperties.ExamDetail(index, this);

                    exams.updateItem(index, exam);

                    this.SaveAllResources();

                    return exam;
                }
                else
                {
                    //would need to get the reference from the server really
                    //but we dont edit for these purposes anyway
                    return null;
                }
            }
        }

        /// <summary>
        /// can throw invalid exceptions
        /// </summary>
        /// <returns></returns>
        public override examProperties.Question AddQuestion()
        {
                // Unlike AddExam, a null ID from the server throws InvalidQuestionException rather
                // than returning null, so callers such as ImportNewExam get an exception instead
                // of a null.
                if (_ClientShell != null)
                {
                    uint id = _ClientShell.AddQuestion();

                    if (id == uint.MaxValue)
                    {
                        Log.LogMessage("exam.client.massstore", LogLevel.Error, "ERROR updateQuestion called with curInd=nullID");
                        throw new InvalidQuestionException("add exam returned null id this is wrong", null);
                    }

                    examProperties.Question newQuestion = new examProperties.Question(id, this);

                    questions.updateItem(id, newQuestion);

                    Log.LogMessage("Exam.client.massstore", LogLevel.Info,
                        "importQuestion Added {0}:{1} - SavingResources", newQuestion.GetID(), newQuestion.Name);

                    return newQuestion;
                }
                else
                {
                    // The local branch does not call SaveAllResources. A new question reaches disk
                    // only when it is later passed to updateQuestion or another save runs.
                    if (_UserName == null)
                    {
                        uint index = questions.getNextID();
                        examProperties.Question question = new examProperties.Question(index, this);

                        questions.updateItem(index, question);

                        return question;
                    }
                    else
                    {
                        return null;
                    }
                }
        }


        /// <summary>
        /// can throw invalid exceptions
        /// </summary>
        /// <param name="curInd"></param>
        /// <param name="updatedQuestion"></param>
        public override void updateQuestion(uint curInd, examdata.client.examProperties.Question updatedQuestion)
        {
                // The null ID is rejected before anything is cached, so nothing is ever stored
                // under uint.MaxValue from here.
                if (curInd == uint.MaxValue)
                {
                    Log.LogMessage("exam.client.massstore", LogLevel.Error, "ERROR updateQuestion called with curInd=nullID");
                    throw new InvalidQuestionException("updating a nullID question is invalid", null);
                }

                // The cache is updated first in every mode. Afterwards the change is pushed to the
                // shell, or the store is saved when there is no shell and no user name. With a
                // user name and no shell, the change stays in memory only.
                questions.updateItem(curInd, updatedQuestion);

                Log.LogMessage("Exam.client.massstore", LogLevel.Info,
                    "importQuestion updated {0}:{1} - SavingResources", updatedQuestion.GetID(), updatedQuestion.Name);


                if (_ClientShell != null)
                {
                    _ClientShell.updateQuestion(curInd, updatedQuestion);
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
        /// can throw invalid exceptions
        /// </summary>
        /// <param name="curInd"></param>
        /// <param name="updatedExam"></param>
        public override void updateExam(uint curInd, examProperties.ExamDetail updatedExam)
        {
                // Same order as updateQuestion: reject the null ID, cache, then push to the shell
                // or save locally.
                if (curInd == uint.MaxValue)
                {
                    Log.LogMessage("exam.client.massstore", LogLevel.Error, "ERROR updateExam called with curInd=nullID");
                    throw new InvalidExamException("updating a nullID question is invalid", null);
                }

                exams.updateItem(curInd, updatedExam);

                Log.LogMessage("Exam.client.massstore", LogLevel.Info,
                    "importExam updated {0}:{1} - SavingResources", updatedExam.GetID(),
                    updatedExam.Name);



                if (_ClientShell != null)
                {
                    _ClientShell.updateExam(curInd, updatedExam);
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
        /// can throw invalid exceptions
        /// </summary>
        /// <param name="curInd"></param>
        /// <param name="updatedGrade"></param>
        public override void updateGrade(uint curInd, examProperties.GradingScheme updatedGrade)
        {
            // No null-ID check is made here; the scheme is cached under the ID as given.
            grades.updateItem(curInd, updatedGrade);

            Log.LogMessage("Exam.client.massstore", LogLevel.Info,
                "importGrade updated {0}:{1} - SavingResources", updatedGrade.GetID(), updatedGrade.Name
                );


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



        //must initlaise the storepath and filestore first, retrieve from mass store
        //WARNING CAN BE NULL
        public override examProperties.Question getQuestion(uint index)
        {
            //May Be Null
            examProperties.Question retVal = questions.getByID(index);

            // A cache miss goes to the server only for a real ID and only with a shell. The
            // returned XML is parsed into a Question tied to this store and cached, so the next
            // call is served from memory. A null or empty reply leaves the result null.
            if (retVal == null && index != uint.MaxValue && _ClientShell != null)
            {
                //If we cannot find the ID in our questions list, try the server
                String strQ = _ClientShell.getQuestionById(index);

                if (!String.IsNullOrEmpty(strQ))
                {

                    System.IO.StringReader sr = new System.IO.StringReader(strQ);

                    XmlTextReader reader = new XmlTextReader(sr);
                    // With no resolver, the reader fetches no external DTDs or entities named in
                    // the server's XML.
                    reader.XmlResolver = null;

                    retVal = new examProperties.Question(this, reader);

                    questions.updateItem(index, retVal);
                }
            }

            return retVal;
        }

        /// <summary>
        /// With a shell, the item leaves the cache only when bool.TryParse reads the shell's reply
        /// as true; an unparsable reply or false leaves the cache untouched. Without a shell, the
        /// local copy is removed and saved only when no user name is set.
        /// </summary>
        public void removeQuestion(uint ID)
        {
            if (ID != uint.MaxValue)
            {
                if (_ClientShell != null)
                {
                    bool removed = false;
                    if (bool.TryParse(_ClientShell.removeQuestionById(ID), out removed) && removed == true)
                    {
                        questions.removeItem(ID);
                    }
                }
                else
                {
                    if (_UserName == null)
                    {
                        questions.removeItem(ID);
                        SaveAllResources();
                    }
                }
            }
        }

        /// <summary>
        /// Deletes the exam's questions before the exam itself. With a shell, the first question
        /// the server refuses stops the whole removal: questions already deleted stay deleted and
        /// the exam remains. For example, with questions 4, 9 and 12, if 9 is refused, 4 is gone
        /// from server and cache while 9, 12 and the exam stay.
        /// </summary>
        public void removeExam(uint ID)
        {
            if (ID != uint.MaxValue)
            {
                if (_ClientShell != null)
                {
                    bool removed = false;
                    // getExam may fetch the exam from the server first, so its questions are found
                    // even when the exam was not cached.
                    examProperties.ExamDetail ed = getExam(ID);

                    if (ed != null)
                    {
                        for (int i = 0; i < ed.GetNumberOfQuestions(); i++)
                        {
                            examProperties.Question q = ed.GetQuestion(i);
                            if (q != null)
                            {
                                uint qid = q.GetID();
                                if (bool.TryParse(_ClientShell.removeQuestionById(qid), out removed) && removed == true)
                                {
                                    questions.removeItem(qid);
                                }
                                else
                                {
                                    Log.LogMessage("Exam.client.massstore" , LogLevel.Info,"Cannot delete question {0}, So NOT deleting exam {1}" , qid , ID);
                                    return;
                                }
                            }

                        }
                    }

                    if (bool.TryParse(_ClientShell.removeExamById(ID), out removed) && removed == true)
                    {
                        exams.removeItem(ID);
                    }
                }
                else
                {
                    // Locally, nothing happens when the exam is not found. Otherwise its questions
                    // and the exam leave the maps and the store is saved once.
                    if (_UserName == null)
                    {
                        examProperties.ExamDetail exam = getExam(ID);

                        if (exam != null)
                        {
                            for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
                            {
                                examProperties.Question question = exam.GetQuestion(i);

                                if (question != null)
                                {
                                    questions.removeItem(question.GetID());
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
        /// Only the shell branch removes anything; without a shell this method changes nothing in
        /// any mode.
        /// </summary>
        public void removeGrade(uint ID)
        {
            if (ID != uint.MaxValue)
            {
                if (_ClientShell != null)
                {
                    bool removed = false;
                    if (bool.TryParse(_ClientShell.removeGradeById(ID), out removed) && removed == true)
                    {
                        grades.removeItem(ID);
                    }
                }
            }
        }

        //must initlaise the storepath and filestore first, retrieve from mass store
        //WARNING CAN BE NULL
        public override examdata.client.examProperties.ExamDetail getExam(uint index)
        {
            //may be !!!!NULL!!!!
            examdata.client.examProperties.ExamDetail retVal = exams.getByID(index);

            // A miss goes to the server for a real ID when there is a shell. Unlike getQuestion,
            // only a null reply is skipped, and the parsed exam is cached under the requested
            // index.
            if (retVal == null && index != uint.MaxValue)
            {
                if (_ClientShell != null)
                {
                    //If we cannot find the ID in our exams list, try the server

                    String strExam = _ClientShell.getExamById(index);

                    if (strExam != null)
                    {
                        System.IO.StringReader sr = new System.IO.StringReader(strExam);

                        XmlTextReader reader = new XmlTextReader(sr);
                        reader.XmlResolver = null;

                        retVal = new examProperties.ExamDetail(this, reader);

                        exams.updateItem(index, retVal);
                    }
                }

            }

            return retVal;
        }


        //must initlaise the storepath and filestore first, retrieve from mass store
        //WARNING CAN BE NULL
        public override examProperties.GradingScheme getGradeScheme(uint index)
        {
            //may be !!!!NULL!!!!
            examProperties.GradingScheme retVal = grades.getByID(index);

            // Same fetch-and-cache pattern as getExam, applied to grading schemes.
            if (retVal == null && index != uint.MaxValue )
            {
                if (_ClientShell != null)
                {
                    //If we cannot find the ID in our grades list, try the server

                    String strGrad = _ClientShell.getGradeById(index);

                    if (strGrad != null)
                    {
                        System.IO.StringReader sr = new System.IO.StringReader(strGrad);

                        XmlTextReader reader = new XmlTextReader(sr);
                        reader.XmlResolver = null;

                        retVal = new examProperties.GradingScheme(this, reader);

                        grades.updateItem(index, retVal);

                    }
                }

            }
            return retVal;
        }



        /// <summary>
        /// These return keys of cached items only; with a shell, items never fetched or created are
        /// not included.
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
        /// Default location built from two StaticValues constants; the StorePath setter replaces
        /// it.
        /// </summary>
        private string _storePath = StaticValues.StandAloneMassStoreDir + StaticValues.MassStoreFileName;
        internal string StorePath
        {
            get
            {
                return _storePath;
            }
            // Setting the path also creates the file store if needed and points it at the same
            // directory, so the XML file and its attachments sit together. For example,
            // "stores/mass.xml" gives the file store "stores" followed by the platform's directory
            // separator.
            set
            {
                _storePath = value;

                ((ClientFileStore)(getFileStore())).StorePath = Path.GetDirectoryName(value) + Path.DirectorySeparatorChar;
            }
        }

        /// <summary>
        /// Writes only for a standalone store; in every other mode this does nothing.
        /// </summary>
        public void SaveAllResources()
        {
            if (_StandAlone)
            {
                SaveNow(this._storePath);
            }
        }

        /// <summary>
        /// Backs up any existing file, serializes this store over it, then rereads and parses the
        /// result to prove it loads. On failure, the backup is copied back and deleted, and the
        /// file at savePath is parsed into the shared massStore. If restoring or reparsing fails,
        /// the user is shown an error and the application is asked to exit.
        /// </summary>
        internal void SaveNow(String savePath)
        {

            bool backedUp = false;
            if (File.Exists(savePath))
            {
                //lets do a backup instead..
                backedUp = true;
            }

            string backupName = null;
            if (backedUp)
            {
                // The backup name inserts "Copy" before the last dot, so "exams.xml" becomes
                // "examsCopy.xml". A path with no dot makes Substring throw here, before the try
                // block. After a successful save the copy is left in place.
                backupName = savePath.Substring(0, savePath.LastIndexOf("."))
                    + "Copy" + savePath.Substring(savePath.LastIndexOf("."));

                File.Copy(savePath, backupName, true);

                Log.LogMessage("exam.client.massstore", LogLevel.Serialize,
                    "Save Resources- backup old saves mass={0}", backupName);

            }

            try
            {
                XMLSerialize.FileSerialize(savePath, this, typeof(ClientExamMassStore), false, false);

                Log.LogMessage("exam.client.massstore", LogLevel.Serialize,
                    "save as standalone mass={0}", savePath);

                // The parsed store is discarded. This reload only checks that the written file can
                // be read back, and an exception sends control to the restore path.
                string str =  File.ReadAllText(savePath);

                PopulateFromXMLStr(null, str , false);
                Log.LogMessage("exam.client.massstore", LogLevel.Serialize,
                    "standalone mass reloaded and IS valid");
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.client.massstore", LogLevel.Serialize,
                    "Exception saving mass store ex={0}", ex.ToString());

                if (backedUp)
                {
                    try
                    {
                        File.Copy(backupName, savePath, true);

                        Log.LogMessage("exam.client.massstore", LogLevel.Serialize,
                            "backup massstore has been restored");

                        //also delete the copy we have left
                        File.Delete(backupName);
                    }
                    catch (Exception ex2)
                    {
                        Log.LogMessage("exam.client.massstore", LogLevel.Serialize,
                            "exception restoring backup massstore ex={0}", ex2.ToString());


                        MessageBoxEx.Show(ClientExam.ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName,
                                ClientExam.ClientShell.getLanguagePhrase("Invalid Exam Store"));
                        Application.Exit();
                    }
                }

                // This reload runs whether or not a backup existed, and its result replaces the
                // shared massStore rather than this instance.
                String str = File.ReadAllText(savePath);
                try
                {
                    massStore = PopulateFromXMLStr(null, str, true);
                }
                catch (Exception ex3)
                {
                    Log.LogMessage("exam.client.massstore", LogLevel.Serialize,
                     "exception loading restored backup massstore ex={0}", ex3.ToString());

                    MessageBoxEx.Show(ClientExam.ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName,
                                ClientExam.ClientShell.getLanguagePhrase("Invalid Exam Store"));
                    Application.Exit();
                }


            }
        }

        /// <summary>
        /// Returning null follows the IXmlSerializable convention for types that supply no schema.
        /// </summary>
        public XmlSchema GetSchema() { return null; }




        /// <summary>
        /// Copies an exam with its grading scheme, questions and attachments into this store's maps
        /// and file store, replacing items that have the same IDs. Nothing is saved here.
        /// </summary>
        internal void CopyWholeExam(examdata.client.examProperties.ExamDetail exam)
        {
            if (filestore == null)
            {
                this.getFileStore();
            }

            exams.updateItem(exam.GetID(), exam);

            // A grading ID of uint.MaxValue means none is applied, so no scheme is copied.
            if (exam.gradingToApplyID != uint.MaxValue)
            {
                grades.updateItem(exam.gradingToApplyID, exam.getGradingToApply());
            }

            for (int j = 0; j < exam.GetNumberOfQuestions(); j++)
            {
                examProperties.Question q = exam.GetQuestionByIndexInThisExam(j);

                questions.updateItem(q.GetID(), q);

                examProperties.QuestionDetail qDetail = q.questionDetail;

                // Question attachments are written under their existing IDs; the answer detail
                // saves its own attachments in the call that follows.
                for (int k = 0; k < qDetail.getNumOfAttachments(); k++)
                {
                    filestore.updateFile(qDetail.getAttachmentID(k), qDetail.getAttachment(k));
                }

                q.answerDetail.saveAttachmentToStore(filestore);

            }
        }


        public bool errorWhileLoading
        {
            get { return _errorWhileLoading; }
        }


        /// <summary>
        /// Scans every node of the document and builds an item from each element named Exam,
        /// Question or GradingScheme. Each is read through a subtree reader, so its constructor
        /// sees only its own element. Items are keyed by the ID they report, and an existing item
        /// with that ID is replaced. Any other node is skipped.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            _errorWhileLoading = false;

            while (reader.Read())
            {
                switch (reader.Name)
                {
                    case "Exam":

                        examProperties.ExamDetail exam = new examProperties.ExamDetail(this, reader.ReadSubtree());
                        exams.updateItem(exam.GetID(), exam);

                        Log.LogMessage("Exam.client.massstore", LogLevel.Serialize, "importExam load id={0}", exam.GetID());

                        break;

                    case "Question":

                        examProperties.Question question = new examProperties.Question(this, reader.ReadSubtree());

                        // An invalid question is dropped rather than cached, and the flag lets
                        // callers tell a partial load from a complete one.
                        if (question.invalid)
                        {
                            Log.LogMessage("exam.client.massstore", LogLevel.Serialize, "invalid question while loading");
                            _errorWhileLoading = true;
                        }
                        else
                        {
                            questions.updateItem(question.GetID(), question);

                            Log.LogMessage("Exam.client.massstore", LogLevel.Serialize, "importQuestion load id={0}", question.GetID());
                        }

                        break;

                    case "GradingScheme":

                        //and make sure we add it to our list
                        examProperties.GradingScheme grading = new examProperties.GradingScheme(this, reader.ReadSubtree());

                        grades.updateItem(grading.GetID(), grading);

                        Log.LogMessage("Exam.client.massstore", LogLevel.Serialize, "importGrade load id={0}", grading.GetID());

                        break;
                }
            }
        }
        /// <summary>
        /// Writes all exams, then all questions, then all grading schemes. Each is wrapped in an
        /// element carrying its key as the ID attribute, and keys whose lookup returns null are
        /// skipped. ReadXml later picks these elements out by name.
        /// </summary>
        public void WriteXml(XmlWriter writer)
        {
            uint[] keys = exams.GetKeys();

            for (int i = 0; i < keys.Length; i++)
            {
                uint key = keys[i];

                examdata.client.examProperties.ExamDetail exam = exams.getByID(key);

                if (exam != null)
                {
                    writer.WriteStartElement(XML_ExamsTag);
                    string tmpkey = "" + key;
                    if (!String.IsNullOrEmpty(tmpkey)) writer.WriteAttributeString(XML_IDTag, tmpkey);

                    if (exam != null) exam.XmlSerialize(writer);

                    writer.WriteEndElement();
                }
            }

            uint[] questionKeys = questions.GetKeys();

            for (int i = 0; i < questionKeys.Length; i++)
            {
                uint key = questionKeys[i];

                examdata.client.examProperties.Question question = questions.getByID(key);

                if (question != null)
                {
                    writer.WriteStartElement(XML_QuestionsTag);
                    string tmpkey = "" + key;
                    if (!String.IsNullOrEmpty(tmpkey)) writer.WriteAttributeString(XML_IDTag, tmpkey);

                    if (question != null) question.XmlSerialize(writer);

                    writer.WriteEndElement();
                }
            }

            uint[] gradeKeys = grades.GetKeys();

            for (int i = 0; i < gradeKeys.Length; i++)
            {
                uint key = gradeKeys[i];

                examdata.client.examProperties.GradingScheme grade = grades.getByID(key);

                if (grade != null)
                {
                    writer.WriteStartElement(XML_GradesTag);

                    string tmpkey = "" + key;

                    if (!String.IsNullOrEmpty(tmpkey)) writer.WriteAttributeString(XML_IDTag, tmpkey);

                    if (grade != null) grade.XmlSerialize(writer);

                    writer.WriteEndElement();
                }
            }

        }


        /// <summary>
        /// Deletes an attachment only when there is a shell, the ID is real, and the
        /// ServerContainsID reply parses as false. Even then, every cached exam's questions are
        /// scanned, and the first one using the ID keeps the file and makes the method return
        /// false. Every other path also returns false without deleting.
        /// </summary>
        internal bool removeFile(uint id)
        {
            if (id != uint.MaxValue && _ClientShell != null)
            {
                //Some validation before we delete the file from the ALL File store
                bool removed = true;

                // TryParse overwrites the initial true, and the condition also needs the parse to
                // succeed, so an unparsable reply falls through to the final false.
                if (bool.TryParse(_ClientShell.ServerContainsID(id), out removed) && removed == false)
                {

                    //if the server doesnt contain the id in its mass store, then we must make sure 
                    //we are not using it locally in our mass store...

                    uint[] exs = exams.GetKeys();

                    foreach (uint key in exs)
                    {
                        examdata.client.examProperties.ExamDetail exam = exams.getByID(key);

                        for (int j = 0; j < exam.GetNumberOfQuestions(); j++)
                        {
                            if (exam.GetQuestionByIndexInThisExam(j).containsAttachmentID(id))
                            {
                                return false;
                            }
                        }
                    }

                    getFileStore().removeFile(id);
                    return true;
                }
            }
            return false;
        }







        /// <summary>
        /// Each question gets a new ID from AddQuestion and is written back under it. The exam is
        /// then added and saved under its own new ID, and both are refreshed. The teacher's name and
        /// computer come from _ClientShell when there is one; without a shell, AddQuestion and
        /// AddExam return null in a store that has a user name.
        /// </summary>
        public uint ImportNewExam(examdata.client.examProperties.ExamDetail importExam, Boolean isOldExam)
        {
            //Call our server and find IDs for our exam and questions
            //Store the following questions
            for (int j = 0; j < importExam.GetNumberOfQuestions(); j++)
            {
                // The new ID comes from AddQuestion, so with a shell it is issued by the server.
                // The imported question and the exam's index list are then switched to it.
                uint id = this.AddQuestion().GetID();

                examdata.client.examProperties.Question question = importExam.GetQuestionByIndexInThisExam(j);


                question.SetID(id);
                importExam.questionsStoreIndexIds[j] = id;

                // An old-format exam's pictures were ripped into the file store of the store that
                // converted it, so its attachments are copied here like any other exam's.
                {
                    //because we populate from the serialisation, things dont get setup properly in our local objects,
                    //so we need to re add the attachments into our file store if they arent already there.
                    //(on same comp) or save them in our new corresponding store (on diff comp).

                    if (filestore == null)
                    {
                        // getFileStore assigns filestore, so the addFile calls below have a store
                        // to write into.
                        this.getFileStore();
                    }


                    //For each attachment we need to see that it is saved here,
                    //if not we need to import it (also keeping track of id changes)
                    //we then need to update our sotred question

                    examdata.client.examProperties.QuestionDetail qd = question.questionDetail;

                    //KEY object id on OTHER COMPUTER->object id HERE
                    Dictionary<uint, uint> dict = new Dictionary<uint, uint>();

                    // Each attachment is added to this file store as a new item, and its slot is
                    // pointed at the new ID. The dictionary stops a file listed twice from being
                    // added twice. For example, with IDs 5, 5 and 7: the first 5 is added and
                    // gets, say, 20; the second 5 reuses 20; 7 is added as another new item.
                    for (int k = 0; k < qd.getNumOfAttachments(); k++)
                    {
                        examdata.client.examProperties.AttachmentItem ai = qd.getAttachment(k);

                        //Dodgey check needed for 2 positions in the list having the same UID..
                        if (dict.ContainsKey(ai.GetID()))
                        {
                            qd.setAttachment(k, dict[ai.GetID()]);
                        }
                        else
                        {
                            uint oldID = ai.GetID();

                            examdata.client.examProperties.AttachmentItem ai2 =
                                this.filestore.addFile(ai);

                            dict.Add(oldID, ai2.GetID());

                            qd.setAttachment(k, ai2.GetID());
                        }
                    }

                    //also for our answerattachments
                    question.answerDetail.AddAttachmentToStoreAsNew(this.filestore);
                }
                //Now save our updated question, assuming the other stuff worked...
                this.updateQuestion(id, question);
            }

            // The exam gets its ID only after every question is stored, and updateExam then saves
            // it with the rewritten question list. The refresh calls reload it from the shell, or
            // in shell-less mode from the file on disk.
            uint examIDFromServer = this.AddExam().GetID();

            importExam.SetID(examIDFromServer);
            // Rebinds the imported exam to this store before it is cached and saved.
            importExam.setMassStore(this);
            if (_ClientShell != null)
            {
                importExam.TeacherUserName = _ClientShell.strUserName;
                importExam.TeacherComputer = _ClientShell.strComputerName;
            }
            updateExam(examIDFromServer, importExam);
            this.refreshExam(importExam.GetID());

            foreach (uint questionId in importExam.questionsStoreIndexIds)
                this.refreshQuestion(questionId);

            return examIDFromServer;
        }




        /// <summary>
        /// Parses a whole store from one XML string into a new instance. Callers can check
        /// errorWhileLoading to learn whether any questions were dropped.
        /// </summary>
        public static ClientExamMassStore PopulateFromXMLStr(ClientExam.ClientShell clientshell, String serverStr, Boolean StandAlone)
        {
            System.IO.StringReader sr = new System.IO.StringReader(serverStr);

            XmlTextReader reader = new XmlTextReader(sr);
            reader.XmlResolver = null;

            ClientExamMassStore ems = new ClientExamMassStore(clientshell, StandAlone);

            ems.ReadXml(reader);

            return ems;

        }

        /// <summary>
        /// Builds a fresh store with no shell that is not standalone, from an old-format exam. It
        /// holds one exam and one question per old question, in order, placed at positions 0, 1, 2
        /// and so on. SaveAllResources does nothing for such a store, so no mass-store file is
        /// written, though ripped images go into the file store.
        /// </summary>
        public static ClientExamMassStore ConvertOldExamFormatToNew(string xmlStr , string examName)
        {
            ExamDll.Exam oldexam = new ExamDll.Exam();
            oldexam.LoadSerialize(xmlStr);

            ClientExamMassStore ems = new ClientExamMassStore(null, false);

            examProperties.ExamDetail ed = ems.AddExam();

            if (oldexam.ExamComplete)
                ed.finishExam();

            // The old duration is multiplied by 60, so 45 becomes 2700.
            ed.TimeAllowed = oldexam.ExamDuration * 60;

            int counter = 0;
            foreach (ExamDll.Question oldQ in oldexam.Questions)
            {
                examProperties.Question q = ems.AddQuestion();
                
                ed.AddQuestion(q, counter);

                List<uint> attachments = new List<uint>();
                string text = "";
                bool raw = true;
                // Text that starts with an RTF header is turned into plain text with a
                // RichTextBox, and its embedded bitmaps are ripped into files. Each file is read
                // back and added to the file store as an IMAGE attachment. If anything in that
                // path throws, the raw RTF string is kept as the text instead.
                if (oldQ.TheQuestion.StartsWith("{\\rtf") )
                {
                    try
                    {
                        RichTextBox tempRTB = new RichTextBox();
                        tempRTB.Rtf = oldQ.TheQuestion;
                        text = tempRTB.Text;
                        tempRTB = null;

                        List<RtfBitmapRipper.RawBitmapData> images = RtfBitmapRipper.RipBitmapsFromRtf(oldQ.TheQuestion,
                            Path.GetFileNameWithoutExtension(examName), oldQ.QuestionNumber);

                        foreach (RtfBitmapRipper.RawBitmapData image in images)
                        {
                            examdata.client.examProperties.AttachmentItem ai = new examdata.client.examProperties.AttachmentItem();
                            ai.readInFile(image.filepath + image.filename);
                            ai.FileName = image.filename;
                            ai.size = new Size(image.imgWidth, image.imgHeight);

                            ai.AttachType = examdata.client.examProperties.AttachmentType.IMAGE;

                            attachments.Add(ems.getFileStore().addFile(ai).GetID());
                        }


                        raw=false;
                    }
                    catch (Exception)
                    {
                        raw = true;              
                    }
                }


                if (raw)
                {
                    text = oldQ.TheQuestion;
                }

                // Replaces the question detail AddQuestion created with one carrying the text and
                // any image IDs gathered above.
                q.questionDetail = new examdata.client.examProperties.QuestionDetail(ems, text, attachments);



                // Only essay and the two multiple-choice kinds get an answer mapping; any other
                // old type leaves answerDetail as it was after AddQuestion.
                switch (oldQ.QuestionType)
                {
                    case ExamDll.EQuestionType.TYPE_ESSAY:
                        examdata.client.examProperties.answers.Essay essay =
                             new examdata.client.examProperties.answers.Essay(null);
                        q.answerDetail = essay;
                        essay.UserText = oldQ.TheWrittenAnswer;

                        // Every old answer marked correct is added as a correct answer, in the old
                        // collection's order.
                        foreach (ExamDll.Answer answer in oldQ.PossibleAnswers.Values)
                        {
                            if (answer.IsCorrect)
                            {
                                essay.addCorrectAnswer(answer.TheAnswer);
                            }
                        }

                        break;

                    case ExamDll.EQuestionType.TYPE_MULTIPLECHOICE_MANY:
                    case ExamDll.EQuestionType.TYPE_MULTIPLECHOICE_1:

                        examdata.client.examProperties.answers.MultiChoice multi =
                            new examdata.client.examProperties.answers.MultiChoice(null);
                        q.answerDetail = multi;

                        int count = 0;
                        foreach (ExamDll.Answer answer in oldQ.PossibleAnswers.Values)
                        {
                            // Each old answer becomes an item at the next position, with its
                            // correctness flag. Afterwards, single-answer questions allow one
                            // selection and the many-answer kind uses the unlimited setting.
                            multi.addAnswer(new examdata.client.examProperties.answers.Item(null, answer.TheAnswer), count, answer.IsCorrect);
                            count++;
                        }

                        if (oldQ.QuestionType == ExamDll.EQuestionType.TYPE_MULTIPLECHOICE_1)
                            multi.MaxToSelect = 1;
                        else
                            multi.MaxToSelect = StaticValues.MultiChoice_SELECT_UNLIMITED;

                        break;
                }



                counter++;
            }

            return ems;
        }


        /// <summary>
        /// Loads attachments from the given file into the file store, creating the file store first
        /// if needed.
        /// </summary>
        public void PopulateFromBinFile(String filename)
        {
            this.getFileStore().PopulateFromBinFile(filename);
        }

        /// <summary>
        /// With a shell, the server provides the summary; otherwise it is built from the local
        /// grades map as ID to name.
        /// </summary>
        public override Dictionary<uint, string> GetGradingSchemeSummaryList()
        {
            if (_ClientShell != null)
            {
                return _ClientShell.GetGradingSchemeSummaryList();
            }
            else
            {
                Dictionary<uint, string> retVal = new Dictionary<uint, string>();

                uint[] keys = grades.GetKeys();

                for (int i = 0; i < keys.Length; i++)
                {
                    examProperties.GradingScheme answ = grades.getByID(keys[i]);

                    retVal.Add(answ.GetID(), answ.Name);
                }

                return retVal;
            }
        }


        //called when we should populate the values from disk
        // for multithreaded environments
        internal void refreshQuestion(uint p)
        {
            // With a shell, the cached question is dropped and fetched again through getQuestion.
            // In shell-less mode with no user name, the whole file at _storePath is reread, and
            // any failure shows an error and asks the application to exit.
            if (_ClientShell != null)
            {
                questions.removeItem(p);
                this.getQuestion(p);
            }
            else
            {
                if (_UserName == null)
                {
                    bool errors = false;
                    if (_storePath != null)
                    {
                        // Read outside the try, so a missing or unreadable file throws to the
                        // caller instead of reaching the message box.
                        String str = File.ReadAllText(_storePath);

                        try
                        {
                            // All three maps are cleared, not just questions, so every cached item
                            // is replaced by what is on disk.
                            exams.resetMap();
                            questions.resetMap();
                            grades.resetMap();

                            System.IO.StringReader sr = new System.IO.StringReader(str);

                            XmlTextReader reader = new XmlTextReader(sr);
                            reader.XmlResolver = null;

                            this.ReadXml(reader);

                            if (filestore != null)
                            {
                                // The file store reloads its attachments from its own StorePath.
                                filestore.populateFromBinFileWithExceptions(filestore.StorePath);
                            }
                        }
                        catch (Exception ex)
                        {
                            Log.LogMessage("exam.client.refreshQuestion", LogLevel.Serialize,
                                "error loading STANDALONE massstore or filestore ex={0}", ex.ToString());
                            errors = true;
                        }
                    }
                    else
                    {
                        errors = true;
                    }

                    if (errors)
                    {
                        MessageBoxEx.Show(ClientExam.ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName,
                                ClientExam.ClientShell.getLanguagePhrase("Invalid Exam Store"));
                        Application.Exit();
                    }

                }
            }
        }


        //called when we should populate the values from disk
        // for multithreaded environments
        internal void refreshExam(uint p)
        {
            // With a shell, this evicts and refetches one exam. In shell-less mode it parses the
            // file into a new store assigned to the shared massStore, leaving this instance's maps
            // unchanged.
            if (_ClientShell != null)
            {
                exams.removeItem(p);
                this.getExam(p);
            }
            else
            {
                if (_UserName == null)
                {
                    bool errors = false;
                    if (_storePath != null)
                    {


                        // As in refreshQuestion, a read failure here is not caught by the try
                        // below.
                        String str = File.ReadAllText(_storePath);

                        try
                        {
                            massStore = PopulateFromXMLStr(null, str, true);
                        }
                        catch (Exception ex)
                        {
                            Log.LogMessage("exam.client.refreshExam", LogLevel.Serialize,
                                "error loading STANDALONE massstore or filestore ex={0}", ex.ToString());
                            errors = true;
                        }

                    }
                    else
                    {
                        errors = true;
                    }

                    if (errors)
                    {
                        MessageBoxEx.Show(ClientExam.ClientShell.getLanguagePhrase("The File you have selected is invalid or corrupt, or does not have a valid FileStore Directory next to it called") + " " + StaticValues.FileStoreName,
                                ClientExam.ClientShell.getLanguagePhrase("Invalid Exam Store"));
                        Application.Exit();
                    }
                }
            }
        }





        /// <summary>
        /// Returns true at the first cached question that has attachments, and false when none has
        /// or the map is empty.
        /// </summary>
        internal Boolean needsFileStore()
        {
            //attachments?


            uint[] keys = this.getQuestionKeys();

            foreach (uint key in keys)
            {
                examProperties.Question q = this.getQuestion(key);

                if (q != null && q.hasAttachments())
                {
                    return true;
                }
            }

            return false;


        }



    }
}
