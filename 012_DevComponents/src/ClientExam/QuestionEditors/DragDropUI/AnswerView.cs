using ClientExam;

/// <summary>
/// editor for UI of question
/// </summary>
namespace ClientExam.QuestionEditors.DragDropUI
{
   /// <summary>
   /// different views of the panes
   /// </summary>
   public enum AnswerView { None, Fixed, Locations, Answers, Correct }
}
