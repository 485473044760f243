/*
 * Places an answer item at an integer Location with a Size, e.g. a box 120 wide and 40 high at
 * (10,20). Location and Size are saved as "X,Y" and "Width,Height" attributes on an ItemLocation
 * element alongside the inherited Text and image ID. PopulateFromXmlSerializer splits them back
 * apart. Equals and Clone cover all four fields.
 */
using System;
using System.Xml;
using System.Drawing;

namespace examdata.client.examProperties.answers
{
    public class ItemLocation : Item
    {
        public const string XML_ClassTag = "ItemLocation";
        public const string XML_LocationTag = "Location";
        public const string XML_SizeTag = "Size";

        private Point _loc;
        private Size _size;

        public Point Location { get { return _loc; } set { _loc = value; } }
        public Size Size { get { return _size; } set { _size = value; } }
        /// <summary>
        /// Width and Height are read-only views of Size, so change the Size to resize.
        /// </summary>
        public int Width { get { return _size.Width; } }
        public int Height { get { return _size.Height; } }

        public ItemLocation(stores.IExamMassStore p_massStore) : base(p_massStore) { }
        public ItemLocation(stores.IExamMassStore p_massStore, Point p_loc, Size p_size, string szText, uint imgID)
            : base(p_massStore, szText, imgID)
        {
            Location = p_loc;
            Size = p_size; 
        }

        public override bool Equals(object obj)
        {
            if (!(obj is ItemLocation)) return false;
            ItemLocation item2 = (ItemLocation)obj; 
            // Size and Location are structs compared by value before the base check of text and
            // image.
            if (!item2.Size.Equals(this.Size)) return false;
            if (!item2.Location.Equals(this.Location)) return false;
            return base.Equals(item2); 
        }
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            // A Location of (10,20) becomes "10,20", and a Size of 120 by 40 becomes "120,40".
            writer.WriteAttributeString(XML_LocationTag, this.Location.X + "," + Location.Y);
            writer.WriteAttributeString(XML_SizeTag, this.Size.Width + "," + Size.Height);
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
                            case XML_LocationTag:
                                {
                                    string[] szItems = reader.Value.Split(new char[] { ',' });
                                    // With fewer than two parts the old Location stays, extra
                                    // parts are ignored, and non-numeric parts make
                                    // Convert.ToInt32 throw FormatException.
                                    if (szItems.Length > 1) Location = new Point(System.Convert.ToInt32(szItems[0]), System.Convert.ToInt32(szItems[1]));
                                } break;
                            case XML_SizeTag:
                                {
                                    string[] szSize = reader.Value.Split(new char[] { ',' });
                                    // Follows the same rule as Location: "120,40" gives Width 120
                                    // and Height 40, and a single value leaves Size unchanged.
                                    if (szSize.Length > 1) Size = new Size(Convert.ToInt32(szSize[0]), Convert.ToInt32(szSize[1]));
                                } break;
                        }
                    }
                }
                reader.MoveToElement();
            }
        }

        internal object Clone()
        {
            // Size and Location are value types, so the copy gets its own values; Text and ImageID
            // are set through the properties.
            ItemLocation il = new ItemLocation(this.MassStore);
            il.ImageID = this.ImageID;
            il.Text = this.Text; 
            il._size = this._size; 
            il._loc = this._loc; 
            return il;
        }
    }
}
