/*
 * Extends the multiple-choice answer so that each option is an area (ItemArea), and records the
 * points the user clicked. Correct and user choices remain positions into the inherited answers
 * list. XmlSerialize writes one HotSpot element: its settings, correct positions and student data
 * go out as attributes, then one child per area. PopulateFromXmlSerializer reads that same shape
 * back. The student pair of methods writes and reads only the mark, the selected positions and the
 * points. The attachment methods copy or refresh the image file referenced by each area.
 */
using examdata.client.utils;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Xml;

namespace examdata.client.examProperties.answers
{
    public class HotSpot : MultiChoice
    {
        public const string XML_ClassTag = "HotSpot";
        public const string XML_HotSpotMode = "HSDrawMode";
        public const string XML_UserPoint = "UserPoint";
        /// <summary>
        /// Points the user selected; they are written to XML only when hotSpotMode is point.
        /// </summary>
        List<Point> _selectedPoint = new List<Point>();
        public HotSpot(stores.IExamMassStore p_massStore)
            :base(p_massStore)
        {
            this.SetDefaults();
        }
        /// <summary>
        /// Decides whether GenerateXmlStudent emits the point list.
        /// </summary>
        public HotspotDrawMode hotSpotMode { get; set; }
        public void addSelectedPoint(Point nPoint)
        {
            _selectedPoint.Add(nPoint);
        }
        public int getSelectedPointCount() 
        { 
            return _selectedPoint.Count; 
        }
        /// <summary>
        /// Valid indices run from 0 to count minus 1, so any index throws when no points are held.
        /// </summary>
        public Point getSelectedPoint(int index)
        {
            if (index < 0 || index > _selectedPoint.Count - 1)
                throw new IndexOutOfRangeException("getSelectedPoint should be between 0 and " + _selectedPoint.Count);
            return _selectedPoint[index];
        }
        public bool hasSelectedPoints()
        {
            return _selectedPoint.Count > 0;
        }
        /// <summary>
        /// Removes the first Point equal by value; does nothing if none matches.
        /// </summary>
        public void removeSelectedPoint(Point rPoint)
        {
            _selectedPoint.Remove(rPoint);
        }

        /// <summary>
        /// After the base class saves its own attachments, each area image is read again from
        /// massStore's file store and written to iFileStore under the same ID. An ImageID of
        /// uint.MaxValue means the area has no image and is skipped.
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
        /// Copies each distinct image into iFileStore once and rewrites ImageID to the new ID.
        /// Example: two areas both have ImageID 5. The first clones file 5 and records the new ID
        /// it gets, say 12, in copiedIDs. The second reuses 12 without making a second copy.
        /// </summary>
        public override void AddAttachmentToStoreAsNew(stores.IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            Dictionary<uint, uint> copiedIDs = new Dictionary<uint, uint>();
            foreach (Item answer in answers)
            {
                if (answer.ImageID != uint.MaxValue)
                {
                    if (copiedIDs.ContainsKey(answer.ImageID))
                        answer.ImageID = copiedIDs[answer.ImageID];
                    else
                    {
                        utils.AttachmentItem atMulti = massStore.getFileStore().getFileByID(answer.ImageID);
                        utils.AttachmentItem newId = iFileStore.addFile(atMulti.Clone());
                        copiedIDs.Add(answer.ImageID, newId.GetID());
                        answer.ImageID = newId.GetID();
                    }
                }
            }
        }
        /// <summary>
        /// Same formula as the inherited markExam: -2 for a mark-later item, otherwise
        /// AnswerUtils.mark over the selected and correct positions.
        /// </summary>
        protected override int markExam()
        {
            if (MarkLater)
                return -2;
            return AnswerUtils.mark<int>(this.userSelected, this.correctAnswers, this.MarksPerItem);
        }
        /// <summary>
        /// Unlike MultiChoice, one answer is enough. Each answer must be an ItemArea, since the
        /// foreach cast throws InvalidCastException for any other type. Each area needs at least
        /// three points in selectArea.
        /// </summary>
        internal override ValidateResult Validate()
        {
            if (answers.Count < 1) return ValidateResult.MissingAnAnswer;
            foreach (ItemArea item in answers)
            {
                //check to make sure each area is at least three points
                if (item.selectArea == null || item.selectArea.Length < 3)
                    return ValidateResult.MissingAnAnswer;
            }
            // Correct positions are required only when the item is not marked later.
            if (!this.MarkLater && this.correctAnswers.Count == 0) return ValidateResult.MissingCorrectAnswer;            
            return ValidateResult.Good;
        }
        /// <summary>
        /// Typed overload that takes an ItemArea. It forwards to MultiChoice, which inserts the
        /// area and, if isCorrect, marks its position correct subject to MaxToSelect.
        /// </summary>
        public void addAnswer(ItemArea answer, int index , bool isCorrect)
        {
            base.addAnswer(answer, index, isCorrect);
        }
        /// <summary>
        /// Hides the base getAnswer with a cast, so an entry at pos that is not an ItemArea throws
        /// InvalidCastException.
        /// </summary>
        public new ItemArea getAnswer(int pos)
        {
            return (ItemArea)base.getAnswer(pos);
        }
        /// <summary>
        /// Writes attributes only, so the caller must already have an element start open with no
        /// child content written yet. Marks of -1 and -2 are left out; -2 is what markExam returns
        /// for a mark-later item. Example: userSelected [2,0] is written as "2,0".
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
            // Points go out only in point draw mode, even if _selectedPoint holds entries in
            // another mode.
            if (this.hotSpotMode == HotspotDrawMode.point)
            {
                if (_selectedPoint != null && _selectedPoint.Count > 0)
                    writer.WriteAttributeString(HotSpot.XML_UserPoint, SerializeHelper.getDelimitedStringFromPointList(_selectedPoint));
            }
        }

        /// <summary>
        /// Walks every node up to the end of the reader and applies the attributes of any HotSpot
        /// element it meets. Both selection lists are cleared first, so each attribute replaces
        /// their contents instead of adding to them.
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
                                        userSelected.Clear();
                                        if (reader.Value != null && reader.Value.Length > 0)
                                            userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    case HotSpot.XML_UserPoint:
                                        _selectedPoint.Clear();
                                        if (reader.Value != null && reader.Value.Length > 0)
                                            _selectedPoint.AddRange(SerializeHelper.getPointListFromDelimitedString((reader.Value)));
                                        break;
                                }
                            }
                            // Moves the reader back from its last attribute to the element, so the
                            // next Read advances from the element.
                            reader.MoveToElement();
                        }
                        break;
                }
            } while (reader.Read());
        }
        /// <summary>
        /// Every attribute, including those GenerateXmlStudent adds, is written before the Answers
        /// child element starts, as XmlWriter requires. background is omitted when it is
        /// uint.MaxValue.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(HotSpot.XML_ClassTag);
            writer.WriteAttributeString(XML_HotSpotMode, this.hotSpotMode.ToString());
            writer.WriteAttributeString(XML_MarkLaterTag, "" + this._markLater);
            writer.WriteAttributeString(XML_MarksPerItemTag, "" + this._marksPerItem);
            writer.WriteAttributeString(XML_TimeAllowedTag, "" +  TimeAllowed);
            // MinSize is written as "width,height", for example "120,40", which matches the split
            // on ',' when reading.
            writer.WriteAttributeString(XML_MinSizeTag, "" + MinSize.Width + "," + MinSize.Height);
            writer.WriteAttributeString(XML_MaxSelectTag, "" + this._maxToSelect);

            SerializeHelper.XMLSerializeColorAsAttrib(base.BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(base.ForeColor, XML_ForeColor, writer);

            if (base.background != uint.MaxValue)
            {
                writer.WriteAttributeString(XML_BackImgTag, "" + base.background);
            }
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
            GenerateXmlStudent(writer);

            if (answers.Count > 0)
            {
                writer.WriteStartElement(XML_AnswersTag);
                foreach (ItemArea item in answers)
                {
                    item.XmlSerialize(writer);
                }
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }
        /// <summary>
        /// Same walk as PopulateFromXmlStudent, extended with the settings and the Answers subtree.
        /// correctAnswers is appended to without being cleared, while userSelected and
        /// _selectedPoint are cleared before they are filled.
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
                                        // Enum.Parse throws if the stored text is not the name of
                                        // a HotspotDrawMode member.
                                        this.hotSpotMode = (HotspotDrawMode)Enum.Parse(typeof(HotspotDrawMode), reader.Value);
                                        break;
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
                                        // A value without a comma leaves MinSize unchanged;
                                        // non-numeric parts throw from Convert.ToInt32.
                                        string[] minSize = reader.Value.Split(',');
                                        if (minSize.Length > 1)
                                            base.MinSize = new System.Drawing.Size(Convert.ToInt32(minSize[0]), Convert.ToInt32(minSize[1]));
                                        break;
                                    case XML_CorrectTag:
                                        if (reader.Value.Length > 0)
                                        {
                                            correctAnswers.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        }
                                        break;
                                    case XML_UserTag:
                                        userSelected.Clear();
                                        if (reader.Value != null && reader.Value.Length > 0)
                                        {
                                            userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        }
                                        break;
                                    case HotSpot.XML_UserPoint:
                                        _selectedPoint.Clear();
                                        if (reader.Value != null && reader.Value.Length > 0)
                                        {
                                            _selectedPoint.AddRange(SerializeHelper.getPointListFromDelimitedString((reader.Value)));
                                        }
                                        break;
                                    case  XML_MaxSelectTag:
                                        this._maxToSelect = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_BackColor:
                                        base.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    case XML_ForeColor:
                                        base.ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                    case XML_AnswersTag:
                        // ReadSubtree restricts reading to the Answers element. Each ItemArea
                        // child reads itself from that sub-reader and is appended in document
                        // order, so the stored positions line up with the order in which the areas
                        // were written.
                        XmlReader rRightSubTree = reader.ReadSubtree();
                        while (rRightSubTree.Read())
                        {
                            switch (rRightSubTree.Name)
                            {
                                case ItemArea.XML_ClassTag:
                                    ItemArea item = new ItemArea(massStore);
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
        /// Builds a new HotSpot on the same massStore and copies fields one at a time. The three
        /// lists go through StaticValues.DeepCopy instead of being assigned directly. Any field
        /// added later must also be copied here to survive cloning.
        /// </summary>
        public override object Clone()
        {
            HotSpot cloneHS = new HotSpot(massStore);
            cloneHS._mark = this._mark;
            cloneHS._markLater = this._markLater;
            cloneHS._marksPerItem = this._marksPerItem;
            cloneHS._maxToSelect = this._maxToSelect;
            cloneHS.answers = StaticValues.DeepCopy<Item>(this.answers);
            cloneHS.correctAnswers = StaticValues.DeepCopy<int>(this.correctAnswers);
            cloneHS.userSelected = StaticValues.DeepCopy<int>(this.userSelected);
            cloneHS.hotSpotMode = this.hotSpotMode;
            cloneHS.BackColor = this.BackColor;
            cloneHS.background = this.background;
            cloneHS.FontFamily = this.FontFamily;
            cloneHS.FontSize = this.FontSize;
            cloneHS.ForeColor = this.ForeColor;
            cloneHS.implementsBackgroundImage = this.implementsBackgroundImage;
            cloneHS.MinSize = this.MinSize;
            cloneHS.TimeAllowed = this.TimeAllowed;
            return cloneHS;
        }
    }
}
