using daltaRa.Common;
using TelroLix.Core;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;


namespace daltaRa.Database
{
    /// <summary>
    /// Repository over the "AuditTrails" table. Events are identified by their TimeStamp.
    /// </summary>
    public class DbAuditTrailsRepository : RepositoryBase<DbAuditTrails>, IRepository<DbAuditTrails>
    {
        public DbAuditTrailsRepository(System.Data.Linq.DataContext dataContext)
            : base(dataContext, "AuditTrails")
        {
        }

        #region IRepository<AuditEvent> Members
        /// <summary>
        /// Reports true only when the table has rows, so an existing but empty table also returns
        /// false.
        /// </summary>
        public bool TableExist()
        {
            // Check if the AuditTrails table even exist;
            return (Count() != 0);
        }
        /// <summary>
        /// Returns true if the TimeStamp of the item exists
        /// </summary>
        /// <param name="item">Item to check</param>
        /// <returns></returns>
        public override bool Contains(DbAuditTrails item)
        {
            return (Count(c => c.TimeStamp == item.TimeStamp) > 0);
        }

        /// <summary>
        /// Returns a single database item based on the TimeStamp or null if not found
        /// </summary>
        /// <param name="TimeStamp">timeStamp to find</param>
        /// <returns></returns>
        public override DbAuditTrails GetSingle(string timeStamp, bool throwException)
        {
            // The Contains call is given the raw string. A timeStamp that is not numeric makes
            // Int64.Parse throw once Contains succeeds.
            if (Contains(timeStamp))
                return base.GetSingle(c => c.TimeStamp == Int64.Parse(timeStamp));

            if (throwException)
                throw new DbException(string.Format("AuditEvent '{0}' not found", timeStamp));

            return (null);
        }

        public IEnumerable<DbAuditTrails> GetAuditTrailsFilteredByDates(long startDate, long endDate)
        {
            // The range is half-open: startDate is included and endDate is excluded, so
            // consecutive ranges never count an event twice.
            return (Table.Where(c => c.TimeStamp >= startDate && c.TimeStamp < endDate));
        }

        public IEnumerable<DbAuditTrails> GetAuditEventsByActionsAndDescriptions(List<string> actions, List<string> descriptionsPatterns)
        {
            // ToList runs the action filter in SQL and pulls the rows into memory, because the
            // regex filter cannot be translated to SQL. An empty pattern list returns nothing.
            return (Table.Where(c => actions.Contains(c.Action)).ToList()
                                .Where(c => descriptionsPatterns.Any(dp => Regex.IsMatch(c.Description, dp))));
        }
        public IEnumerable<DbAuditTrails> GetAllAuditTrails()
        {
            return (GetAll());
        }

        public void RemoveAuditTrailEvents (IEnumerable<DbAuditTrails> dbAuditTrails)
        {
            // This only marks the rows for deletion. They are removed when SubmitChanges is called
            // on the same DataContext.
            Table.DeleteAllOnSubmit(dbAuditTrails);
        }

        /// <summary>
        /// Returns Audit Trail records between the time frames filtered by search phrase
        /// </summary>
        /// <param name="startDate">Start Date</param>
        /// <param name="endDate">End Date</param>
        /// <param name="searchPhrase"> Search Phrase</param>
        /// <returns></returns>
        public IEnumerable<DbAuditTrails> GetAuditTrailsFilteredByDateAndSearchPhrase(long startDate, long endDate,string searchPhrase)
        {
            // Each field is tested with Contains, which becomes a SQL LIKE with the phrase as a
            // substring. A row matches when any one field contains it.
            return (Table.Where(c => c.TimeStamp >= startDate && c.TimeStamp < endDate)
                .Where(c => c.UserName.Contains(searchPhrase) || c.UserName.Contains(searchPhrase)
                    || c.SoftwareVersion.Contains(searchPhrase) || c.SystemInfo.Contains(searchPhrase) || c.Area.Contains(searchPhrase)
                    || c.ElectronicRecord.Contains(searchPhrase) || c.Action.Contains(searchPhrase) || c.Description.Contains(searchPhrase)));
        }
        #endregion
    }
}
