/*
 * Adds a second PointF array, the highlight points, to an area item and saves it as one more
 * attribute on an ItemAreaHighlight element. Equals, XmlSerialize and PopulateFromXmlSerializer
 * each repeat the ItemArea handling and add the highlight points, so changing ItemArea's
 * attributes means updating this class too.
 */
using System;
using System.Drawing;
using System.Xml;

namespace examdata.client.examProperties.answers
{
    public class ItemAreaHighlight : ItemArea
    {
        public const string XML_ClassTag = "ItemAreaHighlight";
        public const string XML_HighlightTag = "HighLightPoints";

        private PointF[] _highlightArea;

        /// <summary>
        /// Unlike selectArea, any number of points is accepted, including null, empty or fewer than
        /// three.
        /// </summary>
        public PointF[] highlightArea
        {
            get { return _highlightArea; }
            set { _highlightArea = value; }
        }

        public override bool Equals(object obj)
        {
            if (!(obj is ItemAreaHighlight)) return false;
            ItemAreaHighlight i2 = (ItemAreaHighlight)obj;
            // The highlight points are checked first, then ItemArea.Equals compares the selection,
            // color, text and image.
            if (!object.Equals(i2.highlightArea, this._highlightArea)) return false; 
            return base.Equals(i2); 
        }

        public ItemAreaHighlight(stores.IExamMassStore p_massStore) : base(p_massStore) { }
        public ItemAreaHighlight(stores.IExamMassStore p_massStore, PointF[] selPTs, PointF[] highPTs, Color col, string szText, uint imgID)
            : base(p_massStore, selPTs, col, szText, imgID)
        {
            // The selection and color go through the ItemArea constructor's checks; the highlight
            // points are stored as given.
            this._highlightArea = highPTs;
        }

        public override void XmlSerialize(XmlWriter writer)
        {
            // Writes the attributes of ItemArea plus HighLightPoints; the order of the attributes
            // does not matter to the reader.
            writer.WriteStartElement(XML_ClassTag);
            
            // A null highlight array is skipped and reads back as null.
            if (this.highlightArea != null) utils.SerializeHelper.XMLSerializePointFArray(writer, XML_HighlightTag, this.highlightArea);
            if (!string.IsNullOrEmpty(this.Text)) writer.WriteAttributeString(Item.XML_TextTag, this.Text);
            writer.WriteAttributeString(Item.XML_ImgTag, this.ImageID + "");
            if (this.selectArea != null) utils.SerializeHelper.XMLSerializePointFArray(writer, XML_SelectAreaTag, this.selectArea);
            utils.SerializeHelper.XMLSerializeColorAsAttrib(this.DrawColor, ItemArea.XML_DrawColor, writer);

            writer.WriteEndElement();
        }

        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Only an ItemAreaHighlight element is read, so an ItemArea or Item element leaves
            // this object unchanged.
            if (reader.Name == XML_ClassTag)
            {
                if (reader.HasAttributes)
                {
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name)
                        {
                            case Item.XML_TextTag: Text = System.Convert.ToString(reader.Value);
                                break;
                            case Item.XML_ImgTag: 
                                ImageID = System.UInt32.Parse(reader.Value);
                                break;
                            case ItemArea.XML_SelectAreaTag:
                                selectArea = utils.SerializeHelper.XMLDeserializePointArray(reader.Value);
                                break;
                            case ItemArea.XML_DrawColor:
                                this.DrawColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                break;
                            // Each case matches one attribute written by XmlSerialize, and unknown
                            // attributes are ignored.
                            case XML_HighlightTag: 
                                highlightArea = utils.SerializeHelper.XMLDeserializePointArray(reader.Value);
                                break;
                        }
                    }
                }
                reader.MoveToElement();
            }
        }
    }
}
