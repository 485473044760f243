using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Specifies cell editor available types.
   /// </summary>
   [ComVisible (true)]
      public enum eCellEditorType
   {
      /// <summary>
      /// Default cell editor.
      /// </summary>
      Default,
      /// <summary>
      /// Numeric Integer cell editor.
      /// </summary>
      NumericInteger,
      /// <summary>
      /// Numeric double cell editor.
      /// </summary>
      NumericDouble,
      /// <summary>
      /// Numeric currency cell editor.
      /// </summary>
      NumericCurrency,
      /// <summary>
      /// Date editor, displays only date.
      /// </summary>
      Date,
      /// <summary>
      /// Time editor, displays only time.
      /// </summary>
      Time,
      /// <summary>
      /// DateTime editor, displays both date and time.
      /// </summary>
      DateTime,
      /// <summary>
      /// Custom editor. Custom editor control need to be specified in that case.
      /// </summary>
      Custom,
   }
}
