/*
 * Looks up, checks and keys workflow rows through the shared repository base. Existence checks try
 * a counted query first and, if it throws, scan every row from GetAll instead. The ID and name
 * getters run such a check before fetching, so a missing row gives null or a DbException. New keys
 * are built from the row count and bumped until Contains reports them free.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Linq;

using TelroLix.Core;

using daltaRa.Common;

namespace daltaRa.Database
{
    public class DbWorkflowRepository : RepositoryBase<DbWorkflow>, IRepository<DbWorkflow>, IReadOnlyRepository<DbWorkflow>
    {
        #region Constructors and Destructors
        public DbWorkflowRepository(DataContext dataContext)
            : base(dataContext, daltaRaDbTableName.WORKFLOWS)
        {
        }
        #endregion

        #region Methods
        
        /// <summary>
        /// Any exception from the counted query is swallowed, and the answer is rebuilt by
        /// comparing WorkflowID on each row from GetAll.
        /// </summary>
        public override bool Contains(string workflowID)
        {
            try
            {
                return base.Count(c => c.WorkflowID == workflowID) != 0;
            }
            catch
            {
                IEnumerable<DbWorkflow> wfs = base.GetAll();

                foreach (DbWorkflow wf in wfs)
                {
                    if (wf.WorkflowID == workflowID)
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        /// <summary>
        /// This uses the same count-then-scan fallback as Contains, matching on Name.
        /// </summary>
        public bool ContainsByName(string name)
        {
            try
            {
                return base.Count(c => c.Name== name) != 0;
            }
            catch
            {
                IEnumerable<DbWorkflow> wfs = base.GetAll();

                foreach (DbWorkflow wf in wfs)
                {
                    if (wf.Name == name)
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        public override bool Contains(DbWorkflow item)
        {
            return Contains(item.WorkflowID);
        }

        public override DbWorkflow GetSingle(string workflowID)
        {
            return GetSingle(workflowID, false);
        }

        /// <summary>
        /// The Contains check runs first, so an unknown ID yields null, or a DbException when
        /// throwException is true, before base.GetSingle is reached.
        /// </summary>
        public override DbWorkflow GetSingle(string workflowID, bool throwException)
        {
            if (Contains(workflowID))
            {
                return base.GetSingle(c => c.WorkflowID == workflowID);
            }

            if (throwException)
            {
                throw new DbException(string.Format("workflowID '{0}' not found", workflowID));
            }

            return null;
        }


        /// <summary>
        /// No existence check runs here, unlike GetSingle by ID, so a missing file name gets
        /// whatever base.GetSingle does.
        /// </summary>
        public DbWorkflow GetSingleByFileName(string fileName)
        {
            return base.GetSingle(c => c.FileName == fileName);
        }

        public DbWorkflow GetSingleByName(string name)
        {
            try
            {
                if (base.Count(c => c.Name == name) == 0)
                {
                    return null;
                }
            }
            catch
            {
                IEnumerable<DbWorkflow> wfs = base.GetAll();

                foreach (DbWorkflow wf in wfs)
                {
                    if (wf.Name == name)
                    {
                        // The fallback scan only confirms that a match exists; the row is still
                        // fetched with base.GetSingle.
                        return base.GetSingle(c => c.Name == name);
                    }
                }

                return null;
            }

            return base.GetSingle(c => c.Name == name);
        }


        public DbWorkflow GetSingleByID(string wfID)
        {
            return base.GetSingle(c => c.WorkflowID== wfID);
        }

        public override string CreateUniqueKey()
        {
            const string WF_PREFIX = "WF";
            return CreateUniqueKey(WF_PREFIX);
        }
        
        public override string CreateUniqueKey(string prefix)
        {
            // With 3 rows and prefix WF, the first try is WF0004, then WF0005 if that is taken.
            // The 0000 format pads to four digits, so past 9999 the key simply grows longer.
            int nextKey = Count() + 1;
            string key;

            while (true)
            {
                key = string.Format("{0}{1:0000}", prefix, nextKey);

                if (!Contains(key))
                {
                    break; // exit while loop
                }

                ++nextKey;
            }

            return key;
        }

        public List<object> GetHeaderColumns(string id)
        {
            // Single quotes are doubled so the value stays inside the quoted SQL literal, and null
            // becomes an empty string before concatenation.
            string safeId = (id ?? string.Empty).Replace("'", "''");
            return DirectAccess.RunQuery_GetResultsAsListOfObjects(
                        @"Select WorkflowID, Name, CreatedDate, CreatedBy, ModifiedDate, ModifiedBy from Workflows where WorkflowID = '" + safeId + @"';");
        }

        #endregion
    }
}
