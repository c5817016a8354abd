/*
 * Reads workflow run data for reports through an injected IWorkflowReportsService, turning
 * database report events into WorkflowReportEvent objects and returning a run record by its ID.
 */
using System.Collections.Generic;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Database.WorkflowReports;
using daltaRa.Database;

namespace daltaRa.ApplicationLayer.WorkflowReports
{
    public class WorkflowReportsController
    {
        private readonly IWorkflowReportsService _workflowReportsService;

        public WorkflowReportsController(IWorkflowReportsService workflowReportsService)
        {
            _workflowReportsService = workflowReportsService;
        }

        /// <summary>
        /// Fetches the run's database events, then maps each one through the service's Map in the
        /// order returned; the result is a new list, empty when the service returns no events.
        /// </summary>
        public List<WorkflowReportEvent> GetWorkflowReportEvents(string workflowRunId)
        {
            var databaseWorkflowReportEvents = _workflowReportsService.GetWorkflowReportEvents(workflowRunId);

            var factWorkflowReportEvents = new List<WorkflowReportEvent>();
            foreach (var dbWorkflowReportEvent in databaseWorkflowReportEvents)
            {
                factWorkflowReportEvents.Add(_workflowReportsService.Map(dbWorkflowReportEvent));
            }

            return factWorkflowReportEvents;
        }

        public DbWorkflowRun GetWorkflowRun(string workflowRunId)
        {
            return _workflowReportsService.GetWorkflowRun(workflowRunId);
        }
    }
}
