using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Defines interface used to Provide Data-Binding support to the Bar-based controls.
   /// </summary>
   [ComVisible (true)]
      public interface IBindingSupport
   {
      bool AllowSelection { get; set; }
      int SelectedIndex { get; set; }
      System.Windows.Forms.BindingContext BindingContext { get; set; }
      System.Collections.IList ItemsCollection { get; }

      /// <summary>
      /// BeginUpdate and EndUpdate bracket batch changes to the items and should be called in
      /// pairs.
      /// </summary>
      void BeginUpdate ();
      void EndUpdate ();

      void InvokeDataNodeCreated (DataItemVisualEventArgs e);
   }
}
