/*
 * Models an answer area that carries a second point set, the highlight area, next to the selection
 * points, colour, text and image ID kept by ItemArea. Equals compares the highlight points first
 * and then defers to the base comparison. XmlSerialize writes a single ItemAreaHighlight element,
 * and PopulateFromXmlSerializer reads its fields back from that element's attributes.
 */
using System;
using System.Drawing;
using System.Xml;
using utils;
using stores;

namespace examdata.client.examProperties.answers
{
    public class ItemAreaHighlight : ItemArea
    {
        public const string XML_ClassTag = "ItemAreaHighlight";
        public const string XML_HighlightTag = "HighLightPoints";
        /// <summary>
        /// Null means no highlight. XmlSerialize then leaves it out, and Equals treats two nulls as
        /// matching.
        /// </summary>
        public PointF[] highlightArea { get; set; }

        #region interface for GeneralAnswer

        /// <summary>
        /// Returns false for null or any other type, because the is test fails for both. The
        /// highlight points must match, in the same order, before base.Equals is consulted.
        /// </summary>
        public override bool Equals(Object obj)
        {
            //Check for null and compare run-time types.
            if (obj is ItemAreaHighlight)
            {
                ItemAreaHighlight itemObj = (ItemAreaHighlight)obj;
                // Highlight areas match when both are unset or hold equal points in the same order.
                if (itemObj.highlightArea == this.highlightArea
                    || (itemObj.highlightArea != null && this.highlightArea != null
                        && System.Linq.Enumerable.SequenceEqual(itemObj.highlightArea, this.highlightArea)))
                {
                     return base.Equals(itemObj);
                }
            }
            return false;
        }
        #endregion


        public ItemAreaHighlight(IExamMassStore p_massStore)
            : base(p_massStore)
        {
        }

        public ItemAreaHighlight(IExamMassStore p_massStore, PointF[] selPTs, PointF[] highPTs, Color col, string szText, uint imgID)
            : base(p_massStore, selPTs, col, szText, imgID)
        {
            // Stores the caller's array reference rather than a copy, so later edits to that array
            // change this item.
            this.highlightArea = highPTs;
        }

        /// <summary>
        /// Writes XML representation of the implementing object.
        /// Uses existing XmlWriter to record data.
        /// </summary>
        /// <param name="writer">Provided XmlWriter.</param>
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(ItemAreaHighlight.XML_ClassTag);
            if (highlightArea != null)
            {
                SerializeHelper.XMLSerializePointFArray(writer, XML_HighlightTag, highlightArea);
            }
            if (!string.IsNullOrEmpty(Text)) writer.WriteAttributeString(XML_TextTag, Text);
            // ImageID is written even when no image is set, so a reload always restores it.
            writer.WriteAttributeString(XML_ImgTag, ImageID.ToString());

            if (selectArea != null)
            {
                SerializeHelper.XMLSerializePointFArray(writer, XML_SelectAreaTag, selectArea);
            }
            SerializeHelper.XMLSerializeColorAsAttrib(DrawColor, XML_DrawColor, writer);
            writer.WriteEndElement();
        }

        /// <summary>
        /// Sets the properties of an implementing object from XML.
        /// Uses existing XmlReader to populate data.
        /// </summary>
        /// <param name="reader">Provided XmlReader.</param>
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Does nothing unless the reader sits on an ItemAreaHighlight element; any other node
            // leaves the object unchanged.
            if (reader.Name == ItemAreaHighlight.XML_ClassTag)
            {
                if (reader.HasAttributes)
                {
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name)
                        {
                            case XML_TextTag:
                                this.Text = Convert.ToString(reader.Value);
                                break;
                            case XML_ImgTag:
                                // uint.Parse throws FormatException or OverflowException on a
                                // non-numeric or out-of-range value, which aborts the load.
                                this.ImageID = uint.Parse(reader.Value);
                                break;
                            case XML_SelectAreaTag:
                                this.selectArea = SerializeHelper.XMLDeserializePointArray(reader.Value);
                                break;
                            case XML_DrawColor:
                                this.DrawColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                break;
                            case ItemAreaHighlight.XML_HighlightTag:
                                this.highlightArea = SerializeHelper.XMLDeserializePointArray(reader.Value);
                                break;
                            // Unknown attributes are skipped, so extra ones in the file do not
                            // disturb loading.
                            default:
                                break;
                        }
                    }
                }
                // Moves the reader from the last attribute back to the element, so the caller's
                // next Read advances from the element node.
                reader.MoveToElement();
            }
        }
    }
}
