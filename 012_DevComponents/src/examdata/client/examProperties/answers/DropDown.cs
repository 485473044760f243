/*
 * Models a fill-in-the-blank answer in which text segments alternate with drop-down lists.
 * stringArray holds the text pieces and listOfAnswers holds the lists placed between them.
 * userAnswers runs parallel to listOfAnswers and holds one selected index per list, with -1
 * meaning none. A list built from a null item collection becomes a line-break entry instead of a
 * combo. Editing methods insert and remove lists, strings and breaks, and removeLine keeps the two
 * sequences aligned by merging the text on either side of a removed break. XML loading applies the
 * stored correct indexes only after every list has been read, and markExam compares each selected
 * index with its list's correct index.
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
    [Serializable]
    public class DropDown : AnswerDetail
    {

        /// <summary>
        /// This class encapsulates all the combo box items. 
        /// This is a combo box when it has more than one item, 
        /// otherwise it is just a grey line.
        /// If a type of hard coded space is needed to help with 
        /// allignment a new line is needed. 
        /// 
        /// internal void XmlSerialize(XmlWriter writer); // from ITaltetraSerializer
        /// internal void PopulateFromXmlSerializer(XmlReader reader); // from ITaltetraSerializer
        /// internal int getNumOfItems();
        /// internal bool hasCorrectAnswer();
        /// private bool isNullItem; // new line == noItem
        /// internal bool setCorrectAnswer(int iAnswerIndex);
        /// internal string getCorrectAnswer();
        /// internal object Clone();
        /// 
        /// </summary>
        internal class DropDownItems : ITaltetraSerializer
        {
            /// <summary>
            /// Element name and attribute names used when one list is written to or read from XML.
            /// </summary>
            public const string XML_ClassTag = "DropDownItems";
            public const string XML_ItemsTag = "Items";
            public const string XML_NewlineTag = "NewLine";

            /// <summary>
            /// True marks a line-break entry rather than a combo; it is set only by the constructor
            /// when given a null list, or by the NewLine attribute on load.
            /// </summary>
            public bool IsNull { get { return isNullItem; } }
            public int correctAnswer { get { return _correctAns; } }

            private bool isNullItem;
            private List<String> items = new List<string>();
            /// <summary>
            /// -1 means no correct item is chosen; hasCorrectAnswer and getCorrectAnswer both rely
            /// on this value.
            /// </summary>
            private int _correctAns = -1; 

            public DropDownItems() { }
            /// <summary>
            /// corrIndex is stored without a range check; addListCombo passes 0 and addNewLine
            /// passes -1.
            /// </summary>
            public DropDownItems(List<string> answers, int corrIndex)
            {
                // The caller's list is kept by reference, so later changes the caller makes to
                // that list show up here.
                if (answers != null)
                    items = answers;
                else isNullItem = true;
                _correctAns = corrIndex;
            }

            public void addItem(string item) { items.Add(item); }

            /// <summary>
            /// Keeps the correct index pointing at the same item: with items A,B,C,D and correct 2
            /// (C), removing index 1 moves correct to 1. Removing the correct item itself resets it
            /// to 0. An index of -1 is ignored, and other out-of-range values throw from
            /// List.RemoveAt.
            /// </summary>
            public void removeItem(int index)
            {
                if (index != -1) {
                    if (this._correctAns == index) _correctAns = 0;
                    else if (this._correctAns > index) this._correctAns--;
                    items.RemoveAt(index);
                }
            }

            public string getItem(int index) { return items[index]; }
            public List<string> getAllItems() { return items; }

            public bool Contains(string item) { return items.Contains(item); }

            internal int getNumOfItems() { return items.Count; }
            internal bool hasCorrectAnswer() { return (_correctAns != -1); }

            public void XmlSerialize(XmlWriter writer)
            {
                writer.WriteStartElement(XML_ClassTag);
                
                // bool concatenated with "" gives "True" or "False", which Convert.ToBoolean reads
                // back on load.
                writer.WriteAttributeString(XML_NewlineTag, isNullItem + "");

                // An empty list writes no Items attribute, so loading it leaves items empty.
                if (items.Count > 0)
                {
                    // Each item gets a leading space, and items are separated by char 30;
                    // ["a","b"] becomes " a", char 30, " b" before Base64 encoding. The space
                    // means even an empty item yields a one-character record, which the loader
                    // strips with Substring(1).
                    StringBuilder buf = new StringBuilder();
                    for (int i = 0; i < items.Count; i++)
                    {
                        if (i > 0)
                            buf.Append((char)30);//RecordSeparator
                        buf.Append(" " + items[i]);
                    }

                    writer.WriteAttributeString(XML_ItemsTag, SerializeHelper.StrToBase64Str(buf.ToString()));
                }

                writer.WriteEndElement();
            }

            public void PopulateFromXmlSerializer(XmlReader reader)
            {
                // Reads only when the reader sits on a DropDownItems element that has attributes;
                // otherwise the existing items are left as they were. Items are cleared first so
                // that loading replaces rather than appends.
                if (reader.Name == XML_ClassTag && reader.HasAttributes)
                {
                    items.Clear();
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name) 
                        { 
                            case XML_ItemsTag:
                                {
                                    if (string.IsNullOrEmpty(reader.Value)) break;
                                    String val = SerializeHelper.Base64StrToString(reader.Value);
                                    foreach (string t in val.Split((char)30))//RecordSeperator
                                    {
                                        // Drops the leading space that XmlSerialize added to every
                                        // record.
                                        items.Add(t.Substring(1));
                                    }
                                    break;
                                }
                            case XML_NewlineTag:
                                {
                                    // An empty NewLine attribute leaves isNullItem unchanged.
                                    if (!string.IsNullOrEmpty(reader.Value))
                                        isNullItem = Convert.ToBoolean(reader.Value);
                                    break;
                                }
                        }
                    }
                }
            }

            internal bool setCorrectAnswer(int iAnswerIndex)
            {
                // Negative or past-end indexes return false and keep the previous correct index.
                if (iAnswerIndex < 0 || items.Count <= iAnswerIndex) return false;
                this._correctAns = iAnswerIndex;
                return true;
            }

            internal string getCorrectAnswer()
            {
                // Returns null both for -1 and for an index that no longer falls inside the items.
                if (_correctAns < 0 || _correctAns >= items.Count) return null;
                else return items[_correctAns];
            }
            /// <summary>
            /// Copies the break flag, the items (via StaticValues.DeepCopy) and the correct index.
            /// </summary>
            internal Object Clone()
            {
                DropDownItems result = new DropDownItems();
                result.isNullItem = this.isNullItem;
                result.items = StaticValues.DeepCopy<string>(this.items);
                result._correctAns          = this._correctAns; 
                return result;
            }
        }

        public const string XML_ClassTag = "DropDown";
        public const string XML_StringTag = "FormatString";

        /// <summary>
        /// listOfAnswers and userAnswers stay index-aligned because every insert and every removal
        /// touches both lists.
        /// </summary>
        private List<DropDownItems> listOfAnswers;
        private List<int> userAnswers;
        /// <summary>
        /// Text segments; segment i comes before list i and segment i+1 after it, and the list
        /// starts with one empty segment.
        /// </summary>
        private List<String> stringArray;

        /// <summary>
        /// ToArray returns a new array, so editing it does not change stringArray.
        /// </summary>
        public string[] Strings { get { return stringArray.ToArray(); } }

        public DropDown(IExamMassStore p_massStore) : base(p_massStore)
        {
            listOfAnswers = new List<DropDownItems>();
            userAnswers = new List<int>();
            stringArray = new List<string>(new string[] { String.Empty });
            SetDefaults();
        }

        /// <summary>
        /// Clamps rather than throws: -3 becomes 0, and 9 with four segments becomes 3, so an
        /// out-of-range index overwrites the first or last segment.
        /// </summary>
        public void UpdateString(string strValue, int index)
        {
            if (index < 0) 
                index = 0;
            else if (index > stringArray.Count - 1) 
                index = stringArray.Count - 1;

            stringArray[index] = strValue;
        }

        /// <summary>
        /// Clamps to 0..Count, so with three segments an index of 7 inserts at 3, which is an
        /// append.
        /// </summary>
        public void insertString(string strValue, int index)
        {
            if (index < 0)
                index = 0;
            if (index > stringArray.Count - 1) 
                index = stringArray.Count;
            stringArray.Insert(index,strValue);
        }

        /// <summary>
        /// Unlike UpdateString, an out-of-range index throws, and the message names the valid
        /// range.
        /// </summary>
        public void removeString(int index)
        {
            if (index < 0 || index > stringArray.Count - 1) 
                throw new IndexOutOfRangeException(String.Format("index={0} should be between 0 and {1}",index,stringArray.Count-1));
            stringArray.RemoveAt(index);
        }

        /// <summary>
        /// The null list makes the entry IsNull with no correct answer, and the matching -1 keeps
        /// userAnswers aligned; index is not clamped, so List.Insert throws when it is out of
        /// range.
        /// </summary>
        public void addNewLine(int index)
        {
            listOfAnswers.Insert(index, new DropDownItems(null, -1)); //null indicate newline character
            userAnswers.Insert(index, -1);
        }

        /// <summary>
        /// True for a null entry or an IsNull entry; any out-of-range index gives false.
        /// </summary>
        public bool isNewLine(int i)
        {
            if (listOfAnswers.Count > i && i > -1)
            {
                if (listOfAnswers[i] == null) return true;
                if (listOfAnswers[i].IsNull) return true;
            }
            return false;            
        }

        /// <summary>
        /// Remove the new line at line and merge the strings either side of it
        /// </summary>
        /// <param name="line"></param>
        public void removeLine(int line)
        {
            // Does nothing unless the entry is a line break. Otherwise it removes the break from
            // both lists and joins the text around it, so "Hello" and "world" become "Hello
            // world"; Trim drops the joining space when one side is empty.
            if (!isNewLine(line)) return;
            userAnswers.RemoveAt(line);
            listOfAnswers.RemoveAt(line);
            stringArray[line] = (stringArray[line] + ' ' + stringArray[line + 1]).Trim();
            stringArray.RemoveAt(line + 1);
        }
        
        /// <summary>
        /// determines whether example (single item in combo) exists in data
        /// </summary>
        /// <param name="answer"></param>
        /// <returns></returns>
        public bool Contains(string answer)
        {
            // Skips null entries; line-break entries have no items, so they never match.
            foreach (DropDownItems itr in listOfAnswers)
            {
                if (itr != null)
                    if (itr.Contains(answer)) return true;
            }
            return false;
        }

        /// <summary>
        /// These three index the lists directly, so an out-of-range index throws from the List
        /// indexer; getCorrectAnswer returns null when no correct item is set.
        /// </summary>
        public int getCorrectAnswerIndex(int index) { return listOfAnswers[index].correctAnswer; }
        public string getCorrectAnswer(int index) { return listOfAnswers[index].getCorrectAnswer(); }
        public int getUserAnswerIndex(int index) { return userAnswers[index]; }

        /// <summary>
        /// This method retrieves a list of strings representing the items within
        /// the index given.  Strings represent items in a combo box. Returns null
        /// if index is inbetween any two combo boxes or if lines come inbetween (lines
        /// are combo boxes with one item).
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public List<String> getAnswerList(int index)
        {
            // Returns the stored item list itself, so callers that edit it change the combo.
            if (index < 0 || index > listOfAnswers.Count - 1)
                throw new IndexOutOfRangeException(index + " out of range max=" + (listOfAnswers.Count - 1));
            if (listOfAnswers[index] == null)
                throw new Exception("should never be accessing null item index=" + index);
            return listOfAnswers[index].getAllItems();
        }
        public int getAnswerListSize(int index)
        {
            if (index < 0 || index > listOfAnswers.Count - 1)
                throw new IndexOutOfRangeException(index + " out of range max=" + (listOfAnswers.Count - 1));
            if (listOfAnswers[index] == null)
                throw new Exception("should never be accessing null item index=" + index);
            return listOfAnswers[index].getNumOfItems();
        }

        #region Validate Functions

        /// <summary>
        /// An empty answer list, or one holding only line breaks, is MissingAnAnswer. The first
        /// real list with no items returns MissingAnAnswer, and one with no correct item returns
        /// MissingCorrectAnswer unless MarkLater is set.
        /// </summary>
        internal override ValidateResult Validate()
        {
            if (listOfAnswers.Count < 1) return ValidateResult.MissingAnAnswer;

            ValidateResult validateRes = ValidateResult.MissingAnAnswer;
            for (int i = 0; i < listOfAnswers.Count; i++)
            {
                DropDownItems item = listOfAnswers[i];
                if (!item.IsNull)
                {
                    validateRes = ValidateResult.Good;
                    if (item.getNumOfItems() < 1) return ValidateResult.MissingAnAnswer;
                    if (!MarkLater && !item.hasCorrectAnswer()) return ValidateResult.MissingCorrectAnswer;
                }
            }
            return validateRes; 
        }

        #endregion

        #region Public Functions

        /// <summary>
        /// Counts number of lists. (lists can have one item to act as lines)
        /// </summary>
        /// <returns></returns>
        public int getNumOfLists()
        {
            // The count includes line-break entries.
            return listOfAnswers.Count;
        }

        /// <summary>
        /// Adds a combo to the end of data
        /// </summary>
        /// <param name="answers"></param>
        public void addListCombo(List<String> answers)
        {
            addListCombo(answers, listOfAnswers.Count);
        }
        /// <summary>
        /// Adds a combo at index.
        /// </summary>
        /// <param name="answers"></param>
        /// <param name="index"></param>
        public void addListCombo(List<String> answers, int index)
        {
            // index is clamped to 0..Count. The new list starts with correct index 0 and user
            // answer -1, and a null answers argument produces a line break.
            if (index < 0) 
                index = 0;
            else if (index > listOfAnswers.Count) 
                index = listOfAnswers.Count;
            listOfAnswers.Insert(index, new DropDownItems(answers, 0)); //answers could be null              

            userAnswers.Insert(index, -1);
        }

        /// <summary>
        /// Adds additional answers to a selected combo.
        /// </summary>
        /// <param name="answer"></param>
        /// <param name="index"></param>
        public void addAnswerToCombo(String answer, int index)
        {
            // Only existing, non-null entries accept extra items; new lists go through
            // addListCombo.
            if (index < 0 || index > listOfAnswers.Count - 1)
                throw new IndexOutOfRangeException(index + " out of range max=" + (listOfAnswers.Count - 1) + ", use addList(List<string>,int) to add a list, then add changes to the answers.");
            if (listOfAnswers[index] == null)
                throw new Exception("should never be accessing null item index=" + index);
            listOfAnswers[index].addItem(answer);
        }

        /// <summary>
        /// Removes a combo from the data.
        /// </summary>
        /// <param name="index"></param>
        public void removeList(int index)
        {
            if (index < 0 || index > listOfAnswers.Count) throw new IndexOutOfRangeException();
            // Removes from both lists together to keep them aligned.
            listOfAnswers.RemoveAt(index);
            userAnswers.RemoveAt(index);
        }

        /// <summary>
        /// Remove an item from a specified dropdown. (when no answer is associated)
        /// </summary>
        /// <param name="answer"></param>
        /// <param name="index"></param>
        /// <returns></returns>
        public bool removeAnswerFromSpecifiedCombo(int answer, int index)
        {
            // Clamps the combo index, then refuses with false if the list has fewer than two
            // items, so a combo never drops below one item; removeItem adjusts the correct index.
            if (index < 0)
                index = 0;
            else if (index > listOfAnswers.Count - 1)
                index = listOfAnswers.Count-1;

            if (listOfAnswers[index] == null)
                throw new Exception("should never be accessing null item index=" + index);
            if (listOfAnswers[index].getNumOfItems() < 2) return false;
            listOfAnswers[index].removeItem(answer);
            return true;
        }

        #endregion

        #region Xml Functions

        public override void GenerateXmlStudent(XmlWriter writer) //used but not part of imperoserializeable interface
        {
            // -1 and -2, which markExam returns for a blank or deferred answer, are not written.
            if (_mark != -1 && _mark != -2)
                writer.WriteAttributeString(XML_Mark, _mark + "");

            // User answers go out as one delimited integer list built by SerializeHelper.
            writer.WriteAttributeString(XML_UserTag, SerializeHelper.getDelimitedStringFromIntList(userAnswers));
        }
        /// <summary>
        /// Walks the reader to its end and reads Mark and user-answer attributes from any DropDown
        /// element it meets. MoveToElement returns from the attributes to the element so the next
        /// Read continues from there. userAnswers is replaced wholesale, so its length comes from
        /// the stored data.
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
                                            userAnswers = SerializeHelper.getIntListFromDelimitedString(reader.Value);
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

        /// <summary>
        /// Layout: one DropDown element carrying every setting and answer as attributes, with an
        /// Answers child holding one DropDownItems element per entry.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_MarkLaterTag, _markLater + "");
            writer.WriteAttributeString(XML_MarksPerItemTag, _marksPerItem + "");
            writer.WriteAttributeString(XML_TimeAllowedTag, TimeAllowed + "");
            writer.WriteAttributeString(XML_MinSizeTag, MinSize.Width + "," + MinSize.Height);
            SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, XML_BackColor, writer);
            SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, XML_ForeColor, writer);
            // UInt32.MaxValue means no background image, so the attribute is left out.
            if (background != UInt32.MaxValue)
                writer.WriteAttributeString(XML_BackImgTag, this.background + "");

            // Encode to preserve whitespace
            StringBuilder stringBuf = new StringBuilder(stringArray[0]);
            // Segments are joined with StaticValues.DropDown_TOKEN; the loader splits on that
            // token with Regex.Split, which treats it as a pattern.
            for (int i = 1; i < stringArray.Count; ++i)
            {
                stringBuf.Append(StaticValues.DropDown_TOKEN);
                stringBuf.Append(stringArray[i]);
            }

            SerializeHelper.XmlEncodeThenSerializeStringToAttrib(XML_StringTag, stringBuf.ToString(), writer);

            // Writes one index per non-null entry in order, line breaks included: a combo with
            // correct 2, a break and a combo with correct 0 give "2,-1,0".
            StringBuilder buf = new StringBuilder();
            foreach (DropDownItems i in listOfAnswers)
            {
                if (i != null)
                {
                    if (buf.Length > 0) buf.Append(',');
                    buf.AppendFormat("{0}", i.correctAnswer);
                }
            }
            writer.WriteAttributeString(XML_CorrectTag, buf.ToString());
            // Student attributes must go on this element before the Answers child is started,
            // because XmlWriter accepts attributes only before child content.
            GenerateXmlStudent(writer);
            writer.WriteStartElement(XML_AnswersTag);
            foreach (DropDownItems i in listOfAnswers)
                i.XmlSerialize(writer);
            writer.WriteEndElement();
            writer.WriteEndElement();
        }
        public override void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Held until the end because the correct-index attribute is read before any lists
            // exist.
            List<int> correctAnswers = null;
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
                                    case XML_TimeAllowedTag:
                                        {
                                            TimeAllowed = Convert.ToInt32(reader.Value);
                                            break;
                                        }
                                    case XML_MarksPerItemTag:
                                        {
                                            _marksPerItem = Convert.ToInt32(reader.Value);
                                            break;
                                        }
                                    case XML_BackImgTag:
                                        {
                                            background = UInt32.Parse(reader.Value);
                                            break;
                                        }
                                    case XML_CorrectTag:
                                        {
                                            correctAnswers = SerializeHelper.XMLDeserializeIntArray(reader.Value);
                                            break;
                                        }
                                    case XML_MinSizeTag:
                                        {
                                            // MinSize is stored as "width,height"; a value with
                                            // fewer than two parts is ignored.
                                            string[] size = reader.Value.Split(',');
                                            if (size.Length > 1)
                                                MinSize = new Size(Convert.ToInt32(size[0]), Convert.ToInt32(size[1]));
                                            break;
                                        }
                                    case XML_StringTag:
                                        {
                                            String val = SerializeHelper.Base64StrToString(reader.Value);
                                            
                                            // Cleared first so the loaded segments replace the
                                            // current ones.
                                            this.stringArray.Clear();
                                            this.stringArray.AddRange(Regex.Split(val, StaticValues.DropDown_TOKEN));

                                            break;
                                        }
                                    case XML_BackColor:
                                        {
                                            this.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                            break;
                                        }
                                    case XML_ForeColor:
                                        {
                                            this.ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                            break;
                                        }
                                    case XML_UserTag:
                                        {
                                            userAnswers = SerializeHelper.getIntListFromDelimitedString(reader.Value);
                                            break;
                                        }
                                }
                            }
                            reader.MoveToElement();
                            break;
                        }
                    case XML_AnswersTag:
                        {
                            // ReadSubtree confines the loop to the Answers element. The list is
                            // cleared, then each DropDownItems element found adds a new entry in
                            // document order.
                            using (XmlReader reader2 = reader.ReadSubtree())
                            {
                                listOfAnswers.Clear();
                                while (reader2.Read())
                                {
                                    switch (reader2.Name)
                                    {
                                        case DropDownItems.XML_ClassTag:
                                            {
                                                DropDownItems dItem = new DropDownItems();
                                                dItem.PopulateFromXmlSerializer(reader);
                                                listOfAnswers.Add(dItem);
                                                break;
                                            }
                                    }
                                }
                            }
                            break;
                        }
                }
            } while (reader.Read());
            // Applies the buffered indexes in order to non-null entries. setCorrectAnswer rejects
            // out-of-range values, so the -1 stored for a line break leaves that entry at its
            // default of -1.
            if (correctAnswers != null && correctAnswers.Count > 0)
            {
                int cIndex = 0;
                foreach (DropDownItems i in listOfAnswers)
                {
                    if (i != null)
                    {
                        i.setCorrectAnswer(correctAnswers[cIndex++]);
                    }
                }
            }
        }

        #endregion

        /// <summary>
        /// Sets answer as the correct answer, if answer exists else false.
        /// </summary>
        /// <param name="iAnswerIndex"></param>
        /// <param name="iComboIndex"></param>
        /// <returns></returns>
        public bool setCorrectAnswer(int iAnswerIndex, int iComboIndex)
        {
            // A negative combo index is clamped to 0, but a past-end index throws; the item's own
            // setCorrectAnswer then range-checks the answer index.
            if (iComboIndex < 0) iComboIndex = 0;
            else if (iComboIndex > listOfAnswers.Count - 1) throw new IndexOutOfRangeException();
            if (listOfAnswers[iComboIndex] != null)
            {
                return listOfAnswers[iComboIndex].setCorrectAnswer(iAnswerIndex);
            }
            else return false;
        }

        /// <summary>
        /// Unlike setCorrectAnswer, the combo index is clamped at both ends. The answer index must
        /// fall inside the item count, so a three-item list accepts 0..2, and a line break (zero
        /// items) always gives false.
        /// </summary>
        public bool setUserAnswer(int iAnswerIndex, int iComboIndex)
        {
            if (iComboIndex < 0) iComboIndex = 0;
            else if (iComboIndex > listOfAnswers.Count - 1) iComboIndex = listOfAnswers.Count - 1;
            if (listOfAnswers[iComboIndex] != null && iAnswerIndex >= 0 && iAnswerIndex < listOfAnswers[iComboIndex].getNumOfItems())
            {
                this.userAnswers[iComboIndex] = iAnswerIndex;
                return true;
            }
            else return false;
        }

        /// <summary>
        /// Returns -2 when marking is deferred or when user answers and lists differ in number, -1
        /// when no entry has a selection, and otherwise a score.
        /// </summary>
        protected override int markExam()
        {
            if (this.MarkLater) return -2;
            if (this.userAnswers.Count != this.listOfAnswers.Count) return -2;

            bool blank = true;
            int count = 0;

            int userAnswerIndex = 0;

            // userAnswerIndex advances only for non-null entries. Line breaks are non-null with
            // user answer -1, so they are skipped and never score.
            foreach (var dropDown in this.listOfAnswers) {

                if (dropDown != null)
                {
                    if (this.userAnswers[userAnswerIndex] != -1)
                    {
                        blank = false;
                        // count correct answer;
                        if (this.userAnswers[userAnswerIndex] == dropDown.correctAnswer) count++;
                    }
                    userAnswerIndex++;
                }
            }
            if (blank) return -1;
            // With MarksPerItem 0, marking is all or nothing: two combos and one break, both
            // answered correctly, give count 2 equal to countRealLists 2, so 1. Otherwise three
            // correct with 2 per item scores 6.
            if (MarksPerItem == 0)
            {
                // All-or-nothing marking: this counts against the real lists only, since a line
                // break never scores.
                if ((count == countRealLists())) return 1;  //full marks
                else return 0;  //zero marks
            }

            return count * this.MarksPerItem;
        }
        public override int maxMarks()
        {
            // The maximum counts the real lists only, line breaks excluded.
            return AnswerUtils.maxMarks(countRealLists(), this.MarksPerItem);
        }

        /// <summary>
        /// Counts entries that are neither null nor line breaks.
        /// </summary>
        private int countRealLists()
        {
            int n = 0;
            foreach (DropDownItems d in this.listOfAnswers)
                if (d != null && !d.IsNull) n++;
            return n;
        }

        /// <summary>
        /// Builds a new DropDown on the same mass store and copies settings, answers and
        /// appearance; the three lists go through StaticValues.DeepCopy.
        /// </summary>
        public override Object Clone()
        {
            DropDown result = new DropDown(this.massStore);
            result._mark = _mark;
            result._markLater = _markLater;
            result._marksPerItem = _marksPerItem;
            result.stringArray = StaticValues.DeepCopy<string>(this.stringArray);
            result.listOfAnswers = StaticValues.DeepCopy<DropDownItems>(this.listOfAnswers);
            result.BackColor = this.BackColor;
            result.background = this.background;
            result.userAnswers = StaticValues.DeepCopy<int>(this.userAnswers);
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
