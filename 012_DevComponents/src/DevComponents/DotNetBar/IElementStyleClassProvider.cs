using System.Runtime.InteropServices;

namespace DevComponents.DotNetBar
{
   /// <summary>
   /// Defines interface for the object that provides element style classes.
   /// </summary>
   [ComVisible (true)]
      public interface IElementStyleClassProvider
   {
      /// <summary>
      /// Returns the element style registered under the given class name.
      /// </summary>
      ElementStyle GetClass (string className);
   }
}
