/*
 * Models an answer made of an optional attached file plus a free-text comment, which can only be
 * marked by hand, and moves it to and from XML. markExam reports unanswered when both parts are
 * empty and needs-marking otherwise, and the base mark() keeps that result. XmlSerialize opens an
 * Attach element, writes the layout attributes, then calls GenerateXmlStudent so that the mark,
 * the comment and the attachment land in the same element. Both readers walk the reader to its end
 * and pick out that element's attributes and any AttachItem child. Background images are switched
 * off for this type, so no BackImage attribute is written or read.
 */
using System;
using examdata.client;
using utils;
using System.Xml;

namespace examdata.client.examProperties.answers
{
    /// <summary>
    /// An answer made of an attached file and a comment, marked later.
    /// </summary>
    public class Attachment :  AnswerDetail
    {
        public const string XML_ClassTag = "Attach";
        public const string XML_CommentTag = "Comment";

        #region constructors
        public Attachment(stores.IExamMassStore p_massStore)
            : base(p_massStore)
        {
            // Set before SetDefaults so that ImplementsBackImage reports false for this answer
            // type.
            this.implementsBackgroundImage = false;
            SetDefaults();
        }
        #endregion


        #region attachment properties
        /// <summary>
        /// Null when the student attached nothing. When set, it is written by its own XmlSerialize
        /// inside the Attach element and rebuilt from an AttachItem element.
        /// </summary>
        public AttachmentItem attachment
        {
            get;// only pictures for now.
            set;
        }
        public string comment { get; set; }

        
        
        internal override ValidateResult Validate()
        {
            // Both the attachment and the comment may be missing, so an examiner has nothing to
            // fill in and validation passes unconditionally.
            return ValidateResult.Good;//this can all be null!
        }

        #endregion

        #region marking methods
        
        /// <summary>
        /// if its not null, mark later. otherwise -1
        /// </summary>
        /// <returns></returns>
        protected override int markExam()
        {
            // Any attachment or any non-empty comment counts as an attempt. For example, a null
            // attachment with comment "" gives unanswered, and the same with comment "see file"
            // gives needs-marking. mark() calls this again while the stored mark is still one of
            // these two sentinels.
            if (this.attachment == null && string.IsNullOrEmpty(this.comment))
                return StaticValues.MARK_UNANSWERED;//not attempted
            else
                return StaticValues.MARK_NEEDSMARKING;//atempted, but not automarked. needs marking later
        }

        public override int maxMarks()
        {
            return StaticValues.MARK_NEEDSMARKING; //nononono this is a hack
        }
        #endregion


        #region xml methods
        public override void GenerateXmlStudent(XmlWriter writer)
        {
            // Only a real, hand-given mark is written. The two sentinels are left out, so reading
            // back leaves _mark at its default and mark() recomputes it.
            if (_mark != StaticValues.MARK_UNANSWERED && _mark != StaticValues.MARK_NEEDSMARKING)
                writer.WriteAttributeString(XML_Mark, "" + _mark);

            // The comment attribute is written even when comment is null, as an empty string, so
            // after a round trip comment is "" rather than null.
            writer.WriteAttributeString(XML_CommentTag, (comment == null) ? "" : comment);

            // This writes child content, so every attribute must already be on the element. That
            // is why XmlSerialize calls GenerateXmlStudent only after writing its own attributes.
            if (attachment != null)
                attachment.XmlSerialize(writer);
        }

        public override void PopulateFromXmlStudent(XmlReader reader)
        {

            // Scans every node left in the reader, so the caller should pass a reader limited to
            // this answer. Nodes whose names match no case are skipped.
            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                        // Inside a do-while, continue jumps to reader.Read(), so an Attach element
                        // without attributes is passed over.
                        if (!reader.HasAttributes)
                            continue;
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_Mark:
                                    // setMark also clears MarkLater, so a stored mark overrides
                                    // the flag.
                                    this.setMark(Convert.ToInt32(reader.Value));
                                    break;
                                case XML_CommentTag:
                                    this.comment = reader.Value;
                                    break;
                            }
                        }
                        reader.MoveToElement();
                        break;
                    case "AttachItem":
                        // The subtree reader stops at the end of the AttachItem element. Disposing
                        // it leaves the outer reader on that end tag, so the outer loop resumes
                        // with the next sibling.
                        XmlReader readerItem = reader.ReadSubtree(); //makes a copy of the reader for the answers
                        try
                        {
                            // A fresh item replaces any earlier one, so only the last AttachItem
                            // read is kept.
                            this.attachment = new AttachmentItem();
                            this.attachment.PopulateFromXmlSerializer(readerItem); //populates and ReadSubTree to exhaustion
                        }
                        finally
                        {
                            if (readerItem != null)
                                ((IDisposable)readerItem).Dispose();
                        }
                        break;
                }
            } while (reader.Read());
        }





        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            // Written before GenerateXmlStudent adds Mark. When reading, MarkLater is therefore
            // set first, and a Mark attribute that follows clears it again through setMark. A bool
            // becomes "True" or "False", which Convert.ToBoolean reads back.
            writer.WriteAttributeString(XML_MarkLaterTag, "" + this._markLater);
            writer.WriteAttributeString(XML_MarksPerItemTag, "" + this._marksPerItem);
            writer.WriteAttributeString(XML_TimeAllowedTag, "" + this.TimeAllowed);
            // Width and height are joined by a comma, for example "300,200". The reader splits on
            // the comma and ignores a value with fewer than two parts.
            writer.WriteAttributeString(XML_MinSizeTag, this.MinSize.Width + "," + this.MinSize.Height);
            SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, ColourPic.XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, ColourPic.XML_ForeColor, writer);
            this.GenerateXmlStudent(writer);
            writer.WriteEndElement();
        }

        /// <summary>
        /// Reads what XmlSerialize writes, plus the student fields; BackImage is not handled here.
        /// </summary>
        public override void PopulateFromXmlSerializer(XmlReader reader)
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
                                case XML_MarkLaterTag:
                                    this.MarkLater = Convert.ToBoolean(reader.Value);
                                    break;
                                case XML_Mark:
                                    this.setMark(Convert.ToInt32(reader.Value));
                                    break;
                                case XML_TimeAllowedTag:
                                    this.TimeAllowed = Convert.ToInt32(reader.Value);
                                    break;
                                case XML_MarksPerItemTag:
                                    this.MarksPerItem = Convert.ToInt32(reader.Value);
                                    break;
                                case XML_MinSizeTag:
                                    string[] list = reader.Value.Split(new char[] { ',' });

                                    // A value such as "300" leaves MinSize unchanged, while a part
                                    // that is not a number makes Convert.ToInt32 throw.
                                    if (list.Length > 1)
                                    {
                                        this.MinSize = new System.Drawing.Size(Convert.ToInt32(list[0]), Convert.ToInt32(list[1]));
                                    }
                                    break;
                                case XML_CommentTag:
                                    this.comment = reader.Value;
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
                    case "AttachItem":
                        XmlReader readerItem = reader.ReadSubtree(); //makes a copy of the reader for the answers
                        try
                        {
                            this.attachment = new AttachmentItem();
                            this.attachment.PopulateFromXmlSerializer(readerItem); //populates and ReadSubTree to exhaustion
                            Log.LogMessage("exam.client.filestore", LogLevel.PROD, "attachment desirialized id=" + this.attachment.GetID());

                        }
                        finally
                        {
                            if (readerItem != null)
                                ((IDisposable)readerItem).Dispose();
                        }
                        break;
                }
            } while (reader.Read());
        }

        #endregion


        #region Clone

        /// <summary>
        /// returns a new attachment with all the properties...
        /// </summary>
        /// <returns></returns>
        public override object Clone()
        {
            // The object initializer runs after the constructor, so the copied values replace the
            // defaults that SetDefaults set. The attachment reference is shared with the original
            // rather than cloned.
            return new Attachment(this.massStore)
            {
                _mark = this._mark,
                _markLater = this._markLater,
                _marksPerItem = this._marksPerItem,
                attachment = this.attachment,
                BackColor = this.BackColor,
                background = this.background,
                comment = this.comment,
                FontFamily = this.FontFamily,
                FontSize = this.FontSize,
                ForeColor = this.ForeColor,
                implementsBackgroundImage = this.implementsBackgroundImage,
                massStore = this.massStore,
                MinSize = this.MinSize,
                TimeAllowed = this.TimeAllowed,
            };
        }
        #endregion
    }

}
