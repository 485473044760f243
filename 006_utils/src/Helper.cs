using System;
using System.Collections.Generic;
using System.Threading;
using System.Text;
using System.IO;

namespace utils
{
    /// <summary>sorts integers from largest to smallest.</summary>
    public class SortBackwardsComparer : IComparer<int>
    {
        /// <summary>
        /// Subtracting y from x gives a positive result when y is larger, which puts larger values
        /// first; values far apart (such as int.MinValue and a positive number) overflow and give
        /// the wrong sign.
        /// </summary>
        public int Compare(int x, int y)
        {
            return y - x;
        }

        public SortBackwardsComparer() { }
    }

    public static class Helper
    {
        /// <summary>
        /// Compares two strings position by position and keeps the characters of the first string
        /// that differ; runs of matching characters collapse to at most two dots. Returns null when
        /// nothing was appended.
        /// </summary>
        public static String Diff(String strOne, String strTwo)
        {
            char[] arrOne = strOne.ToCharArray();
            char[] arrTwo = strTwo.ToCharArray();

            StringBuilder builder = new StringBuilder();

            Int32 iSkipped = 0;

            // ONLY CARE ABOUT CHARACTERS THAT EXIST IN ARR TWO.
            for (int i = 0; i < arrOne.Length && i < arrTwo.Length; i++)
            {
                // The loop runs to the end of the shorter string. For example, "abcd" against
                // "abXd" compares indexes 0 to 3 and gives "..c.".
                if (arrOne[i] != arrTwo[i])
                {
                    builder.Append(arrOne[i]);
                    iSkipped = 0;
                }
                else
                {
                    // Only the first two matches in a row show as dots; a difference resets the
                    // count.
                    if (iSkipped < 2)
                    {
                        builder.Append(".");
                    }
                    iSkipped++;
                }
            }

            if (builder.Length > 0)
            {
                return builder.ToString();
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Moves an enum value forward or backward by changeVal positions in declaration order,
        /// wrapping around, so moving forward one from the last value lands on index 0.
        /// </summary>
        public static T changeEnum<T>(T stage, int changeVal)
        {
            T[] arrVals = (T[])Enum.GetValues(typeof(T));

            int pos = 0;

            // find current index we are at
            for (pos = 0; pos < arrVals.Length; pos++)
            {
                // If stage is not found, pos ends at Length, so the change starts from past the
                // end.
                if (stage.Equals(arrVals[pos]))
                    break;
            }

            // add index change
            pos += changeVal;

            // loop the array round
            for (; pos > (arrVals.Length - 1); pos -= arrVals.Length) { }

            // Negative positions are wrapped the same way, again stepping by Length.
            while (pos < 0)
                pos += arrVals.Length;

            return arrVals[pos];
        }

        /// <summary>
        /// Retries up to 50 times, 50 ms apart, while the file is locked by another process. A
        /// missing file stops the retries at once and ends in the same generic exception.
        /// </summary>
        public static byte[] FileReadAllBytesSafe(string szfName)
        {
            byte[] res = null;
            int iTry = 0;
            while (res == null && iTry < 50)
            {
                iTry++;
                try
                {
                    res = File.ReadAllBytes(szfName);
                }
                catch (FileNotFoundException)
                {
                    break;
                }
                catch (System.IO.IOException)
                {
                    Thread.Sleep(50);
                }
            }

            if (res == null)
                throw new Exception("Couldnt read locked file - retried for 50*50 millisecs");

            return res;
        }

        /// <summary>
        /// Returns three frames from the current stack trace, skipping the first three lines, which
        /// belong to the trace and this helper. It splits on '\n', so on Windows each line keeps its
        /// trailing '\r'.
        /// </summary>
        public static string getStackTrace()
        {
            string stack = System.Environment.StackTrace;
            string[] stackLines = stack.Split('\n');
            return "\n" + string.Join("\n", stackLines[3], stackLines[4], stackLines[5]);
        }
    }
}
