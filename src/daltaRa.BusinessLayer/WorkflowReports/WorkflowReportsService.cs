/*
 * Gives the business layer access to stored workflow report events and workflow runs through one
 * DbUnitOfWorkWFRun. It reads events by run id or by tick range, adds and deletes events, deletes
 * runs, and maps stored events to display objects. Every method uses the unit of work held in
 * _unitOfWorkWFRun, so pending changes share it until a save. Removal and batch deletion save
 * immediately, while additions wait until SaveWFReportEvents is called.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using daltaRa.BusinessLayer.WorkflowReports;

using daltaRa.Database;
using daltaRa.Database.WorkflowReports;

namespace daltaRa.BusinessLayer.WorkflowReports
{
    public class WorkflowReportsService : IWorkflowReportsService
    {
        /// <summary>
        /// Used by every call on this instance. The parameterless constructor creates its own unit
        /// of work; the other constructor takes one from the caller.
        /// </summary>
        private readonly DbUnitOfWorkWFRun _unitOfWorkWFRun;


        public WorkflowReportsService()
        {
            _unitOfWorkWFRun = new DbUnitOfWorkWFRun();
        }

        public WorkflowReportsService(DbUnitOfWorkWFRun dbUnitOfWorkWFRun)
        {
            _unitOfWorkWFRun = dbUnitOfWorkWFRun;
        }

        public IEnumerable<DbWorkflowReportEvent> GetWorkflowReportEvents(string workflowRunId)
        {
            // Returned as the repository provides it, with no ordering and no ToList.
            return _unitOfWorkWFRun.WorkflowReportEventsRepository.GetDbWorkflowReportEvents(workflowRunId);
        }

        public List<DbWorkflowReportEvent> GetAllWorkflowReportEvents()
        {
            // Returns all events, ordered by their tick timestamp and copied into a list.
            return
                _unitOfWorkWFRun.WorkflowReportEventsRepository.GetAll().OrderBy(s => s.TimeStamp).ToList();
        }

        public List<WorkflowReportEvent> GetListOfWorkflowReportEventsByTicks(long startTicks, long endTicks)
        {
            // Each event in the tick range is converted with Map, so the timestamps come back as
            // local-time strings.
            var dbWorkflowReportEvents = _unitOfWorkWFRun.WorkflowReportEventsRepository.GetDbWorkflowReportEventsByDateTickRange(startTicks, endTicks).ToList();
            var workflowReportEvents = new List<WorkflowReportEvent>();
            foreach (var dbWorkflowReportEvent in dbWorkflowReportEvents)
            {
                workflowReportEvents.Add(Map(dbWorkflowReportEvent));
            }
            return workflowReportEvents;
        }

        public void RemoveFilteredReports(long startDate, long endDate)
        {
            var wfReports = _unitOfWorkWFRun.WorkflowReportEventsRepository.GetDbWorkflowReportEventsByDateTickRange(startDate, endDate);
            // The events are removed and then saved in the same call, so the deletion takes effect
            // at once.
            _unitOfWorkWFRun.WorkflowReportEventsRepository.RemoveReportEvents(wfReports);
            _unitOfWorkWFRun.WorkflowReportEventsRepository.SaveChanges();
        }

        public void AddWFReportEvent(DbWorkflowReportEvent dbWorkflowReportEvent)
        {
            // Details longer than 4000 characters are cut to their first 4000; for example, 4500
            // characters become 4000. Adding does not save: SaveWFReportEvents is the method in
            // this class that saves this repository.
            if(dbWorkflowReportEvent.WorkflowReportEventDetails.Length > 4000)
                dbWorkflowReportEvent.WorkflowReportEventDetails = dbWorkflowReportEvent.WorkflowReportEventDetails.Remove(4000);
            _unitOfWorkWFRun.WorkflowReportEventsRepository.Add(dbWorkflowReportEvent);
        }

        public List<DbWorkflowReportEvent> GetFilteredReportsByDateTickRange(long startDate, long endDate)
        {
            // Runs the same tick-range query as RemoveFilteredReports, with the results sorted by
            // timestamp.
            return _unitOfWorkWFRun.WorkflowReportEventsRepository.GetDbWorkflowReportEventsByDateTickRange(startDate, endDate).OrderBy(s => s.TimeStamp).ToList();
        }

        public daltaRa.Database.DbWorkflowRun GetWorkflowRun(string workflowRunId)
        {
            return _unitOfWorkWFRun.WfRun.GetSingle(workflowRunId);
        }

        public void BatchDelete_DbWorkflowRunEntries_ByWorkflowIDList(ref List<string> wfIds)
        {
            // Deletes the runs whose ids are listed, then saves immediately.
            _unitOfWorkWFRun.WfRun.BatchDelete(wfIds, false);
            _unitOfWorkWFRun.WfRun.SaveChanges();
        }

        public void SaveWFReportEvents()
        {
            _unitOfWorkWFRun.WorkflowReportEventsRepository.SaveChanges();
        }

        public WorkflowReportEvent Map(DbWorkflowReportEvent dbWorkflowReportEvent)
        {
            var wfReport = new WorkflowReportEvent();
            // The stored ticks are treated as UTC and turned into a local-time string; the other
            // fields are copied unchanged.
            wfReport.TimeStamp = (new DateTime(dbWorkflowReportEvent.TimeStamp)).ToLocalTime().ToString();
            wfReport.WorkflowStatus = dbWorkflowReportEvent.WorkflowStatus;
            wfReport.WorkflowProcess = dbWorkflowReportEvent.WorkflowProcess;
            wfReport.TaskGroupIndex = dbWorkflowReportEvent.TaskGroupIndex;
            wfReport.TaskIndex = dbWorkflowReportEvent.TaskIndex;
            wfReport.TaskName = dbWorkflowReportEvent.TaskName;
            wfReport.TaskProcedure = dbWorkflowReportEvent.TaskProcedure;
            wfReport.TaskProcedureAction = dbWorkflowReportEvent.TaskProcedureAction;
            wfReport.TaskProcedureActionElement = dbWorkflowReportEvent.TaskProcedureActionElement;
            wfReport.WorkflowReportEventDetails = dbWorkflowReportEvent.WorkflowReportEventDetails;

            return wfReport;
        }
    }
}
