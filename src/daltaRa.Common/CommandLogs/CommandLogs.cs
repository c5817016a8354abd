/*
 * Keeps one process-wide list of CommandLogEvent objects behind a single lock. Callers add events,
 * take a snapshot copy to write out, then pass that snapshot back so only the written events are
 * removed and events added in the meantime stay.
 */
using System;
using System.Collections.Generic;

namespace daltaRa.Common.CommandLogs
{
    public static class CommandLogs
    {
        private static List<CommandLogEvent> _commandLogEvents = new List<CommandLogEvent>();

        private static readonly object _lockObject = new object();

        public static void AddCommandLogEvent (CommandLogEvent commandLogEvent)
        {
            lock (_lockObject)
            {
                _commandLogEvents.Add(commandLogEvent);
            }
        }

        public static List<CommandLogEvent> GetCommandLogEventsCopy ()
        {
            lock (_lockObject)
            {
                return new List<CommandLogEvent>(_commandLogEvents);
            }
        }

        public static void RemoveWrittenCommandLogEvents (List<CommandLogEvent> commandLogEventsCopyList)
        {
            lock (_lockObject)
            {
               // Matching uses CommandLogEvent's Equals and GetHashCode through the HashSet, and
               // RemoveAll drops every live entry that matches, duplicates included.
               var logEventsToRemove = new HashSet<CommandLogEvent>(commandLogEventsCopyList);
                _commandLogEvents.RemoveAll((item) => logEventsToRemove.Contains(item));
            }
        }
    }
}
