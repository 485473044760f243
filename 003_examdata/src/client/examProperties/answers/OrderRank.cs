/*
 * Holds an ordering question. The author's correct order of answer items and the student's order
 * are kept as two lists of ints, both edited by the same insert-or-move logic. markExam compares
 * the lists slot by slot. RandomizeUser shuffles the student order once while RandomizeAtStart is
 * set. Both orders are saved as comma-separated attributes on the OrderRank element, with the
 * items as child elements. PopulateFromXmlStudent restores only the flag, the mark and the student
 * order.
 */
using System;
using System.Collections.Generic;
using System.Text;
using utils;
using stores;
using System.Xml;

namespace examdata.client.examProperties.answers
{
    public class OrderRank : GeneralAnswer
    {
        /// <summary>
        /// Xml Node name for <c>OrderRank</c> saving and loading.
        /// </summary>
        public const string XML_ClassTag = "OrderRank";

        public const string XML_RandomTag = "Randomize";

        /// <summary>
        /// One-shot flag: RandomizeUser clears it after shuffling, and GenerateXmlStudent saves it,
        /// so a reloaded order is not shuffled again.
        /// </summary>
        private Boolean _randomizeAtStart;

        public OrderRank(IExamMassStore p_massStore)
            : base(p_massStore)
        {
            SetDefaults();
        }
        public Boolean RandomizeAtStart
        {
            get { return _randomizeAtStart; }
            set { this._randomizeAtStart = value; }
        }

        #region implement AnswerDetail Abstract Methods

        public override bool containsAttachmentID(uint idx)
        {
            if (base.containsAttachmentID(idx)) return true;
            foreach (Item item in answers)
            {
                if (item.ImageID == idx) return true;
            }
            return false;
        }

        public override bool hasAttachments()
        {
            if (base.hasAttachments()) return true;
            foreach (Item item in answers)
            {
                if (item.ImageID != uint.MaxValue) return true;
            }
            return false;
        }

        /// <summary>
        /// Validate method to determine if sufficient information has been put into the implementing class to make it an acceptable answer
        /// </summary>
        /// <returns>GeneralAnswers ActionRequired enumerated type</returns>
        internal override ValidateResult Validate()
        {
            // An order needs at least two items.
            if (answers.Count < 2)
                return ValidateResult.MissingAnAnswer;

            // Unlike Match, MarkLater does not relax this check; a correct order is always
            // required.
            if (correctAnswers.Count == 0)
                return ValidateResult.MissingCorrectAnswer;

            return ValidateResult.Good;
        }

        #endregion

        /// <summary>
        /// Randomize the display order of the user contructable answers.
        /// </summary>
        public void RandomizeUser()
        {
            // The flag is cleared after the shuffle, so later calls keep the student's order.
            if (this.RandomizeAtStart == true)
            {
                AnswerUtils.RandomizeOrder(this.userSelected);
                this.RandomizeAtStart = false;
            }
        }

        #region correct answers functions

        public void addCorrectAnswer(int ansIndex)
        {
            // Appends the value, or moves it to the end if it is already present. Example: [4,1,2]
            // with addCorrectAnswer(4) becomes [1,2,4].
            addCorrectAnswer(ansIndex, correctAnswers.Count);
        }

        public void addCorrectAnswer(int ansIndex, int position)
        {
            // IndexOf finds the first occurrence; the move branch keeps a single copy of the
            // value.
            int currentPos = correctAnswers.IndexOf(ansIndex);
            if (currentPos == -1)
            {
                // List.Insert throws ArgumentOutOfRangeException when position is negative or
                // greater than Count.
                correctAnswers.Insert(position, ansIndex);
            }
            else if(currentPos != position)
            {
                correctAnswers.RemoveAt(currentPos);
                if (currentPos < position)
                {
                    // position refers to the list before removal, and removing an earlier entry
                    // shifts later ones down by one. Example: [5,7,9] moving 5 to 2 removes it to
                    // get [7,9], lowers position to 1, and inserts to give [7,5,9].
                    position--;
                }
                correctAnswers.Insert(position, ansIndex);
            }
        }
        #endregion
        #region User selected answers functions

        /// <summary>
        /// Gets a copy of the user selection array.
        /// </summary>
        /// <returns>A copy of the user selection array.</returns>
        public int[] getUserFullArray()
        {
            // Returns a new array, so edits to it do not reach the list.
            return userSelected.ToArray();
        }

        /// <summary>
        /// Sets the value of the user selection array with the passed
        /// in array.
        /// </summary>
        /// <param name="arr">Array to be copied to the user selected array.</param>
        public void setUserArray(int[] arr)
        {
            userSelected.Clear();
            // Copies the values in, so later edits to arr do not affect this question.
            userSelected.AddRange(arr);
        }
        #endregion

        #region Internal Correct answer functions

        /// <summary>
        /// Gets a copy of the current correct answer array.
        /// </summary>
        /// <returns></returns>
        public int[] getCorrFullArray()
        {
            return correctAnswers.ToArray();
        }

        /// <summary>
        /// Sets the value of the correct answer array with the passed
        /// in array.
        /// </summary>
        /// <param name="arr">Array to be set to the correct answer array.</param>
        public void setCorrArray(int[] arr)
        {
            correctAnswers.Clear();
            correctAnswers.AddRange(arr);
        }

        #endregion

        #region abstract GeneralAnswer Methods

        protected override int markExam()
        {
            if (MarkLater) return StaticValues.MARK_NEEDSMARKING;
            // An empty student order returns the unanswered status before any comparison.
            if (userSelected.Count == 0) return StaticValues.MARK_UNANSWERED;

            // Orders of different lengths cannot be compared slot by slot, so they go to manual
            // marking.
            if (userSelected.Count != correctAnswers.Count) return StaticValues.MARK_NEEDSMARKING;
            int count = 0;
            for (int i = 0; i < userSelected.Count; i++)
            {
                // Example: correct [2,0,1] and user [2,1,0] match only in slot 0, giving count 1.
                if (userSelected[i] == correctAnswers[i])
                {
                    count++;
                }
            }
            // All-or-nothing: 1 only when every slot matches, otherwise 0.
            if (MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED)
            {
                if (count == correctAnswers.Count)
                    return 1;
                else
                    return 0;
            }
            // Otherwise each matching slot earns MarksPerItem; for example, count 1 with
            // MarksPerItem 3 gives 3.
            return count * MarksPerItem;
        }

        public void addUserAnswer(int ansIndex, int position)
        {
            // Uses the same insert-or-move steps as addCorrectAnswer, applied to the student's
            // order.
            int currentPos = userSelected.IndexOf(ansIndex);
            if (currentPos == -1)
            {
                userSelected.Insert(position, ansIndex);
            }
            else if (currentPos != position)
            {
                userSelected.RemoveAt(currentPos);
                if(currentPos < position)
                {
                    position--;
                }
                userSelected.Insert(position, ansIndex);
            }
        }

        public void swapUserAnswers(int indexFrom, int indexTo)
        {
            swap(userSelected, indexFrom, indexTo);
        }

        public void swapCorrectAnswers(int idx1, int idx2)
        {
            // Swaps in place; an index out of range throws ArgumentOutOfRangeException from the
            // List indexer.
            int old = correctAnswers[idx2];
            correctAnswers[idx2] = correctAnswers[idx1];
            correctAnswers[idx1] = old;
        }

        #endregion

        #region IXmlSerializer Members
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // The current node is handled before the first Read, so the reader may already sit on
            // the OrderRank element.
            do
            {
                switch (reader.Name)
                {
                    case OrderRank.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_MarkLaterTag:
                                        this._markLater = Convert.ToBoolean(reader.Value);
                                        break;
                                    case XML_TimeAllowedTag:
                                        this.TimeAllowed = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_Mark:
                                        setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case XML_MarksPerItemTag:
                                        this._marksPerItem = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_BackImgTag:
                                        this.background = UInt32.Parse(reader.Value);
                                        break;
                                    case XML_CorrectTag:
                                        if(reader.Value.Length > 0)
                                            this.correctAnswers.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    case XML_MinSizeTag:
                                        string[] split = reader.Value.Split(new char[] { ',' });
                                        if (split.Length > 1)
                                            this.MinSize = new System.Drawing.Size(Convert.ToInt32(split[0]), Convert.ToInt32(split[1]));
                                        break;
                                    case XML_UserTag:
                                        if(reader.Value.Length > 0)
                                            this.userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    case XML_RandomTag:
                                        this._randomizeAtStart = Convert.ToBoolean(reader.Value);
                                        break;
                                    case XML_BackColor:
                                        this.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    case XML_ForeColor:
                                        this.ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    default:
                                        break;
                                }
                            }
                            // Returns from the last attribute to the element before the loop reads
                            // on.
                            reader.MoveToElement();
                        }
                        break;
                    case GeneralAnswer.XML_AnswersTag:
                        using (XmlReader subEntryReader = reader.ReadSubtree())
                        {
                            while (subEntryReader.Read())
                            {
                                switch (subEntryReader.Name)
                                {
                                    case "Item":
                                        Item item = new Item(massStore);
                                        // Each item reads from its own subtree, so it cannot move
                                        // past its own element.
                                        using (XmlReader itemReader = subEntryReader.ReadSubtree())
                                        {
                                            itemReader.Read(); // onto the item's element
                                            item.PopulateFromXmlSerializer(itemReader);
                                        }
                                        // Items are appended in file order.
                                        this.answers.Add(item);
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                        break;
                    default:
                        break;
                }
            } while (reader.Read());
        }

        public override void PopulateFromXmlStudent(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {
                    case OrderRank.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_RandomTag:
                                        this._randomizeAtStart = Convert.ToBoolean(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_Mark:
                                        setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case GeneralAnswer.XML_UserTag:
                                        if (reader.Value.Length > 0)
                                        {
                                            // The student order is replaced only when the
                                            // attribute has values; an empty one keeps the current
                                            // order.
                                            this.userSelected.Clear();
                                            this.userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        }
                                        break;
                                    default:
                                        break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                    default:
                        break;
                }
            } while (reader.Read());
        }

        public override void GenerateXmlStudent(System.Xml.XmlWriter writer)
        {
            // Status marks are not written, as in Match, so only a real score is saved.
            if (_mark != StaticValues.MARK_UNANSWERED && _mark != StaticValues.MARK_NEEDSMARKING)
            {
                writer.WriteAttributeString(XML_Mark, _mark.ToString());
            }
            // Always written, so a reload knows whether the one-time shuffle has already happened.
            writer.WriteAttributeString(XML_RandomTag, this._randomizeAtStart.ToString());
            if (userSelected.Count > 0)
            {
                StringBuilder list = new StringBuilder();
                foreach (int idx in userSelected)
                {
                    // A comma goes only between values, so [2,0,1] becomes "2,0,1", which is read
                    // back by getIntListFromDelimitedString.
                    if (list.Length > 0)
                        list.Append(',');
                    list.Append(idx);
                }
                writer.WriteAttributeString(XML_UserTag, list.ToString());
            }
        }

        /// <summary>
        /// Writes XML representation of the implementing object.
        /// </summary>
        /// <param name="writer">A <c>System.Xml.XmlWriter</c>.</param>
        public override void XmlSerialize(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement(OrderRank.XML_ClassTag);
            writer.WriteAttributeString(XML_MarkLaterTag, this._markLater.ToString());
            writer.WriteAttributeString(XML_MarksPerItemTag, this._marksPerItem.ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, this.TimeAllowed.ToString());
            writer.WriteAttributeString(XML_MinSizeTag, String.Format("{0},{1}", this.MinSize.Width, this.MinSize.Height));

            SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, XML_ForeColor, writer);

            StringBuilder list;
            // The correct attribute is left out when empty, and a reload then leaves the list
            // empty.
            if (correctAnswers.Count > 0)
            {
                list = new StringBuilder();
                foreach (int idx in correctAnswers)
                {
                    if (list.Length > 0)
                        list.Append(',');
                    list.Append(idx);
                }
                writer.WriteAttributeString(XML_CorrectTag, list.ToString());
            }

            if(background != UInt32.MaxValue)
                writer.WriteAttributeString(XML_BackImgTag, background.ToString());

            // Here GenerateXmlStudent writes only attributes, so it must run before the item child
            // element is started.
            GenerateXmlStudent(writer);

            if (answers.Count > 0)
            {
                // Items are written only when there is at least one.
                writer.WriteStartElement(XML_AnswersTag);
                foreach (Item answer in answers)
                {
                    answer.XmlSerialize(writer);
                }
                writer.WriteEndElement();
            }

            writer.WriteEndElement();
        }

        #endregion

        #region IClone Members

        #region Media Attachement

        public override void saveAttachmentToStore(IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
            foreach (Item item in answers)
            {
                if (item.ImageID != uint.MaxValue)
                {
                    // Writes the mass store's copy of each item's image over the same ID in the
                    // target store; uint.MaxValue is skipped.
                    iFileStore.updateFile(item.ImageID, massStore.getFileStore().getFileByID(item.ImageID));
                }
            }
        }
        public override void AddAttachmentToStoreAsNew(IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            // Maps old image IDs to new ones, so items sharing an image get one copy and their IDs
            // are rewritten to it.
            Dictionary<uint, uint> keyMap = new Dictionary<uint, uint>();
            foreach (Item item in answers)
            {
                if (item.ImageID != uint.MaxValue)
                {
                    if (keyMap.ContainsKey(item.ImageID))
                    {
                        item.ImageID = keyMap[item.ImageID];
                        continue;
                    }
                    AttachmentItem newItem = massStore.getFileStore().getFileByID(item.ImageID);
                    AttachmentItem secondItem = iFileStore.addFile(newItem.Clone());
                    keyMap.Add(item.ImageID, secondItem.GetID());
                    item.ImageID = secondItem.GetID();
                }
            }
        }

        #endregion

        /// <summary>
        /// Deep clones an instance of the class on which it is called.
        /// </summary>
        /// <returns>Cloned instance.</returns>
        public override Object Clone()
        {
            // The initializer runs after the constructor's SetDefaults, so the copied values
            // replace the defaults. The three lists go through StaticValues.DeepCopy instead of
            // being shared by plain assignment.
            return new OrderRank(this.massStore) 
            {
                _mark = this._mark,
                _markLater = this._markLater,
                _marksPerItem = this._marksPerItem,
                _randomizeAtStart = this._randomizeAtStart,
                answers = StaticValues.DeepCopy(this.answers),
                correctAnswers = StaticValues.DeepCopy(this.correctAnswers),
                userSelected = StaticValues.DeepCopy(this.userSelected),
                BackColor = this.BackColor,
                background = this.background,
                FontFamily = this.FontFamily,
                FontSize = this.FontSize,
                ForeColor = this.ForeColor,
                implementsBackgroundImage = this.implementsBackgroundImage,
                MinSize = this.MinSize,
                TimeAllowed = this.TimeAllowed
            };
        }
        #endregion
    }
}
