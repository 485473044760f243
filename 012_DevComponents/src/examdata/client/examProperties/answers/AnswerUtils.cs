/*
 * Shared helpers for answer types. They convert milliseconds against a fixed 1970 epoch and make
 * string round trips of a student's answer XML and of an attachment's summary XML. They also
 * insert, search and shuffle lists, and score selected items against correct ones. mark and
 * maxMarks share one scheme, in which a MarksPerItem of 0 means all-or-nothing worth 1 mark.
 * getIndexFromControlbyName reads a number from a control's name after its first three characters.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using ExamData;

namespace examdata.client.examProperties.answers
{
    public static class AnswerUtils
    {
        /// <summary>
        /// The epoch's Kind is Unspecified and the conversions apply no time-zone shift, so a
        /// DateTime is measured exactly as given.
        /// </summary>
        public static readonly DateTime EPOCH = new DateTime(1970, 1, 1, 0, 0, 0, 0);

        public static DateTime ConvertMillisSince1970ToDateTime(UInt64 unixTimeStamp)
        {
            // Example: 1500 gives 1970-01-01 00:00:01.500.
            DateTime timestamp = EPOCH.AddMilliseconds(unixTimeStamp);
            return timestamp;
        }

        public static UInt64 ConvertDatetimeToMillisSince1970(DateTime dt)
        {
            TimeSpan span = dt - EPOCH;
            // Dates before the epoch clamp to 0 instead of failing the unsigned conversion;
            // 1970-01-01 00:00:02 gives 2000.
            if (span.TotalMilliseconds < 0)
            {
                return 0;
            }
            return Convert.ToUInt64(span.TotalMilliseconds);
        }

        public static String generateXMLStrForStudent(Question question)
        {
            if (question != null && question.answerDetail != null)
            {
                System.IO.StringWriter sw = new System.IO.StringWriter();
                System.Xml.XmlWriter writer = System.Xml.XmlWriter.Create(sw);
                // Wraps the student data in Ans and then in an element named for the answer type,
                // the same two-level shape that Question.PopulateFromXmlSerializer reads.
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

        public static void populateFromStudentXML(String stuXML, Question tmpQuest)
        {
            if (stuXML != null && tmpQuest != null && tmpQuest.answerDetail != null)
            {
                System.IO.StringReader sr = new System.IO.StringReader(stuXML);
                System.Xml.XmlTextReader reader = new System.Xml.XmlTextReader(sr);
                // With no resolver, external references in the string are not fetched while the
                // answer reads it.
                reader.XmlResolver = null;
                tmpQuest.answerDetail.PopulateFromXmlStudent(reader);
                reader.Close();
                sr.Close();
                reader = null;
                sr = null;
            }
        }

        public static String generateSummaryXML(AttachmentItem attach)
        {
            if (attach != null)
            {
                System.IO.StringWriter sw = new System.IO.StringWriter();
                System.Xml.XmlWriter writer = System.Xml.XmlWriter.Create(sw);
                attach.GetSummaryXML(writer);
                // Closing flushes the writer's buffered output into the StringWriter, so it must
                // happen before sw is read.
                writer.Close();
                return sw.ToString();
            }
            return null;
        }

        public static AttachmentItem populateAttachmentItemFromSummaryXML(String xml)
        {
            if (xml != null)
            {
                System.IO.StringReader sr = new System.IO.StringReader(xml);
                System.Xml.XmlTextReader reader = new System.Xml.XmlTextReader(sr);
                reader.XmlResolver = null;
                AttachmentItem attach = new AttachmentItem();
                attach.PopulateFromXmlSerializer(reader);
                reader.Close();
                sr.Close();
                reader = null;
                sr = null;
                return attach;
            }
            return null;
        }

        /// <summary>
        /// take an answer and add it in the required position of the supplied list
        /// </summary>
        public static void addAnswerToList<T>(List<T> list, T answer, int position)
        {
            // Position may equal Count, which appends; for a three-item list, positions 0 to 3 are
            // accepted.
            if (position < 0 || position > list.Count)
                throw new IndexOutOfRangeException(string.Format("position must be within range 0 to {0}", list.Count - 1));
            list.Insert(position, answer);
        }



        /// <summary>
        /// why on earth does this class not have an indexof function???!!!!
        /// </summary>
        public static int indexOf(List<Item> list, Item answer)
        {
            // Matching uses Equals, and a null answer never matches, so it returns -1 just as for
            // an item not in the list.
            for (int i = 0; i < list.Count; ++i)
            {
                Item itemB = answer;
                if (itemB != null)
                {
                    if (list[i].Equals(itemB))
                    {
                        return i;
                    }
                }
            }
            return -1;
        }
        public static void RandomizeOrder<T>(List<T> randomOrder)
        {

            Random random = new Random();
            int replaceIndex;
            T tmp;
            // loop around swapping places so each item ends up in a random place
            // start at the end and swap each item with any random one at or before it.
            for (int x = randomOrder.Count - 1; x > 0; --x)
            {
                //get random index up to x
                replaceIndex = random.Next(x + 1);

                // When the pick equals x the item stays where it is, which is one of the allowed
                // outcomes, so no swap is needed.
                if (replaceIndex != x)
                {

                    //store place we are swapping to first
                    tmp = randomOrder[replaceIndex];

                    //place current item into free place
                    randomOrder[replaceIndex] = randomOrder[x];

                    //place old item in the place of the new
                    randomOrder[x] = tmp;
                }
            }


        }
        public static int mark<T>(List<T> userSelected, List<T> correctAnswers, int MarksPerItem)
        {

            // -1 means nothing was selected and -2 means more items were picked than there are
            // correct answers; both are checked before scoring.
            if (userSelected.Count == 0)
            {
                return -1;
            }
            if (userSelected.Count > correctAnswers.Count)
            {
                return -2;
            }

            int numCorrect = 0;
            foreach (T selectedAnswer in userSelected)
            {
                foreach (T correctAnswer in correctAnswers)
                {
                    // Each selected item counts once if it equals any correct item, so a correct
                    // item selected twice scores twice.
                    if (selectedAnswer.Equals(correctAnswer))
                    {
                        numCorrect++;
                        break;
                    }
                }
            }

            // if MarksPerItem is 0 then this is a special case
            // then you either get 0 or the total mark for the answer
            if (MarksPerItem == 0)
            {
                // Example: with correct {A,B,C} and selected {A,C}, MarksPerItem 2 gives 4 but
                // MarksPerItem 0 gives 0; selecting {A,B,C} with MarksPerItem 0 gives 1.
                if (numCorrect == correctAnswers.Count)
                {
                    return 1;
                }
                else
                {
                    return 0;
                }
            }
            else
            {
                return numCorrect * MarksPerItem;
            }
        }




        public static int maxMarks(int numOfCorrectAnswers, int MarksPerItem)
        {
            // Mirrors mark: the all-or-nothing case is worth 1, and otherwise each correct answer
            // earns MarksPerItem.
            if (MarksPerItem == 0)
            {
                return 1;
            }
            else
            {
                return numOfCorrectAnswers * MarksPerItem;
            }
        }


        public static int getIndexFromControlbyName(Control ctrl)
        {
            int ret;
            // Example: "btn12" gives 12, while "btn" or "btnX" gives -1.
            if (ctrl.Name.Length > 3)
            {
                if (int.TryParse(ctrl.Name.Substring(3), out ret))
                {
                    return ret;
                }
            }
            return -1;
        }

        


    }
}
