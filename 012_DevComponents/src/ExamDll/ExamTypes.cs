using System;

namespace ExamDll
{
    /// <summary>
    /// How an old-format exam is marked: one mark per question passed, or one per answer got right.
    /// </summary>
    public enum EExamType
    {
        EXAMTYPE_PERMARK,
        EXAMTYPE_PERQUESTION
    }

    /// <summary>
    /// The question kinds of the old (tablet) exam format: a written answer, or a choice of one
    /// or of many. The tablet writes a written answer as TYPE_WRITTEN and the import reads it as
    /// TYPE_ESSAY: the same kind under both spellings, the second listed last so that a value
    /// is written under its first name.
    /// </summary>
    public enum EQuestionType
    {
        TYPE_WRITTEN,
        TYPE_MULTIPLECHOICE_1,
        TYPE_MULTIPLECHOICE_MANY,
        TYPE_ESSAY = TYPE_WRITTEN
    }

    /// <summary>
    /// One possible answer of an old-format question: its text, whether it is a right answer and
    /// whether the examinee chose it.
    /// </summary>
    [Serializable]
    public class Answer
    {
        private string _strTheAnswer = "";
        private bool _bIsCorrect = false;
        private bool _bSelected = false;

        public string TheAnswer { get { return _strTheAnswer; } set { _strTheAnswer = value; } }
        public bool IsCorrect { get { return _bIsCorrect; } set { _bIsCorrect = value; } }
        public bool Selected { get { return _bSelected; } set { _bSelected = value; } }

        public Answer() { }
    }
}
