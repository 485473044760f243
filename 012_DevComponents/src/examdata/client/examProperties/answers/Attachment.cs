/*
 * Answer type for a submitted file with an optional comment, which is marked by hand instead of
 * being computed. XmlSerialize writes one Attach element with setting attributes and then calls
 * GenerateXmlStudent for the mark and comment attributes and the AttachItem child.
 * PopulateFromXmlSerializer and PopulateFromXmlStudent read that layout back by walking every node
 * to the end of the reader. markExam only reports whether anything was submitted, so a real mark
 * exists only after setMark or after reading a Mark attribute.
 */
using System;
using System.Drawing;
using System.Xml;
using stores;
using utils;

namespace examdata.client.examProperties.answers
{
    public class Attachment : AnswerDetail
    {
        public const string XML_ClassTag = "Attach";
        public const string XML_CommentTag = "Comment";

        public Attachment(IExamMassStore p_massStore)
            : base(p_massStore)
        {
            // This flag is only reported through ImplementsBackImage. The inherited background ID
            // and its helpers are unchanged by it.
            this.implementsBackgroundImage = false;

            SetDefaults();
        }

        internal override ValidateResult Validate()
        {
            return ValidateResult.Good;
        }

        #region properties
        public AttachmentItem attachment { get; set; }
        public string comment { get; set; }
        #endregion

        #region Overrides
        protected override int markExam()
        {
            // Returns -1 when nothing was submitted and -2 otherwise. AnswerDetail.mark() treats
            // both as not computed, so it keeps calling this until setMark stores a real mark.
            if (this.attachment == null && string.IsNullOrEmpty(this.comment)) return -1;
            return -2;
        }
        public override int maxMarks()
        {
            return -2; //doesnt seem good as maxmarking done manually!
        }
        public override void GenerateXmlStudent(XmlWriter writer)
        {
            // The Mark attribute is written only for a real mark, and a null comment is written as
            // empty. All attributes must come before the AttachItem element, because XmlWriter
            // cannot add attributes once a child element has started.
            if (_mark != -1 && _mark != -2)
                writer.WriteAttributeString(XML_Mark, _mark + "");
            writer.WriteAttributeString(XML_CommentTag, this.comment ?? "");
            if (this.attachment != null) attachment.XmlSerialize(writer);
        }
        public override void PopulateFromXmlStudent(XmlReader reader)
        {

            // The current node is handled first, then Read moves on until the reader is exhausted.
            // Given a whole document, this loop also passes over every node after this element.
            do
            {
                string name = reader.Name;
                switch (name)
                {
                    //attach class
                    case Attachment.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_Mark:
                                        // Convert.ToInt32 throws on non-numeric text, and nothing
                                        // here catches it, so the exception reaches the caller.
                                        setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case XML_CommentTag:
                                        this.comment = reader.Value;
                                        break;
                                }
                            }
                            // Move the reader back to the element node.
                            reader.MoveToElement();
                        }
                        break;
                    //attach item
                    case "AttachItem":
                        // Disposing the subtree reader leaves the outer reader on the end of
                        // AttachItem, so the loop's next Read continues after it.
                        using (XmlReader subTree = reader.ReadSubtree())
                        {
                            this.attachment = new AttachmentItem();
                            this.attachment.PopulateFromXmlSerializer(subTree);
                        }
                        break;
                }
            } while (reader.Read());
        }

        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);

            // MarkLater is written before Mark, which GenerateXmlStudent adds later. On reading,
            // attributes come back in that order and setMark clears MarkLater, so a stored mark
            // wins: MarkLater="True" with Mark="7" loads as MarkLater false and mark() returns 7.
            writer.WriteAttributeString(XML_MarkLaterTag, _markLater.ToString());

            writer.WriteAttributeString(XML_MarksPerItemTag, _marksPerItem.ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, this.TimeAllowed + "");

            // Stored as "width,height", which the MinSize case below splits back apart.
            writer.WriteAttributeString(XML_MinSizeTag, this.MinSize.Width + "," + this.MinSize.Height);
            utils.SerializeHelper.XMLSerializeColorAsAttrib(BackColor, XML_BackColor, writer);
            utils.SerializeHelper.XMLSerializeColorAsAttrib(ForeColor, XML_ForeColor, writer);
           
            GenerateXmlStudent(writer);

            writer.WriteEndElement(); //closes class element
        }

        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            do
            {
                string name = reader.Name;
                switch (name)
                {
                    //attach class
                    case Attachment.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_MarkLaterTag:
                                        this.MarkLater = Convert.ToBoolean(reader.Value);
                                        break;
                                    case XML_Mark:
                                        setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case XML_TimeAllowedTag:
                                        this.TimeAllowed = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_MarksPerItemTag:
                                        this.MarksPerItem = Convert.ToInt32(reader.Value);
                                        break;
                                    
                                    case XML_MinSizeTag:
                                        // "200,80" gives Size(200, 80), and parts after the second
                                        // are ignored. A value with no comma leaves MinSize
                                        // unchanged.
                                        string[] values = (reader.Value).Split(new char[] { ',' });
                                        if (values.Length > 1)
                                            this.MinSize = new Size(Convert.ToInt32(values[0]), Convert.ToInt32(values[1]));
                                        break;
                                    case XML_CommentTag:
                                        this.comment = reader.Value;
                                        break;
                                    case XML_BackColor:
                                        this.BackColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    case XML_ForeColor:
                                        this.ForeColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                }
                            }
                            // Move the reader back to the element node.
                            reader.MoveToElement();
                        }
                        break;
                    //attach item
                    case "AttachItem":
                        using (XmlReader subTree = reader.ReadSubtree())
                        {
                            this.attachment = new AttachmentItem();
                            this.attachment.PopulateFromXmlSerializer(subTree);
                            Log.LogMessage("exam.client.filestore", LogLevel.Backend, "attachment desirialized id=" + this.attachment.GetID());
                        }
                        break;
                }
            } while (reader.Read());
        }

        /// <summary>
        /// The copy shares the same AttachmentItem object, massStore and background ID, so both
        /// refer to one stored file until AddAttachmentToStoreAsNew gives the copy its own. saveMe
        /// subscribers are not carried over.
        /// </summary>
        public override object Clone()
        {
            Attachment clone = new Attachment(this.massStore);
            clone._mark = this._mark;
            clone._markLater = this._markLater;
            clone._marksPerItem = this._marksPerItem;
            clone.attachment = this.attachment;
            clone.BackColor = this.BackColor;            
            clone.background = this.background;
            clone.comment = this.comment;
            clone.FontFamily = this.FontFamily;
            clone.FontSize = this.FontSize;
            clone.ForeColor = this.ForeColor;
            clone.implementsBackgroundImage = this.implementsBackgroundImage;
            clone.massStore = this.massStore;
            
            clone.MinSize = this.MinSize;
            clone.TimeAllowed = this.TimeAllowed;

            return clone;
        }
        #endregion
    }
}
