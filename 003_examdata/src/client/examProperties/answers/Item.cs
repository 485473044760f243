/*
 * Defines an answer choice that holds optional text and an optional image attachment ID, where
 * uint.MaxValue means no image; the image itself is fetched from the mass store's file store.
 * ItemLocation extends it with a position and size, and ItemArea with a polygon of at least three
 * points and a draw colour. Each class writes its own element name carrying the shared ItemTEXT
 * and ItemIMG attributes, and reads back only when the reader sits on that name. Equals compares
 * values: text and image ID, plus the subclass's location and size, or its points and colour.
 */
using System;

using stores;
using System.Drawing;
using System.Xml;
using utils;

namespace examdata.client.examProperties.answers
{
    public class Item : ITaltetraSerializer
    {
        public const String XML_ClassTag = "Item";
        public const String XML_TypeTag = "ItemType";
        public const String XML_TextTag = "ItemTEXT";
        public const String XML_ImgTag = "ItemIMG";
        /// <summary>
        /// Store used by getImage to resolve ImageID. Clone passes it on, so a copy shares the same
        /// store.
        /// </summary>
        private IExamMassStore massStore;

        /// <summary>
        /// Members are separate bits, so a combined value such as 0x03 carries both flags.
        /// </summary>
        [FlagsAttribute]
        public enum ItemType : uint
        {
            IMAGEITEM = 0x01, TEXTITEM = 0x02
        }
        public uint ImageID
        {
            get
            {
                return _imgID;
            }
            set
            {
                _imgID = value;
            }
        }
        /// <summary>
        /// A new item starts with no image. Combined with null text, that is the state isNull
        /// reports.
        /// </summary>
        private UInt32 _imgID = UInt32.MaxValue;
        private String _text;
        
        /// <summary>
        /// Used by the XML readers and by Clone. It leaves Text null and ImageID at uint.MaxValue,
        /// so isNull is true until values are filled in.
        /// </summary>
        internal Item(IExamMassStore p_massStore) { massStore = p_massStore; }
        public IExamMassStore MassStore { get { return massStore; } }

        public Item(IExamMassStore p_massStore, string szText, uint imgID)
        {
            massStore = p_massStore;
            // Null and empty text are both left unset, so Text stays null. The image ID is
            // assigned either way.
            if (!String.IsNullOrEmpty(szText))
            {
                this.Text = szText;
                Log.LogMessage("exam.item", LogLevel.TRACE, "Create Item Use text{0}",szText);
            }
           
            Log.LogMessage("exam.item", LogLevel.TRACE, "Create Item Use image ID {0}", imgID);
            this.ImageID = imgID;
        }
        public Item(IExamMassStore p_massStore, string szText)
            : this(p_massStore, szText, uint.MaxValue)
        {
        }
        public Item(IExamMassStore p_massStore, uint iImageID)
            : this(p_massStore, null, iImageID)
        {
        }

        /// <summary>
        /// Copies both fields, including a null Text. item must not be null.
        /// </summary>
        public void setItem(Item item)
        {

            this.ImageID = item.ImageID;
            this.Text = item.Text;
        }
        public void setItemToNull()
        {
            this.ImageID = UInt32.MaxValue;
            this.Text = null;
        }
        /// <summary>
        /// True only when both parts are absent. An empty-string Text is not null, so such an item
        /// is not reported as null.
        /// </summary>
        public bool isNull()
        {
            if (this.ImageID == UInt32.MaxValue && this.Text == null)
                return true;
            return false;
        }
        /// <summary>
        /// The image is always overwritten, but the text changes only when szText is non-empty.
        /// Example: with Text "A", setItem(5, null) gives ImageID 5 and Text still "A".
        /// </summary>
        public void setItem(uint iImgID, string szText)
        {
            {
                this.ImageID = iImgID;
                Log.LogMessage("exam.item", LogLevel.TRACE, "Set Item Image = {0}", this.ImageID);
            }
            
            if (!String.IsNullOrEmpty(szText))
            {
                this.Text = szText;
                Log.LogMessage("exam.item", LogLevel.TRACE, "Set Item Text= {0}", szText);
            } 
            
        }
        /// <summary>
        /// Returns null when there is no image ID or when the stored attachment is not of IMAGE
        /// type.
        /// </summary>
        public Image getImage()
        {
 
            if (this.ImageID != UInt32.MaxValue)
            {
                
                AttachmentItem aItem = this.massStore.getFileStore().getFileByID(this.ImageID);
                if (aItem.AttachType == AttachmentType.IMAGE)
                {
                    Image img = aItem.getImageObject();
                    Log.LogMessage("exam.item", LogLevel.TRACE, "getimage={0}", img);
                    return img;
                }
            }
            return null;
        }

        public String Text
        {
            get { return this._text; }
            set { this._text = value; }
        }
         
         
       /// <summary>
       /// ItemTEXT is left out when empty, while ItemIMG is always written. An item with no image
       /// writes "4294967295", the text form of uint.MaxValue.
       /// </summary>
       public virtual void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            
                    if (!String.IsNullOrEmpty(this.Text)) 
                    writer.WriteAttributeString(XML_TextTag, this.Text);
                    writer.WriteAttributeString(XML_ImgTag, this.ImageID.ToString());
            writer.WriteEndElement();            
        }

       /// <summary>
       /// The reader must be positioned on an Item element, otherwise nothing is read. Missing
       /// attributes leave the current values unchanged.
       /// </summary>
       public virtual void PopulateFromXmlSerializer(XmlReader reader)
       {
           if (reader.Name == XML_ClassTag)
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
                               this.ImageID = UInt32.Parse(reader.Value);
                               break;
                       }
                   }
               }
               // Puts the reader back on the element so the caller's next Read continues past it.
               reader.MoveToElement();
           }
       }
       /// <summary>
       /// Copies the two fields directly, without the logging setters. The copy shares this item's
       /// mass store.
       /// </summary>
       internal object Clone()
       {
           Item item = new Item(this.massStore);
           item._imgID = this._imgID;
           item._text = this._text;
           return item;
       }

       public override int GetHashCode()
       {
           return base.GetHashCode();
       }
       /// <summary>
       /// Both texts null counts as equal, and string == compares characters. Any object that is
       /// not an Item returns false.
       /// </summary>
       public override bool Equals(object obj)
       {
           Item item = obj as Item;
           if (item!=null && this.Text==item.Text && this.ImageID==item.ImageID)
               return true;
           return false;
       }
    }

    /// <summary>
    /// An item placed at a Location with a Size, meaning a rectangle.
    /// </summary>
    public class ItemLocation:Item
    {
        public const String XML_ClassTag = "ItemLocation";
        public const String XML_LocationTag = "Location";
        public const String XML_SizeTag = "Size";

        private Point _loc;
        private Size _size;
        
        
        public Point Location
        {
            get { return _loc; }
            set { _loc = value; }
        }
        public Size Size
        {
            get { return _size; }
            set { _size = value; }
        }
        public int Width { get { return _size.Width; } }
        public int Height { get { return _size.Height; } }
        public ItemLocation(IExamMassStore p_massStore)
            : base(p_massStore)
        {

        }
        public ItemLocation(IExamMassStore p_massStore, Point p_loc, Size p_size,String szText, UInt32 imgID)
            : base(p_massStore, szText, imgID)
        {
            Location = p_loc;
            Size = p_size;
        }
        /// <summary>
        /// Size and Location must both match before the base comparison of text and image ID is
        /// made.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is ItemLocation)
            {
                ItemLocation item = (ItemLocation)obj;
                if (item.Size.Equals(this.Size))
                {
                    if (item.Location.Equals(this.Location))
                    {
                        return base.Equals(item);
                    }
                }
            }
            return false;
        }
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            // Location and size are written as "x,y" and "width,height", for example Point(10,20)
            // becomes "10,20".
            writer.WriteAttributeString(XML_LocationTag, this.Location.X + "," + this.Location.Y);
            writer.WriteAttributeString(XML_SizeTag, this.Size.Width + "," + this.Size.Height);
            if (!String.IsNullOrEmpty(this.Text))
                writer.WriteAttributeString(Item.XML_TextTag, this.Text);
            writer.WriteAttributeString(Item.XML_ImgTag, this.ImageID.ToString());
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
                            case XML_TextTag:
                                this.Text = Convert.ToString(reader.Value);
                                break;
                            case XML_ImgTag:
                                this.ImageID = UInt32.Parse(reader.Value);
                                break;
                            case XML_LocationTag:
                                // Fewer than two comma-separated parts leave Location unchanged,
                                // and non-numeric parts make Convert.ToInt32 throw.
                                String[] xy = reader.Value.Split(new Char[] { ',' });
                                if (xy.Length > 1)
                                {
                                    this.Location = new Point(Convert.ToInt32(xy[0]), Convert.ToInt32(xy[1]));
                                }
                                break;
                            case XML_SizeTag:
                                String[] wh = reader.Value.Split(new Char[] { ',' });
                                if (wh.Length > 1) 
                                {
                                    this.Size = new Size(Convert.ToInt32(wh[0]), Convert.ToInt32(wh[1]));
                                }
                                break;                            
                        }
                    }
                }
                reader.MoveToElement();
            }
        }

        /// <summary>
        /// Copies the text, image, size and location into a new instance that uses the same mass
        /// store.
        /// </summary>
        internal object Clone()
        {
            ItemLocation item = new ItemLocation(this.MassStore);
            item.ImageID = base.ImageID;
            item.Text = base.Text;
            item._size = this._size;
            item._loc = this._loc;
            return item;
        }
    }
    /// <summary>
    /// An item covering a polygon region, with a colour to draw it in.
    /// </summary>
    public class ItemArea : Item
    {
        public const String XML_ClassTag = "ItemArea";
        public const String XML_SelectAreaTag = "SelectArea";
        public const String XML_DrawColor = "DrawColor";
        private PointF[] _selectArea;
        private Color _DrawColor;
        /// <summary>
        /// Null and empty arrays are accepted. One or two points throw InvalidDataException, for
        /// example an array of two points, while three or more are stored as given.
        /// </summary>
        public PointF[] selectArea
        {
            get
            {
                return _selectArea;
            }
            set
            {
                if (value != null && value.Length>0 && value.Length < 3) throw new System.IO.InvalidDataException("selPTs must have at least 3 PointF's inside");
                _selectArea = value;
            }
        }

        /// <summary>
        /// Besides the points, the draw colours and the base text and image ID must all match.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is ItemArea)
            {
                ItemArea item = (ItemArea)obj;
                // Areas compare point by point, and a null area only equals another null area.
                if (SameArea(item.selectArea, this._selectArea))
                {
                    if (item.DrawColor.Equals(this._DrawColor))
                    {
                        return base.Equals(item);
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Identical references, including both null, are equal. Otherwise both arrays must be
        /// non-null and the same length, with equal points in the same order, so a polygon listed
        /// from a different starting point is not equal.
        /// </summary>
        private static bool SameArea(PointF[] a, PointF[] b)
        {
            if (a == b) return true;
            if (a == null || b == null || a.Length != b.Length) return false;
            for (int i = 0; i < a.Length; i++)
                if (!a[i].Equals(b[i])) return false;
            return true;
        }

        
        public ItemArea(IExamMassStore p_massStore)
            : base(p_massStore)
        {

        }
        public ItemArea(IExamMassStore p_massStore, PointF[] selPTs, Color col, String szText, UInt32 imgID)
            : base(p_massStore, szText, imgID)
        {
            // Goes through the setter, so selPTs with one or two points throws here as well.
            selectArea = selPTs;
            DrawColor = col;
        }
        /// <summary>
        /// Color.Empty is stored as Color.Transparent, so this property never returns Color.Empty.
        /// </summary>
        public Color DrawColor
        {
            get { return _DrawColor; }
            set {
                if (value == Color.Empty)
                { 
                    _DrawColor = Color.Transparent;
                    return;
                }

                _DrawColor = value; 
            }
        }
        /// <summary>
        /// SelectArea is written only when the area is non-null, while DrawColor, ItemIMG and
        /// non-empty text are written as for Item.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
                    if(this.selectArea!=null)
                        SerializeHelper.XMLSerializePointFArray(writer, XML_SelectAreaTag, selectArea);
                    SerializeHelper.XMLSerializeColorAsAttrib(this.DrawColor, XML_DrawColor,writer);
                    if (!String.IsNullOrEmpty(this.Text))
                        writer.WriteAttributeString(Item.XML_TextTag, this.Text);
                    writer.WriteAttributeString(Item.XML_ImgTag, this.ImageID.ToString());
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
                            case XML_TextTag:
                                this.Text = Convert.ToString(reader.Value);
                                break;
                            case XML_ImgTag:
                                this.ImageID = UInt32.Parse(reader.Value);
                                break;
                            case XML_SelectAreaTag:
                               // The parsed array goes through the selectArea setter, so a stored
                               // area with one or two points throws while loading.
                               this.selectArea = SerializeHelper.XMLDeserializePointArray(reader.Value);
                                break;
                            case XML_DrawColor:
                                this.DrawColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                break;
                        }
                    }
                }
                reader.MoveToElement();
            }
        }

        /// <summary>
        /// The clone is given the same PointF array instance, so changing a point inside it shows
        /// in both items, whereas assigning a new array to either does not.
        /// </summary>
        internal object Clone()
        {
            ItemArea item = new ItemArea(this.MassStore);
            item.ImageID = base.ImageID;
            item.Text = base.Text;
            item._selectArea = this._selectArea;
            item._DrawColor = this._DrawColor;
           
            return item;
        }
    }
}
