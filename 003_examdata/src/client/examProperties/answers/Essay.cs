/*
 * Scores a free-text answer by counting how many configured keywords appear in the student's text
 * as whole whitespace-separated tokens. correctKeywords is filled by the editing methods or by
 * PopulateFromXmlSerializer, UserText holds the student's text, and markExam turns the match count
 * into marks unless MarkLater defers marking. XmlSerialize writes the settings, the keywords as
 * one comma-joined attribute, and the student's mark and text; PopulateFromXmlStudent reads back
 * only the mark and text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using stores;
using System.Drawing;
using utils;
using System.Xml;

namespace examdata.client.examProperties.answers {
    public class Essay : AnswerDetail {
        #region XML Tag Values

        public const string XML_ClassTag = "Essay";

        #endregion


        /// <summary>
        /// Each keyword is matched separately and scores on its own in markExam.
        /// </summary>
        List<string> correctKeywords = new List<string>();

        /// <summary>
        /// Set to true by the constructor, so matching ignores case unless it is turned off.
        /// </summary>
        public bool IgnoreCaseInKeywords { get; set; }
        public string UserText { get; set; }

        public Essay(IExamMassStore p_massStore)
            : base(p_massStore) {
            // No background image is used; XmlSerialize writes no background attribute for this
            // type.
            implementsBackgroundImage = false;
            IgnoreCaseInKeywords = true;
            UserText = string.Empty;
            SetDefaults();
        }

        internal override ValidateResult Validate() {
            // Without keywords there would be nothing to mark against, so this is an error unless
            // marking is deferred.
            if (!MarkLater && correctKeywords.Count == 0) { return ValidateResult.MissingCorrectAnswer; }
            return ValidateResult.Good;
        }

        /// <summary>
        /// Duplicates are dropped by exact, case-sensitive comparison, so "Cat" and "cat" can both
        /// be stored.
        /// </summary>
        public void addCorrectAnswer(string answer) { if (!correctKeywords.Contains(answer)) { correctKeywords.Add(answer); } }
        /// <summary>
        /// Returns the live list, so callers can change the keywords directly.
        /// </summary>
        public List<String> CorrectAnswers { get { return correctKeywords; } }
        public void removeCorrectAnswer(string answer) { correctKeywords.Remove(answer); }

        protected override int markExam() {
            if (MarkLater) { return StaticValues.MARK_NEEDSMARKING; }
            int newMarks = 0;
            foreach (string item in correctKeywords) {
                // The keyword is escaped so it matches literally, and the lookarounds require
                // whitespace or the text edge on both sides. "cat" matches in "the cat sat" but
                // not in "the cat." or "concat". A keyword with a space, such as "red fox",
                // matches as a phrase.
                string pattern = String.Format(@"(?<=\s|^){0}(?=\s|$)", Regex.Escape(item));
                if (Regex.IsMatch(UserText, pattern, (IgnoreCaseInKeywords) ? RegexOptions.IgnoreCase : RegexOptions.None)) { ++newMarks; }
            }
            // All-needed mode gives 1 only when every keyword is found. With two keywords and one
            // found, the result is 0; an empty keyword list also gives 0.
            if (MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED) { return (newMarks != 0 && newMarks == correctKeywords.Count) ? 1 : 0; }
            // Example: with 3 keywords, 2 found, and MarksPerItem 2, the result is 4.
            return newMarks * MarksPerItem;
        }

        public override int maxMarks() { return AnswerUtils.maxMarks(correctKeywords.Count, MarksPerItem); }

        #region XML Serialization

        public override void GenerateXmlStudent(XmlWriter writer) {
            // A mark is written only when it is a real score; the student's text is written as a
            // plain attribute.
            if (_mark != StaticValues.MARK_UNANSWERED && _mark != StaticValues.MARK_NEEDSMARKING) { writer.WriteAttributeString(XML_Mark, "" + _mark); }
            writer.WriteAttributeString(XML_UserTag, UserText);
        }

        public override void PopulateFromXmlStudent(XmlReader reader) {
            do {
                switch (reader.Name) {
                    case XML_ClassTag:
                        if (reader.HasAttributes) {
                            while (reader.MoveToNextAttribute()) {
                                switch (reader.Name) {
                                    case XML_Mark: setMark(Convert.ToInt32(reader.Value)); break;
                                    case XML_UserTag: UserText = reader.Value; break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                }
            } while (reader.Read());
        }

        public override void XmlSerialize(XmlWriter writer) {
            writer.WriteStartElement(XML_ClassTag);

            writer.WriteAttributeString(XML_MarkLaterTag, "" + _markLater);
            writer.WriteAttributeString(XML_MarksPerItemTag, "" + _marksPerItem);
            writer.WriteAttributeString(XML_TimeAllowedTag, "" + TimeAllowed);
            writer.WriteAttributeString(XML_MinSizeTag, "" + MinSize.Width + "," + MinSize.Height);

            SerializeHelper.XMLSerializeColorAsAttrib(BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(ForeColor, XML_ForeColor, writer);

            // Keywords are joined with commas, and PopulateFromXmlSerializer splits the attribute
            // on commas to read them back.
            if (correctKeywords != null && correctKeywords.Count > 0) {
                StringBuilder sb = new StringBuilder();
                foreach (string item in correctKeywords) {
                    if (sb.Length > 0) { sb.Append(','); }
                    sb.Append(item);
                }
                writer.WriteAttributeString(XML_CorrectTag, sb.ToString());
            }

            GenerateXmlStudent(writer);
            writer.WriteEndElement();
        }

        public override void PopulateFromXmlSerializer(XmlReader reader) {
            // Reads through every node and takes the settings, keywords and student state from the
            // attributes of the Essay element; MoveToElement returns the reader to that element so
            // Read can continue.
            do {
                switch (reader.Name) {
                    case XML_ClassTag:
                        if (reader.HasAttributes) {
                            while (reader.MoveToNextAttribute()) {
                                switch (reader.Name) {
                                    case XML_MarkLaterTag: _markLater = Convert.ToBoolean(reader.Value); break;
                                    case XML_Mark: setMark(Convert.ToInt32(reader.Value)); break;
                                    case XML_MarksPerItemTag: _marksPerItem = Convert.ToInt32(reader.Value); break;
                                    case XML_TimeAllowedTag: TimeAllowed = Convert.ToInt32(reader.Value); break;
                                    case XML_MinSizeTag:
                                        string[] p = reader.Value.Split(new char[] { ',' });
                                        if (p.Length > 1) { MinSize = new Size(Convert.ToInt32(p[0]), Convert.ToInt32(p[1])); }
                                        break;
                                    case XML_UserTag: UserText = reader.Value; break;
                                    // Splits the attribute on commas and appends the pieces to the
                                    // existing keyword list.
                                    case XML_CorrectTag: correctKeywords.AddRange(reader.Value.Split(new char[] { ',' })); break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                }
            } while (reader.Read());
        }

        #endregion

        public override object Clone() {
            // The keyword list is deep-copied; the other values are copied across, and massStore
            // is passed to the clone as the same reference.
            return new Essay(massStore) { _mark = _mark, _markLater = _markLater, _marksPerItem = _marksPerItem, correctKeywords = StaticValues.DeepCopy<string>(correctKeywords), IgnoreCaseInKeywords = IgnoreCaseInKeywords, UserText = UserText, BackColor = BackColor, background = background, FontFamily = FontFamily, FontSize = FontSize, ForeColor = ForeColor, implementsBackgroundImage = implementsBackgroundImage, MinSize = MinSize, TimeAllowed = TimeAllowed };
        }
    }
}
