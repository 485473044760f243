using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies how text that does not fit is trimmed. The values are explicit and out of
   /// declaration order. They equal System.Drawing.StringTrimming, from None 0 to EllipsisPath 5,
   /// so the two can be cast directly; do not renumber.
   /// </summary>
   [ComVisible (true)]
      public enum eStyleTextTrimming
   {
      /// <summary>
      /// Specifies that the string is broken at the boundary of the last character that would fit in 
      /// the layout rectangle.
      /// </summary>
      Character = 1,
      /// <summary>
      /// Specifies that if the string does not fit in the layout rectangle, an ellipsis character (…) is drawn
      /// in its place at the end of the line. No more characters are drawn after the last visible characters.
      /// </summary>
      EllipsisCharacter = 3,
      /// <summary>
      /// Specifies that if a string does not fit in the layout rectangle, an ellipsis (…)
      /// is inserted in the middle of the string, thereby preserving both the beginning
      /// and the end of the string.
      /// </summary>
      EllipsisPath = 5,
      /// <summary>
      /// Specifies that text is trimmed to the nearest word 
      /// boundary, and an ellipsis (…) is inserted at the end of the trimmed
      /// line. 
      /// </summary>
      EllipsisWord = 4,
      /// <summary>
      /// Specifies that no trimming should occur.
      /// </summary>
      None = 0,
      /// <summary>
      /// Specifies that the string is broken at the boundary of the last word that would fit in the layout rectangle. 
      /// </summary>
      Word = 2
   }
}
