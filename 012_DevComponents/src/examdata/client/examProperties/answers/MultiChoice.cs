/*
 * Implements a multiple-choice answer: options that may carry an image, a set of correct positions
 * capped by MaxToSelect, and the positions the user picked. The attachment methods extend the base
 * checks with each option's ImageID and treat uint.MaxValue as no image. XmlSerialize writes one
 * MultiChoice element with settings, correct positions, background and student attributes, then an
 * Answers child holding each Item. PopulateFromXmlSerializer walks the reader and rebuilds that
 * state, while the student pair carries only the mark and the user's selections. Validate requires
 * two options and, unless the item is marked later, at least one correct position.
 */
using examdata.client.utils;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Xml;


namespace examdata.client.examProperties.answers
{
    [Serializable]
    public class MultiChoice : GeneralAnswer, ITaltetraSerializer
    {
        public const string XML_ClassTag = "MultiChoice";
        public const string XML_MaxSelectTag = "MaxSelections";
        #region Variables

        /// <summary>
        /// The XML methods and Clone read and write this field directly, bypassing the MaxToSelect
        /// setter.
        /// </summary>
        protected int _maxToSelect;
        /// <summary>
        ///0 = unlimited else = limit for that many to be selected
        /// </summary>
        public int MaxToSelect
        {
            get { return _maxToSelect; }
            // The value is stored as given; only addCorrectAnswer gives 0 its special meaning.
            set
            {
                int newVal = value;
                if (newVal == 0)
                {
                    _maxToSelect = 0;
                }
                else
                    _maxToSelect = value;
            }
        }

       #endregion
         
        public MultiChoice(stores.IExamMassStore p_massStore)
            : base(p_massStore)
        {
            this.SetDefaults();
        }
        /// <summary>
        /// Checks the base attachments first, then each option's ImageID, and returns true on the
        /// first match.
        /// </summary>
        public override bool containsAttachmentID(uint idx)
        {
            if (base.containsAttachmentID(idx)) return true;
            
            foreach (Item answer in answers)
            {
                if (answer.ImageID == idx)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// True as soon as the base reports an attachment or any option has an ImageID other than
        /// uint.MaxValue.
        /// </summary>
        public override bool hasAttachments()
        {
            if (base.hasAttachments()) return true;
            foreach (Item answer in answers)
            {
                if (answer.ImageID != uint.MaxValue)
                    return true;
            }
            return false;
        }
        /// <summary>
        /// Refreshes each option image in iFileStore from massStore's file store, keeping the same
        /// IDs.
        /// </summary>
        public override void saveAttachmentToStore(stores.IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
            foreach (Item answer in answers)
            {
                if (answer.ImageID != uint.MaxValue)
                {
                    iFileStore.updateFile(answer.ImageID, massStore.getFileStore().getFileByID(answer.ImageID));
                }
            }
        }
        /// <summary>
        /// Adds each distinct option image to iFileStore once and points every option at the new
        /// ID. copiedIDs maps old IDs to new ones, so options that shared one image before copying
        /// still share one afterwards.
        /// </summary>
        public override void AddAttachmentToStoreAsNew(stores.IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            Dictionary<uint,uint> copiedIDs = new Dictionary<uint,uint>();
            foreach (Item answer in answers)
            {
                if (answer.ImageID != uint.MaxValue)
                {
                    if(copiedIDs.ContainsKey(answer.ImageID))
                        answer.ImageID = copiedIDs[answer.ImageID];
                    else
                    {
                        utils.AttachmentItem atMulti = massStore.getFileStore().getFileByID(answer.ImageID);
                        utils.AttachmentItem newId = iFileStore.addFile(atMulti.Clone());
                        copiedIDs.Add(answer.ImageID , newId.GetID());
                        answer.ImageID = newId.GetID();
                    }
                }
            }
        }
        /// <summary>
        /// At least two options are needed; correct positions are required unless MarkLater is set.
        /// </summary>
        internal override ValidateResult Validate()
        {
            if (answers.Count < 2) return ValidateResult.MissingAnAnswer;
            if (!this.MarkLater)
            {
                if (correctAnswers.Count == 0) return ValidateResult.MissingCorrectAnswer;
            }
            return ValidateResult.Good;
        }
        /// <summary>
        /// Inserts through the base at position, then records position as correct if isCorrect is
        /// set. The true or false result of addCorrectAnswer is not passed back to the caller.
        /// </summary>
        public virtual void addAnswer(Item answer, int position , bool isCorrect)
        {
            base.addAnswer(answer, position);
            if (isCorrect)
                addCorrectAnswer(position);
        }
        /// <summary>
        /// add the answer to the correct answer list only if matches the selection limiting rules
        /// </summary>
        public bool addCorrectAnswer(int ansInd)
        {
            if (ansInd < 0 || ansInd > answers.Count)
            {
                throw new IndexOutOfRangeException(string.Format("position must be within range 0 to {0}", answers.Count));
            }
            // Example: with MaxToSelect 2 and correctAnswers [0,3], the check 2 >= 3 fails, so
            // adding 1 returns false. With MaxToSelect 0 the limit is skipped.
            bool add = false;
            if (this.MaxToSelect == 0)
                add = true;
            else if (this.MaxToSelect >= this.correctAnswers.Count + 1)//+1 because we're not already in it
                add = true;
            // A position already in the list is not added twice but still returns true. At the
            // limit, the check above returns false even for a position that is already present.
            if (add)
            {
                if (!correctAnswers.Contains(ansInd))
                    correctAnswers.Add(ansInd);
                return true;
            }
            return false;
        }
        /// <summary>
        /// Duplicates are ignored, and MaxToSelect puts no limit on the user's picks here.
        /// </summary>
        public void addUserAnswer(int ansInd)
        {
            if (ansInd < 0 || ansInd > answers.Count)
            {
                throw new IndexOutOfRangeException(string.Format("position must be within range 0 to {0}", answers.Count-1));
            }
            if (!userSelected.Contains(ansInd))
                userSelected.Add(ansInd);
        }

        /// <summary>
        /// Writes attributes only, so it must run inside an open element before any child element.
        /// Marks of -1 and -2 are left out; -2 is the mark-later result of markExam.
        /// </summary>
        public override void GenerateXmlStudent(XmlWriter writer)
        {
            if (_mark != -1 && _mark != -2)
                writer.WriteAttributeString(XML_Mark, "" + _mark);
            if (this.userSelected.Count > 0)
            {
                StringBuilder sb = new StringBuilder();
                foreach (int item in userSelected)
                {
                    if (sb.Length > 0)
                        sb.Append(',');
                    sb.Append(item);
                }
                writer.WriteAttributeString(XML_UserTag, sb.ToString());
            }
        }

        /// <summary>
        /// Reads the mark and user selections from every MultiChoice element up to the end of the
        /// reader. The selections are appended to whatever userSelected already holds.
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
                                switch (reader.Name)
                                {
                                    case XML_Mark:
                                        this.setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case XML_UserTag:
                                        if (reader.Value.Length > 0)
                                        {
                                            userSelected.AddRange(utils.SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        }
                                        break;
                                }
                            }
                            // Moves back from the attributes to the element so that reader.Read
                            // continues from there.
                            reader.MoveToElement();
                        }
                        break;
                }
            } while (reader.Read());
        }
        /// <summary>
        /// All attributes, including those from GenerateXmlStudent, are written before the Answers
        /// child, since XmlWriter needs attributes ahead of content.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(MultiChoice.XML_ClassTag);
            writer.WriteAttributeString(XML_MarkLaterTag, "" + this._markLater);
            writer.WriteAttributeString(XML_MarksPerItemTag, "" + this._marksPerItem);
            writer.WriteAttributeString(XML_TimeAllowedTag, "" +  TimeAllowed);
            writer.WriteAttributeString(XML_MinSizeTag, "" + MinSize.Width + "," + MinSize.Height);
            writer.WriteAttributeString(MultiChoice.XML_MaxSelectTag, "" + this._maxToSelect);

            utils.SerializeHelper.XMLSerializeColorAsAttrib(base.BackColor, XML_BackColor, writer);
            utils.SerializeHelper.XMLSerializeColorAsAttrib(base.ForeColor, XML_ForeColor, writer);

            // Example: correctAnswers [1,2] is written as "1,2" and read back with
            // getIntListFromDelimitedString.
            if (this.correctAnswers.Count > 0)
            {
                StringBuilder sb = new StringBuilder();
                foreach (int item in correctAnswers)
                {
                    if (sb.Length > 0)
                        sb.Append(',');
                    sb.Append(item);
                }
                writer.WriteAttributeString(XML_CorrectTag, sb.ToString());
            }
            if (background != uint.MaxValue)
            {
                writer.WriteAttributeString(XML_BackImgTag, "" + base.background);
            }
            GenerateXmlStudent(writer);

            if (answers.Count > 0)
            {
                writer.WriteStartElement(XML_AnswersTag);
                foreach (Item item in answers)
                {
                    item.XmlSerialize(writer);
                }
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }
        /// <summary>
        /// A do-while loop starting at the current node handles MultiChoice attributes and the
        /// Answers subtree. It appends to both correctAnswers and userSelected.
        /// </summary>
        public override void PopulateFromXmlSerializer(XmlReader reader)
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
                                    case XML_BackImgTag:
                                        base.background = uint.Parse(reader.Value);
                                        break;
                                    case XML_MinSizeTag:
                                        // Expects "width,height"; fewer than two parts leaves
                                        // MinSize unchanged.
                                        string[] minSize = reader.Value.Split(',');
                                        if (minSize.Length > 1)
                                            base.MinSize = new Size(Convert.ToInt32(minSize[0]) , Convert.ToInt32(minSize[1]));
                                        break;
                                    case XML_CorrectTag:
                                        if (reader.Value.Length > 0)
                                        {
                                            correctAnswers.AddRange(utils.SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        }
                                        break;
                                    case XML_UserTag:
                                        if (reader.Value.Length > 0)
                                        {
                                            userSelected.AddRange(utils.SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        }
                                        break;
                                    case XML_MaxSelectTag:
                                        this._maxToSelect = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_BackColor:
                                        base.BackColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    case XML_ForeColor:
                                        base.ForeColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                    case XML_AnswersTag:
                        // Each Item child in the Answers subtree fills itself from the sub-reader
                        // and is appended. The answer positions therefore follow document order
                        // and match the stored correct and user positions.
                        XmlReader rRightSubTree = reader.ReadSubtree();
                        while (rRightSubTree.Read())
                        {
                            switch (rRightSubTree.Name)
                            {
                                case Item.XML_ClassTag:
                                    Item item = new Item(massStore);
                                    item.PopulateFromXmlSerializer(rRightSubTree);
                                    this.answers.Add(item);
                                    break;
                            }
                        }
                        break;
                }

            } while (reader.Read());
        }
        /// <summary>
        /// Deep copy of Multichoice
        /// </summary>
        public override object Clone()
        {
            // Creates a new instance on the same massStore and copies fields one at a time, with
            // the three lists passed through StaticValues.DeepCopy. Any field added later must
            // also be copied here to survive cloning.
            MultiChoice cloneMulti = new MultiChoice(massStore);
            cloneMulti._mark = this._mark;
            cloneMulti._markLater = this._markLater;
            cloneMulti._marksPerItem = this._marksPerItem;
            cloneMulti._maxToSelect = this._maxToSelect;
            cloneMulti.answers = StaticValues.DeepCopy<Item>(this.answers);
            cloneMulti.correctAnswers = StaticValues.DeepCopy<int>(this.correctAnswers);
            cloneMulti.userSelected = StaticValues.DeepCopy<int>(this.userSelected);
            cloneMulti.BackColor = this.BackColor;
            cloneMulti.background = this.background;
            cloneMulti.FontFamily = this.FontFamily;
            cloneMulti.FontSize = this.FontSize;
            cloneMulti.ForeColor = this.ForeColor;
            cloneMulti.implementsBackgroundImage = this.implementsBackgroundImage;
            cloneMulti.MinSize = this.MinSize;
            cloneMulti.TimeAllowed = this.TimeAllowed;
            return cloneMulti;
        }
    }
}
