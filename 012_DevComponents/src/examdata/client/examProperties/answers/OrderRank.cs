using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using utils;
using examdata.client.examProperties;

namespace examdata.client.examProperties.answers
{
    /// <summary>
    /// An ordering answer: answers holds the items, correctAnswers the item indices in the right
    /// order, and userSelected the student's order of the same indices.
    /// </summary>
    public class OrderRank : GeneralAnswer
    {
        public const string XML_ClassTag = "OrderRank";
        public const string XML_RandomTag = "Randomize";
        private bool _randomizeAtStart;

        public OrderRank(stores.IExamMassStore p_massStore)
            : base(p_massStore)
        {
            SetDefaults();
        }

        public bool RandomizeAtStart
        {
            get { return _randomizeAtStart; }
            set { _randomizeAtStart = value; }
        }

        /// <summary>
        /// When passed an extension and/or file store, check to see if any embedded stores are represented by the id
        /// </summary>
        /// <param name="idx"></param>
        /// <returns></returns>
        public override bool containsAttachmentID(uint idx)
        {
            if (base.containsAttachmentID(idx))
                return true;

            // An answer item's image counts as an attachment of this answer, as well as the base
            // answer's own.
            foreach (Item ans in answers)
                if (ans.ImageID == idx)
                    return true;

            return false;
        }

        public override bool hasAttachments()
        {
            if (base.hasAttachments())
                return true;

            foreach (Item itm in answers)
                if (itm.ImageID != uint.MaxValue)
                    return true;
            return false;
        }

        const int MIN_ANSWERS = 2;

        /// <summary>
        /// Validate that the exam is correctly set up
        /// </summary>
        /// <returns></returns>
        internal override ValidateResult Validate()
        {
            // Fewer than two items leaves nothing to order.
            if (answers.Count < MIN_ANSWERS)
                return ValidateResult.MissingAnAnswer;

            if (correctAnswers.Count == 0)
                return ValidateResult.MissingCorrectAnswer;

            return ValidateResult.Good;
        }


        /// <summary>
        /// Method to process the first randomization
        /// NB must run this just prior to marking or saving the output exam so that the ids are aren't changed
        /// </summary>
        public void RandomizeUser()
        {
            // Shuffles only once: clearing the flag keeps a later call or a reload from
            // reshuffling the order the student already sees.
            if (RandomizeAtStart)
            {
                AnswerUtils.RandomizeOrder<int>(userSelected);
                RandomizeAtStart = false;
            }
        }

        /// <summary>
        /// Method to set a correct answer at the end of the answer.
        /// </summary>
        /// <param name="ansIndex">index of answer, being item in REI</param>
        public void addCorrectAnswer(int ansIndex)
        {
            // Appending at Count puts the item last; if it is already present it is moved to the
            // end.
            addCorrectAnswer(ansIndex, correctAnswers.Count);
        }

        /// <summary>
        /// Method to set a correct answer at a position in the _correctAnswers. No duplicates are entered
        /// if an existing item is positioned then the existing item will be moved
        /// </summary>
        /// <param name="ansIndex">index of answer, being item in REI</param>
        /// <param name="position">position indice</param>
        public void addCorrectAnswer(int ansIndex, int position)
        {
            // Each index appears at most once, so an existing entry is moved rather than inserted
            // a second time.
            int index = correctAnswers.IndexOf(ansIndex);
            if (index == -1)
            {
                correctAnswers.Insert(position, ansIndex);
                return;
            }
            if (index != position)
            {
                correctAnswers.RemoveAt(index);
                // Removing the entry first shifts later positions down by one. For example, with
                // [5,6,7], moving 5 to position 2 removes it to give [6,7] and inserts at 1,
                // giving [6,5,7].
                if (index < position) position = position - 1;
                correctAnswers.Insert(position, ansIndex);
            }
        }

        public int[] getUserFullArray()
        {
            return userSelected.ToArray();
        }

        public void setUserArray(int[] arr)
        {
            // Replaces the whole order rather than merging with it; the same holds for
            // setCorrArray.
            userSelected.Clear();
            userSelected.AddRange(arr);
        }

        public int[] getCorrFullArray()
        {
            return correctAnswers.ToArray();
        }

        public void setCorrArray(int[] arr)
        {
            correctAnswers.Clear();
            correctAnswers.AddRange(arr);
        }

        /// <summary>
        /// Routine which will check the exam for correctness. 
        /// Without marks per item returns 1 if all correct and 0 if any wrong;
        /// with marks per item returns the number of correctly placed items times MarksPerItem.
        /// Returns -1 if not answered;
        /// returns -2 if it cannot be marked - eg MarkLater property is true or the counts differ
        /// </summary>
        /// <returns></returns>
        protected override int markExam()
        {
            if (MarkLater)
                return -2;
            if (userSelected.Count == 0)
                return -1;
            // With different lengths the positions cannot be paired, so the answer is treated as
            // unmarkable rather than wrong.
            if (userSelected.Count != correctAnswers.Count)
                return -2;
            int score = 0;
            for (int i = 0; i < userSelected.Count; i++)
            {
                // Marks by position: an item scores only if it sits at exactly the same index as
                // in the correct order.
                if (userSelected[i] == correctAnswers[i])
                    score++;
            }
            // With no per-item marks the answer is all or nothing. For example, 3 of 4 in place
            // scores 0, while with MarksPerItem 2 it scores 6.
            if (MarksPerItem == 0)
            {
                if (score == correctAnswers.Count)
                    return 1;
                return 0;
            }
            else
                return score * MarksPerItem;
        }

        #region Move, Swap

        public void addUserAnswer(int ansIndex, int position)
        {
            // Same move-or-insert rule as addCorrectAnswer, applied to the student's order.
            int index = userSelected.IndexOf(ansIndex);
            if (index == -1)
            {
                userSelected.Insert(position, ansIndex);
                return;
            }
            if (index != position)
            {
                userSelected.RemoveAt(index);
                if (index < position) position = position - 1;
                userSelected.Insert(position, ansIndex);
            }
        }

        public void swapUserAnswers(int indexFrom, int indexTo)
        {
            swap<int>(userSelected, indexFrom, indexTo);
        }

        public void swapCorrectAnswers(int idx1, int idx2)
        {
            int itm = correctAnswers[idx2];
            correctAnswers[idx2] = correctAnswers[idx1];
            correctAnswers[idx1] = itm;
        }
       
        #endregion

        /// <summary>
        /// Called when question containing this answer is initialised from XML file
        /// </summary>
        /// <param name="reader"></param>
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {//check that you are at the correct node					
                    case XML_ClassTag: try
                        {
                            if (reader.HasAttributes)
                            {
                                while (reader.MoveToNextAttribute())
                                {
                                    switch (reader.Name)
                                    {
                                        // Any value that fails to parse ends the attribute loop
                                        // through the empty catch, so the attributes after it are
                                        // left at their defaults.
                                        case XML_MarkLaterTag: _markLater = Convert.ToBoolean(reader.Value);
                                            break;
                                        case XML_TimeAllowedTag: TimeAllowed = Convert.ToInt32(reader.Value);
                                            break;
                                        case XML_Mark: setMark(Convert.ToInt32(reader.Value));
                                            break;
                                        case XML_MarksPerItemTag: _marksPerItem = Convert.ToInt32(reader.Value);
                                            break;
                                        case XML_BackImgTag: background = uint.Parse(reader.Value);
                                            break;
                                        // The lists are appended to, not cleared, so loading into
                                        // an instance that already has entries doubles them.
                                        case XML_CorrectTag: if (reader.Value.Length > 0)
                                                correctAnswers.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                            break;
                                        case XML_MinSizeTag:
                                            string[] tmpstr = reader.Value.Split(',');
                                            // A MinSize value without a comma is ignored, and the
                                            // default size is kept.
                                            if (tmpstr.Length > 1)
                                            {
                                                MinSize = new System.Drawing.Size(Convert.ToInt32(tmpstr[0]), Convert.ToInt32(tmpstr[1]));
                                            }
                                            break;
                                        case XML_UserTag: if (reader.Value.Length > 0)
                                                userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                            break;
                                        case XML_RandomTag: _randomizeAtStart = Convert.ToBoolean(reader.Value);
                                            break;
                                        case XML_BackColor: BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                            break;
                                        case XML_ForeColor: ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                            break;
                                    }
                                }
                                // Returns from the attributes to the element so that the outer
                                // reader.Read() goes on from the element node.
                                reader.MoveToElement();
                            }
                        }
                        catch (Exception)
                        {
                        }
                        break;
                    case XML_AnswersTag:
                        XmlReader innerReader = reader.ReadSubtree(); //now we are reading this subset
                        try
                        {
                            while (innerReader.Read())
                            {
                                switch (innerReader.Name)
                                {                            //only supports single level elements
                                    case "Item":             //the items which make up the answers
                                        {
                                            Item nti = new Item(massStore);
                                            // Each Item is populated from the outer reader, which
                                            // shares its position with the subtree reader, so both
                                            // stay in step.
                                            nti.PopulateFromXmlSerializer(reader);
                                            answers.Add(nti);
                                        }
                                        break;
                                }
                            }
                        }
                        finally
                        {
                            // Disposing the subtree reader moves the outer reader to the end of
                            // the Answers element.
                            if (innerReader != null)
                            {
                                ((IDisposable)innerReader).Dispose();
                            }
                        }
                        //close out the subcontext
                        break;
                }
                //if here then _Element is null or is not the correct node ; so keep reading 
            } while (reader.Read());
        }

        /// <summary>
        /// When questin is taken by student & completed then ways/answers are saved to the Output Exam
        /// </summary>
        /// <param name="reader"></param>
        public override void PopulateFromXmlStudent(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {//check that you are at the correct node					
                    // Only the student-held state is read here: the shuffle flag, the mark and the
                    // student's order. The setup comes from the exam file.
                    case XML_ClassTag: if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_RandomTag:
                                        this._randomizeAtStart = Convert.ToBoolean(reader.Value);
                                        break;
                                    case XML_Mark:
                                        //by this stage the settings may have changed - but we also need to make sure the math isn't changed
                                        setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case XML_UserTag: //these are _userSelected - the order the students has selected the reords
                                        // An empty value keeps the current order instead of
                                        // clearing it.
                                        if (reader.Value.Length > 0)
                                        {
                                            userSelected.Clear();
                                            userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        }
                                        break;
                                }
                            }
                            reader.MoveToElement();
                        } break;
                }
            } while (reader.Read());//if here then _Element is null or is not the correct node ; so keep reading 
        }

        /// <summary>
        /// Called when question containing this answer is saved to Output Exam
        /// </summary>
        /// <param name="writer"></param>
        public override void GenerateXmlStudent(System.Xml.XmlWriter writer)
        {
            // -1 (not answered) and -2 (cannot be marked) are not written, so a reload keeps the
            // default mark.
            if (_mark != -1 && _mark != -2) writer.WriteAttributeString(XML_Mark, "" + _mark);
            // The flag is written so that a reloaded answer does not reshuffle the student's
            // order.
            writer.WriteAttributeString(XML_RandomTag, "" + _randomizeAtStart);
            if (userSelected.Count > 0)
            {
                StringBuilder tmpStr = new StringBuilder();
                foreach (int i in userSelected)
                {
                    if (tmpStr.Length > 0) tmpStr.Append(',');
                    tmpStr.Append(i);
                }
                writer.WriteAttributeString(XML_UserTag, tmpStr.ToString());
            }
        }

        /// <summary>
        /// Called when overall exam is saved to file. Used to pass information about the question
        /// being an OrderRank question, and the answers associated with it.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_MarkLaterTag, _markLater.ToString());
            writer.WriteAttributeString(XML_MarksPerItemTag, "" + _marksPerItem);
            writer.WriteAttributeString(XML_TimeAllowedTag, "" + TimeAllowed);
            writer.WriteAttributeString(XML_MinSizeTag, MinSize.Width + "," + MinSize.Height);
            SerializeHelper.XMLSerializeColorAsAttrib(BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(ForeColor, XML_ForeColor, writer);
            if (correctAnswers.Count > 0)
            {
                StringBuilder strb = new StringBuilder();
                foreach (int i in correctAnswers)
                {
                    if (strb.Length > 0) strb.Append(',');
                    strb.Append(i);
                }
                writer.WriteAttributeString(XML_CorrectTag, strb.ToString());
            }

            if (background != uint.MaxValue)
                writer.WriteAttributeString(XML_BackImgTag, background.ToString());

            // Writes the student attributes onto the same element; this must come before the
            // Answers child element is started, because attributes cannot follow child content.
            GenerateXmlStudent(writer);
            if (answers.Count > 0)
            {//if there are Answers to save then these are wrapped in an Answers tag and saved as a child of the Item node
                writer.WriteStartElement(XML_AnswersTag);
                foreach (Item rti in answers)
                {
                    rti.XmlSerialize(writer);
                }
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        public override void saveAttachmentToStore(stores.IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
            foreach (Item rti in answers)
            {//assign AttachmentIDs to the file store
                if (rti.ImageID != uint.MaxValue)
                    iFileStore
                        .updateFile(rti.ImageID, massStore.getFileStore().getFileByID(rti.ImageID));
            }
        }

        public override void AddAttachmentToStoreAsNew(stores.IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            // Maps an old image ID to its new one, so items that share an image add it to the new
            // store only once and then point to the same new ID.
            Dictionary<uint, uint> oldNewMap = new Dictionary<uint, uint>();
            foreach (Item rti in answers)
            {//assign AttachmentIDs to the file store
                if (rti.ImageID != uint.MaxValue)
                {
                    if (oldNewMap.ContainsKey(rti.ImageID))
                        rti.ImageID = oldNewMap[rti.ImageID];
                    else
                    {
                        attachments.AttachmentItem ai =
                            massStore.getFileStore().getFileByID(rti.ImageID);

                        // A clone is added, so the new store gets its own ID and the source
                        // store's item is not changed.
                        attachments.AttachmentItem newResult = iFileStore.addFile(ai.Clone());
                        oldNewMap.Add(rti.ImageID, newResult.GetID());
                        rti.ImageID = newResult.GetID();
                    }
                }
            }
        }

        /// <summary>
        /// Clone this instance.
        /// </summary>
        /// <returns>The clone.</returns>
        public override object Clone()
        {
            OrderRank retVal = new OrderRank(massStore);

            retVal._mark = this._mark;
            retVal._markLater = this._markLater;
            retVal._marksPerItem = this._marksPerItem;
            retVal._randomizeAtStart = this._randomizeAtStart;

            //Deep copy anything that keeps state
            retVal.answers = StaticValues.DeepCopy<Item>(this.answers);
            // Copies the lists so that reordering the clone does not change this instance.
            retVal.correctAnswers = StaticValues.DeepCopy<int>(this.correctAnswers);
            retVal.userSelected = StaticValues.DeepCopy<int>(this.userSelected);

            //copy the other primitives 
            retVal.BackColor = this.BackColor;
            retVal.background = this.background;
            retVal.FontFamily = this.FontFamily;
            retVal.FontSize = this.FontSize;
            retVal.ForeColor = this.ForeColor;
            retVal.implementsBackgroundImage = this.implementsBackgroundImage;
            retVal.MinSize = this.MinSize;
            retVal.TimeAllowed = this.TimeAllowed;

            return retVal;
        }

    }
}
