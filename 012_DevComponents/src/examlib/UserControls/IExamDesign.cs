using examdata.client.examProperties;

namespace examlib.UserControls
{
    /// <summary>
    /// Moving through and changing the question list of an exam being shown.
    /// </summary>
    public interface IExamDesign
    {
        void Next();
        void Previous();
        void SetQuestion(int i);
        void AppendQuestion(Question q);
        void DeleteQuestion(int iPos);
        Question getCurQuestion();
    }
}
