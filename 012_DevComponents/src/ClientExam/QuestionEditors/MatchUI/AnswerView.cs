using ClientExam;
using ClientShell;
using ExamControlLib;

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
