/*
 * Models a colouring-picture answer: a palette of colours for the student and the picture they
 * produce. Marking is always deferred, because markExam and maxMarks both return
 * FastMarking_NotAllowed and the constructor sets MarkLater. The public setters of the picture and
 * the palette call updateMeInStore on every assignment. XmlSerialize writes the question's
 * attributes, then the student part through GenerateXmlStudent, then the palette.
 * PopulateFromXmlSerializer reads them back with loading set to true for the whole read. The base
 * image is never serialized here.
 */
using examdata.exceptions;
using examdata.stores;
using examdata.utils;
using System;
using System.Drawing;
using System.Xml;

namespace examdata.client.examProperties.answers
{
    public  class ColourPic : AnswerDetail
    {
        #region xml tags
        public const String XML_ClassTag = "ColourPic";
        public const string XML_BaseImageTag = "BaseImage";
        public const String XML_ResultImgTag = "ResultImg";
        #endregion

        #region vars  
        /// <summary>
        /// The student's picture, null until it is set or loaded; GenerateXmlStudent writes nothing
        /// for it while it is null.
        /// </summary>
        private Image _resultImg;
        /// <summary>
        /// Created on first read by PaletteObj, so it may stay null until some code asks for the
        /// palette.
        /// </summary>
        private PaletteConfig _palette;
        #endregion
        #region properties 

        public  Image  resultingImg
        {
            get { return  _resultImg; }
            set { _resultImg = value;
            updateMeInStore();
            }

        }

        public  PaletteConfig PaletteObj
        {
            get 
            {
                // A missing palette is replaced by a default one, so this getter never returns
                // null, even after the setter was given null.
                if(_palette == null)
                {
                    PaletteConfig pCfg = new PaletteConfig();
                    pCfg.SetDefaultPalette();
                    // The field is assigned directly rather than through the setter, so building
                    // the default palette does not call updateMeInStore.
                    _palette = pCfg;
                }
                return _palette; 
            
            }
            set { _palette = value;
            updateMeInStore();
            }
        }
        #endregion
        #region c'tors d'tors
        public ColourPic(stores.IExamMassStore p_massStore) : base(p_massStore)
        {
            SetDefaults();  
            // Set after SetDefaults so this question always starts as marked later by an examiner.
            MarkLater = true;
        }
        #endregion 
        #region AnswerDetail overrides 
        
        internal override exceptions.ValidateResult Validate()
        {
            // Reading PaletteObj may create the default palette. A palette of 0 or 1 colours fails
            // with MissingAnAnswer; 2 or more passes.
            if (( PaletteObj == null ) || (PaletteObj.NumOfPaletteColors < 2))
            {
                return ValidateResult.MissingAnAnswer;
            }
            return ValidateResult.Good;
        }
        protected override int markExam()
        {
            // The result depends on the drawn picture, so there is no automatic score.
            return FastMarking_NotAllowed; // no fast marking
        }
        public override int maxMarks()
        {
            return FastMarking_NotAllowed; // not a fixed set of things that can be marked
        }
        #endregion
        #region xml generation
        /// <summary>
        /// Must be called while the writer is still on the open ColourPic element and before any
        /// child is written, because the mark is written as an attribute.
        /// </summary>
        public override void GenerateXmlStudent(XmlWriter writer)
        {
            // write the elements concerned with a student's implementation of exam's body
            // if we generate xml for sending to examiner as certificate of student's result
            // then the order of generation must be ensured to match examiner's reading object
            // function
            if( (_mark != NOT_YET_MARKED) && (_mark != FastMarking_NotAllowed) )
            {
                // NOT_YET_MARKED and FastMarking_NotAllowed are sentinels, so only a real mark is
                // written.
                writer.WriteAttributeString(XML_Mark, _mark.ToString());
            }
            
            // user's picture
            if(resultingImg != null)
            { 
                // The picture goes out as a child element, after the attributes.
                SerializeHelper.XMLSerializeImage(writer, resultingImg, XML_ResultImgTag);
            }

            
        }
        /// <summary>
        /// Skips nodes until it reaches ColourPic and reads its Mark attribute. The inner loop then
        /// reads to the end of the reader, loading any ResultImg, so everything after ColourPic is
        /// consumed by that one case.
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
                                switch (reader.Name) // Read the attributes
                                {
                                    case XML_Mark:
                                        setMark(Convert.ToInt32(reader.Value));
                                        break;
                                }
                            }
                            // Returns from the attributes to the element, so the following Read
                            // walks into its children.
                            reader.MoveToElement();
                        }
                        do
                        {
                            switch (reader.Name)
                            {
                                case XML_ResultImgTag:
                                    resultingImg = SerializeHelper.XMLDeserializeImage(reader, XML_ResultImgTag);
                                    break;
                            }

                        } while (reader.Read());
                        break;
                }
            } while (reader.Read());
          

        }
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_MarksPerItemTag, _marksPerItem.ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, TimeAllowed.ToString());
            // Written as width,height, so a 200 by 150 size becomes 200,150, which is split back
            // apart on load.
            writer.WriteAttributeString(XML_MinSizeTag, MinSize.Width + "," + MinSize.Height);

            SerializeHelper.XMLSerializeColorAsAttrib(
                                            this.BackColor,
                                            XML_BackColor,
                                            writer);
            SerializeHelper.XMLSerializeColorAsAttrib(
                                            this.ForeColor,
                                            XML_ForeColor,
                                            writer);

            // uint.MaxValue means no background image, so the attribute is left out and the value
            // stays unchanged on load.
            if (background != uint.MaxValue)
            {
                writer.WriteAttributeString(XML_BackImgTag, background.ToString());
            }

            // Adds the Mark attribute while the element is still open, then the ResultImg child,
            // before the palette element.
            GenerateXmlStudent(writer);


            // pallete colors used
            if (PaletteObj != null)
            {
                PaletteObj.XmlSerialize(writer);
            }

            // base image used
            // ignored - must be supplied independently by code separately


            writer.WriteEndElement();


        }
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Stays true until the read ends. A conversion that throws partway through leaves it
            // true.
            loading = true;
            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                       
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name) // Read the attributes
                                {
                                    case XML_MarksPerItemTag:
                                        _marksPerItem = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_Mark:
                                        setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case XML_TimeAllowedTag:
                                        TimeAllowed = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_MinSizeTag:
                                        // A value without a comma, such as 200, has one part and
                                        // leaves MinSize unchanged. Non-numeric parts make
                                        // Convert.ToInt32 throw.
                                        string[] wxh = reader.Value.Split(new char[] { ',' });
                                        if (wxh.Length > 1)
                                            MinSize = new Size(Convert.ToInt32(wxh[0]), Convert.ToInt32(wxh[1]));
                                        break;
                                    case XML_BackImgTag:
                                        background = UInt32.Parse(reader.Value);
                                        break;
                                    case XML_BackColor:
                                        this.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    case XML_ForeColor:
                                        this.ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                }
                            }
                        }
                        // Moves the reader back from the attributes so the inner loop can read the
                        // child elements.
                        reader.MoveToElement();
                        do
                        {
                            switch (reader.Name)
                            {
                                case "PaletteConfig":
                                    // A fresh palette replaces any existing or default one before
                                    // it reads its own element, so no default colours remain.
                                    PaletteObj = new PaletteConfig();
                                    PaletteObj.PopulateFromXmlSerializer(reader);
                                    break;
                                case XML_ResultImgTag:
                                    resultingImg = SerializeHelper.XMLDeserializeImage(reader, XML_ResultImgTag);
                                    break;

                            }

                        } while (reader.Read());
                        break;
                }
            } while (reader.Read());
            loading = false;

        }
        #endregion

        #region ICloneable
        /// <summary>
        /// Builds a copy on the same mass store, writing private fields directly so no
        /// updateMeInStore call is made for the palette or the picture.
        /// </summary>
        public override Object Clone()
        {
            ColourPic item = new ColourPic(this.massStore);
            item._mark = this._mark;
            item._markLater = this._markLater;
            item._marksPerItem = this._marksPerItem;
            // Reads the field rather than PaletteObj, so a null palette stays null in the copy and
            // the original gains no default palette.
            item._palette = this._palette == null ? null : this._palette.Clone();
            // The picture is cloned, so later changes to either image do not reach the other.
            item._resultImg = this._resultImg==null ? null : (Image)this._resultImg.Clone();
            item.BackColor = this.BackColor;
            item.background = this.background;
            item.FontFamily = this.FontFamily;
            item.FontSize = this.FontSize;
            item.ForeColor = this.ForeColor;
            item.implementsBackgroundImage = this.implementsBackgroundImage;
            item.massStore = this.massStore;
            item.MinSize = this.MinSize;
            item.TimeAllowed = this.TimeAllowed;
            return item;
        }
        #endregion
    }
}
