/*
 * Defines a generic dictionary that writes and reads its entries as XML item, key and value
 * elements so XmlSerializer can store it. Question keeps its answer choices in such a dictionary,
 * keyed by char. When Exam is serialized, XmlSerializer reaches the dictionary through the
 * PossibleAnswers property. Question's marking members count correct choices, and failures in
 * either type go to the handler delegate held statically by Exam.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;
using ExamDll;

[XmlRoot("dictionary")]
public class SerializableDictionary<TKey, TValue> : Dictionary<TKey, TValue>, IXmlSerializable
{ 
    #region IXmlSerializable Members 
    public System.Xml.Schema.XmlSchema GetSchema() 
    { 
        return null; 
    } 

    public void ReadXml(XmlReader reader)
    {
        try
        {
            XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
            XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

            // A self-closed wrapper element has no end tag. Once it is consumed the method must
            // return, or it would read on into the parent's closing element.
            bool wasEmpty = reader.IsEmptyElement;
            reader.Read();

            if (wasEmpty)
                return;

            // Each pass consumes one item holding a key element and a value element, until the
            // wrapper's end element is reached.
            while (reader.NodeType != System.Xml.XmlNodeType.EndElement)
            {
                reader.ReadStartElement("item");

                reader.ReadStartElement("key");
                TKey key = (TKey)keySerializer.Deserialize(reader);
                reader.ReadEndElement();

                reader.ReadStartElement("value");
                TValue value = (TValue)valueSerializer.Deserialize(reader);
                reader.ReadEndElement();

                // Add throws on a duplicate key. The catch then keeps the entries read so far and
                // leaves the reader in the middle of the element.
                this.Add(key, value);

                reader.ReadEndElement();
                // MoveToContent skips whitespace between items, so the NodeType check sees either
                // the next item or the closing element.
                reader.MoveToContent();
            }
            reader.ReadEndElement();
        }
        catch (Exception e)
        {
            ExceptionHandlerDelegate del = Exam.GetExceptionHandlerDelegate();
            if (del != null)
                del(e);
        }
    }
    public void WriteXml(XmlWriter writer)
    {
        try
        {
            XmlSerializer keySerializer = new XmlSerializer(typeof(TKey));
            XmlSerializer valueSerializer = new XmlSerializer(typeof(TValue));

            // The wrapping element is not written here because the calling serializer writes it.
            // Each key and value gets its own element named after its type inside the key and
            // value elements.
            foreach (TKey key in this.Keys)
            {
                writer.WriteStartElement("item");

                writer.WriteStartElement("key");
                keySerializer.Serialize(writer, key);
                writer.WriteEndElement();

                writer.WriteStartElement("value");
                TValue value = this[key];
                valueSerializer.Serialize(writer, value);
                writer.WriteEndElement();

                writer.WriteEndElement();
            }
        }
        catch (Exception e)
        {
            ExceptionHandlerDelegate del = Exam.GetExceptionHandlerDelegate();
            if (del != null)
                del(e);
        }
    }
    #endregion

}

namespace ExamDll
{
    [Serializable]
    public class Question
    {
        private EQuestionType _type;
        private string _strTheWrittenAnswer = "";
        private string _strQuestion = null;
        private int _iQuestionNumber = -1;
        private bool _bPass = false;
        private SerializableDictionary<char, Answer> _possibleAnswers = null;

        #region properties
        public string TheWrittenAnswer { get { return _strTheWrittenAnswer; } set { _strTheWrittenAnswer = value; } }
        public EQuestionType QuestionType { get { return _type; } set { _type = value; } }
        public SerializableDictionary<char, Answer> PossibleAnswers { get { return _possibleAnswers; } set { _possibleAnswers = value; } }
        public string TheQuestion { get { return _strQuestion; } set { _strQuestion = value; } }
        public int QuestionNumber { get { return _iQuestionNumber; } set { _iQuestionNumber = value; } }
        public bool Pass { get { return _bPass; } set { _bPass = value; } }
        public int TotalMarksForQuestion
        {
            get
            {
                try
                {
                    int iMarks = 0;
                    foreach (KeyValuePair<char, Answer> pair in _possibleAnswers)
                    {
                        // Only correct choices count, so 4 choices of which 2 are correct give 2
                        // available marks.
                        if (pair.Value.IsCorrect)
                            iMarks++;
                    }
                    return iMarks;
                }
                catch (Exception e)
                {
                    ExceptionHandlerDelegate del = Exam.GetExceptionHandlerDelegate();
                    if (del != null)
                        del(e);
                    return 0;
                }
            }
        }
        #endregion

        /// <summary>
        /// This parameterless constructor is what XmlSerializer uses. Both constructors create an
        /// empty dictionary, so PossibleAnswers is not null unless it is set to null.
        /// </summary>
        public Question()
        {
            _possibleAnswers = new SerializableDictionary<char, Answer>();
        }
        public Question(string strQuestion, int iNum)
        {
            _strQuestion = strQuestion;
            _iQuestionNumber = iNum;
            _possibleAnswers = new SerializableDictionary<char, Answer>();
        }

        /// <summary>
        /// Counts correct choices that were selected and takes nothing off for wrong selections. A
        /// correct choice selected, a correct one unselected and a wrong one selected give 1. On an
        /// exception the count reached so far is returned.
        /// </summary>
        public int Mark()
        {
            int iMarks = 0;
            try
            {
                foreach (KeyValuePair<char, Answer> pair in _possibleAnswers)
                {
                    Answer a = pair.Value;
                    if (a.IsCorrect && a.Selected)
                    {
                        iMarks++;
                    }
                }
            }
            catch (Exception e)
            {
                ExceptionHandlerDelegate del = Exam.GetExceptionHandlerDelegate();
                if (del != null)
                    del(e);
            }
            return iMarks;
        }
    }
}
