/*
 * Holds a matching question: a list of ItemLocation items, the correct pairs the author defines
 * and the pairs the student picks. Both pair lists pass through the same add rules. These reject
 * self-links and a pair that already exists in either direction, and when MaxLinks is above zero
 * they cap how many pairs one value may join. markExam hands both lists to AnswerUtils unless
 * MarkLater defers marking. XmlSerialize writes settings as attributes, then the student part,
 * then items and correct pairs as child elements. PopulateFromXmlSerializer walks the same layout,
 * while PopulateFromXmlStudent restores only the mark and the user pairs.
 */
using System;
using System.Collections.Generic;
using utils;
using stores;
using System.Xml;
using System.Drawing;

namespace examdata.client.examProperties.answers
{
    public class Match : AnswerDetail
    {
        public const string XML_ClassTag = "Match";
        public const string XML_MaxLinksTag = "MaxLinks";

        /// <summary>
        /// Items in display order; the pair lists hold plain int values, not references to these
        /// objects.
        /// </summary>
        private List<ItemLocation> answers = new List<ItemLocation>();
        private List<MatchPair> correctAnswers = new List<MatchPair>();
        private List<MatchPair> userSelected = new List<MatchPair>();

        /// <summary>
        /// Creates a new instance of an Rank/Match question.
        /// </summary>
        /// <param name="p_massStore">Global store that holds all file store(s)</param>
        public Match(IExamMassStore p_massStore)
            : base(p_massStore)
        {
            // Runs before any object-initializer assignments, so values set by an initializer
            // replace these defaults.
            SetDefaults();
            
        }

        /// <summary>
        /// Zero turns off the per-value cap in addCorrectAnswer and addUserAnswer, leaving only the
        /// self-link and repeat checks.
        /// </summary>
        public int MaxLinks { get; set; }

        /// <summary>
        /// Gets the list of possible answers.
        /// </summary>
        public List<ItemLocation> Answers
        {
            get
            {
                // Returns the live list, so callers' edits change this question directly.
                return this.answers;
            }
        }

        #region implement AnswerDetail Abstract Methods

        public override bool containsAttachmentID(uint idx)
        {
            if (base.containsAttachmentID(idx)) return true;
            foreach (ItemLocation itemLoc in answers)
            {
                // True when the base content or any item uses the given image ID.
                if (itemLoc.ImageID == idx) return true;
            }
            return false;
        }

        public override bool hasAttachments()
        {
            if (base.hasAttachments()) return true;
            foreach (ItemLocation itemLoc in answers)
            {
                // uint.MaxValue is treated as no image, so only items with another ID count.
                if (itemLoc.ImageID != uint.MaxValue) return true;
            }
            return false;
        }

        /// <summary>
        /// Validate method to determine if sufficient information has been put into the implementing class to make it an acceptable answer
        /// </summary>
        /// <returns>GeneralAnswers ActionRequired enumerated type</returns>
        internal override ValidateResult Validate()
        {
            // A pair links two different items, so fewer than two items cannot form an answer.
            if (this.answers.Count < 2)
                return ValidateResult.MissingAnAnswer;

            // When MarkLater is set, the question is marked by hand, so it may be saved without
            // correct pairs.
            if (MarkLater == false && correctAnswers.Count == 0)
                return ValidateResult.MissingCorrectAnswer;

            return ValidateResult.Good;
        }

        #endregion

        #region Media Attachement

        public override void saveAttachmentToStore(IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
            foreach (ItemLocation item in answers)
            {
                if (item.ImageID != uint.MaxValue)
                {
                    // Writes the copy held in the mass store's current file store over the entry
                    // with the same ID in the target store.
                    iFileStore.updateFile(item.ImageID, massStore.getFileStore().getFileByID(item.ImageID));
                }
            }
        }
        public override void AddAttachmentToStoreAsNew(IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            // Maps each old image ID to its new ID, so items sharing one image get a single copy.
            // Example: items with IDs 4, 4 and 7 clone image 4 once, and the second item reuses
            // the new ID from the map.
            Dictionary<uint, uint> keyMap = new Dictionary<uint, uint>();
            foreach (ItemLocation item in answers)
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
        /// Add a provided answer at a given position.
        /// </summary>
        /// <param name="answer">Answer to add.</param>
        /// <param name="index">Position to add answer.</param>
        public void addAnswer(ItemLocation answer, int index)
        {
            AnswerUtils.addAnswerToList(answers, answer, index);
        }

        public virtual void removeAnswer(int ansInd)
        {
            if (ansInd < 0 || ansInd >= answers.Count)
            {
                // With three items the message reads "0 to 2"; with none it reads "0 to -1".
                throw new IndexOutOfRangeException(String.Format("answer Index must be within range 0 to {0}", answers.Count - 1));
            }
            answers.RemoveAt(ansInd);
        }


        #region correct answer functions

        public List<MatchPair> CorrectAnswers
        {
            get { return correctAnswers; }
        }

        public bool addCorrectAnswer(int idxLeftAnswer, int idxRightAnswer)
        {
            // A pair cannot link an item to itself.
            if (idxLeftAnswer == idxRightAnswer) return false;
            int countLeft = 0;
            int countRight = 0;
            for (int i = 0; i < correctAnswers.Count; i++)
            {
                if (this.MaxLinks == 0)
                {
                    // MaxLinks zero: only a repeat of the same pair, in either direction, is
                    // refused.
                    if (correctAnswers[i].Equals(idxLeftAnswer, idxRightAnswer)) return false;
                }
                else
                {
                    // Counts pairs that touch the left value; if such a pair also touches the
                    // right value, the link already exists and the add is refused.
                    if (correctAnswers[i].From == idxLeftAnswer
                     || correctAnswers[i].To == idxLeftAnswer)
                    {
                        countLeft++;
                        if (correctAnswers[i].To == idxRightAnswer || correctAnswers[i].From == idxRightAnswer) return false;
                    }
                    else if (correctAnswers[i].To == idxRightAnswer
                     || correctAnswers[i].From == idxRightAnswer)
                    {
                        // A pair that touches both values was refused above, so only pairs
                        // touching the right value alone are counted here.
                        countRight++;
                    }
                    // The cap is checked after each stored pair, so the add fails as soon as
                    // either value sits in MaxLinks pairs. Example with MaxLinks 1 and pairs
                    // [(0,3)]: adding (0,4) counts one pair on 0 and returns false, while adding
                    // (1,4) counts none and is stored.
                    if (countLeft >= this.MaxLinks || countRight >= this.MaxLinks) return false;
                }
            }
            // Reached only when no check refused the pair, which includes every add to an empty
            // list.
            correctAnswers.Add(new MatchPair(idxLeftAnswer, idxRightAnswer));
            return true;
        }

        public void removeCorrectAnswer(int idxLeftAnswer, int idxRightAnswer)
        {
            if (idxLeftAnswer == idxRightAnswer) return;
            // Removes the first stored pair that matches in either direction; a missing pair is
            // ignored.
            removeAnswer(correctAnswers, idxLeftAnswer, idxRightAnswer);
        }

        #endregion

        #region user selected functions

        /// <summary>
        /// Clears the list of user selections
        /// </summary>
        public void clearUserAnswers()
        {
            userSelected.Clear();
        }

        public List<MatchPair> UserAnswers
        {
            get { return userSelected; }
        }

        /// <summary>
        /// Applies the same rules as addCorrectAnswer to the student's list, so the student faces
        /// the same cap and repeat checks.
        /// </summary>
        public bool addUserAnswer(int left, int right)
        {
            if (left == right) return false;
            int countLeft = 0;
            int countRight = 0;
            for (int i = 0; i < userSelected.Count; i++)
            {
                if (this.MaxLinks == 0)
                {
                    if (userSelected[i].Equals(left, right)) return false;
                }
                else
                {
                    if (userSelected[i].From == left
                     || userSelected[i].To == left)
                    {
                        countLeft++;
                        if (userSelected[i].To == right || userSelected[i].From == right) return false;
                    }
                    else if (userSelected[i].To == right
                     || userSelected[i].From == right)
                    {
                        countRight++;
                    }
                    if (countLeft >= this.MaxLinks || countRight >= this.MaxLinks) return false;
                }
            }
            userSelected.Add(new MatchPair(left, right));
            return true;
        }

        public void removeUserAnswer(int left, int right)
        {
            if (left == right) return;
            removeAnswer(userSelected, left, right);
        }

        #endregion

        #region private helpers

        private bool addAnswer(List<MatchPair> list, int left, int right)
        {
            int index = indexOf(list, left, right);
            // Adds only when no pair matches in either direction, and reports whether it added.
            if (index == -1)
            {
                list.Add(new MatchPair(left, right));
                return true;
            }
            return false;
        }

        private void removeAnswer(List<MatchPair> list, int left, int right)
        {
            int index = indexOf(list, left, right);
            if (index != -1)
            {
                list.RemoveAt(index);
            }
        }

        private int indexOf(List<MatchPair> list, int left, int right)
        {
            for (int i = 0; i < list.Count; i++)
            {
                // Equals(int, int) ignores direction, so looking up (2,5) finds a stored (5,2).
                if (list[i].Equals(left, right)) return i;
            }
            return -1;
        }

        #endregion


        #region abstract GeneralAnswer Methods

        protected override int markExam()
        {
            // MarkLater returns the needs-marking status before any comparison is made.
            if (MarkLater) return StaticValues.MARK_NEEDSMARKING;
            return AnswerUtils.mark<MatchPair>(this.userSelected, this.correctAnswers, this.MarksPerItem);
        }

        public override Int32 maxMarks()
        {
            // The maximum depends on the number of correct pairs and MarksPerItem.
            return AnswerUtils.maxMarks(this.correctAnswers.Count, this.MarksPerItem);
        }

        public override void GenerateXmlStudent(System.Xml.XmlWriter writer)
        {
            // The two status marks are not written, so only a real score is saved, and a reload of
            // such a file never calls setMark.
            if (_mark != StaticValues.MARK_UNANSWERED && _mark != StaticValues.MARK_NEEDSMARKING)
            {
                // The attribute lands on the element still open in the writer, so this method must
                // run before any child element is started; XmlSerialize calls it right after its
                // own attributes.
                writer.WriteAttributeString(GeneralAnswer.XML_Mark, _mark.ToString());
            }
            // The user element is written even when empty, so a reload finds a matching element
            // either way.
            writer.WriteStartElement(XML_UserTag);
            foreach (MatchPair answer in userSelected)
            {
                answer.XmlSerialize(writer);
            }
            writer.WriteEndElement();
        }

        public override void PopulateFromXmlStudent(XmlReader reader)
        {
            // The do-while handles the current node before the first Read, so the reader may
            // already sit on the Match element.
            do
            {
                switch (reader.Name)
                {
                    case Match.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case GeneralAnswer.XML_Mark:
                                        setMark(Convert.ToInt32(reader.Value));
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
                    case GeneralAnswer.XML_UserTag:
                        // The subtree reader limits the loop to the user element. Once it is
                        // disposed, the outer reader sits on that element's end tag, and the
                        // loop's Read moves past it.
                        using (XmlReader subEntryReader = reader.ReadSubtree())
                        {
                            while (subEntryReader.Read())
                            {
                                switch (subEntryReader.Name)
                                {
                                    case "MatchPair":
                                        MatchPair pair = new MatchPair();
                                        // Each pair reads from its own subtree, so its read loop
                                        // stops at that pair's end.
                                        pair.PopulateFromXmlSerializer(subEntryReader.ReadSubtree());
                                        // Pairs are appended, so loading into a question that
                                        // already holds user pairs adds to them.
                                        this.userSelected.Add(pair);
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

        public override void XmlSerialize(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement(Match.XML_ClassTag);
            // Every attribute must be written before GenerateXmlStudent and the child elements,
            // because XmlWriter only accepts attributes while the start tag is open.
            writer.WriteAttributeString(GeneralAnswer.XML_MarkLaterTag, this._markLater.ToString());
            writer.WriteAttributeString(GeneralAnswer.XML_MarksPerItemTag, this._marksPerItem.ToString());
            writer.WriteAttributeString(GeneralAnswer.XML_TimeAllowedTag, this.TimeAllowed.ToString());
            // Written as "width,height", for example "200,150", which PopulateFromXmlSerializer
            // splits on the comma.
            writer.WriteAttributeString(XML_MinSizeTag, String.Format("{0},{1}", this.MinSize.Width, this.MinSize.Height));
            writer.WriteAttributeString(Match.XML_MaxLinksTag, this.MaxLinks.ToString());

            SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, XML_ForeColor, writer);

            // The background ID is written only when set; uint.MaxValue is skipped.
            if (background != UInt32.MaxValue)
                writer.WriteAttributeString(XML_BackImgTag, background.ToString());


            // Adds the mark attribute and the user element, so it must sit between the attributes
            // and the remaining children.
            GenerateXmlStudent(writer);

            // The item element is left out when there are no items, but the correct element is
            // always written, even when empty.
            if (answers.Count > 0)
            {
                writer.WriteStartElement(XML_AnsDetailTag);
                foreach (ItemLocation answer in answers)
                {
                    answer.XmlSerialize(writer);
                }
                writer.WriteEndElement();
            }

            writer.WriteStartElement(XML_CorrectTag);
            foreach (MatchPair pair in correctAnswers)
            {
                pair.XmlSerialize(writer);
            }
            writer.WriteEndElement();

            writer.WriteEndElement();
        }
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // As in PopulateFromXmlStudent, the current node is handled before the first Read.
            do
            {
                switch (reader.Name)
                {
                    case Match.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case GeneralAnswer.XML_MarkLaterTag:
                                        // Convert.ToBoolean accepts the "True" and "False" text
                                        // that bool.ToString writes.
                                        this._markLater = Convert.ToBoolean(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_Mark:
                                        setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case GeneralAnswer.XML_TimeAllowedTag:
                                        this.TimeAllowed = Convert.ToInt32(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_MarksPerItemTag:
                                        this._marksPerItem = Convert.ToInt32(reader.Value);
                                        break;
                                    case Match.XML_MaxLinksTag:
                                        this.MaxLinks = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_MinSizeTag:
                                        string[] split = reader.Value.Split(new char[] { ',' });
                                        // A value with fewer than two parts leaves MinSize
                                        // unchanged; "200,150" gives a 200 by 150 size.
                                        if (split.Length > 1)
                                            this.MinSize = new System.Drawing.Size(Convert.ToInt32(split[0]), Convert.ToInt32(split[1]));
                                        break;
                                    case XML_BackImgTag:
                                        // UInt32.Parse throws on text that is not a valid unsigned
                                        // number.
                                        this.background = UInt32.Parse(reader.Value);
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
                        }
                        break;
                    case GeneralAnswer.XML_AnsDetailTag:
                        // Inside the do-while, continue jumps to the reader.Read() condition. This
                        // skips the item element's end tag, so ReadSubtree is only called on a
                        // start tag.
                        if (!reader.IsStartElement()) continue;
                        using (XmlReader subEntryReader = reader.ReadSubtree())
                        {
                            while (subEntryReader.Read())
                            {
                                switch (subEntryReader.Name)
                                {
                                    case "ItemLocation":
                                        ItemLocation loc = new ItemLocation(massStore);
                                        // Each item reads its attributes from the subtree
                                        // reader, which stays on the item's element.
                                        loc.PopulateFromXmlSerializer(subEntryReader);
                                        // Items are appended, so populating a question that
                                        // already holds items adds to them.
                                        this.answers.Add(loc);
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                        break;
                    case GeneralAnswer.XML_CorrectTag:
                        using (XmlReader subEntryReader = reader.ReadSubtree())
                        {
                            while (subEntryReader.Read())
                            {
                                switch (subEntryReader.Name)
                                {
                                    case "MatchPair":
                                        MatchPair pair = new MatchPair();
                                        pair.PopulateFromXmlSerializer(subEntryReader.ReadSubtree());
                                        // Correct pairs are appended in file order, in the same
                                        // way.
                                        correctAnswers.Add(pair);
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                        break;
                    case GeneralAnswer.XML_UserTag:
                        // Uses the same subtree reading as PopulateFromXmlStudent for the user
                        // pairs.
                        using (XmlReader subEntryReader = reader.ReadSubtree())
                        {
                            while (subEntryReader.Read())
                            {
                                switch (subEntryReader.Name)
                                {
                                    case "MatchPair":
                                        MatchPair pair = new MatchPair();
                                        pair.PopulateFromXmlSerializer(subEntryReader.ReadSubtree());
                                        this.userSelected.Add(pair);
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

        #endregion


        #region IClone methods

        /// <summary>
        /// Deep clones an instance of the class on which it is called.
        /// </summary>
        /// <returns>Cloned instance.</returns>
        public override Object Clone()
        {
            // Settings not listed here keep their constructor defaults in the copy.
            return new Match(this.massStore) 
            {
                MaxLinks = this.MaxLinks,
                _mark = this._mark,
                _markLater = this._markLater,
                _marksPerItem = this._marksPerItem,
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

        #region

        /// <summary>
        /// An undirected link between two int values. Both Equals overloads treat (3,7) and (7,3)
        /// as equal, while From and To keep the order given.
        /// </summary>
        public class MatchPair : ITaltetraSerializer
        {
            /// <summary>
            /// Xml Node name for <c>MatchPair</c> saving and loading.
            /// </summary>
            public const string XML_ClassTag = "MatchPair";
            /// <summary>
            /// Xml Attribute name for <c>from</c> saving and loading.
            /// </summary>
            public const string XML_FromTag = "MatchFrom";
            /// <summary>
            /// Xml Attribute name for <c>to</c> saving and loading.
            /// </summary>
            public const string XML_ToTag = "MatchTo";

            private int _From;
            private int _To;

            public int From
            {
                get { return _From; }
                set { _From = value; }
            }
            public int To
            {
                get { return _To; }
                set { _To = value; }
            }

            /// <summary>
            /// The fields stay 0 until set, so a pair read from XML without From or To attributes
            /// keeps 0 for that value.
            /// </summary>
            internal MatchPair() { }
            /// <summary>
            /// Create a new <c>MatchPair</c> from two values
            /// </summary>
            /// <param name="from">From value in the MatchPair.</param>
            /// <param name="to">To value in the MatchPair.</param>
            internal MatchPair(int from, int to)
            {
                this._From = from;
                this._To = to;
            }

            public bool Equals(int left, int right)
            {
                if (left == _From && right == _To) return true;
                // The reversed order also matches, for example (7,3) against a stored (3,7).
                if (right == _From && left == _To) return true;
                return false;
            }

            public override bool Equals(object obj)
            {
                if (obj is MatchPair)
                {
                    MatchPair castObj = (MatchPair)obj;
                    if (castObj._From == this._From && castObj._To == this._To) return true;
                    if (castObj._From == this._To && castObj._To == this._From) return true;
                }
                return false;
            }

            public override int GetHashCode()
            {
                return base.GetHashCode();
            }

            public override string ToString()
            {
                // From comes first, for example "3-7".
                return string.Format("{0}-{1}", _From, _To);
            }

            #region IXmlSerializer Members

            /// <summary>
            /// Writes XML representation of the implementing object.
            /// </summary>
            /// <param name="writer">A <c>System.Xml.XmlWriter</c>.</param>
            public void XmlSerialize(XmlWriter writer)
            {
                writer.WriteStartElement(XML_ClassTag);
                // From and To are written as attributes named MatchFrom and MatchTo, which
                // PopulateFromXmlSerializer reads back.
                writer.WriteAttributeString(XML_FromTag, _From.ToString());
                writer.WriteAttributeString(XML_ToTag, _To.ToString());
                writer.WriteEndElement();
            }

            /// <summary>
            /// Sets the properties of an implementing object from XML.
            /// </summary>
            /// <param name="reader">System.Xml.XmlReader</param>
            public void PopulateFromXmlSerializer(XmlReader reader)
            {
                // Reads every node from the given reader and takes MatchFrom and MatchTo from any
                // node that carries them. Callers pass a subtree reader, so the loop ends at the
                // pair's own end.
                while (reader.Read())
                {
                    if (reader.HasAttributes)
                    {
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_FromTag:
                                    _From = Convert.ToInt32(reader.Value);
                                    break;
                                case XML_ToTag:
                                    _To = Convert.ToInt32(reader.Value);
                                    break;
                                default:
                                    break;
                            }
                        }
                    }
                }
            }
            #endregion

            #region IClone Members

            /// <summary>
            /// Deep clones an instance of the class on which it is called.
            /// </summary>
            /// <returns>Cloned instance.</returns>
            internal Object Clone()
            {
                // Only the two ints are copied; a pair holds no references.
                return new MatchPair()
                {
                    _From = this._From,
                    _To = this._To
                };
            }

            #endregion
        }

        #endregion
    }
}
