using System;
using System.Xml;
using System.Xml.Schema;
using System.Collections.Generic;
using System.Threading;
using examdata.client.examProperties.answers;
using examdata.client.history;
using stores;
using utils;
using System.Diagnostics;


namespace examdata.client.examProperties
{

    /// <summary>
    /// An exam holds only question IDs; the questions themselves are read from and written to the
    /// mass store, so most methods need massStore to be set.
    /// </summary>
    [Serializable()]
    public class ExamDetail : utils.ITaltetraSerializer, System.Xml.Serialization.IXmlSerializable
    {
        private IExamMassStore massStore;
        public void setMassStore(IExamMassStore _ms)
        {
            this.massStore = _ms;
        }

        public enum Order { Straight, Random };

        //XML tags
        public const String XML_ClassTag = "Exam";
        public const String XML_RandomOrderTag = "ExStudentSeenOrder";
        public const String XML_StuUserTag = "ExUser";
        public const String XML_StuCompTag = "ExComputer";
        public const String XML_FinishedTag = "ExFinished";
        public const String XML_LayoutTag = "ExLayout";
        public const String XML_StartTimeTag = "ExStartTime";
        public const String XML_TimeAllowedTag = "ExTimeAllowed";
        public const String XML_CanGoBackTag = "ExCanGoBack";
        public const String XML_QuestionOrderTag = "ExQuestionOrder";
        public const String XML_NameTag = "ExName";
        public const String XML_TeachUserTag = "ExTUser";
        public const String XML_TeachCompTag = "ExTComp";
        public const String XML_AllowJumpTag = "ExAllowJump";
        public const String XML_GradeIDTag = "GradeID";
        public const String XML_QuestionsTag = "QuestionList";
        public const String XML_IDTag = "myID";
        //private_vars
        private uint myID;
        //MUST REMBMEBER TO SET THIS IF THE EXAM IS USED!!!
        private int _timeAllowed = -1; //seconds
        private bool ItemChanged;
        private int timeTaken;
        private bool _markLater = false;
        private DateTime _startTime;
        private bool _ExamFinished = false;
        private LayoutScheme _layoutSchemeChoice = LayoutScheme.ONEBYONELAYOUT;
        private Order _questionOrder = Order.Straight;
        private uint _gradingID = uint.MaxValue;
        private bool _allowedToGoBack = true;
        /// <summary>
        /// Positions in this list are the "true" question order; randomOrder maps a student-seen
        /// position to an index here.
        /// </summary>
        public List<uint> questionsStoreIndexIds = new List<uint>();
        protected List<int> randomOrder = new List<int>();
        protected bool HasBeenRandomized = false;
        private int currentQuestion = 0;
        private bool started = false;

        /// <summary>
        /// make an exam with an existing ID.
        /// This is used used when unserialising or processing the CLIENT_Creation message.
        /// </summary>
        public ExamDetail(uint ID, IExamMassStore p_examstore)
        {
            myID = ID;
            this.massStore = p_examstore;
        }

        /// <summary>
        /// This constructor is used when unserialising xml to list
        /// <see cref="PopulateFromXmlSerializer"/>
        /// </summary>
        public ExamDetail(IExamMassStore p_examstore, XmlReader reader)
        {
            this.massStore = p_examstore;
            PopulateFromXmlSerializer(reader);
        }


        /// <summary>
        /// Parameterless constructor.
        /// Suppled so that items can be unserialised.
        /// </summary>
        public ExamDetail()
        {
        }


        //Item Management items.
        public uint GetID()
        {
            return myID;
        }

        /// <summary>
        /// Used by the server code to translate client exam IDs.
        /// </summary>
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
            ItemChanged = true;
        }

        /// <summary>
        /// Updates the item in store. IF the object has changed in store (see bool changed)
        /// IN: the event handler which will get an Event in case the object has finished being updated.
        /// </summary>
        public void UpdateExamInStoreUIThreadSafe(EventHandler eventHandler)
        {
            // Nothing is queued unless updateMeInStore has flagged a change and a store is
            // attached, so the handler is never called in that case.
            if (ItemChanged && massStore != null) //check if it's changed.
            {
                //we need to update the store.
                object[] paramObj = { myID, eventHandler };
                WaitCallback massStoreUpdateCallback;
                massStoreUpdateCallback = new WaitCallback(massStoreUpdateThread);

                ThreadPool.QueueUserWorkItem(massStoreUpdateCallback, paramObj);
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread, so the event handler is also invoked off the UI thread and
        /// must marshal back itself.
        /// </summary>
        private void massStoreUpdateThread(object obj)
        {
            if (obj is object[])
            {
                object[] objarray = (object[])obj;
                uint id;
                if (objarray[0] is uint)
                {
                    id = (uint)objarray[0];
                    massStore.updateExam(id, this);
                }
                //here we update the lists code
                ItemChanged = false;

                EventHandler eventHandler;

                eventHandler = objarray[1] as EventHandler;
                if (eventHandler != null)
                {
                    eventHandler.Invoke(this, new EventArgs());
                }
            }
        }

        public String TeacherUserName { get; set; }

        public String TeacherComputer { get; set; }
        public String Name { get; set; }
        public String UserName { get; set; }
        public String Computer { get; set; }


        /// <summary>
        /// Time in seconds.
        /// Use -1 for no time limit.
        /// </summary>
        public int TimeAllowed
        {
            get { return _timeAllowed; }
            set { _timeAllowed = value; }
        }

        /// <summary>
        /// Questions with -1 (no limit) are skipped; if none has a limit, or the limits add to 0,
        /// the result is -1. Example: limits 60, -1 and 30 give 90.
        /// </summary>
        public static int getTotalQuestionTimesForExam(ExamDetail exam)
        {
            int totalAllowed = 0;
            foreach (uint qId in exam.questionsStoreIndexIds)
            {
                Question q = exam.massStore.getQuestion(qId);
                int allowed = q.answerDetail.TimeAllowed;
                if (allowed != -1)
                {
                    totalAllowed += allowed;
                }
            }
            if (totalAllowed == 0)
            {
                return -1;
            }
            return totalAllowed;
        }

        /// <summary>
        /// This is the amount of time the student has used in seconds.
        /// </summary>
        public int getTimeTaken()
        {
            return this.timeTaken;
        }

        public void setTimeTaken(int val)
        {
            this.timeTaken = val;
        }

        public LayoutScheme layoutSchemeChoice
        {
            get { return _layoutSchemeChoice; }
            set { _layoutSchemeChoice = value; }
        }

        /// <summary>
        /// The index of the grading scheme to apply in the store; UInt.Max when there is none.
        /// </summary>
        public uint gradingToApplyID
        {
            get { return _gradingID; }
            set { _gradingID = value; }
        }

        public GradingScheme getGradingToApply()
        {
            if (gradingToApplyID != UInt32.MaxValue)
            {
                return massStore.getGradeScheme(gradingToApplyID);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// set MarkLater=true if the exam must be marked by the teacher
        /// set MarkLater=false is the client package can autoMark.
        /// </summary>
        public bool IsMarkLater
        {
            set { _markLater = value; }
            get { return _markLater; }
        }

        public DateTime StartTime
        {
            set { _startTime = value; }
            get { return _startTime; }
        }

        //is the exam Finished AND processed by client class. (fixes messy threading in client project)
        public bool IsExamFinished
        {
            get { return _ExamFinished; }
        }

        /// <summary>
        /// this function is used by both sides to ensure common
        /// behaviour when starting an exam
        /// </summary>
        public void startExam()
        {
            // Backdating the start by the time already used lets a resumed exam keep its remaining
            // time: 120 s used means StartTime is now minus 120 s.
            _startTime = DateTime.Now.AddSeconds(-this.getTimeTaken());
            // This also sets started, after which RandomizeOrder does nothing and SetQuestion
            // enforces the go-back rule.
            startQuestions();
        }

        /// <summary>
        /// this function is used by both sides to ensure common
        /// behaviour when finishing an exam
        /// </summary>
        public void finishExam()
        {
            _ExamFinished = true;
        }

        /// <summary>
        /// Mark is the property that should be used to both identify the mark 
        /// </summary>
        public int Mark()
        {
            // -2 means the teacher marks this exam, so no total is given.
            if (IsMarkLater)
            {
                return -2;  //indicats n/a
            }
            int totalMark = 0;
            foreach (uint qIDToMark in questionsStoreIndexIds)
            {
                Question toMark = massStore.getQuestion(qIDToMark);
                // bounds check
                if (toMark != null && toMark.answerDetail != null)
                {
                    int answerMark = toMark.answerDetail.mark();
                    // Answers returning -2 or -1 add nothing, so unanswered or teacher-marked
                    // questions count as zero.
                    if (answerMark != -2 && answerMark != -1)
                    {
                        totalMark += answerMark;
                    }
                }
            }
            return totalMark;
        }

        public Order QuestionOrder
        {
            get { return _questionOrder; }
            set { _questionOrder = value; }
        }

        public void AddQuestion(Question toAdd, int position)
        {
            // position may equal Count to append; anything larger throws. A negative position is
            // left to List.Insert to reject.
            if (position > questionsStoreIndexIds.Count)
            {
                throw new IndexOutOfRangeException(String.Format(
                     "add question at {0}, must be less than {1}", position, questionsStoreIndexIds.Count)
                    );
            }
            questionsStoreIndexIds.Insert(position, toAdd.GetID());
            updateMeInStore();
        }

        public void RemoveQuestionAtPos(int iPos)
        {

            questionsStoreIndexIds.RemoveAt(iPos);
            updateMeInStore();
        }

        public void UpdateQuestion(Question updatedQuestion, int iPos)
        {
            if (iPos < 0 || iPos >= questionsStoreIndexIds.Count)
            {
                throw new IndexOutOfRangeException();
            }
            massStore.updateQuestion(questionsStoreIndexIds[iPos], updatedQuestion);
        }

        /// <summary>
        /// Removal happens before insertion, so newIndex counts positions in the shortened list; a
        /// negative index goes to the front.
        /// </summary>
        public void MoveQuestion(int oldIndex, int newIndex)
        {
            uint val = questionsStoreIndexIds[oldIndex];
            questionsStoreIndexIds.RemoveAt(oldIndex);
            if (newIndex < 0)
            {
                newIndex = 0;
            }
            questionsStoreIndexIds.Insert(newIndex, val);
            updateMeInStore();
        }

		/// <summary>
		/// Gets the question found in the studentseen order. 
		/// If the exam is being displayed in true order... a true index should be used instead.
		/// </summary>
		/// <param name="index">the question index to retrive</param>
		/// <returns>returns a question</returns>
		public Question GetQuestionByIndexInThisExam(int index)
		{
			// index is a true position here, not the student-seen one, so randomOrder is never
			// consulted.
			Question retVal = massStore.getQuestion(this.questionsStoreIndexIds[index]);
			return retVal;
		}

        /// <summary>
        /// Based on the student view... essentially maps the x var to the actual question in the store.
        /// SHOULD ONLY USED ONCE STUDENT HAS STARTED THE EXAM.
        /// So that the exam is traversed using the same random order.
        /// </summary>
        public Question GetQuestion(int x)
        {
            return this.massStore.getQuestion(this.questionsStoreIndexIds[this.DeRandomQuestionID(x)]);
        }

        /// <summary>
        /// Based on the student view... essentially maps the x var to the actual question ID in the store.
        /// SHOULD ONLY USED ONCE STUDENT HAS STARTED THE EXAM.
        /// So that the exam is traversed using the same random order.
        /// </summary>
        public int DeRandomQuestionID(int x)
        {
            if (x >= 0 && x < questionsStoreIndexIds.Count)
            {
                //we reference the predifined current 
                int i;
                // randomOrder is only read when HasBeenRandomized is set; it must then hold at
                // least as many entries as there are questions.
                if (HasBeenRandomized)
                {
                    i = (int)randomOrder[x];
                }
                else
                {
                    i = x;
                }

                return i;
            }
            else
            {
                throw new IndexOutOfRangeException("index=" + x + " out of bounds count=" + questionsStoreIndexIds.Count);
            }
        }

        public Question SetQuestion(int x)
        {
            if (x >= 0 && x < questionsStoreIndexIds.Count)
            {
                int i;
                if (HasBeenRandomized)
                {
                    i = (int)randomOrder[x];
                }
                else
                {
                    i = x;
                }
                // Before start, or when going back is allowed, any index may be picked; otherwise
                // only the current question or later ones. currentQuestion holds the student-seen
                // index, not the mapped one.
                if (!started || this.IsAllowedToGoBack || x >= currentQuestion)
                {
                    currentQuestion = x;
                    return this.massStore.getQuestion(this.questionsStoreIndexIds[i]);
                }
                else
                {
                    Log.LogMessage("exam.client.examdetail", LogLevel.Backend, "exam started and notAllowedToGoBack");
                    throw new NotSupportedException("started and not allowed to go back");
                }
            }
            else
            {
                string str = string.Format("index={0} out of bounds count={1}", x, questionsStoreIndexIds.Count);
                Log.LogMessage("exam.client.examdetail", LogLevel.Backend, str);
                throw new IndexOutOfRangeException(str);
            }
        }

        /// <summary>
        /// Teacher is the only one to use this function
        /// it should not be used if the teacher has started the
        /// exam.
        /// </summary>
        public void TeacherDisplayOrder(bool studentView)
        {
            if (studentView)
            {
                // Student view only shows a shuffle that already exists; an empty randomOrder
                // falls back to true order.
                if (randomOrder.Count > 0)
                {
                    HasBeenRandomized = true;
                }
                else
                {
                    HasBeenRandomized = false;
                }
            }
            else
            {
                HasBeenRandomized = false;
            }

        }

        /// <summary>
        /// This is only needed ONCE... as it generates the array
        /// that will be used to traverse the exam for the
        /// entire exam.
        /// </summary>
        public void RandomizeOrder()
        {
            // Once started the order is frozen, so a student keeps the same sequence throughout
            // the exam.
            if (!started)
            {
                randomOrder.Clear();  //empty the previous list.
                for (int i = 0; i < questionsStoreIndexIds.Count; i++)
                {
                    // Starts as the identity 0..n-1 before shuffling, so every true index appears
                    // exactly once.
                    randomOrder.Insert(i, i);
                }
                this.HasBeenRandomized = true;
                AnswerUtils.RandomizeOrder(randomOrder);
            }
        }

        /// <summary>
        /// Used by StudentSeenExam
        /// </summary>
        public List<int> getRandomOrder()
        {
            if (randomOrder != null && randomOrder.Count > 0)
            {
                return this.randomOrder;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// this is used NOT by the teacherview
        /// but by MainTaltetra, which generates a sudo object to 
        /// set to exammanager/exam
        /// so that when student aborts/teacher marker
        /// it can set back their order.
        /// The same readrandomorder thing is used by the
        /// history code!!!
        /// </summary>
        public void setRandomOrder(List<int> order)
        {
            // An empty list clears the shuffle; randomOrder then becomes an empty list.
            if (order.Count < 1)
            {
                randomOrder = new List<int>();
                HasBeenRandomized = false;
            }
            else
            {
                randomOrder = order;
                HasBeenRandomized = true;
            }
        }
        /// <summary>
        /// resets the current question.
        /// </summary>
        public void startQuestions()
        {
            //by calling this function it allows the exam to be started
            started = true;
            currentQuestion = 0;
        }

        public bool IsAllowedToGoBack
        {
            get { return _allowedToGoBack; }
            set { _allowedToGoBack = value; }
        }

        public int GetNumberOfQuestions()
        {
            return questionsStoreIndexIds.Count;
        }

        //
        //XLM SERIALIZATION CODE BELOW THIS LINE!
        //

        /// <summary>
        /// assumes the state of the writer when it's passed in.
        /// and leaves it so it can be directly called nexct. 
        /// </summary>
        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);

            writer.WriteAttributeString(XML_StuUserTag, UserName);
            writer.WriteAttributeString(XML_StuCompTag, Computer);
            writer.WriteAttributeString(XML_GradeIDTag, gradingToApplyID.ToString());

            writer.WriteAttributeString(XML_QuestionsTag, SerializeHelper.getDelimitedStringFromuintList(questionsStoreIndexIds));
            writer.WriteAttributeString(XML_FinishedTag, _ExamFinished.ToString());
            writer.WriteAttributeString(XML_LayoutTag, _layoutSchemeChoice.ToString());
            writer.WriteAttributeString("MarkLater", _markLater.ToString());
            // ToBinary keeps the DateTime kind, and FromBinary on read restores it exactly.
            writer.WriteAttributeString(XML_StartTimeTag, _startTime.ToBinary().ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, _timeAllowed.ToString());
            writer.WriteAttributeString(XML_CanGoBackTag, IsAllowedToGoBack.ToString());
            // The order is written as its int value, and read back by cast rather than by name.
            writer.WriteAttributeString(XML_QuestionOrderTag, ((int)QuestionOrder).ToString());
            writer.WriteAttributeString(XML_NameTag, Name);

            writer.WriteAttributeString(XML_TeachUserTag, TeacherUserName);
            writer.WriteAttributeString(XML_TeachCompTag, TeacherComputer);

            writer.WriteAttributeString(XML_IDTag, this.myID.ToString());

            // The shuffle is written only while active, so a reloaded exam with no such attribute
            // keeps straight order.
            if (HasBeenRandomized && randomOrder.Count > 0)
            {
                writer.WriteAttributeString(XML_RandomOrderTag, SerializeHelper.getDelimitedStringFromIntList(randomOrder));
            }
            writer.WriteEndElement();

        }

        /// <summary>
        /// Assumes that the reader is not currently attached to any
        /// </summary>
        public void PopulateFromXmlSerializer(XmlReader reader)
        {

            //read all the attributes in this object.
            do
            {
                // Only the Exam element is handled; the loop reads on until one has been read, and
                // leaves the reader on that element.
                string name = reader.Name;
                String value = reader.Value;
                switch (name)
                {
                    case XML_ClassTag:
                        //read all the attributes in this object.
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                string attName = reader.Name;
                                switch (attName)
                                {
                                    case XML_StuCompTag:
                                        this.Computer = reader.Value;
                                        break;
                                    case XML_FinishedTag:
                                        this._ExamFinished = System.Convert.ToBoolean(reader.Value);
                                        break;
                                    case XML_LayoutTag:
                                        this._layoutSchemeChoice = (LayoutScheme)Enum.Parse(typeof(LayoutScheme), reader.Value);
                                        break;
                                    case "MarkLater":
                                        this._markLater = System.Convert.ToBoolean(reader.Value);
                                        break;
                                    case XML_StartTimeTag:
                                        this._startTime = DateTime.FromBinary(Convert.ToInt64(reader.Value));
                                        break;
                                    case XML_TimeAllowedTag:
                                        this._timeAllowed = System.Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_StuUserTag:
                                        this.UserName = reader.Value;
                                        break;
                                    case XML_CanGoBackTag:
                                        this.IsAllowedToGoBack = Convert.ToBoolean(reader.Value);
                                        break;
                                    case XML_QuestionOrderTag:
                                        this.QuestionOrder = (Order)Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_NameTag:
                                        this.Name = reader.Value;
                                        break;
                                    case XML_TeachUserTag:
                                        this.TeacherUserName = reader.Value;
                                        break;
                                    case XML_TeachCompTag:
                                        this.TeacherComputer = reader.Value;
                                        break;
                                    // Accepted and ignored, so older files holding this attribute
                                    // still load.
                                    case XML_AllowJumpTag:
                                        break;
                                    case XML_RandomOrderTag:
                                        this.setRandomOrder(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    case XML_GradeIDTag:
                                        this.gradingToApplyID = uint.Parse(reader.Value);
                                        break;
                                    case XML_QuestionsTag:
                                        this.questionsStoreIndexIds = SerializeHelper.getuintListFromDelimitedString(reader.Value);
                                        break;
                                    case XML_IDTag:
                                        this.myID = Convert.ToUInt32(reader.Value);
                                        break;
                                }
                            }
                        }
                        // Returns from the attributes to the element so the next Read advances
                        // correctly.
                        reader.MoveToElement();
                        return;
                }
            } while (reader.Read());
        }

        #region IXmlSerializable Members

        public XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            while (reader.Read())
            {
                string name = reader.Name;
                switch (name)
                {
                    case ExamDetail.XML_ClassTag:
                        this.PopulateFromXmlSerializer(reader);
                        break;
                }
            }
        }

        public void WriteXml(XmlWriter writer)
        {
            this.XmlSerialize(writer);
        }
        #endregion

        public ValidateResult validate()
        {
            // An exam with no questions fails before any question is checked.
            if (this.GetNumberOfQuestions() < 1)
            {
                return ValidateResult.MissingQuestions;
            }
            foreach(uint questionid in questionsStoreIndexIds)
            {
                Log.LogMessage("Exam.examdetail", LogLevel.Debug, "massstore={0} question={1}", this.massStore, (this.massStore == null?"NULL massstore":Convert.ToString(this.massStore.getQuestion(questionid))));
                // Questions that are missing from the store, or any question when there is no
                // store, are skipped rather than failed.
                if (this.massStore != null && this.massStore.getQuestion(questionid) != null)
                {
                    ValidateResult qval = this.massStore.getQuestion(questionid).Validate();
                    if (qval != ValidateResult.Good)
                    {
                        return qval;
                    }
                }
            }
            return ValidateResult.Good;
        }
    }
}
