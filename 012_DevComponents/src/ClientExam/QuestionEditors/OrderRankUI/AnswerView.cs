using ClientExam;

/// <summary>
/// editor for UI of question
/// </summary>
namespace ClientExam.QuestionEditors.OrderRankUI
{
   /// <summary>
   /// different views of the panes
   /// </summary>
   public enum AnswerView { Items, StartOrder, Correct }
}
