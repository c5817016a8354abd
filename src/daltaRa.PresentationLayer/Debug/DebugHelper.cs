using System;
using daltaRa.BusinessLayer.Debug;
using daltaRa.ApplicationLayer.Debug;

namespace daltaRa.PresentationLayer.Debug
{

    /// <summary>
    /// Helper class for debugging.
    /// </summary>
    public class DebugHelper
    {

        #region Public methods

        /// <summary>
        /// Writes a given message as debug log entry.
        /// </summary>
        /// <param name="debugText">Text for debug log entry</param>
        public static void Write(string debugText)
        {
            // Each call builds a new controller and service, so no state is kept in this helper
            // between calls.
            DebugController dc = new DebugController(new DebugService());
            dc.Write(debugText);
        }

        /// <summary>
        /// Writes a given message as debug log entry.
        /// </summary>
        /// <param name="debugText">Text for debug log entry</param>
        public static void WriteDebug(string debugText)
        {
            DebugController dc = new DebugController(new DebugService());
            dc.WriteDebug(debugText);
        }

        /// <summary>
        /// Writes a given message as debug log entry.
        /// </summary>
        /// <param name="debugText">Text for debug log entry</param>
        public static void WriteDebugError(string debugText)
        {
            // Text overload; the Exception overload below passes the exception object itself
            // rather than a message.
            DebugController dc = new DebugController(new DebugService());
            dc.WriteDebugError(debugText);
        }

        /// <summary>
        /// Writes a given message as debug log entry.
        /// </summary>
        /// <param name="debugText">Text for debug log entry</param>
        public static void WriteException(string debugText)
        {
            // Goes to the controller's WriteException, a separate path from WriteDebugError even
            // though both take plain text.
            DebugController dc = new DebugController(new DebugService());
            dc.WriteException(debugText);
        }

        /// <summary>
        /// Writes a given exception as debug log entry.
        /// </summary>
        /// <param name="ex">Exception for debug log entry</param>
        public static void WriteDebugError(Exception ex)
        {
            DebugController dc = new DebugController(new DebugService());
            dc.WriteDebugError(ex);
        }

        /// <summary>
        /// Writes a given message as debug info log entry.
        /// </summary>
        /// <param name="debugText">Text for debug log entry</param>
        public static void WriteDebugInfo(string debugText)
        {
            DebugController dc = new DebugController(new DebugService());
            dc.WriteDebugInfo(debugText);
        }

        /// <summary>
        /// Writes a given message as debug warning log entry.
        /// </summary>
        /// <param name="debugText">Text for debug log entry</param>
        public static void WriteDebugWarning(string debugText)
        {
            DebugController dc = new DebugController(new DebugService());
            dc.WriteDebugWarning(debugText);
        }

        /// <summary>
        /// Returns debug information about method, whoose name should be displayed
        /// and from which this call is executed.
        /// </summary>
        public static string GetCallingMethodName()
        {
            // This wrapper adds its own frame to the call stack between the caller and the
            // controller.
            DebugController dc = new DebugController(new DebugService());
            return dc.GetCallingMethodName();
        }

        /// <summary>
        /// Cleans up old files per number of days.
        /// </summary>
        public static void CleanUpOldFiles(int afterNumOfDays)
        {
            // No range check happens here; zero or negative day counts reach the controller
            // unchanged.
            DebugController dc = new DebugController(new DebugService());
            dc.CleanUpOldFiles(afterNumOfDays);
        }

        #endregion

    }

}
