/*
 * Repository over DbAccessoryClass rows built on RepositoryBase with the supplied DataContext.
 * Lookups by ClassID first count matching rows, then fetch the single row only if one exists.
 */
using System;
using System.Data.Linq;
using System.Linq;
using System.Linq.Expressions;
using TelroLix.Core;
using daltaRa.Common;
using Newtonsoft.Json;

namespace daltaRa.Database
{
    public class DbAccessoryClassRepository : TelroLix.Core.RepositoryBase<DbAccessoryClass>
    {
        public DbAccessoryClassRepository(DataContext dataContext)
            : base(dataContext, "")
        {
        }

        /// <summary>
        /// Returns true once at least one row exists, so an empty table reports false.
        /// </summary>
        public bool TableExist()
        {
            return Count() == 0 ? false : true;
        }

        public override bool Contains(string classID)
        {
            return Count(c => c.ClassID == classID) == 0 ? false : true;
        }

        public override bool Contains(DbAccessoryClass item)
        {
            return Count(c => c.ClassID == item.ClassID) == 0 ? false : true;
        }

        public override DbAccessoryClass GetSingle(string accessoryClassID)
        {
            return this.GetSingle(accessoryClassID, false);
        }

        /// <summary>
        /// Runs two queries, the Count inside Contains and then the fetch. A missing ID returns
        /// null, or throws a DbException naming the ID when throwException is true. The
        /// one-argument overload always passes false.
        /// </summary>
        public override DbAccessoryClass GetSingle(string classID, bool throwException)
        {
            if (Contains(classID))
            {
                return base.GetSingle(c => c.ClassID == classID);
            }
            if (throwException)
            {
                throw new DbException(String.Format("ClassID '{0}' not found", classID));
            }
            return null;
        }

        public IQueryable<DbAccessoryClass> SelectAllAccessories()
        {
            return base.SelectAll();
        }
    }
}
