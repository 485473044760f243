/*
 * Keeps one shared, process-wide store of exams, questions and grading schemes, each in its own
 * ServerStore keyed by a uint ID, and persists them as XML to StaticValues.MassStoreFile.
 * getServerExamMassStore loads the store from that file on first use, or creates an empty one if
 * the file is missing or fails to load. Add, update and remove calls change the collections under
 * lockObj and then call flagNeedsSaving, which delays the save on a 30-second one-shot timer. When
 * that timer fires, or through ForceSerializeIfNeeded, a save runs: it copies the existing file,
 * writes the collections through WriteCore, then reads the file back as a check. If that fails,
 * the copy is restored and the shared reference is cleared. ReadXml rebuilds the collections from
 * the three list elements that WriteCore writes and moves each _nextID past the highest ID it
 * loads.
 */
using System;
using System.Collections.Generic;
using System.Timers;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using utils;
using examdata;
using examdata.client.examProperties;
using System.IO;
using stores;
using serverstores;

namespace serverstores
{
    /// <summary>
    /// The root element name matches the xmlRoot constant, so files written by WriteXml carry the
    /// same root that deserialization expects.
    /// </summary>
    [XmlRoot("ExamMassStore")]
    public class ServerExamMassStore : IExamMassStore, IXmlSerializable
    {
        public const string xmlRoot = "ExamMassStore";

        /// <summary>
        /// This is the shared instance that getServerExamMassStore hands out. resetMassStore and a
        /// failed save set it to null, so the next get rebuilds it from disk.
        /// </summary>
        private static ServerExamMassStore massStore;

        #region constructor

        /// <summary>
        /// Creation happens under lockObjStatic, so concurrent first callers all get one instance.
        /// A file that throws while loading is backed up with a timestamp and replaced by an empty
        /// store, so start-up goes on and the bad file is kept.
        /// </summary>
        public static ServerExamMassStore getServerExamMassStore()
        {
            lock (lockObjStatic)
            {
                if (massStore == null)
                {
                    // This stays false both when the file is absent and when loading it threw, and
                    // both cases end in a new empty store below.
                    bool loadedstores = false;
                    // check if temporary store exists
                    if (File.Exists(examdata.StaticValues.MassStoreFile))
                    {
                        try
                        {
                            massStore = FromSerialized();
                            Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "server massstore xml loaded");
                            loadedstores = true;
                        }
                        catch (Exception ex)
                        {
                            Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "Exception loading massstore ex={0}", ex.ToString());
                            // The backup has to come before the empty store, because the first
                            // save from that empty store overwrites the mass store file.
                            BackupStoresWithDate();
                            loadedstores = false;
                        }
                    }

                    if (!loadedstores)
                    {
                            // CreateDirectory does nothing if the directory already exists, and it
                            // ensures the first save has somewhere to write.
                            Directory.CreateDirectory(Path.GetDirectoryName(examdata.StaticValues.MassStoreFile));
                            massStore = new ServerExamMassStore();
                            Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "server massstore created");
                    }
                }
            }
            return massStore;
        }

        /// <summary>
        /// Copies the mass store file, and each file directly inside the file store directory, to
        /// names stamped yyyyMMddHHmmss. Any exception is logged and swallowed, so the caller's
        /// fallback to an empty store still runs.
        /// </summary>
        private static void BackupStoresWithDate()
        {
            try
            {
                // This keeps the path up to the last occurrence of the store extension. For
                // example, base + ext becomes base + "Backup" + yyyyMMddHHmmss + ext. If the
                // extension is absent, LastIndexOf gives -1, Substring throws, and the catch below
                // ends the backup.
                string ms = examdata.StaticValues.MassStoreFile.Substring(0,
                    examdata.StaticValues.MassStoreFile.LastIndexOf(ExamConstVariables.taltetraExamStoreExt));
                string massBackup = ms+"Backup"+DateTime.Now.ToString("yyyyMMddHHmmss")+ExamConstVariables.taltetraExamStoreExt;

                File.Copy(examdata.StaticValues.MassStoreFile, massBackup,true);
                // DateTime.Now is read again here, so the folder stamp can differ from the file
                // stamp if a second boundary passes between the two reads.
                string fileBackup=examdata.StaticValues.FileStoreDirectory+
                    "Backup"+DateTime.Now.ToString("yyyyMMddHHmmss") + "\\" ;

                Directory.CreateDirectory(fileBackup);
                // GetFiles is not recursive, so subfolders such as earlier Backup folders are not
                // copied into the new one.
                foreach (string fn in Directory.GetFiles(examdata.StaticValues.FileStoreDirectory))
                {
                    File.Copy(fn, fileBackup + Path.GetFileName(fn),true);
                }

                Log.LogMessage("exam.server.masstore", LogLevel.INFORM, "backup of massstore and filestore complete massstore={0} filestore={1}",
                    massBackup, fileBackup);
            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.server.masstore", LogLevel.INFORM, "Exception backing up stores with date ex={0}", ex.ToString());
            }
        }

        /// <summary>
        /// Returns a separate empty store that is not placed in the shared field. Its three
        /// collections start empty and its file store is not created yet.
        /// </summary>
        public static ServerExamMassStore getNewExamMassStore()
        {
            ServerExamMassStore massStore = new ServerExamMassStore();
            return massStore;
        }

        // used to force loading of the store from the xml file 
        public static void resetMassStore()
        {
            // This runs without lockObjStatic. The next getServerExamMassStore call finds null and
            // reloads the store from the file.
            massStore = null;
        }

        /// <summary>
        /// The instance lock guards the three collections and the saving steps. Monitor locks are
        /// re-entrant, so methods here that call each other while holding it do not block
        /// themselves.
        /// </summary>
        public object lockObj = new object();

        /// <summary>
        /// Each ServerStore's _nextID is the ID that the matching Add method gives to its next new
        /// item. ReadXml and CopyNextIDs also move it.
        /// </summary>
        private ServerStore<ExamDetail> exams = new ServerStore<ExamDetail>();
        private ServerStore<Question> questions = new ServerStore<Question>();
        private ServerStore<GradingScheme> grades = new ServerStore<GradingScheme>();

        /// <summary>
        /// Created on first use by getServerFileStore. resetFileStore clears it so the next access
        /// builds a new one and runs InitialRead again.
        /// </summary>
        private ServerFileStore _filestore;

        /// <summary>
        /// While this is true, flagNeedsSaving returns at once, so loading does not schedule a
        /// save.
        /// </summary>
        private bool loadingStore;

        /// <summary>
        /// A one-shot timer used to delay saving. Its Elapsed handler is attached in
        /// flagNeedsSaving and detached in SaveResources.
        /// </summary>
        private System.Timers.Timer saveTimer = new System.Timers.Timer();

        /// <summary>
        /// Private, so outside code gets instances only through the static factory methods and
        /// deserialization.
        /// </summary>
        private ServerExamMassStore()
        {
            
        }

        public void resetFileStore()
        {
            _filestore = null;
        }
        #endregion

        #region file store

        public override IFileStore getFileStore()
        {
            return getServerFileStore();
        }

        /// <summary>
        /// Lazy creation with no lock: the first caller builds the file store and reads its
        /// contents once, and later callers reuse it.
        /// </summary>
        private ServerFileStore getServerFileStore()
        {
           
            if (_filestore == null)
            {
                _filestore = new ServerFileStore();
                _filestore.InitialRead();
            }
            
            return _filestore;

        }
        

        #endregion

        #region add methods
        // adds the next new grade scheme
        public override GradingScheme AddGradeScheme()
        {
            GradingScheme curGrade;
            // Reading _nextID and adding the item happen together while other lockObj holders are
            // held off. Logging and scheduling the save come after the lock is released.
            lock (lockObj)
            {
                curGrade = new GradingScheme(grades._nextID, this);
                grades.addItem(curGrade);

               
            }
            Log.LogMessage("exam.server.massstore", LogLevel.DEBUG, "Grade Added {0}:{1} - SavingResources", curGrade.GetID(), curGrade.Name);
            flagNeedsSaving();
            return curGrade;
        }

        // adds the next new exam
        public override ExamDetail AddExam()
        {
            ExamDetail curExam;
            // Same pattern as AddGradeScheme: the new exam takes exams._nextID as its ID inside
            // the lock.
            lock (lockObj)
            {
               
                curExam = new ExamDetail(exams._nextID, this);
                this.exams.addItem(curExam);
            }

            Log.LogMessage("exam.server.massstore", LogLevel.DEBUG, "Exam Added {0}:{1} - SavingResources", curExam.GetID(), curExam.Name);
            flagNeedsSaving();
            return curExam;
        }
       // adds the next new question
        public override Question AddQuestion()
        {

            Question newQuestion;
            // The new question's ID comes from questions._nextID and it is stored under lockObj,
            // like the other Add methods.
            lock (lockObj)
            { 
                newQuestion = new Question(this.questions._nextID, this);
                questions.addItem(newQuestion);
            }

            Log.LogMessage("exam.server.massstore", LogLevel.DEBUG, "Question Added {0}:{1} - SavingResources", newQuestion.GetID(), newQuestion.Name);
            flagNeedsSaving();
            return newQuestion;
        }
        #endregion

        #region update methods

        // updates the supplied question at the given point in the store
        public override void updateQuestion(uint curInd, Question updatedQuestion)
        {
            // Rejects an index that was never handed out. For example, with _nextID = 5, index 5
            // is logged and ignored while index 4 is stored. This check runs before the lock is
            // taken.
            if (curInd >= this.questions._nextID)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.ERROR, "ERROR updateQuestion called with curInd={0} higher than nextID={1}", curInd, this.questions._nextID);
                return;
            }
            lock (lockObj)
            {
                // The object is stored under curInd. The ID inside updatedQuestion is not compared
                // with curInd here.
                questions.updateItem(curInd, updatedQuestion);
            }

            Log.LogMessage("exam.server.massstore", LogLevel.DEBUG, "question Updated {0}:{1} - SavingResources", updatedQuestion.GetID(), updatedQuestion.Name);
            flagNeedsSaving();

        }

        // updates the supplied graded scheme at the given point in the store
        public override void updateGrade(uint curInd, GradingScheme updatedGrade)
        {
            // Same bound as updateQuestion, but against the grades counter.
            if (curInd >= this.grades._nextID)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.ERROR, "ERROR updateGrade called with curInd={0} higher than nextID={1}", curInd, this.grades._nextID);
                return;
            }
            lock (lockObj)
            {
                grades.updateItem(curInd, updatedGrade);
            }

            Log.LogMessage("exam.server.massstore", LogLevel.DEBUG, "grade Updated {0}:{1} - SavingResources", updatedGrade.GetID(), updatedGrade.Name);
            flagNeedsSaving();
        }

        // updates the supplied exam at the given point in the store
        public override void updateExam(uint curInd, ExamDetail updatedExam)
        {
            // Same bound as the other update methods, but against the exams counter.
            if (curInd >= this.exams._nextID)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.ERROR, "ERROR updateExam called with curInd={0} higher than nextID={1}", curInd, this.exams._nextID);
                return;
            }

            lock (lockObj)
            {
                exams.updateItem(curInd, updatedExam);
            }
            Log.LogMessage("exam.server.massstore", LogLevel.DEBUG, "exam Updated {0}:{1} - SavingResources", updatedExam.GetID(), updatedExam.Name);
            flagNeedsSaving();
        }
        #endregion

        #region gets
        // gets the question at a particular index in the question list
        public override Question getQuestion(uint index)
        {
            Question retVal;
            lock (lockObj)
            {
                // The lock covers only the lookup. Whatever getByID returns for an unknown ID is
                // passed straight back to the caller.
                retVal = questions.getByID(index);
            }

            return retVal;
        }

        public override ExamDetail getExam(uint index)
        {
            ExamDetail retVal;
            lock (lockObj)
            {
                retVal = exams.getByID(index);
            }

            return retVal;
        }

        public override GradingScheme getGradeScheme(uint index)
        {
            GradingScheme retVal;
            lock (lockObj)
            {
                retVal = grades.getByID(index);
            }

            return retVal;
        }

        /// <summary>
        /// Builds a snapshot under lockObj, so later adds and removes do not change the returned
        /// list.
        /// </summary>
        public List<GradingScheme> getListSchemes()
        {

            List<GradingScheme> retList = new List<GradingScheme>();
            GradingScheme curScheme;
            lock (lockObj)
            {


                // The order of the list follows the order of the keys that GetKeys yields.
                foreach (uint i in grades.GetKeys())
                {
                    curScheme = grades.getByID(i);
                    retList.Add(curScheme);
                }
            }

            return retList;
        }

        /// <summary>
        /// Same snapshot approach as getListSchemes, here for exams.
        /// </summary>
        public List<ExamDetail> GetExamList()
        {

            List<ExamDetail> retList = new List<ExamDetail>();
            lock (lockObj)
            {
                foreach (uint i in exams.GetKeys())
                {
                    retList.Add(exams.getByID(i));
                }
            }
            return retList;
        }


        #endregion

        #region Serialization


        /// <summary>
        /// Guards creation and clearing of the shared massStore instance.
        /// </summary>
        public static object lockObjStatic = new object();

        // reads the current store from an xml file
        public static ServerExamMassStore FromSerialized()
        {
            // Any exception from reading or parsing the file reaches the caller.
            // getServerExamMassStore relies on this to start backups, and SaveResourcesNow relies
            // on it to detect a bad save.
            ServerExamMassStore retVal = new ServerExamMassStore();
            lock (retVal.lockObj)
            
            {
                retVal.loadingStore = true;
                
                Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "loading massstore from={0}", examdata.StaticValues.MassStoreFile);

                // The deserializer builds its own instance and fills it through ReadXml. That
                // instance becomes the return value.
                retVal = (ServerExamMassStore)XMLSerialize.FileDeserialize(examdata.StaticValues.MassStoreFile, typeof(ServerExamMassStore), false, false);

                Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "massstore loaded ");

                retVal.loadingStore = false;
            }
            return retVal;

        }

        /// <summary>
        /// Records when the first change in the current delayed batch happened, for the 30-minute
        /// limit in flagNeedsSaving.
        /// </summary>
        private DateTime saveFirstRequest;
        // checks the serialization times and resources
        public void flagNeedsSaving()
        {
            // Each call restarts a 30-second one-shot countdown, so a burst of changes leads to
            // one save 30 s after the last change. For example, changes at 0 s, 20 s and 45 s lead
            // to a save at about 75 s.
            if(loadingStore)
               return ;  //Do not start second thread while loading store 
            // if the timer isn't running yet, set it to fire at the right time
            if (!saveTimer.Enabled)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "mass saveTimer init");
                // saveFirstRequest is set only when the timer is idle, so a run of changes less
                // than 30 s apart keeps the original start time.
                saveFirstRequest = DateTime.Now;
                // With AutoReset off, the timer fires once per Start and then reports Enabled as
                // false.
                saveTimer.AutoReset = false;
                saveTimer.Elapsed += new ElapsedEventHandler(SaveResources);
            }

            // Stop followed by Start restarts the countdown from the full 30000 ms.
            saveTimer.Stop();
            saveTimer.Interval = 30000;
            saveTimer.Start();
            Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "mass saveTimer started {0}", DateTime.Now);

            // if we've been putting off saving the resources for more than theshold time (30 mins), just Save the resources anyway
            if ((DateTime.Now - saveFirstRequest).TotalMinutes > 30)
            {
                saveTimer.Stop();
                lockStoreAndSaveNow();
            }
        }

        // the call back function for the saveTimer class
        private void SaveResources(object sender, ElapsedEventArgs e)
        {
            // System.Timers raises Elapsed on a thread-pool thread, so this save runs off the
            // caller's thread and takes lockObj like the other callers.
            lockStoreAndSaveNow();
            saveTimer.Elapsed -= new ElapsedEventHandler(SaveResources);
        }

        public void ForceSerializeIfNeeded()
        {
            // Saves at once only when a delayed save is pending. If the timer is idle, nothing is
            // written.
            if (saveTimer != null && saveTimer.Enabled)
            {
                saveTimer.Stop();
                lockStoreAndSaveNow();
            }
        }

        /// <summary>
        /// lockObj is held for the whole save, so no add, update or remove can run while the file
        /// is written and checked. WriteCore takes the same lock again without blocking.
        /// </summary>
        public void lockStoreAndSaveNow()
        {
            //acquire object lock and release it once we've saved the resources.
            lock (lockObj)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "savetime elapsed - SerializeMassStore");
                SaveResourcesNow();
            }
        }

        // Save all of the exam store data.
        private void SaveResourcesNow()
        {
            bool backupCreated = false;
            // A backup copy is made only when there is an earlier file to protect.
            if (File.Exists(examdata.StaticValues.MassStoreFile))
            {
                backupCreated = true;
            }
            
            string backupFile = null;
            // If the file already exists, back up the old file in case something goes wrong
            if (backupCreated)
            {
                // For example, base + ext becomes base + "Copy" + ext, overwritten on each save.
                // This copy sits outside the try, so an exception here reaches the caller.
                backupFile = examdata.StaticValues.MassStoreFile.Substring(0, examdata.StaticValues.MassStoreFile.LastIndexOf(ExamConstVariables.taltetraExamStoreExt)) + "Copy" + ExamConstVariables.taltetraExamStoreExt;
                File.Copy(examdata.StaticValues.MassStoreFile, backupFile, true);
                Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "Save Resources- backup old saves mass={0}", backupFile);
            }

            
            try
            {
                //serialize data
                XMLSerialize.FileSerialize(examdata.StaticValues.MassStoreFile, this, typeof(ServerExamMassStore), false, false);

                Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "Save Resources- serverMassStore XML saved to={0}"
                     , examdata.StaticValues.MassStoreFile);

                //NB dont load serverStore[true].ActiveExamID may not be maintained.
                FromSerialized();

                Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "masstore reloaded and IS valid");

            }
            catch (Exception ex)
            {
                Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "Exception saving stores ex={0}", ex.ToString());

                //restore backup
                if (backupCreated)
                {
                    try
                    {
                        // The restored file replaces the bad one and the copy is then deleted.
                        // After a successful save the copy is left on disk.
                        File.Copy(backupFile, examdata.StaticValues.MassStoreFile, true);
                        Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "backup stores have been restored");
                        File.Delete(backupFile);
                    }
                    catch (Exception exRestore)
                    {
                        Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "exception restoring backup files ex={0}"
                             , exRestore.ToString());

                    }
                }

                //NB dont forceload the serverStore or you will lose current timers for autosave etc
                lock (lockObjStatic)
                {
                    // Clearing the shared reference makes the next getServerExamMassStore call
                    // reload from the restored file. Callers that already hold this instance keep
                    // using it.
                    massStore = null;
                }
            }
         
        }

        internal void copyEntireStore(string newPath)
        {
            // Saving first makes the file match memory before it is copied.
            lockStoreAndSaveNow();

            if (File.Exists(newPath))
            {
                // File.Copy without the overwrite flag throws when the target exists, so an
                // existing target is deleted first.
                File.Delete(newPath);
            }
            // The source is StaticValues.MassStoreFileName, not the MassStoreFile path used by the
            // save methods.
            File.Copy(examdata.StaticValues.MassStoreFileName, newPath);
        }
       
        /// <summary>
        /// IXmlSerializable allows null here. No schema is published for this format.
        /// </summary>
        public XmlSchema GetSchema() { return (null); }

        /// <summary>
        /// Walks every node. On ExamsList, QuestionList or GradeList it opens a subtree and builds
        /// one item per child element of the expected name, while other element names are passed
        /// over. Each loaded ID raises _nextID to ID + 1 when it is not already higher. For
        /// example, exams 3 and 7 loaded into an empty store leave exams._nextID at 8.
        /// </summary>
        public void ReadXml(XmlReader reader)
        {
            while (reader.Read())
            {
                switch (reader.Name)
                {
                    case "ExamsList":
                        using (XmlReader examsReader = reader.ReadSubtree())
                        {
                            while (examsReader.Read())
                            {
                                switch (examsReader.Name)
                                {
                                    case "Exam":
                                        // The ExamDetail constructor reads the exam from a subtree
                                        // reader at the current Exam element. The exam is then
                                        // stored under its own ID.
                                        ExamDetail exam = new ExamDetail(this, reader.ReadSubtree());
                                        lock (lockObj)
                                        {
                                            if (exams._nextID <= exam.GetID())
                                            {
                                                exams._nextID = exam.GetID() + 1;
                                            }

                                            exams.updateItem(exam.GetID(), exam); 
                                            
                                            Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "exam load id={0} nextid={1}", exam.GetID(), exams._nextID);
                                        
                                        }

                                        break;
                                }
                            }
                        }
                        break;

                    case "QuestionList":


                        using (XmlReader questionReader = reader.ReadSubtree())
                        {
                            while (questionReader.Read())
                            {
                                switch (questionReader.Name)
                                {
                                    case "Question":
                                        // Questions flagged invalid are dropped without being
                                        // stored, and they do not raise questions._nextID.
                                        Question curQuestion = new Question(this, reader.ReadSubtree());
                                        //NB old type stores may have invalid questions which will case server start to fail
                                        if (curQuestion.invalid)
                                        {
                                            Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "invalid question while loading ignoring");
                                        }
                                        else
                                        {
                                            lock (lockObj)
                                            {
                                                if (questions._nextID <= curQuestion.GetID())
                                                {
                                                    questions._nextID = curQuestion.GetID() + 1;
                                                }
                                                questions.updateItem(curQuestion.GetID(), curQuestion); 
                                                
                                                Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "question load id={0} nextid={1}", curQuestion.GetID(), questions._nextID);
                                            
                                            }
                                        }
                                        break;
                                }
                            }
                        }


                        break;

                    case "GradeList":


                        using (XmlReader gradeReader = reader.ReadSubtree())
                        {
                            while (gradeReader.Read())
                            {
                                switch (gradeReader.Name)
                                {
                                    case "GradingScheme":
                                        // Grading schemes follow the same pattern as exams: read
                                        // from a subtree, stored under their own ID, and _nextID
                                        // raised if needed.
                                        GradingScheme curGrade = new GradingScheme(this, reader.ReadSubtree());
                                        lock (lockObj)
                                        {

                                            if (grades._nextID <= curGrade.GetID())
                                            {
                                                grades._nextID = curGrade.GetID() + 1;
                                            }
                                            grades.updateItem(curGrade.GetID(), curGrade);
                                            Log.LogMessage("exam.server.massstore", LogLevel.INFORM, "grade load id={0} nextid={1}", curGrade.GetID(), grades._nextID);
                                        }

                                        break;

                                }
                            }
                        }

                        break;

                }
              
                

            }
        }

        /// <summary>
        /// Writes the three lists in the order exams, questions, grades, under the element names
        /// ReadXml matches on. Changing a name here breaks loading of files written afterwards
        /// unless ReadXml changes with it.
        /// </summary>
        public void WriteXml(XmlWriter writer)
        {
            WriteCore(writer);
            
        }

        public void WriteCore(XmlWriter writer)
        {

            lock (lockObj)
            {
                writer.WriteStartElement("ExamsList");

                foreach (uint id in exams.GetKeys())
                {

                    ExamDetail cur = exams.getByID(id);
                    // Null entries are skipped, so a key without an object writes nothing and is
                    // gone after the next load.
                    if (cur != null && cur is ExamDetail)
                    {
                        cur.XmlSerialize(writer);
                    }

                }

                writer.WriteEndElement();

                writer.WriteStartElement("QuestionList");

                foreach (uint id in questions.GetKeys())
                {
                    Question cur = questions.getByID(id);
                    if (cur != null && cur is Question)
                    {
                        cur.XmlSerialize(writer);
                    }
                }

                writer.WriteEndElement();


                writer.WriteStartElement("GradeList");

                foreach (uint id in grades.GetKeys())
                {
                    GradingScheme cur = grades.getByID(id);
                    if (cur != null && cur is GradingScheme)

                    {
                        cur.XmlSerialize(writer);
                    }
                }

                writer.WriteEndElement();
            }
        }

        #endregion

        /// <summary>
        /// Copies the next-ID counters, including the file store's, from another store, so items
        /// added here continue that store's numbering. It takes no lock and does not schedule a
        /// save.
        /// </summary>
        internal void CopyNextIDs(ServerExamMassStore ServerMassStore)
        {
            exams._nextID = ServerMassStore.exams._nextID;
            questions._nextID = ServerMassStore.questions._nextID;
            grades._nextID = ServerMassStore.grades._nextID;
            getServerFileStore().CopyNextID(ServerMassStore.getServerFileStore());
        }
        // is called by the client to update or add an exam
        public void CopyWholeExam(ExamDetail exam)
        {
            // Under one lock this writes the exam, its grading scheme, each of its questions and
            // their attachments into this store, each under its own ID. It does not call
            // flagNeedsSaving.
            lock (lockObj)
            {

                exams.updateItem(exam.GetID(), exam);

                // uint.MaxValue in gradingToApplyID means no scheme is attached, so nothing is
                // written to grades.
                if (exam.gradingToApplyID != uint.MaxValue)
                {
                    grades.updateItem(exam.gradingToApplyID, exam.getGradingToApply());
                }
                for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
                {
                    Question question = exam.GetQuestionByIndexInThisExam(i);
                    questions.updateItem(question.GetID(), question);

                    QuestionDetail qd = question.questionDetail;
                    for (int j = 0; j < qd.getNumOfAttachments(); j++)
                    {
                        // Each question attachment goes to the file store under its attachment ID.
                        // The answer's attachments are handed to answerDetail to store just after.
                        getFileStore().updateFile(qd.getAttachmentID(j), qd.getAttachment(j));
                    }

                    question.answerDetail.saveAttachmentToStore(getFileStore());

                }

            }
        }
        
        // removes a question
        public string removeQuestion(uint index)
        {
           
            // The result is bool.TrueString or bool.FalseString as text. uint.MaxValue is treated
            // as "no ID" and gives "False". Any other index gives "True" after removeItem, with no
            // check here that the ID existed.
            string retVal;

            if (index != uint.MaxValue)
            {
                lock (lockObj)
                {
                    questions.removeItem(index);
                    
                    flagNeedsSaving();
                    retVal = bool.TrueString;
                }
            }
            else
            {
                return bool.FalseString;
            }

           return retVal;
        }

        public string removeExam(uint index)
        {

            string retVal;
            if (index != uint.MaxValue)
            {
                lock (lockObj)
                {
                    // getExam and removeQuestion take lockObj again, which the re-entrant lock
                    // allows. Each removed question also restarts the save timer. The exam's
                    // grading scheme is left in place.
                    ExamDetail exam = getExam(index);
                    if (exam != null)
                    {
                        for (int i = 0; i < exam.GetNumberOfQuestions(); i++)
                        {
                            // uint.MaxValue marks a null question slot, so removeQuestion is not
                            // called for it.
                            uint qid = uint.MaxValue;
                            Question question = exam.GetQuestion(i);
                            if (question != null)
                            {
                                qid = question.GetID();
                            }

                            if (qid != uint.MaxValue)
                            {
                                removeQuestion(qid);
                            }
                        }
                    }
                    exams.removeItem(index);
                    flagNeedsSaving();
                    retVal = bool.TrueString;
                }
            }
            else
            {
                return bool.FalseString;
            }
            return retVal;
        }

        //removes a grading scheme
        public string removeGrade(uint index)
        {
           
            // The scheme is removed without checking whether any exam's gradingToApplyID still
            // points at it.
            string retVal;
            if (index != uint.MaxValue)
            {
                lock (lockObj)
                {

                    grades.removeItem(index);
                    flagNeedsSaving();
                    retVal = bool.TrueString;
                }
            }
            else
            {
                return bool.FalseString;
            }
            return retVal;
        }

        /// <summary>
        /// get a list of all grading schems stored in store
        /// </summary>
        /// <returns></returns>
        public override Dictionary<uint, string> GetGradingSchemeSummaryList()
        {
            // getListSchemes takes the same lock again inside this one. Each scheme's ID becomes a
            // key and its Name the value.
            lock (lockObj)
            {
                Dictionary<uint, string> retList = new Dictionary<uint, string>();
                foreach (GradingScheme gs in getListSchemes())
                {
                    retList.Add(gs.GetID(), gs.Name);
                }
                return retList;
            }
        }
    }
}
