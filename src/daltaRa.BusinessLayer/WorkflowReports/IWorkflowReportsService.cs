/*
 * Declares a contract for adding and saving workflow report events and reading them back by
 * workflow run id or by a start and end tick range.
 */
using System.Collections.Generic;
using daltaRa.Database.WorkflowReports;

namespace daltaRa.BusinessLayer.WorkflowReports
{
    public interface IWorkflowReportsService
    {
        void AddWFReportEvent(DbWorkflowReportEvent dbWorkflowReport);
		void SaveWFReportEvents();
		IEnumerable<DbWorkflowReportEvent> GetWorkflowReportEvents(string workflowRunId);
		List<DbWorkflowReportEvent> GetFilteredReportsByDateTickRange(long startDate, long endDate);
        /// <summary>
        /// Unlike the range query above, this returns WorkflowReportEvent objects, the type Map
        /// produces from one database record.
        /// </summary>
        List<WorkflowReportEvent> GetListOfWorkflowReportEventsByTicks(long startTicks, long endTicks);
        WorkflowReportEvent Map(DbWorkflowReportEvent dbWorkflowReportEvent);
        daltaRa.Database.DbWorkflowRun GetWorkflowRun(string workflowRunId);
    }
}
