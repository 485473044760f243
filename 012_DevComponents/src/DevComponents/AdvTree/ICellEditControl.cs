using System;
using System.Runtime.InteropServices;

namespace DevComponents.AdvTree
{
   /// <summary>
   /// Defines the required interface that cell edit control must implement.
   /// </summary>
   [ComVisible (true)]
      public interface ICellEditControl
   {
      /// <summary>
      /// Called when edit control should be put into a bind mode and be created.
      /// </summary>
      void BeginEdit ();
      /// <summary>
      /// Called when editing is no longer necessary and control should be disposed.
      /// </summary>
      void EndEdit ();

      /// <summary>
      /// Gets or sets current value of the edit control.
      /// </summary>
      object CurrentValue { get; set; }

      /// <summary>
      /// Raised by the editor when the user commits the value.
      /// </summary>
      event EventHandler EditComplete;

      /// <summary>
      /// Raised when editing is abandoned without committing.
      /// </summary>
      event EventHandler CancelEdit;

      /// <summary>
      /// Gets or sets whether the edit control wraps text.
      /// </summary>
      bool EditWordWrap { get; set; }
   }
}
