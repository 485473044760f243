/*
 * Models a hot-spot question whose choices are ItemArea polygons. The student's answer is kept as
 * the indices of the selected areas and, in MULTI draw mode, as the list of points the student
 * clicked. It builds on MultiChoice, reusing its correct and selected index lists, attachment
 * copying and marking. It overrides the XML methods so the draw mode, the clicked points and
 * ItemArea children are stored as well. XmlSerialize writes the authoring attributes, then calls
 * GenerateXmlStudent so the student attributes land on the same HotSpot element, and only then
 * opens the Answers child. PopulateFromXmlSerializer reads that same shape back.
 */
using System;
using System.Xml;
using System.Text;
using System.Collections.Generic;
using System.Drawing;
using utils;
using stores;

namespace examdata.client.examProperties.answers
{
    /// <summary>
    /// Answers in this type are expected to be ItemArea instances. Validate, XmlSerialize and
    /// getAnswer all cast each entry to ItemArea, so a plain Item added through the inherited
    /// overload makes those casts throw InvalidCastException.
    /// </summary>
    public class HotSpot : MultiChoice
    {
        /// <summary>
        /// Element name. PopulateFromXmlSerializer and PopulateFromXmlStudent only read attributes
        /// while the reader sits on an element with exactly this name.
        /// </summary>
        public const string XML_ClassTag = "HotSpot";
        /// <summary>
        /// Attribute holding hotSpotMode as the enum member's name, written with ToString and read
        /// back with Enum.Parse.
        /// </summary>
        public const string XML_HotSpotMode = "HSDrawMode";
        /// <summary>
        /// Attribute holding the clicked points. GenerateXmlStudent writes it only in MULTI mode,
        /// but both readers accept it whatever the mode is.
        /// </summary>
        public const string XML_UserPoint = "UserPoint";
        /// <summary>
        /// Points the student clicked, kept in insertion order. Duplicates are allowed because
        /// addSelectedPoint does not check for them.
        /// </summary>
        private List<Point> _selectedPoint = new List<Point>();

        /// <summary>
        /// Only MULTI changes behaviour in this class: it makes GenerateXmlStudent emit the clicked
        /// points. Any value is serialized by its member name.
        /// </summary>
        public HotspotDrawMode hotSpotMode { get; set; }

        public HotSpot(IExamMassStore p_massStore)
            : base(p_massStore)
        {
            // MultiChoice's constructor has already run SetDefaults once; this runs it again after
            // the base constructor has finished.
            SetDefaults();
        }
        public void addSelectedPoint(Point nPoint)
        {
            _selectedPoint.Add(nPoint);
        }
        public int getSelectedPointCount()
        {
            return _selectedPoint.Count;
        }
        /// <summary>
        /// Valid indexes run from 0 to Count-1. With an empty list every index throws, for example
        /// index 0 when no point has been added.
        /// </summary>
        public Point getSelectedPoint(int index)
        {
            if (index < 0 || index > _selectedPoint.Count - 1)
                throw new IndexOutOfRangeException("getSelectedPoint should be between 0 and " + _selectedPoint.Count);
            return _selectedPoint[index];
        }
        public bool hasSelectedPoints()
        {
            return (_selectedPoint.Count>0);
        }
        /// <summary>
        /// List.Remove drops only the first point equal to rPoint, and Point equality compares X
        /// and Y. If no point matches, nothing changes and no error is raised.
        /// </summary>
        public void removeSelectedPoint(Point rPoint)
        {
            _selectedPoint.Remove(rPoint);
        }
        /// <summary>
        /// After the base call, this copies each answer's image from this question's own mass store
        /// into iFileStore under the same ID. Answers whose ImageID is uint.MaxValue carry no image
        /// and are skipped.
        /// </summary>
        public override void saveAttachmentToStore(IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
            foreach (Item iItem in this.answers)
            {
                if (iItem.ImageID != uint.MaxValue)
                {
                    iFileStore.updateFile(iItem.ImageID, this.massStore.getFileStore().getFileByID(iItem.ImageID));
                }
            }
        }

        /// <summary>
        /// Copies each answer image into iFileStore as a new file and rewrites the answer's ImageID
        /// to the ID that store returns. alreadySaved maps old ID to new ID so that answers sharing
        /// one image produce a single copy. Example: two answers with ImageID 7, where addFile
        /// returns ID 42 for the first; the second is found in the map and is also set to 42.
        /// </summary>
        public override void AddAttachmentToStoreAsNew(IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            Dictionary<uint, uint> alreadySaved = new Dictionary<uint, uint>();
            foreach (Item iItem in this.answers)
            {
                if (iItem.ImageID != uint.MaxValue)
                {
                    if (alreadySaved.ContainsKey(iItem.ImageID))
                    {
                        iItem.ImageID = alreadySaved[iItem.ImageID];
                    }
                    else
                    {
                        // The answer's image is looked up in this question's own mass store, not
                        // in iFileStore.
                        AttachmentItem newAI = this.massStore.getFileStore().getFileByID(iItem.ImageID);
                        AttachmentItem savedItem = iFileStore.addFile(newAI.Clone());
                        alreadySaved.Add(iItem.ImageID, savedItem.GetID());
                        iItem.ImageID = savedItem.GetID();
                    }
                }
            }
        }

        protected override int markExam()
        {
            // Deferred marking returns the MARK_NEEDSMARKING sentinel without comparing anything.
            // Otherwise AnswerUtils.mark computes the mark from the selected indices, the correct
            // indices and MarksPerItem.
            if (this.MarkLater ) return StaticValues.MARK_NEEDSMARKING;
            return AnswerUtils.mark(this.userSelected, this.correctAnswers, this.MarksPerItem);
        }
        
        /// <summary>
        /// Unlike MultiChoice, which needs two choices, one area is enough here. Checks run in
        /// order, so the first failing rule decides the result.
        /// </summary>
        internal override ValidateResult Validate()
        {
            if (this.answers.Count < 1) return ValidateResult.MissingAnAnswer;
            foreach(ItemArea iItem in this.answers)
            {
                // A null area or one with fewer than three points counts as a missing answer. The
                // selectArea setter already rejects one or two points, but it lets null and empty
                // arrays through.
                if (iItem.selectArea==null || iItem.selectArea.Length<3) return ValidateResult.MissingAnAnswer;
            }
            // Correct answers are required only when the question is marked automatically.
            if (!this.MarkLater && correctAnswers.Count == 0) return ValidateResult.MissingCorrectAnswer;
            return ValidateResult.Good;
        }
        /// <summary>
        /// Overload taking ItemArea, chosen by the compiler when the argument is typed as ItemArea.
        /// The inherited version may refuse the correct flag once MaxToSelect is reached, and it
        /// gives no sign of that here.
        /// </summary>
        public void addAnswer(ItemArea answer, int index, bool isCorrect)
        {
            base.addAnswer(answer, index, isCorrect);
        }
        /// <summary>
        /// Hides the base getAnswer. The cast throws if the entry at pos is not an ItemArea.
        /// </summary>
        public new ItemArea getAnswer(int pos)
        {
            return (ItemArea)base.getAnswer(pos);
        }

        /// <summary>
        /// Writes attributes only, so the caller must have an element start open with no child
        /// content written yet. The mark is left out while it holds either sentinel, unanswered or
        /// needs-marking. Selected indices are joined with commas, for example [2, 0] becomes
        /// "2,0".
        /// </summary>
        public override void GenerateXmlStudent(XmlWriter writer)
        {
            if (this._mark != StaticValues.MARK_UNANSWERED && this._mark != StaticValues.MARK_NEEDSMARKING)
            { writer.WriteAttributeString(GeneralAnswer.XML_Mark, this._mark.ToString()); }
            if (this.userSelected.Count > 0)
            {
                StringBuilder sb = new StringBuilder();
                foreach (int answerSub in this.userSelected)
                {
                    if (sb.Length > 0) sb.Append(',');
                    sb.Append(answerSub);
                }
                writer.WriteAttributeString(GeneralAnswer.XML_UserTag, sb.ToString());
            }
            // Points are written only in MULTI mode and only when there is at least one, so a
            // student answer in any other mode loses its clicked points on save.
            if (this.hotSpotMode == HotspotDrawMode.MULTI && this._selectedPoint != null && this._selectedPoint.Count>0) 
            {
                writer.WriteAttributeString(XML_UserPoint, SerializeHelper.getDelimitedStringFromPointList(this._selectedPoint));
            }
        }

        /// <summary>
        /// Walks every remaining node until Read returns false. It takes the mark, selected indices
        /// and points from each HotSpot element and ignores any other attribute or element.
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

                                    case GeneralAnswer.XML_Mark:
                                        this.setMark(Convert.ToInt32(reader.Value));
                                        break;

                                    case GeneralAnswer.XML_UserTag:
                                            // Both lists are cleared before parsing, so reading a
                                            // student record replaces earlier picks instead of
                                            // appending to them. An empty attribute leaves the
                                            // list empty.
                                            this.userSelected.Clear();
                                            if (reader.Value != null && reader.Value.Length > 0)
                                                this.userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    case XML_UserPoint:
                                            this._selectedPoint.Clear();
                                            if (reader.Value != null && reader.Value.Length>0) 
                                                this._selectedPoint.AddRange(SerializeHelper.getPointListFromDelimitedString(reader.Value));
                                        break;
                                }
                            }
                            // Returns the reader from the last attribute to the element, so the
                            // following Read moves on to the next node rather than continuing from
                            // inside the attributes.
                            reader.MoveToElement();
                        }
                        break;
                }
            } while (reader.Read());
        }

        /// <summary>
        /// Attribute writes must all come before the Answers child element, because XmlWriter
        /// cannot add attributes to an element once its content has begun.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);

            writer.WriteAttributeString(XML_HotSpotMode, this.hotSpotMode.ToString());
            writer.WriteAttributeString(GeneralAnswer.XML_MarkLaterTag, _markLater.ToString());
            writer.WriteAttributeString(GeneralAnswer.XML_MarksPerItemTag, _marksPerItem.ToString());
            writer.WriteAttributeString(GeneralAnswer.XML_TimeAllowedTag, TimeAllowed.ToString());
            // Size is written as "width,height", for example 200 by 150 becomes "200,150", which
            // matches the split in the reader.
            writer.WriteAttributeString(GeneralAnswer.XML_MinSizeTag, this.MinSize.Width + "," + this.MinSize.Height);
            writer.WriteAttributeString(MultiChoice.XML_MaxSelectTag, _maxToSelect.ToString());

            // save colors
            SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, GeneralAnswer.XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, GeneralAnswer.XML_ForeColor, writer);

            // The background image ID is written only when it is not the uint.MaxValue value that
            // means no image.
            if (this.background != uint.MaxValue)
                writer.WriteAttributeString(GeneralAnswer.XML_BackImgTag, this.background.ToString());

            if (correctAnswers.Count > 0)
            {
                StringBuilder sb = new StringBuilder();
                foreach (int answerSub in correctAnswers)
                {
                    if (sb.Length > 0) sb.Append(',');
                    sb.Append(answerSub);
                }
                writer.WriteAttributeString(GeneralAnswer.XML_CorrectTag, sb.ToString());
            }
            // Student attributes (mark, picks, points) go onto this same HotSpot element. They are
            // placed before WriteStartElement for Answers for the reason given above.
            GenerateXmlStudent(writer);
            if (this.answers.Count > 0)
            {
                writer.WriteStartElement(GeneralAnswer.XML_AnswersTag);
                foreach (ItemArea iItem in this.answers)
                    iItem.XmlSerialize(writer);

                writer.WriteEndElement();
            }
            writer.WriteEndElement();

        }
        /// <summary>
        /// Reads the element written by XmlSerialize. Invalid numbers, booleans or draw-mode names
        /// make Convert, Parse or Enum.Parse throw, and attributes it does not recognise are
        /// skipped.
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
                                    case XML_HotSpotMode:
                                        this.hotSpotMode = (HotspotDrawMode)Enum.Parse(typeof(HotspotDrawMode), reader.Value);
                                        break;
                                    case GeneralAnswer.XML_MarkLaterTag:
                                        this._markLater = Convert.ToBoolean(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_Mark:
                                        this.setMark(Convert.ToInt32(reader.Value));
                                        break;

                                    case GeneralAnswer.XML_TimeAllowedTag:
                                        this.TimeAllowed = Convert.ToInt32(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_MarksPerItemTag:
                                        this._marksPerItem = Convert.ToInt32(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_BackImgTag:
                                        this.background = UInt32.Parse(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_MinSizeTag:
                                        // "200,150" splits into two parts and gives Size(200,150).
                                        // A value with fewer than two parts leaves MinSize
                                        // unchanged, and any parts beyond the second are ignored.
                                        String[] wh = reader.Value.Split(new char[] { ',' });
                                        if (wh.Length > 1)
                                        {
                                            this.MinSize = new Size(Convert.ToInt32(wh[0]), Convert.ToInt32(wh[1]));
                                        }
                                        break;
                                    case GeneralAnswer.XML_CorrectTag:
                                        // Correct indices are appended without clearing first, so
                                        // loading into a question that already holds correct
                                        // answers keeps the old entries as well.
                                        if (reader.Value.Length > 0) this.correctAnswers.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    case GeneralAnswer.XML_UserTag:
                                            this.userSelected.Clear();
                                            if (reader.Value != null && reader.Value.Length > 0)
                                                this.userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    case XML_UserPoint:
                                            this._selectedPoint.Clear();
                                            if (reader.Value != null && reader.Value.Length > 0)
                                                this._selectedPoint.AddRange(SerializeHelper.getPointListFromDelimitedString(reader.Value));
                                        break;
                                    case XML_MaxSelectTag:
                                        this._maxToSelect = Convert.ToInt32(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_BackColor:
                                        this.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_ForeColor:
                                        this.ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;

                    // ReadSubtree confines the inner loop to the Answers element. Disposing it
                    // leaves the outer reader on Answers' end tag, so the outer Read continues
                    // after the whole block.
                    case GeneralAnswer.XML_AnswersTag:
                        {
                            using (XmlReader xr = reader.ReadSubtree())
                            {
                                while (xr.Read())
                                {
                                    switch (xr.Name)
                                    {
                                        // Only ItemArea elements become answers; child elements
                                        // with any other name are skipped.
                                        case ItemArea.XML_ClassTag:
                                            {
                                                ItemArea answer = new ItemArea(this.massStore);
                                                answer.PopulateFromXmlSerializer(xr);
                                                this.answers.Add(answer);
                                                break;
                                            }
                                    }
                                }
                            }
                        }
                        break;
                }
            } while (reader.Read());

        }
        /// <summary>
        /// Copies the settings and the lists through StaticValues.DeepCopy. The clone uses the same
        /// mass store as this instance.
        /// </summary>
        public override object Clone()
        {
            HotSpot newChoice = new HotSpot(this.massStore);
            newChoice._mark = this._mark;
            newChoice._markLater = this._markLater;
            newChoice._marksPerItem = this._marksPerItem;
            newChoice._maxToSelect = this._maxToSelect;
            newChoice.answers = StaticValues.DeepCopy(this.answers);
            newChoice.correctAnswers = StaticValues.DeepCopy(this.correctAnswers);
            newChoice.userSelected = StaticValues.DeepCopy(this.userSelected);
            newChoice.hotSpotMode = this.hotSpotMode;
            newChoice.BackColor = this.BackColor;
            newChoice.background = this.background;
            newChoice.FontFamily = this.FontFamily;
            newChoice.FontSize = this.FontSize;
            newChoice.ForeColor = this.ForeColor;
            newChoice.implementsBackgroundImage = this.implementsBackgroundImage;
            newChoice.MinSize = this.MinSize;
            newChoice.TimeAllowed = this.TimeAllowed;
            return newChoice; 
        }

    }
}
