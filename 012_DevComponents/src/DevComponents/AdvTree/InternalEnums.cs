/*
 * Declares four internal state enums, each with three to five members numbered upward from zero by
 * default.
 */
namespace DevComponents.AdvTree
{
   internal enum eInternalStateA
   {
      State0,
      State1,
      State2,
      State3
   }

   internal enum eInternalStateB
   {
      State0,
      State1,
      State2,
      State3
   }

   internal enum eInternalStateC
   {
      State0,
      State1,
      State2
   }

   internal enum eInternalStateD
   {
      State0,
      State1,
      State2,
      State3,
      State4
   }
}
