/*
 * Publishes workflow messages to every subscriber of the static Messages event. Each helper
 * chooses a message ID and passes through the FireMessage overloads to the one that raises the
 * event. That call uses a null sender and holds a single static lock, so handlers run on the
 * calling thread and messages from different threads are delivered one at a time.
 */
using System;
using System.Diagnostics;

namespace daltaRa.Common
{
    public class wfMessageRouter
    {
        #region Fields
        static object m_syncRoot = new object();
        #endregion

        #region Events
        /// <summary>
        /// The compiler removes calls to Trace from any caller built without the TRACE symbol, so
        /// their arguments are not evaluated there either.
        /// </summary>
        [Conditional("TRACE")]
        public static void Trace(int groupNo, string taskID, string msg) { FireMessage(EnumMessageID.Trace, groupNo, taskID, msg); }

        /// <summary>
        /// Carries no group or task number. The message reaches the event with group -1 and an
        /// empty task ID, so its ToString uses the short form.
        /// </summary>
        public static void Error(string msg) { FireMessage(EnumMessageID.Error, string.Empty, msg); }
        public static void Description(int groupNo, int taskNo, string msg) { FireMessage(EnumMessageID.Description, groupNo, taskNo, msg); }
        public static void Error(int groupNo, int taskNo, string msg) { FireMessage(EnumMessageID.Error, groupNo, taskNo, msg); }
        public static void Information(int groupNo, int taskNo, string msg) { FireMessage(EnumMessageID.Information, groupNo, taskNo, msg); }
        public static void Validation(int groupNo, int taskNo, string msg) { FireMessage(EnumMessageID.Validation, groupNo, taskNo, msg); }
        public static void ValidateVolume(int groupNo, int taskNo, string msg) { FireMessage(EnumMessageID.ValidateVolume, groupNo, taskNo, msg); }
        public static void Warning(int groupNo, int taskNo, string msg) { FireMessage(EnumMessageID.Warning, groupNo, taskNo, msg); }
        public static void Summary(int groupNo, int taskNo, string msg) { FireMessage(EnumMessageID.Summary, groupNo, taskNo, msg); }

        #region FireMessage

        public static void FireMessage(EnumMessageID messageID, int groupNo, string taskID, string msg) { FireMessage(new wfMessageEventArgs(messageID, groupNo, taskID, msg)); }
        public static void FireMessage(EnumMessageID messageID, int groupNo, int taskNo, string msg) { FireMessage(new wfMessageEventArgs(messageID, groupNo, taskNo, msg)); }
        public static void FireMessage(EnumMessageID messageID, string msg) { FireMessage(messageID, string.Empty, msg); }
        public static void FireMessage(EnumMessageID messageID, string taskID, string msg) { FireMessage(messageID, -1, taskID, msg); }
        public static void FireMessage(EnumMessageID messageID, int groupNo, int taskNo, string msg, string keys) { FireMessage(new wfMessageEventArgs(messageID, groupNo, taskNo, msg, keys)); }
        /// <summary>
        /// Handlers run inside the lock. A handler that waits for another thread which fires a
        /// message in turn leaves both threads blocked. An exception from a handler reaches the
        /// caller and skips any later handlers.
        /// </summary>
        public static void FireMessage(wfMessageEventArgs args)
        {
            lock (m_syncRoot)
            {
                if (Messages != null) Messages(null, args);
            }
        }

        #endregion
        #endregion

        /// <summary>
        /// With no subscriber, FireMessage does nothing and the message is dropped.
        /// </summary>
        public static event EventHandler<wfMessageEventArgs> Messages;
    }
}
