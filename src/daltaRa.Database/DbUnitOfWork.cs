/*
 * Groups the repositories of the main database behind one LINQ to SQL DataContext, so every
 * repository a caller touches reads and tracks entities through the same context. The constructor
 * that runs decides where that context comes from: a context handed in by the caller, a connection
 * opened from a supplied daltaRaDatabase, or a connection this instance opens itself and later
 * closes. Each repository property builds its repository on first get with the shared context, and
 * most of them also attach the private EntityAdded handler. GetAllUserAccessLevelPermissions joins
 * three of those repositories into one flat permission listing. Dispose closes a self-opened
 * connection and disposes the repository fields it checks that are not null.
 */
using System;
using System.Collections.Generic;
using System.Data.Linq;
using System.Linq;
using daltaRa.Database.Permissions;
using System.Data;
using System.Data.Common;
using System.Data.SqlServerCe;

namespace daltaRa.Database
{
    public class DbUnitOfWork : IDisposable
    {
        /// <summary>
        /// The one context that every repository built by the getters below receives; it is set
        /// once by whichever constructor ran and set to null by Dispose.
        /// </summary>
        DataContext m_dataContext = null;
        /// <summary>
        /// Only the parameterless and folder-and-name constructors set this, and it is the only connection this class
        /// closes itself. Connections opened by the other constructors stay with their DataContext.
        /// </summary>
        DbConnection m_dbConnectionForTesting = null;

        /// <summary>
        /// Every repository field starts null and is filled on the first get of its property, so a
        /// non-null field means that repository exists and shares m_dataContext.
        /// </summary>
        DbAccessoryRepository m_accessoryRepository = null;
        DbAccessoryClassRepository m_accessoryClassRepository = null;
        DbAuditTrailsRepository m_auditTrailsRepository = null;
        DbRackClassRepository m_rackClassRepository = null;
        DbFavRackClassRepository m_favRackClassRepository = null;
        DbResourceRepository m_resourceRepository = null;
        DbTaskRepository m_taskRepository = null;

        DbToolParameterRepository m_toolParameterRepository = null;
        DbToolClassRepository m_toolClassRepository = null;
        DbToolRepository m_toolRepository = null;
        DbToolCalibrationHistoryReporitory m_toolCalibrationHistoryReporisoty = null;

        DbSubToolParameterRepository m_subToolParameterRepository = null;
        DbSubToolClassRepository m_subToolClassRepository = null;
        DbElectronicSignaturesRepository m_electronicSignaturesRepository = null;
        DbSystemInformationRepository m_systemInformationRepository = null;

        DbObjectRepository m_tubeRepository = null;
        DbVersionRepository m_versionRepository = null;
        DbWorkflowRepository m_workflowRepository = null;
        DbWorkflowRunRepository m_workflowRunRepository = null;
        DbHelpRepository m_helpRepository = null;
        DbWorkflowReportsRepository m_workflowDataRepository = null;

        /// <summary>
        /// The three permission-related repositories that GetAllUserAccessLevelPermissions joins;
        /// the setters of their properties also accept a replacement instance.
        /// </summary>
        DbPermissionRepository m_permissionRepository = null;
        DbUserAccessLevelRepository m_userAccessLevelRepository = null;
        DbUserAccessLevelPermissionRepository m_userAccessLevelPermissionRepository = null;
        DbUserRepository m_userRepository = null;
        DbSettingRepository m_settingRepository = null;
        DbRackRepository m_rackRepository = null;

        /// <summary>
        /// Wraps a context the caller already owns. Dispose only drops this reference and never
        /// disposes the context, so the context stays usable by its owner afterwards.
        /// </summary>
        public DbUnitOfWork(DataContext dataContext)
        {
            m_dataContext = dataContext;
        }

        /// <summary>
        /// Opens a connection through the given database object and wraps it in a new
        /// DbDataContext. If Open throws, the exception propagates before any context is assigned.
        /// </summary>
        public DbUnitOfWork(daltaRaDatabase db)
        {
            DbConnection conn = db.Open();
            m_dataContext = new DbDataContext(conn);
        }

        /// <summary>
        /// Creates its own daltaRaDatabase with no arguments, so which database is opened depends
        /// entirely on that type's defaults.
        /// </summary>
        public DbUnitOfWork()
        {
            m_dbConnectionForTesting = new daltaRaDatabase().Open();
            m_dataContext = new DbDataContext(m_dbConnectionForTesting);
        }

        /// <summary>
        /// Has the same connection ownership as the parameterless constructor, but the database
        /// object is given the folder and name before Open is called.
        /// </summary>
        public DbUnitOfWork(string databasefolder, string databaseName)
        {
            var dbprep = new daltaRaDatabase(databasefolder, databaseName);
            m_dbConnectionForTesting = dbprep.Open();
            m_dataContext = new DbDataContext(m_dbConnectionForTesting);
        }

        /// <summary>
        /// This class has no save method of its own. Callers use the returned shared context, for
        /// example to call SubmitChanges, which sends the pending changes tracked through all of
        /// these repositories together.
        /// </summary>
        public DataContext GetContext()
        {
            return m_dataContext;
        }

        /// <summary>
        /// Passes straight through to DataContext.Refresh, so the entity must be tracked by this
        /// shared context. The mode decides whether database values overwrite the current values
        /// (OverwriteCurrentValues) or are merged beneath them (KeepChanges, KeepCurrentValues).
        /// </summary>
        public void Refresh(RefreshMode mode, object entity)
        {
            m_dataContext.Refresh(mode, entity);
        }

        #region toolRelated

        /// <summary>
        /// Built on first get with the shared context. Unlike most getters in this class, it does
        /// not attach EntityAdded.
        /// </summary>
        public DbAccessoryRepository Accessories
        {
            get
            {
                if (m_accessoryRepository == null)
                {
                    if (m_accessoryRepository == null)
                    {
                        m_accessoryRepository = new DbAccessoryRepository(m_dataContext);
                    }
                }
                return m_accessoryRepository;
            }
        }

        /// <summary>
        /// This is the lazy pattern most properties below follow. The first get creates the
        /// repository on m_dataContext and attaches EntityAdded, and later gets return that same
        /// instance, so two reads within one unit of work see one repository and one subscription.
        /// </summary>
        public DbAccessoryClassRepository AccessoryClass
        {
            get
            {
                if (m_accessoryClassRepository == null)
                {
                    m_accessoryClassRepository = new DbAccessoryClassRepository(m_dataContext);
                    m_accessoryClassRepository.EntityAdded += this.EntityAdded;
                }

                return m_accessoryClassRepository;
            }
        }

        public DbAuditTrailsRepository AuditTrails
        {
            get
            {
                if (m_auditTrailsRepository == null)
                {
                    m_auditTrailsRepository = new DbAuditTrailsRepository(m_dataContext);
                    m_auditTrailsRepository.EntityAdded += this.EntityAdded;
                }
                return m_auditTrailsRepository;
            }
        }

        /// <summary>
        /// Created without an EntityAdded subscription, as are Versions, WorkflowRun, Help,
        /// ElectronicSignatures and SystemInformation.
        /// </summary>
        public DbRackRepository Racks
        {
            get
            {
                if (m_rackRepository == null)
                {
                    m_rackRepository = new DbRackRepository(m_dataContext);
                }
                return m_rackRepository;
            }
        }

        public DbRackClassRepository RackClasses
        {
            get
            {
                if (m_rackClassRepository == null)
                {
                    m_rackClassRepository = new DbRackClassRepository(m_dataContext);
                    m_rackClassRepository.EntityAdded += this.EntityAdded;
                }

                return m_rackClassRepository;
            }
        }

        public DbFavRackClassRepository FavRackClasses
        {
            get
            {
                if (m_favRackClassRepository == null)
                {
                    m_favRackClassRepository = new DbFavRackClassRepository(m_dataContext);
                    m_favRackClassRepository.EntityAdded += this.EntityAdded;
                }

                return m_favRackClassRepository;
            }
        }

        /// <summary>
        /// The single handler that the subscribing getters attach to their repository's EntityAdded
        /// event.
        /// </summary>
        private void EntityAdded(object sender, TelroLix.Core.RepositoryChangeEventArgs e)
        {
        }

        public DbResourceRepository Resources
        {
            get
            {
                if (m_resourceRepository == null)
                {
                    m_resourceRepository = new DbResourceRepository(m_dataContext);
                    m_resourceRepository.EntityAdded += this.EntityAdded;
                }
                return m_resourceRepository;
            }
        }
        public DbSettingRepository Settings
        {
            get
            {
                if (m_settingRepository == null)
                {
                    m_settingRepository = new DbSettingRepository(m_dataContext);
                    m_settingRepository.EntityAdded += this.EntityAdded;
                }
                return m_settingRepository;
            }
        }

        public DbTaskRepository Tasks
        {
            get
            {
                if (m_taskRepository == null)
                {
                    m_taskRepository = new DbTaskRepository(m_dataContext);
                    m_taskRepository.EntityAdded += this.EntityAdded;
                }

                return m_taskRepository;
            }
            // Assigning any value, null included, disposes the current task repository and clears
            // the field. The assigned value itself is not stored, so the next get builds a fresh
            // repository on the same context with a new EntityAdded subscription.
            set
            {
                if (m_taskRepository != null)
                {
                    m_taskRepository.Dispose();
                    m_taskRepository = null;
                }
            }
        }

        public DbToolParameterRepository ToolParameters
        {
            get
            {
                if (m_toolParameterRepository == null)
                {
                    m_toolParameterRepository = new DbToolParameterRepository(m_dataContext);
                    m_toolParameterRepository.EntityAdded += this.EntityAdded;
                }

                return m_toolParameterRepository;
            }
        }

        public DbToolClassRepository ToolClasses
        {
            get
            {
                if (m_toolClassRepository == null)
                {
                    m_toolClassRepository = new DbToolClassRepository(m_dataContext);
                    m_toolClassRepository.EntityAdded += this.EntityAdded;
                }

                return m_toolClassRepository;
            }
        }

        public DbToolRepository Tools
        {
            get
            {
                if (m_toolRepository == null)
                {
                    m_toolRepository = new DbToolRepository(m_dataContext);
                    m_toolRepository.EntityAdded += this.EntityAdded;
                }

                return m_toolRepository;
            }
            // Has the same reset behaviour as Tasks: after any assignment, the next get returns a
            // newly built tool repository.
            set
            {
                if (m_toolRepository != null)
                {
                    m_toolRepository.Dispose();
                    m_toolRepository = null;
                }
            }
        }

        public DbToolCalibrationHistoryReporitory ToolCalibrationHistory
        {
            get
            {
                if (m_toolCalibrationHistoryReporisoty == null)
                {
                    m_toolCalibrationHistoryReporisoty = new DbToolCalibrationHistoryReporitory(m_dataContext);
                    m_toolCalibrationHistoryReporisoty.EntityAdded += this.EntityAdded;
                }

                return m_toolCalibrationHistoryReporisoty;
            }
            // Resets in the same way as Tasks and Tools.
            set
            {
                if (m_toolCalibrationHistoryReporisoty != null)
                {
                    m_toolCalibrationHistoryReporisoty.Dispose();
                    m_toolCalibrationHistoryReporisoty = null;
                }
            }
        }

        public DbSubToolParameterRepository SubToolParameters
        {
            get
            {
                if (m_subToolParameterRepository == null)
                {
                    m_subToolParameterRepository = new DbSubToolParameterRepository(m_dataContext);
                    m_subToolParameterRepository.EntityAdded += this.EntityAdded;
                }

                return m_subToolParameterRepository;
            }
        }

        public DbSubToolClassRepository SubToolClasses
        {
            get
            {
                if (m_subToolClassRepository == null)
                {
                    m_subToolClassRepository = new DbSubToolClassRepository(m_dataContext);
                    m_subToolClassRepository.EntityAdded += this.EntityAdded;
                }

                return m_subToolClassRepository;
            }
        }
        #endregion

        #region materialRelated
        /// <summary>
        /// Backed by DbObjectRepository and built lazily on the shared context like the others.
        /// </summary>
        public DbObjectRepository Tubes
        {
            get
            {
                if (m_tubeRepository == null)
                {
                    m_tubeRepository = new DbObjectRepository(m_dataContext);
                    m_tubeRepository.EntityAdded += this.EntityAdded;
                }
                return m_tubeRepository;
            }
        }

        #endregion

        #region PermissionRelated
        public DbPermissionRepository Permissions
        {
            get
            {
                if (m_permissionRepository == null)
                {
                    m_permissionRepository = new DbPermissionRepository(m_dataContext);
                    m_permissionRepository.EntityAdded += this.EntityAdded;
                }
                return m_permissionRepository;
            }
            // Unlike the Tasks and Tools setters, this one stores value after disposing the old
            // repository. A repository passed in keeps whatever context it was built with and gets
            // no EntityAdded subscription. Assigning null returns the property to lazy creation on
            // the next get.
            set
            {
                if (m_permissionRepository != null)
                {
                    m_permissionRepository.Dispose();
                    m_permissionRepository = null;
                }
                m_permissionRepository = value;
            }
        }

        public DbUserAccessLevelRepository UserAccessLevels
        {
            get
            {
                if (m_userAccessLevelRepository == null)
                {
                    m_userAccessLevelRepository = new DbUserAccessLevelRepository(m_dataContext);
                    m_userAccessLevelRepository.EntityAdded += this.EntityAdded;
                }
                return m_userAccessLevelRepository;
            }
            // Follows the same dispose-then-store rule as Permissions.
            set
            {
                if (m_userAccessLevelRepository != null)
                {
                    m_userAccessLevelRepository.Dispose();
                    m_userAccessLevelRepository = null;
                }
                m_userAccessLevelRepository = value;
            }
        }

        public DbUserAccessLevelPermissionRepository UserAccessLevelPermissions
        {
            get
            {
                if (m_userAccessLevelPermissionRepository == null)
                {
                    m_userAccessLevelPermissionRepository = new DbUserAccessLevelPermissionRepository(m_dataContext);
                    m_userAccessLevelPermissionRepository.EntityAdded += this.EntityAdded;
                }
                return m_userAccessLevelPermissionRepository;
            }
            // Follows the same dispose-then-store rule as Permissions.
            set
            {
                if (m_userAccessLevelPermissionRepository != null)
                {
                    m_userAccessLevelPermissionRepository.Dispose();
                    m_userAccessLevelPermissionRepository = null;
                }
                m_userAccessLevelPermissionRepository = value;
            }
        }

        public DbUserRepository UserRepository
        {
            get
            {
                if (m_userRepository == null)
                {
                    m_userRepository = new DbUserRepository(m_dataContext);
                    m_userRepository.EntityAdded += this.EntityAdded;
                }
                return m_userRepository;
            }
            // Follows the same dispose-then-store rule as Permissions.
            set
            {
                if (m_userRepository != null)
                {
                    m_userRepository.Dispose();
                    m_userRepository = null;
                }
                m_userRepository = value;
            }
        }
        #endregion

        public DbVersionRepository Versions
        {
            get
            {
                if (m_versionRepository == null)
                {
                    m_versionRepository = new DbVersionRepository(m_dataContext);
                }
                return m_versionRepository;
            }
        }

        public DbWorkflowRepository Workflows
        {
            get
            {
                if (m_workflowRepository == null)
                {
                    m_workflowRepository = new DbWorkflowRepository(m_dataContext);
                    m_workflowRepository.EntityAdded += this.EntityAdded;
                }
                return m_workflowRepository;
            }
        }

        /// <summary>
        /// Uses the same repository type as DbUnitOfWorkWFRun.WfRun, but here it is built on this
        /// class's context.
        /// </summary>
        public DbWorkflowRunRepository WorkflowRun
        {
            get
            {
                if (m_workflowRunRepository == null)
                {
                    m_workflowRunRepository = new DbWorkflowRunRepository(m_dataContext);
                }
                return m_workflowRunRepository;
            }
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

        public DbElectronicSignaturesRepository ElectronicSignatures
        {
            get
            {
                if (m_electronicSignaturesRepository == null)
                {
                    m_electronicSignaturesRepository = new DbElectronicSignaturesRepository(m_dataContext);
                }
                return m_electronicSignaturesRepository;
            }
        }
        public DbSystemInformationRepository SystemInformation
        {
            get
            {
                if (m_systemInformationRepository == null)
                {
                    m_systemInformationRepository = new DbSystemInformationRepository(m_dataContext);
                }
                return m_systemInformationRepository;
            }
        }

        /// <summary>
        /// Builds a flat list of access level title, permission name and value. It inner-joins
        /// access levels to their permission rows on AccessLevelID, then joins those rows to
        /// permissions on PermissionID, so levels with no rows are dropped. Permissions with
        /// Visible false are filtered out, and the rest are ordered by AccessLevelID. Example:
        /// level 1 with rows for permission 10 (visible) and permission 11 (hidden) yields one
        /// item, for permission 10. The items are anonymous types, so callers read them through
        /// reflection, dynamic or data binding. ToList runs the whole query at once.
        /// </summary>
        public IEnumerable<object> GetAllUserAccessLevelPermissions()
        {
            return
                UserAccessLevels.GetAll().Join(
                        UserAccessLevelPermissions.GetAll(), accessLevel => accessLevel.AccessLevelID, userAccessLevelPermission => userAccessLevelPermission.AccessLevelID, (accessLevel, userAccessLevelPermission) => new { accessLevel, userAccessLevelPermission })
                            .Join(Permissions.GetAll(), c => c.userAccessLevelPermission.PermissionID, permission => permission.PermissionID, (c, permission) => new
                            {
                                c,
                                permission
                            })
                            .Where(c => c.permission.Visible)
                            .OrderBy(c => c.c.accessLevel.AccessLevelID)
                            .Select(c => new
                            {
                                AccessLevelTitle = c.c.accessLevel.AccessLevelTitle,
                                PermissionName = c.permission.PermissionName,
                                Value = c.c.userAccessLevelPermission.Value
                            }).ToList();
        }

        #region IDisposable Members

        /// <summary>
        /// A second call finds the fields already null and releases nothing again.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// When disposing is false it returns at once, so no managed object is touched.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
                return;

            // The context reference is dropped without calling Dispose on it, which leaves a
            // caller-supplied context in its owner's hands.
            m_dataContext = null;
            // Closes only the connection opened by the parameterless or folder-and-name constructor.
            if (m_dbConnectionForTesting != null)
            {
                m_dbConnectionForTesting.Dispose();
                m_dbConnectionForTesting = null;
            }
            // Each repository is disposed only if its getter ran, and is then set to null so that
            // a repeated Dispose skips it.
            if (m_accessoryRepository != null)
            {
                m_accessoryRepository.Dispose();
                m_accessoryRepository = null;
            }
            if (m_rackClassRepository != null)
            {
                m_rackClassRepository.Dispose();
                m_rackClassRepository = null;
            }
            if (m_rackClassRepository != null)
            {
                m_rackClassRepository.Dispose();
                m_rackClassRepository = null;
            }


            if (m_resourceRepository != null)
            {
                m_resourceRepository.Dispose();
                m_resourceRepository = null;
            }
            if (m_taskRepository != null)
            {
                m_taskRepository.Dispose();
                m_taskRepository = null;
            }
            if (m_toolRepository != null)
            {
                m_toolRepository.Dispose();
                m_toolRepository = null;
            }
            if (m_toolClassRepository != null)
            {
                m_toolClassRepository.Dispose();
                m_toolClassRepository = null;
            }
            if (m_toolParameterRepository != null)
            {
                m_toolParameterRepository.Dispose();
                m_toolParameterRepository = null;
            }

            if (m_workflowRepository != null)
            {
                m_workflowRepository.Dispose();
                m_workflowRepository = null;
            }
            if (m_workflowDataRepository != null)
            {
                m_workflowDataRepository.Dispose();
                m_workflowDataRepository = null;
            }
            if (m_workflowRunRepository != null)
            {
                m_workflowRunRepository.Dispose();
                m_workflowRunRepository = null;
            }
            
            if (m_versionRepository != null)
            {
                m_versionRepository.Dispose();
                m_versionRepository = null;
            }

            if (m_tubeRepository != null)
            {
                m_tubeRepository.Dispose();
                m_tubeRepository = null;
            }
            if (m_userRepository != null)
            {
                m_userRepository.Dispose();
                m_userRepository = null;
            }
            if (m_settingRepository != null)
            {
                m_settingRepository.Dispose();
                m_settingRepository = null;
            }
            if (m_rackRepository != null)
            {
                m_rackRepository.Dispose();
                m_rackRepository = null;
            }
            if (m_systemInformationRepository != null)
            {
                m_systemInformationRepository.Dispose();
                m_systemInformationRepository = null;
            }
        }
        #endregion
    }
}
