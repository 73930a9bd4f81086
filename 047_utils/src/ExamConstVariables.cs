using System;

namespace utils
{
    public class ExamConstVariables
    {
        public ExamConstVariables()
        {
        }

        //Save Extensions
        public static string taltetraExamResultsMainStoreExt = ".IRM";
        public static string taltetraExamStoreExt = ".IES";
        public static string taltetraExamFileStoreExt = ".IFS";
        public static string TaltetraOldExamSaveExt = ".exam";

        public static string InvalidXMLFILE = "Invalid XML file, the file may have been corrupted.";
    }

    #region MyExceptions

    /// <summary>
    /// An exception to handle errors in a particular exam question and its answer.
    /// </summary>
    public class InvalidQuestionException : Exception
    {
        public InvalidQuestionException(string message, Exception inner)
            : base(message, inner)
        { }
    }

    /// <summary>
    /// An exception to handle errors in a particular invalid exam.
    /// </summary>
    public class InvalidExamException : Exception
    {
        public InvalidExamException(string message, Exception inner)
            : base(message, inner)
        { }
    }

    public class InvalidFileException : Exception
    {
        public InvalidFileException(string message, Exception inner)
            : base(message, inner)
        { }
    }

    #endregion

}
