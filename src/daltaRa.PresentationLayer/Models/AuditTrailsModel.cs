/*
 * Exposes static entry points that the presentation layer uses to write and read audit trail
 * records, all routed through one shared controller. Report queries take two day strings, turn
 * them into UTC tick values for the controller, and map each returned database row into a
 * string-only report object whose time stamp is shown in local time. Companion types carry grid
 * column captions with their bound property names, and string constants name the audit action
 * types.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using daltaRa.ApplicationLayer.AuditTrails;
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.Database;

namespace daltaRa.PresentationLayer.Models
{
    public class AuditTrailsModel
    {
        /// <summary>
        /// Report dates must fit this day-first pattern; ParseExact throws a FormatException for
        /// any string that does not.
        /// </summary>
        private static string DATE_FORMAT = "dd/MM/yyyy";
        /// <summary>
        /// Created once when the class is first used and shared by every static method, so
        /// GetLastException asks the same controller object that served the earlier calls.
        /// </summary>
        private static readonly AuditTrailsController _auditTrailsController = new AuditTrailsController(new AuditTrailsService());

        public static void ReportAction(string auditActionType, string reportName = "", string auditDescriptionCode = "", params object[] arguments)
        {
            _auditTrailsController.ReportAction(auditActionType, reportName, auditDescriptionCode, arguments);
        }

        public static void AddAuditEvent(string electronicRecordName, string auditDescriptionID, params object[] arguments)
        {
            _auditTrailsController.AddAuditEvent(electronicRecordName, auditDescriptionID, arguments);
        }


        /// <summary>
        /// Both strings parse as midnight of the given day, so the end bound is the first instant
        /// of the end day; how the bounds are compared with stored ticks is decided by the
        /// controller.
        /// </summary>
        public static List<AuditEventReportObject> GetFilteredAudits(string selectedStartDate, string selectedEndDate)
        {
            DateTime startDateTime = DateTime.ParseExact(selectedStartDate, DATE_FORMAT, CultureInfo.InvariantCulture);
            // ParseExact yields an Unspecified kind, which ToUniversalTime treats as local time;
            // on a UTC+2 machine midnight becomes 22:00 UTC of the previous day.
            startDateTime = startDateTime.ToUniversalTime();
            long startAsTicks = startDateTime.Ticks;

            DateTime endDateTime = DateTime.ParseExact(selectedEndDate, DATE_FORMAT, CultureInfo.InvariantCulture);
            endDateTime = endDateTime.ToUniversalTime();
            long endAsTicks = endDateTime.Ticks;

			List<AuditEventReportObject> auditsList = new List<AuditEventReportObject>();
			// Stored time stamps are UTC ticks, matching the bounds built above; each row is
			// copied field by field, with only the time stamp reformatted.
			List<DbAuditTrails> dbAuditsList = _auditTrailsController.GetFilteredAudits(startAsTicks, endAsTicks);
	        foreach (DbAuditTrails dbAudit in dbAuditsList)
	        {
		        AuditEventReportObject auditObject = new AuditEventReportObject()
		        {
			        TimeStamp = GetDateTimeFromTicks(dbAudit.TimeStamp),
			        UserName = dbAudit.UserName,
			        SoftwareVersion = dbAudit.SoftwareVersion,
			        SystemInfo = dbAudit.SystemInfo,
			        Area = dbAudit.Area,
			        ElectronicRecord = dbAudit.ElectronicRecord,
			        Action = dbAudit.Action,
			        Description = dbAudit.Description
		        };
				auditsList.Add(auditObject);
	        }
			return auditsList;
        }

        /// <summary>
        /// Both tables must pass; the &amp;&amp; short-circuits, so the descriptions table is
        /// checked only when the audit trails table check succeeds.
        /// </summary>
        public static bool AuditTrailsDatabaseIntegrity()
        {
            return _auditTrailsController.AuditTrailsTableIntegrity() && _auditTrailsController.AuditTrailDescriptionsTableIntegrity();
        }
		
		public static Exception GetLastException()
		{
			return _auditTrailsController.GetLastException();
		}

	    /// <summary>
	    /// Each entry pairs a display caption with the property name a data-bound column would
	    /// read.
	    /// </summary>
	    public static List<AuditTrailColumnHeader> GetColumnHeaders()
	    {
            return new List<AuditTrailColumnHeader>
            {
                new AuditTrailColumnHeader { Name = "Time Stamp", DataPropertyName = "TimeStamp" },
                new AuditTrailColumnHeader { Name = "Username", DataPropertyName = "Username" },
                new AuditTrailColumnHeader { Name = "Area", DataPropertyName = "Area" },
                new AuditTrailColumnHeader { Name = "Electronic Record", DataPropertyName = "ElectronicRecord" },
                new AuditTrailColumnHeader { Name = "Action", DataPropertyName = "Action" },
                new AuditTrailColumnHeader { Name = "Description", DataPropertyName = "Description" },
                new AuditTrailColumnHeader { Name = "Software Version", DataPropertyName = "SoftwareVersion" },
                new AuditTrailColumnHeader { Name = "System Info", DataPropertyName = "SystemInfo" }
            };
	    }

		/// <summary>
		/// Reverses the conversion used for the query bounds: ticks are read as UTC, shifted to the
		/// machine's local zone and formatted on a 12-hour clock with the current culture's AM/PM
		/// designator, so at UTC+2 a stored 13:05:09 prints as 03:05:09 PM after the date.
		/// </summary>
		public static string GetDateTimeFromTicks(long dateTimeTicks)
	    {
			DateTime dateTimeInitial = new DateTime(dateTimeTicks, DateTimeKind.Utc);
		    var dateTimeNow = dateTimeInitial.ToLocalTime();
		    return dateTimeNow.ToString("dd/MM/yyyy hh:mm:ss tt");
	    }


	    /// <summary>
	    /// Same date handling and row mapping as GetFilteredAudits; the search phrase reaches the
	    /// controller unchanged, so any matching rules live there.
	    /// </summary>
	    public static List<AuditEventReportObject> GetFilteredAuditsBySearchPhrase(string selectedStartDate, string selectedEndDate, string searchPhrase)
	    {
			DateTime startDateTime = DateTime.ParseExact(selectedStartDate, DATE_FORMAT, CultureInfo.InvariantCulture);
			startDateTime = startDateTime.ToUniversalTime();
			long startAsTicks = startDateTime.Ticks;

			DateTime endDateTime = DateTime.ParseExact(selectedEndDate, DATE_FORMAT, CultureInfo.InvariantCulture);
			endDateTime = endDateTime.ToUniversalTime();
			long endAsTicks = endDateTime.Ticks;

			List<AuditEventReportObject> auditsList = new List<AuditEventReportObject>();
		    List<DbAuditTrails> dbAuditsList = _auditTrailsController.GetFilteredAuditsBySearchPhrase(startAsTicks, endAsTicks, searchPhrase);
		    foreach (DbAuditTrails dbAudit in dbAuditsList)
		    {
			    AuditEventReportObject auditObject = new AuditEventReportObject()
			    {
				    TimeStamp = GetDateTimeFromTicks(dbAudit.TimeStamp),
				    UserName = dbAudit.UserName,
				    SoftwareVersion = dbAudit.SoftwareVersion,
				    SystemInfo = dbAudit.SystemInfo,
				    Area = dbAudit.Area,
				    ElectronicRecord = dbAudit.ElectronicRecord,
				    Action = dbAudit.Action,
				    Description = dbAudit.Description
			    };
				auditsList.Add(auditObject);
		    }
			return auditsList;
	    }
	}

	public class AuditTrailColumnHeader
	{
		public string Name { get; set; }
		public string DataPropertyName { get; set; }
	}

	/// <summary>
	/// Flat view of one audit row, filled by both query methods, with the time stamp already
	/// formatted for display.
	/// </summary>
	public class AuditEventReportObject
	{
		public string TimeStamp { get; set; }
		public string UserName { get; set; }
		public string SoftwareVersion { get; set; }
		public string SystemInfo { get; set; }
		public string Area { get; set; }
		public string ElectronicRecord { get; set; }
		public string Action { get; set; }
		public string Description { get; set; }
	}

    /// <summary>
    /// Action type labels for ReportAction; CloseApplication is an alias, so both names record the
    /// same string.
    /// </summary>
    public class AuditAction
    {
        public const string OpenSoftware = "Open Software";
        public const string CloseSoftware = "Close Software";
        public const string CloseApplication = CloseSoftware;
        public const string Login = "Login";
        public const string CreateRecord = "Create Record";
        public const string EditRecord = "Edit Record";
        public const string OpenRecord = "Open Record";
		public const string CloseRecord = "Close Record";
        public const string SaveRecord = "Save Record";
        public const string DatabaseUpdate = "Database Update";
        public const string Navigate = "Navigate";
        public const string AnswerMessage= "Answer Message";
        public const string ControlAction = "Control Action";
        public const string Export = "Export Record";
		public const string Import = "Import Record";
        public const string Sign = "Sign Record";
        public const string System= "System";
        public const string SoftwareUpdate = "SoftwareUpdate";
        public const string DeleteAction = "Delete Action";
        public const string Register = "Register";
        public const string Scan = "Scan";
        public const string LockInterface = "Lock Interface";
		public const string LockInterfaceClicked = "Lock Interface Clicked";
		public const string UnLockInterface = "Unlock Interface";
		public const string UnLockInterfaceCancelled = "Unlock Interface Cancelled";
		public const string Logout = "Logout";
		public const string SystemRestore = "Full System Restore";

    }
		
}
