/*
 * Generic LINQ to SQL repository over one Table<T> of a shared DataContext, with SQL Server
 * Compact errors handled in SaveChanges. Every member that touches the table takes a static lock,
 * which is shared by all repositories of the same T, and most reads load the whole table with
 * ToList before filtering in memory. Add, Attach and Delete only queue changes in the DataContext.
 * SaveChanges writes each pending batch to a size-rotated CSV log, then submits with up to four
 * attempts and reports failures through SoftwareUpdateHandler. Lookups by key and key creation
 * throw unless a subclass overrides them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Data.Linq;
using System.Data.SqlServerCe;
using System.IO;
using System.Globalization;
using Newtonsoft.Json;

namespace TelroLix.Core
{
    public abstract class RepositoryBase<T> : IRepository<T> where T : class
    {
        /// <summary>
        /// Raised inside the lock right after InsertOnSubmit, so handlers see an entity that is
        /// queued but not yet in the database.
        /// </summary>
        public event EventHandler<RepositoryChangeEventArgs> EntityAdded;

        /// <summary>
        /// Pending inserts, updates and deletes build up in this context until SaveChanges submits
        /// them.
        /// </summary>
        protected DataContext m_dataContext;
        /// <summary>
        /// Fetched once in the constructor and set to null by Dispose, after which members that use
        /// it throw NullReferenceException.
        /// </summary>
        Table<T> m_objectSet;
        /// <summary>
        /// Inserted as is into the DELETE command in DeleteAll, and compared with "AuditTrails" in
        /// SaveChanges to choose how duplicate key errors end the retries.
        /// </summary>
        private string tableName;
        /// <summary>
        /// A prefix followed by a number padded to at least four digits: ("CU", 7) gives "CU0007",
        /// while 12345 gives "CU12345" with nothing cut off.
        /// </summary>
        public const string K_KEY_FORMAT = "{0}{1:0000}";
        /// <summary>
        /// A static field in a generic class exists once per closed type, so repositories of
        /// different T lock separately.
        /// </summary>
        private static readonly object _lockObject = new Object();

        protected RepositoryBase(DataContext dataContext, string table_name = "")
        {
            m_dataContext = dataContext;
            m_objectSet = m_dataContext.GetTable<T>();
            tableName = table_name;
        }

        #region IRepository Members

        /// <summary>
        /// A null entity throws before the lock is taken.
        /// </summary>
        public void Add(T entity)
        {
            if (entity == null)
            {
                throw new ArgumentNullException("entity");
            }
            lock (_lockObject)
            {
                try
                {
                    m_objectSet.InsertOnSubmit(entity);
                }
                catch (Exception)
                {
                    throw;
                }
                // Only reached when InsertOnSubmit did not throw. Handlers run while the lock is
                // held; the lock is reentrant, so a handler on the same thread can call back into
                // this repository.
                if (EntityAdded != null)
                {
                    RepositoryChangeEventArgs args = new RepositoryChangeEventArgs();
                    args.Text = String.Format("Added: {0}", entity.ToString());
                    EntityAdded(this, args);
                }
            }
        }

        /// <summary>
        /// Begins tracking an entity that already exists in the database, so later changes to it
        /// are submitted as updates rather than inserts.
        /// </summary>
        public void Attach(T entity)
        {
            lock (_lockObject)
            {
                m_objectSet.Attach(entity);
            }
        }

        /// <summary>
        /// The key-based Contains, GetSingle and CreateUniqueKey overloads throw unless a subclass
        /// overrides them.
        /// </summary>
        public virtual bool Contains(string primaryKey)
        {
            throw new NotImplementedException("Inherited classes must implement this");
        }

        public virtual bool Contains(T item)
        {
            throw new NotImplementedException("Inherited classes must implement this");
        }

        public bool Contains(Expression<Func<T, bool>> whereCondition)
        {
            lock (_lockObject)
            {
                // The predicate is translated to SQL and counted in the database; true when at
                // least one row matches.
                return m_objectSet.Count(whereCondition) != 0;
            }
        }

        /// <summary>
        /// Tries the count up to five times, ignoring the exception from each failed attempt.
        /// </summary>
        public int Count(Expression<Func<T, bool>> whereCondition)
        {
            lock (_lockObject)
            {
                try
                {
                    int retries = 0;

                    do
                    {
                        try
                        {
                            return m_objectSet.Count(whereCondition);
                        }
                        catch
                        {
                        }
                        retries += 1;

                    } while (retries < 5);

                    // Reached only after five failed attempts, and throws a plain Exception with
                    // no message.
                    throw new Exception();
                }
                catch
                {
                    throw;
                }
            }
        }

        public int Count()
        {
            lock (_lockObject)
            {
                // Asks the context for the table again instead of using m_objectSet, so this
                // overload still works after Dispose.
                return m_dataContext.GetTable<T>().Count();
            }
        }

        public virtual void Delete(T entity)
        {
            lock (_lockObject)
            {
                // Only marks the entity for deletion; the row is removed when SaveChanges submits.
                m_objectSet.DeleteOnSubmit(entity);
            }
        }

        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only drops the table reference and leaves the DataContext, which this class did not
        /// create, undisposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            lock (_lockObject)
            {
                if (disposing)
                {
                    m_objectSet = null;
                }
            }
        }

        public System.Data.Linq.Table<T> Table
        {
            get
            {
                lock (_lockObject)
                {
                    // Returns the live table, so queries built on it run later without the lock.
                    return m_objectSet;
                }
            }
        }

        public IEnumerable<T> Find(Expression<Func<T, bool>> predicate)
        {
            return null;
        }

        public T First()
        {
                // Take(1) has no ordering, so the store decides which row comes back; null when
                // the table is empty.
                List<T> result;
                lock (_lockObject)
                {
                    result = m_objectSet.Take(1).ToList();
                    if (result.Count == 0)
                    {
                        return null;
                    }
                }
                
                return result[0];
        }

        public IList<T> GetAll(Expression<Func<T, bool>> whereCondition)
        {
            // Loads every row, then applies the predicate in memory and returns a new list.
            return this.GetAll().AsQueryable<T>().Where(whereCondition).ToList();
        }

        public IEnumerable<T> GetAll()
        {
                lock (_lockObject)
                {
                    // ToList runs the query while the lock is held; callers then enumerate a
                    // snapshot.
                    return (m_objectSet.ToList()).AsEnumerable<T>();
                }
        }

        /// <summary>
        /// Loads the whole table with the same five-attempt retry as Count, and throws a plain
        /// Exception after the fifth failure.
        /// </summary>
        public IQueryable<T> SelectAll()
        {
            lock (_lockObject)
            {
                try
                {
                    int retries = 0;

                    do
                    {
                        try
                        {
                            return m_objectSet.ToList().AsQueryable<T>();
                        }
                        catch
                        {
                        }

                        retries += 1;
                    } while (retries < 5);

                    throw new Exception();
                }
                catch
                {
                    throw;
                }
            }
        }

        public IQueryable<T> SelectByExp(Expression<Func<T, bool>> predicate)
        {
            lock (_lockObject)
            {
                // The filter is deferred: it runs over the in-memory snapshot when the caller
                // enumerates the result, after the lock is released.
                return m_objectSet.ToList().AsQueryable<T>().Where<T>(predicate);
            }
        }

        public IQueryable<T> SelectBy(Func<T, bool> predicate)
        {
            lock (_lockObject)
            {
                // A Func predicate makes Where resolve to the in-memory Enumerable version, so the
                // result is wrapped with AsQueryable again.
                return m_objectSet.ToList().AsQueryable<T>().Where(predicate).AsQueryable<T>();
            }
        }

        public T GetSingle(Expression<Func<T, bool>> predicate)
        {
            lock (_lockObject)
            {
                // Returns null when no row matches and throws when more than one does.
                return m_objectSet.SingleOrDefault(predicate);
            }
        }

        public virtual T GetSingle(string primaryKey)
        {
            throw new NotImplementedException("Inherited classes must implement this");
        }

        public virtual T GetSingle(string primaryKey, bool throwException)
        {
            throw new NotImplementedException("Inherited classes must implement this");
        }

        public bool HasChanges
        {
            get
            {
                lock (_lockObject)
                {
                        // The change set covers the whole DataContext, so pending changes to other
                        // tables also make this true.
                        ChangeSet cs = m_dataContext.GetChangeSet();
                        if (cs.Deletes.Count > 0)
                        {
                            return true;
                        }
                        if (cs.Inserts.Count > 0)
                        {
                            return true;
                        }
                        if (cs.Updates.Count > 0)
                        {
                            return true;
                        }

                        return false;
                    }
            }
        }

        //Gets the Database Object name without its namespace and without the part up to "Db"
        //Ex.: TelroLix.Core.DbAuditTrails -> AuditTrails
        private string FormatTableName(IList<Object> databaseObject)
        {
            // The name comes from the first element only, so the list must not be empty; both
            // callers check Count first.
            string specializedType = databaseObject[0].GetType().ToString();
            string[] arr1 = specializedType.Split('.');
            string temp = arr1[arr1.Length - 1];
            string returnString;

            //Format valid telrolix DB's
            string searchStr = "Db";

            //Gets index of "Db"
            int position = temp.IndexOf(searchStr);
            // The text after the first "Db" is used, so OrderDbItem gives Item. A name with no
            // "Db", or one ending in "Db" such as MainDb, is kept whole.
            int index = position + searchStr.Length;

            //Substrings until "Db"
            if ((position >= 0) && (index < temp.Length))
            {
                returnString = temp.Substring(index);
            }
            else
            {
                returnString = temp;
            }

            return returnString;
        }

        //Records the database changes using the AuditTrails DB from ReferenceData
        private void RecordDbAuditEvent(IList<Object> objectName, string changeType)
        {
            // AuditTrails is skipped so that saving audit rows does not log those rows again.
            string finalTableName = FormatTableName(objectName);

            //Preventing infinite loop from recording the AuditTrailsDB table to the AuditTrailsDB (original object is stored in film table)
            if (finalTableName != "AuditTrails")
            {
                //Serializes the Database Object before saving changes
                var changes = JsonConvert.SerializeObject(objectName);

                //Records Database Log in CSV file
                RecordDatabaseLogInCSV(finalTableName, changeType, changes.Replace("\"", "'"));

            }
        }

        //Function that getss a list of all the Database Changes that are to be submitted
        private string GetDatabaseChanges(IList<Object> databaseInserts, IList<Object> databaseUpdates, IList<Object> databaseDeletes)
        {
            // Adds one line for each non-empty kind, in the order inserts, updates, deletes;
            // returns an empty string when nothing is pending.
            string dataBaseChanges = string.Empty;
            if(databaseInserts.Count > 0)
            {
                dataBaseChanges += FormatDBChangesForDBErrorLog(databaseInserts, "Inserts");
            }
            if(databaseUpdates.Count > 0)
            {
                dataBaseChanges += FormatDBChangesForDBErrorLog(databaseUpdates, "Updates");
            }
            if(databaseDeletes.Count > 0)
            {
                dataBaseChanges += FormatDBChangesForDBErrorLog(databaseDeletes, "Deletes");
            }

            return dataBaseChanges;
        }

        //Formats the Database Changes for the DB Error Log
        private string FormatDBChangesForDBErrorLog(IList<Object> dbChanges, string changeType)
        {
            string retString = string.Empty;

            // The error text is returned instead of thrown, so error logging in SaveChanges still
            // goes ahead when serialization fails.
            try
            {
                //Gets Strings for the Database Changes
                string finalTableName = FormatTableName(dbChanges);
                // Double quotes become single quotes so the JSON can sit inside one double-quoted
                // CSV field.
                var changes = JsonConvert.SerializeObject(dbChanges);
                changes = changes.Replace("\"", "'");

                retString = string.Format("Table: {0}, ChangeType: {1}, Changes: {2}{3}", finalTableName, changeType, changes, System.Environment.NewLine);

                return retString;
            }
            catch(Exception e)
            {
                retString += "Error while trying to format the Database Changes for the DB Error Log. Exception: " + e.Message;

                return retString;
            }
        }

        //This function is used for printing out database logs into the PC's ProgramData - daltaRa folder - DatabaseChanges file
        private void RecordDatabaseLogInCSV(string tableName, string changeType, string changes)
        {
            //CSV Variables
            string myFolderName = Path.Combine(TelroLix.Helpers.SpecialFolderHelper.GetProgramDataFolder("daltaRa"), "DatabaseChanges");
            string myCSVFile = "daltaRaDatabaseLogs";
            string myFileType = ".csv";
            // The log is rotated only once it is strictly larger than this size.
            long fileSize = 209715200; //200mb

            string myFullPath = Path.Combine(myFolderName, myCSVFile + myFileType);

            // Any I/O error in this block is ignored and the row is dropped, so a logging failure
            // never stops a save.
            try
            {
                //Checks if the directory and file exists and if not it will be created
                if (!Directory.Exists(myFolderName))
                {
                    Directory.CreateDirectory(myFolderName);
                }
                if (!File.Exists(myFullPath))
                {
                    // A new file starts with the header row before the first data row is appended.
                    using (StreamWriter sw = new StreamWriter(myFullPath))
                    {
                        sw.WriteLine("Timestamp,TableName,ChangeType,Changes");
                    }
                }
                else
                {
                    FileInfo myFile = new FileInfo(myFullPath);

                    //Checks if the File is at max size, if it is then it changes it to a backup name (IE. daltaRaDatabaseLogs__2019Jan03_183000.csv) and creates a new database file to overwrite
                    if (myFile.Length > fileSize)
                    {
                        // MMM uses the current culture's month abbreviation, so backup names
                        // depend on the machine's locale.
                        string myDateTime = DateTime.Now.ToString("yyyyMMMdd_HHmmss");
                        string myNewName = myCSVFile + "__" + myDateTime + myFileType;
                        string myNewFileToCopy = Path.Combine(myFolderName, myNewName);

                        //Creates another file if the first one already exists
                        if(File.Exists(myNewFileToCopy))
                        {
                            // If this __Copy name also exists, File.Move throws, and the outer
                            // catch drops this row.
                            myNewFileToCopy = Path.Combine(myFolderName, myCSVFile + "__" + myDateTime + "__Copy" + myFileType);
                        }

                        File.Move(myFullPath, myNewFileToCopy);

                        //Creates a new File because the old one was renamed
                        using (StreamWriter sw = new StreamWriter(myFullPath))
                        {
                            sw.WriteLine("Timestamp,TableName,ChangeType,Changes");
                        }
                    }
                }
                //Class that holds the info that is to be printed to the CSV file
                DatabaseChangesLog myChanges = new DatabaseChangesLog();
                // 12-hour time with an AM/PM marker in the invariant culture; the value has no
                // commas, so it stays in one CSV column.
                myChanges.Timestamp = DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss:fff tt", CultureInfo.InvariantCulture);
                myChanges.TableName = tableName;
                myChanges.ChangeType = changeType;
                myChanges.Changes = changes;

                //Appends the row to the CSV
                using (StreamWriter sw = new StreamWriter(myFullPath, true, System.Text.Encoding.UTF8))
                {
                    // Table name and change type are written unquoted. Only the changes are
                    // wrapped in double quotes, which is why double quotes inside them were
                    // replaced earlier.
                    sw.WriteLine(myChanges.Timestamp + "," + myChanges.TableName + "," + myChanges.ChangeType + "," + "\"" + myChanges.Changes + "\"");
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Returns true only when SubmitChanges succeeds. Every other outcome is logged and returns
        /// false instead of throwing.
        /// </summary>
        public bool SaveChanges()
        {
            lock (_lockObject)
            {
                //Here we get the database inserts, updates and deletes for logging purposes
                IList<Object> databaseInserts = new List<Object>();
                // These hold the last change set read, so the outer catch can still log what was
                // pending.
                IList<Object> databaseUpdates = new List<Object>();
                IList<Object> databaseDeletes = new List<Object>();

                //Retries
                int retryNumber = 4;

                //Number of the current try
                int currentTry = 1;

                //Specific error message (in case we want to find it)
                string mySpecificErrorMessage = "A duplicate value cannot be inserted into a unique index. [ Table name = AuditTrails,Constraint name = PK_AuditTrails ]";

                // Up to four passes. Each one logs the pending changes to the CSV, then submits. A
                // failure is recorded with its pass number, followed by a growing pause before the
                // next pass.
                try
                {
                    do
                    {
                        // Reset on every pass so each error report holds only that pass's
                        // exception.
                        Exception caughtException = null;
                        try
                        {
                            //Database changes
                            databaseInserts = m_dataContext.GetChangeSet().Inserts;
                            // Each GetChangeSet call builds the pending set again from the
                            // context's current state.
                            databaseUpdates = m_dataContext.GetChangeSet().Updates;
                            databaseDeletes = m_dataContext.GetChangeSet().Deletes;

                            // Logging happens before the submit, so rows are written to the CSV
                            // even when the submit fails, and again on every retry.
                            if (databaseInserts.Count > 0)
                            {
                                RecordDbAuditEvent(databaseInserts, "Inserts");

                                //Wait 8 milliseconds
                                System.Threading.Thread.Sleep(8);
                            }
                            if (databaseUpdates.Count > 0)
                            {
                                RecordDbAuditEvent(databaseUpdates, "Updates");
                                //Wait 8 milliseconds
                                System.Threading.Thread.Sleep(8);
                            }
                            if (databaseDeletes.Count > 0)
                            {
                                RecordDbAuditEvent(databaseDeletes, "Deletes");
                                //Wait 8 milliseconds
                                System.Threading.Thread.Sleep(8);
                            }

                            //Submits the changes to the database
                            m_dataContext.SubmitChanges(ConflictMode.ContinueOnConflict);

                            //No more exceptions, lets exit the loop
                            break;
                        }
                        catch (ChangeConflictException e)
                        {
                            //This occurs when two instances attempt to update the same table where the other has modifications
                            foreach (ObjectChangeConflict conflict in m_dataContext.ChangeConflicts)
                            {
                                // KeepChanges keeps this context's values and takes the other
                                // columns from the database; true also resolves conflicts on rows
                                // that were deleted in the database. The next pass resubmits.
                                conflict.Resolve(RefreshMode.KeepChanges, true);
                            }
                            //Catched Exception
                            caughtException = e;
                        }
                        catch (DuplicateKeyException e)
                        {
                            //We want to stop the audit in the normal catch, as we want the retry
                            if (tableName == "AuditTrails")
                            {
                                // Rethrowing skips the remaining passes; the outer catch then
                                // returns false without creating the database error file.
                                throw;
                            }
                            //Catched Exception
                            caughtException = e;
                        }
                        catch (InvalidOperationException e)
                        {
                            //Catched Exception
                            caughtException = e;
                        }
                        catch (SqlCeException e)
                        {
                            //We want to stop the audit in the normal catch, as we want the retry
                            if (e.Message.Contains(mySpecificErrorMessage))
                            {
                                // A SQL Server Compact error naming the AuditTrails primary key
                                // likewise ends the retries at once and returns false without the
                                // error file.
                                throw;
                            }
                            //Catched Exception
                            caughtException = e;
                        }
                        catch (OutOfMemoryException e)
                        {
                            //Catched Exception
                            caughtException = e;
                        }
                        catch (Exception e)
                        {
                            //Catched Exception
                            caughtException = e;
                        }

                        //Gets all database changes for logging (if any)
                        string databaseChanges = GetDatabaseChanges(databaseInserts, databaseUpdates, databaseDeletes);

                        // The pass number here runs from 1 to 4.
                        SoftwareUpdateHandler.WriteDatabaseError(caughtException, currentTry, databaseChanges);

                        //Sleeps for a aggregated amount by multiplying current retry with 10
                        System.Threading.Thread.Sleep(10 * currentTry);

                        // The pauses are 10, 20, 30 and then 40 ms; after the fourth failure
                        // currentTry is 5 and the loop ends.
                        currentTry += 1;

                    } while (currentTry <= retryNumber);


                    // A successful pass breaks out before the counter moves, so this is true only
                    // when all four passes failed, and the message then reports 5.
                    if (currentTry > retryNumber)
                    {
                        throw new Exception("The number of tries to Submit Changes has been exceeded. Total Tries: " + currentTry);
                    }

                    return true;
                }

                //Catches the exception if all retry fails and then creates the database error file
                catch (Exception e)
                {
                    //We may have had some database changes catched when doing the last try
                    string lastDatabaseChanges = GetDatabaseChanges(databaseInserts, databaseUpdates, databaseDeletes);

                    //*Note: CurrentTry is 1 more than the number of tries when all retries have failed
                    SoftwareUpdateHandler.WriteDatabaseError(e, currentTry, lastDatabaseChanges);

                    // Duplicate-key failures on AuditTrails are logged but do not create the
                    // database error file.
                    if ((e.Message.Contains(mySpecificErrorMessage)) || (e.GetType() == typeof(DuplicateKeyException) && tableName == "AuditTrails"))
                    {
                        return false;
                    }

                    // Reached for every other failure, including running out of passes.
                    SoftwareUpdateHandler.CreateDatabaseErrorFile();
                    return false;
                }

            }
        }

        public void SaveChanges(System.Data.Objects.SaveOptions options)
        {
            // Always throws; this overload exists only to satisfy the interface.
            throw new NotSupportedException("Implemented with EF4 only");
        }

        public virtual string CreateUniqueKey()
        {
            throw new NotImplementedException("Inherited classes must implement this");
        }

        public virtual string CreateUniqueKey(string prefix)
        {
            throw new NotImplementedException("Inherited classes must implement this");
        }

        public virtual void DeleteAll_X()
        {
            lock (_lockObject)
            {
                // Count, First, Delete and SaveChanges take the same lock again, which works
                // because the lock is reentrant on this thread.
                try
                {
                    while (true)
                    {
                        // Deletes and submits one row per pass until Count reports none or a
                        // submit fails. Any
                        // exception ends the loop silently.
                        if (Count() == 0)
                        {
                            break;
                        }
                        T c = First();
                        // Reloads the row from the database before deleting it, so the delete is
                        // checked against its stored values.
                        m_dataContext.Refresh(System.Data.Linq.RefreshMode.OverwriteCurrentValues, c);
                        Delete(c);
                        if (!SaveChanges())
                        {
                            break;
                        }
                    }
                    return;
                }
                catch
                {
                    return;
                }
            }
        }

        public virtual void DeleteAll()
        {
            lock (_lockObject)
            {
                try
                {
                    // The table name is inserted as is; with the default empty name the command
                    // has no table and fails.
                    string strCommand = string.Format("DELETE FROM {0}", tableName);
                    // ExecuteCommand runs at once and bypasses change tracking, so the deleted
                    // rows are not written to the CSV log.
                    m_dataContext.ExecuteCommand(strCommand);

                    // Submits anything else still pending in the context; its result is not
                    // checked.
                    SaveChanges(); 
                    return;
                }
                catch (Exception e)
                {
                    // The error is only written to the console and the method returns normally.
                    Console.WriteLine(e.Message);
                    return;
                }
            }
        }
        #endregion

    }
}
