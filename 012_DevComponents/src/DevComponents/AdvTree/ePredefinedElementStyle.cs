using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies style type of the ElementStyle class.
   /// </summary>
   [ComVisible (true)]
      public enum ePredefinedElementStyle
   {
      /// <summary>
      /// Blue color style.
      /// </summary>
      Blue,
      /// <summary>
      /// Light Blue color style.
      /// </summary>
      BlueLight,
      /// <summary>
      /// Dark blue (Office 2007 Blue) color style.
      /// </summary>
      BlueNight,
      /// <summary>
      /// Yellow color style.
      /// </summary>
      Yellow,
      /// <summary>
      /// Green color style.
      /// </summary>
      Green,
      /// <summary>
      /// Red color style.
      /// </summary>
      Red,
      /// <summary>
      /// Purple color style.
      /// </summary>
      Purple,
      /// <summary>
      /// Cyan color style.
      /// </summary>
      Cyan,
      /// <summary>
      /// Orange color style.
      /// </summary>
      Orange,
      /// <summary>
      /// Light orange color style.
      /// </summary>
      OrangeLight,
      /// <summary>
      /// Magenta color style.
      /// </summary>
      Magenta,
      /// <summary>
      /// Blue mist color style.
      /// </summary>
      BlueMist,
      /// <summary>
      /// Purple mist color style.
      /// </summary>
      PurpleMist,
      /// <summary>
      /// Tan color style.
      /// </summary>
      Tan,
      /// <summary>
      /// Lemon color style.
      /// </summary>
      Lemon,
      /// <summary>
      /// Apple color style.
      /// </summary>
      Apple,
      /// <summary>
      /// Teal color style.
      /// </summary>
      Teal,
      /// <summary>
      /// Silver color style.
      /// </summary>
      Silver,
      /// <summary>
      /// Silver Mist color style.
      /// </summary>
      SilverMist,
      /// <summary>
      /// Gray color style.
      /// </summary>
      Gray
   }
}
