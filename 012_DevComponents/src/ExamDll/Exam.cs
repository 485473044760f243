/*
 * Keeps an ordered list of questions and a cursor index, moves that cursor forward and back,
 * scores the answers, and converts the whole object to and from XML text. The navigation methods
 * set _iCurrentNum and then index the list with it, and the First, Last and Finished flags read
 * the same cursor. Mark sets the correct and passed counters to zero and then picks one of two
 * private scorers by exam type, which increment those counters as they go. Most methods catch
 * their own exceptions, pass them to one static handler delegate, and return a fallback such as
 * null, 0 or "error". Question and SerializableDictionary also read that delegate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Xml.Serialization;

namespace ExamDll
{
    public class Exam
    {
        private List<Question> _listQuestions = new List<Question>();
        /// <summary>
        /// Cursor into _listQuestions, where -1 means no question is selected yet. GetNextQuestion
        /// increments before it indexes, so the first call from -1 returns index 0.
        /// </summary>
        private int _iCurrentNum = -1;
        /// <summary>
        /// Both counters stay at -1 until Mark sets them to 0 and counts. Per question this counts
        /// whole questions answered right; per mark it counts correct choices that were selected.
        /// </summary>
        private int _iNumCorrect = -1;
        private int _iNumPassed = -1;
        private string _strExaminee = null;
        private EExamType _examType = EExamType.EXAMTYPE_PERMARK;
        private int _iExamDuration = 0;
        private bool _bExamComplete = false;
        /// <summary>
        /// Static, so setting it through any instance replaces the handler for every Exam. Question
        /// and SerializableDictionary fetch the same handler through GetExceptionHandlerDelegate.
        /// </summary>
        private static ExceptionHandlerDelegate _ExceptionHandlerDelegate = null;

        public void SetExceptionHandlerDelegate(ExceptionHandlerDelegate del) { _ExceptionHandlerDelegate = del; }
        public static ExceptionHandlerDelegate GetExceptionHandlerDelegate() { return _ExceptionHandlerDelegate; }

        #region properties
        public bool ExamComplete { set { _bExamComplete = value; } get { return _bExamComplete; } }
        public int CurrentQuestionArrayNumber { get { return _iCurrentNum; } set { _iCurrentNum = value; } }
        public int ExamDuration { get { return _iExamDuration; } set { _iExamDuration = value; } }
        public EExamType ExamType { get { return _examType; } set { _examType = value; } }
        public List<Question> Questions { get { return _listQuestions; } set { _listQuestions = value; } }
        public string Examinee { get { return _strExaminee; } set { _strExaminee = value; } }
        public int NumQuestions { get { return _listQuestions.Count; } }
        public int NumAvailableMarks
        {
            get
            {
                try
                {
                    // Per-question exams give one mark per question. Otherwise every possible
                    // answer counts, wrong ones included: two questions with 4 and 3 choices give
                    // 7. The catch returns 0, for example when a question's PossibleAnswers is
                    // null.
                    if (_examType == EExamType.EXAMTYPE_PERQUESTION)
                        return _listQuestions.Count;
                    else
                    {
                        int iMarks = 0;
                        foreach (Question q in _listQuestions)
                            iMarks += q.PossibleAnswers.Count;
                        return iMarks;
                    }
                }
                catch (Exception)
                {
                    return 0;
                }
            }
        }
        public int NumQuestionsCorrect { get { return _iNumCorrect; } set { _iNumCorrect = value; } }
        public int NumQuestionsPassed { get { return _iNumPassed; } set { _iNumPassed = value; } }
        /// <summary>
        /// With an empty list, Count - 1 is -1, so the untouched starting cursor of -1 also reports
        /// true.
        /// </summary>
        public bool FinishedQuestions { get { return (_iCurrentNum == _listQuestions.Count - 1) ? true : false; } }
        public bool FirstQuestion { get { return (_iCurrentNum == 0) ? true : false; } }
        public bool LastQuestion { get { return (_iCurrentNum == _listQuestions.Count - 2) ? true : false ; } }
        #endregion

        /// <summary>
        /// Numbers are 1-based in list order, so three questions become 1, 2 and 3 whatever numbers
        /// they held before.
        /// </summary>
        public void ResetQuestionNumbers()
        {
            for (int i = 0; i < _listQuestions.Count; i++)
                _listQuestions[i].QuestionNumber = i + 1;
        }
        public string GetSerializedIgnoreQuestion()
        {
            try
            {
                // Marking TheQuestion as ignored for Question drops the question text from the XML
                // and keeps answers and every other field.
                XmlAttributeOverrides overrides = new XmlAttributeOverrides();
                XmlAttributes ignore = new XmlAttributes();
                ignore.XmlIgnore = true;
                overrides.Add(typeof(Question), "TheQuestion", ignore);
                // XmlSerializer writes only public read/write properties, so get-only values such
                // as NumQuestions, NumAvailableMarks and the navigation flags are not in the
                // output.
                XmlSerializer s = new XmlSerializer(typeof(Exam), overrides);
                StringWriter writer = new StringWriter();
                s.Serialize(writer, this);
                string strSerialized = writer.ToString();
                return strSerialized;
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                // Callers get the literal "error" in place of XML and must check for it before
                // using the result.
                return "error";
            }
        }
        public string GetSerialized()
        {
            try
            {
                XmlSerializer s = new XmlSerializer(typeof(Exam));
                StringWriter writer = new StringWriter();
                s.Serialize(writer, this);
                string strSerialized = writer.ToString();
                return strSerialized;
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return "error";
            }
        }
        public void LoadSerialize(string strSerialized)
        {
            try
            {
                XmlSerializer ser = new XmlSerializer(typeof(Exam));
                StringReader reader = new StringReader(strSerialized);
                // The XML is deserialized into a separate instance and then copied field by field.
                // If deserializing throws, nothing has been copied yet and this instance is left
                // as it was.
                Exam e = (Exam)ser.Deserialize(reader);
                _iCurrentNum = e._iCurrentNum;
                _iNumCorrect = e._iNumCorrect;
                // The list from the temporary instance is adopted directly, not copied item by
                // item.
                _listQuestions = e._listQuestions;
                _strExaminee = e._strExaminee;
                _examType = e._examType;
                _iExamDuration = e._iExamDuration;
                _bExamComplete = e._bExamComplete;
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
            }
        }
        public void AddQuestion(Question q)
        {
            try
            {
                // No duplicate check is made and QuestionNumber is left as given;
                // ResetQuestionNumbers renumbers the list.
                _listQuestions.Add(q);
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
            }
        }
        /// <summary>
        /// Gets the first question
        /// </summary>
        public Question GetFirstQuestion()
        {
            try
            {
                // The cursor is set before indexing, so on an empty list the cursor ends at 0 and
                // the catch returns null.
                _iCurrentNum = 0;
                return _listQuestions[0];
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return null;
            }
        }
        /// <summary>
        /// Gets the last question
        /// </summary>
        public Question GetLastQuestion()
        {
            try
            {
                // On an empty list the index is -1, the lookup throws, and null is returned with
                // the cursor left at -1.
                _iCurrentNum = _listQuestions.Count - 1;
                return _listQuestions[_iCurrentNum];
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return null;
            }
        }
        /// <summary>
        /// Get the current question
        /// </summary>
        public Question GetCurrentQuestion()
        {
            try
            {
                return _listQuestions[_iCurrentNum];
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return null;
            }
        }
        /// <summary>
        /// GetPrevQuestion
        /// </summary>
        public Question GetPrevQuestion(bool bStart)
        {
            try
            {
                // bStart sets the cursor past the end before the decrement, so the index lands
                // on the last question.
                if (bStart)
                    _iCurrentNum = _listQuestions.Count;
                // Stepping back from index 0 leaves the cursor at -1, and the lookup throws so
                // null is returned. A following GetNextQuestion(false) then returns index 0 again.
                _iCurrentNum--;
                return _listQuestions[_iCurrentNum];
            }

            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return null;
            }
        }
        /// <summary>
        /// GetNextQuestion
        /// </summary>
        public Question GetNextQuestion(bool bStart)
        {
            try
            {
                // Resetting to -1 makes the increment land on 0. Stepping past the end leaves the
                // cursor equal to Count and returns null, and a following GetPrevQuestion(false)
                // returns the last question.
                if (bStart)
                    _iCurrentNum = -1;
                _iCurrentNum++;
                return _listQuestions[_iCurrentNum];
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return null;
            }
        }

        #region MarkPercent
        /// <summary>
        /// Works out the mark
        ///   a question is correct only if all the choices are correct
        /// </summary>
        private float PercentagePerQuestion()
        {
            try
            {
                foreach (Question q in _listQuestions)
                {
                    // Passed questions are counted and skipped, but they stay in the Count
                    // denominator below, so they lower the percentage.
                    if (q.Pass)
                    {
                        _iNumPassed++;
                        continue;
                    }
                    int iCorrect = 0; // counter for number of correct answers
                    // A choice counts when its selection matches its correctness: correct and
                    // selected, or wrong and left unselected. With a correct choice selected, a
                    // wrong one unselected and a wrong one selected, the count is 2 of 3, so the
                    // question is not correct.
                    foreach (KeyValuePair<char, Answer> pair in q.PossibleAnswers)
                    {
                        Answer a = pair.Value;
                        if (a.IsCorrect && a.Selected)
                        {
                            iCorrect++;
                        }
                        else if (!a.IsCorrect && !a.Selected)
                        {
                            iCorrect++;
                        }
                    }

                    if (iCorrect == q.PossibleAnswers.Count)
                    {
                        _iNumCorrect++;
                    }
                }
                // Four questions with three correct give 3 / 4 * 100 = 75. With no questions this
                // is 0 / 0 in float arithmetic, which yields NaN instead of throwing.
                float f = (float)_iNumCorrect / (float)(_listQuestions.Count);
                float fPercentage = f * 100;
                return fPercentage;
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return 0;
            }
        }
        /// <summary>
        /// Works out the mark
        ///   a question is correct every time a choice is correct
        /// </summary>
        private float PercentagePerMark()
        {
            try
            {
                int iTotal = 0;
                foreach (Question q in _listQuestions)
                {
                    // The total is added before the pass check, so a passed question's correct
                    // choices still enlarge the denominator but earn nothing. For example,
                    // question 1 has 2 correct choices with 1 selected, and question 2 is passed
                    // with 1 correct choice: 1 / 3 * 100 gives about 33.3.
                    iTotal += q.TotalMarksForQuestion;
                    if (q.Pass)
                    {
                        _iNumPassed++;
                        continue; // should be totaled for the marks
                    }
                    // Question.Mark counts only correct choices that were selected. Selecting a
                    // wrong choice takes nothing away.
                    _iNumCorrect += q.Mark();
                } // end q for

                float f = (float)_iNumCorrect / (float)(iTotal);
                float fPercentage = f * 100;
                return fPercentage;
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return 0;
            }
        }
        /// <summary>
        /// calculate a mark for the exam
        /// </summary>
        public float Mark()
        {
            try
            {
                // The scorers only increment these counters and the counters start at -1, so
                // without this reset repeated Mark calls would add onto earlier totals.
                _iNumCorrect = 0;
                _iNumPassed = 0;
                switch (_examType)
                {
                    case EExamType.EXAMTYPE_PERQUESTION:
                        return PercentagePerQuestion();
                    case EExamType.EXAMTYPE_PERMARK:
                        return PercentagePerMark();
                    default:
                        // The throw happens inside the try, so an unknown type reaches the handler
                        // delegate and Mark returns 0.
                        throw new Exception("exam type not supported [" + _examType.ToString() + "]");
                }
            }
            catch (Exception e)
            {
                if (_ExceptionHandlerDelegate != null)
                    _ExceptionHandlerDelegate(e);
                return 0;
            }
        }
        #endregion
    }
}
