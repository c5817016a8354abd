/*
 * Looks up system information records by string ID, overriding the base repository's single-record
 * fetches. Each fetch first counts matching rows and runs the query only when at least one exists,
 * so an unknown ID gives null instead of a failed query.
 */
using System.Data.Linq;
using System.Linq.Expressions;
using TelroLix.Core;

namespace daltaRa.Database
{
    public class DbSystemInformationRepository : RepositoryBase<DbSystemInformation>, IRepository<DbSystemInformation>, IReadOnlyRepository<DbSystemInformation>
    {
        public DbSystemInformationRepository(DataContext dataContext)
            : base(dataContext, "")
        {
        }

        /// <summary>
        /// An unknown ID returns null unless throwException is true, in which case a DbException
        /// naming the ID is thrown.
        /// </summary>
        public override DbSystemInformation GetSingle(string ID, bool throwException)
        {
            if (Contains(ID))
            {
                return GetSingle(c => c.ID == ID);
            }
            else
            {
                if (throwException)
                {
                    throw new DbException(string.Format("ID '{0}' not found", ID));
                }
            }
            return null;
        }

        public override DbSystemInformation GetSingle(string ID)
        {
            if (Contains(ID))
            {
                return GetSingle(c => c.ID == ID);
            }
            return null;
        }

        public override bool Contains(string ID)
        {
            // Counts the matches instead of loading one, so an ID stored twice still reports true.
            return (Count(c => c.ID == ID) != 0);
        }
    }
}
