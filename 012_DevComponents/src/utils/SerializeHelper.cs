namespace utils
{
    using System;
    using System.IO;
    using System.Text;
    using System.Xml;
    using System.Drawing;
    using System.Collections.Generic;
    using System.Drawing.Imaging;

    /// <summary>
    /// 
    /// This class is a public static library of helper functions that are used when serilazing and deserializing
    /// TaltetraOfflineTest classes in an XML format.
    /// 
    /// Developers of IOT classes need to use these helper functions to serilaze the class.
    /// 
    /// </summary>
    public static class SerializeHelper
    {
        public const char SEP_PROG1 = ',';
        public const char SEP_PROG2 = '^';
        public const char SEP_USER1_B64 = '\u001E';
        public const char SEP_USER2_B64 = '©';
        public const char SEP_COMMAND = '@';


        /// <summary>
        /// 
        /// This method will deserialize an object passed.  The object must implement the ITaltetraSerlizer interface.
        /// 
        /// It will create an XMLReader that will be passed to the object's PopulateFromXmlReader Method.  
        /// 
        /// </summary>
        /// <param name="ansXML"></param>
        /// <param name="itemToPopulate"></param>
        /// <returns></returns>
        public static XmlTextReader populateFromXML(String ansXML, ITaltetraSerializer itemToPopulate)
        {
            StringReader ans2StrReader = new StringReader(ansXML);
            XmlTextReader reader = new XmlTextReader(ans2StrReader);
            reader.XmlResolver = null;
            itemToPopulate.PopulateFromXmlSerializer(reader);
            reader.Close();
            ans2StrReader.Close();
            reader = null;
            ans2StrReader = null;
            return reader;
        }

        /// <summary>
        /// 
        /// This method will serialize an object passed.  The object must implement the ITaltetraSerlizer interface.
        /// 
        /// It will create an XMLWriter that will be passed to the object`s XmlSerialize Method.  
        /// </summary>
        /// <param name="itemToGenerateFrom"></param>
        /// <returns></returns>
        public static string generateXMLStr(ITaltetraSerializer itemToGenerateFrom)
        {
            StringWriter ansStrWriter = new StringWriter();
            XmlTextWriter answerWriter = new XmlTextWriter(ansStrWriter);
            itemToGenerateFrom.XmlSerialize(answerWriter);
            answerWriter.Close();
            String ansXML = ansStrWriter.ToString();
            ansStrWriter.Close();
            answerWriter = null;
            ansStrWriter = null;
            return ansXML;
        }

        // tell our serializer its an png format
        public static readonly ImageFormat SerializeImageFormat = ImageFormat.Png;

        /// <summary>
        /// 
        /// Method used to convert an Image in Base64 String format to be used in XML Serializing.
        /// 
        /// This method assumes no Attribute tag is required for the image being serialized
        /// 
        /// </summary>
        /// <param name="writer"></param>
        /// <param name="im"></param>
        /// <param name="szElementName"></param>
        public static void XMLSerializeImage(XmlWriter writer,Image im, String szElementName)
        {
            XMLSerializeImage(writer, im, szElementName, null,null);
        }

        /// <summary>
        /// 
        /// Method used to convert an Image in Base64 String format to be used in XML Serializing.
        /// 
        /// This method assumes that the image must have an attribute tag with an attribute value passed.
        /// 
        /// </summary>
        /// <param name="writer"></param>
        /// <param name="im"></param>
        /// <param name="szElementName"></param>
        public static void XMLSerializeImage(XmlWriter writer, Image im, String szElementName,String attName, String szName)
        {
            if (im != null)
            {
                writer.WriteStartElement(szElementName);
                if(!String.IsNullOrEmpty(szName))
                    writer.WriteAttributeString(attName, szName ?? "");
                MemoryStream ms = new MemoryStream();
                // save to stream
                im.Save(ms, SerializeImageFormat);
                byte[] imBytes = ms.ToArray();
                writer.WriteString(Convert.ToBase64String(imBytes));
                writer.WriteEndElement();
            }
        }
        /// <summary>
        /// 
        /// This method will deserialize an Image from XML format - the image in base64 will be converted back into an Image object.
        /// 
        /// It is assumed that the image does not have an attribute tag value.
        /// 
        /// </summary>
        /// <param name="r"></param>
        /// <param name="elementName"></param>
        /// <returns></returns>
        public static Image XMLDeserializeImage(XmlReader r, String elementName)
        {
            return XMLDeserializeImage(r, elementName, null);
        }
        /// <summary>
        /// 
        /// This method will deserialize an Image from XML format - the image in base64 will be converted back into an Image object.
        /// 
        /// It is assumed that the image has an attribute tag value.
        /// 
        /// </summary>
        /// <param name="r"></param>
        /// <param name="elementName"></param>
        /// <param name="attName"></param> 
        /// <returns></returns>
        public static Image XMLDeserializeImage(XmlReader r, String elementName, String attName)
        {
            {
                if (r.Name == elementName)
                {
                    String szSquestionID = String.Empty;
                    if (r.HasAttributes)
                    {
                        while (r.MoveToNextAttribute())
                        {
                            if (r.Name == attName)
                            {
                                szSquestionID = r.Value;
                            }
                        }
                    }
                    String base64Image = r.ReadString();
                    if (!String.IsNullOrEmpty(base64Image))
                    {
                        byte[] temp1 = Convert.FromBase64String(base64Image);
                        base64Image = null;
                        GC.Collect();
                        Image d = Image.FromStream(new MemoryStream(temp1));
                        d.Tag = szSquestionID;
                        return d;
                    }
                }
                return null;
            }
        }


        public static void XMLSerializeFile(XmlWriter writer,byte[] rawFile, String szElementName)
        {
            if (rawFile != null)
            {
                writer.WriteStartElement(szElementName);
                writer.WriteString(Convert.ToBase64String(rawFile));
                writer.WriteEndElement();
            }
        }

        public static byte[] XMLDeserializeFile(XmlReader r, String elementName)
        {
            if (r.Name == elementName)
            {
                String base64Image = r.ReadElementContentAsString();
                byte[] temp1 = Convert.FromBase64String(base64Image);
                base64Image = null;
                GC.Collect();
                return temp1;
            }
            return null;
        }

        /// <summary>
        /// 
        /// This method will deserialize the tag value from the attribute that must have been passed when the 
        /// Image was serialized.
        /// 
        /// </summary>
        /// <param name="im"></param>
        /// <returns></returns>
        public static int GetIDFromImage(Image im)
        {
            try
            {
                object tag = im.Tag;
                if (tag!=null)
                {
                    String szTag = tag as String;
                    return Convert.ToInt32(szTag);
                }
                return -1;
            }
            catch (Exception e)
            {
                Log.LogMessage("exam.serializeHelper", LogLevel.Error, "Exception GetIdFromImage error={0}", e.ToString());
                return -1;
            }
        }


        /// <summary>
        /// Place a color as an attribute in the set. Name of attribute is the string.
        /// </summary>
        public static void XMLSerializeColorAsAttrib(Color c, String szElementName, XmlWriter writer)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(c.R.ToString("X2"));
            sb.Append(c.G.ToString("X2"));
            sb.Append(c.B.ToString("X2"));
            writer.WriteAttributeString(szElementName, sb.ToString());
        }
        /// <summary>
        /// 
        /// Method to seralize a list of Color structures into a NodeName with a node value separated by commas as an attribute.
        /// 
        /// </summary>
        /// <param name="ca"></param>
        /// <param name="szElementName"></param>
        /// <param name="writer"></param>
        public static void XMLSerializeColorArrayAsAttrib(Color[] ca, String szElementName, XmlWriter writer)
        {
            StringBuilder sb = new StringBuilder();
            foreach (Color c in ca)
            {
                if (sb.Length > 0)
                    sb.Append(SEP_PROG1);
                sb.Append(c.R.ToString("X2"));
                sb.Append(c.G.ToString("X2"));
                sb.Append(c.B.ToString("X2"));
            }
            writer.WriteAttributeString(szElementName, sb.ToString());
        }

        /// <summary>
        /// Read a color from its hex string.
        /// </summary>
        public static Color XMLDeserializeColorFromString(String szValue)
        {
            int color = int.Parse("ff" + szValue, System.Globalization.NumberStyles.HexNumber);
            return Color.FromArgb(color);
        }
        /// <summary>
        /// 
        /// Method to deserialize a list of colors into an array of Colors separated by commas.
        /// 
        /// </summary>
        /// <param name="szValue"></param>
        /// <returns></returns>
        public static Color[] XMLDeserializeColorArrayFromString(String szValue)
        {
            string[] s = szValue.Split(SEP_PROG1);
            List<Color> cs = new List<Color>();
            foreach (string s1 in s)
            {
                int color = int.Parse("ff" + s1, System.Globalization.NumberStyles.HexNumber);
                cs.Add(Color.FromArgb(color));
            }
            return cs.ToArray();
        }

        /// <summary>
        /// 
        /// This method will serialize a Font attribute in XML format. The attribute will be added to the current element being 
        /// serialized.
        /// 
        /// </summary>
        /// <param name="f"></param>
        /// <param name="szElementName"></param>
        /// <param name="writer"></param>
        public static void XMLSerializeFontAsAttrib(Font f, String szElementName, XmlWriter writer)
        {
            String szFont = FontXmlConverter.ConvertToString(f);
            writer.WriteAttributeString(szElementName, szFont);
        }


        /// <summary>
        /// 
        /// This method will deserialize a Font from an XML string
        /// 
        /// </summary>
        /// <param name="sz"></param>
        /// <returns></returns>
        public static Font XMLDeserializeFontFromSz(String sz)
        {
            return FontXmlConverter.ConvertToFont(sz);
        }
       
        /// <summary>
        /// 
        /// This method will serialize a list of Points as an XML string - the list will be delimited by a SEP_PROG2 character and the
        /// x and y points will be delimited by a SEP_PROG1 character.
        /// 
        /// </summary>
        /// <param name="points"></param>
        /// <returns></returns>
        public static String getDelimitedStringFromPointList(List<Point> points)
        {
            if (points == null)
                return "";
            StringBuilder writer = new StringBuilder();
            foreach (Point a in points)
            {
                if (writer.Length > 0)
                    writer.Append(SEP_PROG2);
                writer.Append(a.X);
    
                writer.Append(SEP_PROG1);
                writer.Append(a.Y);
            }
            return writer.ToString();
        }

        /// <summary>
        /// 
        /// This method will deserialize a list of Points from an XML string.
        /// 
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static List<Point> getPointListFromDelimitedString(String value)
        {
            List<Point> points = new List<Point>();
            if (!String.IsNullOrEmpty(value))
            {
                String[] pointStrings = value.Split(SEP_PROG2);
                foreach (String pair in pointStrings)
                {
                    string[] pt = pair.Split(SEP_PROG1);
                    if (pt.Length == 2)
                    {
                        points.Add(new Point(Convert.ToInt32(pt[0]), Convert.ToInt32(pt[1])));
                    }
                }
            }
            return points;
        }
        
        /// <summary>
        /// 
        /// This method will serialize a list of Integers as an XML string - the list will be delimited by a SEP_PROG1 character.
        /// 
        /// </summary>
        /// <param name="attachments"></param>
        /// <returns></returns>
        public static String getDelimitedStringFromIntList(List<int> attachments)
        {
            if (attachments == null)
                return "";
            StringBuilder writer = new StringBuilder();
            foreach (int a in attachments)
            {
                if (writer.Length > 0)
                    writer.Append(SEP_PROG1);
                writer.Append(a);
            }
            return writer.ToString();
        }

        /// <summary>
        /// 
        /// This method will deserialize a list of Integers from an XML string.
        /// 
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static List<int> getIntListFromDelimitedString(String value)
        {
            List<int> points = new List<int>();
            if (!String.IsNullOrEmpty(value))
            {
                String[] attachmentStrings = value.Split(SEP_PROG1);
                foreach (var pair in attachmentStrings)
                {
                    points.Add(Convert.ToInt32(pair));
                }
            }
            return points;
        }
         /// <summary>
        /// 
        /// This method will serialize a list of unsigned integers as an XML string - the list will be delimited by a SEP_PROG1 character.
        /// 
        /// </summary>
        /// <param name="attachments"></param>
        /// <returns></returns>
        public static String getDelimitedStringFromuintList(List<uint> attachments)
        {
            StringBuilder writer = new StringBuilder();
            foreach (uint a in attachments)
            {
                if (writer.Length > 0)
                    writer.Append(SEP_PROG1);
                writer.Append(a);
            }
            return writer.ToString();
        }

        public static String getstringFROM_Dct_uint_string(Dictionary<uint,string> value)
        {
            StringBuilder writer = new StringBuilder();
            foreach (KeyValuePair<uint,string> pair in value)
            {
                writer.Append(pair.Key);
                writer.Append(SEP_PROG2);
                writer.Append(StrToBase64Str(pair.Value));
                writer.Append(SEP_PROG1);
            }
            return writer.ToString();
        }
        /// <summary>
        /// 
        /// This method will deserialize a List of Images from a string format - 
        /// 
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static List<Image> getImageList(String value)
        {
            List<Image> imgs = new List<Image>();
            if (value != null)
            {
                using (XmlReader reader = XmlReader.Create(new StringReader(value)))
                {
                    while (reader.Read())
                    {
                        switch (reader.Name)
                        {
                            case "img":
                                {
                                    String base64Image = reader.ReadString();
                                    byte[] temp1 = Convert.FromBase64String(base64Image);
                                    if (temp1.Length > 0)
                                    {
                                        Image img = Image.FromStream(new MemoryStream(temp1));
                                        imgs.Add(img);
                                    }

                                }
                                break;
                        }
                    }
                }
            }
            return imgs;
        }

        /// <summary>
        /// 
        /// This method serializes a List of Images to a string format. 
        /// 
        /// </summary>
        /// <param name="lst"></param>
        /// <returns></returns>
        public static String getImageListAsString(List<Image> lst)
        {
            StringBuilder builder = new StringBuilder();
            XmlWriterSettings settings = new XmlWriterSettings();
            settings.ConformanceLevel = ConformanceLevel.Fragment;
            using (XmlWriter writer = XmlWriter.Create(builder, settings))
            {
                writer.WriteStartElement("Images");
                foreach (Image im in lst)
                {
                    writer.WriteStartElement("img");
                    using (MemoryStream ms = new MemoryStream())
                    {
                        im.Save(ms, SerializeImageFormat);
                        writer.WriteValue(Convert.ToBase64String(ms.GetBuffer()));
                    }
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }
            return builder.ToString();

        }

        public static Dictionary<uint, string> getDCT_uint_string(string value)
        {
            var dct = new Dictionary<uint, string>();
            if (value != null)
            {
                string[] i_ss = value.Split(SEP_PROG1);
                foreach (string s in i_ss)
                {
                    if (!string.IsNullOrEmpty(s))
                    {
                        string[] p = s.Split(SEP_PROG2);
                        uint id = uint.Parse(p[0]);
                        string valu = Base64StrToString(p[1]);
                        dct.Add(id, valu);
                    }
                }
            }
            return dct;
        }


        /// <summary>
        /// 
        /// This method will deserialize a list of Integers from an XML string.
        /// 
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static List<uint> getuintListFromDelimitedString(String value)
        {
            List<uint> points = new List<uint>();
            if (!String.IsNullOrEmpty(value))
            {
                String[] attachmentStrings = value.Split(SEP_PROG1);
                foreach (var pair in attachmentStrings)
                {
                    points.Add(uint.Parse(pair));
                }
            }
            return points;
        }

        public static void XMLSerializePointFArray(XmlWriter writer, String szAttributeName, PointF[] value)
        {
            StringBuilder writerSB = new StringBuilder();

            foreach (PointF pt in value)
            {
                if (writerSB.Length > 0)
                    writerSB.Append(SEP_PROG1);
                writerSB.Append(pt.X.ToString(System.Globalization.CultureInfo.InvariantCulture));
                writerSB.Append(SEP_PROG2);
                writerSB.Append(pt.Y.ToString(System.Globalization.CultureInfo.InvariantCulture));
            }
            writer.WriteAttributeString(szAttributeName, writerSB.ToString());
        }

        public static void XMLSerializeIntArray(XmlWriter writer, String szAttributeName, int[] value)
        {
            StringBuilder writerSB = new StringBuilder();

            foreach (int pt in value)
            {
                if (writerSB.Length > 0)
                    writerSB.Append(SEP_PROG1);
                writerSB.Append(pt);
            }
            writer.WriteAttributeString(szAttributeName, writerSB.ToString());
        }

        public static List<int> XMLDeserializeIntArray(String value)
        {
            List<int> points = new List<int>();
            String[] attachmentStrings = value.Split(SEP_PROG1);
            foreach (var pair in attachmentStrings)
            {
                int i;
                if (int.TryParse(pair,out i))
                    points.Add(i);
            }
            return points;
        }
        public static PointF[] XMLDeserializePointArray(String value)
        {
            List<PointF> points = new List<PointF>();
            String[] attachmentStrings = value.Split(SEP_PROG1);
            foreach (var pair in attachmentStrings)
            {
                string[] pt = pair.Split(SEP_PROG2);
                points.Add(new PointF((float)Convert.ToDouble(pt[0], System.Globalization.CultureInfo.InvariantCulture), (float)Convert.ToDouble(pt[1], System.Globalization.CultureInfo.InvariantCulture)));
            }
            return points.ToArray();
        }
        public static String StrToBase64Str(String str)
        {

            UTF8Encoding encoding = new UTF8Encoding();
            return Convert.ToBase64String(encoding.GetBytes(str));
        }

        public static void XmlEncodeThenSerializeStringToAttrib(String attName,String szValue,XmlWriter writer)
        {
            writer.WriteAttributeString(attName, StrToBase64Str(szValue));
        }


        public static String Base64StrToString(string B64Str)
        {
            StringBuilder sb = new StringBuilder();
            
            CharEnumerator en = B64Str.GetEnumerator();
            while (en.MoveNext())
            {
                sb.Append((int)en.Current);
                sb.Append(",");
            }
            Log.LogMessage("exam.serilize",LogLevel.Debug, "str from B64Str={0} Length = {1} raw = {2}", B64Str, B64Str.Length,sb.ToString());

            UTF8Encoding encoding = new UTF8Encoding();
            return encoding.GetString(Convert.FromBase64String(B64Str));
        }
    }
}
