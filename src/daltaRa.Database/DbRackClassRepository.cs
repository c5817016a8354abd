/*
 * Repository for DbRackClass rows keyed by the string ClassID, built on the generic RepositoryBase
 * over a LINQ to SQL DataContext. Single-row lookups first ask Contains whether the ID exists and
 * fetch only when it does, so a missing ID never reaches the predicate fetch.
 */
using System;
using System.Data.Linq;
using System.Collections.Generic;
using System.Linq;
using TelroLix.Core;
using daltaRa.Common;
using TelroLix.Security;

namespace daltaRa.Database
{
    public class DbRackClassRepository : RepositoryBase<DbRackClass>
    {
        #region Constructors

        public DbRackClassRepository(DataContext dataContext)
            : base(dataContext, string.Empty)
        {
        }

        #endregion

        #region Overridden Functions

        /// <summary>
        /// Counts matching rows with a query. If that query throws, it loads every row through
        /// GetAll and compares in memory, stopping at the first match. The fallback uses C# string
        /// equality, which is case-sensitive, whereas the query's comparison is done by the
        /// database.
        /// </summary>
        public override bool Contains(string rackClassID)
        {
            bool result = false;

            try
            {
                result = (this.Count(c => c.ClassID == rackClassID) != 0);
            }
            catch
            {
                //force the exception to fire.
                foreach (DbRackClass rackClass in this.GetAll())
                {
                    if (rackClass.ClassID == rackClassID)
                    {
                        result = true;
                        break;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Same check as the string overload, using only item.ClassID; the item's other fields play
        /// no part.
        /// </summary>
        public override bool Contains(DbRackClass item)
        {
            bool result = false;

            try
            {
                result = (this.Count(c => c.ClassID == item.ClassID) != 0);
            }
            catch
            {
                //force the exception to fire.
                foreach (DbRackClass rackClass in this.GetAll())
                {
                    if (rackClass.ClassID == item.ClassID)
                    {
                        result = true;
                        break;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// A missing ID gives null rather than an exception.
        /// </summary>
        public override DbRackClass GetSingle(string rackClassID)
        {
            return (GetSingle(rackClassID, false));
        }

        /// <summary>
        /// With throwException true, a missing ID raises DbException naming it, for example
        /// "RackClassID 'R1' not found"; with false, it returns null. A found row costs two
        /// queries: the Contains count, then the fetch.
        /// </summary>
        public override DbRackClass GetSingle(string rackClassID, bool throwException)
        {
            DbRackClass result = null;

            if (Contains(rackClassID))
            {
                result = GetSingle(c => c.ClassID == rackClassID);
            }
            else
            {
                if (throwException)
                {
                    throw new DbException(string.Format("RackClassID '{0}' not found", rackClassID));
                }
            }

            return result;
        }

        #endregion

        #region Public Functions

        /// <summary>
        /// Deferred query over the table: nothing runs until it is enumerated, and it yields only
        /// rows where IsAccessory and IsVisible are both true.
        /// </summary>
        public IEnumerable<DbRackClass> GetAllPossibleAccessories()
        {
            return (from rc in this.Table where (rc.IsAccessory == true && rc.IsVisible == true) select rc);
        }

        #endregion
    }
}
