/*
 * Base for data models. Its DataContext property reads the shared SysData.DataContext. It
 * implements the dispose pattern: Dispose(true) clears the stored context reference and suppresses
 * finalization.
 */
using System;
using daltaRa.Database;
using daltaRa.Data;

namespace daltaRa.Presentation.DataModels
{
    public class DataModelBase : IDisposable
    {
        protected DbDataContext m_dataContext;

        public DataModelBase(DbDataContext dataContext)
        {

        }

        protected DbDataContext DataContext
        {
            get { return SysData.DataContext; }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
            {
                return;
            }

            m_dataContext = null;
        }
    }
}
