/*
 * Holds a workflow report event for display. WorkflowReportsService.Map fills it, turning the
 * stored tick timestamp into a local-time string and copying the other fields unchanged.
 */
using System;

using daltaRa.Database.WorkflowReports;


namespace daltaRa.BusinessLayer.WorkflowReports
{
    public class WorkflowReportEvent
    {
        /// <summary>
        /// This is local-time text produced by Map, not ticks.
        /// </summary>
        public String TimeStamp { get; set; }

        public String WorkflowStatus { get; set; }

        public String WorkflowProcess { get; set; }

        public Int32 TaskGroupIndex { get; set; }

        public Int32 TaskIndex { get; set; }

        public string TaskName { get; set; }

        public string TaskProcedure { get; set; }

        public String TaskProcedureAction { get; set; }

        public String TaskProcedureActionElement { get; set; }

        public String WorkflowReportEventDetails { get; set; }

    }
}
