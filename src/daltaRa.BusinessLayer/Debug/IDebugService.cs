using System;

namespace daltaRa.BusinessLayer.Debug
{
    /// <summary>
    /// Writes debug, error, warning and exception text to files.
    /// </summary>
    public interface IDebugService
    {
        void Write(string debugText);

        void WriteDebug(string debugText);

        /// <summary>
        /// Writes the debug to Debug folder documents folder
        /// If \DDX2000Run folder is found in the documents then it will use that folder path otherwise will create a new folder
        /// </summary>
        void WriteDebugError(string debugText);

        /// <summary>
        /// Writes an exception to the exceptions folder
        /// </summary>
        /// <param name="debugText"></param>
        void WriteException(string debugText);

        void WriteDebugError(Exception ex);

        void WriteDebugInfo(string debugText);

        void WriteDebugWarning(string debugText);

        string GetCallingMethodName();

        /// <summary>
        /// Deletes log files older than the given number of days.
        /// </summary>
        void CleanUpOldFiles(int afterNumOfDays);
    }
}
