using ClientExam;

/// <summary>
/// editor for UI of question
/// </summary>
namespace ClientExam.QuestionEditors.MatchUI
{
   /// <summary>
   /// different views of the panes
   /// </summary>
   public enum AnswerView { None, Items, Correct }
}
