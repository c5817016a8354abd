/*
 * Reads, checks and queues deletion of workflow report event rows, by run ID or by timestamp
 * range.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using TelroLix.Core;
using System.Data.Linq;

namespace daltaRa.Database.WorkflowReports
{
    public class DbWorkflowReportEventsRepository : RepositoryBase<DbWorkflowReportEvent>
    {
        public DbWorkflowReportEventsRepository(DataContext dataContext) : base(dataContext, "")
        {
        }

        public List<DbWorkflowReportEvent> GetDbWorkflowReportEvents(string workflowRunId)
        {
            // The database filters by run. AsEnumerable then moves the sort into memory, where
            // OrderBy keeps equal stamps in fetched order.
            return Table.Where(c => c.WorkflowRunId == workflowRunId).AsEnumerable().OrderBy(x => x.TimeStamp).ToList();
        }

        public IQueryable<DbWorkflowReportEvent> GetDbWorkflowReportEventsByDateTickRange(long startDate, long endDate)
            {
            // Start is inclusive and end is exclusive, so a range of 100 to 200 takes 100 but not
            // 200, and adjacent ranges never overlap. The query is deferred until it is
            // enumerated.
            return Table.Where(c => (c.TimeStamp >= startDate) && (c.TimeStamp < endDate));
        }

        public void RemoveReportEvents(IEnumerable<DbWorkflowReportEvent> dbReportEvents)
        {
            // Only marks the rows for deletion. Nothing is removed until SubmitChanges runs on the
            // data context.
            Table.DeleteAllOnSubmit(dbReportEvents);
        }

        public bool ContainsWorkflowReportEventsForWorkflowRun(string workflowRunId)
        {
            return Table.Any(c => c.WorkflowRunId == workflowRunId);
        }      
    }
}
