using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing;
using System.Xml;

namespace examdata.client.examProperties.answers {
    /// <summary>
    /// Class to store information related with paint description Palette
    /// containing a default pen, fill and colors to use in the palette
    /// </summary>
    public class PaletteConfig : utils.ITaltetraSerializer {

        /// <summary>
        /// Shared by every instance. SetDefaultPalette copies these entries into the instance list
        /// with AddRange, so the two lists stay separate.
        /// </summary>
        protected static List<Color> ToolBarColors = new List<Color>() { Color.Black, Color.White, Color.DarkBlue, Color.Blue, Color.DarkRed,
                                Color.Red, Color.DarkCyan, Color.Cyan, Color.Yellow,Color.Gray,Color.Green};

        #region XML keys
        // define keys to write/read from XML
        public const String XML_ClassTag = "PaletteConfig";
        public const String XML_BlockTag = "BlockSize";
        public const String XML_ColorsTag = "Colors";
        public const String XML_BackgroundTag = "Background";
        public const String XML_ForegroundTag = "ForegroundColor";
        public const String XML_DrawModesTag = "EnabledDrawModes";
        public const String XML_DefaultFontTag = "DefaultFont";

        #endregion
        #region variables
        private EventHandler _configChanged;

        private List<Color> _PaletteColors = new List<Color>();
        private Size _blockSize = new Size(32, 32);
        private Color _DefaultForeColor;
        private Color _DefaultBackColor;
        private List<DrawType> _EnabledDrawModes;
        private Font _DefaultFont;
        #endregion

        public PaletteConfig() {
            // setup default values
            EnabledDrawModes = new List<DrawType>();
            EnabledDrawModes.Add(DrawType.Eraser);
            EnabledDrawModes.Add(DrawType.Pen);
        }

        /// <summary>
        /// The add and remove accessors swap the delegate without a lock. Delegates are immutable,
        /// so each pass builds a new combined delegate. CompareExchange stores it only if the field
        /// still holds the value that was read, and otherwise the loop retries with the newer
        /// value.
        /// </summary>
        public event EventHandler ConfigChanged {
            add {
                EventHandler eh_current = _configChanged;
                EventHandler eh_old;
                do {
                    eh_old = eh_current;
                    EventHandler eh_new = (EventHandler)Delegate.Combine(eh_old, value);
                    eh_current = System.Threading.Interlocked.CompareExchange<EventHandler>(
                        ref _configChanged, eh_new, eh_old);
                } while (eh_current != eh_old);
            }
            remove {
                EventHandler eh_current = _configChanged;
                EventHandler eh_old;
                do {
                    eh_old = eh_current;
                    EventHandler eh_new = (EventHandler)Delegate.Remove(eh_old, value);
                    eh_current = System.Threading.Interlocked.CompareExchange<EventHandler>(
                        ref _configChanged, eh_new, eh_old);
                } while (eh_current != eh_old);
            }
        }
        /// <summary>
        /// Handlers run synchronously on the caller's thread. The event fires on every set, even
        /// when the value has not changed.
        /// </summary>
        private void FireConfigChanged() {
            if (_configChanged != null) {
                _configChanged(this, new EventArgs());
            }
        }

        /// <summary>
        /// add a color to the configuration for this palette. A color already in the list is moved to the end.
        /// </summary>
        /// <param name="c"></param>
        public void AddColor(Color c) {
            // Contains uses Color.Equals, which also compares the colour name, while RemoveColor
            // matches on ToArgb. So Color.Red and Color.FromArgb(255, 255, 0, 0) count as
            // different here.
            if (_PaletteColors.Contains(c)) {
                _PaletteColors.Remove(c);
            }

            _PaletteColors.Add(c);
            FireConfigChanged();
        }

        /// <summary>
        /// remove a color from the palette configuration
        /// </summary>
        /// <param name="c"></param>
        public void RemoveColor(Color c) {
            // we need to have at least two colors
            if (_PaletteColors.Count < 3) {
                return;
            }

            int n = -1;
            int idx = 0;

            // Matches by ARGB value and removes only the first match.
            foreach (Color a in _PaletteColors) {

                if (a.ToArgb() == c.ToArgb()) {
                    n = idx;
                    break;
                }
                idx += 1;
            }

            // The event fires only when a colour was actually removed.
            if (n != -1) {
                _PaletteColors.RemoveAt(n);
                FireConfigChanged();
            }
        }
        /// <summary>
        /// Read-only accessor for the number of colors currently in this palette
        /// </summary>
        public int NumOfPaletteColors {
            get { return _PaletteColors.Count; }
        }
        /// <summary>
        /// read-only access to the available palette colors for this configuration
        /// </summary>
        public List<Color> PaletteColors {
            // Returns the live list. Changes made through it do not raise ConfigChanged.
            get { return _PaletteColors; }
        }

        /// <summary>
        /// access method for the default color of the foreground of the palette
        /// </summary>
        public Color DefaultForeColor {
            get { return _DefaultForeColor; }
            set {
                _DefaultForeColor = value;
                FireConfigChanged();
            }
        }

        /// <summary>
        /// access method for the default background color to be used in this palette
        /// </summary>
        public Color DefaultBackColor {
            get { return _DefaultBackColor; }
            set {
                _DefaultBackColor = value;
                FireConfigChanged();
            }
        }

        /// <summary>
        /// access method to find which draw methods are enabled for this palette configuration
        /// </summary>
        public List<DrawType> EnabledDrawModes {
            get { return _EnabledDrawModes; }
            set {
                // The caller's list is kept by reference, not copied. Later edits to it therefore
                // change this palette without raising an event.
                _EnabledDrawModes = value;
                // check for duplicates
                List<DrawType> dups = new List<DrawType>();
                foreach (DrawType dm in _EnabledDrawModes) {
                    if (_EnabledDrawModes.FindAll(delegate(DrawType dm1) {
                                        return dm == dm1;
                                    }).Count > 1) {
                        if (!_EnabledDrawModes.Contains(dm)) {
                            dups.Add(dm);
                        }
                    }
                }
                FireConfigChanged();
            }
        }
        /// <summary>
        /// access method for the default font of the palette
        /// </summary>
        public Font DefaultFont {
            get { return _DefaultFont; }
            set {
                _DefaultFont = value;
                FireConfigChanged();
            }
        }
        /// <summary>
        /// access for the default block size of the palette
        /// </summary>
        public Size BlockSize {
            get { return _blockSize; }
            set {
                _blockSize = value;
                FireConfigChanged();
            }
        }
        /// <summary>
        /// access method to find which draw methods are enabled for this palette configuration
        /// </summary>
        public bool FillEnabled {
            // Creates the list when it is null. The event fires even when Fill was already in the
            // requested state.
            set {
                if (_EnabledDrawModes == null) {
                    _EnabledDrawModes = new List<DrawType>();
                }

                if (!_EnabledDrawModes.Contains(DrawType.Fill) && (value == true)) {
                    _EnabledDrawModes.Add(DrawType.Fill);

                } else if (_EnabledDrawModes.Contains(DrawType.Fill) && value == false) {
                    _EnabledDrawModes.Remove(DrawType.Fill);
                }
                if (_configChanged != null) {
                    _configChanged(this, new EventArgs());
                }
            }
            // Reports false when the list is null or empty.
            get { return (_EnabledDrawModes != null && _EnabledDrawModes.Count > 0 && _EnabledDrawModes.Contains(DrawType.Fill)); }
        }
        /// <summary>
        /// access method to find which draw methods are enabled for this palette configuration
        /// </summary>
        public bool TextEnabled {
            // The setter ignores value and only makes sure the list exists. The getter always
            // returns false.
            set {
                if (_EnabledDrawModes == null) {
                    _EnabledDrawModes = new List<DrawType>();
                }
            }
            get { return false; }
        }
        




        /// <summary>
        /// takes in the default (static) toolbar colors and copies them into the 
        /// palette colors and sets the default colors in place
        /// </summary>
        public void SetDefaultPalette() {
            // Appends to any colours already present. Indexes 0 and 1 are the first two entries of
            // the combined list, so on an empty palette the background becomes White and the
            // foreground Black.
            PaletteColors.AddRange(ToolBarColors);
            DefaultBackColor = PaletteColors[1];
            DefaultForeColor = PaletteColors[0];
            // Each of these setters raises ConfigChanged, so one call to this method fires the
            // event several times.
            FillEnabled = true;
            TextEnabled = true;

            FireConfigChanged();
        }
        /// <summary>
        /// add contents of this object as XML to the writer
        /// </summary>
        /// <param name="writer"></param>
        public void XmlSerialize(XmlWriter writer) {
            writer.WriteStartElement(XML_ClassTag);

            // attrib for block size
            writer.WriteAttributeString(XML_BlockTag, String.Format("{0}{1}{2}",BlockSize.Width,',',BlockSize.Height));
            // attrib for palettecolors
            utils.SerializeHelper.XMLSerializeColorArrayAsAttrib(_PaletteColors.ToArray(), XML_ColorsTag,writer);
            // attrib for default background
            utils.SerializeHelper.XMLSerializeColorAsAttrib(DefaultBackColor, XML_BackgroundTag, writer);
            // attrib for default foreground
            utils.SerializeHelper.XMLSerializeColorAsAttrib(DefaultForeColor, XML_ForegroundTag, writer);

            // Enum names joined by commas, for example "Eraser,Pen" for a new instance.
            // PopulateFromXmlSerializer splits on the same comma.
            StringBuilder dmSz = new StringBuilder();
            foreach(DrawType dm in EnabledDrawModes){
                if (dmSz.Length > 0) {
                    dmSz.Append(',');
                }
                dmSz.Append(dm.ToString());
            }
            // attrib for drawmodes
            writer.WriteAttributeString(XML_DrawModesTag, dmSz.ToString());
            // attrib for default font
            utils.SerializeHelper.XMLSerializeFontAsAttrib(DefaultFont, XML_DefaultFontTag, writer);
            writer.WriteEndElement();
        }

        /// <summary>
        /// fills in this object from the XML specification in reader
        /// </summary>
        /// <param name="reader"></param>
        public void PopulateFromXmlSerializer(XmlReader reader) {
            // Acts only when the reader is on a PaletteConfig element. Attributes are taken in
            // whatever order they appear.
            switch (reader.Name) {
                case XML_ClassTag:
                    // now load up from the attribs
                    if (reader.HasAttributes) {
                        while (reader.MoveToNextAttribute()) {
                            string[] szs;
                            switch (reader.Name) {
                                case XML_BlockTag:
                                    szs = reader.Value.Split(',');
                                    // int.Parse throws on a value that is not a number. A value
                                    // without a comma fails on szs[1].
                                    this.BlockSize = new Size(int.Parse(szs[0]), int.Parse(szs[1]));
                                    break;
                                case XML_ColorsTag:
                                    // Loaded colours are appended to any already in the list, not
                                    // used to replace them.
                                    _PaletteColors.AddRange(utils.SerializeHelper.XMLDeserializeColorArrayFromString(reader.Value));
                                    break;
                                case XML_BackgroundTag:
                                    this.DefaultBackColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                                case XML_ForegroundTag:
                                    this.DefaultForeColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                    break;
                                case XML_DrawModesTag:
                                    szs = reader.Value.Split(',');
                                    if (szs != null && szs.Length > 0) {
                                        // The defaults are cleared only when this attribute is
                                        // present. An empty value splits into one empty string,
                                        // which is no defined name, so the list ends up empty.
                                        this.EnabledDrawModes.Clear();
                                        foreach (string s in szs) {
                                            // The string overload of IsDefined matches exact names
                                            // only. A case variant or a numeric value such as "1"
                                            // is skipped, not parsed.
                                            if (Enum.IsDefined(typeof(DrawType),s)) {
                                                DrawType dt = (DrawType)(Enum.Parse(typeof(DrawType), s));
                                                this.EnabledDrawModes.Add(dt);
                                            }
                                        }
                                    }
                                    break;
                                case XML_DefaultFontTag:
                                    this.DefaultFont = utils.SerializeHelper.XMLDeserializeFontFromSz(reader.Value);
                                    break;
                            }
                        }
                        // Moves the reader back from the attributes to the element so the caller
                        // can continue from there.
                        reader.MoveToElement();
                    }
                    break;
            }
        }

        /// <summary>
        /// Sets fields directly, so no events fire. Handlers are not copied, and the Font instance
        /// is shared with the source.
        /// </summary>
        internal PaletteConfig Clone() {
            PaletteConfig config = new PaletteConfig();

            config._blockSize = this._blockSize;
            config._DefaultBackColor = this._DefaultBackColor;
            config._DefaultFont = this._DefaultFont;
            config._DefaultForeColor = this._DefaultForeColor;
            config._EnabledDrawModes = StaticValues.DeepCopy<DrawType>(this._EnabledDrawModes);
            config._PaletteColors = StaticValues.DeepCopy<Color>(this._PaletteColors);

            return config;

        }

        /// <summary>
        /// class to represent types of drawing methods to use with image
        /// </summary>
        public enum DrawType {
            /// <summary>
            /// Pen starts at 1, so 0 is not a defined mode. The names are stored in XML, so
            /// renaming a member stops saved palettes from loading that mode.
            /// </summary>
            Pen = 1,
            Fill,
            Eraser
        }
    }
}
