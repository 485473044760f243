/*
 * Models an exam and its parts for the client. ExamDetail keeps an ordered list of question ids
 * and resolves each one through an IExamMassStore, so questions, answers and grading schemes live
 * in the store and not in the exam. While a student sits the exam, ExamDetail maps on-screen
 * positions through an optional shuffled index list, controls moving between questions, and sums
 * marks and time limits. GradingScheme holds Grade bands that turn a mark into a grade name.
 * ExamDetail, GradingScheme and Question each have a changed flag that a thread-pool work item
 * clears before it writes the object back to the store. Each class reads and writes itself as XML
 * attributes, with nested elements for grades and question parts.
 */
using System;
using System.Collections.Generic;
using utils;
using System.Xml;
using System.Threading;

using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using stores;

namespace examdata.client.examProperties
{
    /// <summary>
    /// An exam record contains a list of questions and one set of answers. Always retrieved with the same id.
    /// </summary>
    [Serializable]
    public class ExamDetail :
        ITaltetraSerializer, System.Xml.Serialization.IXmlSerializable
    {
        /// <summary>
        /// Persisted as its integer value under XML_QuestionOrderTag, so the numeric order of these
        /// members has to stay fixed.
        /// </summary>
        public enum Order { Straight, Random }
        /// <summary>
        /// When true, screen positions go through randomOrder before they index
        /// questionsStoreIndexIds. RandomizeOrder, setRandomOrder and TeacherDisplayOrder set it.
        /// </summary>
        protected bool HasBeenRandomized;

        #region xml tags

        /// <summary>
        /// These strings are the attribute names in saved exam XML. XmlSerialize and
        /// PopulateFromXmlSerializer must use the same ones, or saved exams will not load.
        /// </summary>
        public const string XML_ClassTag = "Exam";
        public const string XML_RandomOrderTag = "ExStudentSeenOrder";
        public const string XML_StuUserTag = "ExUser";
        public const string XML_StuCompTag = "ExComputer";
        public const string XML_FinishedTag = "ExFinished";
        public const string XML_LayoutTag = "ExLayout";
        public const string XML_StartTimeTag = "ExStartTime";
        public const string XML_TimeAllowedTag = "ExTimeAllowed";
        public const string XML_CanGoBackTag = "ExCanGoBack";
        public const string XML_QuestionOrderTag = "ExQuestionOrder";
        public const string XML_NameTag = "ExName";
        public const string XML_TeachUserTag = "ExTUser";
        public const string XML_TeachCompTag = "ExTComp";
        public const string XML_AllowJumpTag = "ExAllowJump";
        public const string XML_GradeIDTag = "GradeID";
        public const string XML_QuestionsTag = "QuestionList";
        public const string XML_IDTag = "myID";
        #endregion

        /// <summary>
        /// Stays null when the parameterless constructor is used and setMassStore is never called.
        /// Mark, the question lookups and getTotalQuestionTimesForExam dereference it without a
        /// check.
        /// </summary>
        private stores.IExamMassStore massStore;
        public void setMassStore(stores.IExamMassStore _ms)
        {
            // Needed after parameterless construction, because the store is what turns the ids in
            // questionsStoreIndexIds into Question objects.
            massStore = _ms;
        }

        private uint myID; //unique identifier in the persistent store
        /// <summary>
        /// Set by updateMeInStore and cleared by massStoreUpdateThread.
        /// UpdateExamInStoreUIThreadSafe only queues a write while it is true.
        /// </summary>
        private bool ItemChanged = false;

        // Getter
        public uint GetID()
        {
            // The same id is passed to the store's updateExam and is written to XML as XML_IDTag.
            return myID;
        }
        // Setter
        public void SetID(uint val)
        {
            myID = val;
        }
        public bool changed
        {
            get { return ItemChanged; }
        }
        public void updateMeInStore()
        {
            // Only marks the exam dirty. Nothing is written until UpdateExamInStoreUIThreadSafe
            // runs.
            ItemChanged = true;
        }
        public void UpdateExamInStoreUIThreadSafe(EventHandler eventHandler)
        {
            // Does nothing when the exam is unchanged or has no store. In that case the callback
            // is not invoked either.
            if (ItemChanged && massStore != null)
            {
                // The id is captured now and carried in the state array, so the work item writes
                // under the id the exam had when the work was queued.
                ThreadPool.QueueUserWorkItem(massStoreUpdateThread, new object[] { myID, eventHandler });
            }
        }
        private void massStoreUpdateThread(object obj)
        {
            if (obj is object[])
            {
                object[] objs = (object[])obj;
                // The flag is cleared before the store write, so a change made during the write
                // sets it again and needs another update call.
                ItemChanged = false;
                if (objs[0] is UInt32)
                {
                    UInt32 ID = (UInt32)objs[0];
                    this.massStore.updateExam(ID, this);
                }
                // The handler runs on the thread-pool thread, not on the thread that queued the
                // work. UI code must marshal back itself.
                EventHandler eventHandler = objs[1] as EventHandler;
                if (eventHandler != null)
                {
                    eventHandler(this, new EventArgs());
                }
            }

        }
        public string TeacherUserName
        {
            get;
            set;
        }
        public string TeacherComputer
        {
            get;
            set;
        }
        public string Name
        {
            get;
            set;
        }
        /// <summary>
        /// Starts at -1, the same value getTotalQuestionTimesForExam returns when no question sets
        /// a time.
        /// </summary>
        private int _timeAllowed = -1;
        public string UserName
        {
            get;
            set;
        }
        public string Computer
        {
            get;
            set;
        }
        public int TimeAllowed
        {
            get
            {
                return this._timeAllowed;
            }
            set
            {
                this._timeAllowed = value;
            }
        }
        /// <summary>
        /// calc the exam time with calc'd times from each question or -1 for no limit.
        /// </summary>
        /// <param name="exam"></param>
        /// <returns></returns>
        public static int getTotalQuestionTimesForExam(ExamDetail exam)
        {
            //if question times says none set for anyone then make it 0
            int runningTotal = 0;
            // Adds up each question's answerDetail.TimeAllowed and skips questions set to -1. For
            // example, times 60, -1 and 30 give 90. If the total is 0, -1 is returned, and that
            // covers both all -1 and all-zero times.
            foreach (UInt32 id in exam.questionsStoreIndexIds)
            {
                Question q = exam.massStore.getQuestion(id);
                // Assumes every id resolves to a question with an answerDetail. A missing one
                // throws here.
                int t = q.answerDetail.TimeAllowed;
                //if the set was -1 don't calc
                if (t != -1)
                {
                    runningTotal += t;
                }
            }
            //did we end up with no set time
            if (runningTotal == 0)
            {
                // 0 is turned into -1 so callers see a single no-limit value.
                return -1;
            }
            return runningTotal;

        }
        // time taken is seconds
        private int timeTaken = 0;
        /// <summary>
        /// Counted in seconds. It is written back by the caller and is not part of the exam XML.
        /// </summary>
        public int getTimeTaken()
        {
            return this.timeTaken;
        }
        public void setTimeTaken(int val)
        {
            this.timeTaken = val;
        }
        // Constructors
        public ExamDetail(UInt32 ID, stores.IExamMassStore p_examstore)
        {
            // Questions are added afterwards through AddQuestion or by loading XML.
            this.myID = ID;
            this.massStore = p_examstore;
        }
        public ExamDetail(stores.IExamMassStore p_examstore, XmlReader reader)
        {
            this.massStore = p_examstore;
            // The reader should be on or before the Exam element, because
            // PopulateFromXmlSerializer looks at the current node before reading on.
            this.PopulateFromXmlSerializer(reader);
        }
        public ExamDetail()
        { }
        private LayoutScheme _layoutSchemeChoice = LayoutScheme.ONEBYONELAYOUT;
        public LayoutScheme layoutSchemeChoice
        {
            get
            {
                return this._layoutSchemeChoice;
            }
            set
            {
                this._layoutSchemeChoice = value;
            }
        }

        /// <summary>
        /// UInt32.MaxValue means no grading scheme is attached, and getGradingToApply returns null
        /// for it.
        /// </summary>
        private UInt32 _gradingID = UInt32.MaxValue;
        public UInt32 gradingToApplyID
        {
            get
            {
                return this._gradingID;
            }
            set
            {
                this._gradingID = value;
            }
        }

        public GradingScheme getGradingToApply()
        {
            // Only asks the store when a real id is set, so an exam without grading never touches
            // the store here.
            if (gradingToApplyID != UInt32.MaxValue)
                return massStore.getGradeScheme(gradingToApplyID);
            else
                return null;
        }

        /// <summary>
        /// Store ids in exam order. Code that changes this public list directly does not set the
        /// changed flag.
        /// </summary>
        public List<UInt32> questionsStoreIndexIds = new List<UInt32>();

        private bool _markLater = false;
        public bool IsMarkLater
        {
            get
            {
                return this._markLater;
            }
            set
            {
                this._markLater = value;
            }
        }
        private DateTime _startTime;
        public DateTime StartTime
        {
            get
            {
                return this._startTime;
            }
            set
            {
                this._startTime = value;
            }
        }
        /// <summary>
        /// Only finishExam and XML loading change this value.
        /// </summary>
        private bool _ExamFinished = false;
        public bool IsExamFinished
        {
            get
            {
                return this._ExamFinished;
            }
        }

        public void startExam()
        {
            // Shifts the start back by the time already used, so a resumed exam keeps counting.
            // With 300 seconds taken, the start becomes five minutes before now.
            this._startTime = DateTime.Now.AddSeconds(-getTimeTaken());
            // Resets navigation to position 0 and blocks later reshuffling, because RandomizeOrder
            // checks started.
            this.startQuestions();
        }
        public void finishExam()
        {
            this._ExamFinished = true;
        }
        public int Mark()
        {
            // One mark-later exam returns the needs-marking code as a whole instead of a partial
            // total.
            if (IsMarkLater)
            {
                return StaticValues.MARK_NEEDSMARKING;
            }
            int runningTotal = 0;
            foreach (UInt32 id in this.questionsStoreIndexIds)
            {
                // Questions the store cannot find, or that have no answer, add nothing to the
                // total.
                Question q = this.massStore.getQuestion(id);

                if (q != null && q.answerDetail != null)
                {
                    int qMarkScor = q.answerDetail.mark();

                    // The two special codes are left out of the sum. With marks 5, needs-marking
                    // and 3, the result is 8.
                    if (qMarkScor != StaticValues.MARK_NEEDSMARKING && qMarkScor != StaticValues.MARK_UNANSWERED)
                    {
                        runningTotal += qMarkScor;
                    }
                }
            }
            return runningTotal;
        }
        private ExamDetail.Order _questionOrder;
        public ExamDetail.Order QuestionOrder
        {
            get
            {
                return this._questionOrder;
            }
            set
            {
                this._questionOrder = value;
            }
        }

        //no checking for order number, if so required implement an index check.
        public void AddQuestion(Question toAdd, int position)
        {
            // Equal to Count appends. A negative position passes this check, and List.Insert then
            // throws ArgumentOutOfRangeException.
            if (position > this.questionsStoreIndexIds.Count)
            {
                throw new System.IndexOutOfRangeException(String.Format("add question at {0}, must be less than {1}", position, this.questionsStoreIndexIds.Count));
            }
            // Only the question's id is kept, so the question itself must already be stored under
            // that id.
            this.questionsStoreIndexIds.Insert(position, toAdd.GetID());
            updateMeInStore();
        }

        public void RemoveQuestionAtPos(int iPos)
        {
            // Invalid positions throw from List.RemoveAt. randomOrder is left unchanged.
            this.questionsStoreIndexIds.RemoveAt(iPos);
            updateMeInStore();
        }

        public void UpdateQuestion(Question updatedQuestion, int iPos)
        {
            if (iPos < this.questionsStoreIndexIds.Count && iPos >= 0)
            {
                // Writes straight to the store at once. The exam's own list and changed flag are
                // not touched.
                this.massStore.updateQuestion(this.questionsStoreIndexIds[iPos], updatedQuestion);
            }
            else
            {
                throw new IndexOutOfRangeException();
            }
        }

        // order notion
        public void MoveQuestion(int oldIndex, int newIndex)
        {
            // newIndex applies to the list after the removal. With [a,b,c], MoveQuestion(0,2)
            // removes a to give [b,c], then inserts it at 2 to give [b,c,a]. Negative targets go
            // to the front. This method does not set the changed flag itself.
            UInt32 old = this.questionsStoreIndexIds[oldIndex];

            this.questionsStoreIndexIds.RemoveAt(oldIndex);
            if (newIndex < 0)
                newIndex = 0;
            this.questionsStoreIndexIds.Insert(newIndex, old);
        }

        //this one doesn't care about if its being randomized only if called by the running exam should it be randomized...
        public Question GetQuestionByIndexInThisExam(int index)
        {
            // Uses the stored order directly, so teacher views and editors see the authored
            // sequence.
            return this.massStore.getQuestion(this.questionsStoreIndexIds[index]);
        }
        // x=index of position question on screen so convert to question number then get tht question
        public Question GetQuestion(int x)
        {
            // Takes a screen position, maps it through DeRandomQuestionID, then fetches from the
            // store. It does not check navigation rules the way SetQuestion does.
            return this.massStore.getQuestion(this.questionsStoreIndexIds[this.DeRandomQuestionID(x)]);
        }

        public int DeRandomQuestionID(int x)
        {
            // The range is checked against the question count, not against randomOrder.
            if (x >= 0 && x < this.questionsStoreIndexIds.Count)
            {
                int convert;
                if (this.HasBeenRandomized)
                {
                    // randomOrder[x] is the stored index shown at screen position x. With
                    // randomOrder [2,0,1], position 0 shows the third question.
                    convert = this.randomOrder[x];
                }
                else
                {
                    convert = x;
                }
                return convert;
            }
            else
            {
                throw new IndexOutOfRangeException("index=" + x + " out of bounds count=" + this.questionsStoreIndexIds.Count);
            }
        }

        /// <summary>
        /// The student navigation entry point. It maps the position the same way as
        /// DeRandomQuestionID, enforces the go-back rule, records the position and returns the
        /// question.
        /// </summary>
        public Question SetQuestion(int x)
        {
            if (x >= 0 && x < this.questionsStoreIndexIds.Count)
            {
                int convert;
                if (this.HasBeenRandomized)
                {
                    convert = this.randomOrder[x];
                }
                else
                {
                    convert = x;
                }

                // Before start, or when going back is allowed, any position is accepted. Otherwise
                // the student can only stay or move forward. With currentQuestion 3 and going back
                // not allowed, x=2 throws.
                if (!started || this.IsAllowedToGoBack || x >= this.currentQuestion)
                {
                    // The screen position is recorded, not the mapped index, so the forward check
                    // compares positions as the student sees them.
                    currentQuestion = x;
                    return this.massStore.getQuestion(this.questionsStoreIndexIds[convert]);
                }
                else
                {
                    Log.LogMessage("exam.client.examdetail", LogLevel.WARN, "exam started and notAllowedToGoBack");
                    throw new NotSupportedException("started and not allowed to go back");
                }
            }
            else
            {
                string msg = string.Format("index={0} out of bounds count={1}", x, this.questionsStoreIndexIds.Count);
                Log.LogMessage("exam.client.examdetail", LogLevel.WARN, msg);
                throw new IndexOutOfRangeException(msg);
            }
        }

        //      Display Order cached.
        public void TeacherDisplayOrder(bool studentView)
        {
            // Turns the cached mapping on or off without clearing it, so a teacher can switch
            // between stored order and the student's order. The mapping cannot turn on if no order
            // has ever been made.
            if (studentView && this.randomOrder.Count > 0)
            {
                this.HasBeenRandomized = true;
            }
            else
            {
                this.HasBeenRandomized = false;
            }
        }

        public void RandomizeOrder()
        {
            // Ignored once questions have started, so a running student's order cannot change
            // under them.
            if (!this.started)
            {
                this.randomOrder.Clear();
                // Fills the list with 0 to n-1 for n questions, so each stored index appears
                // exactly once before it is reordered.
                for (int x = 0; x < this.questionsStoreIndexIds.Count; x++)
                {
                    this.randomOrder.Insert(x, x);
                }
                this.HasBeenRandomized = true;
                // HasBeenRandomized is already true here, so the mapping is active as soon as the
                // reorder returns.
                AnswerUtils.RandomizeOrder<int>(this.randomOrder);
            }
        }
        public System.Collections.Generic.List<int> getRandomOrder()
        {
            //returns null if exam not started where we dmore than likely want this with that information for saving question ordering
            if (this.randomOrder == null || this.randomOrder.Count < 1)
                return null;
            // Returns the live list, not a copy. An empty order comes back as null, so callers can
            // tell that there is nothing to save.
            return this.randomOrder;
        }
        public void setRandomOrder(System.Collections.Generic.List<int> order)
        {
            //nobodY is allowed to mess with this person currently doing exam
            if (order.Count < 1)
            {
                // An empty list turns the mapping off but is still kept as the current order.
                this.randomOrder = order;
                this.HasBeenRandomized = false;
            }
            else
            {
                this.randomOrder = order;
                this.HasBeenRandomized = true;
            }
        }

        //rest for a used exam.
        private bool started = false;
        private int currentQuestion = 0;
        public void startQuestions()
        {
            // started is not written to XML, so a reloaded exam counts as not started until
            // startExam or startQuestions runs again.
            this.started = true;
            this.currentQuestion = 0;
        }

        /// <summary>
        /// Defaults to true, so navigation is unrestricted unless the XML or a caller turns it off.
        /// </summary>
        private bool _allowedToGoBack = true;
        public bool IsAllowedToGoBack
        {
            get
            {
                return this._allowedToGoBack;
            }
            set
            {
                this._allowedToGoBack = value;
            }
        }
        protected System.Collections.Generic.List<int> randomOrder = new System.Collections.Generic.List<int>(); //this doesn't contain the question number it contains the numbers 0-n in a random order could be used to look up question in exam order??

        #region idiserilizer
        public int GetNumberOfQuestions()
        {
            // Also serves as the empty check in validate.
            return this.questionsStoreIndexIds.Count;
        }

        public void XmlSerialize(XmlWriter writer)
        {
            // The whole exam is one element with only attributes. Questions are saved as a
            // delimited list of ids, not as nested elements.
            writer.WriteStartElement(ExamDetail.XML_ClassTag);


            writer.WriteAttributeString(ExamDetail.XML_StuUserTag, this.UserName);
            writer.WriteAttributeString(ExamDetail.XML_StuCompTag, this.Computer);
            // The default UInt32.MaxValue is written as its decimal text and parsed back by
            // UInt32.Parse, so no grading survives a round trip.
            writer.WriteAttributeString(ExamDetail.XML_GradeIDTag, "" + this.gradingToApplyID);
            writer.WriteAttributeString(ExamDetail.XML_QuestionsTag, utils.SerializeHelper.getDelimitedStringFromuintList(this.questionsStoreIndexIds));
            writer.WriteAttributeString(ExamDetail.XML_FinishedTag, this._ExamFinished.ToString());
            // Written as the enum name, which matches the Enum.Parse used when reading.
            writer.WriteAttributeString(ExamDetail.XML_LayoutTag, "" + this._layoutSchemeChoice);
            writer.WriteAttributeString("MarkLater", "" + this._markLater);
            // ToBinary keeps the DateTime kind, and FromBinary on load restores the same value.
            writer.WriteAttributeString(ExamDetail.XML_StartTimeTag, "" + this._startTime.ToBinary());
            writer.WriteAttributeString(ExamDetail.XML_TimeAllowedTag, "" + this._timeAllowed);
            writer.WriteAttributeString(ExamDetail.XML_CanGoBackTag, "" + this.IsAllowedToGoBack);
            // Written as a number and read back with Convert.ToInt32 and a cast.
            writer.WriteAttributeString(ExamDetail.XML_QuestionOrderTag, "" + (int)this.QuestionOrder);
            writer.WriteAttributeString(ExamDetail.XML_NameTag, this.Name);
            writer.WriteAttributeString(ExamDetail.XML_TeachUserTag, this.TeacherUserName);
            writer.WriteAttributeString(ExamDetail.XML_TeachCompTag, this.TeacherComputer);
            writer.WriteAttributeString(ExamDetail.XML_IDTag, "" + this.myID);


            // saving question orders for students to withstand restarts during an exam
            if (this.HasBeenRandomized && this.randomOrder.Count > 0)//its been ordered before
            {
                // Only an active, non-empty order is saved. Without the attribute, a loaded exam
                // keeps randomOrder empty and HasBeenRandomized false.
                writer.WriteAttributeString(ExamDetail.XML_RandomOrderTag, utils.SerializeHelper.getDelimitedStringFromIntList(this.randomOrder));
            }
            writer.WriteEndElement();
        }

        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            // The do-while handles the node the reader is already on before it reads further, so a
            // reader placed on the Exam element is not skipped. Reading goes on to the end of the
            // reader.
            do
            {
                string nameOfElement = reader.Name;
                switch (nameOfElement)
                {
                    case ExamDetail.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            // Attributes that are not listed are ignored, and missing ones keep
                            // their field defaults. Values that cannot be parsed throw from the
                            // Convert or Parse calls.
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case ExamDetail.XML_StuCompTag:
                                        this.Computer = reader.Value;
                                        break;
                                    case ExamDetail.XML_FinishedTag:
                                        this._ExamFinished = System.Convert.ToBoolean(reader.Value);
                                        break;
                                    case ExamDetail.XML_LayoutTag:
                                        this._layoutSchemeChoice = (LayoutScheme)Enum.Parse(typeof(LayoutScheme), (reader.Value));
                                        break;
                                    case "MarkLater":
                                        this._markLater = System.Convert.ToBoolean(reader.Value);
                                        break;
                                    case ExamDetail.XML_StartTimeTag:
                                        this._startTime = System.DateTime.FromBinary(System.Convert.ToInt64(reader.Value));
                                        break;
                                    case ExamDetail.XML_TimeAllowedTag:
                                        this._timeAllowed = System.Convert.ToInt32(reader.Value);
                                        break;
                                    case ExamDetail.XML_StuUserTag:
                                        this.UserName = reader.Value;
                                        break;
                                    case ExamDetail.XML_CanGoBackTag:
                                        this.IsAllowedToGoBack = System.Convert.ToBoolean(reader.Value);
                                        break;
                                    case ExamDetail.XML_QuestionOrderTag:
                                        this.QuestionOrder = (ExamDetail.Order)(System.Convert.ToInt32(reader.Value));
                                        break;
                                    case ExamDetail.XML_NameTag:
                                        this.Name = reader.Value;
                                        break;
                                    case ExamDetail.XML_TeachUserTag:
                                        this.TeacherUserName = reader.Value;
                                        break;
                                    case ExamDetail.XML_TeachCompTag:
                                        this.TeacherComputer = reader.Value;
                                        break;
                                    case ExamDetail.XML_RandomOrderTag:
                                        // Goes through setRandomOrder, so loading a saved order
                                        // also turns the mapping on.
                                        this.setRandomOrder(utils.SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    case ExamDetail.XML_GradeIDTag:
                                        this.gradingToApplyID = UInt32.Parse(reader.Value);
                                        break;
                                    case ExamDetail.XML_QuestionsTag:
                                        // Replaces the list object, so any outside reference to
                                        // the previous list no longer follows the exam.
                                        this.questionsStoreIndexIds = utils.SerializeHelper.getuintListFromDelimitedString(reader.Value);
                                        break;
                                    case ExamDetail.XML_IDTag:
                                        this.myID = Convert.ToUInt32(reader.Value);
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                        // Returns from the last attribute to the element, so the next Read moves
                        // on through the document and not through attribute nodes.
                        reader.MoveToElement();
                        break;
                }
            } while (reader.Read());
        }
        #endregion
        /// <summary>
        /// Returns null, which IXmlSerializable allows when no schema is supplied.
        /// </summary>
        public System.Xml.Schema.XmlSchema GetSchema() { return (null); }
        public void ReadXml(System.Xml.XmlReader reader) 
        {
            // Reads forward until an Exam element appears and hands over to
            // PopulateFromXmlSerializer. That method then uses up the rest of the reader.
            while ( reader.Read() )
            {
                switch ( reader.Name )
                {
                    case ExamDetail.XML_ClassTag:
                    this.PopulateFromXmlSerializer(reader);
                    break;
                }
            }
        }
        public void WriteXml(XmlWriter writer) {
            this.XmlSerialize(writer);		
        }

        public ValidateResult validate()
        {
            // An exam with no questions fails before any store lookups.
            if (this.GetNumberOfQuestions() < 1)
            {
                return ValidateResult.MissingQuestions;
            }
            //takes list of uints and checks each one
            foreach (UInt32 id in this.questionsStoreIndexIds)
            {
                ValidateResult r;
                // Looks the question up only for the log message. The same id is fetched again for
                // the check and the validation.
                Log.LogMessage("Exam.examdetail", LogLevel.DEBUG, "massstore={0} question={1}",
                    this.massStore, (this.massStore != null)? "" + this.massStore.getQuestion(id):"NULL massstore");
                // Ids the store cannot resolve, or a missing store, are skipped rather than
                // reported. The first result that is not Good is returned.
                if (this.massStore != null && this.massStore.getQuestion(id) != null)
                {
                    r = this.massStore.getQuestion(id).Validate();
                    if (r != ValidateResult.Good)
                    {
                        return r;
                    }
                }
            }
            return ValidateResult.Good;
        }

    }

    [Serializable]
    public class GradingScheme :
        ITaltetraSerializer
    {
        #region xml tags
        /// <summary>
        /// Element and attribute names used in saved grading scheme XML.
        /// </summary>
        public const string XML_ClassTag = "GradingScheme";
        public const string XML_NameTag = "Name";
        #endregion

        private stores.IExamMassStore massStore;

        private uint myID;
        private bool ItemChanged = false;

        public string Name
        {
            get;
            set;
        }
        /// <summary>
        /// Bands of marks. Validate sorts this list in place, and AddGrade relies on that sort.
        /// </summary>
        public List<Grade> Grades = new List<Grade>();

        //constructor
        public GradingScheme(uint ID, stores.IExamMassStore p_massStore)
        {
            this.myID = ID;
            this.massStore = p_massStore;
        }
        public GradingScheme(stores.IExamMassStore p_massStore, XmlReader reader)
        {
            this.massStore = p_massStore;
            this.PopulateFromXmlSerializer(reader);
        }

        // Getter
        public uint GetID()
        {
            return myID;
        }
        // Setter
        public void SetID(uint val)
        {
            myID = val;
        }
        public bool changed
        {
            get { return ItemChanged; }
        }
        public void updateMeInStore()
        {
            // Same dirty-flag pattern as ExamDetail. The write happens only through
            // UpdateGradeInStoreUIThreadSafe.
            ItemChanged = true;
        }
        public void UpdateGradeInStoreUIThreadSafe(EventHandler eventHandler)
        {
            if (ItemChanged && massStore != null)
            {
                // Queues the store write with the current id and callback. It is skipped when
                // nothing changed or there is no store.
                ThreadPool.QueueUserWorkItem(massStoreUpdateThread, new object[] { myID, eventHandler });
            }
        }
        private void massStoreUpdateThread(object obj)
        {
            if (obj is object[])
            {
                object[] objs = (object[])obj;
                // Cleared before updateGrade, and the callback then runs on the pool thread.
                ItemChanged = false;
                if (objs[0] is UInt32)
                {
                    UInt32 ID = (UInt32)objs[0];
                    this.massStore.updateGrade(ID, this);
                }
                EventHandler eventHandler = objs[1] as EventHandler;
                if (eventHandler != null)
                {
                    eventHandler(this, new EventArgs());
                }
            }

        }


        #region methods
        private Grade getGradeObj(int mark)
        {
            // Returns the first band in list order that contains the mark, or null if none does.
            foreach (Grade g in this.Grades)
            {
                if (g.IsWithinGrade(mark)) return g;
            }
            return null;
        }
        public string getGradeString(int mark)
        {
            Grade g = getGradeObj(mark);
            // Null means the mark falls in no band.
            return g != null ? g.GradeName : null;
        }
        public void RemoveGrade(int mark)
        {
            // When no band matches, List.Remove gets null and removes nothing.
            this.Grades.Remove(getGradeObj(mark));
        }
        /// <summary>
        /// Returns true when the band is added, whether as the first one, before an existing band,
        /// or at the end.
        /// </summary>
        public bool AddGrade(int marklow, int markhigh, string gradeName)
        {
            //don't add if the current grading is already complete
            if (this.Validate())
            {
                return false;
            }
            // Validate above has already sorted Grades in ascending order, so the loop visits
            // bands from lowest to highest. An empty scheme always takes the first band.
            if (this.Grades.Count == 0)
            {
                this.Grades.Add(new Grade(gradeName, marklow, markhigh));
                return true;
            }
            int value = 0;
            foreach (Grade g in this.Grades)
            {
                value = g.markHigh;
                // The first band whose high end reaches the new low end decides the result. The
                // new band is accepted only if it ends below that band's low end. With bands
                // 40-59, adding 20-30 is accepted, and adding 30-45 is refused.
                if (marklow <= g.markHigh)
                {
                    if (markhigh < g.markLow)
                    {
                        this.Grades.Add(new Grade(gradeName, marklow, markhigh));
                        return true;
                    }
                    else
                    {
                        return false;
                    }

                }
            }
            //wasn't in as it would overlap the last grade, so it must go at the end.
            if (marklow > value && marklow < 100)
            {
                this.Grades.Add(new Grade(gradeName, marklow, markhigh));
                return true;
            }
            return false;
        }
        /// <summary>
        /// Complete means the sorted bands start at 0, each starts one above the previous high, and
        /// the last high is at least 100. Bands 0-49 and 50-100 pass. Bands 0-49 and 51-100 fail at
        /// 51. An empty list fails.
        /// </summary>
        public bool Validate()
        {
            if (this.Grades == null) return false; //needs to contain 1 or more grades
            // Sorts in place, so calling Validate also reorders Grades.
            this.Grades.Sort();
            int grade = 0;
            foreach (Grade g in this.Grades)
            {
                if (g.markLow == grade)
                {
                    grade = g.markHigh + 1; //set the next value as being the next low else invalid
                }
                else
                {
                    return false;
                }
            }
            if (grade > 100) //must finish ann above 100 to cope with rounding
                return true;
            return false;
        }
        #endregion

        public void XmlSerialize(XmlWriter writer)
        {
            // Each band is written as a child Grade element inside the scheme element.
            writer.WriteStartElement(GradingScheme.XML_ClassTag);
            writer.WriteAttributeString(GradingScheme.XML_NameTag, this.Name);

            //set eth id o the grading scheme so it can be restored
            writer.WriteAttributeString("myID", "" + this.myID);

            //set the grades
            if (this.Grades != null)
            {
                foreach (Grade g in this.Grades)
                {
                    g.XmlSerialize(writer);
                }
            }
            writer.WriteEndElement();
        }
        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Reads before it inspects, so the reader should be placed before the GradingScheme
            // element. Bands are added to the existing list, which is not cleared.
            while (reader.Read())
            {
                switch (reader.Name)
                {
                    case (GradingScheme.XML_ClassTag):
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case (GradingScheme.XML_NameTag):
                                        this.Name = reader.Value;
                                        break;
                                    case ("myID"):
                                        this.myID = UInt32.Parse(reader.Value);
                                        break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                    case ("Grade"):
                        Grade g = new Grade();
                        // Each band parses its own subtree, so its attributes cannot be mistaken
                        // for the scheme's Name attribute.
                        g.PopulateFromXmlSerializer(reader.ReadSubtree());
                        //only the tags for the grade here
                        this.Grades.Add(g);
                        break;
                }
            }
        }

    }

    [Serializable]
    public class Grade :
        System.IComparable,
        ITaltetraSerializer
    {
        #region xml tags
        public const string XML_ClassTag = "Grade";
        public const string XML_NameTag = "Name";
        public const string XML_LowTag = "Low";
        public const string XML_HighTag = "High";
        #endregion
        /// <summary>
        /// Both bounds count as inside the band, as IsWithinGrade shows.
        /// </summary>
        public int markLow;
        public int markHigh;
        private string gradeName;

        public Grade(string GradeName, int LowMark, int HighMark)
        {
            this.gradeName = GradeName;

            // The name is stored before this check. Equal bounds are allowed and make a one-mark
            // band.
            if (LowMark > HighMark)
            {
                throw new Exception("The values passed for this grade don't make sense.");
            }
            this.markHigh = HighMark;
            this.markLow = LowMark;
        }
        public Grade()
        {
            //empty just to make serliza work.
        }

        public bool IsWithinGrade(int mark)
        {
            // Inclusive at both ends: a 50-59 band contains both 50 and 59.
            return (mark >= markLow && mark <= markHigh);
        }

        public string GradeName
        {
            get
            {
                return gradeName;
            }
            set
            {
                gradeName = value;
            }
        }

        #region IComparable Members

        /// <summary>
        /// Returns 0 for identical bounds and 1 when the other band lies wholly below this one's
        /// low end. Otherwise it returns -1. With this band 50-100 and the other 0-49, the result
        /// is 1. A null or non-Grade argument throws InvalidCastException.
        /// </summary>
        public int CompareTo(object obj)
        {
            Grade g = obj as Grade;
            if (g != null)
            {
                if (g.markLow == markLow && g.markHigh == markHigh)
                {
                    return 0;
                }
                else
                    if (g.markHigh < markLow)
                {
                    return 1;
                }
                else
                {
                    return -1;
                }
            }
            else
            {
                throw new InvalidCastException("obj is not of type Grade");
            }
        }

        #endregion

        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(Grade.XML_ClassTag);
            writer.WriteAttributeString(Grade.XML_NameTag, this.gradeName);
            writer.WriteAttributeString(Grade.XML_HighTag, "" + this.markHigh);
            writer.WriteAttributeString(Grade.XML_LowTag, "" + this.markLow);
            writer.WriteEndElement();
        }

        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            {
                // Takes attributes from any Grade element in the reader. Attributes missing from
                // the XML leave the fields at their defaults.
                while (reader.Read())
                {
                    if (reader.Name == Grade.XML_ClassTag && reader.HasAttributes)
                    {
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case Grade.XML_NameTag:
                                    this.gradeName = reader.Value;
                                    break;
                                case Grade.XML_HighTag:
                                    this.markHigh = System.Convert.ToInt32(reader.Value);
                                    break;
                                case Grade.XML_LowTag:
                                    this.markLow = System.Convert.ToInt32(reader.Value);
                                    break;
                            }
                        }
                    }
                }
            }
        }
    }



    /// <summary>
    /// question contains a q'detail and an optional a'detail, both stored in their respecitve stores on the server.
    /// </summary>
    [Serializable]
    public class Question :
        ITaltetraSerializer
    {
        #region xml tags
        /// <summary>
        /// Element and attribute names used in saved question XML. The answer element name comes
        /// from getNameFromAnswer and getAnswer.
        /// </summary>
        public const string XML_ClassTag = "Question";
        public const string XML_TimeTakenTag = "TimeTaken";

        #endregion

        private stores.IExamMassStore massStore;

        private uint myID;
        private bool ItemChanged = false;

        /// <summary>
        /// Set by PopulateFromXmlSerializer when the loaded XML lacks an answer or an id.
        /// </summary>
        public bool invalid;

        // Getter
        public uint GetID()
        {
            return myID;
        }
        // Setter
        public void SetID(uint val)
        {
            myID = val;
        }
        public bool changed
        {
            get { return ItemChanged; }
        }
        public void updateMeInStore()
        {
            // Also reached through Answer_SaveMe when the attached answer raises saveMe.
            ItemChanged = true;
        }
        public void UpdateQuestionInStoreUIThreadSafe(EventHandler eventHandler)
        {
            if (ItemChanged && massStore != null)
            {
                // Same queued write as the other classes: the current id and callback go to a pool
                // thread, and nothing is queued when the question is unchanged or has no store.
                ThreadPool.QueueUserWorkItem(massStoreUpdateThread, new object[] { myID, eventHandler });
            }
        }
        private void massStoreUpdateThread(object obj)
        {
            if (obj is object[])
            {
                object[] objs = (object[])obj;
                // Cleared before updateQuestion, and the callback runs on the pool thread.
                ItemChanged = false;
                if (objs[0] is UInt32)
                {
                    UInt32 ID = (UInt32)objs[0];
                    this.massStore.updateQuestion(ID, this);
                }
                EventHandler eventHandler = objs[1] as EventHandler;
                if (eventHandler != null)
                {
                    eventHandler(this, new EventArgs());
                }
            }

        }


        /// <summary>
        /// May be null after loading if the XML had no QuestionDetail element. Name checks for
        /// that, but Validate and the attachment checks do not.
        /// </summary>
        public QuestionDetail questionDetail;
        private AnswerDetail _answer;
        //constructor
        public Question(uint ID, stores.IExamMassStore p_massStore)
        {
            this.myID = ID;
            this.massStore = p_massStore;
        }
        public Question(stores.IExamMassStore p_massStore, XmlReader reader)
        {
            this.massStore = p_massStore;
            this.PopulateFromXmlSerializer(reader);
        }

        public ValidateResult Validate()
        {
            ValidateResult valRet;
            //question should have label details then if checked and answeral type
            //dc for q if no questiong we have issue
            valRet = this.questionDetail.Validate();
            if (valRet != ValidateResult.Good)
            {
                return valRet;
            }
            return this.answerDetail.Validate();
            //only 1 answer for each question

        }

        public AnswerDetail answerDetail
        {
            get { return this._answer; }
            set
            {
                // Setting null unhooks the current answer's saveMe, so a detached answer no longer
                // marks this question changed.
                if (value == null && this._answer != null)
                {
                    this._answer.saveMe -= new AnswerDetail.SaveHandler(Answer_SaveMe);
                }
                this._answer = value;
                if (this._answer != null)
                {
                    // From now on, a change saved in the answer sets this question's changed flag.
                    this._answer.saveMe += new AnswerDetail.SaveHandler(Answer_SaveMe);
                }
            }
        }

        private void Answer_SaveMe()
        {
            Log.LogMessage("Exam.client.question.answersave", LogLevel.WARN, "Anser changed save event");

            this.updateMeInStore();
        }

        // time taken is seconds
        private int timeTaken = 0;
        public int getTimeTaken()
        {
            return this.timeTaken;
        }
        public void setTimeTaken(int val)
        {
            this.timeTaken = val;
        }

        #region IdSerialize
        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(Question.XML_ClassTag);
            writer.WriteAttributeString(Question.XML_TimeTakenTag, "" + this.timeTaken);
            // An id of UInt32.MaxValue is left out. On reload the question then stays at MaxValue
            // and is marked invalid.
            if (this.myID != UInt32.MaxValue)
            {
                writer.WriteAttributeString("myID", "" + this.myID);
            }
            if (this.questionDetail != null)
            {
                this.questionDetail.XmlSerialize(writer);
            }
            if (this.answerDetail != null)
            {
                // The answer goes inside an Ans wrapper, so the loader can read it as a subtree
                // and choose the answer type from the inner element name.
                writer.WriteStartElement("Ans");
                this.answerDetail.XmlSerialize(writer);
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Both are reset first, so fields from an earlier load cannot make this one look
            // valid.
            this.invalid = false;
            this.myID = UInt32.MaxValue;
            // The do-while handles the current node before reading on, like ExamDetail's loader,
            // and continues to the end of the reader.
            do
            {
                switch (reader.Name)
                {

                    case XML_ClassTag:

                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_TimeTakenTag:
                                        this.timeTaken = System.Convert.ToInt32(reader.Value);
                                        break;
                                    case "myID":
                                        // An empty id attribute counts the same as a missing one.
                                        if (!String.IsNullOrEmpty(reader.Value))
                                        {
                                            this.myID = UInt32.Parse(reader.Value);
                                        }
                                        else
                                        {
                                            this.myID = UInt32.MaxValue;
                                        }
                                        break;
                                    default:
                                        break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                    case "QuestionDetail":
                        QuestionDetail detail = new QuestionDetail(this.massStore);
                        detail.PopulateFromXmlSerializer(reader.ReadSubtree());
                        this.questionDetail = detail;
                        break;
                    case "Ans":
                        using (XmlReader rdr2 = reader.ReadSubtree())
                        {
                            // Every node in the Ans subtree is checked against the answer type
                            // names. Unknown names give null and are skipped. If more than one
                            // matches, the last one becomes the answer.
                            while (rdr2.Read())
                            {
                                AnswerDetail ans = getAnswer(this.massStore, rdr2.Name);
                                if (ans != null)
                                {
                                    ans.PopulateFromXmlSerializer(rdr2);
                                    this.answerDetail = ans;
                                }
                            }
                        }
                        break;

                }
            } while (reader.Read());
            // A question with no answer or no id is kept but flagged invalid, not rejected.
            if (this.answerDetail == null || this.myID == UInt32.MaxValue)
            {
                //not valid dont allow it
                //don't think it could ever be valid
                this.invalid = true;
            }
        }
        public static AnswerDetail getAnswer(IExamMassStore massStore, string name)
        {
            AnswerDetail ad = null;
            // These names must match getNameFromAnswer and getListOfTypes. Any other name returns
            // null.
            switch (name)
            {
                case "Attach":
                    ad = new Attachment(massStore); break;
                case "ColourPic":
                    ad = new ColourPic(massStore); break;
                case "DragDrop":
                    ad = new DragDrop(massStore); break;
                case "DropDown":
                    ad = new DropDown(massStore); break;
                case "Essay":
                    ad = new Essay(massStore); break;
                case "HotSpot":
                    ad = new HotSpot(massStore); break;
                case "Match":
                    ad = new Match(massStore); break;
                case "MultiChoice":
                    ad = new MultiChoice(massStore); break;
                case "OrderRank":
                    ad = new OrderRank(massStore); break;
            }
            return ad;
        }
        public static string getNameFromAnswer(AnswerDetail ans)
        {
            // Checked in this order, and the first match wins. Null is returned for any other
            // answer type.
            if (ans is Attachment)
                return "Attach";
            if (ans is ColourPic)
                return "ColourPic";
            if (ans is DragDrop)
                return "DragDrop";
            if (ans is DropDown)
                return "DropDown";
            if (ans is Essay)
                return "Essay";
            if (ans is HotSpot)
                return "HotSpot";
            if (ans is Match)
                return "Match";
            if (ans is MultiChoice)
                return "MultiChoice";
            if (ans is OrderRank)
                return "OrderRank";
            return null;
        }
        public static string[] getListOfTypes()
        {
            // Lists the same names as getAnswer, in the same order.
            return new string[] { "Attach", "ColourPic", "DragDrop", "DropDown", "Essay", "HotSpot", "Match", "MultiChoice", "OrderRank" };
        }
        #endregion


        #region util methods

        public string Name
        {
            get
            {
                // With no question detail the result is an empty string. Otherwise it is the
                // detail's text with CR and LF each replaced by a space, so "a\r\nb" becomes "a
                // b".
                string val = null;
                if (this.questionDetail == null)
                {
                    val = "";
                }
                else
                {
                    val = this.questionDetail.text;
                }
                if (!String.IsNullOrEmpty(val))
                {
                    val = val.Replace('\r', ' ');
                    val = val.Replace('\n', ' ');
                }
                return val;
            }
        }

        public bool containsAttachmentID(uint idx)
        {
            // The question part is checked first, and then the answer. Both must be present.
            if (this.questionDetail.containsAttachmentID(idx))
            {
                return true;
            }
            if (this.answerDetail.containsAttachmentID(idx))
            {
                return true;
            }
            return false;
        }

        public bool hasAttachments()
        {
            // True if either the question part or the answer part reports attachments. Both must
            // be present.
            if (this.questionDetail.hasAttachments())
            {
                return true;
            }
            if (this.answerDetail.hasAttachments())
            {
                return true;
            }
            return false;
        }
        #endregion
    }
}
