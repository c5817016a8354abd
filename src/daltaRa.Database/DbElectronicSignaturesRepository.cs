using daltaRa.Common;
using TelroLix.Core;
using System.Collections.Generic;
using System.Linq;

namespace daltaRa.Database
{
    /// <summary>
    /// Repository for ElectronicSignatures that has all of the specialized methods to fetch values on this table
    /// </summary>
    public class DbElectronicSignaturesRepository : RepositoryBase<DbElectronicSignatures>, IRepository<DbElectronicSignatures>
    {
        /// <summary>
        /// Constructor for this repository
        /// </summary>
        /// <param name="dataContext">DataContext reference to the database</param>
        public DbElectronicSignaturesRepository(System.Data.Linq.DataContext dataContext)
            : base(dataContext, "")
        {
        }

        #region IRepository<DbElectronicSignatures> Members

        /// <summary>
        /// Returns true if the item exists
        /// </summary>
        /// <param name="classID">ElectronicRecordID field</param>
        /// <returns></returns>
        public override bool Contains(string classID)
        {
            // Despite the parameter name, this matches ElectronicRecordID, not ID.
            return (Count(c => c.ElectronicRecordID == classID) > 0);
        }

        /// <summary>
        /// Returns a single database item based on the ID or null if not found
        /// </summary>
        /// <param name="classID">ID to find</param>
        /// <returns></returns>
        public override DbElectronicSignatures GetSingle(string classID)
        {
            return (GetSingle(classID, false));
        }

        /// <summary>
        /// Returns a single electronic signature based on the TimeStamp or null if not found
        /// </summary>
        /// <param name="timeStamp">ElectronicSignatues TimeStamp</param>
        /// <returns></returns>
        public DbElectronicSignatures GetSingleByTimeStamp(long timeStamp)
        {
            return base.GetSingle(c => c.TimeStamp == timeStamp);
        }

        public DbElectronicSignatures GetSingleByRecordType_ID_TimeStamp(string eRecordType, string eRecordID, long timeStamp)
        {
            return base.GetSingle(c => c.ElectronicRecordType == eRecordType && c.ElectronicRecordID == eRecordID && c.TimeStamp == timeStamp);
        }

        /// <summary>
        /// Returns a single database item based on the ID or null if not found
        /// </summary>
        /// <param name="id">ID to find</param>
        /// <returns></returns>
        public DbElectronicSignatures GetSingleByID(string id)
        {
            return base.GetSingle(c => c.ID == id);
        }

        /// <summary>
        /// Returns a single database item based on the ID or null if not found
        /// </summary>
        /// <param name="id">ID to find</param>
        /// <param name="throwException">Throw exception if not found</param>
        /// <returns></returns>
        public override DbElectronicSignatures GetSingle(string id, bool throwException)
        {
            // The existence check and the fetch are both on ID.
            if (Count(c => c.ID == id) > 0)
                return base.GetSingle(c => c.ID == id);

            if (throwException)
                throw new DbException(string.Format("ClassID '{0}' not found", id));

            return (null);
        }

        public IEnumerable<DbElectronicSignatures> GetAll(string id, bool throwException = true)
        {
            // Returns a deferred query of every signature for the record. When nothing is found it
            // throws by default, or returns null rather than an empty sequence.
            if (Contains(id))
                return Table.Where(c => c.ElectronicRecordID == id);

            if (throwException)
                throw new DbException(string.Format("ClassID '{0}' not found", id));

            return (null);
        }
        #endregion
    }
}
