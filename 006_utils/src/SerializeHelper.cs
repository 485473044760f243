/*
 * Converts exam data to and from text for XML storage. It covers whole objects through
 * ITaltetraSerializer, images and files as base64 element content, colours, fonts and number
 * arrays as attribute strings, and lists and dictionaries as strings split on ',' and '^'. Each
 * write method has a matching read method, and the separators must stay the same on both sides.
 * Reading failures from malformed text propagate, except in the font and image-ID helpers, which
 * log through Log and return null or -1.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing;
using System.Xml;
using System.IO;
using System.Drawing.Imaging;

namespace utils
{
    public static class SerializeHelper
    {
        /// <summary>
        /// Images are always written as PNG, whatever format they were loaded from.
        /// </summary>
        public static readonly ImageFormat SerializeImageFormat = ImageFormat.Png;

        /// <summary>
        /// ',' and '^' never occur in base64 or in integer text, so the dictionary format can split
        /// on them without escaping.
        /// </summary>
        public const char SEP_PROG1 = ',';
        public const char SEP_PROG2 = '^';

        public const char SEP_USER1_B64 = (char)30; // RECORD SEP
        public const char SEP_USER2_B64 = (char)169; // copy write symbol

        public const char SEP_COMMAND = '@';

        /// <summary>
        /// The object reads itself through PopulateFromXmlSerializer while the reader is open, so
        /// it must finish reading before the reader is closed.
        /// </summary>
        public static XmlTextReader populateFromXML(string ansXML, ITaltetraSerializer itemToPopulate)
        {
            StringReader sr = new StringReader(ansXML);
            XmlTextReader xtr = new XmlTextReader(sr);
            xtr.XmlResolver = null;
            itemToPopulate.PopulateFromXmlSerializer(xtr);
            xtr.Close();
            sr.Close();
            xtr = null;
            sr = null;
            return xtr;
        }

        public static string generateXMLStr(ITaltetraSerializer itemToGenerateFrom)
        {
            StringWriter sw = new StringWriter();
            // The writer is closed before the StringWriter is read so that any buffered output is
            // flushed into it.
            XmlTextWriter xtw = new XmlTextWriter(sw);
            itemToGenerateFrom.XmlSerialize(xtw);
            xtw.Close();
            string szRes = sw.ToString();
            sw.Close();

            xtw = null;
            sw = null;

            return szRes;
        }

        #region Image and file serialisation
        public static void XMLSerializeImage(XmlWriter writer, Image im, String szElementName)
        {
            XMLSerializeImage(writer, im, szElementName, null, null);
        }

        /// <summary>
        /// The attribute is written only when szName is non-empty. A null image writes no element
        /// at all, so the reader must treat a missing element as no image.
        /// </summary>
        public static void XMLSerializeImage(XmlWriter writer, Image im, String szElementName, String attName, String szName)
        {
            byte[] data;
            if (im != null)
            {
                writer.WriteStartElement(szElementName);
                if (!String.IsNullOrEmpty(szName))
                    writer.WriteAttributeString(attName, szName ?? "");
                {
                    // The element content is the PNG bytes as base64 text.
                    MemoryStream ms = new MemoryStream();
                    im.Save(ms, SerializeImageFormat);

                    data = ms.ToArray();
                    writer.WriteString(Convert.ToBase64String(data));
                    writer.WriteEndElement();
                }
            }
        }

        /// <summary>
        /// A null array writes nothing; the bytes are stored as base64 without a name or length.
        /// </summary>
        public static void XMLSerializeFile(XmlWriter writer, byte[] rawFile, String szElementName)
        {
            if (rawFile != null)
            {
                writer.WriteStartElement(szElementName);
                writer.WriteString(Convert.ToBase64String(rawFile));
                writer.WriteEndElement();
            }
        }

        public static Image XMLDeserializeImage(XmlReader r, String elementName)
        {
            return XMLDeserializeImage(r, elementName, null);
        }

        /// <summary>
        /// The reader must already be on elementName. The attName attribute value is stored in the
        /// image's Tag, and Tag becomes an empty string when that attribute is absent or attName is
        /// null.
        /// </summary>
        public static Image XMLDeserializeImage(XmlReader r, String elementName, String attName)
        {
            if (r.Name == elementName)
            {
                string value = string.Empty;

                if (r.HasAttributes)
                {
                    while (r.MoveToNextAttribute())
                    {
                        if (r.Name == attName)
                        {
                            value = r.Value;
                        }
                    }
                }

                string sValue = r.ReadString();

                if (!string.IsNullOrEmpty(sValue))
                {
                    byte[] byteArr = Convert.FromBase64String(sValue);
                    sValue = null;
                    // The base64 text is dropped and a collection forced before the image is
                    // decoded.
                    GC.Collect();
                    // The MemoryStream is left open, which Image.FromStream needs for as long as
                    // the image is used.
                    Image im = Image.FromStream(new MemoryStream(byteArr));
                    im.Tag = value;

                    return im;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns null without reading when the reader is not on elementName; otherwise the
        /// element content is read and the reader moves past the element.
        /// </summary>
        public static byte[] XMLDeserializeFile(XmlReader r, String elementName)
        {
            if (r.Name != elementName)
            {
                return null;
            }
            string sValue = r.ReadElementContentAsString();

            byte[] byteArr = Convert.FromBase64String(sValue);
            
            sValue = null;            
            GC.Collect();
            
            return byteArr;
        }

        /// <summary>
        /// Turns the Tag set by XMLDeserializeImage back into an ID. A null Tag gives -1. An empty
        /// Tag makes Convert.ToInt32 throw, which is logged and also gives -1. A non-string Tag
        /// becomes null through 'as' and converts to 0.
        /// </summary>
        public static int GetIDFromImage(Image im)
        {
            try
            {
                object oid = im.Tag;

                if (oid != null)
                {
                    string strId = oid as string;

                    int id = Convert.ToInt32(strId);

                    return id;
                }
                else
                    return -1;
            }
            catch (Exception exp)
            {
                Log.LogMessage("exam.serializeHelper", LogLevel.Error, "Exception GetIdFromImage error={0}", exp.ToString());
                return -1;
            }
        }

        #endregion

        #region Color Serialisation

        /// <param name="c">item to be serizlised</param>
        /// <param name="szElementName">name of the element to write</param>
        /// <param name="writer">xml writer to use</param>
        public static void XMLSerializeColorAsAttrib(Color c, String szElementName, XmlWriter writer)
        {
            // Only red, green and blue are written, as two hex digits each, so alpha is lost. For
            // example, pure red gives "FF0000".
            StringBuilder sb = new StringBuilder();
            sb.Append(c.R.ToString("X2"));
            sb.Append(c.G.ToString("X2"));
            sb.Append(c.B.ToString("X2"));
            writer.WriteAttributeString(szElementName, sb.ToString());
        }

        /// <param name="ca">item to be serizlised</param>
        /// <param name="szElementName">name of the element to write</param>
        /// <param name="writer">xml writer to use</param>
        public static void XMLSerializeColorArrayAsAttrib(Color[] ca, String szElementName, XmlWriter writer)
        {
            StringBuilder sb = new StringBuilder();

            foreach (Color c in ca)
            {
                if (sb.Length > 0) sb.Append(SerializeHelper.SEP_PROG1);
                sb.Append(c.R.ToString("X2"));
                sb.Append(c.G.ToString("X2"));
                sb.Append(c.B.ToString("X2"));
            }
            writer.WriteAttributeString(szElementName, sb.ToString());
        }

        /// <param name="szValue">The string to convert</param>
        public static Color XMLDeserializeColorFromString(String szValue)
        {
            // "ff" restores full opacity. "FF0000" becomes "ffFF0000", which parses as hex to the
            // negative Int32 -65536, and FromArgb reads that as alpha 255, red 255.
            int i = Int32.Parse("ff" + szValue, System.Globalization.NumberStyles.HexNumber);

            return Color.FromArgb(i);
        }

        /// <param name="szValue">The string to convert</param>
        public static Color[] XMLDeserializeColorArrayFromString(String szValue)
        {
            // The split is on ',', matching SEP_PROG1 on the write side. An empty string gives an
            // empty array instead of a parse error.
            string[] itemList = szValue.Split(',');
            List<Color> colorList = new List<Color>();
            if (szValue.Length == 0)
                return colorList.ToArray();
            int i;
            foreach (string c in itemList)
            {
                i = Int32.Parse("ff" + c, System.Globalization.NumberStyles.HexNumber);

                colorList.Add(Color.FromArgb(i));
            }

            return colorList.ToArray();
        }
        #endregion

        #region Font Tags
        /// <param name="f">font to serialise</param>
        /// <param name="szElementName">Name of the Element</param>
        /// <param name="writer">writer to use</param>
        public static void XMLSerializeFontAsAttrib(Font f, String szElementName, XmlWriter writer)
        {
            // Null is written when the font is null or cannot be converted.
            string sz = FontXmlConverter.ConvertToString(f);

            writer.WriteAttributeString(szElementName, sz);
        }

        public static Font XMLDeserializeFontFromSz(String sz)
        {
            return FontXmlConverter.ConvertToFont(sz);
        }
        #endregion

        #region Homemade Dictionary Serialisation
        /// <summary>
        /// Takes list of points and creates one delimented string
        /// </summary>
        public static string getDelimitedStringFromPointList(List<Point> points)
        {
            // EXTRA SAFEGAURDING
            if (points == null)
                return "";

            // Points are joined as X,Y pairs separated by '^'. For example, (1,2) and (3,4) give
            // "1,2^3,4".
            StringBuilder sb = new StringBuilder();

            foreach (Point point in points)
            {
                if (sb.Length > 0)
                    sb.Append(SEP_PROG2);

                sb.Append(point.X);
                sb.Append(SEP_PROG1);
                sb.Append(point.Y);
            }

            return sb.ToString();
        }

        /// <summary>
        /// Takes string and returns us List of points.
        /// </summary>
        /// <param name="value">Delimited string</param>
        /// <returns>Populated Point list</returns>
        public static List<Point> getPointListFromDelimitedString(string value)
        {
            List<Point> points = new List<Point>();

            if (!String.IsNullOrEmpty(value))
            {
                // Pieces that do not split into exactly two parts are skipped, while non-numeric
                // parts throw from Convert.ToInt32.
                foreach (string pointP in value.Split(SEP_PROG2))
                {
                    string[] point = pointP.Split(SEP_PROG1);
                    if (point.Length == 2)
                    {
                        points.Add(new Point(Convert.ToInt32(point[0]), Convert.ToInt32(point[1])));
                    }
                }
            }

            return points;
        }

        /// <summary>
        /// Takes list of attachments and creates one delimented string
        /// </summary>
        public static string getDelimitedStringFromIntList(List<int> attachments)
        {
            //EXTRA SAFEGUARDING
            if (attachments == null)
                return "";
            // For example, 4, 7 and 9 give "4,7,9"; an empty list gives "".
            StringBuilder sb = new StringBuilder();

            foreach (int att in attachments)
            {
                if (sb.Length > 0)
                    sb.Append(',');

                sb.Append(att);
            }

            return sb.ToString();
        }

        /// <summary>
        /// Takes string and returns us List of attachments.
        /// </summary>
        /// <param name="value">Delimited string</param>
        /// <returns>Populated Int list</returns>
        public static List<int> getIntListFromDelimitedString(string value)
        {
            List<int> options = new List<int>();

            if (!String.IsNullOrEmpty(value))
            {
                foreach (string str in value.Split(SEP_PROG1))
                {
                    // Any non-numeric piece, including the empty one produced by a trailing comma,
                    // throws.
                    options.Add(Convert.ToInt32(str));
                }
            }

            return options;
        }

        public static string getDelimitedStringFromuintList(List<uint> attachments)
        {
            StringBuilder sb = new StringBuilder();

            foreach (uint att in attachments)
            {
                if (sb.Length > 0)
                    sb.Append(',');

                sb.Append(att);
            }

            return sb.ToString();
        }

        /// <summary>
        /// Each pair is written as key, '^', base64 of the UTF-8 value and then ','. For example,
        /// {5:"hi"} gives "5^aGk=,", with a trailing comma after every pair.
        /// </summary>
        public static string getstringFROM_Dct_uint_string(Dictionary<uint, String> value)
        {
            StringBuilder sb = new StringBuilder();

            foreach (KeyValuePair<uint, string> pair in value) 
            {
                sb.Append(pair.Key);
                sb.Append(SEP_PROG2);
                sb.Append(StrToBase64Str(pair.Value));
                sb.Append(SEP_PROG1);
            }

            return sb.ToString();
        }

        /// <summary>
        /// Return from xml string
        /// </summary>
        public static List<Image> getImageList(string value)
        {
            List<Image> images = new List<Image>();

            if (value != null)
            {
                // Only "img" elements are read; the "Images" wrapper written by
                // getImageListAsString is passed over.
                using (XmlReader reader = XmlReader.Create(new StringReader(value)))
                {
                    while (reader.Read())
                    {
                        switch (reader.Name)
                        {
                            case "img":

                                string strImg = reader.ReadString();

                                // Empty content gives zero bytes and adds no image, so the result
                                // list can be shorter than the number of img elements.
                                byte[] bytes = Convert.FromBase64String(strImg);

                                if (bytes.Length > 0)
                                {
                                    Image im = Image.FromStream(new MemoryStream(bytes));

                                    images.Add(im);
                                }

                                break;
                        }
                    }
                }
            }

            return images;
        }

        public static string getImageListAsString(List<Image> lst)
        {
            StringBuilder sb = new StringBuilder();

            var xws = new XmlWriterSettings();
            // Fragment conformance lets the writer go into a StringBuilder without an XML
            // declaration. The output is one "Images" element holding one "img" per image, each
            // containing base64 PNG.
            xws.ConformanceLevel = System.Xml.ConformanceLevel.Fragment;

            using (var writer = XmlWriter.Create(sb, xws))
            {
                writer.WriteStartElement("Images");

                foreach (Image im in lst)
                {
                    writer.WriteStartElement("img");
                    using (MemoryStream ms = new MemoryStream())
                    {
                        im.Save(ms, SerializeImageFormat);
                        writer.WriteValue(Convert.ToBase64String(ms.ToArray()));
                    }
                    writer.WriteEndElement();
                }

                writer.WriteEndElement();
            }
            return sb.ToString();
        }

        public static Dictionary<uint, String> getDCT_uint_string(string value)
        {
            Dictionary<uint, String> pairs = new Dictionary<uint, string>();

            if (value != null)
            {
                // The trailing comma left by getstringFROM_Dct_uint_string yields an empty piece,
                // which is skipped. A repeated key makes Dictionary.Add throw.
                string[] values = value.Split(',');

                foreach (string setText in values)
                {
                    if (!String.IsNullOrEmpty(setText))
                    {
                        string[] strs = setText.Split(SEP_PROG2);
                        uint key = uint.Parse(strs[0]);

                        string sz = Base64StrToString(strs[1]);

                        pairs.Add(key, sz);
                    }
                }
            }

            return pairs;
        }

        public static List<uint> getuintListFromDelimitedString(string value)
        {
            List<uint> options = new List<uint>();

            if (!String.IsNullOrEmpty(value))
            {
                string[] tags = value.Split(',');

                foreach (string str in tags)
                {
                    // uint.Parse throws on negative or empty pieces, so "1,,2" fails.
                    options.Add(uint.Parse(str));
                }
            }

            return options;
        }

        #endregion

        #region PointF - IntArray - PointFArray Attribue Tags
        public static void XMLSerializePointFArray(XmlWriter writer, string szAttributeName, PointF[] value)
        {
            // The separators are the reverse of the Point list format: '^' goes between X and Y
            // and ',' between points. For example, (1.5,2) and (3,4) give "1.5^2,3^4".
            StringBuilder sb = new StringBuilder();

            foreach (PointF arrangement in value)
            {
                if (sb.Length > 0)
                    sb.Append(',');

                // Numbers use the invariant culture, so the decimal separator never clashes with
                // the ',' used to split when reading back.
                sb.Append(arrangement.X.ToString(System.Globalization.CultureInfo.InvariantCulture));
                sb.Append('^');
                sb.Append(arrangement.Y.ToString(System.Globalization.CultureInfo.InvariantCulture));
            }
            writer.WriteAttributeString(szAttributeName, sb.ToString());
        }

        public static void XMLSerializeIntArray(XmlWriter writer, string szAttributeName, int[] value)
        {
            StringBuilder sb = new StringBuilder();

            foreach (int i in value)
            {
                if (sb.Length > 0)
                    sb.Append(',');

                sb.Append(i);
            }

            writer.WriteAttributeString(szAttributeName, sb.ToString());
        }

        /// <summary>
        /// Pieces that are not integers are dropped, not thrown on, so "1,x,3" gives 1 and 3.
        /// </summary>
        public static List<int> XMLDeserializeIntArray(string value)
        {
            List<int> vals = new List<int>();

            string[] col = value.Split(',');
            foreach (string i in col)
            {
                int iOut;
                if (int.TryParse(i, out iOut))
                    vals.Add(iOut);
            }

            return vals;
        }

        public static PointF[] XMLDeserializePointArray(string value)
        {
            List<PointF> points = new List<PointF>();

            // An empty string gives an empty array. Every other piece must contain '^', and
            // numbers are parsed with the invariant culture to match the writer.
            if (value.Length == 0)
                return points.ToArray();

            string[] arrangements = value.Split(',');
            foreach (string a in arrangements)
            {
                string[] isplit = a.Split('^');
                points.Add(new PointF((float)Convert.ToDouble(isplit[0], System.Globalization.CultureInfo.InvariantCulture), (float)Convert.ToDouble(isplit[1], System.Globalization.CultureInfo.InvariantCulture)));
            }

            return points.ToArray();
        }
        #endregion

        /// <summary>
        /// encodes the string to Base64
        /// </summary>
        /// <param name="str">string to encode</param>
        /// <returns>returns the string into its base64 version.</returns>
        public static String StrToBase64Str(String str)
        {
            // The string is encoded as UTF-8 before conversion. For example, "hi" gives "aGk=".
            System.Text.UTF8Encoding enc = new System.Text.UTF8Encoding();

            return Convert.ToBase64String(enc.GetBytes(str));
        }

        /// <summary>
        /// The value is base64 text, not an escaped string, so the reader must pass it through
        /// Base64StrToString.
        /// </summary>
        public static void XmlEncodeThenSerializeStringToAttrib(String attName, String szValue, XmlWriter writer)
        {
            writer.WriteAttributeString(attName, StrToBase64Str(szValue));
        }

        /// <summary>
        /// Deserializes the string from Base64
        /// </summary>
        /// <param name="B64Str">Base64 String</param>
        /// <returns>Returns the original string</returns>
        public static String Base64StrToString(String B64Str)
        {
            // Debug code!
            StringBuilder sbB64 = new StringBuilder();
            // Each character code is listed, comma-separated, for the log message below.
            System.CharEnumerator ce = B64Str.GetEnumerator();
            while (ce.MoveNext())
            {
                sbB64.Append(((int)ce.Current).ToString());
                sbB64.Append(",");
            }

            // This line reaches a file only if the config has a category matching "exam.serilize"
            // with Comms enabled.
            Log.LogMessage("exam.serilize", LogLevel.Comms,
                       "str from B64Str={0} Length = {1} raw = {2}",
                       B64Str,
                       B64Str.Length,
                       sbB64.ToString()
                       );

            var enc = new System.Text.UTF8Encoding();

            // The input must be valid base64 of UTF-8 bytes; otherwise Convert.FromBase64String
            // throws to the caller.
            return enc.GetString(Convert.FromBase64String(B64Str));
        }

    }

    public static class FontXmlConverter
    {
        public static string ConvertToString(Font font)
        {
            try
            {
                if (font != null)
                {
                    // The framework's Font TypeConverter is used, so the string layout is whatever
                    // that converter produces and accepts.
                    System.ComponentModel.TypeConverter converter = System.ComponentModel.TypeDescriptor.GetConverter(typeof(Font));
                    return converter.ConvertToString(font);
                }
                else return null;
            }
            catch (Exception exp)
            {
                Log.LogMessage("exam.serializeHelper.FontConverter", LogLevel.Error, "Exception converToString error={0}", exp.ToString());
            }
            return null;
        }

        public static Font ConvertToFont(string fontString)
        {
            try
            {
                System.ComponentModel.TypeConverter converter = System.ComponentModel.TypeDescriptor.GetConverter(typeof(Font));
                return (Font)converter.ConvertFromString(fontString);
            }
            catch (Exception exp)
            {
                // Any conversion failure is logged as an Error, which also goes to the critical
                // error file, and the caller receives null.
                Log.LogMessage("exam.serializeHelper.FontConverter", LogLevel.Error, "Exception ConvertToFont error={0}", exp.ToString());
            }
            return null;
        }
    }

}
