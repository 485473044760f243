using System;
using System.Collections.Generic;
using System.Drawing;
using System.Xml;
using examdata.stores;
using examdata.utils;
using examdata.exceptions;
namespace examdata.client.examProperties.answers
{
    /// <summary>
    /// Layout answer: the student places items on a board, and unless MarkLater is set the
    /// placement is compared with CorrectAnswers for automatic marking.
    /// </summary>
    public  class DragDrop : AnswerDetail
    {
        #region xml tags
        public const string XML_ClassTag = "DragDrop";
        public const string XML_StoryboardTag = "Storyboard";
        #endregion
        #region vars
        protected List<ItemLocation> listOfAnswers = new List<ItemLocation>();
        #endregion
         #region constructors  destructors

        public   DragDrop(stores.IExamMassStore p_massStore) : base( p_massStore)
        {
            SetDefaults();
 
        }
        #endregion
        #region vars

        protected List<ItemLocation> correctAnswers = new List<ItemLocation>();
        protected  List<ItemLocation> userSelected = new List<ItemLocation>();
        protected List<ItemLocation> storyboard = new List<ItemLocation>();
        #endregion
        #region properties        
        /// <summary>
        /// all the answers that the contestant has to choose from. 
        /// 
        /// </summary>
        public virtual List<ItemLocation> Answers
        {
            get { return listOfAnswers; }
        }
        /// <summary>
        /// the true answers. layout of answers is compared to this
        /// </summary>
        public virtual List<ItemLocation> CorrectAnswers
        {
            get { return correctAnswers; }
        }
        /// <summary>
        /// answers submitted by the student.
        /// layout of answers is compared to this.
        /// </summary>
        public List<ItemLocation> UserAnswers
        {
            get { return userSelected; }
        }
        /// <summary>
        /// firstItem is first layed out control
        /// lastItem is the last one layed out over all of the others
        /// </summary>
        public  virtual List<ItemLocation> Storyboard
        {
            get { return storyboard; }
        }
        #endregion
        #region attachments
        /// <summary>
        /// An attachment id counts as used if the base or any item in the four lists refers to it.
        /// </summary>
        public override bool containsAttachmentID(uint idx)
        {
            if (base.containsAttachmentID(idx)) return true;

            foreach(ItemLocation a in listOfAnswers)
            {
                if (a.ImageID == idx) return true;
            }
            foreach (ItemLocation a in correctAnswers)
            {
                if (a.ImageID == idx) return true;
            }
            foreach (ItemLocation a in userSelected)
            {
                if (a.ImageID == idx) return true;
            }

            foreach (ItemLocation a in storyboard)
            {
                if (a.ImageID == idx) return true;
            }

            return false;
        }
        public override bool hasAttachments()
        {
            if (base.hasAttachments()) return true;
            foreach (ItemLocation a in listOfAnswers)
            {
                // uint.MaxValue on ImageID means the item has no image.
                if (a.ImageID != uint.MaxValue) return true;
            }

            foreach (ItemLocation a in correctAnswers)
            {
                if (a.ImageID != uint.MaxValue) return true;
            }

            foreach (ItemLocation a in userSelected)
            {
                if (a.ImageID != uint.MaxValue) return true;
            }
            foreach (ItemLocation a in storyboard)
            {
                if (a.ImageID != uint.MaxValue) return true;
            }

            return false;

        }
        #endregion

        #region methods
        /// <summary>
        /// adds an item at the index, no drawing operations  are performed.
        /// If the index is greater than the last index the item is appended to
        /// the storyboard,  if it is less than 0, the item is inserted at the 
        /// start of the storyboard
        /// </summary>
        /// <param name="answer">The item to add to the storyboard</param>
        /// <param name="index">The index that the item of controls</param>
        public virtual void addStoryboard(ItemLocation answer, int index)
        {

            // An item already in the storyboard is left where it is; the index is ignored, so it
            // is never moved or duplicated.
            int i = storyboard.IndexOf(answer);
            if (i == -1)
            {
                // Out-of-range indexes are clamped: any negative value inserts at the front, and
                // any value past the end appends; for example, index 7 on three items appends.
                if (index < 0)
                {
                    storyboard.Insert(0, answer);
                    return;
                }
                else if(index > (storyboard.Count -1))
                {
                    storyboard.Add(answer);
                    return;
                }
                storyboard.Insert(index, answer);
            }
        }
        /// <summary>
        /// Items are added at the index, unless the index points to a position beyond the maximum
        /// (in which case the answer is added to the end of the list.,
        /// or if a negative value is used for index then the answer is added to the start of the list.
        /// No drawning operations are performed during this method.
        /// </summary>
        /// <param name="answer"> The answer to add</param>
        /// <param name="index">The index of the answer</param>
        public  virtual void addAnswer(ItemLocation answer, int index )
        {
           
            // Same rules as addStoryboard: duplicates are ignored and the index is clamped to the
            // list.
            int i = listOfAnswers.IndexOf(answer);
            if (i == -1)
            {
                if (index < 0)
                {
                    listOfAnswers.Insert(0, answer);
                    return;
                }
                else if (index > (listOfAnswers.Count - 1))
                {
                    listOfAnswers.Add(answer);
                    return;
                }
                listOfAnswers.Insert(index, answer);
            }
        }
        internal override exceptions.ValidateResult Validate()
        {
            // Both the offered items and the student's layout need at least one entry; correct
            // answers are needed only when marking is automatic.
            if ((listOfAnswers.Count < 1) || (UserAnswers.Count < 1))
            {
                return ValidateResult.MissingAnAnswer;
            }
            if((MarkLater !=    true ) && (correctAnswers.Count == 0))
            {
                return ValidateResult.MissingCorrectAnswer;
            }
            return ValidateResult.Good;
        }
        /// <summary>
        /// removes the selected answer. no drawing operations are performed during
        /// this method.
        /// </summary>
        /// <param name="answer">Answer to be removed</param>
        public  void removeAnswer(ItemLocation answer)
        {
            listOfAnswers.Remove(answer);
        }
        /// <summary>
        /// removes a correct answer. no drawing operations are performed during
        /// this method.
        /// </summary>
        /// <param name="answer">The answer to remove</param>
        public  void removeCorrectAnswer(ItemLocation answer)
        {
            correctAnswers.Remove(answer);

        }
        /// <summary>
        /// Add the answer to correct answers. no drawing operations are performed during
        /// this method.
        /// </summary>
        /// <param name="answer"></param>
        public  void addCorrectAnswer(ItemLocation answer)
        {
            if(!correctAnswers.Contains(answer))
                correctAnswers.Add(answer);
        }
        /// <summary>
        /// removes an answer from the storyboard. no drawing operations are performed during
        /// this method.
        /// </summary>
        /// <param name="answer">The answer to remove</param>
        public void removeStoryBoard(ItemLocation answer)
        {
            storyboard.Remove(answer);
        }
        /// <summary>
        /// clears all the user answers. no drawing operations are performed during
        /// this method.
        /// </summary>

        public void ClearUserAnswers()
        {
            userSelected.Clear();
        }
        /// <summary>
        /// removes a user answer. no drawing operations are performed during
        /// this method.
        /// </summary>
        /// <param name="answer">The answer to remove</param>
        public  void removeUserAnswer(ItemLocation answer)
        {
            userSelected.Remove(answer);
        }
        /// <summary>
        /// Adds an answer to the set of users correct answers. no drawing operations are performed during
        /// this method.
        /// </summary>
        /// <param name="answer">The answer to add</param>
        public void addUserAnswer(ItemLocation answer)
        {
            // Unlike the other add methods, this does not check for duplicates, so the same item
            // can be added twice and counted twice when marked.
            userSelected.Add(answer);
        }
        /// <summary>
        /// Performs the comparison of the students layout and the true layout
        /// </summary>
        protected override int markExam()
		{
            // Returns FastMarking_NotAllowed when marking is deferred, and NOT_YET_MARKED when the
            // student has placed nothing.
            if (MarkLater)
            {
                return FastMarking_NotAllowed;
            }
            if (userSelected.Count == 0)
            {
                return NOT_YET_MARKED;
            }
            // Each placed item counts at most once: the break stops after the first correct item
            // with equal size, location, image id and text.
            int correctAnswerCnt = 0;
            foreach (ItemLocation item in userSelected )
            {
                foreach (ItemLocation item2 in correctAnswers)
                {
                    if (item.Size.Equals(item2.Size) && item.Location.Equals(item2.Location))
                    {
                        if ((item.ImageID == item2.ImageID) && (item.Text ==  item2.Text))
                        {
                            correctAnswerCnt++;
                            break;
                        }
                        else if (
                            ( item.ImageID != uint.MaxValue ) ||
                            (  (item.Text != null ) && (item.Text != (""))  )
                            )
                        {
                            return FastMarking_NotAllowed;
                        }
                    }
                }
            }
            // With MarksPerItem at zero the answer is all or nothing: for example 3 of 3 matched
            // gives 1 and 2 of 3 gives 0. Otherwise 2 matched at 5 marks gives 10.
            if (MarksPerItem == 0)
            {
                if (correctAnswerCnt == correctAnswers.Count)
                    return 1;
                else
                    return 0;
            }
            else
                return correctAnswerCnt * MarksPerItem;
		}
        /// <summary>
        /// Gets the maximum number of points that can be awarded for this answer
        /// </summary>
        /// <returns>the maximum points obtainable, given the correct answers of the  configured item</returns>
        public override int maxMarks()
        {
            return AnswerUtils.maxMarks(correctAnswers.Count, MarksPerItem);
        }
        #endregion

        #region xml
         /// <summary>
         /// The mark attribute must be written before the user element opens; only the student's
         /// layout is written here.
         /// </summary>
         public override void GenerateXmlStudent(XmlWriter writer)
        {
            // write the elements concerned with a student's implementation of exam's body
            // if we generate xml for sending to examiner as certificate of student's result
            // then the order of generation must be ensured to match examiner's reading object
            // function
            if( (_mark != NOT_YET_MARKED) && (_mark != FastMarking_NotAllowed) )
            {
                writer.WriteAttributeString(XML_Mark, _mark.ToString());
            }

           
            writer.WriteStartElement(XML_UserTag );
            foreach (Item item in userSelected)
            {
                item.XmlSerialize(writer);
            }
            writer.WriteEndElement();
            // ignore everything else
        }

        /// <summary>
        /// Reads to the end of the given reader, so callers pass ReadSubtree to keep it inside one
        /// list element; items are appended, not replacing existing entries.
        /// </summary>
        protected  void populateAnswers(XmlReader reader, List<ItemLocation> itemList)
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
        /// <summary>
        /// Only the user list is cleared before it is filled again; the mark comes from the class
        /// element's attributes.
        /// </summary>
        public override void PopulateFromXmlStudent(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name) // Read the attributes
                                {
                                    case XML_Mark:
                                        setMark(Convert.ToInt32(reader.Value));
                                        break;
                                        // just the mark is all we need from a student's xml doc
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                    case XML_UserTag:
                        userSelected.Clear();
                        populateAnswers(reader.ReadSubtree(), userSelected);
                        break;

                }
            } while (reader.Read());
         

        }
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_MarkLaterTag, _markLater.ToString());
            writer.WriteAttributeString(XML_MarksPerItemTag, _marksPerItem.ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, TimeAllowed.ToString());
            writer.WriteAttributeString(XML_MinSizeTag, MinSize.Width + "," + MinSize.Height);

            SerializeHelper.XMLSerializeColorAsAttrib(
                                            this.BackColor,
                                            XML_BackColor,
                                            writer);
            SerializeHelper.XMLSerializeColorAsAttrib(
                                            this.ForeColor,
                                            XML_ForeColor,
                                            writer);

            if (background != uint.MaxValue)
            {
                writer.WriteAttributeString(XML_BackImgTag, background.ToString());
            }

            GenerateXmlStudent(writer);
     
            // The tag is written as a literal and must keep the same text as XML_StoryboardTag so
            // it is read back.
            writer.WriteStartElement("Storyboard");
            foreach (Item item in storyboard)
            {
                item.XmlSerialize(writer);
            }
            writer.WriteEndElement();

            writer.WriteStartElement(XML_AnswersTag);
            foreach (Item item in listOfAnswers)
            {
                item.XmlSerialize(writer);
            }
            writer.WriteEndElement();

            writer.WriteStartElement(XML_CorrectTag);
            foreach (Item item in correctAnswers)
            {
                item.XmlSerialize(writer);
            }
            writer.WriteEndElement();


            writer.WriteEndElement();


        }
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Lists are filled from their subtree readers without being cleared first, so loading
            // into a populated object appends to it.
            do
            {
                switch (reader.Name)
                {
                    case XML_AnswersTag:
                        populateAnswers(reader.ReadSubtree(), listOfAnswers);
                        break;
                    case XML_CorrectTag:
                        populateAnswers(reader.ReadSubtree(), correctAnswers);
                        break;
                    case XML_UserTag:
                        populateAnswers(reader.ReadSubtree(), userSelected);
                        break;
                    case XML_StoryboardTag:
                        populateAnswers(reader.ReadSubtree(), storyboard);
                        break;
                    case XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                // Every attribute of the class element is logged at INFO level
                                // before it is parsed.
                                utils.Log.LogMessage("exam.DDstory", utils.LogLevel.INFO, " {0}={1}", reader.Name, reader.Value);
                                switch (reader.Name) // Read the attributes
                                {
                                    case XML_MarkLaterTag:
                                        _markLater = Convert.ToBoolean(reader.Value);
                                        break;
                                    case XML_Mark:
                                        setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case XML_TimeAllowedTag:
                                        TimeAllowed = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_MarksPerItemTag:
                                        _marksPerItem = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_MinSizeTag:
                                        string[] wxh = reader.Value.Split(new char[]{','});
                                        if (wxh.Length > 1)
                                            MinSize = new Size(Convert.ToInt32(wxh[0]), Convert.ToInt32(wxh[1]));
                                        break;
                                    case XML_BackImgTag:
                                        background  = UInt32.Parse(reader.Value);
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
                        }
                        break;

                }
            } while (reader.Read());
           

        }
        #endregion
        #region object overrides
        /// <summary>
        /// Copies the current image of each referenced attachment, found by id, into the target
        /// store under the same id.
        /// </summary>
        public override void saveAttachmentToStore(stores.IFileStore iFileStore)
        {

            base.saveAttachmentToStore(iFileStore);
            foreach (ItemLocation a in listOfAnswers)
            {
                if (a.ImageID != uint.MaxValue)
                {
                    iFileStore.updateFile(a.ImageID, massStore.getFileStore().getFileByID(a.ImageID));

                }
            }
            foreach (ItemLocation a in correctAnswers)
            {
                if (a.ImageID != uint.MaxValue)
                {
                    iFileStore.updateFile(a.ImageID, massStore.getFileStore().getFileByID(a.ImageID));

                }
            }
            foreach (ItemLocation a in storyboard)
            {
                if (a.ImageID != uint.MaxValue)
                {
                    iFileStore.updateFile(a.ImageID, massStore.getFileStore().getFileByID(a.ImageID));

                }
            }
            foreach (ItemLocation a in userSelected)
            {
                if (a.ImageID != uint.MaxValue)
                {
                    iFileStore.updateFile(a.ImageID, massStore.getFileStore().getFileByID(a.ImageID));

                }
            }
        }
        /// <summary>
        /// Each distinct image is copied into the target store once and every item is given the new
        /// id; for example, two items sharing id 4 both get the one id that the copy receives.
        /// </summary>
        public override void AddAttachmentToStoreAsNew(stores.IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            // keep track of the copies wa make, so that if there are many copies we do not make too many
            Dictionary<uint, uint> idDict = new Dictionary<uint, uint>();
            // The four lists are joined into one list so the id map covers items that share an
            // image across lists.
            List<ItemLocation> itemsToFix = new List<ItemLocation>(listOfAnswers);
            itemsToFix.AddRange(correctAnswers);
            itemsToFix.AddRange(userSelected);
            itemsToFix.AddRange(storyboard);
            
            foreach(ItemLocation itm in itemsToFix)
            {
                if(itm.ImageID != uint.MaxValue)
                {
                    if(idDict.ContainsKey(itm.ImageID))
                    {
                        itm.ImageID = idDict[itm.ImageID];
                    }
                    else
                    {
                        AttachmentItem copyOfItem = massStore.getFileStore().getFileByID(itm.ImageID);

                        // add the copy for file store and update the corresponding id record for both 
                        AttachmentItem copyOfAttach = iFileStore.addFile(copyOfItem.Clone());

                        idDict.Add(itm.ImageID, copyOfAttach.GetID());
                        itm.ImageID = copyOfAttach.GetID();
                    }
                }
            }
            
            
        }
        /// <summary>
        /// The four lists are deep copied so the clone's items can be changed without affecting
        /// this answer; unlike the ColourPic copy, the mass store is only passed to the
        /// constructor.
        /// </summary>
        public override object Clone()
        {
            DragDrop item = new DragDrop(this.massStore);
            item._mark = this._mark;
            item._markLater = this._markLater;
            item._marksPerItem = this._marksPerItem;
            item.BackColor = this.BackColor;
            item.background = this.background;
            item.correctAnswers = StaticValues.DeepCopy<ItemLocation>(correctAnswers);
            item.listOfAnswers = StaticValues.DeepCopy<ItemLocation>(listOfAnswers);
            item.storyboard = StaticValues.DeepCopy<ItemLocation>(storyboard);
            item.userSelected = StaticValues.DeepCopy<ItemLocation>(userSelected);
            item.FontFamily = this.FontFamily;
            item.FontSize = this.FontSize;
            item.ForeColor = this.ForeColor;
            item.implementsBackgroundImage = this.implementsBackgroundImage;
            item.MinSize = this.MinSize;
            item.TimeAllowed = this.TimeAllowed;
            return item;

        }
        #endregion
    }
}
