/*
 * Models an answer made of text segments with drop-down lists between them, storing each list's
 * options and correct index and the student's chosen index per list. stringArray holds the text,
 * listOfAnswers holds one DropDownItems per list or line-break marker, and userAnswers runs
 * parallel to listOfAnswers with -1 meaning no choice; the editing methods insert into and remove
 * from both together. Content is built with the editing calls, checked by Validate, answered
 * through setUserAnswer and scored by markExam. XmlSerialize writes the full definition plus the
 * student state, PopulateFromXmlSerializer reads all of it back, and PopulateFromXmlStudent reads
 * only the mark and choices.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using stores;
using utils;
using System.Drawing;
using System.Xml;

namespace examdata.client.examProperties.answers {
    [Serializable]
    public class DropDown : AnswerDetail {
        #region XML Tag Values

        /// <summary>
        /// Element name that XmlSerialize writes and that both Populate methods look for before
        /// reading attributes.
        /// </summary>
        public const string XML_ClassTag = "DropDown";
        /// <summary>
        /// Attribute holding every text segment joined by StaticValues.DropDown_TOKEN.
        /// </summary>
        public const string XML_StringTag = "FormatString";

        #endregion
        /// <summary>
        /// Entry i is either a real list or a line-break marker (IsNull true, no options, correct
        /// -1), and its position matches userAnswers[i].
        /// </summary>
        List<DropDownItems> listOfAnswers = new List<DropDownItems>();
        /// <summary>
        /// Chosen option index for each entry of listOfAnswers; -1 means nothing chosen, and
        /// markers always stay at -1.
        /// </summary>
        List<int> userAnswers = new List<int>();

        /// <summary>
        /// Starts with one empty segment so a fresh instance has the stringArray[0] that
        /// XmlSerialize reads before its loop.
        /// </summary>
        List<String> stringArray = new List<String>() { string.Empty };

        public DropDown(IExamMassStore p_massStore) : base(p_massStore) { SetDefaults(); }


        /// <summary>
        /// Returns a new array, so changing it does not change the stored segments.
        /// </summary>
        public String[] Strings {
            get { return stringArray.ToArray(); }
        }

        /// <summary>
        /// An out-of-range index is clamped instead of rejected: with 3 segments, index 7 replaces
        /// segment 2 and index -4 replaces segment 0.
        /// </summary>
        public void UpdateString(string strValue, int index) {
            if (index < 0) { index = 0; }
            else if (index > stringArray.Count - 1) { index = (stringArray.Count - 1); }
            stringArray[index] = strValue;
        }
        public void insertString(string strValue, int index) {
            if (index < 0) { index = 0; }
            // An index past the end becomes Count, so the value is appended: with 2 segments,
            // index 5 inserts at 2.
            if (index > stringArray.Count - 1) { index = (stringArray.Count); }
            stringArray.Insert(index, strValue);
        }
        /// <summary>
        /// Unlike UpdateString and insertString, this method throws on a bad index rather than
        /// clamping.
        /// </summary>
        public void removeString(int index) {
            if (index < 0 || index > stringArray.Count - 1)
                throw new IndexOutOfRangeException(string.Format("index={0} should be between 0 and {1}", index, stringArray.Count - 1));
            stringArray.RemoveAt(index);
        }

        /// <summary>
        /// Inserts a marker and a matching -1 choice at the same position; there is no clamping, so
        /// the index must be between 0 and the current count.
        /// </summary>
        public void addNewLine(int index) { listOfAnswers.Insert(index, new DropDownItems(null, -1)); userAnswers.Insert(index, -1); }
        /// <summary>
        /// Returns false for an out-of-range index instead of throwing.
        /// </summary>
        public bool isNewLine(int i) { if (listOfAnswers.Count > i && i > -1) { if (listOfAnswers[i] == null) { return true; } if (listOfAnswers[i].IsNull) { return true; } } return false; }
        /// <summary>
        /// Only markers are removed; calling this on a real list does nothing. The text on either
        /// side of the marker is merged with a space and trimmed, so segments "Hello" and "world"
        /// become "Hello world", and an empty side leaves no stray space.
        /// </summary>
        public void removeLine(int line) {
            if (!isNewLine(line)) return;
            userAnswers.RemoveAt(line);
            listOfAnswers.RemoveAt(line);
            stringArray[line] = string.Concat(stringArray[line], ' ', stringArray[line + 1]).Trim();
            stringArray.RemoveAt(line + 1);

        }


        /// <summary>
        /// Markers have no options, so only real lists can match; the comparison is an exact string
        /// match.
        /// </summary>
        public bool Contains(string answer) { foreach (DropDownItems item in listOfAnswers) { if (item != null && item.Contains(answer)) return true; } return false; }

        /// <summary>
        /// These three getters do no range checks; a bad index throws from the List indexer.
        /// getCorrectAnswer returns null when the stored correct index is not a valid option.
        /// </summary>
        public int getCorrectAnswerIndex(int index) { return listOfAnswers[index].correctAnswer; }
        public string getCorrectAnswer(int index) { return listOfAnswers[index].getCorrectAnswer(); }
        public int getUserAnswerIndex(int index) { return userAnswers[index]; }
        /// <summary>
        /// Returns the entry's own option list, so changes to the result change the stored options.
        /// </summary>
        public List<string> getAnswerList(int index) {
            if (index < 0 || index > listOfAnswers.Count - 1) throw new IndexOutOfRangeException(index + " out of range max=" + (listOfAnswers.Count - 1));
            if (listOfAnswers[index] == null) { throw new Exception("should never be accessing null item index=" + index); }
            return listOfAnswers[index].getAllItems();
        }
        /// <summary>
        /// A marker returns 0.
        /// </summary>
        public int getAnswerListSize(int index) {
            if (index < 0 || index > listOfAnswers.Count - 1) throw new IndexOutOfRangeException(index + " out of range max=" + (listOfAnswers.Count - 1));
            if (listOfAnswers[index] == null) { throw new Exception("should never be accessing null item index=" + index); }
            return listOfAnswers[index].getNumOfItems();
        }

        /// <summary>
        /// The result becomes Good once any real list is seen, so a document of markers only still
        /// reports MissingAnAnswer. Any real list with no options returns MissingAnAnswer at once,
        /// and one with correct index -1 returns MissingCorrectAnswer unless MarkLater is set.
        /// </summary>
        internal override ValidateResult Validate() {
            if (listOfAnswers.Count < 1) { return ValidateResult.MissingAnAnswer; }
            ValidateResult result = ValidateResult.MissingAnAnswer;
            for (int i = 0; i < listOfAnswers.Count; ++i) {
                DropDownItems item = listOfAnswers[i];
                if (!item.IsNull) {
                    result = ValidateResult.Good;
                    if (item.getNumOfItems() < 1) { return ValidateResult.MissingAnAnswer; }
                    if (!MarkLater && !item.hasCorrectAnswer()) { return ValidateResult.MissingCorrectAnswer; }
                }
            }
            return result;
        }

        /// <summary>
        /// The count includes markers as well as real lists.
        /// </summary>
        public int getNumOfLists() {
            return listOfAnswers.Count;
        }

        public void addListCombo(List<string> answers) { addListCombo(answers, listOfAnswers.Count); }

        /// <summary>
        /// The index is clamped to 0..Count. The new list starts with correct index 0, so it passes
        /// Validate's correct-answer check at once, and the caller's List is kept by reference
        /// rather than copied.
        /// </summary>
        public void addListCombo(List<string> answers, int index) {
            if (index < 0) { index = 0; }
            else if (index > listOfAnswers.Count) { index = listOfAnswers.Count; }
            listOfAnswers.Insert(index, new DropDownItems(answers, 0));
            userAnswers.Insert(index, -1);
        }

        /// <summary>
        /// Adding an option to a marker gives it options but leaves IsNull true, so it is still
        /// treated as a marker.
        /// </summary>
        public void addAnswerToCombo(string answer, int index) {
            if (index < 0 || index > listOfAnswers.Count - 1) throw new IndexOutOfRangeException(index + " out of range max=" + (listOfAnswers.Count - 1) + ", use addList(List<string>,int) to add a list, then add changes to the answers.");
            if (listOfAnswers[index] == null) { throw new Exception("should never be accessing null item index=" + index); }
            listOfAnswers[index].addItem(answer);
        }

        /// <summary>
        /// Removes the entry and its choice but leaves the text segments alone, unlike removeLine.
        /// </summary>
        public void removeList(int index) {
            if (index < 0 || index > listOfAnswers.Count) throw new IndexOutOfRangeException();
            listOfAnswers.RemoveAt(index);
            userAnswers.RemoveAt(index);
        }

        /// <summary>
        /// The list index is clamped rather than rejected. A list with fewer than two options is
        /// left unchanged and false is returned, so this call can never empty a list.
        /// </summary>
        public bool removeAnswerFromSpecifiedCombo(int answer, int index) {
            if (index < 0) { index = 0; }
            else if (index > listOfAnswers.Count - 1) { index = listOfAnswers.Count - 1; }
            if (listOfAnswers[index] == null) { throw new Exception("should never be accessing null item index=" + index); }
            if (listOfAnswers[index].getNumOfItems() < 2) { return false; }
            listOfAnswers[index].removeItem(answer);
            return true;
        }

        #region XML Serialize

        /// <summary>
        /// A mark is written only when it is an actual score, not one of the unanswered or
        /// needs-marking values; the choices are written as one delimited list.
        /// </summary>
        public override void GenerateXmlStudent(XmlWriter writer) {
            if (_mark != StaticValues.MARK_UNANSWERED && _mark != StaticValues.MARK_NEEDSMARKING) { writer.WriteAttributeString(XML_Mark, "" + _mark); }
            writer.WriteAttributeString(XML_UserTag, SerializeHelper.getDelimitedStringFromIntList(userAnswers));
        }

        /// <summary>
        /// Reads through every node; when it reaches the DropDown element, it takes the mark and
        /// choices from its attributes. MoveToElement returns the reader from the attributes to the
        /// element so Read can continue. userAnswers is replaced as a whole, and markExam returns
        /// needs-marking if its length no longer matches listOfAnswers.
        /// </summary>
        public override void PopulateFromXmlStudent(XmlReader reader) {
            do {
                switch (reader.Name) {
                    case XML_ClassTag:
                        if (reader.HasAttributes) {
                            while (reader.MoveToNextAttribute()) {
                                switch (reader.Name) {
                                    case XML_Mark: setMark(Convert.ToInt32(reader.Value)); break;
                                    case XML_UserTag: userAnswers = SerializeHelper.getIntListFromDelimitedString(reader.Value); break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                }
            } while (reader.Read());
        }

        /// <summary>
        /// Everything except the option lists goes into attributes on one element, and the lists
        /// follow as children under the answers tag. The background attribute is skipped when
        /// background equals uint.MaxValue.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer) {
            writer.WriteStartElement(XML_ClassTag);

            writer.WriteAttributeString(XML_MarkLaterTag, "" + _markLater);
            writer.WriteAttributeString(XML_MarksPerItemTag, "" + _marksPerItem);
            writer.WriteAttributeString(XML_TimeAllowedTag, "" + TimeAllowed);
            writer.WriteAttributeString(XML_MinSizeTag, "" + MinSize.Width + "," + MinSize.Height);

            SerializeHelper.XMLSerializeColorAsAttrib(BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(ForeColor, XML_ForeColor, writer);
            if (background != uint.MaxValue) { writer.WriteAttributeString(XML_BackImgTag, "" + background); }

            // Joins the segments with the token, so ["A","B","C"] becomes A, token, B, token, C;
            // reading splits on the same token.
            StringBuilder sbs = new StringBuilder(stringArray[0]);
            for (int i = 1; i < stringArray.Count; ++i) {
                sbs.Append(StaticValues.DropDown_TOKEN);
                sbs.Append(stringArray[i]);
            }
            SerializeHelper.XmlEncodeThenSerializeStringToAttrib(XML_StringTag, sbs.ToString(), writer);

            // The correct indices are written in listOfAnswers order, with markers included as -1,
            // so that reading can assign them back by position.
            StringBuilder sb = new StringBuilder();
            foreach (DropDownItems item in listOfAnswers) {
                if (item != null) {
                    if (sb.Length > 0) { sb.Append(','); }
                    sb.AppendFormat("{0}", item.correctAnswer);
                }
            }
            writer.WriteAttributeString(XML_CorrectTag, sb.ToString());

            // The student attributes must be written before the child element is opened, because
            // attributes cannot follow child content.
            GenerateXmlStudent(writer);
            writer.WriteStartElement(XML_AnswersTag);
            foreach (DropDownItems item in listOfAnswers) { item.XmlSerialize(writer); }
            writer.WriteEndElement();
            writer.WriteEndElement();
        }

        public override void PopulateFromXmlSerializer(XmlReader reader) {
            // The correct indices arrive in the element's attributes before the option lists are
            // rebuilt from the children, so they are held here and applied after the loop.
            List<int> correct = null;
            do {
                switch (reader.Name) {
                    case XML_ClassTag: {
                            if (reader.HasAttributes) {
                                while (reader.MoveToNextAttribute()) {
                                    switch (reader.Name) {
                                        case XML_MarkLaterTag: _markLater = Convert.ToBoolean(reader.Value); break;
                                        case XML_Mark: setMark(Convert.ToInt32(reader.Value)); break;
                                        case XML_TimeAllowedTag: TimeAllowed = Convert.ToInt32(reader.Value); break;
                                        case XML_MarksPerItemTag: _marksPerItem = Convert.ToInt32(reader.Value); break;
                                        case XML_BackImgTag: background = uint.Parse(reader.Value); break;
                                        case XML_CorrectTag: correct = SerializeHelper.XMLDeserializeIntArray(reader.Value); break;
                                        case XML_MinSizeTag:
                                            string[] p = reader.Value.Split(new char[] { ',' });
                                            if (p.Length > 1) { MinSize = new Size(Convert.ToInt32(p[0]), Convert.ToInt32(p[1])); }
                                            break;
                                        case XML_StringTag: {
                                                // Each Base64StrToString call reverses the
                                                // XmlEncodeThenSerializeStringToAttrib encoding used
                                                // by XmlSerialize.
                                                string unencodedString = SerializeHelper.Base64StrToString(reader.Value);
                                                stringArray.Clear();
                                                // Regex.Split treats DropDown_TOKEN as a regular
                                                // expression pattern.
                                                stringArray.AddRange(Regex.Split(unencodedString, StaticValues.DropDown_TOKEN));
                                            } break;
                                        case XML_BackColor: BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value); break;
                                        case XML_ForeColor: ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value); break;
                                        case XML_UserTag: userAnswers = SerializeHelper.getIntListFromDelimitedString(reader.Value); break;
                                    }
                                }
                                reader.MoveToElement();
                            }
                        } break;
                    case XML_AnswersTag: {
                            //Populate answers
                            using (XmlReader sub_reader = reader.ReadSubtree()) {
                                listOfAnswers.Clear();
                                while (sub_reader.Read()) {
                                    switch (sub_reader.Name) {
                                        case "DropDownItems":
                                            DropDownItems item = new DropDownItems();
                                            item.PopulateFromXmlSerializer(reader);
                                            listOfAnswers.Add(item);
                                            break;
                                    }
                                }
                            }
                        }
                        break;
                }
            } while (reader.Read());
            // Applies the saved indices by position to each non-null entry. For markers, -1 is
            // rejected by setCorrectAnswer because they have no options, so they keep their
            // default of -1.
            if (correct != null && correct.Count > 0) {
                int i = 0;
                foreach (DropDownItems item in listOfAnswers) {
                    if (item != null) { item.setCorrectAnswer(correct[i++]); }
                }
            }
        }

        #endregion

        /// <summary>
        /// A negative list index becomes 0 and one past the end throws. It returns false when the
        /// option index is not valid for that list.
        /// </summary>
        public bool setCorrectAnswer(int iAnswerIndex, int iComboIndex) {
            if (iComboIndex < 0) { iComboIndex = 0; } else if (iComboIndex > listOfAnswers.Count - 1) { throw new IndexOutOfRangeException(); }

            return (listOfAnswers[iComboIndex] != null) ? listOfAnswers[iComboIndex].setCorrectAnswer(iAnswerIndex) : false;
        }

        /// <summary>
        /// The list index is clamped both ways. The choice is stored only if it is a valid option,
        /// so markers, which have no options, always return false.
        /// </summary>
        public bool setUserAnswer(int iAnswerIndex, int iComboIndex) {
            if (iComboIndex < 0) { iComboIndex = 0; } else if (iComboIndex > listOfAnswers.Count - 1) { iComboIndex = listOfAnswers.Count - 1; }
            if (listOfAnswers[iComboIndex] != null && iAnswerIndex >= 0 && iAnswerIndex < listOfAnswers[iComboIndex].getNumOfItems()) {
                userAnswers[iComboIndex] = iAnswerIndex;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Example: lists A (correct 1), a marker, and B (correct 0), with choices [1, -1, 2]. The
        /// marker and other -1 choices are skipped, A scores, and B does not, so newMarks = 1. With
        /// MarksPerItem 2 the result is 2; in all-needed mode the two real lists are not both
        /// right, so the result is 0.
        /// </summary>
        protected override int markExam() {
            if (MarkLater || userAnswers.Count != listOfAnswers.Count) { return StaticValues.MARK_NEEDSMARKING; }
            bool noneAnswered = true;
            int newMarks = 0;
            int pos = 0;
            foreach (DropDownItems item in listOfAnswers) {
                if (item != null) {
                    if (userAnswers[pos] != -1) {
                        noneAnswered = false;
                        if (userAnswers[pos] == item.correctAnswer) { ++newMarks; }
                    }
                    ++pos;
                }
            }
            if (noneAnswered) { return StaticValues.MARK_UNANSWERED; }
            // When MarksPerItem is 0, marking is all or nothing. New-line markers never score, so
            // only the real lists are counted.
            if (MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED) { return (newMarks == listOfAnswers.FindAll(d => d != null && !d.IsNull).Count) ? 1 : 0; }
            return newMarks * MarksPerItem;
        }

        /// <summary>
        /// Markers are left out of the item count, matching how markExam counts lists in all-needed
        /// mode.
        /// </summary>
        public override int maxMarks() { return AnswerUtils.maxMarks(listOfAnswers.FindAll(d => d != null && !d.IsNull).Count, MarksPerItem); }

        public override object Clone() {
            // The lists are deep-copied, so editing the clone leaves this instance unchanged;
            // massStore is passed to the clone as the same reference.
            return new DropDown(massStore) { _mark = _mark, _markLater = _markLater, _marksPerItem = _marksPerItem, stringArray = StaticValues.DeepCopy<string>(stringArray), listOfAnswers = StaticValues.DeepCopy<DropDownItems>(listOfAnswers), BackColor = BackColor, background = background, userAnswers = StaticValues.DeepCopy<int>(userAnswers), FontFamily = FontFamily, FontSize = FontSize, ForeColor = ForeColor, implementsBackgroundImage = implementsBackgroundImage, MinSize = MinSize, TimeAllowed = TimeAllowed };
        }


        /// <summary>
        /// Holds one drop-down's options and correct index, or marks a line break when built with a
        /// null option list.
        /// </summary>
        internal class DropDownItems : ITaltetraSerializer {
            #region XML Tag Values

            public const string XML_ClassTag = "DropDownItems";
            public const string XML_ItemsTag = "Items";
            public const string XML_NewlineTag = "NewLine";

            #endregion

            bool isNullItem = false;

            public bool IsNull { get { return isNullItem; } }

            List<String> items = new List<string>();

            /// <summary>
            /// -1 means no correct option is set; hasCorrectAnswer and getCorrectAnswer both test
            /// for it.
            /// </summary>
            int _correctAns = -1;
            public int correctAnswer { get { return _correctAns; } }

            public DropDownItems() { }

            public DropDownItems(List<String> answers, int corrIndex) {
                // The given List is stored as is, so later changes through the caller's reference
                // change this list's options.
                if (answers != null) { items = answers; }
                else { isNullItem = true; }
                _correctAns = corrIndex;
            }

            public void addItem(String item) { items.Add(item); }

            public void removeItem(int index) {
                if (index != -1) {
                    // Keeps the correct index on the same text: with correct 3, removing option 1
                    // makes it 2. Removing the correct option itself resets it to 0, and index -1
                    // is ignored.
                    if (_correctAns == index) { _correctAns = 0; } else if (_correctAns > index) { --_correctAns; }
                    items.RemoveAt(index);
                }
            }

            public String getItem(int index) { return items[index]; }

            public List<String> getAllItems() { return items; }

            public bool Contains(string item) { return items.Contains(item); }

            public void XmlSerialize(XmlWriter writer) {
                writer.WriteStartElement(XML_ClassTag);
                writer.WriteAttributeString(XML_NewlineTag, "" + isNullItem);

                if (items.Count > 0) {
                    StringBuilder sb = new StringBuilder();
                    for (int i = 0; i < items.Count; ++i) {
                        if (i > 0) { sb.Append('\u001E'); }
                        sb.Append(' ' + items[i]);
                    }
                    writer.WriteAttributeString(XML_ItemsTag, SerializeHelper.StrToBase64Str(sb.ToString()));
                }
                writer.WriteEndElement();
            }
            public void PopulateFromXmlSerializer(XmlReader reader) {
                if (reader.Name == XML_ClassTag) {
                    // We are in a DropDownItems code block, now parse the attributes and populate the members
                    if (reader.HasAttributes) {
                        // The NewLine attribute is always written, so HasAttributes holds for
                        // saved items and the old options are cleared before the new ones are
                        // added.
                        items.Clear();
                        while (reader.MoveToNextAttribute()) {
                            switch (reader.Name) {
                                case XML_ItemsTag:
                                    if (!string.IsNullOrEmpty(reader.Value)) {
                                        string decodedString = SerializeHelper.Base64StrToString(reader.Value);
                                        string[] splitItems = decodedString.Split('\u001E');
                                        foreach (string str in splitItems) {
                                            // Substring(1) removes the space that XmlSerialize put
                                            // before each option.
                                            items.Add(str.Substring(1));
                                        }
                                    }
                                    break;

                                case XML_NewlineTag:
                                    if (!string.IsNullOrEmpty(reader.Value)) {
                                        isNullItem = Convert.ToBoolean(reader.Value);
                                    }
                                    break;
                            }
                        }
                    }
                }
            }

            internal int getNumOfItems() { return items.Count; }
            internal bool hasCorrectAnswer() { return _correctAns != -1; }
            /// <summary>
            /// The index is accepted only if it names an existing option, so a list with no options
            /// always returns false.
            /// </summary>
            internal bool setCorrectAnswer(int iAnswerIndex) { if (iAnswerIndex >= 0 && items.Count > iAnswerIndex) { _correctAns = iAnswerIndex; return true; } return false; }
            internal string getCorrectAnswer() { return (_correctAns >= 0 && _correctAns < items.Count) ? items[_correctAns] : null; }

            internal object Clone() {
                // The options are deep-copied, so the clone's list is independent of this one.
                DropDownItems newitems = new DropDownItems() { isNullItem = isNullItem, items = StaticValues.DeepCopy<string>(items), _correctAns = _correctAns };
                return newitems;
            }
        }

    }
}
