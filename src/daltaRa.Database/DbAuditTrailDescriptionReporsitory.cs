/*
 * Repository over DbAuditTrailDescription rows keyed by Label, built on RepositoryBase with the
 * given DataContext. Lookups count matching rows first and fetch only when one exists.
 */
using System;
using System.Data.Linq;
using System.Linq.Expressions;
using TelroLix.Core;

namespace daltaRa.Database
{
    public class DbAuditTrailDescriptionReporsitory : TelroLix.Core.RepositoryBase<DbAuditTrailDescription>
    {
        public DbAuditTrailDescriptionReporsitory(DataContext dataContext)
            : base(dataContext, "")
        {
        }

        /// <summary>
        /// Returns false for an empty table as well as when no rows are found.
        /// </summary>
        public bool TableExist()
        {
            return Count() == 0 ? false : true;
        }

        public override bool Contains(string label)
        {
            return Count(c => c.Label == label) == 0 ? false : true;
        }

        public override bool Contains(DbAuditTrailDescription item)
        {
            return Count(c => c.Label == item.Label) == 0 ? false : true;
        }

        public override DbAuditTrailDescription GetSingle(string descriptionLabel)
        {
            return GetSingle(descriptionLabel, false);
        }

        /// <summary>
        /// A missing label returns null, or throws a DbException naming the label when
        /// throwException is true. The one-argument overload always passes false.
        /// </summary>
        public override DbAuditTrailDescription GetSingle(string label, bool throwException)
        {
            if (Contains(label))
            {
                return base.GetSingle(c => c.Label == label);
            }
            if (throwException)
            {
                throw new DbException(String.Format("Label '{0}' not found", label));
            }
            return null;
        }
    }
}
