/*
 * Static helpers for answers. They convert between DateTime and milliseconds since 1970, and they
 * write and read a question's student answer XML and an attachment's summary XML through in-memory
 * strings. They also insert, find and shuffle items in lists. Marking compares a student's
 * selections with the correct list and returns a mark or one of the StaticValues codes for
 * unanswered (-1) or needs-marking (-2).
 */
using System;
using System.Xml;
using System.Collections.Generic;
using examdata.client.examProperties;
using stores;
using System.Windows.Forms;

namespace examdata.client.examProperties.answers
{
    public static class AnswerUtils
    {
        /// <summary>
        /// Its Kind is unspecified, so the conversions below apply no time-zone adjustment.
        /// </summary>
        public static readonly DateTime EPOCH = new DateTime(1970, 1, 1, 0, 0, 0, 0);
        public static DateTime ConvertMillisSince1970ToDateTime(ulong unixTimeStamp)
        {

            DateTime dtVal = EPOCH.AddMilliseconds(unixTimeStamp);

            return dtVal;
        }

        /// <summary>
        /// A date before 1970 gives 0 rather than a negative value. For example, 1970-01-01
        /// 00:00:01.5 gives 1500.
        /// </summary>
        public static ulong ConvertDatetimeToMillisSince1970(DateTime dt)
        {
            var ts = dt - EPOCH;

            if (ts.TotalMilliseconds < 0)
            {
                return 0;
            }
            else
            {
                return System.Convert.ToUInt64(ts.TotalMilliseconds);
            }
        }

        /// <summary>
        /// The output has the form Ans &gt; element named for the answer type &gt; student data. A
        /// null question or a null answer detail gives null.
        /// </summary>
        public static string generateXMLStrForStudent(Question question)
        {
            if (question != null && question.answerDetail != null)
            {
                System.IO.StringWriter sw = new System.IO.StringWriter();
                XmlWriter writer = XmlWriter.Create(sw);
                writer.WriteStartElement("Ans");
                    writer.WriteStartElement(Question.getNameFromAnswer(question.answerDetail));
                        question.answerDetail.GenerateXmlStudent(writer);
                    writer.WriteEndElement();
                writer.WriteEndElement();

                writer.Close();

                return sw.ToString();
            }
            return null;
        }

        /// <summary>
        /// Does nothing if the XML, the question or its answer detail is null.
        /// </summary>
        public static void populateFromStudentXML(string stuXML, Question tmpQuest)
        {
            if (stuXML != null && tmpQuest != null && tmpQuest.answerDetail != null)
            {
                System.IO.StringReader reader = new System.IO.StringReader(stuXML);
                XmlTextReader txtReader = new XmlTextReader(reader);

                tmpQuest.answerDetail.PopulateFromXmlStudent(txtReader);

                txtReader.Close();
                reader.Close();
                txtReader = null;
                reader = null;
            }
        }

        public static string generateSummaryXML(AttachmentItem attach)
        {
            if (attach != null)
            {
                System.IO.StringWriter sw = new System.IO.StringWriter();
                XmlWriter writer = XmlWriter.Create(sw);

                attach.GetSummaryXML(writer);

                writer.Close();

                return sw.ToString();
            }
            return null;
        }

        /// <summary>
        /// Builds a new AttachmentItem from summary XML such as the XML that generateSummaryXML
        /// produces. Null input gives null.
        /// </summary>
        public static AttachmentItem populateAttachmentItemFromSummaryXML(string xml)
        {
            if( xml != null)
            {
                System.IO.StringReader reader = new System.IO.StringReader(xml);
                XmlTextReader txtReader = new XmlTextReader(reader);

                AttachmentItem atTmp = new AttachmentItem();
                atTmp.PopulateFromXmlSerializer(txtReader);

                txtReader.Close();
                reader.Close();
                txtReader = null;
                reader = null;

                return atTmp;
            }
            return null;
        }

        /// <summary>
        /// position may equal Count, which appends. With 3 items, positions 0 to 3 are accepted and
        /// anything else throws.
        /// </summary>
        public static void addAnswerToList<T>(List<T> list, T answer, int position) 
        {
            if (position < 0 || position > list.Count)
            {
                throw new System.IndexOutOfRangeException(string.Format("position must be within range 0 to {0}", list.Count - 1));
            }

            list.Insert(position, answer);
        }

        /// <summary>
        /// Returns index of the answer in specified list
        /// Written so that cast not required
        /// </summary>
        /// <param name="list"></param>
        /// <param name="answer"></param>
        /// <returns>-1 if not found</returns>
        public static int indexOf(List<Item> list, Item answer)
        {
            // Matches by Equals. A null answer never matches and gives -1.
            for (int i = 0; i < list.Count; i++)
            {
                Item ItemTmp = answer;

                if (ItemTmp != null && list[i].Equals(ItemTmp))
                {
                    return i;
                }
            }
            return -1;
        }


        /// <summary>
        /// A Fisher-Yates shuffle done in place. Each position from the end swaps with a random
        /// index at or below it, so every order is equally likely.
        /// </summary>
        public static void RandomizeOrder<T>(List<T> randomOrder)
        {
            System.Random Rnd = new System.Random();

            for (int i = randomOrder.Count - 1; i > 0; i--)
            {
                int iToSwapWith = Rnd.Next(i + 1);

                if (iToSwapWith != i)
                {
                    T tTmp = randomOrder[iToSwapWith];
                    randomOrder[iToSwapWith] = randomOrder[i];
                    randomOrder[i] = tTmp;
                }
            }
        }

        /// <summary>
        /// If mark = 0, then all correct answers must be selected
        /// </summary>
        /// <param name="userSelected"></param>
        /// <param name="correctAnswers"></param>
        /// <param name="MarksPerItem"></param>
        /// <returns>
        /// >0 e2 - correct number of marks
        /// -1 e2 - unanswered, put down 0 marks
        /// -2 e2 - it needsMarking, can't get marks straight away
        /// 0  e2 - incorrect
        /// </returns>
        public static int mark<T>(List<T> userSelected, List<T> correctAnswers, int MarksPerItem)
        {
            // An empty selection is unanswered. Choosing more items than there are correct answers
            // needs a marker to decide.
            if (userSelected.Count == 0)
                return StaticValues.MARK_UNANSWERED;
            if (userSelected.Count > correctAnswers.Count)
                return StaticValues.MARK_NEEDSMARKING;

            int numCorrect = 0;

            // Each selection counts once if it equals any correct answer, and a repeated selection
            // is counted again. For example, with correct {A,B,C} and selected {A,C}, numCorrect
            // is 2.
            foreach( T sel in userSelected)
            {
                foreach (T cor in correctAnswers)
                {
                    if (sel.Equals(cor))
                    {
                        numCorrect++;
                        break;
                    }
                }
            }

            // With the all-needed scheme (0), the result is 1 or 0. In the example above it is 0,
            // because 2 is not 3. With 2 marks per item it would be 4.
            if (MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED)
            {
                if (numCorrect == correctAnswers.Count)
                    return 1;
                else
                    return 0;
            }
            else
            {
                return numCorrect * MarksPerItem;
            }

        }

        /// <summary>
        /// Determine the maximum number of marks based on marking scheme
        /// </summary>
        /// <param name="numOfCorrectAnswers">0 - single correct answers</param>
        /// <param name="MarksPerItem"></param>
        /// <returns></returns>
        public static int maxMarks(int numOfCorrectAnswers, int MarksPerItem)
        {
            // mark all needed
            if (MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED)
                return 1;
            else
                return numOfCorrectAnswers * MarksPerItem;
        }

        /// <summary>
        /// Parses the control name after its first three characters. For example, "btn12" gives 12.
        /// Names of three characters or fewer, or names that do not end in a number, give -1.
        /// </summary>
        public static int getIndexFromControlbyName(Control ctrl)
        {
            int theIndex;
            if (ctrl.Name.Length > 3)
            {
                if (int.TryParse(ctrl.Name.Substring(3), out theIndex))
                {
                    return theIndex;
                }
            }
            return -1;
        }
    }
}
