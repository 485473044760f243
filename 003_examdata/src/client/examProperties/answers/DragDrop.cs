/*
 * Models a drag-and-drop answer held in four lists of ItemLocation: the items offered to the
 * student, a storyboard, the correct placements and the student's placements. markExam pairs each
 * student placement with an unused correct placement of the same size and location. It then scores
 * per item or all-or-nothing according to MarksPerItem. XmlSerialize writes the attributes, then
 * the mark and User list, then the Storyboard, Answers and Correct lists in one DragDrop element,
 * and populateAnswers reads each list back. Image IDs in all four lists, plus the background, take
 * part in the attachment methods, with uint.MaxValue meaning no image.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Xml;
using examdata.client;
using stores;
using utils;

namespace examdata.client.examProperties.answers
{
    public class DragDrop : AnswerDetail
    {
        public const string XML_ClassTag = "DragDrop";
        public const string XML_StoryboardTag = "Storyboard";

        public DragDrop(IExamMassStore p_massStore)
            : base(p_massStore)
        {
            this.SetDefaults();
        }

        #region Lists of answers
        /// <summary>
        /// Items offered to the student. Changed through addAnswer and removeAnswer, and included
        /// in every attachment scan and in XmlSerialize.
        /// </summary>
        protected List<ItemLocation> listOfAnswers = new List<ItemLocation>();
        /// <summary>
        /// Placements that markExam compares against. Each one can be paired with at most one
        /// student placement.
        /// </summary>
        protected List<ItemLocation> correctAnswers = new List<ItemLocation>();
        /// <summary>
        /// The student's placements. addUserAnswer adds without a duplicate check, unlike the other
        /// add methods.
        /// </summary>
        protected List<ItemLocation> userSelected = new List<ItemLocation>();
        protected List<ItemLocation> storyboard = new List<ItemLocation>();


        /// <summary>
        /// Returns the live list, so a caller's changes affect marking and serialisation directly.
        /// </summary>
        public virtual List<ItemLocation> Answers
        {
            get
            {
                return this.listOfAnswers;
            }
        }

        public virtual List<ItemLocation> CorrectAnswers
        {
            get
            {
                return this.correctAnswers;
            }
        }

        public List<ItemLocation> UserAnswers
        {
            get
            {
                return this.userSelected;
            }
        }

        public virtual List<ItemLocation> Storyboard
        {
            get
            {
                return this.storyboard;
            }
        }

        #endregion

        
        #region Attachment Related Stuff

        /// <summary>
        /// Checks the background first, then the four lists in turn. The first equal ImageID
        /// returns true.
        /// </summary>
        public override bool containsAttachmentID(uint idx)
        {
            if(base.containsAttachmentID(idx))
                return true;

            //search the list of answers
            foreach(ItemLocation itemloc in this.listOfAnswers)
            {
                if (itemloc.ImageID == idx)
                    return true;
            }
            foreach (ItemLocation itemloc in this.correctAnswers)
            {
                if (itemloc.ImageID == idx)
                    return true;
            }
            foreach (ItemLocation itemloc in this.userSelected)
            {
                if (itemloc.ImageID == idx)
                    return true;
            }
            foreach (ItemLocation itemloc in this.storyboard)
            {
                if (itemloc.ImageID == idx)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// True as soon as the background or any item in any list carries an ImageID other than
        /// uint.MaxValue.
        /// </summary>
        public override bool hasAttachments()
        {
            if (base.hasAttachments())
                return true;

            //search the list of answers
            foreach (ItemLocation itemloc in this.listOfAnswers)
            {
                if (itemloc.ImageID != uint.MaxValue)
                    return true;
            }
            foreach (ItemLocation itemloc in this.correctAnswers)
            {
                if (itemloc.ImageID != uint.MaxValue)
                    return true;
            }
            foreach (ItemLocation itemloc in this.userSelected)
            {
                if (itemloc.ImageID != uint.MaxValue)
                    return true;
            }
            foreach (ItemLocation itemloc in this.storyboard)
            {
                if (itemloc.ImageID != uint.MaxValue)
                    return true;
            }
            return false;
        }
        #endregion

        #region add,remove,manipulate
        /// <summary>
        /// adds the item at the index specified, unless it is already in the storyboard.
        /// </summary>
        /// <param name="answer"></param>
        /// <param name="index"></param>
        public virtual void addStoryboard(ItemLocation answer, int index)
        {
            // IndexOf uses ItemLocation's equality, so an item already present is neither moved
            // nor added again.
            int foundIndex = this.storyboard.IndexOf(answer);
            if (foundIndex == -1)
            {
                // Out-of-range indexes are clamped. With three items, -2 inserts at the front, 5
                // appends, and 1 inserts before the second item.
                if (index < 0)
                    this.storyboard.Insert(0, answer);
                else if (index > this.storyboard.Count - 1)
                    this.storyboard.Add(answer);
                else
                    this.storyboard.Insert(index, answer);
            }
        }

        public virtual void addAnswer(ItemLocation answer, int index)
        {
            // Same de-duplication and clamping as addStoryboard, applied to the offered items.
            int foundIndex = this.listOfAnswers.IndexOf(answer);
            if (foundIndex == -1)
            {
                if (index < 0)
                    this.listOfAnswers.Insert(0, answer);
                else if (index > this.listOfAnswers.Count - 1)
                    this.listOfAnswers.Add(answer);
                else
                    this.listOfAnswers.Insert(index, answer);
            }
        }


        /// <summary>
        /// Needs at least one offered item and at least one student placement. A correct placement
        /// is required only when marking is automatic, that is, when MarkLater is false.
        /// </summary>
        internal override ValidateResult Validate()
        {
            // there should be atleast one answer
            if (this.listOfAnswers.Count < 1 || this.UserAnswers.Count < 1)
                return ValidateResult.MissingAnAnswer;

            if (!this.MarkLater && this.correctAnswers.Count == 0)
                return ValidateResult.MissingCorrectAnswer;

            return ValidateResult.Good;
        }

        public void removeAnswer(ItemLocation answer)
        {
            this.listOfAnswers.Remove(answer);
        }

        public void removeCorrectAnswer(ItemLocation answer)
        {
            this.correctAnswers.Remove(answer);
        }

        public void addCorrectAnswer(ItemLocation answer)
        {
            // Contains uses ItemLocation's equality, so an equal placement is not added twice.
            if (!this.correctAnswers.Contains(answer))
                this.correctAnswers.Add(answer);
        }


        public void removeStoryBoard(ItemLocation answer)
        {
            this.storyboard.Remove(answer);
        }


        public void ClearUserAnswers()
        {
            this.userSelected.Clear();
        }

        public void removeUserAnswer(ItemLocation answer)
        {
            this.userSelected.Remove(answer);
        }

        public void addUserAnswer(ItemLocation answer)
        {
            this.userSelected.Add(answer);
        }


        #endregion add,remove,manipulate methods


        #region marking methods

        /// <summary>
        /// return 1 if all are correct else return 0
        /// </summary>
        /// <returns></returns>
        protected override int markExam()
        {
            // A question set for hand marking is never scored here.
            if (this.MarkLater)
                return StaticValues.MARK_NEEDSMARKING;

            // An empty placement list counts as not attempted.
            if (this.userSelected.Count == 0) //not attempt
                return StaticValues.MARK_UNANSWERED;

            int correctCount = 0;
            // Correct placements already paired, compared by reference. Two identical student
            // placements therefore cannot both score against the same correct placement.
            List<ItemLocation> matchedItems = new List<ItemLocation>();
            //look for itemlocations in the correct list that have the same locationSize and class type to that in the user list
            foreach (ItemLocation userItem in this.userSelected)
            {
                //find the one they match with. -> must match on size and location
                foreach (ItemLocation correctItem in this.correctAnswers)
                {
                    if (matchedItems.Exists(m => object.ReferenceEquals(m, correctItem)))
                        continue;
                    // Size and Location must both equal the correct placement's before any content
                    // is compared.
                    if (userItem.Size.Equals(correctItem.Size)) // would be quicker of object had a ==
                        if (userItem.Location.Equals(correctItem.Location)) // might be quicker if Point had a ==
                        {
                            // The same image ID and text make a pair, and the search for this
                            // student item stops. Otherwise, if the student item carries an image
                            // or text, the whole answer goes to hand marking at once. An empty
                            // student item keeps searching.
                            if ((userItem.ImageID == correctItem.ImageID) && (userItem.Text == correctItem.Text))
                            {
                                matchedItems.Add(correctItem);
                                correctCount++;
                                break;
                            }
                            else if (userItem.ImageID != uint.MaxValue || !string.IsNullOrEmpty(userItem.Text))// if they aren't  a match, then exit
                                return StaticValues.MARK_NEEDSMARKING;

                        }
                }
            }

            // All-or-nothing mode gives 1 only when every correct placement was paired, else 0. In
            // both modes, student placements at no correct position are ignored rather than
            // penalised.
            if (MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED)
            {
                if (correctCount == correctAnswers.Count)
                    return 1;
                return 0;
            }
            // Example: three correct placements, two of them paired, and MarksPerItem 2 give 4.
            return correctCount * MarksPerItem;
        }

        public override int maxMarks()
        {
            // Computed by AnswerUtils from the number of correct placements and MarksPerItem.
            return AnswerUtils.maxMarks(this.correctAnswers.Count, MarksPerItem);
        }

        #endregion

        #region xml methods
        public override void GenerateXmlStudent(XmlWriter writer)
        {
            // Mark has to be written before the User child element starts, because an attribute
            // cannot follow element content.
            if (_mark != StaticValues.MARK_UNANSWERED && _mark != StaticValues.MARK_NEEDSMARKING)
                writer.WriteAttributeString(XML_Mark, "" + _mark);

            // The User element is written even when there are no placements, in which case it is
            // empty.
            writer.WriteStartElement(AnswerDetail.XML_UserTag);
            foreach (ItemLocation itemloc in userSelected)
            {
                itemloc.XmlSerialize(writer);
            }
            writer.WriteEndElement();
        }

        /// <summary>
        /// Reads the given reader to its end and adds a new ItemLocation, bound to massStore, for
        /// each ItemLocation element. It appends to itemList and never clears it.
        /// </summary>
        protected void populateAnswers(XmlReader reader, List<ItemLocation> itemList)
        {
            while (reader.Read())
            {
                switch (reader.Name)
                {
                    case "ItemLocation":
                        ItemLocation item = new ItemLocation(massStore);
                        item.PopulateFromXmlSerializer(reader);
                        itemList.Add(item);
                        break;
                }
            }
        }

        public override void PopulateFromXmlStudent(XmlReader reader)
        {

            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                        if (!reader.HasAttributes)
                            continue;
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_Mark:
                                    this.setMark(Convert.ToInt32(reader.Value));
                                    break;
                            }
                        }
                        reader.MoveToElement();
                        break;
                    case AnswerDetail.XML_UserTag:
                        // Cleared first so that reloading the student answer replaces the earlier
                        // placements rather than adding to them.
                        userSelected.Clear();
                        // The subtree limits populateAnswers to the User element, and the outer
                        // loop goes on after it.
                        this.populateAnswers(reader.ReadSubtree(), userSelected);
                        break;
                }
            } while (reader.Read());
        }





        public override void XmlSerialize(XmlWriter writer)
        {
            // Every attribute comes first. GenerateXmlStudent then adds Mark and the User list,
            // and the three examiner lists follow as child elements.
            writer.WriteStartElement(DragDrop.XML_ClassTag);
            writer.WriteAttributeString(XML_MarkLaterTag, "" + this._markLater);
            writer.WriteAttributeString(XML_MarksPerItemTag, "" + this._marksPerItem);
            writer.WriteAttributeString(XML_TimeAllowedTag, "" + this.TimeAllowed);
            writer.WriteAttributeString(XML_MinSizeTag, this.MinSize.Width + "," + this.MinSize.Height);
            SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, DragDrop.XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, DragDrop.XML_ForeColor, writer);

            // uint.MaxValue means no background, so the attribute appears only when one is set.
            if (this.background != uint.MaxValue)
                writer.WriteAttributeString(XML_BackImgTag, "" + background);

            this.GenerateXmlStudent(writer);
            
            writer.WriteStartElement(XML_StoryboardTag);
            foreach (ItemLocation itemloc in storyboard)
                itemloc.XmlSerialize(writer);
            writer.WriteEndElement();
            
            writer.WriteStartElement(XML_AnswersTag);
            foreach (ItemLocation itemloc in this.listOfAnswers)
            {
                itemloc.XmlSerialize(writer);
            }
            writer.WriteEndElement();


            writer.WriteStartElement(AnswerDetail.XML_CorrectTag);
            foreach (ItemLocation itemloc in this.correctAnswers)
            {
                itemloc.XmlSerialize(writer);
            }
            writer.WriteEndElement();

            writer.WriteEndElement();
        }

        public override void PopulateFromXmlSerializer(XmlReader reader)
        {

            // Unlike PopulateFromXmlStudent, this clears no list, so loading into an object whose
            // lists already hold items adds to them.
            do
            {
                switch (reader.Name)
                {
                    case AnswerDetail.XML_AnswersTag:
                        this.populateAnswers(reader.ReadSubtree(), this.listOfAnswers);
                        break;
                    case AnswerDetail.XML_CorrectTag:
                        this.populateAnswers(reader.ReadSubtree(), this.correctAnswers);
                        break;
                    case AnswerDetail.XML_UserTag:
                        this.populateAnswers(reader.ReadSubtree(), this.userSelected);
                        break;
                    case XML_StoryboardTag:
                        this.populateAnswers(reader.ReadSubtree(), this.storyboard);
                        break;
                    case XML_ClassTag:
                        if (!reader.HasAttributes)
                            continue;
                        while (reader.MoveToNextAttribute())
                        {
                            // Every attribute of the DragDrop element is logged at INFO level as
                            // name=value.
                            Log.LogMessage("exam.DDstory", LogLevel.INFO, " {0}={1}", reader.Name, reader.Value);
                            switch (reader.Name)
                            {
                                case XML_MarkLaterTag:
                                    // Set directly. XmlSerialize writes MarkLater before Mark, so
                                    // a Mark attribute that follows clears this flag again through
                                    // setMark.
                                    this._markLater = Convert.ToBoolean(reader.Value);
                                    break;
                                case XML_Mark:
                                    this.setMark(Convert.ToInt32(reader.Value));
                                    break;
                                case XML_TimeAllowedTag:
                                    this.TimeAllowed = Convert.ToInt32(reader.Value);
                                    break;
                                case XML_MarksPerItemTag:
                                    this._marksPerItem = Convert.ToInt32(reader.Value);
                                    break;
                                case XML_MinSizeTag:
                                    string[] list = reader.Value.Split(new char[] { ',' });

                                    if (list.Length > 1)
                                    {
                                        this.MinSize = new System.Drawing.Size(Convert.ToInt32(list[0]), Convert.ToInt32(list[1]));
                                    }
                                    break;
                                case XML_BackImgTag:
                                    this.background = uint.Parse(reader.Value);
                                    break;
                                case XML_BackColor:
                                    this.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                                case XML_ForeColor:
                                    this.ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                            }
                        }
                        reader.MoveToElement();
                        break;
                }
            } while (reader.Read());
        }
        #endregion

        #region Attachment Related Stuff

        /// <summary>
        /// Copies the background and every list image from the mass store's file store into
        /// iFileStore, keeping the same IDs.
        /// </summary>
        public override void saveAttachmentToStore(IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
            foreach (ItemLocation itemloc in this.listOfAnswers)
            {
                if(itemloc.ImageID != uint.MaxValue)
                    iFileStore.updateFile(itemloc.ImageID, this.massStore.getFileStore().getFileByID(itemloc.ImageID));
            }

            foreach (ItemLocation itemloc in this.correctAnswers)
            {
                if (itemloc.ImageID != uint.MaxValue)
                    iFileStore.updateFile(itemloc.ImageID, this.massStore.getFileStore().getFileByID(itemloc.ImageID));
            }

            foreach (ItemLocation itemloc in this.storyboard)
            {
                if (itemloc.ImageID != uint.MaxValue)
                    iFileStore.updateFile(itemloc.ImageID, this.massStore.getFileStore().getFileByID(itemloc.ImageID));
            }

            foreach (ItemLocation itemloc in this.userSelected)
            {
                if (itemloc.ImageID != uint.MaxValue)
                    iFileStore.updateFile(itemloc.ImageID, this.massStore.getFileStore().getFileByID(itemloc.ImageID));
            }

        }

        public override void AddAttachmentToStoreAsNew(IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            // Maps each original image ID to the ID the target store gave its copy, so an image
            // used by several items is copied only once.
            Dictionary<uint, uint> myBook = new Dictionary<uint, uint>();
            // A combined list of the same ItemLocation objects, so rewriting ImageID below changes
            // the items held in the four original lists.
            List<ItemLocation> theList = new List<ItemLocation>(this.listOfAnswers);
            theList.AddRange(this.correctAnswers);
            theList.AddRange(this.userSelected);
            theList.AddRange(this.storyboard);

            foreach (ItemLocation itemloc in theList)
            {
                if (itemloc.ImageID != uint.MaxValue)
                {
                    if (myBook.ContainsKey(itemloc.ImageID))
                    {
                        // Example: two items share ImageID 7. The first adds a copy, say given ID
                        // 12, and records 7 to 12; the second just takes 12.
                        itemloc.ImageID = myBook[itemloc.ImageID];
                    }
                    else
                    {
                        AttachmentItem item = this.massStore.getFileStore().getFileByID(itemloc.ImageID);
                        // getFileByID must find the ID, because Clone is called on its result.
                        AttachmentItem newItem = iFileStore.addFile(item.Clone());
                        myBook.Add(itemloc.ImageID, newItem.GetID());
                        itemloc.ImageID = newItem.GetID();
                    }
                }
            }
        }
        #endregion


        #region Clone

        public override object Clone()
        {
            // The mass store comes in through the constructor. The initializer then overwrites the
            // constructor's defaults with the original's values, and the four lists are taken from
            // StaticValues.DeepCopy.
            return new DragDrop(this.massStore)
            {
                //intvalues
                _mark = this._mark,
                _markLater = this._markLater,
                _marksPerItem = this._marksPerItem,
                
                //complexvalues
                BackColor = this.BackColor,
                background = this.background,
                correctAnswers = StaticValues.DeepCopy<ItemLocation>(this.correctAnswers),
                listOfAnswers = StaticValues.DeepCopy<ItemLocation>(this.listOfAnswers),
                storyboard = StaticValues.DeepCopy<ItemLocation>(this.storyboard),
                userSelected = StaticValues.DeepCopy<ItemLocation>(this.userSelected),
                //attribvalues
                FontFamily = this.FontFamily,
                FontSize = this.FontSize,
                ForeColor = this.ForeColor,
                implementsBackgroundImage = this.implementsBackgroundImage,
                MinSize = this.MinSize,
                TimeAllowed = this.TimeAllowed,
            };
        }
        #endregion
    }

}
