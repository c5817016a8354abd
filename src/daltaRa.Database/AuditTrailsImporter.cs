/*
 * Holds a LINQ to SQL DataContext and a DbUnitOfWorkAuditTrails built on it at construction, and
 * releases both through the protected Dispose pattern.
 */
using System.Data.Linq;
using TelroLix.Core;

namespace daltaRa.Database
{
    public class AuditTrailsImporter
    {
        DataContext m_dataContext;
        public DbUnitOfWorkAuditTrails m_unitOfWorkAuditTrails;

        public AuditTrailsImporter(DataContext dataContext)
        {
            m_dataContext = dataContext;
            m_unitOfWorkAuditTrails = new DbUnitOfWorkAuditTrails(dataContext);
        }

        /// <summary>
        /// Only a true argument does any work. Nulling the unit of work after disposing it makes a
        /// repeated call skip the inner Dispose.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (m_unitOfWorkAuditTrails != null)
                {
                    m_unitOfWorkAuditTrails.Dispose();
                    m_unitOfWorkAuditTrails = null;
                }
                m_dataContext = null;
            }
        }
    }
}
