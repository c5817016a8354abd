/*
 * Looks up user access level rows, keyed by the integer AccessLevelID, through a LINQ to SQL
 * repository base, and can also run raw SQL on a separately opened data context. Each existence
 * check first asks the base class for a filtered count. If that query throws, the check falls back
 * to scanning GetAll() in memory and stops at the first match. The GetSingle variants call
 * Contains or ContainsID before fetching, so a missing level gives null or a DbException instead
 * of a failed single-row query.
 */
using System;
using System.Data.Linq;
using System.Collections.Generic;
using System.Linq;
using System.Data.Linq.Mapping;

namespace daltaRa.Database
{
    public class DbUserAccessLevelRepository : TelroLix.Core.RepositoryBase<DbUserAccessLevel>
    {
        
        public DbUserAccessLevelRepository(DataContext dataContext)
            : base(dataContext, "")
        {

        }

        /// <summary>
        /// The key arrives as text, so any string that int.Parse rejects, such as "abc", "" or
        /// null, is reported as absent instead of throwing, and callers can probe arbitrary keys.
        /// </summary>
        public override bool Contains(string levelString)
        {
            int level;
            try
            {
                level = int.Parse(levelString);
            }
            catch
            {
                return false;
            }
            return ContainsID(level);
        }
        
        private bool ContainsID(int accessLevelID)
        {
            try
            {
                // A count above zero means at least one row carries the ID; if the count query
                // cannot run, the catch repeats the same test over every row returned by GetAll().
                return this.Count(c => c.AccessLevelID == accessLevelID) != 0;
            }
            catch
            {
                foreach (var item in GetAll())
                {
                    if (item.AccessLevelID == accessLevelID)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        public override bool Contains(DbUserAccessLevel item)
        {
            try
            {
                // Only AccessLevelID is compared, so an item whose other fields differ from the
                // stored row still counts as present.
                return this.Count(c => c.AccessLevelID == item.AccessLevelID) != 0;
            }
            catch
            {
                foreach (DbUserAccessLevel DbItem in GetAll())
                {
                    if (DbItem.AccessLevelID == item.AccessLevelID)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        public bool ContainsAccessLevelTitle(string accessLevelTitle)
        {
            try
            {
                // In the fallback loop the title must match exactly, since C# string equality is
                // ordinal and case-sensitive; the count query uses whatever comparison the
                // database applies.
                return this.Count(c => c.AccessLevelTitle == accessLevelTitle) != 0;
            }
            catch
            {
                foreach (var item in GetAll())
                {
                    if (item.AccessLevelTitle == accessLevelTitle)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        public override DbUserAccessLevel GetSingle(string Level)
        {
            return GetSingle(Level, false);
        }

        public override DbUserAccessLevel GetSingle(string levelString, bool throwException)
        {
            // Contains has already parsed the string successfully when this branch runs, so the
            // parse below succeeds; for "3" with a stored row of ID 3 the result is that row.
            if (Contains(levelString))
            {
                int level;
                try
                {
                    level = int.Parse(levelString);
                }
                catch
                {
                    throw;
                }
                return GetSingle(c => c.AccessLevelID == level);
            }
            else
            {
                // A missing level throws only when throwException is true; the one-argument
                // overload passes false and so gets null.
                if (throwException)
                {
                    throw new DbException(string.Format("Level '{0}' in {1} not found", levelString, "UserAccessLevel"));
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Integer counterpart of GetSingle that skips parsing; throwException defaults to false,
        /// so a missing ID returns null unless the caller asks otherwise.
        /// </summary>
        public DbUserAccessLevel GetSingleByID(int accessLevelID, bool throwException = false)
        {
            if (ContainsID(accessLevelID))
            {
                return GetSingle(c => c.AccessLevelID == accessLevelID);
            }
            else
            {
                if (throwException)
                {
                    throw new DbException(string.Format("Level '{0}' in {1} not found", accessLevelID, "UserAccessLevel"));
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Does not use the repository's data context: it opens its own connection through
        /// daltaRaDatabase, runs the text as a command, closes the connection and returns the count
        /// that ExecuteCommand reports.
        /// </summary>
        public int ExecuteQuery_Write(string qry)
        {
            int result = 0;
            daltaRaDatabase db = new daltaRaDatabase();

            var connection = db.Open();
            DbDataContext ctx = new DbDataContext(connection);

            result = ctx.ExecuteCommand(qry);

            connection.Close();

            return result;
        }

        /// <summary>
        /// Every mapped row is copied into the list before the connection is closed, because the
        /// ExecuteQuery result is read from that connection as it is enumerated.
        /// </summary>
        public List<DbUserAccessLevel> ExecuteQuery_Read(string qry)
        {


            List<DbUserAccessLevel> result = new List<DbUserAccessLevel>();
            daltaRaDatabase db = new daltaRaDatabase();

            var connection = db.Open();
            DbDataContext ctx = new DbDataContext(connection);

            IEnumerable<DbUserAccessLevel> theResult = ctx.ExecuteQuery<DbUserAccessLevel>(qry);
            foreach (var line in theResult)
            {
                result.Add(line);
            }
            connection.Close();

            return result;

        }
    }
}
