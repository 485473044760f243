/*
 * Represents one answer item as an optional text plus an optional image ID, with uint.MaxValue
 * standing for no image and a null Text for no text. getImage resolves the image ID through the
 * mass store's file store. The item is written as one XML element that carries Text and the image
 * ID as attributes, and it is read back attribute by attribute from a reader positioned on that
 * element. isNull, Equals, setItem and the serializers treat these two fields as the item's whole
 * value; the mass store is only carried along for image lookup and cloning.
 */
using System;
using System.Xml;
using System.Drawing;
using stores;

namespace examdata.client.examProperties.answers
{
    /// <summary>
    /// just text or just img or text+img or selection with (area) and highlighting (form xy to xy, rect)
    /// only used as an optlable answer...not used als arrangement item
    /// </summary>
    public class Item : utils.ITaltetraSerializer
    {
        public const string XML_ClassTag = "Item";
        public const string XML_TypeTag = "ItemType";
        public const string XML_TextTag = "ItemTEXT";
        public const string XML_ImgTag = "ItemIMG";

        /// <summary>
        /// Datatype describes the Iten in detail
        /// </summary>
        [Flags]   //made flags because 3=text and image so supports bitmask
        public enum ItemType : uint
        {
            IMAGEITEM = 0x0001,
            TEXTITEM = 0x0002
        }
        /// <summary>
        /// getImage needs this to resolve ImageID into a file, and Clone hands the same store to
        /// the copy.
        /// </summary>
        private IExamMassStore massStore = null; //hack for clone
        /// <summary>
        /// Leaves Text null and ImageID at uint.MaxValue, so a fresh item reports isNull until it
        /// is populated.
        /// </summary>
        internal Item(IExamMassStore p_massStore) { massStore = p_massStore; }
        public IExamMassStore MassStore { get { return massStore; } }

        public Item(IExamMassStore p_massStore, string szText, uint imgID)
        {
            massStore = p_massStore;
            // Empty text is not stored, so Text stays null; Item(store, "") with no image
            // therefore reports isNull true.
            if (!string.IsNullOrEmpty(szText))
            {
                this.Text = szText; utils.Log.LogMessage("exam.item", utils.LogLevel.Info, "Create Item Use text{0}", szText);
            }
            utils.Log.LogMessage("exam.item", utils.LogLevel.Info, "Create Item Use image ID {0}", imgID);
            this.ImageID = imgID;
        }
        public Item(IExamMassStore p_massStore, string szText) : this(p_massStore, szText, uint.MaxValue) { }
        public Item(IExamMassStore p_massStore, uint iImageID) : this(p_massStore, null, iImageID) { }

        /// <summary>
        /// Set this item from passed item
        /// </summary>
        /// <param name="item"></param>
        public void setItem(Item item) 
        {
            // Copies both fields as they are, including a null Text, unlike setItem(uint, string);
            // this item's mass store is kept.
            this.ImageID = item.ImageID;
            this.Text = item.Text; 
        }
        public void setItemToNull() 
        {
            this.ImageID = uint.MaxValue;
            this.Text = null;
        }
        public bool isNull()
        {
            if (this.ImageID == uint.MaxValue && Text == null) return true;
            return false;
        }
        public void setItem(uint iImgID, string szText)
        {
            this.ImageID = iImgID;  utils.Log.LogMessage("exam.item", utils.LogLevel.Info, "Set Item Image = {0}", ImageID);
            // A null or empty szText leaves the current Text unchanged rather than clearing it.
            if (!string.IsNullOrEmpty(szText)) { this.Text = szText; utils.Log.LogMessage("exam.item", utils.LogLevel.Info, "Set Item Text= {0}", szText); }
        }

        /// <summary>
        /// returns the image enclojsed horein no other property is touched
        /// </summary>
        /// <returns></returns>
        public Image getImage()
        {
            // uint.MaxValue means no image, so no lookup is made; an attachment that is not an
            // IMAGE also yields null.
            if (this.ImageID != uint.MaxValue)
            {
                AttachmentItem ai = massStore.getFileStore().getFileByID(ImageID);
                if (ai.AttachType == AttachmentType.IMAGE)
                {
                    Image img = ai.getImageObject(); utils.Log.LogMessage("exam.item", utils.LogLevel.Info, "getimage={0}", img); 
                    return img;
                }
            }
            return null;
        }

        private string _text;
        public string Text { get { return _text; } set { _text = value; } }
        private UInt32 _imgID = uint.MaxValue;
        public UInt32 ImageID { get { return _imgID; } set { _imgID = value; } }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
        public override bool Equals(object obj)
        {
            Item item = obj as Item;
            // Strings are compared by value here, and two null Texts match; the mass store is not
            // compared.
            if (item != null && this.Text == item.Text && this.ImageID == item.ImageID) return true;
            else return false;
        }
        //--------------------XML serialize---------------------
        public virtual void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            // Empty text is left out, so a Text of "" reads back as null.
            if (!string.IsNullOrEmpty(this.Text)) writer.WriteAttributeString(Item.XML_TextTag, this.Text);
            // Always written, e.g. "4294967295" when the item has no image.
            writer.WriteAttributeString(Item.XML_ImgTag, this.ImageID + "");
            writer.WriteEndElement();
        }
        public virtual void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Acts only when the reader sits on an Item element; otherwise nothing is changed.
            if (reader.Name == XML_ClassTag)
            {
                if (reader.HasAttributes) { 
                    // Attributes may come in any order, and unknown names are skipped.
                    while (reader.MoveToNextAttribute()) { 
                    switch (reader.Name) 
                    {
                        case Item.XML_TextTag: Text = System.Convert.ToString(reader.Value);
                            break;
                        // UInt32.Parse throws on non-numeric or out-of-range text.
                        case Item.XML_ImgTag: ImageID = System.UInt32.Parse(reader.Value);
                            break;
                    }
                }}
                // Returns the reader from its last attribute to the element so the caller can
                // continue reading from there.
                reader.MoveToElement();
            }
        }

        internal object Clone()
        {
            // The fields are copied directly, and the copy shares this item's mass store.
            Item i2 = new Item(this.massStore);
            
            i2._imgID = this._imgID;
            i2._text = this._text;
            return i2;
        }
    }
}
