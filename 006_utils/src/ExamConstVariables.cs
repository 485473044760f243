using System;

namespace utils
{
    /// <summary>
    /// File extensions and a shared error message used when storing and loading exams, results and
    /// files; the values are read as-is, so changing one stops older saved files from matching.
    /// </summary>
    public class ExamConstVariables
    {
        public ExamConstVariables() { }

        public static string taltetraExamResultsMainStoreExt = ".IRM";
        public static string taltetraExamStoreExt = ".IES";
        public static string taltetraExamFileStoreExt= ".IFS";
        public static string TaltetraOldExamSaveExt = ".exam";

        /// <summary>
        /// Message text for a file that fails to parse as XML.
        /// </summary>
        public static string InvalidXMLFILE = "Invalid XML file, the file may have been corrupted.";
    }

    /// <summary>exception object for when a file has been found to be invalid</summary>
    public class InvalidFileException : Exception
    {
        /// <summary>
        /// Wraps the underlying failure as the inner exception so the original cause stays
        /// attached.
        /// </summary>
        public InvalidFileException(string message, Exception inner)
            : base(message, inner)
        { }
    }

    /// <summary>exception object for when a file containing a question has been found to be invalid.</summary>
    public class InvalidQuestionException : Exception
    {
        public InvalidQuestionException(string message, Exception inner)
            : base(message, inner)
        { }
    }

    /// <summary>exception object for when a file containing an exam has been found to be invalid.</summary>
    public class InvalidExamException : Exception
    {
        public InvalidExamException(string message, Exception inner)
            : base(message, inner)
        { }
    }
}
