/*
 * Models a matching question in which items in an answers list are linked in pairs by their list
 * indices, with one list of correct pairs and one of the pairs a user has made. Both pair lists
 * are built through add methods that reject a pair joining an index to itself, reject a duplicate
 * in either order, and enforce a per-index link limit when MaxLinks is non-zero. Marking hands the
 * user and correct lists to AnswerUtils unless marking is deferred. XmlSerialize writes settings,
 * user pairs, items and correct pairs, and PopulateFromXmlSerializer reads them back, while the
 * Student pair of methods carries only the mark and user pairs. The attachment overrides move item
 * images between file stores.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using cydara.examdata.client.examDBClient;
using examdata.client.exam;
using examdata.client.examData;

using examdata.client.examProperties.answers;
using utils;

namespace examdata.client.examProperties.answers
{
    /// <summary>
    /// Extends AnswerDetail; the correct and user pair lists refer to items by their position in
    /// answers.
    /// </summary>
    public class Match : AnswerDetail
    {
        #region constants
        public const string XML_ClassTag = "Match";
        public const string XML_MaxLinksTag = "MaxLinks";
        #endregion constants
        #region constructor
        public Match(stores.IExamMassStore p_massStore)
            : base(p_massStore)
        {
            SetDefaults();
        }
        #endregion constructor

        #region private vars

        /// <summary>
        /// Items the user matches; MatchPair.From and To are indices into this list.
        /// </summary>
        private List<ItemLocation> answers = new List<ItemLocation>();
        /// <summary>
        /// Pairs that count as correct when marking; order inside a pair does not matter.
        /// </summary>
        private List<MatchPair> correctAnswers = new List<MatchPair>();
        /// <summary>
        /// Pairs chosen by the user, filled by addUserAnswer or by reading the user element from
        /// XML.
        /// </summary>
        private List<MatchPair> userSelected = new List<MatchPair>();
        #endregion private vars
        #region public variables
        /// <summary>
        /// Zero means no per-index limit, only duplicate pairs are refused; a positive value caps
        /// how many pairs may touch the left index or the right index of a new pair.
        /// </summary>
        public int MaxLinks { get; set; }
        public List<ItemLocation> Answers { get { return answers; } }
        #endregion public variables

        #region functions overridden
        /// <summary>
        /// True if the base detail or any item's ImageID matches idx.
        /// </summary>
        public override bool containsAttachmentID(uint idx)
        {
            if (base.containsAttachmentID(idx))
                return true;
            foreach (ItemLocation location in answers)
            {
                if (location.ImageID == idx)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// uint.MaxValue marks an item with no image; any other ImageID counts as an attachment
        /// even when the base reports none.
        /// </summary>
        public override bool hasAttachments()
        {
            bool retVal = base.hasAttachments();

            foreach (ItemLocation loc in answers)
            {
                if (loc.ImageID != uint.MaxValue)
                    retVal = true;
            }

            return retVal;
        }
        /// <summary>
        /// At least two items are needed to form a pair, and correct pairs are only demanded when
        /// marking is not deferred to MarkLater.
        /// </summary>
        internal override ValidateResult Validate()
        {
            if (answers.Count < 2)
                return ValidateResult.MissingAnAnswer;
            if (!MarkLater && correctAnswers.Count == 0)
                return ValidateResult.MissingCorrectAnswer;

            return ValidateResult.Good;
        }
        #region massStore changes
        /// <summary>
        /// For each item with an image, the file is fetched by ID from this object's own mass store
        /// and written under the same ID into the target store.
        /// </summary>
        public override void saveAttachmentToStore(stores.IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
            foreach (Item ans in answers)
            {
                if (ans.ImageID != uint.MaxValue)
                    iFileStore.updateFile(ans.ImageID, this.massStore.getFileStore().getFileByID(ans.ImageID));
            }
        }
        /// <summary>
        /// Clones each item image into the target store and rewrites the item's ImageID in place to
        /// the ID the target assigns.
        /// </summary>
        public override void AddAttachmentToStoreAsNew(stores.IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            // Maps old image ID to new ID so items sharing an image get one copy: two items with
            // ImageID 7 cause one addFile, say returning 12, and both end up with 12.
            Dictionary<uint, uint> newImages = new Dictionary<uint, uint>();
            foreach (Item ans in answers)
            {
                if (ans.ImageID != uint.MaxValue)
                {
                    if (newImages.ContainsKey(ans.ImageID))
                    {
                        ans.ImageID = newImages[ans.ImageID];
                        continue;
                    }
                    AttachmentItem importThis = this.massStore.getFileStore().getFileByID(ans.ImageID);
                    AttachmentItem newFileItem = (AttachmentItem)iFileStore.addFile(importThis.Clone());
                    newImages.Add(ans.ImageID, newFileItem.GetID());
                    ans.ImageID = newFileItem.GetID();
                }
            }
        }
        #endregion massStore changes
        #region Answers
        /// <summary>
        /// Insertion at the given index is delegated to AnswerUtils.addAnswerToList.
        /// </summary>
        public void addAnswer(ItemLocation answer, int index)
        {
            AnswerUtils.addAnswerToList<ItemLocation>(answers, answer, index);
        }
        public virtual void removeAnswer(int ansInd)
        {
            // Rejects indices outside 0..Count-1; on an empty list the message reads range 0 to
            // -1.
            if (ansInd < 0 || ansInd >= answers.Count)
                throw new IndexOutOfRangeException(String.Format("answer Index must be within range 0 to {0}", answers.Count - 1));
            answers.RemoveAt(ansInd);
        }
        #endregion Answers
        #region Correct Answers
        /**
         * return true if add works correctly
         * returns false if unsuccessful - 
         *     could be that the left/right are the same
         *     it could be that the column can no longer have more associations
         */
        public List<MatchPair> CorrectAnswers { get { return correctAnswers; } }
        /// <summary>
        /// Returns false for a self-pair, a duplicate in either order, or when the MaxLinks limit
        /// is already reached; otherwise appends the pair and returns true.
        /// </summary>
        public bool addCorrectAnswer(int idxLeftAnswer, int idxRightAnswer)
        {
            if (idxLeftAnswer == idxRightAnswer)
                return false;
            // Counts existing pairs touching the left index and, separately, those touching only
            // the right index.
            int leftAssoc = 0;
            int rightAssoc = 0;
            for (int i = 0; i < correctAnswers.Count; i++)
            {
                // With no limit, only an exact match in either order blocks the add, so the whole
                // list is scanned.
                if (MaxLinks == 0)
                {
                    if (correctAnswers[i].Equals(idxLeftAnswer, idxRightAnswer))
                        return false;
                    continue;
                }

                // A pair touching left that also touches right is the same pair reversed or not,
                // since left and right differ.
                if (correctAnswers[i].From == idxLeftAnswer || correctAnswers[i].To == idxLeftAnswer)
                {
                    leftAssoc++;
                    if (correctAnswers[i].To == idxRightAnswer || correctAnswers[i].From == idxRightAnswer)
                        return false;
                }
                else if (correctAnswers[i].To == idxRightAnswer || correctAnswers[i].From == idxRightAnswer)
                {
                    rightAssoc++;
                }
                // Checked after every pair, so the add fails as soon as either count reaches
                // MaxLinks: with MaxLinks 1 and existing (0,3), adding (0,4) gives leftAssoc 1 and
                // returns false.
                if (leftAssoc >= MaxLinks || rightAssoc >= MaxLinks)
                    return false;
            }
            // An empty list skips the loop, so the first pair is always accepted.
            correctAnswers.Add(new MatchPair(idxLeftAnswer, idxRightAnswer));
            return true;
        }
        /// <summary>
        /// Removes the first stored pair equal to the two indices in either order; a self-pair or
        /// an absent pair is ignored.
        /// </summary>
        public void removeCorrectAnswer(int idxLeftAnswer, int idxRightAnswer)
        {
            if (idxLeftAnswer == idxRightAnswer)
                return;
            removeAnswer(correctAnswers, idxLeftAnswer, idxRightAnswer);
        }
        #endregion Correct Answers
        #region User Selected
        /**
         * clear the user answers
         */
        public void clearUserAnswers()
        {
            userSelected.Clear();
        }
        /**
         * Return the list of userSelected 
         */
        public List<MatchPair> UserAnswers
        {
            get { return userSelected; }
        }
        /// <summary>
        /// Same rules as addCorrectAnswer, applied to userSelected: self-pairs, duplicates in
        /// either order and pairs over the MaxLinks count are refused with false.
        /// </summary>
        public bool addUserAnswer(int left, int right)
        {
            if (left == right)
                return false;
            int leftAssoc = 0;
            int rightAssoc = 0;
            int i;
            for (i = 0; i < userSelected.Count; i++)
            {
                if (MaxLinks == 0)
                {
                    if (userSelected[i].Equals(left, right))
                        return false;
                    continue;
                }

                if (userSelected[i].From == left || userSelected[i].To == left)
                {
                    leftAssoc++;
                    if (userSelected[i].To == right || userSelected[i].From == right)
                        return false;
                }
                else if (userSelected[i].To == right || userSelected[i].From == right)
                {
                    rightAssoc++;
                }
                if (leftAssoc >= MaxLinks || rightAssoc >= MaxLinks)
                    return false;
            }
            userSelected.Add(new MatchPair(left, right));
            return true;
        }
        /// <summary>
        /// Removes the matching user pair in either order, doing nothing if none matches.
        /// </summary>
        public void removeUserAnswer(int left, int right)
        {
            if (left == right)
                return;
            removeAnswer(userSelected, left, right);
        }
        #endregion User Selected
        #region add/remove/indexOf
        /**
         * add a new MatchPair to the supplied list
         * this handles the fact that left and right are interchangeable allows a unique pair of integers
         */
        private bool addAnswer(List<MatchPair> list, int left, int right)
        {
            int ind = indexOf(list, left, right);
            if (ind != -1)
                return false;

            list.Add(new MatchPair(left, right));
            return true;
        }
        private void removeAnswer(List<MatchPair> list, int left, int right)
        {
            int ind = indexOf(list, left, right);

            if (ind != -1)
                list.RemoveAt(ind);
        }
        /// <summary>
        /// Linear scan using the unordered MatchPair.Equals(int,int); returns -1 when no pair
        /// matches.
        /// </summary>
        private int indexOf(List<MatchPair> list, int left, int right)
        {
            for (int i = 0; i < list.Count; i++)
            {
                if (list[i].Equals(left, right))
                    return i;
            }
            return -1;
        }
        #endregion add/remove/indexOf
        /**
         * returns the mark attained by this excercise
         */
        protected override int markExam()
        {
            // -2 is returned while marking is deferred; GenerateXmlStudent leaves that value, and
            // -1, out of the output.
            if (this.MarkLater)
                return -2;

            // Scoring compares the user pairs against the correct pairs with MarksPerItem per
            // item.
            return AnswerUtils.mark<MatchPair>(this.userSelected, this.correctAnswers, this.MarksPerItem);
        }
        /**
         * returns the maximum marks for this excercise
         */
        public override int maxMarks()
        {
            // The maximum depends only on how many correct pairs exist and MarksPerItem.
            return AnswerUtils.maxMarks(correctAnswers.Count, MarksPerItem);
        }

        /// <summary>
        /// Writes the mark as an attribute of whatever element is open, so callers must call this
        /// before any child element is started; XmlSerialize does so after its own attributes.
        /// </summary>
        public override void GenerateXmlStudent(XmlWriter writer)
        {
            // -1 and -2 are not written, so only a real mark appears in the output.
            if (_mark != -1 && _mark != -2)
                writer.WriteAttributeString(XML_Mark, "" + _mark);
            writer.WriteStartElement(XML_UserTag);
            foreach (MatchPair mp in userSelected)
                mp.XmlSerialize(writer);
            writer.WriteEndElement();
        }
        /// <summary>
        /// Walks the reader to its end, taking the Mark attribute from the Match element and
        /// appending every user pair to userSelected without clearing it first.
        /// </summary>
        public override void PopulateFromXmlStudent(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                        //<Match MarkLater="False"
                        if (!reader.HasAttributes)
                            break;
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_Mark:
                                    setMark(Convert.ToInt32(reader.Value));
                                    break;
                            }
                        }
                        // Returns the reader from its last attribute to the element node so the
                        // following Read advances normally.
                        reader.MoveToElement();
                        break;
                    case XML_UserTag:
                        // Each MatchPair gets its own nested subtree reader, so its attribute scan
                        // cannot run past its element; once the outer subtree is disposed the
                        // reader rests on the user element's end tag.
                        using (XmlReader subtree = reader.ReadSubtree())
                        {
                            while (subtree.Read())
                            {
                                switch (subtree.Name)
                                {
                                    case "MatchPair":
                                        MatchPair toAdd = new MatchPair();
                                        toAdd.PopulateFromXmlSerializer(subtree.ReadSubtree());
                                        this.userSelected.Add(toAdd);
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                        break;
                }
            } while (reader.Read());
        }

        /// <summary>
        /// Attributes must all be written before GenerateXmlStudent, since it adds the Mark
        /// attribute and then opens the first child element.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            //attributes
            writer.WriteAttributeString(XML_MarkLaterTag, "" + this._markLater);
            writer.WriteAttributeString(XML_MarksPerItemTag, "" + _marksPerItem);
            writer.WriteAttributeString(XML_TimeAllowedTag, "" + this.TimeAllowed);
            // MinSize is stored as "width,height", for example "120,80", and is split on the comma
            // when read.
            writer.WriteAttributeString(XML_MinSizeTag, MinSize.Width + "," + MinSize.Height);
            writer.WriteAttributeString(XML_MaxLinksTag, "" + MaxLinks);
            utils.SerializeHelper.XMLSerializeColorAsAttrib(BackColor, XML_BackColor, writer);
            utils.SerializeHelper.XMLSerializeColorAsAttrib(ForeColor, XML_ForeColor, writer);

            // The background image attribute is omitted when background holds uint.MaxValue.
            if (background != uint.MaxValue)
                writer.WriteAttributeString(XML_BackImgTag, "" + background);

            this.GenerateXmlStudent(writer);

            // The item element is skipped when there are no items, while the correct element is
            // always written, even empty.
            if (this.answers.Count > 0)
            {
                writer.WriteStartElement(XML_AnsDetailTag);
                foreach (ItemLocation ans in this.answers)
                    ans.XmlSerialize(writer);
                writer.WriteEndElement();
            }

            writer.WriteStartElement(XML_CorrectTag);
            foreach (MatchPair mp in this.correctAnswers)
                mp.XmlSerialize(writer);
            writer.WriteEndElement();
            writer.WriteEndElement();
        }
        /// <summary>
        /// Reads a full Match element in one forward pass, setting fields from the Match attributes
        /// and appending items, correct pairs and user pairs from the child elements.
        /// </summary>
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                        //<Match MarkLater="False"
                        if (!reader.HasAttributes)
                            break;
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_MarkLaterTag:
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
                                case XML_MaxLinksTag:
                                    this.MaxLinks = Convert.ToInt32(reader.Value);
                                    break;
                                case XML_MinSizeTag:
                                    // Fewer than two comma-separated parts leaves MinSize
                                    // unchanged; non-numeric parts make Convert.ToInt32 throw.
                                    string[] arr = reader.Value.Split(',');
                                    if (arr.Length > 1)
                                        this.MinSize = new System.Drawing.Size(Convert.ToInt32(arr[0]), Convert.ToInt32(arr[1]));
                                    break;
                                case XML_BackImgTag:
                                    this.background = uint.Parse(reader.Value);
                                    break;
                                case XML_BackColor:
                                    BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                                case XML_ForeColor:
                                    ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                            }
                        }
                        break;
                    case XML_AnsDetailTag:
                        // Guards the ReadSubtree below so it only runs when the reader is on a
                        // start tag.
                        if (!reader.IsStartElement())
                            break;
                        using (XmlReader subtreeAns = reader.ReadSubtree())
                        {
                            while (subtreeAns.Read())
                            {
                                switch (subtreeAns.Name)
                                {
                                    case "ItemLocation":
                                        // Each item reads from the shared answers subtree reader
                                        // directly, while MatchPair entries get a nested subtree
                                        // of their own.
                                        ItemLocation toAdd = new ItemLocation(this.massStore);
                                        toAdd.PopulateFromXmlSerializer(subtreeAns);
                                        this.answers.Add(toAdd);
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                        break;
                    // After the subtree is disposed the reader sits on the correct element's end
                    // tag, and the outer Read moves past it.
                    case XML_CorrectTag:
                        using (XmlReader subtreeCorrect = reader.ReadSubtree())
                        {
                            while (subtreeCorrect.Read())
                            {
                                switch (subtreeCorrect.Name)
                                {
                                    case "MatchPair":
                                        MatchPair toAdd = new MatchPair();
                                        toAdd.PopulateFromXmlSerializer(subtreeCorrect.ReadSubtree());
                                        this.correctAnswers.Add(toAdd);
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                        break;
                    case XML_UserTag:
                        using (XmlReader subtree = reader.ReadSubtree())
                        {
                            while (subtree.Read())
                            {
                                switch (subtree.Name)
                                {
                                    case "MatchPair":
                                        MatchPair toAdd = new MatchPair();
                                        toAdd.PopulateFromXmlSerializer(subtree.ReadSubtree());
                                        this.userSelected.Add(toAdd);
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                        break;
                }
            } while (reader.Read());
        }

        /// <summary>
        /// Copies marking state, settings and style, and runs the three lists through
        /// StaticValues.DeepCopy rather than sharing the same list objects.
        /// </summary>
        public override object Clone()
        {
            Match newOne = new Match(this.massStore);
            newOne._mark = this._mark;
            newOne._markLater = this._markLater;
            newOne._marksPerItem = this._marksPerItem;
            newOne.MaxLinks = this.MaxLinks;
            newOne.answers = StaticValues.DeepCopy(this.answers);
            newOne.correctAnswers = StaticValues.DeepCopy(this.correctAnswers);
            newOne.userSelected = StaticValues.DeepCopy(this.userSelected);
            newOne.BackColor = this.BackColor;
            newOne.background = this.background;
            newOne.FontFamily = this.FontFamily;
            newOne.FontSize = this.FontSize;
            newOne.ForeColor = this.ForeColor;
            newOne.implementsBackgroundImage = this.implementsBackgroundImage;
            newOne.MinSize = this.MinSize;
            newOne.TimeAllowed = this.TimeAllowed;
            return newOne;
        }
        #endregion functions overridden
        #region MatchPair
        /// <summary>
        /// An unordered link between two item indices, serialized as an element with From and To
        /// attributes.
        /// </summary>
        public class MatchPair : ITaltetraSerializer
        {
            #region xml constants
            public const string XML_ClassTag = "MatchPair";
            public const string XML_FromTag = "MatchFrom";
            public const string XML_ToTag = "MatchTo";
            #endregion xml constants

            private int _From;
            private int _To;

            #region publicVars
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
            #endregion publicVars
            internal MatchPair()
            {
            }

            internal MatchPair(int from, int to)
            {
                this._From = from;
                this._To = to;
            }

            /// <summary>
            /// Matches in either order, so (2,5) equals both (2,5) and (5,2).
            /// </summary>
            public bool Equals(int left, int right)
            {
                if ((left == this._From && right == this._To)
                    || (right == this._From && left == this._To))
                    return true;
                return false;
            }

            /// <summary>
            /// Compares two pairs the same unordered way as Equals(int,int); any non-MatchPair
            /// gives false.
            /// </summary>
            public override bool Equals(object obj)
            {
                if (obj is MatchPair)
                {
                    MatchPair mp = (MatchPair)obj;
                    if ((mp._From == this._From && mp._To == this._To)
                        || (mp._From == this._To && mp._To == this._From))
                        return true;
                }
                return false;
            }

            public override int GetHashCode()
            {
                return base.GetHashCode();
            }

            /// <summary>
            /// Formats as From-To, for example 3-7.
            /// </summary>
            public override string ToString()
            {
                return this._From + "-" + this._To;
            }

            #region XMLSerializable
            public void XmlSerialize(XmlWriter writer)
            {
                writer.WriteStartElement(XML_ClassTag);
                writer.WriteAttributeString(XML_FromTag, "" + this._From);
                writer.WriteAttributeString(XML_ToTag, "" + this._To);
                writer.WriteEndElement();
            }

            /// <summary>
            /// Reads every node in the given reader and takes From and To from any attributes it
            /// meets; a missing attribute leaves that index at its current value, 0 for a new pair.
            /// </summary>
            public void PopulateFromXmlSerializer(XmlReader reader)
            {
                while (reader.Read())
                {
                    if (!reader.HasAttributes)
                        continue;
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name)
                        {
                            case XML_FromTag:
                                this._From = Convert.ToInt32(reader.Value);
                                break;
                            case XML_ToTag:
                                this._To = Convert.ToInt32(reader.Value);
                                break;
                        }
                    }
                }
                return;
            }
            #endregion XMLSerializable

            /// <summary>
            /// Gives a separate pair with the same From and To.
            /// </summary>
            internal object Clone()
            {
                MatchPair newMP = new MatchPair();
                newMP._From = _From;
                newMP._To = _To;
                return newMP;
            }
        }
        #endregion MatchPair
    }
}
