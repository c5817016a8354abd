/*
 * Exception for command failures that logs itself through SysDebug.WriteException as soon as it is
 * built; the two-argument form also logs the inner exception's message, source and stack trace.
 */
using System;
using daltaRa.Common;
using System.Diagnostics;

namespace daltaRa.Commands
{
    public class CommandException : Exception
    {
        public CommandException(string msg, Exception ex) : base(msg, ex)
        {
            SysDebug.WriteException(string.Format("Command Exception: {0}{1}Exception Msg: {2}{1}Exception Source:{3}{1}Exception StackTrace:{4}{1}", msg, Environment.NewLine, ex.Message, ex.Source, ex.StackTrace));
        }

        public CommandException(string msg) : base(msg, null)
        {
            SysDebug.WriteException(string.Format("Command Exception: {0}{1}", msg, Environment.NewLine));
        }
    }
}
