/*
 * Repository for workflow report rows keyed by the string Reference. Contains counts matching rows
 * and falls back to scanning GetAll() if the count query throws. GetSingle checks Contains first,
 * so an unknown reference gives null or a DbException. CreateUniqueKey probes numeric keys through
 * Contains until it finds one that is free.
 */
using System;
using System.Data.Linq;
using System.Linq;
using System.Data.Linq.Mapping;
using TelroLix.Core;

namespace daltaRa.Database
{
    public class DbWorkflowReportsRepository : RepositoryBase<DbWorkflowReport>
    {
        public DbWorkflowReportsRepository(DataContext dataContext)
            : base(dataContext, "")
        {

        }

        public override bool Contains(string workflowReportsID)
        {
            try
            {
                return this.Count(c => c.Reference == workflowReportsID) != 0;
            }
            catch
            {
                foreach (var item in GetAll())
                {
                    if (item.Reference == workflowReportsID)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        public override bool Contains(DbWorkflowReport item)
        {
            return Contains(item.Reference);
        }

        /// <summary>
        /// This is a prefix match: "12" also returns rows whose Reference is "123" or "12-a".
        /// </summary>
        public IQueryable<DbWorkflowReport> SelectReportData(string WFReference)
        {
            return SelectBy(c => c.Reference.StartsWith(WFReference));
        }


        public override DbWorkflowReport GetSingle(string Reference)
        {
            return GetSingle(Reference, false);
        }

        public override DbWorkflowReport GetSingle(string Reference, bool throwException)
        {
            if (Contains(Reference))
            {
                return GetSingle(c => c.Reference == Reference);
            }
            else
            {
                if (throwException)
                {
                    throw new DbException(string.Format("workflowRunDataID '{0}' not found", Reference));
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Starts at the row count plus one and counts upward. With 5 rows whose references are "1"
        /// to "6" except "3", it tries "6", finds it taken, and returns "7". Free keys below the
        /// starting value are never tried.
        /// </summary>
        public string CreateUniqueKey()
        {
            int possibleKey = this.Count() + 1;

            while (true)
            {
                if (Contains(possibleKey.ToString()) == false)
                {
                    break;
                }

                possibleKey++;
            }

            return possibleKey.ToString();

        }
    }
}
