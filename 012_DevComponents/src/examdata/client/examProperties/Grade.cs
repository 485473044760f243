/*
 * Grade stores a named, inclusive mark range and tests single marks against it. CompareTo orders
 * grades by range so that GradingScheme can sort its list. XmlSerialize writes the grade as one
 * element with Name, High and Low attributes, and PopulateFromXmlSerializer reads those attributes
 * back in any order.
 */
using System;
using System.Xml;

namespace examdata.client.examProperties
{
    [Serializable()]
    public class Grade : IComparable, utils.ITaltetraSerializer
    {
        public const string XML_ClassTag = "Grade";
        public const string XML_NameTag = "Name";
        public const string XML_LowTag = "Low";
        public const string XML_HighTag = "High";

        public int markLow = 0;
        public int markHigh = 0;

        private String gradeName;

        public Grade(String GradeName, int LowMark, int HighMark)
        {
            gradeName = GradeName;
            // Equal bounds are allowed, so a 50-50 grade covers one mark; only a low bound above
            // the high bound throws.
            if (LowMark > HighMark)
            {
                throw new Exception("The values passed for this grade don't make sense.");
            }
            markHigh = HighMark;
            markLow = LowMark;
        }

        public Grade()
        {
        }
        public bool IsWithinGrade(int mark)
        {
            // Both bounds are inclusive: a 40-49 grade accepts 40 and 49 but rejects 50.
            if ((mark >= markLow) && (mark <= markHigh))
            {
                return true;
            }
            return false;
        }

        public String GradeName
        {
            get { return gradeName; }
            set { gradeName = value; }
        }

        #region IComparable Members

        public int CompareTo(object obj)
        {
            Grade aGrade = obj as Grade;
            if (aGrade != null)
            {
                // Grades compare equal only when both bounds match.
                if (aGrade.markLow == markLow && aGrade.markHigh == markHigh)
                {
                    return 0;
                }
                // With this as 50-59 and the other as 40-49, 49 < 50 gives 1. With the two
                // swapped, 59 < 40 is false, giving -1. Overlapping but unequal ranges give -1 in
                // both directions.
                if (aGrade.markHigh < this.markLow)
                {
                    return 1;
                }
                return -1;
            }
            else
            {
                throw new InvalidCastException("obj is not of type Grade");
            }
        }

        #endregion

        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_NameTag, gradeName);
            writer.WriteAttributeString(XML_HighTag, markHigh.ToString());
            writer.WriteAttributeString(XML_LowTag, markLow.ToString());
            writer.WriteEndElement();
        }


        /// <summary>
        /// Assumes that the reader is not currently attached to any
        /// </summary>
        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            // The loop reads to the end of the reader, so each Grade element it meets overwrites
            // the fields. GradingScheme passes ReadSubtree(), which holds only one grade.
            while (reader.Read())
            {
                if (reader.Name.Equals(XML_ClassTag))
                {
                    //there was a node now we need to read my attributes!
                    if (reader.HasAttributes)
                    {
                        while (reader.MoveToNextAttribute())
                        {
                            string attName = reader.Name;
                            switch (attName)
                            {
                                case XML_NameTag:
                                    this.gradeName = reader.Value;
                                    break;
                                case XML_HighTag:
                                    // Convert.ToInt32 throws on text that is not a whole number.
                                    this.markHigh = Convert.ToInt32(reader.Value);
                                    break;
                                case XML_LowTag:
                                    this.markLow = Convert.ToInt32(reader.Value);
                                    break;
                            }
                        }
                    }
                }
            }
        }
    }
}
