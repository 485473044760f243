/*
 * Models a colouring answer: the examiner supplies a palette, the student produces a result image,
 * and marking is left to a person. The resultingImg and PaletteObj setters call updateMeInStore,
 * which raises saveMe unless the loading flag is set. PopulateFromXmlSerializer sets that flag for
 * the whole of its read, so rebuilding from XML raises no saves. XmlSerialize writes the layout
 * attributes, then the mark and image through GenerateXmlStudent, then the palette, all in one
 * ColourPic element, and the readers take that shape back.
 */
using System;
using System.Xml;
using System.Drawing;
using utils;
using examdata.client;
using stores;

namespace examdata.client.examProperties.answers
{
    public class ColourPic : AnswerDetail
    {

        public const string XML_ClassTag = "ColourPic";
        public const string XML_BaseImageTag = "BaseImage";
        public const string XML_ResultImgTag = "ResultImg";


        private Image _resultImg;
        /// <summary>
        /// Every assignment, null included, notifies the save handlers through updateMeInStore
        /// unless loading is set.
        /// </summary>
        public Image resultingImg
        {
            get
            {
                return this._resultImg;
            }
            set
            {
                this._resultImg = value;
                this.updateMeInStore();
            }
        }

        private PaletteConfig _palette;
        public PaletteConfig PaletteObj
        {
            get{
                // Builds a default palette on first read, so this getter does not return null.
                // Validate and XmlSerialize therefore always see a palette.
                if (this._palette == null)
                {
                    this._palette = new PaletteConfig();
                    this._palette.SetDefaultPalette();
                }
                return this._palette;}
            set{this._palette = value; updateMeInStore();}
        }

        

        #region constructor
        public ColourPic(IExamMassStore p_massStore) : base(p_massStore)
        {
            this.SetDefaults();
            // Set after SetDefaults so that mark() answers needs-marking until setMark supplies a
            // real mark, which clears this flag.
            MarkLater = true;
        }
#endregion


        /// <summary>
        /// very simple, just check that the palette has more than one colour.
        /// </summary>
        /// <returns></returns>
        internal override ValidateResult Validate()
        {
            // A palette with zero or one colour fails; two or more pass.
            if (this.PaletteObj == null || this.PaletteObj.NumOfPaletteColors < 2)
                return ValidateResult.MissingAnAnswer;// not allowed just the one colour! should be more than one colour here.

            return ValidateResult.Good;
        }

        protected override int markExam()
        {
            return StaticValues.MARK_NEEDSMARKING;//can only be marked later
        }

        public override int maxMarks()
        {
            return StaticValues.MARK_NEEDSMARKING;//always needs to be marked later
        }


        public override void GenerateXmlStudent(XmlWriter writer)
        {
            // Sentinel marks are not written, so reading back leaves _mark at its default.
            if(_mark != StaticValues.MARK_UNANSWERED && _mark != StaticValues.MARK_NEEDSMARKING)
                writer.WriteAttributeString(XML_Mark, "" + this._mark);

            if (this.resultingImg != null)
            {
                // The image goes into a ResultImg element built by SerializeHelper, and both
                // readers look for the same tag.
                SerializeHelper.XMLSerializeImage(writer, resultingImg, XML_ResultImgTag);
            }
        }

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
                                }
                            }
                            reader.MoveToElement();
                        }
                        // After the ColourPic attributes, this inner loop reads the reader to its
                        // end. The outer Read then returns false, so nothing is read past this
                        // point.
                        do
                        {
                            switch (reader.Name)
                            {
                                case XML_ResultImgTag:
                                    // This goes through the property, and this method does not set
                                    // loading, so the assignment raises saveMe.
                                    this.resultingImg = SerializeHelper.XMLDeserializeImage(reader, XML_ResultImgTag);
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
            writer.WriteAttributeString(XML_MarksPerItemTag, "" + this._marksPerItem);
            writer.WriteAttributeString(XML_TimeAllowedTag, "" + this.TimeAllowed);
            writer.WriteAttributeString(XML_MinSizeTag, this.MinSize.Width + "," + this.MinSize.Height);
            SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, XML_ForeColor, writer);

            // uint.MaxValue means no background, so the attribute is written only when an image ID
            // is set.
            if (this.background != uint.MaxValue)
                writer.WriteAttributeString(XML_BackImgTag, "" + background);

            this.GenerateXmlStudent(writer);

            // Always true because of the lazy getter. The palette follows the ResultImg element
            // inside ColourPic.
            if (this.PaletteObj != null)
                this.PaletteObj.XmlSerialize(writer);
            writer.WriteEndElement();
        }


        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Holds off save notifications from the property setters during the read. If a
            // conversion throws partway through, the flag stays true and later setter changes
            // raise no saves.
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
                                switch (reader.Name)
                                {
                                    case XML_MarksPerItemTag:
                                        // No MarkLater attribute is read for this type. The
                                        // constructor's true stays in place unless a Mark
                                        // attribute clears it through setMark.
                                        this._marksPerItem = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_Mark:
                                        this.setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case XML_TimeAllowedTag:
                                        this.TimeAllowed = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_MinSizeTag:
                                        string[] list = reader.Value.Split(new char[] { ',' });
                                        if (list.Length > 1)
                                        {
                                            this.MinSize = new System.Drawing.Size(Convert.ToInt32(list[0]), Convert.ToInt32(list[1]));
                                        }
                                        break;
                                    case XML_BackImgTag:
                                        // uint.Parse throws on a negative or non-numeric value.
                                        this.background = uint.Parse(reader.Value);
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
                        reader.MoveToElement();
                        do
                        {
                            switch (reader.Name)
                            {
                                // The same reader, not a subtree, is handed to PaletteConfig, and
                                // the inner loop keeps reading from wherever it leaves off.
                                case "PaletteConfig":
                                    this.PaletteObj = new PaletteConfig();
                                    this.PaletteObj.PopulateFromXmlSerializer(reader);
                                    break;
                                case XML_ResultImgTag:
                                    this.resultingImg = SerializeHelper.XMLDeserializeImage(reader, XML_ResultImgTag);
                                    break;
                            }
                        } while (reader.Read());
                        break;
                }
            } while (reader.Read());
            loading = false;
        }

        public override object Clone()
        {
            
            // The palette and the image are cloned so that the copy can be changed without
            // touching the original. Fields are set directly, so no save handlers run. The
            // initializer also replaces the constructor's MarkLater with the original's value.
            return new ColourPic(this.massStore)
            {
                _mark = this._mark,
                _markLater = this._markLater,
                _marksPerItem = this._marksPerItem,
                _palette = this._palette == null ? null : this._palette.Clone(),
                _resultImg = this._resultImg == null ? null : (Image)this._resultImg.Clone(),
                BackColor = this.BackColor,
                background = this.background,
                FontFamily = this.FontFamily,
                FontSize = this.FontSize,
                ForeColor = this.ForeColor,
                implementsBackgroundImage = this.implementsBackgroundImage,
                massStore = this.massStore,
                MinSize = this.MinSize,
                TimeAllowed = this.TimeAllowed,
            };
        }
    }
}
