/*
 * Defines three smaller units of work, for the workflow-run, help and audit-trail databases, each
 * shaped like DbUnitOfWork. The constructor that runs decides where the single DataContext comes
 * from: a context handed in, a connection opened from a supplied database object, or a connection
 * the instance opens and keeps in a field so that Dispose can close it. Repository properties
 * build their repository on first get, always on that same context, and none of them subscribes to
 * events. Refresh forwards to the context. Dispose drops the context reference, closes the owned
 * connection and disposes the repository fields it checks.
 */
using System;
using System.Data.Common;
using System.Data.Linq;
using daltaRa.Database;
using daltaRa.Database.WorkflowReports;

namespace daltaRa.Database
{
    /// <summary>
    /// CARE:
    ///    update dispose as necesary when adding new repositories, failure to do so
    ///    can cause memory leaks
    /// </summary>
    public class DbUnitOfWorkWFRun : IDisposable
    {
        /// <summary>
        /// The context shared by the four repositories below.
        /// </summary>
        DataContext m_dataContext = null;
        DbConnection m_dbConnectionForTesting = null;

        DbWorkflowRunRepository m_wfRunRepository = null;
        DbWorkflowReportsRepository m_wfReportsRepository = null;
        DbVersionRepository m_wfReportVersionRepository = null;
        DbWorkflowReportEventsRepository m_workflowReportEventsRepository = null;
  
        /// <summary>
        /// The caller keeps ownership of this context; Dispose only forgets the reference.
        /// </summary>
        public DbUnitOfWorkWFRun(DataContext dataContext)
        {
            m_dataContext = dataContext;
        }
        public DbUnitOfWorkWFRun()
        {
            // Opens WFRunDataBase through a new daltaRaWFRunDatabase and keeps the connection, so
            // this instance closes it on Dispose.
            m_dbConnectionForTesting = new daltaRaWFRunDatabase().Open("WFRunDataBase");
            m_dataContext = new DbDataContext(m_dbConnectionForTesting);
        }

        /// <summary>
        /// The connection opened here is not kept in a field, so Dispose leaves it with the
        /// DbDataContext that wraps it.
        /// </summary>
        public DbUnitOfWorkWFRun(daltaRaWFRunDatabase db, string name)
        {
            DbConnection conn = db.Open(name);
            m_dataContext = new DbDataContext(conn);
        }

        public DbUnitOfWorkWFRun(string databasefolder, string databaseName)
        {
            var dbwfrun = new daltaRaWFRunDatabase();
            // Passes the folder string to Open and keeps the resulting connection, so Dispose
            // closes it.
            m_dbConnectionForTesting = dbwfrun.Open(databasefolder);
            m_dataContext = new DbDataContext(m_dbConnectionForTesting);
        }

        /// <summary>
        /// Works like DbUnitOfWork.Refresh: the entity must be tracked by this instance's context.
        /// </summary>
        public void Refresh(RefreshMode mode, object entity)
        {
            m_dataContext.Refresh(mode, entity);
        }
     
        /// <summary>
        /// The first get builds the repository on m_dataContext, and later gets return the same
        /// instance.
        /// </summary>
        public DbWorkflowRunRepository WfRun
        {
            get
            {
                if (m_wfRunRepository == null)
                {
                    m_wfRunRepository = new DbWorkflowRunRepository(m_dataContext);
                }

                return m_wfRunRepository;
            }
        }
        public DbWorkflowReportsRepository WfReports
        {
            get
            {
                if (m_wfReportsRepository == null)
                {
                    m_wfReportsRepository = new DbWorkflowReportsRepository(m_dataContext);
                }

                return m_wfReportsRepository;
            }
        }
        
        /// <summary>
        /// Uses the same repository type as DbUnitOfWork.Versions, but built on this class's
        /// context, so it works against whatever database this instance opened.
        /// </summary>
        public DbVersionRepository wfReportVersion
        {
            get
            {
                if (m_wfReportVersionRepository == null)
                {
                    m_wfReportVersionRepository = new DbVersionRepository(m_dataContext);
                }

                return m_wfReportVersionRepository;
            }
        }
        public DbWorkflowReportEventsRepository WorkflowReportEventsRepository
        {
            get
            {
                if (m_workflowReportEventsRepository == null)
                {
                    m_workflowReportEventsRepository = new DbWorkflowReportEventsRepository(m_dataContext);
                }
                return m_workflowReportEventsRepository;
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// When disposing is false it returns immediately; only the managed path releases anything.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
                return;

            // Drops the context reference without disposing the context.
            m_dataContext = null;
            // Only the parameterless and folder-and-name constructors set this connection.
            if (m_dbConnectionForTesting != null)
            {
                m_dbConnectionForTesting.Dispose();
                m_dbConnectionForTesting = null;
            }

            // Built repositories are disposed and set to null, so a repeated Dispose skips them.
            if (m_wfRunRepository != null)
            {
                m_wfRunRepository.Dispose();
                m_wfRunRepository = null;
            }

            if (m_wfReportsRepository != null)
            {
                m_wfReportsRepository.Dispose();
                m_wfReportsRepository = null;
            }
        }
        #endregion
    }

    /// <summary>
    /// Unit of work over the help database: one context and two repositories built on first get.
    /// </summary>
    public class DbUnitOfWorkHelp : IDisposable
    {
        DataContext m_dataContext = null;

        /// <summary>
        /// Only the parameterless constructor sets this, so only that connection is closed by
        /// Dispose.
        /// </summary>
        DbConnection m_dbConnection = null;

        DbHelpRepository m_helpRepository = null;
        DbVersionRepository m_helpVersionRepository = null;

        public DbUnitOfWorkHelp(DataContext dataContext)
        {
            m_dataContext = dataContext;
        }

        public DbUnitOfWorkHelp(daltaRaHelpDatabase db)
        {
            // Opens with the same "English" argument as the parameterless constructor. The
            // connection is not stored, so it stays with the new context.
            System.Data.Common.DbConnection conn = db.Open("English");
            m_dataContext = new DbDataContext(conn);
        }

        public DbUnitOfWorkHelp()
        {
            m_dbConnection = new daltaRaHelpDatabase().Open("English");
            m_dataContext = new DbDataContext(m_dbConnection);
        }

        public void Refresh(RefreshMode mode, object entity)
        {
            m_dataContext.Refresh(mode, entity);
        }

        public DbHelpRepository Help
        {
            get
            {
                if (m_helpRepository == null)
                {
                    m_helpRepository = new DbHelpRepository(m_dataContext);
                }
                return m_helpRepository;
            }
        }
        /// <summary>
        /// Version repository built on the help context.
        /// </summary>
        public DbVersionRepository HelpVersion
        {
            get
            {
                if (m_helpVersionRepository == null)
                {
                    m_helpVersionRepository = new DbVersionRepository(m_dataContext);
                }
                return m_helpVersionRepository;
            }
        }
        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
                return;

            m_dataContext = null;
            // Closes the connection only when the parameterless constructor opened it.
            if (m_dbConnection != null)
            {
                m_dbConnection.Dispose();
                m_dbConnection = null;
            }

            if (m_helpRepository != null)
            {
                m_helpRepository.Dispose();
                m_helpRepository = null;
            }
        }
        #endregion
    }


    /// <summary>
    /// Unit of work over the audit-trail database, with the same context and Dispose rules as the
    /// help class.
    /// </summary>
    public class DbUnitOfWorkAuditTrails : IDisposable
    {
        DataContext m_dataContext = null;
        /// <summary>
        /// Only the parameterless and single-string constructors set this connection, so only
        /// those connections are closed by Dispose.
        /// </summary>
        DbConnection m_dbConnectionForTesting = null;

        DbAuditTrailsRepository m_auditTrailsRepository = null;
        DbAuditTrailDescriptionReporsitory m_auditTrailDescriptionRepository = null;
        DbVersionRepository m_auditTrailsVersionRepository = null;

        public DbUnitOfWorkAuditTrails(DataContext dataContext)
        {
            m_dataContext = dataContext;
        }
        public DbUnitOfWorkAuditTrails(daltaRaAuditTrailsDatabase db)
        {
            // The connection is not stored, so it stays with the new context and Dispose does not
            // close it.
            System.Data.Common.DbConnection conn = db.Open("English");
            m_dataContext = new DbDataContext(conn);
        }
        public DbUnitOfWorkAuditTrails()
        {
            m_dbConnectionForTesting = new daltaRaAuditTrailsDatabase().Open("English");
            m_dataContext = new DbDataContext(m_dbConnectionForTesting);
        }

        /// <summary>
        /// Behaves exactly like the parameterless constructor. The string argument is not read, so
        /// any value, null included, selects this overload.
        /// </summary>
        public DbUnitOfWorkAuditTrails(string dummyVarSoWeCallThisConstructorDuringTesting)
        {
            m_dbConnectionForTesting = new daltaRaAuditTrailsDatabase().Open("English");
            m_dataContext = new DbDataContext(m_dbConnectionForTesting);
        }

        public void Refresh(RefreshMode mode, object entity)
        {
            m_dataContext.Refresh(mode, entity);
        }
     
        /// <summary>
        /// The first get builds the repository on the shared context, and later gets return the
        /// same instance.
        /// </summary>
        public DbAuditTrailsRepository AuditTrails
        {
            get
            {
                if (m_auditTrailsRepository == null)
                {
                    m_auditTrailsRepository = new DbAuditTrailsRepository(m_dataContext);
                }

                return m_auditTrailsRepository;
            }
        }

        public DbAuditTrailDescriptionReporsitory AuditTrailDescriptions
        {
            get
            {
                if (m_auditTrailDescriptionRepository == null)
                {
                    m_auditTrailDescriptionRepository = new DbAuditTrailDescriptionReporsitory(m_dataContext);
                }

                return m_auditTrailDescriptionRepository;
            }
        }

        public DbVersionRepository AuditTrailsVersion
        {
            get
            {
                if (m_auditTrailsVersionRepository == null)
                {
                    m_auditTrailsVersionRepository = new DbVersionRepository(m_dataContext);
                }

                return m_auditTrailsVersionRepository;
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
                return;

            // Drops the context reference without disposing it, then closes the owned connection
            // if there is one.
            m_dataContext = null;
            if (m_dbConnectionForTesting != null)
            {
                m_dbConnectionForTesting.Dispose();
                m_dbConnectionForTesting = null;
            }

            // The built audit-trail repository is disposed and set to null, so a repeated Dispose
            // skips it.
            if (m_auditTrailsRepository != null)
            {
                m_auditTrailsRepository.Dispose();
                m_auditTrailsRepository = null;
            }
        }
        #endregion
    }
}
