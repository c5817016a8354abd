/*
 * Stores and finds workflow run records keyed by WorkflowRunID through the shared repository base.
 * New keys come from a counter kept in the settings table, which CreateUniqueKey advances and
 * saves on each call. Create and RecoverWorkflowReport stamp the start time and current user onto
 * a record, and GetDbXML supplies the workflow file bytes for it.
 */
using System;
using System.Collections.Generic;
using System.Data.Linq;
using System.Linq;
using daltaRa.Common;
using TelroLix.Core;
using static daltaRa.Database.UofW;
namespace daltaRa.Database
{
	public class DbWorkflowRunRepository : RepositoryBase<DbWorkflowRun>
	{
		public DbWorkflowRunRepository(DataContext dataContext) : base(dataContext, "")
		{
		}
		public override bool Contains(string workflowRunID)
		{
			try
			{
				// If the database-side count throws, the catch block falls back to scanning every
				// row in memory.
				return base.Count((DbWorkflowRun c) => c.WorkflowRunID == workflowRunID) != 0;
			}
			catch
			{
				foreach (DbWorkflowRun current in base.GetAll())
				{
				    if (current.WorkflowRunID == workflowRunID)
				    {
				        return true;
				    }
				}
			}
            return false;
		}
		public override bool Contains(DbWorkflowRun item)
		{
			return this.Contains(item.WorkflowRunID);
		}
		public override DbWorkflowRun GetSingle(string workflowRunID)
		{
			// The single-argument overload never throws and returns null for an unknown ID.
			return this.GetSingle(workflowRunID, false);
		}
		public DbWorkflowRun GetLastWFRun()
		{
			DbWorkflowRun result;
			try
			{
				// Returns the run with the latest StartTime, or null when the table is empty or
				// the query fails.
				result = (from x in base.Table
				orderby x.StartTime descending
				select x).FirstOrDefault<DbWorkflowRun>();
			}
			catch
			{
				result = null;
			}
			return result;
		}
        public List<DbWorkflowRun> GetWorkflowRunEntriesByTick(long startTick, long endTick)
        {
            // Half-open range on EndTime: a run ending exactly at endTick goes into the next
            // window instead.
            return base.Table.Where<DbWorkflowRun>(c => c.EndTime >= startTick && c.EndTime < endTick).ToList();
        }
		public override DbWorkflowRun GetSingle(string workflowRunID, bool throwException)
		{
			// Existence is checked first so that a missing ID gives null or a DbException rather
			// than a base-class failure.
			if (this.Contains(workflowRunID))
			{
				return base.GetSingle((DbWorkflowRun c) => c.WorkflowRunID == workflowRunID);
			}
		if (!throwException)
		{
			return null;
		}
		throw new DbException(string.Format("workflowRunID '{0}' not found", workflowRunID));
		}
        public void UpdateWFRunFailureReason(string wfRunID, bool wfRecoverable = false)
        {
            if (this.Contains(wfRunID))
            {
                DbWorkflowRun dbWorkflowRun = base.GetSingle(x => x.WorkflowRunID == wfRunID);
                // Commits whatever changes are pending on the context for this run.
                base.SaveChanges();
            }
        }
        public override string CreateUniqueKey()
        {
            DbSettingRepository recordNums = UofWork.Settings;
            // Starts one past the stored highest number and steps up until no run uses the key.
            // With a stored 41, the first candidate is "WFR0042", and numbers past 9999 just grow
            // wider.
            int wfRecordNum = recordNums.GetInt("WFRHighestRecordNo") + 1;
            string newUniqueKeyValue;
            while (true)
            {
                newUniqueKeyValue = string.Format("{0}{1:0000}", "WFR", wfRecordNum);
                if (!this.Contains(newUniqueKeyValue))
                {
                    break;
                }
                wfRecordNum++;
            }
            DbSetting recordNo = recordNums.GetSingle("WFRHighestRecordNo");
            recordNo.Value = wfRecordNum.ToString();
            // The counter is saved right away, even before the new run itself is saved.
            recordNums.SaveChanges();
            return newUniqueKeyValue;
        }
        public void Delete(string workflowRunID)
        {
            DbWorkflowRun workflowRun = this.GetSingle(workflowRunID);
            // An unknown ID is ignored rather than reported.
            if (workflowRun == null)
            {
                return;
            }
            base.Delete(workflowRun);
        }
        public void BatchDelete(List<string> wfIds, bool saveChanges = false)
        {
            for (int i = 0; i < wfIds.Count; i++)
            {
                DbWorkflowRun dbWorkflowRun = this.GetSingle(wfIds[i]);
                if (dbWorkflowRun != null)
                {
                    this.Delete(dbWorkflowRun);
                }
            }
            // Without saveChanges the deletes stay pending until the caller saves.
            if (saveChanges)
            {
                this.SaveChanges();
            }
        }
        public DbWorkflowRun Create(string workflowID, string workflowName, byte[] data)
        {
            // The record is only built here and is not added to the table.
            DbWorkflowRun item = new DbWorkflowRun
            {
                WorkflowRunID = this.CreateUniqueKey(),
                WorkflowID = workflowID,
                WorkflowName = workflowName,
                WorkflowXML = data,
            };
            daltaRaDateTime time = new daltaRaDateTime();
    DateTime current = DateTime.Parse(time.GetStandardDateString(false));
            // The parsed date carries no time zone, so ToUniversalTime treats it as local before
            // the ticks are stored.
            current = current.ToUniversalTime();
            item.StartTime = current.Ticks;
            item.UserAccountID = ActiveSession.User.Username;
            return item;
        }
        public DbWorkflowRun RecoverWorkflowReport(string workflowID, string workflowName, byte[] data, string failedWorkflowRunID)
        {
            // Reuses the failed run's record, updating only its start time and user.
            DbWorkflowRun item = this.GetSingle(failedWorkflowRunID);
            daltaRaDateTime time = new daltaRaDateTime();
            DateTime current = DateTime.Parse(time.GetStandardDateString(false));
            current = current.ToUniversalTime();
            item.StartTime = current.Ticks;
            item.UserAccountID = ActiveSession.User.Username;
            return item;
        }
		public byte[] GetDbXML(string workflowName)
		{
			System.IO.FileStream fStream = null;
			System.IO.BinaryReader br = null;
			byte[] result;
			try
			{
				string filePath = System.IO.Path.Combine(daltaRaSpecialFolders.WorkflowsFolder, string.Format("{0}.Xml", workflowName));
				// The flag is one-shot: it is cleared here, so only this read uses the run file
				// instead of the named workflow file.
				if (AppGlobals.runWorkFlowWithoutSaving)
				{
					AppGlobals.runWorkFlowWithoutSaving = false;
					filePath = daltaRaSpecialFolders.RunFilePath;
				}
				fStream = new System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read);
				br = new System.IO.BinaryReader(fStream);
				result = br.ReadBytes((int)fStream.Length);
			}
			catch (Exception ex)
			{
				// Every read failure is rethrown as a general Exception that carries only the
				// original message.
				throw new Exception("Could not save Workflow to database (" + ex.Message + ")");
			}
			finally
			{
				if (fStream != null)
				{
					fStream.Close();
				}
				if (br != null)
				{
					br.Close();
				}
			}
			return result;
		}
	}
}
