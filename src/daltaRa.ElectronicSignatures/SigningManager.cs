/*
 * Collects signature events in a static in-memory session, writes them to the ElectronicSignatures
 * table of a local SQL Server Compact database, and reads them back filtered by record ID and
 * optional time range. Callers add events with a placeholder ID of 0 and later call
 * SaveSignEventsToDB. That method numbers the events from the current row count, stores timestamps
 * as UTC ticks and the record type by enum name, then empties the session. The readers turn ticks
 * back into formatted local-time strings and names back into enum values. GetColumnHeaders
 * supplies the grid columns used to show the results.
 */
namespace daltaRa.ElectronicSignatures
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Linq;
    using System.Data.SqlServerCe;
    using System.Linq;
    using daltaRa.Database;
    using daltaRa.Common;

    /// <summary>
    /// The database stores these values by member name, not by number, so renaming a member needs a
    /// matching change in GetElectronicRecordTypeFromString, or rows holding the old name throw
    /// when read.
    /// </summary>
    public enum ElectronicRecordType
    {
        Report = 1,
        Workflow = 2,
        Calibration = 3,
        ToolCalibration = 4,
        IqPqOqConfirmation = 5
    };

    public static class SigningManager
    {
        /// <summary>
        /// This is a connection string without its Data Source= prefix; each connection below adds
        /// that prefix.
        /// </summary>
        public static string database = System.IO.Path.Combine(daltaRaSpecialFolders.DatabaseFolder, "daltaRa.sdf") + ";Max Database Size=" + 4091.ToString() + ";LCID=1033;Encrypt=False;Password=\"<DATABASE_PASSWORD>\"";

        // Signing session... the currently active list of sign events
        public static Signing currentSigningSession;
		
        // Header Names
        public const string ID = "ID";
        public const string TIME_STAMP = "Time Stamp";
        public const string ELECTRONIC_RECORD_TYPE = "Electronic Record Type";
        public const string ELECTRONIC_RECORD_ID = "Electronic Record ID";
        public const string USERNAME = "UserName";
        public const string USERS_FULL_NAME = "Users Full Name";
        public const string SIGNATURE_COMMENT = "Signature Comment";
        public const string PC_USER = "Pc User";
        public const string PC_DEVICE_ID = "Pc Device ID";
        public const string PC_DEVICE_NAME = "Pc Device Name";
        public const string DALTARA_SERIAL_NUM = "DaltaRa Serial";

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal, for example
        /// it's becomes it''s; null is returned as null.
        /// </summary>
        internal static string EscapeSqlLiteral(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Creates the shared session on first use, so events can be added without a separate setup
        /// call.
        /// </summary>
        private static void AddSignEvent(SignEvent signEvent)
        {
            if (currentSigningSession == null)
            {
                currentSigningSession = new Signing();
            }

            currentSigningSession.SignEvents.Add(signEvent);
        }

        public static void AddSignEvent(
            string _timeStamp,
            ElectronicRecordType _electronicRecordType,
            string _electronicRecordId,
            string _userName,
            string _signatureComment,
            string _pcUser,
            string _pcDeviceID,
            string _pcDeviceName,
            string _daltaRaSN)
        {
            // ID 0 is a placeholder, and the real ID is assigned in SaveSignEventsToDB; the
            // signer's full name is looked up now, inside the SignEvent constructor.
            AddSignEvent(
                new SignEvent(0,
                    _timeStamp,
                    _electronicRecordType,
                    _electronicRecordId,
                    _userName,
                    _signatureComment,
                    _pcUser,
                    _pcDeviceID,
                    _pcDeviceName,
                    _daltaRaSN));
        }

        /// <summary>
        /// Returns the live session list, not a copy, so a caller's edits change what the next save
        /// writes; the session exists only after the first AddSignEvent call.
        /// </summary>
        public static List<SignEvent> GetSignEvents()
        {
            return currentSigningSession.SignEvents;
        }

        public static int GetNextID()
        {
            // The next ID is the stored row count plus one, so 12 stored rows give 13.
            int rowCount = (int)DirectAccess.GetTableCount("ElectronicSignatures", false) + 1;
            return rowCount;
        }

        public static List<string> GetAllElectronicRecordIDs()
        {
            return DirectAccess.GetResultsAsListOfString("select ElectronicRecordID from ElectronicSignatures;", false);
        }

        public static bool UserAlreadySignedElectronicRecordID(string userName, string recordId)
        {
            // Unlike the readers below, this compares the record ID exactly rather than as a
            // substring, and both values are quote-escaped.
            List<string> ids = DirectAccess.GetResultsAsListOfString("select ElectronicRecordID from ElectronicSignatures Where UserName = '" + EscapeSqlLiteral(userName) + "' And ElectronicRecordID = '" + EscapeSqlLiteral(recordId) + "';", false);
            // Any matching row means this user has already signed this record.
            if (ids.Count > 0)
            {
                return true;
            }

            return false;
        }

        public static void SaveSignEventsToDB()
        {
            // Every pending event is sent in one SubmitChanges batch, and the session is cleared
            // only after that call returns, so an exception leaves the events pending.
            SqlCeConnection conn = new SqlCeConnection("Data Source=" + database);
            conn.Open();
            DataContext db = new DataContext(conn);
            Table<DbElectronicSignatures> tbl = db.GetTable<DbElectronicSignatures>();
            
            // IDs are numbered one after another from the row count: with 3 stored rows and 2
            // pending events the new IDs are "4" and "5", stored as strings.
            int signEventId = GetNextID();
            foreach (SignEvent signEvent in GetSignEvents())
            {
                // The timestamp string is parsed with the current culture and stored as UTC ticks;
                // a string that DateTime.Parse cannot read throws here, before anything is
                // submitted. The record type is stored as its enum name, for example "Workflow".
                DbElectronicSignatures electronicSignature = new DbElectronicSignatures
                {
                    ID = Convert.ToString(signEventId++),
                    TimeStamp = DateTime.Parse(signEvent.timeStamp).ToUniversalTime().Ticks,
                    ElectronicRecordType = signEvent.electronicRecordType.ToString(),
                    ElectronicRecordID = signEvent.electronicRecordId,
                    UserName = signEvent.userName,
                    SignatureComment = signEvent.signatureComment,
                    PcUser = signEvent.pcUser,
                    PcDeviceID = signEvent.pcDeviceID,
                    PcDeviceName = signEvent.pcDeviceName,
                    DaltaRaSN = signEvent.daltaRaSN
                };

                tbl.InsertOnSubmit(electronicSignature);

            }
            db.SubmitChanges();
			
            conn.Close();

            // Clearing the list stops a later save from inserting the same events again.
            currentSigningSession.SignEvents.Clear();
        }

        /// <summary>
        /// Returns the newest stored signature, by UTC ticks, whose record ID contains the argument
        /// as a substring, or null when no row matches.
        /// </summary>
        public static SignEvent GetLastEventFromFilteredEvents(string electronicRecordID)
        {
            SignEvent latestSignEvent = null;

            using (SqlCeConnection conn = new SqlCeConnection("Data Source=" + database))
            {
                conn.Open();

                DataContext db = new DataContext(conn);  
                DbElectronicSignatures electronicSignature = db.GetTable<DbElectronicSignatures>().Where(c => c.ElectronicRecordID.Contains(electronicRecordID)).OrderByDescending(c => c.TimeStamp).FirstOrDefault();

                if (electronicSignature != null)
                {
                    // Stored UTC ticks become a DateTime of unspecified kind, which ToLocalTime
                    // treats as UTC; the result is formatted as day, short month name, four-digit
                    // year and 12-hour time with an AM/PM marker.
                    latestSignEvent = new SignEvent(
                        Convert.ToInt64(electronicSignature.ID),
                        new DateTime(electronicSignature.TimeStamp).ToLocalTime().ToString("dd/MMM/yyyy hh:mm:ss tt"),
                        GetElectronicRecordTypeFromString(electronicSignature.ElectronicRecordType),
                        electronicSignature.ElectronicRecordID,
                        electronicSignature.UserName,
                        electronicSignature.SignatureComment,
                        electronicSignature.PcUser,
                        electronicSignature.PcDeviceID,
                        electronicSignature.PcDeviceName,
                        electronicSignature.DaltaRaSN);
                }

                conn.Close();
            }
            return latestSignEvent;
        }

        /// <summary>
        /// Returns every signature whose record ID contains electronicRecordId. A positive
        /// fromTicks adds a UTC tick window from fromTicks (included) up to toTicks (excluded);
        /// when fromTicks is 0, toTicks is ignored.
        /// </summary>
        public static List<SignEvent> GetFilteredSignEventsFromDatabase(string electronicRecordId, long fromTicks = 0, long toTicks = 0)
        {
            string CsDatabase = "Data Source=" + database;

            IQueryable<DbElectronicSignatures> filteredSignEvents = null;
            
            List<SignEvent> tempSignEvents = new List<SignEvent>();

            using (SqlCeConnection conn = new SqlCeConnection(CsDatabase))
            {
                conn.Open();

                DataContext db = new DataContext(conn);

                #region ::  Retrieving All Data ::

                Table<DbElectronicSignatures> tbl = db.GetTable<DbElectronicSignatures>();
                // When filtering by time, toTicks must be greater than fromTicks: leaving it at 0
                // with a positive fromTicks matches no row, since stored ticks are never negative.
                if (fromTicks > 0)
                {
                    filteredSignEvents = from c in tbl 
                                         where c.ElectronicRecordID.Contains(electronicRecordId) &&
                                         c.TimeStamp >= fromTicks &&
                                         c.TimeStamp < toTicks
                                         select c;
                }
                else
                {
                    filteredSignEvents = from c in tbl where c.ElectronicRecordID.Contains(electronicRecordId) select c;
                }

                // The query is deferred and runs as this loop enumerates it, inside the using
                // block; each row also triggers the full-name lookup in the SignEvent constructor.
                foreach (DbElectronicSignatures electronicSignature in filteredSignEvents)
                {
                    // IDs are stored as strings, and Convert.ToInt64 throws on one that is not
                    // numeric.
                    long id = Convert.ToInt64(electronicSignature.ID);
                    SignEvent signEvent = new SignEvent(
                        id,
                        new DateTime(electronicSignature.TimeStamp).ToLocalTime().ToString("dd/MMM/yyyy hh:mm:ss tt"),
                        GetElectronicRecordTypeFromString(electronicSignature.ElectronicRecordType),
                        electronicSignature.ElectronicRecordID,
                        electronicSignature.UserName,
                        electronicSignature.SignatureComment,
                        electronicSignature.PcUser,
                        electronicSignature.PcDeviceID,
                        electronicSignature.PcDeviceName,
                        electronicSignature.DaltaRaSN);

                    tempSignEvents.Add(signEvent);
                }

                #endregion

                conn.Close();
            }

            if (CommonSettings.Write_To_Console)
            {
                Console.WriteLine(string.Format("Total Number of Records :: {0}", tempSignEvents.Count()));
            }

            return tempSignEvents;
        }

        /// <summary>
        /// Reverses the enum-name storage used by SaveSignEventsToDB; matching is exact and
        /// case-sensitive.
        /// </summary>
        public static ElectronicRecordType GetElectronicRecordTypeFromString(string type)
        {
            ElectronicRecordType electronicRecordType;
            switch (type)
            {
                case "Calibration":
                    electronicRecordType = ElectronicRecordType.Calibration;
                    break;
                case "Report":
                    electronicRecordType = ElectronicRecordType.Report;
                    break;
                case "Workflow":
                    electronicRecordType = ElectronicRecordType.Workflow;
                    break;
                // ToolCalibration is stored under its enum name; the two other spellings are
                // also accepted when read back.
                case "ToolCalibration":
                case "ToolConformance":
                case "Tool Conformance": // support different ways to write tool calibration string
                    electronicRecordType = ElectronicRecordType.ToolCalibration;
                    break;
                case "IqPqOqConfirmation":
                    electronicRecordType = ElectronicRecordType.IqPqOqConfirmation;
                    break;
                default:
                    // Any other text, including null or a name with different casing, throws, so
                    // one such row aborts the whole read in the methods above.
                    throw new System.Exception("GetElectronicRecordTypeFromString() -> invalid 'type' [" + type + "]");
            }
            return electronicRecordType;
        }

        /// <summary>
        /// Each DataPropertyName names a SignEvent property for data binding, and Show set to false
        /// hides the ID, record type and record ID columns; a new list is built on each call, so
        /// callers may change it.
        /// </summary>
        public static List<SigningColumnHeader> GetColumnHeaders()
        {
            List<SigningColumnHeader> signingColumnHeaders = new List<SigningColumnHeader>()
            {
                new SigningColumnHeader { Name = SigningManager.ID, DataPropertyName = "id", Show = false },
                new SigningColumnHeader { Name = SigningManager.TIME_STAMP, DataPropertyName = "timeStamp", Show = true },
                new SigningColumnHeader { Name = SigningManager.ELECTRONIC_RECORD_TYPE, DataPropertyName = "electronicRecordType", Show = false },
                new SigningColumnHeader { Name = SigningManager.ELECTRONIC_RECORD_ID, DataPropertyName = "electronicRecordId", Show = false },
                new SigningColumnHeader { Name = SigningManager.USERNAME, DataPropertyName = "userName", Show = true },
                new SigningColumnHeader { Name = SigningManager.USERS_FULL_NAME, DataPropertyName = "usersFullName", Show = true },
                new SigningColumnHeader { Name = SigningManager.SIGNATURE_COMMENT, DataPropertyName = "signatureComment", Show = true },
                new SigningColumnHeader { Name = SigningManager.PC_USER, DataPropertyName = "pcUser", Show = true },
                new SigningColumnHeader { Name = SigningManager.PC_DEVICE_ID, DataPropertyName = "pcDeviceId", Show = true },
                new SigningColumnHeader { Name = SigningManager.PC_DEVICE_NAME, DataPropertyName = "pcDeviceName", Show = true },
                new SigningColumnHeader { Name = SigningManager.DALTARA_SERIAL_NUM, DataPropertyName = "daltaRaSN", Show = true }
            };

            return signingColumnHeaders;
        }
    }
}
