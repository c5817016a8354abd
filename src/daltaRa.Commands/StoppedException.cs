/*
 * Defines an exception for stopped or aborted operations that writes its message to SysDebug's
 * exception log when constructed. Both constructors tag the logged text with a STOPPED prefix.
 */
using System;
using daltaRa.Common;

namespace daltaRa.Commands
{
    /// <summary>
    /// Exception representing a STOPPED exception.
    /// </summary>
    public class StoppedException : Exception
    {
        public StoppedException(String msg, Exception ex) : base(msg, ex)
        {
            // Only the logged text gets the prefix; base already holds the untouched msg. For
            // example, "Timeout" logs as "STOPPED Timeout", while "ABORTED by user" stays as is.
            if (!msg.StartsWith("STOPPED") && !msg.StartsWith("ABORTED"))
            {
                msg = string.Format("STOPPED {0}", msg);
            }
            // Logs the tagged text with the inner exception's message, source and stack trace.
            SysDebug.WriteException(string.Format("Stopped Exception: {0}{1}" +
                                                  "Exception Msg: {2}{1}" +
                                                  "Exception Source:{3}{1}" +
                                                  "Exception StackTrace:{4}{1}",
                                                  msg, Environment.NewLine,
                                                  ex.Message, ex.Source, ex.StackTrace));
        }

        /// <summary>
        /// With no inner exception, only the tagged message is logged.
        /// </summary>
        public StoppedException(String msg) : base(msg, null)
        {
            if (!msg.StartsWith("STOPPED") && !msg.StartsWith("ABORTED"))
            {
                msg = string.Format("STOPPED {0}", msg);
            }
            SysDebug.WriteException(string.Format("Stopped Exception: {0}{1}", msg, Environment.NewLine));
        }
    }
}
