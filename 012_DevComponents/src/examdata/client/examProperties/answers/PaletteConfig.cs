/*
 * Holds the settings for a drawing palette: the list of palette colours, the default fore and back
 * colours and font, the tile block size, and which drawing modes are enabled. Most setters and the
 * colour add/remove methods raise ConfigChanged so that listeners can refresh. XmlSerialize writes
 * everything as attributes of one PaletteConfig element, and PopulateFromXmlSerializer reads those
 * attributes back through the same setters, so loading also raises ConfigChanged.
 * SetDefaultPalette fills the palette from the shared ToolBarColors list, and Clone copies the
 * fields directly without raising events.
 */
using System;
using System.Collections.Generic;
using System.Text;
using utils;
using System.Drawing;
using System.Xml;

namespace examdata.client.examProperties.answers
{
    public class PaletteConfig : ITaltetraSerializer
    {
        public const string XML_ClassTag = "PaletteConfig";
        public const string XML_BlockTag = "BlockSize";
        public const string XML_ColorsTag = "Colors";
        public const string XML_BackgroundTag = "Background";
        public const string XML_ForegroundTag = "ForegroundColor";
        public const string XML_DrawModesTag = "EnabledDrawModes";
        public const string XML_DefaultFontTag = "DefaultFont";

        /// <summary>
        /// Shared by every instance and only read by SetDefaultPalette; the order matters because
        /// Black at index 0 and White at index 1 become the default fore and back colours when the
        /// palette starts empty.
        /// </summary>
        protected static List<System.Drawing.Color> ToolBarColors = new List<System.Drawing.Color>() {
            Color.Black,
            Color.White,
            Color.DarkBlue,
            Color.Blue,
            Color.DarkRed,
            Color.Red,
            Color.DarkCyan,
            Color.Cyan,
            Color.Yellow,
            Color.Gray,
            Color.Green
        };

        /// <summary>
        /// Current DrawTypes supported in regards to Drawing
        /// </summary>
        public enum DrawType
        {
            /// <summary>
            /// Colored Pen
            /// </summary>
            Pen = 1,
            /// <summary>
            /// Colored Fill
            /// </summary>
            Fill = 2,
            /// <summary>
            /// Eraser
            /// </summary>
            Eraser = 3,
        };

        private List<Color> _PaletteColors = new List<Color>();
        private Color _DefaultForeColor;
        private Color _DefaultBackColor;
        private List<DrawType> _EnabledDrawModes;
        private Font _DefaultFont;
        /// <summary>
        /// Written as "32,32" by XmlSerialize, which is also what a saved file holds if the size
        /// was never changed.
        /// </summary>
        private Size _blockSize = new Size(32, 32);

        public PaletteConfig()
        {
            // Default modes are Eraser and Pen. This goes through the property setter, but no
            // handler can be attached yet, so no event reaches anyone.
            EnabledDrawModes = new List<DrawType>();
            EnabledDrawModes.Add(DrawType.Eraser);
            EnabledDrawModes.Add(DrawType.Pen);
        }

        public event EventHandler ConfigChanged;
        private void FireConfigChanged()
        {
            if (ConfigChanged != null) ConfigChanged(this, new EventArgs());
        }

        public void AddColor(Color c)
        {
            // Adding a colour that is already present moves it to the end instead of duplicating
            // it. Contains uses Color equality, which also compares named state, so Color.Red and
            // an ARGB-built red count as different here.
            if (_PaletteColors.Contains(c)) _PaletteColors.Remove(c);
            _PaletteColors.Add(c);
            FireConfigChanged();
        }

        public void RemoveColor(Color c)
        {
            // The palette is never reduced below two colours by this method: with two colours the
            // call does nothing.
            if (_PaletteColors.Count < 3) return;
            int k = -1;
            int j = 0;
            foreach (Color color in _PaletteColors)
            {
                // Matches by ARGB value, so a named colour and an ARGB-built colour of the same
                // value are treated as equal. Only the first match is removed, and the event fires
                // only when something was removed.
                if (color.ToArgb() == c.ToArgb())
                {
                    k = j;
                    break;
                }
                j++;
            }
            if (k != -1)
            {
                _PaletteColors.RemoveAt(k);
                FireConfigChanged();
            }
        }

        public int NumOfPaletteColors
        {
            get { return _PaletteColors.Count; }
        }

        public List<System.Drawing.Color> PaletteColors
        {
            // Returns the live list. Changes made through it raise no ConfigChanged, which is why
            // SetDefaultPalette fires the event itself.
            get { return _PaletteColors; }
        }

        public Color DefaultForeColor
        {
            get { return _DefaultForeColor; }
            set { _DefaultForeColor = value; FireConfigChanged(); }
        }

        public Color DefaultBackColor
        {
            get { return _DefaultBackColor; }
            set { _DefaultBackColor = value; FireConfigChanged(); }
        }

        public List<DrawType> EnabledDrawModes
        {
            get { return _EnabledDrawModes; }
            set
            {
                // The caller's list object is stored, not a copy, so later changes the caller
                // makes to it show up here without an event.
                _EnabledDrawModes = value;
                List<DrawType> InvalidDrawTypes = new List<DrawType>();
                foreach (DrawType dm in _EnabledDrawModes)
                    if (_EnabledDrawModes.FindAll(delegate(DrawType mdm) { return dm == mdm; }).Count > 1 && !_EnabledDrawModes.Contains(dm))
                        InvalidDrawTypes.Add(dm);
                if (ConfigChanged != null) ConfigChanged(this, new EventArgs());
            }
        }

        public Font DefaultFont
        {
            get { return _DefaultFont; }
            set { _DefaultFont = value; FireConfigChanged(); }
        }

        public Size BlockSize
        {
            get { return _blockSize; }
            set { _blockSize = value; FireConfigChanged(); }
        }

        public bool FillEnabled
        {
            get
            {
                // A null or empty mode list reads as false.
                if (EnabledDrawModes != null && EnabledDrawModes.Count > 0)
                    return EnabledDrawModes.Contains(DrawType.Fill);
                return false;
            }
            set
            {
                if (_EnabledDrawModes == null)
                    _EnabledDrawModes = new List<DrawType>();
                // Fill is added only when it is missing and removed only when it is present, so
                // the list never holds Fill twice. The event fires even when nothing changed.
                if (!_EnabledDrawModes.Contains(DrawType.Fill) && value)
                    _EnabledDrawModes.Add(DrawType.Fill);
                else if (_EnabledDrawModes.Contains(DrawType.Fill) && !value)
                    _EnabledDrawModes.Remove(DrawType.Fill);
                if (ConfigChanged != null) ConfigChanged(this, new EventArgs());
            }
        }

        public bool TextEnabled //NOT ACTIVELY USED
        {
            // Always reads false; the setter only makes sure the mode list exists.
            get { return false; }
            set
            {
                if (_EnabledDrawModes == null)
                    _EnabledDrawModes = new List<DrawType>();
            }
        }

        public void SetDefaultPalette()
        {
            // Appends to any colours already present. On an empty palette, index 1 is White (back)
            // and index 0 is Black (fore). If the palette already held colours, those indexes pick
            // the existing ones instead.
            PaletteColors.AddRange(ToolBarColors);
            DefaultBackColor = PaletteColors[1];
            DefaultForeColor = PaletteColors[0];
            // Each of these setters raises ConfigChanged, so listeners see several events before
            // the final one.
            FillEnabled = true;
            TextEnabled = true;
            FireConfigChanged();
        }

        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag); //Markup

            writer.WriteAttributeString(XML_BlockTag, string.Format("{0}{1}{2}", BlockSize.Width, ',', BlockSize.Height)); //BlockSize

            SerializeHelper.XMLSerializeColorArrayAsAttrib(_PaletteColors.ToArray(), XML_ColorsTag, writer); //PaletteColours

            SerializeHelper.XMLSerializeColorAsAttrib(DefaultBackColor, XML_BackgroundTag, writer); //BackColour

            SerializeHelper.XMLSerializeColorAsAttrib(DefaultForeColor, XML_ForegroundTag, writer); //ForeColour

            StringBuilder strb = new StringBuilder();
            // Produces names such as "Eraser,Pen,Fill". An empty mode list writes an empty
            // attribute.
            foreach (DrawType dt in EnabledDrawModes)
            {
                if (strb.Length > 0) strb.Append(',');
                strb.Append(dt.ToString());
            }
            writer.WriteAttributeString(XML_DrawModesTag, strb.ToString()); //Draw ModesEnabled

            SerializeHelper.XMLSerializeFontAsAttrib(DefaultFont, XML_DefaultFontTag, writer); //DefaultFont

            writer.WriteEndElement();
        }

        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Acts only when the reader is positioned on the PaletteConfig element; on any other
            // node the reader is left untouched.
            switch (reader.Name)  //Markup
            {
                case XML_ClassTag: if (reader.HasAttributes)
                    {
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_BlockTag:  //BlockSize
                                    // Requires both parts to be present and numeric; int.Parse
                                    // throws otherwise.
                                    string[] blocks = reader.Value.Split(',');
                                    BlockSize = new Size(int.Parse(blocks[0]), int.Parse(blocks[1]));
                                    break;
                                case XML_ColorsTag: //PaletteColours
                                    // Appends to the current palette instead of replacing it, so
                                    // loading into an instance that already has colours keeps
                                    // those colours.
                                    _PaletteColors.AddRange(SerializeHelper.XMLDeserializeColorArrayFromString(reader.Value));
                                    break;
                                case XML_BackgroundTag:  //BackColour
                                    DefaultBackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                                case XML_ForegroundTag:  //ForeColour
                                    DefaultForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                                case XML_DrawModesTag:  //Draw Modes Enabled
                                    string[] dt = reader.Value.Split(',');
                                    // Split always returns at least one element, so the mode list
                                    // is always cleared. Names that are not DrawType members,
                                    // including an empty string, are skipped; an empty attribute
                                    // therefore leaves no modes enabled.
                                    if (dt != null && dt.Length > 0)
                                    {
                                        EnabledDrawModes.Clear();
                                        foreach (string sdt in dt)
                                            if (Enum.IsDefined(typeof(DrawType), sdt))
                                                EnabledDrawModes.Add((DrawType)Enum.Parse(typeof(DrawType), sdt));
                                    }
                                    break;
                                case XML_DefaultFontTag: //DefaultFont
                                    DefaultFont = SerializeHelper.XMLDeserializeFontFromSz(reader.Value);
                                    break;
                            }
                        }
                        // Moves the reader back from the last attribute to the element, so the
                        // caller can continue reading from the element node.
                        reader.MoveToElement();
                    }
                    break;
            }
        }

        internal PaletteConfig Clone()
        {
            // The constructor's default modes are overwritten below. Fields are set directly, so
            // no ConfigChanged fires, and handlers attached to this instance are not carried over
            // to the copy.
            PaletteConfig pc = new PaletteConfig();
            pc._blockSize = this._blockSize;
            pc._DefaultBackColor = this._DefaultBackColor;
            // Font is a reference type, so the clone shares the same Font object.
            pc._DefaultFont = this._DefaultFont;
            pc._DefaultForeColor = this._DefaultForeColor;
            pc._EnabledDrawModes = StaticValues.DeepCopy<DrawType>(this._EnabledDrawModes);
            pc._PaletteColors = StaticValues.DeepCopy<Color>(this._PaletteColors);
            return pc;
        }
    }
}
