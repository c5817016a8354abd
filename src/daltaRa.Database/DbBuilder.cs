/*
 * Builds the main database through LINQ to SQL from the Table fields below, and repairs two tables
 * in an existing one. When the database is missing, CreateTheDatabase creates it with every mapped
 * table and returns true. When it exists, CreateTheDatabase checks for AccessoryClasses and then
 * Accessories, creating either one with SQL if it is absent. CheckIfTableExists treats a failed
 * query as an absent table only for one exact error message. Creating AccessoryClasses also drops
 * any existing Accessories table and sets the static accessoryUpdateRequiredInDB flag.
 */
using daltaRa.Common;
using TelroLix.Core;
using System;

namespace daltaRa.Database
{
    public class DbBuilder : System.Data.Linq.DataContext
    {
        public System.Data.Linq.Table<DbAccessory> Accessories;
        public System.Data.Linq.Table<DbAccessoryClass> AccessoryClasses;
        public System.Data.Linq.Table<DbAuditTrailDescription> AudTrailRecords;
        public System.Data.Linq.Table<DbToolParameter> Parameters;

        public System.Data.Linq.Table<DbRack> Racks;
        public System.Data.Linq.Table<DbRackClass> RackClasses;
        public System.Data.Linq.Table<DbFavRackClass> FavRackClasses;
        public System.Data.Linq.Table<DbSetting> Settings;
        public System.Data.Linq.Table<DbTask> Tasks;
        public System.Data.Linq.Table<DbToolClass> ToolClasses;
        public System.Data.Linq.Table<DbTool> Tools;
        public System.Data.Linq.Table<DbToolCalibrationHistory> ToolCalibrationHistory;
        public System.Data.Linq.Table<DbSubToolClass> SubToolClasses;
        public System.Data.Linq.Table<DbSubToolParameter> SubToolParameters;

        public System.Data.Linq.Table<DbObject> Objects;
        public System.Data.Linq.Table<Permissions.DbPermission> Permission;
        public System.Data.Linq.Table<DbUserAccessLevel> UserAccessLevel;
        public System.Data.Linq.Table<DbUserAccessLevelPermission> UserAccessLevelPermission;
        public System.Data.Linq.Table<DbUser> User;
        public System.Data.Linq.Table<DbWorkflow> Workflows;
        public System.Data.Linq.Table<DbElectronicSignatures> ElectronicSignatures;
        public System.Data.Linq.Table<DbSystemInformation> SystemInformation;
        
        // This property keeps track if we should be adding or updating the accessories in the Accessory table on the tablet
        public static bool accessoryUpdateRequiredInDB = false;

        /// <summary>
        /// Becomes true only after creation succeeds; an existing database sets it to false.
        /// </summary>
        private bool m_isNewDatabase;

        public DbBuilder(string fileOrConnection)
            : base(fileOrConnection)
        {
        }

        public DbBuilder(daltaRaDatabase db)
            : base(db.Open())
        {
        }

        public DbBuilder (System.Data.Common.DbConnection connection)
            : base (connection)
        {
        }

        public bool IsNewDatabase
        {
            get { return this.m_isNewDatabase; }
        }

        /// <summary>
        /// Create the database
        /// </summary>
        public bool CreateTheDatabase()
        {
            if (DatabaseExists())
            {
                m_isNewDatabase = false;
                
                // The order matters: creating AccessoryClasses can drop Accessories, so the
                // Accessories check runs second and recreates that table. Errors from either check
                // are not caught here and reach the caller.
                CheckAccessoryClassTableExists();
                CheckAccessoryTableExists();

                return false;
            }
            else
            {
                try
                {
                    this.CreateDatabase();
                    this.SubmitChanges();

                    this.m_isNewDatabase = true;
                    return true;
                }
                catch (Exception e)
                {
                    Console.WriteLine(e);
                }


                return false;
            }
        }

        private bool CheckIfTableExists(string tableName)
        {
            var checkResult = true;

            try
            {
                // The rows are not used; the table counts as present as long as this query runs
                // without an error.
                ExecuteCommand("SELECT * FROM[" + tableName + "];");
            }
            catch (Exception ex)
            {
                // Only this exact message text means the table is missing; any other exception is
                // thrown again, so a different wording would reach the caller as an exception
                // instead of a false result.
                if (ex.Message == "The specified table does not exist. [ " + tableName + " ]")
                    checkResult = false;
                else
                    throw ex; ;
            }
            return (checkResult);
        }


        private void CheckAccessoryClassTableExists()
        {

            var tablesExists = CheckIfTableExists("AccessoryClasses");

            // The method returns at once when the table is present, so the drop of Accessories
            // below happens only on the run that creates AccessoryClasses.
            if (tablesExists) return;

            // table didn't exists, lets create it
            try
            {
                ExecuteCommand(@"CREATE TABLE [AccessoryClasses] ([ClassID] nvarchar(50) NOT NULL, [Description] nvarchar(200) NULL, [CommsType] nvarchar(200) NULL, [Config] nvarchar(200) NULL);");
                ExecuteCommand(@"ALTER TABLE[AccessoryClasses] ADD CONSTRAINT[PK_AccessoryClasses] PRIMARY KEY([ClassID]);");


                if(CheckIfTableExists("Accessories"))
                {
                    // Dropping the table discards every accessory row; CheckAccessoryTableExists,
                    // called next from CreateTheDatabase, rebuilds it with ClassID as
                    // nvarchar(50).
                    ExecuteCommand(@"DROP TABLE [Accessories];"); // had to rebuild the ClassID column on Accessories table.  Drop Accessories table.
                }
                // The flag is set even when no Accessories table existed, so other code sees
                // through this static field that accessories must be added; nothing here sets it
                // back to false.
                accessoryUpdateRequiredInDB = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        private void CheckAccessoryTableExists()
        {
            var tablesExists = CheckIfTableExists("Accessories");

            // When the table is absent, the next statements recreate it with AccessoryID as
            // primary key and a nullable ClassID; Position, IsAvailable and IsActive are NOT NULL.
            if (tablesExists == true) return;
            // Table didn't exist, lets add it back
            ExecuteCommand(@"CREATE TABLE [Accessories] ([AccessoryID] nvarchar(50) NOT NULL, [ClassID] nvarchar(50) NULL, [Position] int NOT NULL, [Comms] nvarchar(100) NULL, [IDNo] nvarchar(50) NULL, [Version] nvarchar(20) NULL, [IsAvailable] bit NOT NULL, [IsActive] bit NOT NULL);");
            ExecuteCommand(@"ALTER TABLE[Accessories] ADD CONSTRAINT[PK_Accessories] PRIMARY KEY([AccessoryID]);");
        }
    }
} 
