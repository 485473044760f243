/*
 * Models one exam question as a question detail paired with one of nine answer types, plus a
 * time-taken count and a store ID. Edits come in through updateMeInStore or the answer's saveMe
 * event, which set a dirty flag. UpdateQuestionInStoreUIThreadSafe then pushes the question to the
 * mass store on a thread-pool thread and calls back when done. XmlSerialize writes a Question
 * element holding the detail and an Ans wrapper, and PopulateFromXmlSerializer reads that shape
 * back, choosing the answer class by element name through getAnswer. getAnswer, getNameFromAnswer
 * and getListOfTypes hold the same nine names, so a new answer type has to be added to all three.
 */
using System;
using System.Xml;
using utils;
using ExamData;
using stores;

namespace examdata.client.examProperties
{
    [Serializable()]
    public class Question : ITaltetraSerializer
    {
        public const string XML_ClassTag = "Question";
        public const string XML_TimeTakenTag = "TimeTaken";

        /// <summary>
        /// Store that receives this question's updates; it is also handed to the question detail
        /// and answer objects built while reading XML.
        /// </summary>
        private IExamMassStore massStore;

        /// <summary>
        /// uint.MaxValue marks a question with no ID: the XML constructor starts from it,
        /// XmlSerialize then omits the myID attribute, and PopulateFromXmlSerializer flags such a
        /// question invalid.
        /// </summary>
        private uint myID;
        /// <summary>
        /// Dirty flag: set by updateMeInStore and therefore by the answer's saveMe event, read
        /// through changed, and cleared by the background update.
        /// </summary>
        private bool ItemChanged;

        public QuestionDetail questionDetail;
        private AnswerDetail _answer;
        private int timeTaken = 0;
        /// <summary>
        /// Set by PopulateFromXmlSerializer when the question it read has no answer or no ID; only
        /// the next populate resets it to false.
        /// </summary>
        public bool invalid = false;

        public uint GetID()
        {
            return myID;
        }

        public void SetID(uint val)
        {
            myID = val;
        }

        public bool changed
        {
            get
            {
                return ItemChanged;
            }
        }

        public void updateMeInStore()
        {
            ItemChanged = true;
        }

        /// <summary>
        /// call this function to update this question within the store
        /// the update is handled in a seperate thread so that the UI thread does not halt
        /// this is especially important whilst uploading a file that will take some time.
        /// </summary>
        /// <param name="eventHandler">this will be invoked after a completed store update</param>
        public void UpdateQuestionInStoreUIThreadSafe(EventHandler eventHandler)
        {
            // Nothing is queued when the question is unchanged or has no store, and in that case
            // eventHandler is never called. The ID and the handler travel as a two-slot object
            // array, which is the layout massStoreUpdateThread unpacks.
            if (ItemChanged && massStore != null)
            {
                System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(massStoreUpdateThread), new object[] { this.myID, eventHandler });
            }
        }

        /// <summary>
        /// this thread runs through an update of this question within the store and will invoke the event handler on completion
        /// </summary>
        /// <param name="obj">object array holding the question id and the event handler</param>
        private void massStoreUpdateThread(object obj)
        {
            if (obj is object[])
            {
                object[] tmp = (object[])obj;
                // ItemChanged is cleared even when the first slot held no uint and nothing was
                // written, and it is cleared before the store call, so a change flagged during the
                // update stays flagged for the next update.
                ItemChanged = false;
                if (tmp[0] is uint)
                {
                    uint qid = (uint)tmp[0];
                    massStore.updateQuestion(qid, this);
                }
                // The handler runs on the thread-pool thread, not on the caller's thread, so UI
                // work inside it has to be marshalled back to the UI thread.
                EventHandler eventHandler = tmp[1] as EventHandler;
                if (eventHandler != null)
                {
                    eventHandler(this, new EventArgs());
                }
            }
        }

        public Question(uint ID, IExamMassStore p_massStore)
        {
            myID = ID;

            this.massStore = p_massStore;
        }

        public Question(stores.IExamMassStore p_massStore, System.Xml.XmlReader reader)
        {
            this.massStore = p_massStore;
            // Starts as the no-ID sentinel, so a missing or empty myID attribute leaves the
            // question marked invalid after parsing.
            myID = uint.MaxValue;
            PopulateFromXmlSerializer(reader);
        }

        public ValidateResult Validate()
        {
            // Both details must be set before calling. The question text is checked first, and a
            // failure there is returned without looking at the answer.
            ValidateResult result = questionDetail.Validate();
            if (result != ValidateResult.Good)
            {
                return result;
            }
            return answerDetail.Validate();
        }

        public AnswerDetail answerDetail
        {
            get { return _answer; }
            set
            {
                // Clearing the answer detaches Answer_SaveMe from the current answer before that
                // answer is dropped.
                if (value == null)
                {
                    _answer.saveMe -= new AnswerDetail.SaveHandler(Answer_SaveMe);
                }
                _answer = value;
                // Subscribing ties the answer's saveMe event to this question's dirty flag, so
                // edits made inside the answer mark the question for the next store update.
                if (_answer != null)
                {
                    _answer.saveMe += new AnswerDetail.SaveHandler(Answer_SaveMe);
                }
            }
        }
        void Answer_SaveMe()
        {
            Log.LogMessage("Exam.client.question.answersave", LogLevel.Backend, "Anser changed save event");
            this.updateMeInStore();
        }

        public int getTimeTaken()
        { return timeTaken; }
        public void setTimeTaken(int val)
        { timeTaken = val; }

        
        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            // The time is written on every serialize, even when it is 0, so a reader always finds
            // the attribute.
            writer.WriteAttributeString(XML_TimeTakenTag, "" + timeTaken);
            if (myID != uint.MaxValue)
            {
                writer.WriteAttributeString("myID", "" + myID);
            }

            if (questionDetail != null)
            {
                questionDetail.XmlSerialize(writer);
            }
            if (answerDetail != null)
            {
                writer.WriteStartElement("Ans");
                answerDetail.XmlSerialize(writer);
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            invalid = false;
            // The loop handles the reader's current node before it reads, so the reader must
            // already be on or before the Question element. It then runs until the reader ends,
            // handling the Question element's attributes and every QuestionDetail and Ans element
            // it finds.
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
                                        // Convert.ToInt32 throws on a non-numeric value; if the
                                        // attribute is absent, timeTaken keeps its current value.
                                        timeTaken = Convert.ToInt32(reader.Value);
                                        break;
                                    case "myID":
                                        if (!String.IsNullOrEmpty(reader.Value))
                                        {
                                            myID = uint.Parse(reader.Value);
                                        }
                                        else
                                        {
                                            myID = uint.MaxValue;
                                        }
                                        break;
                                }
                            }
                            // Moves the reader from the attributes back to the element node, so
                            // the outer Read continues from the element rather than from an
                            // attribute.
                            reader.MoveToElement();
                        }
                        break;
                    case QuestionDetail.XML_ClassTag:
                        {
                            QuestionDetail tmpQuest = new QuestionDetail(massStore);
                            // ReadSubtree confines the detail's own read-to-end loop to this
                            // element; without it, QuestionDetail would consume the rest of the
                            // document.
                            tmpQuest.PopulateFromXmlSerializer(reader.ReadSubtree());
                            questionDetail = tmpQuest;
                        }
                        break;
                    case "Ans":
                        // Every node in the Ans subtree is tested as an answer type name, and each
                        // match is built and assigned, so if several appear the last one wins.
                        // Disposing the subtree reader leaves the outer reader at the end of the
                        // Ans element.
                        using (System.Xml.XmlReader tmpReader = reader.ReadSubtree())
                        {
                            while (tmpReader.Read())
                            {
                                AnswerDetail tmpAns = getAnswer(massStore, tmpReader.Name);
                                if (tmpAns != null)
                                {
                                    tmpAns.PopulateFromXmlSerializer(tmpReader);
                                    answerDetail = tmpAns;
                                }
                            }
                        }
                        break;
                }
            } while (reader.Read());
            // Example: XML written for a question whose ID was uint.MaxValue has no myID
            // attribute, so myID stays at the sentinel and invalid becomes true even when an
            // answer is present.
            if (answerDetail == null || myID == uint.MaxValue)
            {
                invalid = true;
            }

        }

        /// <summary>
        /// Maps an element name to a new answer object bound to the given store. Any name outside
        /// the nine listed returns null, which PopulateFromXmlSerializer uses to skip nodes that
        /// are not answers.
        /// </summary>
        public static AnswerDetail getAnswer(IExamMassStore massStore, string name)
        {
            AnswerDetail ans = null;
            switch (name)
            {
                case "Attach":
                    ans = new examdata.client.examProperties.answers.Attachment(massStore);
                    break;
                case "ColourPic":
                    ans = new examdata.client.examProperties.answers.ColourPic(massStore);
                    break;
                case "DragDrop":
                    ans = new examdata.client.examProperties.answers.DragDrop(massStore);
                    break;
                case "DropDown":
                    ans = new examdata.client.examProperties.answers.DropDown(massStore);
                    break;
                case "Essay":
                    ans = new examdata.client.examProperties.answers.Essay(massStore);
                    break;
                case "HotSpot":
                    ans = new examdata.client.examProperties.answers.HotSpot(massStore);
                    break;
                case "Match":
                    ans = new examdata.client.examProperties.answers.Match(massStore);
                    break;
                case "MultiChoice":
                    ans = new examdata.client.examProperties.answers.MultiChoice(massStore);
                    break;
                case "OrderRank":
                    ans = new examdata.client.examProperties.answers.OrderRank(massStore);
                    break;
            }
            return ans;
        }
        /// <summary>
        /// Inverse of getAnswer, used to name the element an answer is written under; an answer of
        /// any other class yields null.
        /// </summary>
        public static String getNameFromAnswer(AnswerDetail ans)
        {
            if(ans is examdata.client.examProperties.answers.Attachment)
            {
                return "Attach";
            }
            if (ans is examdata.client.examProperties.answers.ColourPic)
            {
                return "ColourPic";
            }
            if (ans is examdata.client.examProperties.answers.DragDrop)
            {
                return "DragDrop";
            }
            if (ans is examdata.client.examProperties.answers.DropDown)
            {
                return "DropDown";
            }
            if (ans is examdata.client.examProperties.answers.Essay)
            {
                return "Essay";
            }
            if (ans is examdata.client.examProperties.answers.HotSpot)
            {
                return "HotSpot";
            }
            if (ans is examdata.client.examProperties.answers.Match)
            {
                return "Match";
            }
            if (ans is examdata.client.examProperties.answers.MultiChoice)
            {
                return "MultiChoice";
            }
            if (ans is examdata.client.examProperties.answers.OrderRank)
            {
                return "OrderRank";
            }
            return null;
        }

        public static String[] getListOfTypes()
        {
            // Same names as the cases in getAnswer and getNameFromAnswer.
            String[] types = {"Attach","ColourPic","DragDrop","DropDown","Essay","HotSpot","Match","MultiChoice","OrderRank"};
            
            return types;
        }

        public String Name
        {
            get
            {
                // Uses the question text as a display name; with no detail or with empty text the
                // result is an empty string.
                String tmpName;
                if (questionDetail!=null)
                {
                    tmpName = questionDetail.text;
                }
                else
                {
                    tmpName = "";
                }
                if (!String.IsNullOrEmpty(tmpName))
                {
                    // Each line-break character becomes one space, so "a\r\nb" turns into "a  b"
                    // with two spaces.
                    tmpName = tmpName.Replace('\r', ' ');
                    tmpName = tmpName.Replace('\n', ' ');
                }
                return tmpName;
            }
        }



        public bool containsAttachmentID(uint idx)
        {
            // Requires both questionDetail and answerDetail to be set. The question's attachments
            // are checked first, and the answer's only when the question lacks the ID.
            if(questionDetail.containsAttachmentID(idx))
            {
                return true;
            }
            if(answerDetail.containsAttachmentID(idx))
            {
                return true;
            }


            return false;
        }

        public bool hasAttachments()
        {
            
            // Same order and requirement as containsAttachmentID: it returns true as soon as
            // either detail reports any attachment.
            if (questionDetail.hasAttachments())
            {
                return true;
            }
            if (answerDetail.hasAttachments())
            {
                return true;
            }
            return false;
        }
    }
}
