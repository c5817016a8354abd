/*
 * Holds the outcome of importing one record as four strings, and defines the column layout used to
 * show a list of these outcomes, with each column bound to one property by name.
 */
using System;
using System.Collections.Generic;
namespace daltaRa.BusinessLayer.Import
{
    public class ImportServiceLogEvent
    {
        public string RecordType { get; set; }
        public string RecordName { get; set; }
        public string CompletionStatus { get; set; }
        public string Message { get; set; }
        /// <summary>
        /// Produces "Type: Name, Status: S - Message", e.g. "Tool: T1, Status: Done - ok". Null
        /// properties concatenate as empty text.
        /// </summary>
        public override string ToString()
        {
            return RecordType + ": " + RecordName + ", Status: " + CompletionStatus + " - " + Message;
        }
    }

    public class ImportServiceLogEventColumnHeader
    {
        public string Name { get; set; }
        public string DataPropertyName { get; set; }
        /// <summary>
        /// Builds a new four-entry list on each call and reads no instance state. DataPropertyName
        /// uses nameof, so renaming an ImportServiceLogEvent property keeps the binding in step;
        /// Name is only the display text.
        /// </summary>
        public List<ImportServiceLogEventColumnHeader> GetColumnHeaders()
        {
            return new List<ImportServiceLogEventColumnHeader>
                    {
                        new ImportServiceLogEventColumnHeader {Name = "Record Type", DataPropertyName = nameof(ImportServiceLogEvent.RecordType)},
                        new ImportServiceLogEventColumnHeader {Name = "Record Name", DataPropertyName = nameof(ImportServiceLogEvent.RecordName)},
                        new ImportServiceLogEventColumnHeader {Name = "CompletionStatus", DataPropertyName = nameof(ImportServiceLogEvent.CompletionStatus)},
                        new ImportServiceLogEventColumnHeader {Name = "Message", DataPropertyName = nameof(ImportServiceLogEvent.Message)}
                    };
        }
    }
}
