using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Represents the method that will convert checkboxitem value to Checked property.
   /// </summary>
   /// <param name="sender">Event sender object.</param>
   /// <param name="ea">Event arguments.</param>
   [ComVisible (true)]
      public delegate void CheckStateConvertEventHandler (object sender, CheckStateConvertEventArgs ea);
}
