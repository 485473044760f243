/*
 * Scores a free-text answer by keyword matching. correctKeywords holds the keywords set by the
 * author and UserText holds the student's text. markExam counts the keywords that appear in the
 * text as whole, whitespace-delimited words. Validation requires at least one keyword unless
 * marking is deferred. XmlSerialize writes the settings, the comma-joined keywords and the student
 * attributes on a single Essay element, and the two loaders read them back from any Essay element
 * they meet while walking the reader.
 */
using examdata.client.examProperties.utils;
using examdata.client.stores;
using examdata.client.utils;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
namespace examdata.client.examProperties.answers
{
    public class Essay : AnswerDetail
    {
        public const string XML_ClassTag = "Essay";

        /// <summary>
        /// Kept free of duplicates by addCorrectAnswer; the loader adds to it without that check.
        /// </summary>
        private List<String> correctKeywords = new List<string>();

        public bool IgnoreCaseInKeywords { get; set; }
        public string UserText { get; set; }

        /// <summary>
        /// Turns off the background image, makes keyword matching case-insensitive by default and
        /// starts with empty user text, all before SetDefaults runs.
        /// </summary>
        public Essay(IExamMassStore p_massStore) : base(p_massStore) 
        {
            implementsBackgroundImage = false;
            this.IgnoreCaseInKeywords = true;
            this.UserText = string.Empty;
            SetDefaults();
        }

        internal override ValidateResult Validate()
        {
            // No keywords means nothing to mark against, unless marking is deferred.
            if (!MarkLater && this.correctKeywords.Count == 0) return ValidateResult.MissingCorrectAnswer;
            return ValidateResult.Good;
        }
       
        /// <summary>
        /// adds keywords to be searched for in answer. Remeber the case when adding (use IgnoreCase in
        /// markExam to ignore it 
        /// </summary>
        /// <param name="answer"></param>
        public void addCorrectAnswer(String answer)
        {
            // The duplicate check is case-sensitive, so "Cat" and "cat" are both stored.
            if (!correctKeywords.Contains(answer)) correctKeywords.Add(answer);
        }
        /// <summary>
        /// Returns the list itself; additions made through it bypass the duplicate check.
        /// </summary>
        public List<string> CorrectAnswers { get { return correctKeywords;} } 
        public void removeCorrectAnswer(String answer)
        {
            correctKeywords.Remove(answer);
        }

        protected override int markExam()
        {
            if (this.MarkLater) return -2;

            int markedCt = 0;                       
                foreach (String str in this.correctKeywords)
                {
                    // The keyword is escaped so its regex characters match literally. It must be
                    // preceded by whitespace or the start of the text and followed by whitespace
                    // or the end. So "cat" matches "a cat sat" but not "cats" or "cat.", and each
                    // keyword counts once however often it appears.
                    String sToMatch = String.Format(@"(?<=\s|^){0}(?=\s|$)", Regex.Escape(str));
                    if (Regex.IsMatch(this.UserText, sToMatch, this.IgnoreCaseInKeywords ? RegexOptions.IgnoreCase : RegexOptions.None))                        
                    {
                        markedCt++;
                    }
                }

            // MarksPerItem 0 is all or nothing, and the markedCt != 0 test gives 0 when no
            // keywords exist. Otherwise two of three keywords with 2 per item scores 4.
            if (MarksPerItem == 0)
            {
                if ((markedCt != 0 && markedCt == correctKeywords.Count)) return 1;
                else return 0;
            }
            else
                return markedCt * this.MarksPerItem;
        }
        /// <summary>
        /// The maximum depends on the keyword count and MarksPerItem only.
        /// </summary>
        public override int maxMarks()
        {
            return AnswerUtils.maxMarks(this.correctKeywords.Count, this.MarksPerItem);
        }
        #region Xml Functions

        public override void GenerateXmlStudent(XmlWriter writer) //used but not part of imperoserializeable interface
        {
            // -1 and -2, the blank and deferred results, are not written.
            if (_mark != -1 && _mark != -2) writer.WriteAttributeString(XML_Mark, _mark + "");
            // The raw user text is written as an attribute value; XmlWriter escapes it.
            writer.WriteAttributeString(XML_UserTag, this.UserText);
        }
        /// <summary>
        /// Reads Mark and user text from any Essay element met before the reader ends;
        /// MoveToElement leaves the attributes so the next Read can advance.
        /// </summary>
        public override void PopulateFromXmlStudent(XmlReader reader)// ITaltetraSerializer
        {
            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                        {
                            if (!reader.HasAttributes) break;
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_Mark:
                                        {
                                            setMark(Convert.ToInt32(reader.Value));
                                            break;
                                        }
                                    case XML_UserTag:
                                        {
                                            UserText = reader.Value;
                                            break;
                                        }
                                }
                            }
                            reader.MoveToElement();
                            break;
                        }
                }
            } while (reader.Read());
        }

        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_MarkLaterTag, _markLater + "");
            writer.WriteAttributeString(XML_MarksPerItemTag, _marksPerItem + "");
            writer.WriteAttributeString(XML_TimeAllowedTag, TimeAllowed + "");
            writer.WriteAttributeString(XML_MinSizeTag, MinSize.Width + "," + MinSize.Height);
            SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, XML_ForeColor, writer);

            // The Correct attribute is written only when keywords exist.
            if (this.correctKeywords != null && this.correctKeywords.Count > 0)
            {
                StringBuilder buf = new StringBuilder();
                foreach (String str in this.correctKeywords)
                {
                    if (buf.Length > 0) buf.Append(',');
                    buf.Append(str);
                }
                writer.WriteAttributeString(XML_CorrectTag, buf.ToString());
            }
            // Student attributes share this element, so the mark and text are written before the
            // element closes.
            GenerateXmlStudent(writer);
            writer.WriteEndElement();
        }
        /// <summary>
        /// Reads settings, mark, user text and keywords from Essay elements. Keywords are split on
        /// commas ("red,blue" gives two) and added to whatever the list already holds.
        /// </summary>
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                        {
                            if (!reader.HasAttributes) break;
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_MarkLaterTag:
                                        {
                                            _markLater = Convert.ToBoolean(reader.Value);
                                            break;
                                        }
                                    case XML_Mark:
                                        {
                                            setMark(Convert.ToInt32(reader.Value));
                                            break;
                                        }
                                    case XML_MarksPerItemTag:
                                        {
                                            _marksPerItem = Convert.ToInt32(reader.Value);
                                            break;
                                        }
                                    case XML_TimeAllowedTag:
                                        {
                                            TimeAllowed = Convert.ToInt32(reader.Value);
                                            break;
                                        }
                                    case XML_MinSizeTag:
                                        {
                                            string[] size = reader.Value.Split(',');
                                            if (size.Length > 1)
                                                MinSize = new Size(Convert.ToInt32(size[0]), Convert.ToInt32(size[1]));
                                            break;
                                        }
                                    case XML_UserTag:
                                        {
                                            UserText = reader.Value;
                                            break;
                                        }
                                    case XML_CorrectTag:
                                        {
                                            this.correctKeywords.AddRange(reader.Value.Split(','));
                                            break;
                                        }
                                }
                            }
                            // Returns the reader from the attribute list to the element before the
                            // outer Read moves on.
                            reader.MoveToElement();
                            break;
                        }
                }
            } while (reader.Read());
        }

        #endregion



        /// <summary>
        /// Builds a new Essay on the same mass store and copies settings, keywords (via
        /// StaticValues.DeepCopy), matching mode, user text and appearance.
        /// </summary>
        public override Object Clone()
        {
            Essay result = new Essay(this.massStore);
            result._mark = _mark;
            result._markLater = _markLater;
            result._marksPerItem = _marksPerItem;
            result.correctKeywords  = StaticValues.DeepCopy<string>(this.correctKeywords);
            result.IgnoreCaseInKeywords = this.IgnoreCaseInKeywords;
            result.UserText = this.UserText;
            result.BackColor = this.BackColor;
            result.background = this.background;
            result.FontFamily = this.FontFamily;
            result.FontSize = this.FontSize;
            result.ForeColor = this.ForeColor;
            result.implementsBackgroundImage = this.implementsBackgroundImage;
            result.MinSize = this.MinSize;
            result.TimeAllowed = this.TimeAllowed;
            return result;
        }


        
    }
}
