using daltaRa.Common;
using TelroLix.Core;

namespace daltaRa.Database
{
    /// <summary>
    /// Each user's favourite rack classes. A row is keyed by ClassID together with Username.
    /// </summary>
    public class DbFavRackClassRepository : RepositoryBase<DbFavRackClass>, IRepository<DbFavRackClass>
    {
        public DbFavRackClassRepository(System.Data.Linq.DataContext dataContext)
            : base(dataContext, "")
        {
        }

        #region IRepository<DbFavRackClass> Members

        /// <summary>
        /// Returns true if the item exists
        /// </summary>
        /// <param name="rackClassID">RackClassID field</param>
        /// <returns></returns>
        public override bool Contains(string rackClassID)
        {
            try
            {
                // If the query fails, the same match is repeated in memory over all rows.
                return Count(c => c.ClassID == rackClassID) > 0;
            }
            catch
            {
                foreach (DbFavRackClass RackClass in GetAll())
                    if (RackClass.ClassID == rackClassID)
                        return true;
            }
            return false;
        }

        /// <summary>
        /// Returns true if the item exists
        /// </summary>
        /// <param name="item">Item to check</param>
        /// <returns></returns>
        public override bool Contains(DbFavRackClass item)
        {
            try
            {
                // Matches any user's favourite with this ClassID, not only the item's own user.
                return Count(c => c.ClassID == item.ClassID) > 0;
            }
            catch
            {
                foreach (DbFavRackClass RackClass in GetAll())
                    if (RackClass.ClassID == item.ClassID)
                        return true;
            }
            return false;
        }


        /// <summary>
        /// Returns true if the RackClassID exists for the selected User
        /// </summary>
        /// <param name="rackClassID">RackClassID field</param>
        /// <param name="user">User</param>
        /// <returns></returns>
        public bool ContainsForUser(string rackClassID, string user)
        {
            try
            {
                // This is the per-user check that GetSingleForUser depends on.
                return Count(c => c.ClassID == rackClassID && c.Username == user) > 0;
            }
            catch
            {
                foreach (DbFavRackClass RackClass in GetAll())
                    if (RackClass.ClassID == rackClassID && RackClass.Username == user)
                        return true;
            }
            return false;
        }

        /// <summary>
        /// Returns true if the RackClassID of the item exists for the item's User
        /// </summary>
        /// <param name="item">Item to check</param>
        /// <returns></returns>
        public bool ContainsForUser(DbFavRackClass item)
        {
            try
            {
                return Count(c => c.ClassID == item.ClassID && c.Username == item.Username) > 0;
            }
            catch
            {
                foreach (DbFavRackClass RackClass in GetAll())
                    if (RackClass.ClassID == item.ClassID && RackClass.Username == item.Username)
                        return true;
            }
            return false;
        }

        /// <summary>
        /// Returns a single database item based on the RackClassID or null if not found
        /// </summary>
        /// <param name="rackClassID">RackClassID to find</param>
        /// <returns></returns>
        public override DbFavRackClass GetSingle(string rackClassID)
        {
            return GetSingle(rackClassID, false);
        }

        /// <summary>
        /// Returns a single database item based on the RackClassID or null if not found
        /// </summary>
        /// <param name="rackClassID">RackClassID to find</param>
        /// <param name="throwException">Throw exception if not found</param>
        /// <returns></returns>
        public override DbFavRackClass GetSingle(string rackClassID, bool throwException)
        {
            // Ignores Username. When several users favour the same class, which row comes back is
            // up to base.GetSingle.
            if (Contains(rackClassID))
                return base.GetSingle(c => c.ClassID == rackClassID);

            if (throwException)
                throw new DbException(string.Format("RackClassID '{0}' not found", rackClassID));

            return (null);
        }

        /// <summary>
        /// Returns a single database item based on the RackClassID or null if not found
        /// </summary>
        /// <param name="rackClassID">RackClassID to find</param>
        /// <param name="user">User name</param>
        /// <returns></returns>
        public DbFavRackClass GetSingleForUser(string rackClassID, string user)
        {
            return GetSingleForUser(rackClassID, user, false);
        }

        /// <summary>
        /// Returns a single database item based on the RackClassID and User or null if not found
        /// </summary>
        /// <param name="rackClassID">RackClassID to find</param>
        /// <param name="user">User name</param>
        /// <param name="throwException">Throw exception if not found</param>
        /// <returns></returns>
        public DbFavRackClass GetSingleForUser(string rackClassID, string user, bool throwException)
        {
            // Checking first lets a missing row throw when throwException is set, instead of
            // returning null.
            if (ContainsForUser(rackClassID, user))
                return base.GetSingle(c => c.ClassID == rackClassID && c.Username == user);

            if (throwException)
                throw new DbException(string.Format("RackClassID '{0}' not found for User '{1}'", rackClassID, user));

            return (null);
        }
        #endregion
    }
}
