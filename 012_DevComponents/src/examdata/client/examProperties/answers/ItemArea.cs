/*
 * Extends an answer item with a selection polygon of PointF vertices and a draw color, both saved
 * as attributes on an ItemArea element next to the inherited Text and image ID. The selectArea
 * setter checks the vertex count, and the DrawColor setter maps Color.Empty to Color.Transparent.
 * The constructor and PopulateFromXmlSerializer both go through these setters, while Clone writes
 * the fields directly.
 */
using System;
using System.Xml;
using System.Drawing;

namespace examdata.client.examProperties.answers
{
    /// <summary>
    /// ----------------------------------------------------
    /// Container for items in an area
    /// THE ITEMAREA will rect the PLOY around all the items
    /// the drawcolor is the transparent color inside the poly
    /// </summary>
    /// 
    public class ItemArea : Item
    {
        public const string XML_ClassTag = "ItemArea";
        public const string XML_SelectAreaTag = "SelectArea";
        public const string XML_DrawColor = "DrawColor";

        private PointF[] _selectArea;
        private Color _DrawColor;

        public PointF[] selectArea
        {
            get { return _selectArea; }
            set
            {
                // Null and empty arrays are accepted, one or two points throw
                // InvalidDataException, and three or more pass; e.g. a triangle of 3 points is
                // stored.
                if (value != null && value.Length > 0 && value.Length < 3) throw new System.IO.InvalidDataException("selPTs must have at least 3 PointF's inside");
                _selectArea = value;
            }
        }

        public override bool Equals(object obj)
        {
            // Only ItemArea instances or subclasses can match; the selection, the color and then
            // the inherited text and image must all agree.
            if (!(obj is ItemArea)) return false;
            ItemArea i2 = (ItemArea)obj;
            if (!object.Equals(i2.selectArea, this._selectArea)) return false;
            if (!i2.DrawColor.Equals(this._DrawColor)) return false;
            return base.Equals(i2); 
        }

        public ItemArea(stores.IExamMassStore p_massStore) : base(p_massStore) { }
        public ItemArea(stores.IExamMassStore p_massStore, PointF[] selPTs, Color col, string szText, uint imgID)
            : base(p_massStore, szText, imgID)
        {
            // Assigned through the properties so the vertex check and the Empty-to-Transparent
            // mapping apply.
            selectArea = selPTs;
            DrawColor = col; 
        }


        public Color DrawColor
        {
            get { return _DrawColor; }
            // Only Color.Empty is replaced; any other color, including other fully transparent
            // ones, is kept as given.
            set { if (value == Color.Empty) _DrawColor = Color.Transparent; else _DrawColor = value; }
        }

        public override void XmlSerialize(XmlWriter writer)
        {
            // Uses its own element name, so Item.PopulateFromXmlSerializer ignores this element,
            // and ItemArea's reader ignores a plain Item element.
            writer.WriteStartElement(XML_ClassTag);

            // A null selection is left out, and on reading back selectArea then stays null.
            if (this.selectArea != null) utils.SerializeHelper.XMLSerializePointFArray(writer, XML_SelectAreaTag, this.selectArea);
            utils.SerializeHelper.XMLSerializeColorAsAttrib(this.DrawColor, ItemArea.XML_DrawColor, writer);

            if (!string.IsNullOrEmpty(this.Text)) writer.WriteAttributeString(Item.XML_TextTag, this.Text);
            writer.WriteAttributeString(Item.XML_ImgTag, this.ImageID + "");

            writer.WriteEndElement();
        }

        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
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
                                // Goes through the setter, so a stored area of one or two points
                                // throws while loading.
                                selectArea = utils.SerializeHelper.XMLDeserializePointArray(reader.Value);
                                break;
                            case ItemArea.XML_DrawColor:
                                this.DrawColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                break;
                        }
                    }
                }
                reader.MoveToElement();
            }
        }

        internal object Clone()
        {
            ItemArea i2 = new ItemArea(this.MassStore);
            i2.ImageID = this.ImageID;
            i2.Text = this.Text; 
            // The point array is shared with the copy rather than duplicated, and both fields are
            // set without the setters' checks.
            i2._selectArea = this._selectArea; 
            i2._DrawColor = this._DrawColor; 
            return i2;
        }
    }
}
