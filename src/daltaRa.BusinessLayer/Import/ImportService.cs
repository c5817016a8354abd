using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.BusinessLayer.Debug;
using daltaRa.BusinessLayer.User;
using daltaRa.Common;
using static daltaRa.Common.ToolData;
using daltaRa.Database;
using daltaRa.Database.Permissions;
using TelroLix.Extensions;
using TelroLix.Helpers;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using CsvHelper;
using CsvConfiguration = CsvHelper.Configuration.Configuration;

namespace daltaRa.BusinessLayer.Import
{
	/// <summary>
	///     Service Layer Object using the <see cref="DbUnitOfWork" />.
	/// </summary>
	/// <remarks>
	///     Not really an implementation of the Unit of Work pattern, this has more to do with combining all the services
	///     used to allow for
	///     safe transactions across multiple repositories and to allow working with entire documents instead of incremental
	///     pieces.
	///     The [Unit of Work].[Services] name is a result of using design patterns and may not actually implement the
	///     patterns even though
	///     the concept is similar in nature.
	/// </remarks>
	/// <seealso cref="daltaRa.BusinessLayer.Import.IImportService" />
	public class ImportService : IImportService, IDisposable
	{		
		public enum CheckUpdate
		{
			New,
			NewRev,
			LatestRev,
			New_Or_NewRev,
			New_Or_LatestRev
		}

		#region [Keywords]

		/// <summary>
		///     "" Keyword
		/// </summary>
		public const string KW_ = "";

		/// <summary>
		///     DEFOBJOD Keyword
		/// </summary>
		public const string KW_DEFOBJOD = "DEFOBJOD";

		/// <summary>
		///     CALDATA0 Keyword
		/// </summary>
		public const string KW_CALDAT_0 = "CALDATA0";

		/// <summary>
		///     CALDATA1 Keyword
		/// </summary>
		public const string KW_CALDAT_1 = "CALDATA1";

		/// <summary>
		///     CALDATA2 Keyword
		/// </summary>
		public const string KW_CALDAT_2 = "CALDATA2";

		/// <summary>
		///     CALDATA3 Keyword
		/// </summary>
		public const string KW_CALDAT_3 = "CALDATA3";

		/// <summary>
		///     CALDATA4 Keyword
		/// </summary>
		public const string KW_CALDAT_4 = "CALDATA4";

		/// <summary>
		///     CALDATA5 Keyword
		/// </summary>
		public const string KW_CALDAT_5 = "CALDATA5";

		/// <summary>
		///     CALDATA6 Keyword
		/// </summary>
		public const string KW_CALDAT_6 = "CALDATA6";

		/// <summary>
		///     CALDATA7 Keyword
		/// </summary>
		public const string KW_CALDAT_7 = "CALDATA7";

		/// <summary>
		///     CALDATA8 Keyword
		/// </summary>
		public const string KW_CALDAT_8 = "CALDATA8";

		/// <summary>
		///     CALDATA9 Keyword
		/// </summary>
		public const string KW_CALDAT_9 = "CALDATA9";

		/// <summary>
		///     CALIBRATIONVOLUME Keyword
		/// </summary>
		public const string KW_CALVOL = "CALIBRATIONVOLUME";

		/// <summary>
		///     CAPACITY Keyword
		/// </summary>
		public const string KW_CAPACITY = "CAPACITY";


		/// <summary>
		///     DEFCAPOD Keyword
		/// </summary>
		public const string KW_DEFCAPOD = "DEFCAPOD";

		public const string KW_DEFCAPTHICKNESS = "DEFCAPTHICKNESS";

		/// <summary>
		///     CANBARCODE Keyword
		/// </summary>
		public const string KW_CANBARCODE = "CANBARCODE";

		/// <summary>
		///     CLASS Keyword
		/// </summary>
		public const string KW_CLASS = "CLASS";

		/// <summary>
		///     COEFF Keyword
		/// </summary>
		public const string KW_COEFF = "COEFF";

		/// <summary>
		///     COL Keyword
		/// </summary>
		public const string KW_COL = "COL";

		/// <summary>
		///     COLOR Keyword
		/// </summary>
		public const string KW_COLOR = "COLOR";

		/// <summary>
		///     DEFOBJHEIGHT Keyword
		/// </summary>
		public const string KW_DEFOBJHEIGHT = "DEFOBJHEIGHT";
		public const string KW_DEFOBJVOLID = "DEFOBJVOLID";
		public const string KW_DEFOBJVOLHEIGHT = "DEFOBJVOLHEIGHT";

		/// <summary>
		///     REORDER Keyword
		/// </summary>
		public const string KW_REORDER = "REORDER";

		/// <summary>
		///     DEFNEEDLEOFFSET Keyword
		/// </summary>
		public const string KW_DEFNEEDLEOFFSET = "DEFNEEDLEOFFSET";

		public const string KW_TUBEDETECTOFFSET = "TUBEDETECTOFFSET";

		/// <summary>
		///     DESC Keyword
		/// </summary>
		public const string KW_DESC = "DESC";

		/// <summary>
		///     DESCRIPTION Keyword
		/// </summary>
		public const string KW_DESCRIPTION = "DESCRIPTION";


		public const string KW_WIDTH = "WIDTH";
		public const string KW_HEIGHT = "HEIGHT";
		public const string KW_LENGTH = "LENGTH";

		public const string KW_DEST = "DEST";
		public const string KW_DETAILS = "DETAILS";

		/// <summary>
		///     *END Keyword
		/// </summary>
		public const string KW_END = "*END";

		/// <summary>
		///     FIRST Keyword
		/// </summary>
		public const string KW_FIRST = "FIRST";

		/// <summary>
		///     ICON Keyword
		/// </summary>
		public const string KW_ICON = "ICON";

		/// <summary>
		///     ID Keyword
		/// </summary>
		public const string KW_ID = "ID";

		/// <summary>
		///     LAST Keyword
		/// </summary>
		public const string KW_LAST = "LAST";

		public const string KW_TOOL_LENGTH = "TOOLLENGTH";
		public const string KW_SUBTOOL_LENGTH = "SUBTOOLLENGTH";

		/// <summary>
		///     LOADONCE Keyword
		/// </summary>
		public const string KW_LOAD_ONCE = "LOADONCE";

		/// <summary>
		///     MATSPAN Keyword
		/// </summary>
		public const string KW_MATSPAN = "MATSPAN";

		/// <summary>
		///     MATID Keyword
		/// </summary>
		public const string KW_MATID = "MATID";

		/// <summary>
		///     MATSEC Keyword
		/// </summary>
		public const string KW_MATSEC = "MATSEC";

		/// <summary>
		///     NAME Keyword
		/// </summary>
		public const string KW_NAME = "NAME";

		public const string KW_NEEDLE_LENGTH = "NEEDLELENGTH";

		public const string KW_NEEDLE_ID = "NEEDLEID";

		/// <summary>
		///     OFFSETX Keyword
		/// </summary>
		public const string KW_OFFSETX = "OFFSETX";

		public const string KW_OFFSETY = "OFFSETY";

		public const string KW_OFFSETZ = "OFFSETZ";

		public const string KW_TAGOFFSETS = "TAGOFFSETS";

		public const string KW_PICKUP_Z = "PICKUPZ";

		public const string KW_PLUNGER_COEFFICIENT = "PLUNGERCOEFFICIENT";

		/// <summary>
		///     PREVIOUSCOEFFICIENT Keyword
		/// </summary>
		public const string KW_PREVIOUS_COEFFICIENT = "PREVIOUSCOEFFICIENT";

		/// <summary>
		///     PCYCLES Keyword
		/// </summary>
		public const string KW_PCYCLES = "PCYCLES";

		/// <summary>
		///     PLEN Keyword
		/// </summary>
		public const string KW_PLEN = "PLEN";

		public const string KW_PLUNGER_LENGTH = "PLUNGERLENGTH";

		public const string KW_CALIBRATION_ACCURACY = "CALIBRATIONACCURACY";

		public const string KW_MAX_CAD_PLUNGER_LENGTH = "MAXCADPLUNGERLENGTH";

		public const string KW_ALLOWABLE_PLUNGER_LENGTH_TOLERANCE = "ALLOWABLEPLUNGERLENGTHTOLERANCE";

		/// <summary>
		///     RACKID Keyword
		/// </summary>
		public const string KW_RACK_ID = "RACKID";

		/// <summary>
		///     RCLASS Keyword
		/// </summary>
		public const string KW_RCLASS = "RCLASS";

		/// <summary>
		///     REG Keyword
		/// </summary>
		public const string KW_REG = "REG";

		/// <summary>
		///     REGBY Keyword
		/// </summary>
		public const string KW_REG_BY = "REGBY";

		/// <summary>
		///     RTYPE Keyword
		/// </summary>
		public const string KW_RTYPE = "RTYPE";

		/// <summary>
		///     SIGNATURE Keyword
		/// </summary>
		public const string KW_SIGNATURE = "SIGNATURE";

		/// <summary>
		/// PORTS Keyword
		/// </summary>
		public const string KW_PORTS = "PORTS";

		/// <summary>
		///     SERIALNO Keyword
		/// </summary>
		public const string KW_SERIAL_NO = "SERIALNO";

		/// <summary>
		///     SOURCE Keyword
		/// </summary>
		public const string KW_SOURCE = "SOURCE";

		/// <summary>
		///     *START Keyword
		/// </summary>
		public const string KW_START = "*START";

		/// <summary>
		///     TOOLID Keyword
		/// </summary>
		public const string KW_TOOL_ID = "TOOLID";

		/// <summary>
		///     TUBE Keyword
		/// </summary>
		public const string KW_TUBE = "TUBE";

		/// <summary>
		///     TUBES Keyword
		/// </summary>
		public const string KW_TUBES = "TUBES";

		/// <summary>
		///     TYPE Keyword
		/// </summary>
		public const string KW_TYPE = "TYPE";
		public const string KW_INSTALLHEIGHT = "INSTALLEDHEIGHT";
		public const string KW_DIAMETER = "DIAMETER";

		/// <summary>
		///     VERSION Keyword
		/// </summary>
		public const string KW_VERSION = "VERSION";

		/// <summary>
		///     XCYCLES Keyword
		/// </summary>
		public const string KW_XCYCLES = "XCYCLES";

		/// <summary>
		///     XYCORD Keyword
		/// </summary>
		public const string KW_XYCORD = "XYCORD";

		/// <summary>
		///     DEFPIERCEDEPTH Keyword
		/// </summary>
		public const string KW_PDEPTH = "DEFPIERCEDEPTH";

		/// <summary>
		///     DEFNEEDLEEXTEND Keyword
		/// </summary>
		public const string KW_NEXTEND = "DEFNEEDLEEXTEND";

		public const string KW_MAX_VOLUME = "MAXIMUMVOLUME";

		/// <summary>
		/// ISVISIBLE Keyword
		/// </summary>
		public const string KW_ISVISIBLE = "ISVISIBLE";

		/// <summary>
		/// TARGETOD Keyword
		/// </summary>
		public const string KW_TARGET_OD = "TARGETOD";

		/// <summary>
		/// TARGETHEIGHT Keyword
		/// </summary>
		public const string KW_TARGET_HEIGHT = "TARGETHEIGHT";

		/// <summary>
		/// PIERCERDEPTH Keyword
		/// </summary>
		public const string KW_PIERCER_DEPTH = "PIERCERDEPTH";

		/// <summary>
		/// NEEDLEOFFSET Keyword
		/// </summary>
		public const string KW_NEEDLE_OFFSET = "NEEDLEOFFSET";


		/// <summary>
		/// GRIPPERTOOLS Keyword
		/// </summary>
		public const string KW_GRIPPERTOOLS = "GRIPPERTOOLS";
		public const string KW_NEEDLETOBASEOFFSET = "NEEDLETOBASEOFFSET";
		public const string KW_SAFEFLOWRATE = "SAFEFLOWRATE";
		public const string KW_RACKISAVAILABLE = "RACK_ISAVAILABLE";
        public const string KW_ADDITIONAL_R_MOVE_RIGHTMARGIN = "ADDITIONAL_R_MOVE_RIGHTMARGIN";

		/// <summary>
		/// SubToolEngagementLengthDeviation Keyword
		/// </summary>
		public const string KW_SUBTOOL_ENGAGEMENT_LENGTH_DEVIATION = "SUBTOOL_ENGAGEMENT_LENGTH_DEVIATION";

		/// <summary>
		/// ToolEndToConnectionPointLength Keyword
		/// </summary>
		public const string KW_TOOL_END_TO_CONNECTION_POINT_LENGTH = "TOOL_END_TO_CONNECTION_POINT_LENGTH";

		public const string CUSTOM_TOOL_TYPE = "CUSTOM_TOOL_TYPE";

		/// <summary>
		/// Config Keyword
		/// </summary>
		public const string KW_CONFIG = "CONFIG";

		/// <summary>
		/// AccessoryCommsType Keyword
		/// </summary>
		public const string KW_ACCESSORYCOMMSTYPE = "ACCESSORYCOMMSTYPE";

		/// <summary>
		/// MechanicalMaxRpm Keyword
		/// </summary>
		public const string KW_MECHANICALMAXRPM = "MECHANICALMAXRPM";

		/// <summary>
		/// RecommendedRpm Keyword
		/// </summary>
		public const string KW_RECOMMENDEDRPM = "RECOMMENDEDRPM";

		/// <summary>
		/// MinimumRpm Keyword
		/// </summary>
		public const string KW_MINIMUMRPM = "MINIMUMRPM";

		/// <summary>
		/// MechanicalMaxRpm_7506 Keyword
		/// </summary>
		public const string KW_MECHANICALMAXRPM_7506 = "MECHANICALMAXRPM_7506";

		/// <summary>
		/// RecommendedRpm_7506 Keyword
		/// </summary>
		public const string KW_RECOMMENDEDRPM_7506 = "RECOMMENDEDRPM_7506";

		/// <summary>
		/// MinimumRpm_7506 Keyword
		/// </summary>
		public const string KW_MINIMUMRPM_7506 = "MINIMUMRPM_7506";

		#endregion

		#region [Constants]

		public const int K_TUBE_SECTION = 0;
		public const int K_TUBE_NUMBER = 1;
		public const int K_TUBE_POS_X = 2;
		public const int K_TUBE_POS_Y = 3;
		public const int K_TUBE_TAG = 4;

		#endregion

		#region [Local Objects]

		private DbUnitOfWork _unitOfWork;
		private readonly AuditTrailsService _auditTrailsService;
		private readonly List<ImportServiceLogEvent> _importServiceLogEvents;
		private readonly IUserService _userService;

		#endregion
		public List<DbSetting> NOT_UPDATED_SETTINGS_DUE_TO_VALUES_OUTSIDE_LIMITS = new List<DbSetting>();
		public List<DbSetting> NOT_UPDATED_SETTINGS_DUE_TO_FORCED_UPDATE = new List<DbSetting>();
		public List<DbSetting> NOT_UPDATED_SETTINGS_DUE_TO_DEFAULT_VALUE_CHANGES = new List<DbSetting>();
		public string NOT_UPDATED_SETTINGS_DUE_TO_VALUES_OUTSIDE_LIMITS_CSV_PATH = Path.Combine(daltaRaSpecialFolders.SettingsFolder, "NotUpdatedSettings.csv");
		public string NOT_UPDATED_SETTINGS_DUE_TO_CUTOFF_CSV_PATH = Path.Combine(daltaRaSpecialFolders.SettingsFolder, "NotUpdatedSettings.csv");
		public string NOT_UPDATED_SETTINGS_DUE_TO_DEFAULT_VALUE_CHANGES_CSV_PATH= Path.Combine(daltaRaSpecialFolders.SettingsFolder, "NotUpdatedSettings.csv");
		public List<ValueUpdatedSetting> SETTINGS_UPDATES = new List<ValueUpdatedSetting>();
		string SETTING_UPDATES_FILE_PATH = Path.Combine(daltaRaSpecialFolders.SettingsFolder, "settingChanges.csv");

		#region [Constructor]

		public ImportService()
		{
			this._unitOfWork = new DbUnitOfWork();
			this._auditTrailsService = new AuditTrailsService();
			this._importServiceLogEvents = new List<ImportServiceLogEvent>();
			this._userService = new User.UserService();
		}

		#endregion

		#region [Methods]

		/// <summary>
		/// Calls the Importall if tables are empty.
		/// </summary>
		/// <returns></returns>
		public void ImportAll(bool cutoffEnabled)
		{
			// Import all the ClassIDs from the RackClasses and Toolclasses folder
			if (this._unitOfWork.ToolClasses.Count() == 0 || (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL)) 
				ImportToolClasses();

			if (this._unitOfWork.RackClasses.Count() == 0 || (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL)) 
				this.ImportRackClasses();

			if (this._unitOfWork.Settings.Count() == 0 || (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL)) 
				this.ImportSettings(cutoffEnabled);

			if (this._unitOfWork.Workflows.Count() == 0 || (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL)) 
				this.ImportDefaultWorkflows();

			if (this._unitOfWork.SubToolClasses.Count() == 0 || (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL))
				ImportSubToolClasses();

			if (this._unitOfWork.Permissions.Count() == 0 || (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL))
				ImportPermissions();

			if (this._unitOfWork.UserAccessLevels.Count() == 0 || (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL))
				ImportUserAccessLevels();

			if (this._unitOfWork.UserAccessLevelPermissions.Count() == 0 || (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL))
				ImportUserAccessLevelPermissions();

			if (this._unitOfWork.UserRepository.Count() == 0 || (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL))
				ImportDefaultUsers();

			if (this._unitOfWork.Tools.Count() == 0 || (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL))
				ImportDefaultSystemTools();

			if (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL)
			{

				PerformDatabaseUpdates();
				EnableDisableTasks();
			}


		}

		/// <summary>
		/// Creates the default users. The admin user is only created if the DB doesn't contain any users.
		/// </summary>
		public void ImportDefaultUsers()
		{
			if (_unitOfWork.UserRepository.Count() == 0)
			{
				_userService.CreateAdminUser();
			}

			_userService.CreateSuperAdminUser();
			_userService.CreateDefaultUser();
		}

		private void EnableDisableTasks()
		{
			List<string> visibleTaskIDs = new List<string>
			{
				"TKD207", "TKD208", "TKD210", "TKD211", "TKD212"
			};

			foreach (string taskID in visibleTaskIDs)
			{
				DbTask task = _unitOfWork.Tasks.GetSingle(taskID);
				if (task != null)
				{
					task.IsVisible = true;
					_unitOfWork.Tasks.SaveChanges();
				}
			}

			foreach (DbTask task in _unitOfWork.Tasks.GetAllByFileName("daltaRa.Tasks.SPEmx.dll"))
			{
				task.IsVisible = false;
				_unitOfWork.Tasks.SaveChanges();
			}

		}

		private void PerformDatabaseUpdates()
		{
			List<string> deleteRackClassIDList = new List<string> { "0020","0281","0051" ,"0400", "7720"}; // deprecate custom rack with test ID

			List<string> deleteAccessoryClassIDList = new List<string>() { "7720" }; // Deprecated Syringe cal rack.

			List<string> deleteToolClassIDList = new List<string> { "0100", "0102", "0114" , "0110" , "0112"}; // deprecate spemx stage requirements

			List<string> deleteToolParameterMapForToolClassID = new List<string> { "0100", "0102", "0114", "0110", "0112" }; // deprecate spemx stage requirements

			List<string> forceToolFromRackAccessoryToolIDAndPositions = new List<string>{"0100", "0102", "0114", "0110", "0112" }; // deprecate spemx stage requirements

			List<string> syringeCalWorkFlowNames = new List<string>
			{
				               
				   $"Syringe cal - 100uL @ 10% .Xml",
				   $"Syringe cal - 10mL @ 10% .Xml",
				   $"Syringe cal - 1mL @ 10% .Xml"
			};             

			foreach (string classID in deleteAccessoryClassIDList)
			{
				DbAccessoryClass accessoryClass = _unitOfWork.AccessoryClass.GetSingle(classID);
				if(accessoryClass != null)
				    this._unitOfWork.AccessoryClass.Delete(accessoryClass);
			}
			this._unitOfWork.AccessoryClass.SaveChanges();

			foreach (string classID in deleteRackClassIDList)
			{
				DbRackClass rackClass = _unitOfWork.RackClasses.GetSingle(classID);
				if (rackClass != null)
					this._unitOfWork.RackClasses.Delete(rackClass);
			}
			this._unitOfWork.RackClasses.SaveChanges();

			foreach (string toolClassID in forceToolFromRackAccessoryToolIDAndPositions)
			{
				List<DbTool> toolToBeDeleted = _unitOfWork.Tools.SelectByToolClass(toolClassID, false);

				if (toolToBeDeleted != null)
                {
					foreach (DbTool tool in toolToBeDeleted)
                    {
						if(tool != null)
						this._unitOfWork.Tools.Delete(tool);
					}
				}
			}
			_unitOfWork.Tools.SaveChanges();

			foreach (string toolClassID in deleteToolParameterMapForToolClassID)
			{
				this._unitOfWork.ToolParameters.DeleteByToolClass(toolClassID);
			}
			this._unitOfWork.ToolParameters.SaveChanges();


			foreach (string toolClassID in deleteToolClassIDList)
			{
				DbToolClass toolClass = this._unitOfWork.ToolClasses.GetSingle(toolClassID);
				if (toolClass != null)
					this._unitOfWork.ToolClasses.Delete(toolClass);
			}
			this._unitOfWork.ToolClasses.SaveChanges();

			foreach (string workflowName in syringeCalWorkFlowNames)
			{
				DbWorkflow syringeCal = this._unitOfWork.Workflows.GetSingleByFileName(workflowName);
				if (syringeCal != null)
                    this._unitOfWork.Workflows.Delete(syringeCal);
			}
			this._unitOfWork.Workflows.SaveChanges();

			// Remove the 2500uL Syringe filter
			if (this._unitOfWork.Settings.Contains("Remove_Old_Filter_Tool") && Convert.ToInt16(this._unitOfWork.Settings.GetSingle("Remove_Old_Filter_Tool").Value) == 1)
			{
				try
				{
					IEnumerable<DbTool> filterToolList = _unitOfWork.Tools.GetAllByWFIDAndPartialName("0063", "2500uL Filter Syringe");
					IEnumerable<DbToolClass> filterToolClassList = _unitOfWork.ToolClasses.GetAllByToolType(nameof(ToolClassEntryKeys.LH_FilterSyringe));

					if (filterToolClassList.Count() > 0)
					{
						foreach (DbTool filterTool in filterToolList)
							_unitOfWork.Tools.Delete(filterTool);

						_unitOfWork.Tools.SaveChanges();
					}

					if (filterToolClassList.Count() > 0)
					{
						foreach (DbToolClass filterToolClass in filterToolClassList)
							_unitOfWork.ToolClasses.Delete(filterToolClass);

						_unitOfWork.ToolClasses.SaveChanges();
					}
				}
				catch (Exception ex)
				{
					_auditTrailsService.ReportAction("System", "Startup", EnumAuditEventLabel.AUDIT_MESSAGE_MESSAGES.ToString(), ex.Message);
				}
			}

		}


		/// <summary>
		/// Checks if the rack class passed needs to be updated to the newer version
		/// </summary>
		/// <param name="entity"></param>
		/// <param name="check"></param>
		/// <returns></returns>
		private bool UpdateRequired_RackClass(DbRackClass entity, CheckUpdate check)
		{
			if (entity.ClassID == string.Empty || entity.Version == string.Empty) return true;

			if (check == CheckUpdate.New || check == CheckUpdate.New_Or_NewRev || check == CheckUpdate.New_Or_LatestRev)
				if (!this._unitOfWork.RackClasses.Contains(entity.ClassID)) return true;

			if (check == CheckUpdate.NewRev || check == CheckUpdate.New_Or_NewRev)
			{
				DbRackClass oldEntity = this._unitOfWork.RackClasses.GetSingle(entity.ClassID);
				if (oldEntity != null)
				{
					if (oldEntity.Version != entity.Version) return true;
					if (entity.Version == "0")
					{
						entity.Version = oldEntity.Version;
						return true;
					}
				}
			}

			if (check == CheckUpdate.LatestRev || check == CheckUpdate.New_Or_LatestRev)
			{
				DbRackClass oldEntity = this._unitOfWork.RackClasses.GetSingle(entity.ClassID);
				if (Convert.ToSingle(oldEntity.Version) < Convert.ToSingle(entity.Version)) return true;
				if (entity.Version == "0")
				{
					entity.Version = oldEntity.Version;
					return true;
				}
			}

			return false;
		}
		/// <summary>
		/// Checks if the accessory class passed needs to be updated to the newer version
		/// </summary>
		/// <param name="entity"></param>
		/// <param name="check"></param>
		/// <returns></returns>
		private bool UpdateRequired_AccessoriesClass(DbAccessoryClass entity, CheckUpdate check)
		{
			if (entity.ClassID == string.Empty) return true; 
			if (check == CheckUpdate.New || check == CheckUpdate.New_Or_NewRev || check == CheckUpdate.New_Or_LatestRev)
				if (!this._unitOfWork.AccessoryClass.Contains(entity.ClassID)) return true;

			// return true if class needs to be updated (check if there are new entries in there)
			if (check == CheckUpdate.NewRev || check == CheckUpdate.New_Or_NewRev)
			{
				DbAccessoryClass oldEntity = this._unitOfWork.AccessoryClass.GetSingle(entity.ClassID);
				if (oldEntity != null)
				{
					return true;
				}
			}

			// return true if class needs to be updated (check if there are new revisions in the class)
			if (check == CheckUpdate.LatestRev || check == CheckUpdate.New_Or_LatestRev)
			{
				DbAccessoryClass oldEntity = this._unitOfWork.AccessoryClass.GetSingle(entity.ClassID);

				if (oldEntity != null)
				{
					return true;
				}
			}

			return false;
		}

		/// <summary>
		/// Checks if the tool class passed needs to be updated to the newer version
		/// </summary>
		/// <param name="entity"></param>
		/// <param name="check"></param>
		/// <returns></returns>
		private bool UpdateRequired_ToolClass(DbToolClass entity, CheckUpdate check)
		{
			if (entity.ToolClassID == string.Empty || entity.Version == string.Empty) return true; 
			if (check == CheckUpdate.New || check == CheckUpdate.New_Or_NewRev || check == CheckUpdate.New_Or_LatestRev)
				if (!this._unitOfWork.ToolClasses.Contains(entity.ToolClassID)) return true;

			if (check == CheckUpdate.NewRev || check == CheckUpdate.New_Or_NewRev)
			{
				DbToolClass oldEntity = this._unitOfWork.ToolClasses.GetSingle(entity.ToolClassID);
				if (oldEntity.Version != entity.Version) return true;
				if (entity.Version == "0")
				{
					entity.Version = oldEntity.Version;
					return true;
				}
			}

			if (check == CheckUpdate.LatestRev || check == CheckUpdate.New_Or_LatestRev)
			{
				DbToolClass oldEntity = this._unitOfWork.ToolClasses.GetSingle(entity.ToolClassID);
				if (Convert.ToSingle(oldEntity.Version) < Convert.ToSingle(entity.Version)) return true;
				if (entity.Version == "0")
				{
					entity.Version = oldEntity.Version;
					return true;
				}
			}

			return false;
		}

		/// <summary>
		/// Imports the sub tool classes from the specified CSV file and removes the ones no longer listed.
		/// </summary>
		/// <param name="filePath"></param>
		public void ImportSubToolClassesFromCSV(string filePath)
		{
			List<DbSubToolClass> existingSubToolClasses = new List<DbSubToolClass>();

			using (StreamReader sr = new StreamReader(filePath))
			{
				using (CsvReader csvReader = new CsvReader(sr, new CsvConfiguration()))
				{
					csvReader.Configuration.RegisterClassMap<DbSubToolClassMap>();

					List<DbSubToolClass> subToolClassesFromCsv = csvReader.GetRecords<DbSubToolClass>().ToList();

					existingSubToolClasses = (List<DbSubToolClass>)_unitOfWork.SubToolClasses.GetAll();

					if (subToolClassesFromCsv != null)
					{
						foreach (DbSubToolClass subToolClassFromCsv in subToolClassesFromCsv)
						{
							subToolClassFromCsv.SubToolClassID = CheckClassIDFormat(subToolClassFromCsv.SubToolClassID);
							if (_unitOfWork.SubToolClasses.Contains(subToolClassFromCsv.SubToolClassID))
							{
								DbSubToolClass oldSubToolClass = _unitOfWork.SubToolClasses.GetSingle(subToolClassFromCsv.SubToolClassID);
								if(float.Parse(subToolClassFromCsv.Version, CultureInfo.InvariantCulture.NumberFormat) > float.Parse(oldSubToolClass.Version, CultureInfo.InvariantCulture.NumberFormat))
								{
									_unitOfWork.SubToolClasses.Delete(oldSubToolClass);
									_unitOfWork.SubToolClasses.SaveChanges();
									_unitOfWork.SubToolClasses.Add(subToolClassFromCsv);
									_unitOfWork.SubToolClasses.SaveChanges();
								}
							}
							else
							{
								_unitOfWork.SubToolClasses.Add(subToolClassFromCsv);
								_unitOfWork.SubToolClasses.SaveChanges();
							}

							_auditTrailsService.ReportAction("Import Record", "SubTool Classes", EnumAuditEventLabel.IMPORT_SUBTOOL.ToString(), subToolClassFromCsv.Description);
						    DbSubToolClass subToolClassToDelete = existingSubToolClasses.Find(obj => obj.SubToolClassID == subToolClassFromCsv.SubToolClassID);
						    existingSubToolClasses.Remove(subToolClassToDelete);
						}

						foreach (DbSubToolClass subToolClass in existingSubToolClasses)
						{
							_unitOfWork.SubToolClasses.Delete(subToolClass);
							_unitOfWork.SubToolClasses.SaveChanges();
						}

					}
				}
			}
		}

		private string CheckClassIDFormat(string classID)
		{
			if(classID.Length < 4)
			{
				int numberOfZeroes = 4 - classID.Length;
				for(int index = 0; index<numberOfZeroes; index++)
				{
					classID = "0" + classID;
				}
			}

			return classID;
		}

		/// <summary>
		/// Import a Rack Class from the localized path.
		/// </summary>
		private void ImportRackClass(FileInfo fileInfo, bool wasUpdated = false)
		{
			StreamReader sr = new StreamReader(fileInfo.FullName);

			//Create new objects for database entries
			DbRackClass entity = DbRackClass.Create();
			DbAccessoryClass accessoryEntity = DbAccessoryClass.Create();

			bool hasEncryption = false;
			bool foundEndLine = false;
			bool fileHasObjLines = false;
			bool isFirstLine = true;
			try
			{
				while (true)
				{
					string line = this.NextLine(sr);
					if (hasEncryption) line = Crypto.Decrypt(line, true);

					if (isFirstLine)
					{
						if (line.ToUpper().StartsWith("[RACKCLASS]"))
							hasEncryption = false;
						else
						{
							line = Crypto.Decrypt(line, true);
							if (line.ToUpper().StartsWith("[RACKCLASS]"))
								hasEncryption = true;
							else
								return; //Not encrypted and not ini... something wrong
						}
						isFirstLine = false;
					}

					if (line == null) break;
					if (line.Length == 0) continue;
					line.Trim();
					if (line.StartsWith(";")) continue;

					string section = string.Empty;

					if (line.StartsWith("["))
					{
						section = this.GetSectionName(line).ToUpper();

						if (section == "RACKCLASS") continue;

						if (section == "ACCESSORYCLASS") continue;

						if (section == KW_TUBES || section == "OBJ" || section == KW_PORTS)
						{
							fileHasObjLines = true;
							continue;
						}
					}

					string keyword = this.GetKeyword(line).ToUpper();

					string value = this.GetValue(line).Trim();

					if (keyword == KW_END) fileHasObjLines = false;

					// Objects
					if (fileHasObjLines)
					{
						value = keyword; // Pass on the original Value
						DbObject o = new DbObject();
						o.ClassID = entity.ClassID;
						o.Section = MyString.GetSplit(K_TUBE_SECTION, value, ",");
						o.Number = this.ParseInteger(value, K_TUBE_NUMBER);
						o.TubeTag = this.ParseValue(value, K_TUBE_TAG, 1);
						o.X = this.ParseSingle(value, K_TUBE_POS_X);
						o.Y = this.ParseSingle(value, K_TUBE_POS_Y);
						o.ObjectID = string.Format("{0:0000}-{1:000}", entity.ClassID, o.Number);

						entity.Objects.Add(o);
						continue;
					}

					switch (keyword)
					{
						case KW_START:
							break;

						//*END signals the end of file
						case KW_END:
							foundEndLine = true;
							break;

						case KW_CONFIG:
							accessoryEntity.Config = value;
							break;

						case KW_HEIGHT:
							entity.Height = ParseSingle(value);
							break;

						case KW_MATSEC:
							entity.MatSegments = value;
							break;

						case KW_RCLASS:
							break;

						case KW_RACK_ID:
							entity.ClassID = value;
							break;

						case KW_TYPE:
							entity.Type = value;
							break;

						case KW_NAME:
							entity.Name = value;
							break;

						case KW_DESC:
							if (accessoryEntity.Description == string.Empty)
								accessoryEntity.Description = value;
							else
								accessoryEntity.Description += value;
							break;

						case KW_ICON:
							entity.Icon = value;
							break;

						case KW_CLASS:
							entity.ClassID = value;
							accessoryEntity.ClassID = value;
							if (!(wasUpdated || UpdateRequired_RackClass(entity, CheckUpdate.New_Or_LatestRev) || DbBuilder.accessoryUpdateRequiredInDB))
								return; // Class already Updated, save cycles
							break;

						case KW_SERIAL_NO:
						case "ZONES":
							entity.Zones = value;
							break;

						case KW_MATID:
							entity.MatID = value;
							break;

						case KW_VERSION:
							entity.Version = value;
							if (!(wasUpdated || UpdateRequired_RackClass(entity, CheckUpdate.New_Or_LatestRev) || DbBuilder.accessoryUpdateRequiredInDB))
								return; // Class already Updated, save cycles
							break;

						case KW_MATSPAN:
							entity.MatSpan = ParseInteger(value);
							break;

						case KW_OFFSETX:
							entity.OffsetX = ParseSingle(value);
							break;

						case KW_OFFSETY:
							entity.OffsetY = ParseSingle(value);
							break;

						case KW_OFFSETZ:
							entity.OffsetZ = ParseSingle(value);
							break;

						case KW_CAPACITY:
							entity.Capacity = ParseInteger(value);
							break;

						case KW_DEFCAPOD:
						case KW_TARGET_OD:
							entity.DefaultCapDiameter = ParseSingle(value);
							break;

						//DEFOBJOD is now DbAccessory.DefaultObjectDiameter
						case KW_DEFOBJOD:
							entity.DefaultObjectDiameter = ParseSingle(value);
							break;

						case KW_DESCRIPTION:
							if (entity.Description == string.Empty)
								entity.Description = value;
							else
								entity.Description += value;
							break;

						case "ISACCESSORY":
							entity.IsAccessory = ParseBoolean(value);
							break;

						case "TOUCHOFFSET":
							entity.TouchOffset = ParseSingle(value);
							break;

						case KW_ACCESSORYCOMMSTYPE:
							accessoryEntity.CommsType = value;
							break;

						case KW_NEEDLETOBASEOFFSET:
							entity.NeedleToBaseOffset = ParseSingle(value);
							break;

						case KW_ISVISIBLE:
							entity.IsVisible = ParseBoolean(value);
							break;

						case "COMMSTYPE":
							entity.CommsType = value;
							break;

						case "OUTERTUBECENTERS":
							entity.OuterTubeCenters = value;
							break;

						case KW_TUBEDETECTOFFSET:
							entity.TubeDetectOffset = ParseSingle(value);
							break;

						case KW_MECHANICALMAXRPM:
							entity.MechanicalMaxRpm = ParseSingle(value);
							break;

						case "RACKMARGIN":
							entity.RackMargin = value;
							break;

						case KW_CANBARCODE:
							entity.CanBarcode = ParseBoolean(value);
							break;

						case KW_TAGOFFSETS:
							entity.TagOffsets = value;
							break;

						case KW_MINIMUMRPM:
							entity.MinimumRpm = ParseSingle(value);
							break;

						case KW_DEFCAPTHICKNESS:
							entity.DefaultCapThickness = ParseSingle(value);
							break;

						case "TUBE_VOLUMEDATA":
							entity.Tube_VolumeData = value;
							break;

						case KW_DEFNEEDLEOFFSET:
							entity.DefaultNeedleOffset = ParseSingle(value);
							break;

						case KW_NEXTEND:
							entity.DefaultNeedleExtend = ParseSingle(value);
							break;

						case KW_MINIMUMRPM_7506:
							entity.MinimumRpm_7506 = ParseSingle(value);
							break;

						case KW_DEFOBJHEIGHT:
						case KW_TARGET_HEIGHT:
							entity.DefaultObjectHeight = ParseSingle(value);
							break;

						case KW_SAFEFLOWRATE:
							entity.SafeFlowrate = value;
							break;

						case KW_PDEPTH:
							entity.DefaultPierceDepth = ParseSingle(value);
							break;

						case KW_RECOMMENDEDRPM:
							entity.RecommendedRpm = ParseSingle(value);
							break;

						case "DEFOBJVOLUMERANGE":
							entity.DefaultObjVolumeRange = value;
							break;

						case KW_ADDITIONAL_R_MOVE_RIGHTMARGIN:
							entity.AdditionalRMoveRightMargin = ParseSingle(value);
							break;

						case KW_MECHANICALMAXRPM_7506:
							entity.MechanicalMaxRpm_7506 = ParseSingle(value);
							break;

						case KW_RECOMMENDEDRPM_7506:
							entity.RecommendedRpm_7506 = ParseSingle(value);
							break;
					}

					if (SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL)
					{
						for (int i = 0; i < entity.Objects.Count(); i++)
						{
							if (entity.Objects[i].TubeTag == null || entity.Objects[i].TubeTag == string.Empty)
							{
								entity.Objects[i].TubeTag = (entity.Objects[i].Number).ToString();
							}
						}
					}

					if (foundEndLine) break;
				}
			}
			finally
			{
				if (sr != null)
				{
					sr.Close();
					sr = null;
				}
			}

			// Import into database rack
			_auditTrailsService.ReportAction("Import Record", "Rack Classes", EnumAuditEventLabel.IMPORT_RACK.ToString(), entity.Name);
			this.AddRackClass(entity);

			if (entity.IsAccessory)
				this.AddAccessoryClass(accessoryEntity);

		}
		/// <summary>
		///     Imports <see cref="RackClass" />s for the datasource.
		/// </summary>
		/// <remarks>
		///     Creates a new <see cref="RackClass" /> from the DataReader.
		/// </remarks>
		private void ImportRackClasses()
		{
			string path = daltaRaSpecialFolders.RackClassesFolder;

			this.ImportRackClasses(new DirectoryInfo(path));
		}

		/// <summary>
		///     Imports <see cref="RackClass" />s for the specified directory.
		/// </summary>
		/// <param name="folderInfo"><see cref="DirectoryInfo" /> of the subject directory.</param>
		/// <returns>true if updated/imported, false otherwise</returns>
		public bool ImportRackClasses(DirectoryInfo folderInfo)
		{
			bool wasUpdated = true;

			bool updateExists = false;
			try
			{
				updateExists = File.Exists(Path.Combine(daltaRaSpecialFolders.DataFolder, "udtRC.txt"));

				FileInfo[] fileList = folderInfo.GetFiles("*.rcls");

				for (int fileIndex = 0; fileIndex < fileList.Length; fileIndex++)
				{
					try
					{
						this.ImportRackClass(fileList[fileIndex], updateExists);

						if (this._unitOfWork.RackClasses.Count() <= 1)
							wasUpdated = false;
					}
					catch (Exception ex)
					{
						DebugService debugService = new DebugService();
						debugService.WriteDebugError(string.Format("Error importing file: {0}", fileList[fileIndex]));
						debugService.WriteDebugError(ex);
					}
				}
			}
			finally
			{
				if (updateExists)
					File.Delete(Path.Combine(daltaRaSpecialFolders.DataFolder, "udtRC.txt"));
			}
			return wasUpdated;
		}

		/// <summary>
		///     Imports a <see cref="DbToolClass" /> from the DataReader.
		/// </summary>
		/// 
		private void ImportToolClass(FileInfo fileInfo, bool wasUpdated = false)
		{
			StreamReader sr = new StreamReader(fileInfo.FullName);

			DbToolClass entity = DbToolClass.Create();
			DbToolParameter parameter = null;
			bool foundEndLine = false;
			int pmIndex = 0;
			bool foundToolClass = false;
			bool foundToolParameter = false;
			bool hasEncryption = false;
			bool isFirstLine = true;
			try
			{
				while (true)
				{
					string line = this.NextLine(sr);
					if (hasEncryption) line = Crypto.Decrypt(line, true);

					if (isFirstLine)
					{
						if (line.ToUpper().StartsWith("[TOOLCLASS]"))
							hasEncryption = false;
						else
						{
							line = Crypto.Decrypt(line, true);
							if (line.ToUpper().StartsWith("[TOOLCLASS]"))
								hasEncryption = true;
							else
								return; //Not encrypted and not ini... something wrong
						}
						isFirstLine = false;
					}


					if (line == null) break;
					if (line.Length == 0) continue;
					if (line.StartsWith(";")) continue;

					string section = string.Empty;

					if (line.StartsWith("["))
					{
						section = this.GetSectionName(line).ToUpper();

						if (section == "TOOLCLASS")
						{
							foundToolClass = true;
							continue;
						}

						if (section == "TOOLPARAMETER")
						{
							foundToolParameter = true;
							foundToolClass = false;
							parameter = DbToolParameter.Create();
							parameter.ToolClassID = entity.ToolClassID;
							parameter.ToolParameterID = DbToolParameterRepository.GetKey(entity.ToolClassID, pmIndex);
							entity.Parameters.Add(parameter);
							pmIndex++;
							continue;
						}
					}


					string keyword = this.GetKeyword(line);
					string value = this.GetValue(line).Trim();

					if (keyword.ToUpper() == KW_END) break;

					if (foundToolParameter)
					{
						switch (keyword.ToUpper())
						{
							case "VALUE":
								parameter.Value = value;
								break;

							case KW_DESCRIPTION:
								parameter.Description = value;
								break;

							case KW_NAME:
								parameter.Name = value;
								break;

							case "DISPLAYNAME":
								parameter.DisplayName = value;
								break;

							case "UNITS":
								parameter.Units = value;
								break;

							case "HIGH":
								parameter.High = value;
								break;

							case "LOW":
								parameter.Low = value;
								break;

							case "DATATYPE":
								parameter.DataType = value;
								break;

							case "PRIORITY":
								parameter.Priority = this.ParseInteger(value);
								break;

							case "HIDDEN":
								parameter.IsHidden = this.ParseBoolean(value);
								break;
						}
					}
					if (foundToolClass)
					{
						switch (keyword.ToUpper())
						{
							case KW_START:
								break;

							case KW_END:
								foundEndLine = true;
								break;

							case KW_SIGNATURE:
								entity.Signature = value;
								break;

							case KW_CLASS:
								entity.ToolClassID = value;
								if (!(wasUpdated || UpdateRequired_ToolClass(entity, CheckUpdate.New_Or_LatestRev)))
									return; // Already up to date, save clockcycles
								break;

							case KW_VERSION:
								entity.Version = value;
								if (!(wasUpdated || UpdateRequired_ToolClass(entity, CheckUpdate.New_Or_LatestRev)))
									return; // Already up to date, save clockcycles
								break;

							case KW_ID:
								entity.Description = value;
								break;

							case KW_TYPE:
								if (value.Contains(","))
								{
									string[] types;
									types = value.Split(',');

									if (types.Length > 1)
									{
										entity.ToolType = (EnumToolType)Enum.Parse(typeof(EnumToolType), types[0].Replace('-', '_'));
										entity.CustomToolType = (EnumToolCustomType)Enum.Parse(typeof(EnumToolCustomType), types[1].ToUpper());
										break;
									}
									else
										entity.ToolType = (EnumToolType)Enum.Parse(typeof(EnumToolType), value.Replace('-', '_'));
									break;
								}
								else
									entity.ToolType = (EnumToolType)Enum.Parse(typeof(EnumToolType), value.Replace('-', '_'));
								break;

							case KW_RTYPE:
								entity.WashType = (EnumWashType)Enum.Parse(typeof(EnumWashType), value);
								break;

							case KW_COLOR:
								entity.Color = value;
								break;

							case KW_PICKUP_Z:
								entity.PickupZ = ParseInteger(value);
								break;

							case KW_TOOL_LENGTH:
								entity.ToolLength = ParseSingle(value);
								break;

							case KW_PLUNGER_LENGTH:
								entity.PlungerLength = ParseSingle(value);
								break;

							case KW_CALIBRATION_ACCURACY:
								entity.CalibrationAccuracy = ParseSingle(value);
								break;

							case KW_MAX_CAD_PLUNGER_LENGTH:
								entity.MaxCADPlungerLength = ParseSingle(value);
								break;

							case KW_ALLOWABLE_PLUNGER_LENGTH_TOLERANCE:
								entity.AllowablePlungerLengthTolerance = ParseSingle(value);
								break;

							case KW_NEEDLE_LENGTH:
								entity.NeedleLength = ParseSingle(value);
								break;

							case KW_NEEDLE_ID:
								entity.NeedleID = ParseSingle(value);
								break;

							case KW_ICON:
								entity.Icon = value;
								break;

							case KW_MAX_VOLUME:
								entity.MaxVolume = ParseInteger(value);
								break;

							case KW_REORDER:
								entity.ReOrder = value;
								break;

							case "ISGENERIC":
								entity.IsGeneric = this.ParseBoolean(value);
								break;

							case KW_SUBTOOL_ENGAGEMENT_LENGTH_DEVIATION:
								entity.SubToolEngagementLengthDeviation = this.ParseSingle(value);
								break;

							case KW_TOOL_END_TO_CONNECTION_POINT_LENGTH:
								entity.ToolEndToConnectionPointLength = this.ParseSingle(value);
								break;

						}
					}

					if (foundEndLine) break;
				}
			}
			finally
			{
				if (sr != null)
				{
					sr.Close();
					sr = null;
				}
			}

			_auditTrailsService.ReportAction("Import Record", "Tool Classes", EnumAuditEventLabel.IMPORT_TOOL.ToString(), entity.Description);
			this.AddToolClass(entity);
		}

		/// <summary>
		///     Imports <see cref="ToolClass" />s for the datasource.
		/// </summary>
		/// <remarks>
		///     Creates a new <see cref="ToolClass" /> from the DataReader.
		/// </remarks>
		public void ImportToolClasses()
		{
			string path = daltaRaSpecialFolders.ToolClassesFolder;
			this.ImportToolClasses(new DirectoryInfo(path));
		}

		/// <summary>
		///     Imports <see cref="ToolClass" />s for the specified directory.
		/// </summary>
		/// <param name="folderInfo"><see cref="DirectoryInfo" /> of the subject directory.</param>
		public bool ImportToolClasses(DirectoryInfo folderInfo)
		{
			bool wasUpdated = true;
			bool updateExists = false;
			try
			{
				updateExists = File.Exists(Path.Combine(daltaRaSpecialFolders.DataFolder, "udtTC.txt"));
				FileInfo[] fileList = folderInfo.GetFiles("*.tcls");

				for (int fileIndex = 0; fileIndex < fileList.Length; fileIndex++)
				{
					try
					{
						this.ImportToolClass(fileList[fileIndex], updateExists);
						if (this._unitOfWork.ToolClasses.Count() <= 1)
							wasUpdated = false;
					}
					catch (Exception ex)
					{
						DebugService debugService = new DebugService();
						debugService.WriteDebugError(string.Format("Error importing file: {0}", fileList[fileIndex]));
						debugService.WriteDebugError(ex);
					}
				}
			}
			finally
			{
				if (updateExists)
					File.Delete(Path.Combine(daltaRaSpecialFolders.DataFolder, "udtTC.txt"));
			}
			return wasUpdated;
		}

		/// <summary>
		///     Imports <see cref="SubToolClass" />s for the datasource.
		/// </summary>
		/// <remarks>
		///     Creates a new <see cref="SubToolClass" /> from the DataReader.
		/// </remarks>
		private void ImportSubToolClasses()
		{
			string path = daltaRaSpecialFolders.SubToolClassesFolder;

			bool updateExists = false;
			try
			{
				updateExists = File.Exists(Path.Combine(daltaRaSpecialFolders.DataFolder, "udtSTC.txt"));

				ImportSubToolClassesFromCSV(Path.Combine(path, "SubToolClasses.csv"));
			}
			finally
			{
				if (updateExists)
					File.Delete(Path.Combine(daltaRaSpecialFolders.DataFolder, "udtSTC.txt"));
			}
		}

		/// <summary>
		///     Imports <see cref="DbWorkflow" />s for the datasource.
		/// </summary>
		/// 
		private void ImportDefaultWorkflows()
		{
			string path = daltaRaSpecialFolders.WorkflowsFolder;

			this.ImportDefaultWorkflows(new DirectoryInfo(path));
		}

		/// <summary>
		///     Imports <see cref="DbWorkflow" />s for the specified directory.
		/// </summary>
		/// <param name="folderInfo"><see cref="DirectoryInfo" /> of the subject directory.</param>
		public void ImportDefaultWorkflows(DirectoryInfo folderInfo)
		{
			FileInfo[] fileList = folderInfo.GetFiles().Where(f => f.Extension.Equals(".xml", StringComparison.OrdinalIgnoreCase)).ToArray();

			for (int fileIndex = 0; fileIndex < fileList.Length; fileIndex++)
			{
				try
				{
					this.ImportWorkflowXML(fileList[fileIndex]);
				}
				catch (Exception ex)
				{
					DebugService debugService = new DebugService();
					debugService.WriteDebugError(string.Format("Error importing file: {0}", fileList[fileIndex]));
					debugService.WriteDebugError(ex);
				}
			}
		}

		/// <summary>
		///     Imports single <see cref="DbWorkflow" />s from file.
		/// </summary>
		public void ImportWorkflows()
		{
			OpenFileDialog openFileDialog;

			openFileDialog = new OpenFileDialog();
			openFileDialog.Multiselect = true;
			openFileDialog.Filter = "XML Files (*.xml)|*.xml";

			if (openFileDialog.ShowDialog() == DialogResult.OK)
			{
				foreach (string fileName in openFileDialog.FileNames)
					this.ImportWorkflowXML(new FileInfo(fileName), true);
			}
		}

		/// <summary>
		///     Imports a single <see cref="DbWorkflow" />s from file.
		/// </summary>
		internal void ImportWorkflowXML(FileInfo fileInfo, bool fromImportButton = false, DbUnitOfWork uofw = null)
		{
			string workflowName = string.Empty;
			string completionStatus = "Unsuccessful Import";
			string auditMessage = string.Empty;
			const char KW_SEPARATION_CHARACTER = '~';

			if (uofw != null) _unitOfWork = uofw;

			try
			{
				if (_unitOfWork == null || _unitOfWork.Workflows == null)
					throw new Exception("Unsuccessful connection to the Database.");

				if (!fileInfo.Exists)
					throw new FileNotFoundException("File Not Found: " + fileInfo.FullName);

				//Check for workflow name to import the file
				workflowName = Path.GetFileNameWithoutExtension(fileInfo.Name);

				if (workflowName == string.Empty)
					throw new Exception("Workflow name cannot be empty. Workflow filename: '" + fileInfo.Name + "'.");


				if (fileInfo.Name.Contains("RUN-80164A98788C") || fileInfo.Name.Contains("RECOVERY-80164A98788C"))
				{
					throw new Exception("Files with names: RUN-80164A98788C and RECOVERY-80164A98788C are not compatible for import.");
				}

				if (fileInfo.Name.Contains("RWF-80164A98788C") || fileInfo.Name.Contains("RESTWF-80164A98788C"))
				{
					throw new Exception("Files with names: RWF-80164A98788C and RESTWF-80164A98788C are not compatible for import.");
				}

				//Check for workflow not already in use
				string createdDate = string.Empty;
				string createdDateTimeZone = string.Empty;
				string createdBy = string.Empty;
				string modifiedDate = string.Empty;
				string modifiedBy = string.Empty;
				daltaRaDateTime daltaraDateTime = new daltaRaDateTime(string.Empty);

				if (_unitOfWork.Workflows.ContainsByName(workflowName))
					throw new Exception("Workflow already exists.");

				if (workflowName.Length > DbWorkflow.NameMaxLength)
					throw new Exception(
						"Workflow name cannot be longer than " + DbWorkflow.NameMaxLength + " characters.");

				List<string> rackClassesCompList = _unitOfWork.RackClasses.Table
																		  .Select(x => String.Format("{0}" + KW_SEPARATION_CHARACTER + "{1}" + KW_SEPARATION_CHARACTER + "{2}" + KW_SEPARATION_CHARACTER + "{3}" + KW_SEPARATION_CHARACTER, 
																			  x.ClassID,
																			  x.DefaultObjectHeight.ToString(),
																			  x.DefaultObjVolumeRange, 
																			  "")).ToList(); // Format workflow string
				WorkflowUpdates.UpdateWorkflow(fileInfo.FullName, rackClassesCompList);

				byte[] data = null;
				using (FileStream fs = new FileStream(fileInfo.FullName, FileMode.Open))
				{
					data = new byte[fs.Length];
					fs.Read(data, 0, data.Length);
				}

				using (FileStream fs = new FileStream(fileInfo.FullName, FileMode.Open))
				{
					XmlDocument workflowNodes = new XmlDocument();
					workflowNodes.XmlResolver = null;
					workflowNodes.Load(fs);
					//Create new record with the file information

					if (workflowNodes.DocumentElement == null)
						throw new Exception("The workflow XML file is not compatible with for import.");

					XmlNode rootNode = workflowNodes.DocumentElement;

					XmlElement headerNode = (XmlElement)rootNode.SelectSingleNode("Header");

					if (headerNode != null)
					{
						createdDate = daltaraDateTime.MakeDateStringFromStringDate(headerNode.GetString("CreatedDate", string.Empty));
						daltaraDateTime.Clear(); //reset date object for workflows with many dates
						createdDateTimeZone = headerNode.GetString("Timezone", TimeZoneInfo.Local.Id);
						modifiedDate = daltaraDateTime.MakeDateStringFromStringDate(headerNode.GetString("ModifiedDate", string.Empty));
						daltaraDateTime.Clear(); //reset date object for workflows with many dates
						createdBy = headerNode.GetString("CreatedBy", string.Empty);
						modifiedBy = headerNode.GetString("ModifiedBy", string.Empty);
					}

					auditMessage += ImportWorkflowESignaturesFromXML(ref rootNode);

					DbWorkflow workflow = new DbWorkflow();
					workflow.Name = workflowName;
					workflow.FileName = fileInfo.Name;
					workflow.CreatedDate = createdDate != "" ? ConvertToTimeZoneTicks(DateTime.Parse(createdDate), createdDateTimeZone) : -1;
					workflow.CreatedBy = createdBy;
					workflow.ModifiedBy = modifiedBy;
					workflow.ModifiedDate = modifiedDate != "" ? DateTime.Parse(modifiedDate).ToUniversalTime().Ticks : -1;
					daltaraDateTime.Clear(); //reset date object for workflows with many dates
					workflow.LastUsedDate = DateTime.Parse(daltaraDateTime.MakeDateStringFromStringDate(fileInfo.LastAccessTime.ToString())).ToUniversalTime().Ticks;
					workflow.Data = data;
					workflow.Status = "Draft";
					workflow.WorkflowID = _unitOfWork.Workflows.CreateUniqueKey();


					_unitOfWork.Workflows.Add(workflow);
					_unitOfWork.Workflows.SaveChanges();

					completionStatus = "Successful Import";
				}
			}
			catch (Exception exception)
			{
				auditMessage += exception.Message;
			}
			finally
			{
				_auditTrailsService.ReportAction("Import Record", workflowName, EnumAuditEventLabel.IMPORT_WF.ToString(), workflowName, completionStatus, auditMessage);

				ImportServiceLogEvent logEvent = new ImportServiceLogEvent
				{
					RecordType = "Workflow",
					RecordName = workflowName,
					CompletionStatus = completionStatus,
					Message = auditMessage
				};
				_importServiceLogEvents.Add(logEvent);
			}
		}

		private static long ConvertToTimeZoneTicks(DateTime dateTime, string targetTimeZoneId)
		{
			TimeZoneInfo sourceTimeZone = TimeZoneInfo.Utc;
			TimeZoneInfo targetTimeZone = TimeZoneInfo.FindSystemTimeZoneById(targetTimeZoneId);

			var converted = TimeZoneInfo.ConvertTime(dateTime, sourceTimeZone, targetTimeZone);
			return converted.ToUniversalTime().Ticks;
		}

		public IEnumerable<ImportServiceLogEvent> GetImportServiceLogEvents()
		{
			return this._importServiceLogEvents;
		}

		private string ImportWorkflowESignaturesFromXML(ref XmlNode rootNode)
		{
			XmlElement signaturesNode = (XmlElement) rootNode.SelectSingleNode("Signatures");
			XmlNodeList signatureNodeList = signaturesNode != null ? signaturesNode.ChildNodes : null;

			int signatureCount = signatureNodeList != null ? signatureNodeList.Count : 0;

			if (signaturesNode != null)
			{
				for (int n = 0; n < signatureCount; n++)
				{
					DbElectronicSignatures newSignature = DbElectronicSignatures.Create();
					int id = (int) DirectAccess.GetTableCount("ElectronicSignatures", false) + 1 + n;
					string uniqueKey = _unitOfWork.Workflows.CreateUniqueKey();
					newSignature.ID = id.ToString();
					newSignature.TimeStamp = DateTime.Parse(signatureNodeList[n].SelectSingleNode("TimeStamp").InnerText).ToUniversalTime().Ticks;
					newSignature.ElectronicRecordType = signatureNodeList[n].SelectSingleNode("ElectronicRecordType").InnerText;
					newSignature.ElectronicRecordID = uniqueKey;
					newSignature.UserName = signatureNodeList[n].SelectSingleNode("UserName").InnerText;
					newSignature.SignatureComment = signatureNodeList[n].SelectSingleNode("SignatureComment").InnerText;
					newSignature.PcUser = signatureNodeList[n].SelectSingleNode("PcUser").InnerText;
					newSignature.PcDeviceID = signatureNodeList[n].SelectSingleNode("PcDeviceID").InnerText;
					newSignature.PcDeviceName = signatureNodeList[n].SelectSingleNode("PcDeviceName").InnerText;
					newSignature.DaltaRaSN = signatureNodeList[n].SelectSingleNode("DaltaRaSN").InnerText;

					_unitOfWork.ElectronicSignatures.Add(newSignature);
				}

				if (signatureCount > 0)
				{
					_unitOfWork.ElectronicSignatures.SaveChanges();
					return signatureCount.ToString() + " signature(s) imported. Workflow requires re-approval.";
				}
			}

			return "No signatures imported.";
		}
		/// <summary>
		///     Imports a <see cref="DbUserAccessLevel" /> from the DataReader.
		/// </summary>
		private void AddUserAccessLevel(DbUserAccessLevel entity)
		{
			if (this._unitOfWork.UserAccessLevels.Contains(entity.AccessLevelID.ToString())) return;

			_auditTrailsService.ReportAction("Import Record", "User Access Levels and Permissions", EnumAuditEventLabel.NEW_USER_ACCESS.ToString(), entity.AccessLevelTitle);

			this._unitOfWork.UserAccessLevels.Add(entity);
			this._unitOfWork.UserAccessLevels.SaveChanges();
		}

		/// <summary>
		///     Imports a <see cref="DbUserAccessLevelPermission" /> from the DataReader.
		/// </summary>
		private void AddUserAccessLevelPermission(DbUserAccessLevelPermission entity)
		{
			if (this._unitOfWork.UserAccessLevelPermissions.Contains(entity)) return;
			this._unitOfWork.UserAccessLevelPermissions.Add(entity);
			this._unitOfWork.UserAccessLevelPermissions.SaveChanges();
		}

		/// <summary>
		///     Registers the specified <see cref="DbRackClass" />.
		/// </summary>
		/// <param name="entity">The specified <see cref="DbRackClass" /></param>
		/// 
		private void AddRackClass(DbRackClass entity)
		{
			if (this.UpdateRequired_RackClass(entity, CheckUpdate.New))
			{
				// Add the rack to the DB
				this._unitOfWork.RackClasses.Add(entity);
				this._unitOfWork.RackClasses.SaveChanges();
			}
			else if (this.UpdateRequired_RackClass(entity, CheckUpdate.LatestRev))
			{
				DbRackClass rackClass = this._unitOfWork.RackClasses.GetSingle(entity.ClassID);
				DbAccessoryClass accessoryClass = this._unitOfWork.AccessoryClass.GetSingle(entity.ClassID);

				IEnumerable<DbAccessory> accessories = this._unitOfWork.Accessories.GetAllByClassID(entity.ClassID);

				// First delete the objects before deleting the rack class
				this._unitOfWork.Tubes.DeleteByRackClass(rackClass.ClassID);
				this._unitOfWork.Tubes.SaveChanges();

				if (accessories != null)
				{
					foreach (DbAccessory accessory in accessories)
					{
						// Have to delete each accessory individually
						this._unitOfWork.Accessories.Delete(accessory);
						this._unitOfWork.Accessories.SaveChanges();

						AppGlobals.UPDATED_ACCESSORIES.Add(string.Format("{0} at Position {1}", rackClass.Name, accessory.Position + 1));
					}
				}
				
				if(accessoryClass != null)
				{
					this._unitOfWork.AccessoryClass.Delete(accessoryClass);
					this._unitOfWork.AccessoryClass.SaveChanges();
				}

				this._unitOfWork.RackClasses.Delete(rackClass);
				this._unitOfWork.RackClasses.SaveChanges();

				this._unitOfWork.RackClasses.Add(entity);
				this._unitOfWork.RackClasses.SaveChanges();
			}
		}

		/// <summary>
		///     Registers the specified <see cref="DbAccessoryClass" />.
		/// </summary>
		/// <param name="entity">The specified <see cref="DbAccessoryClass" /></param>
		/// 
		private void AddAccessoryClass(DbAccessoryClass entity)
		{
			if (UpdateRequired_AccessoriesClass(entity, CheckUpdate.New))
			{
				// Add the accessory class to the DB
				this._unitOfWork.AccessoryClass.Add(entity);
				this._unitOfWork.AccessoryClass.SaveChanges();
			}
		}

		/// <summary>
		///     Registers the specified <see cref="DbToolClass" />.
		/// </summary>
		/// <param name="entity">The specified <see cref="DbToolClass" /></param>
		/// 
		private void AddToolClass(DbToolClass entity)
		{
			// check if parameters typed correctly.
			foreach (DbToolParameter param in entity.Parameters)
			{
				if (param.Units.Length == 0)
				{
					if (param.Name.ToLower().Contains("volume"))
						param.Units = "µL";
					else if (param.Name.ToLower().Contains("pause"))
						param.Units = "Sec";
					else if (param.Name.ToLower().Contains("time"))
						param.Units = "Sec";
				}
			}

			if (this.UpdateRequired_ToolClass(entity, CheckUpdate.New))
			{
				// Add the tool class to the DB
				this._unitOfWork.ToolClasses.Add(entity);
				this._unitOfWork.ToolClasses.SaveChanges();
			}
			else
			{
				DbToolClass toolClass = this._unitOfWork.ToolClasses.GetSingle(entity.ToolClassID);
				if (this.UpdateRequired_ToolClass(entity, CheckUpdate.LatestRev))
				{
					toolClass.NeedleID = entity.NeedleID;
					toolClass.ToolClassID = entity.ToolClassID;
					toolClass.Color = entity.Color;
					toolClass.Icon = entity.Icon;
					toolClass.WashType = entity.WashType;
					toolClass.PickupZ = entity.PickupZ;
					toolClass.ToolLength = entity.ToolLength;
					toolClass.PlungerLength = entity.PlungerLength;
					toolClass.NeedleLength = entity.NeedleLength;
					toolClass.MaxVolume = entity.MaxVolume;
					toolClass.ReOrder = entity.ReOrder;
					toolClass.Version = entity.Version;
					toolClass.Description = entity.Description;
					toolClass.SubToolEngagementLengthDeviation = entity.SubToolEngagementLengthDeviation;
					toolClass.ToolEndToConnectionPointLength = entity.ToolEndToConnectionPointLength;
                    
					toolClass.CustomToolType = entity.CustomToolType;
					toolClass.ToolType = entity.ToolType;
					toolClass.IsGeneric = entity.IsGeneric;

					toolClass.CustomToolType = entity.CustomToolType;

					_unitOfWork.ToolParameters.DeleteByToolClass(toolClass.ToolClassID);
					this._unitOfWork.ToolParameters.SaveChanges();

					foreach (DbToolParameter param in entity.Parameters)
						toolClass.Parameters.Add(param);
					this._unitOfWork.ToolClasses.SaveChanges();
				}
			}
		}

		/// <summary>
		///     Returns the name of the section passed into the function
		/// </summary>
		/// <param name="line">The line to be parsed</param>
		/// <returns>name of the section that has been parsed</returns>
		/// 
		private string GetSectionName(string line)
		{
			if (!line.StartsWith("[")) return string.Empty;
			return line.Trim('[').Trim(']').Trim();
		}

		/// <summary>
		///     Parses the keyword from the passed line
		/// </summary>
		/// <remarks>
		///     Splits the passed line with the default delimiter of '=' and returns the first value in the split array as the
		///     keyword
		/// </remarks>
		/// <param name="line">line passed to the function to be parsed for a valid key</param>
		/// <returns>The valid key in the line which was passed</returns>
		/// 
		private string GetKeyword(string line)
		{
			return this.GetKeyword(line, '=');
		}

		/// <summary>
		///     Parses the keyword from the passed line
		/// </summary>
		/// <remarks>
		///     Splits the passed line with the passed delimiter and then returns the first value in the split array as the keyword
		/// </remarks>
		/// <param name="line">line passed to the function to be parsed for a valid key</param>
		/// <param name="delimiter">The delimiter based to which to split the line</param>
		/// <returns>The valid key in the line which was passed</returns>
		/// 
		private string GetKeyword(string line, char delimiter)
		{
			string[] splits = line.Split(delimiter);

			return splits[0].Trim();
		}

		/// <summary>
		///     Parses the value from an ini file using '=' as the keyvalue delimiters.
		/// </summary>
		/// <remarks>
		///     <para>The format of an .ini files is "keyword = value".</para>
		///     <list type="bullet">
		///         <item>
		///             <description>Everything before '=' is a keyword and is ignored by this parser.</description>
		///         </item>
		///         <item>
		///             <description>Everything after the '=' is the value and needs to be parsed</description>
		///         </item>
		///     </list>
		/// </remarks>
		/// <param name="line">is the a line of data read from the reader object</param>
		/// <returns>Value from the KeyValue pair as an String</returns>
		/// 
		private string GetValue(string line)
		{
			return this.GetValue(line, '=');
		}

		/// <summary>
		///     Parses the value from an ini file
		/// </summary>
		/// <remarks>
		///     <para>The format of an .ini files is "keyword = value".</para>
		///     <list type="bullet">
		///         <item>
		///             <description>Everything before passed delimiter is ignored by this parser.</description>
		///         </item>
		///         <item>
		///             <description>Everything after the delimiter is the value and needs to be parsed</description>
		///         </item>
		///     </list>
		/// </remarks>
		/// <param name="line">is the a line of data read from the reader object</param>
		/// <param name="delimiter">the delimiter character</param>
		/// <returns>Value from the KeyValue pair as an String</returns>
		/// 		
		private string GetValue(string line, char delimiter)
		{
			string[] splits = line.Split(delimiter);
			if (splits.Length < 2) return string.Empty;
			if (splits.Length == 2) return splits[1].TrimStart();
			string returnData = string.Empty;
			for (int i = 1; i < splits.Length; i++)
			{
				returnData += (returnData.Length == 0) ? "" : ":";
				returnData += splits[i];
			}
			return returnData.TrimStart();
		}

		/// <summary>
		///     Removes whitespace from read lines
		/// </summary>
		/// <remarks>
		///     This function uses the RemoveWhiteSpace from the StringExtensions to remove the whitespaces from within the StreamReader
		/// </remarks>
		/// <param name="sr">the StreamReader object that will be parsed for whitespace</param>
		/// <returns>A string without whitespace</returns>
		/// 		
		private string NextLine(StreamReader sr)
		{
			return sr.ReadLine().RemoveWhiteSpace(true);
		}

		/// <summary>
		///     Parses the specified string to a bool value.
		/// </summary>
		/// <param name="value">value the specified string.</param>
		/// <returns>Parsed result</returns>
		private bool ParseBoolean(string value)
		{
			return value.Trim().ToBoolean();
		}

		/// <summary>
		///     Parses the first values from the specified csv string.
		/// </summary>
		/// <param name="values">The specified csv string.</param>
		/// <returns>Parsed result</returns>
		private int ParseInteger(string values)
		{
			return this.ParseInteger(values, 0);
		}

		/// <summary>
		///     Parses the value at the specified index from the specified csv string.
		/// </summary>
		/// <param name="values">The specified csv string.</param>
		/// <param name="index">The specified index.</param>
		/// <returns>Parsed result</returns>
		private int ParseInteger(string values, int index)
		{
			if (string.IsNullOrEmpty(values)) return 0;

			int returnValue = 0;
			string[] split = values.Split(',');
			if (index < split.Length)
				returnValue = Convert.ToInt32(split[index]);
			return returnValue;
		}

		/// <summary>
		///     Parses the value at the specified index from the specified csv string.
		/// </summary>
		/// <remarks>
		///     If the value doesn't exist at the specified index, it is parsed from the default index.
		/// </remarks>
		/// <param name="values">The specified csv string.</param>
		/// <param name="index">The specified index.</param>
		/// <param name="defaultIndex">The default index.</param>
		/// <returns>Parsed result</returns>
		private string ParseValue(string values, int index, int defaultIndex)
		{
			if (string.IsNullOrEmpty(values)) return string.Empty;

			string returnValue = string.Empty;
			string[] split = values.Split(',');
			if (index < split.Length) returnValue = split[index];
			else if (defaultIndex < split.Length) returnValue = split[defaultIndex];
			return returnValue;
		}

		/// <summary>
		///     Parses the value from the specified string as single.
		/// </summary>
		/// <param name="value">The specified string.</param>
		/// <returns>Parsed result</returns>
		private float ParseSingle(string value)
		{
			string v = value.Trim();
			if (string.IsNullOrEmpty(v)) return 0.0F;
			if(v == "#") return 0.0F;
			return Convert.ToSingle(v);
		}

		/// <summary>
		///     Parses the value at the specified index from the values array converted to a single.
		/// </summary>
		/// <param name="values">The specified string array of values.</param>
		/// <param name="index">The specified index.</param>
		/// <returns></returns>
		private float ParseSingle(string values, int index)
		{
			if (string.IsNullOrEmpty(values)) return 0;

			float returnValue = 0;
			string[] split = values.Split(',');
			if (index < split.Length)
				returnValue = Convert.ToSingle(split[index]);
			return returnValue;
		}

		#endregion


		/// <summary>
		///     Imports <see cref="DbSetting" />s from CSV.
		/// </summary>
		/// <remarks>
		///     This function calls the ImportSettingsFromCSV(string filepath) to perform all the importing operation:
		///     This function calculates the csv filepath based on the value stored in daltaRaSpecialFolders.SettingsFolder variables
		///     This function combines the settings folder inside the special folders variable to concatenate it with the correct
		///     slash delimiter
		/// </remarks>
		public void ImportSettings(bool cutoffEnabled)
		{
			string filePath = Path.Combine(daltaRaSpecialFolders.SettingsFolder, "Settings.csv");
			this.ImportSettingsFromCSV(filePath, cutoffEnabled);
		}

		/// <summary>
		///     This function Saves the settings in <see cref="ValueUpdatedSetting" />
		///     to CSV file with header that are namely Settingid,OldValue,NewValue,OldVersion,NewVersion,Reason .
		/// </summary>
		/// <remarks>
		///     This function calclates the path in which settingChanges.csv is to be saved.
		///     The fields in the csv are namely Settingid,OldValue,NewValue,OldVersion,NewVersion,Reason
		/// </remarks>
		public void SaveSettingChangesInCsv(List<ValueUpdatedSetting> setting_updates)
        {
			if (File.Exists(SETTING_UPDATES_FILE_PATH)) 
			{ 
				File.Delete(SETTING_UPDATES_FILE_PATH); // Delete old file to create new file with new entries
			}
	  		using (StreamWriter myStreamWriter = new StreamWriter(SETTING_UPDATES_FILE_PATH))
			{
				myStreamWriter.WriteLine("Settingid,OldValue,NewValue,OldVersion,NewVersion,Reason");
				foreach (ValueUpdatedSetting setting in setting_updates)
				{
					myStreamWriter.WriteLine(string.Format("{0},{1},{2},{3},{4},{5}", setting.SettingName, setting.OldValue, setting.NewValue, setting.OldVersion, setting.NewVersion, setting.Reason));
				}
			}
		}


		/// <summary>
		///     This function shows the final dialog in which the user sees the changes that were
		///     made to the software and the setting name and the value that was changed
		/// </summary>
		/// <param name="updateType">The update type is whether the settings updated or forced update</param>
		/// <param name="changeSet">This is the list of changed setting in <see cref="ValueUpdatedSetting"/> </param>
		private void ShowUpdatePopup(string updateType, List<ValueUpdatedSetting> changeSet)
        {  
			String message = "Updated Values";
			if (changeSet.Count() > 0)
			{
				String updateMessage = "The following " + updateType + " have been updated:\n";
				foreach (ValueUpdatedSetting setting in changeSet)
				{
					updateMessage += $"\n - {setting}";
				}
				MessageBox.Show(updateMessage, message, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk);

				if (Msg.dialogReply == System.Windows.Forms.DialogResult.Cancel) Application.Exit();
			}
		}

		/// <summary>
		///     This function validates whether the database tables are contain all the data after import operation
		/// </summary>
		public void DBDataValidation()
		{  
				String tableEmpty = "";
			try
			{ 
				if (this._unitOfWork.ToolClasses.Count() <= 1) tableEmpty = "ToolClasses";
				if (this._unitOfWork.RackClasses.Count() <= 1) tableEmpty = "RackClasses";
				if (this._unitOfWork.SubToolClasses.Count() <= 1) tableEmpty = "SubToolClasses";
				if (this._unitOfWork.AccessoryClass.Count() <= 1) tableEmpty = "AccessoryClass";
				
				if (this._unitOfWork.Settings.Count() <= 1) tableEmpty = "Settings";
				if (this._unitOfWork.Workflows.Count() <= 1) tableEmpty = "Workflows";

				if (this._unitOfWork.Permissions.Count() <= 1) tableEmpty = "Permissions";
				if (this._unitOfWork.UserRepository.Count() <= 1) tableEmpty = "User";
				if (this._unitOfWork.UserAccessLevels.Count() <= 1) tableEmpty = "UserAccessLevels";
				if (this._unitOfWork.UserAccessLevelPermissions.Count() <= 1) tableEmpty = "UserAccessLevelPermissions";
				else
				{
					int permissionCount = this._unitOfWork.Permissions.Count();
					foreach (DbUserAccessLevel userAccessLevel in this._unitOfWork.UserAccessLevels.GetAll())
					{
						if (this._unitOfWork.UserAccessLevelPermissions.Count(x => x.AccessLevelID == userAccessLevel.AccessLevelID) != permissionCount)
						{
							tableEmpty = "UserAccessLevelPermissions";
							break;
						}
					}
				}


				if (!String.IsNullOrEmpty(tableEmpty))
				{
					tableEmpty = "The " + tableEmpty + " table is empty or does not contain the expected data.";
					throw new Exception(tableEmpty);
				}
			}
			catch(Exception ex)
            {
				throw new Exception("Error while validating data stored in the database.", ex);
            }
		}

		/// <summary>
		///     Populates the <see cref="ValueUpdatedSetting" /> of the function <see cref="ShowUpdatePopup" />
		///     with the changes from database and the CSV contents based on the <see cref="EnumSettingValueChangeReason" />
		///     and list of changes in the settings, update them in the database.
		/// </summary>
		/// <remarks>
		///     This function imports the settings from CSV file into the database. It updates the settings if the name, valu, decrion from CSV
		///     file differs in that of database values
		///     This function converts the DbSettings to List to enable speedier operations on the list.
		///     This function Checks if the setting is found in the database, and if the version number is greater if it is found
		///     pass the parameters to the <see cref="UpdateSetting" /> function for updation and update the show popup
		///     class with the changes and store the changes in settingChanges.csv
		/// </remarks>
		/// <param name="pathAndFilename">It has the path to the setting CSV</param>
		public void ImportSettingsFromCSV(string pathAndFilename, bool cutoffEnabled = false)
		{
            List<ValueUpdatedSetting> settingsChanges = new List<ValueUpdatedSetting>();
			List<DbSetting> existingSettings = new List<DbSetting>();

			using (StreamReader sr = new StreamReader(pathAndFilename))
			{
                using (CsvReader csvReader = new CsvReader(sr, new CsvConfiguration()))
                {
					csvReader.Configuration.RegisterClassMap<DbSettingsMap>();

                    List<DbSetting> settingsFromCsv = csvReader.GetRecords<DbSetting>().ToList();

                    existingSettings = _unitOfWork.Settings.GetAll().ToList();

					if (settingsFromCsv != null)
                    {
						foreach (DbSetting settingFromCsv in settingsFromCsv)
                        {
							if (_unitOfWork.Settings.Contains(settingFromCsv.SettingID))
							{
								DbSetting currentSetting = _unitOfWork.Settings.GetSingle(settingFromCsv.SettingID);
								if (settingFromCsv.VersionNo > currentSetting.VersionNo)
                                {
                                    List<ValueUpdatedSetting> updatedSettings = UpdateSetting(currentSetting.SettingID, settingFromCsv, cutoffEnabled);
									if (updatedSettings != null)
                                    {
										settingsChanges.AddRange(updatedSettings);
                                    }
								}
							}
							else
							{
								InsertRecord(settingFromCsv);
							}

							DbSetting settingToDelete = existingSettings.Find(obj => obj.SettingID == settingFromCsv.SettingID);
							existingSettings.Remove(settingToDelete);

						}

						foreach (DbSetting setting in existingSettings)
						{
							DeleteRecord(setting);
						}
					}
                }
			}

			// To solve the TTP bug, I explicitly check to see if this is an update, then I change the SafePiercerRecess setting
			// which forcises the BCode regeneration further downstream in AppGlobal.cs
			if(SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL)
			{
                this._unitOfWork.Settings.GetSingle("SafePiercerRecess").Value = "2";
				if (!AppGlobals.runningFromVisualStudio)
				{
					this._unitOfWork.Settings.GetSingle("Write_To_Console").Value = "0";
				}

				// Check if the exiting setting has not been assigned an edit type, assign the new value to it. 
				// Has to be done since DbBuilder in daltaRa.ApplicationServices seems to be hardcoding values in here.
				DbSetting sweepSetting = _unitOfWork.Settings.GetSingle("SPEed_Sweep_Method");
				if(sweepSetting != null && sweepSetting.EditType == "")
                {
					sweepSetting.EditType = "List:Wash,Air";
				}

				DbSetting wash_volume_setting = _unitOfWork.Settings.GetSingle("SPEed_Sweep_Volume_Wash");
				if (wash_volume_setting != null && wash_volume_setting.EditType == "")
				{
					wash_volume_setting.EditType = "Num";
				}

				DbSetting air_volume_setting = _unitOfWork.Settings.GetSingle("SPEed_Sweep_Volume_Air");
				if (air_volume_setting != null && air_volume_setting.EditType == "")
				{
					air_volume_setting.EditType = "Num";
				}

				DbSetting air_cycles_volume_setting = _unitOfWork.Settings.GetSingle("SPEed_Sweep_Cycles_Air");
				if (air_cycles_volume_setting != null && air_cycles_volume_setting.EditType == "")
				{
					air_cycles_volume_setting.EditType = "Num";
				}

				// Sets the UPW_Format setting to square
				Update_UPWformat_Setting(false);



				_unitOfWork.Settings.SaveChanges();
			}

			this._auditTrailsService.ReportAction("Import Record", "Settings", EnumAuditEventLabel.IMPORT_SETTINGS_FILE.ToString());

			if (NOT_UPDATED_SETTINGS_DUE_TO_VALUES_OUTSIDE_LIMITS.Count > 0)
				SaveNotUpdatedChangesInCSV(NOT_UPDATED_SETTINGS_DUE_TO_VALUES_OUTSIDE_LIMITS, NOT_UPDATED_SETTINGS_DUE_TO_VALUES_OUTSIDE_LIMITS_CSV_PATH);

			SETTINGS_UPDATES.AddRange(settingsChanges);


			foreach (var setting in SETTINGS_UPDATES)
			{
				this._auditTrailsService.ReportAction("Import Record", "Settings", EnumAuditEventLabel.UPDATE_SETTING.ToString(), setting.SettingName.ToString(), setting.NewValue.ToString(), setting.OldValue.ToString(), setting.NewVersion.ToString(), setting.OldVersion.ToString(), setting.Reason.ToString());
			}
			SaveSettingChangesInCsv(SETTINGS_UPDATES);
		}

		/// <summary>
		/// Function to update UPW Setting from Round to Square along with each circle
		/// (UPW Format setting from 4-Cryo, 3.75-MicroFChip, Or 4-1536 to 4-4,3.75-MicroFChip,4-1536)
		/// </summary>
		/// <param name="saveChanges"> boolean flag to indicate whether to save the database changes</param>
        private void Update_UPWformat_Setting(bool saveChanges = true)
        {
			DbSetting upwFormatSetting = this._unitOfWork.Settings.GetSingle("UPWFormat");
			int numberOfCircularPlateGrids = Convert.ToInt32(upwFormatSetting.Value.Split('-')[0]);
			if (numberOfCircularPlateGrids < 4)
			{
				upwFormatSetting.Value = upwFormatSetting.Value.Replace(numberOfCircularPlateGrids.ToString() + "-", "4-");
				if (saveChanges)
					this._unitOfWork.Settings.SaveChanges();
			}

		}


		/// <summary>
		///     This function checks for the settings change in settingChanges.csv
		///     created at the time of update
		///     This function returns the setting changes as a table in case updates were made and deletes the file
		/// </summary>
		/// <remarks>
		///     This function reads the setting from the CSV file,
		///     and populates the <see cref="ValueUpdatedSetting" />
		/// </remarks>
		public Tuple<string, DataTable> CheckForSettingsChanges()
		{
			string filePath = this.SETTING_UPDATES_FILE_PATH;
			List<ValueUpdatedSetting> settingsChanges = new List<ValueUpdatedSetting>();
			if (File.Exists(filePath))
			{
				using (StreamReader sr = new StreamReader(filePath))
				{
					string line;
					bool header = true;

					while ((line = sr.ReadLine()) != null)
					{
						if (header)
						{
							header = false;
							continue;
						}

						var row = line.Split(',');

						if(row.Length == 6)
						settingsChanges.Add(new ValueUpdatedSetting()
						{
							SettingName = row[0],
							OldValue = row[1],
							NewValue = row[2],
							OldVersion = float.Parse(row[3]),
							NewVersion = float.Parse(row[4]),
							Reason = (EnumSettingValueChangeReason)Enum.Parse(typeof(EnumSettingValueChangeReason), row[5])
						});
					}
				}
			}
			if (settingsChanges.Count() > 0)
			{
				DataTable changedSettingsDT = new DataTable();
				changedSettingsDT.Columns.Add("SettingName", typeof(string));
				changedSettingsDT.Columns.Add("OldValue", typeof(string));
				changedSettingsDT.Columns.Add("NewValue", typeof(string));
				changedSettingsDT.Columns.Add("OldVersion", typeof(float));
				changedSettingsDT.Columns.Add("NewVersion", typeof(float));
				changedSettingsDT.Columns.Add("Reason", typeof(string));

				foreach (ValueUpdatedSetting setting in settingsChanges)
				{
					DataRow row = changedSettingsDT.NewRow();
					row["SettingName"] = setting.SettingName;
					row["OldValue"] = setting.OldValue;
					row["NewValue"] = setting.NewValue;
					row["OldVersion"] = setting.OldVersion;
					row["NewVersion"] = setting.NewVersion;
					row["Reason"] = setting.Reason.ToString();
					changedSettingsDT.Rows.Add(row);

					string updateMessage = $"Setting:'{setting.SettingName}' value was updated from:'{setting.OldValue}' to:'{setting.NewValue}' " +
						$"in setting version:'{setting.NewVersion}' for the reason:'{setting.Reason}'";
					this._auditTrailsService.ReportAction("SoftwareUpdate", "Updates", EnumAuditEventLabel.AUDIT_MESSAGE_MESSAGES.ToString(), updateMessage);
				}
				File.Delete(SETTING_UPDATES_FILE_PATH);
					return new Tuple<string, DataTable>("The following settings were updated on software update: ", changedSettingsDT);
			}

			return null;
		}
		
        private void SaveNotUpdatedChangesInCSV(List<DbSetting> nOT_UPDATED_SETTINGS, string notUpdatedSettingsCsvPath)
        {

			List<DbSetting> unUpdatedSettings = new List<DbSetting>();

			foreach (DbSetting setting in nOT_UPDATED_SETTINGS)
            {
				unUpdatedSettings.Add(setting);
            }

			ExportService exportService = new ExportService(false, "");

			exportService.ExportRecordsToCSV(unUpdatedSettings.AsEnumerable(), notUpdatedSettingsCsvPath, null);

		}

		/// <summary>
		///     This function deletes a <see cref="DbSetting" /> from the Database.
		/// </summary>
		private void DeleteRecord(DbSetting setting2)
		{
			this._unitOfWork.Settings.Delete(setting2);
			this._unitOfWork.Settings.SaveChanges();
		}

		/// <summary>
		///     This function inserts a <see cref="DbSetting" /> into the Database.
		/// </summary>
		private void InsertRecord(DbSetting setting1)
		{
			this._unitOfWork.Settings.Add(setting1);
			this._unitOfWork.Settings.SaveChanges(); ;
		}


		private string GetStringMessageFormat(string settingID, string parameter, string currentValue, string newValue)
		{ 
			string res;
			res = settingID + " :: '" + parameter + "' CHANGED FROM: '" + currentValue + "' TO '" + newValue + "'";
			return res;
		}

		/// <summary>
		///     This function updates a <see cref="DbSetting" /> only when its version number is higher.
		/// </summary>
		/// <remarks>
		///     This function updates the setting and returns a list of strings containing the final
		///     changes along with the additional constraint checking such as checking for values within limits,
		///     forced update, not updating the default value
		/// </remarks>
		/// <param name="currentSettingID"></param>
		/// <param name="settingFromCsv"></param>
		/// <param name="cutoffEnabled"></param>
		/// <returns></returns>
		private List<ValueUpdatedSetting> UpdateSetting(string currentSettingID, DbSetting settingFromCsv, bool cutoffEnabled)
		{
			DbSetting currentSetting = this._unitOfWork.Settings.GetSingle(currentSettingID);
			List<ValueUpdatedSetting> returnMsg = new List<ValueUpdatedSetting>();
			List<string> nullVals = new List<string>() { "N/A", "" };

			bool forceUpdate = (settingFromCsv.VersionNo > currentSetting.VersionNo);
			bool setting_out_of_limit = false;
			bool isDifferentDefaultValue = false;
			bool isForceUpdate = false;

			if (!forceUpdate)
			{ 
				return returnMsg;
			}
				// Cut Off Settings
				settingFromCsv.ForceUpdateValue = cutoffEnabled;

				if (settingFromCsv.ForceUpdateValue)
				{
					returnMsg.AddRange(DoChecksForSettingUpdates(currentSetting, settingFromCsv, EnumSettingValueChangeReason.ForcedUpdate));
					isForceUpdate = true;
				}
				// Set to default config if out of range
				else if (!nullVals.Contains(settingFromCsv.High) && !nullVals.Contains(settingFromCsv.Low))
				{
					float hi = float.Parse(settingFromCsv.High);
					float lo = float.Parse(settingFromCsv.Low);
					float val;
					if (currentSetting.Value == settingFromCsv.DefaultValue)
					{
						val = float.Parse(settingFromCsv.Value);
					}
					else
					{
						val = float.Parse(currentSetting.Value);
					}

					if (val < lo || val > hi)
					{
						returnMsg.AddRange(DoChecksForSettingUpdates(currentSetting, settingFromCsv, EnumSettingValueChangeReason.LimitError));
						setting_out_of_limit = true;
					}
				}
				// If default value has changed in xml.
				else if (currentSetting.DefaultValue != settingFromCsv.DefaultValue)
				{
					returnMsg.AddRange(DoChecksForSettingUpdates(currentSetting, settingFromCsv, EnumSettingValueChangeReason.ValueChangedWithDefault));
					isDifferentDefaultValue = true;
				}
			
			if (currentSetting.Category != settingFromCsv.Category)
			{
				currentSetting.Category = settingFromCsv.Category;
			}
			if (currentSetting.EditType != settingFromCsv.EditType)
			{
				currentSetting.EditType = settingFromCsv.EditType;
			}
			if (currentSetting.Description != settingFromCsv.Description)
			{
				currentSetting.Description = settingFromCsv.Description;
			}
			if (currentSetting.Name != settingFromCsv.Name)
			{
				currentSetting.Name = settingFromCsv.Name;
			}
			if (currentSetting.High != settingFromCsv.High)
			{
				currentSetting.High = settingFromCsv.High;
			}
			if (currentSetting.Low != settingFromCsv.Low)
			{
				currentSetting.Low = settingFromCsv.Low;
			}

			if (currentSetting.DefaultValue != settingFromCsv.DefaultValue)
			{
				currentSetting.DefaultValue = settingFromCsv.DefaultValue;
			}
			if (currentSetting.Units != settingFromCsv.Units)
			{
				currentSetting.Units = settingFromCsv.Units;
			}

			if (currentSetting.Priority != settingFromCsv.Priority)
			{
				currentSetting.Priority = settingFromCsv.Priority;
			}

			if (currentSetting.AdvancedSetting != settingFromCsv.AdvancedSetting)
			{
				currentSetting.AdvancedSetting = settingFromCsv.AdvancedSetting;
			}

			if (currentSetting.VersionNo != settingFromCsv.VersionNo)
			{
				currentSetting.VersionNo = settingFromCsv.VersionNo;
			}
			settingFromCsv.ForceUpdateValue = isForceUpdate || setting_out_of_limit || isDifferentDefaultValue;
			if (settingFromCsv.ForceUpdateValue || currentSetting.Value == currentSetting.DefaultValue)
			{
				if (float.TryParse(currentSetting.Value, out float currentIntValue) && float.TryParse(settingFromCsv.Value, out float csvIntValue) &&
				   float.TryParse(settingFromCsv.Low, out float currentLowVal) && float.TryParse(settingFromCsv.High, out float currentHighVal))
				{
                    if (currentIntValue != csvIntValue)
                    {
						currentSetting.Value = csvIntValue.ToString();
					}
				}
				else
				{
					if (settingFromCsv.EditType != "ReadOnly")
                    {
						if (float.TryParse(settingFromCsv.Value, out float floatValCSV) && float.TryParse(currentSetting.Value, out float floatValDB))
						{
							if (floatValCSV != floatValDB)
							{
								currentSetting.Value = floatValCSV.ToString();
							}
						}
						else
						{
							currentSetting.Value = settingFromCsv.Value;
						}
					}
				}
			}
			currentSetting.ForceUpdateValue = false;
			this._unitOfWork.Settings.SaveChanges();
			return returnMsg;
		}

		private List<ValueUpdatedSetting> DoChecksForSettingUpdates(DbSetting currentSetting, DbSetting settingFromCsv, EnumSettingValueChangeReason reason)
        {
			List<ValueUpdatedSetting> updatedValues = new List<ValueUpdatedSetting>();
			if (!(updatedValues.Find(obj => obj.SettingName == settingFromCsv.SettingID) == null))
			{
				return updatedValues;
			}
			if (currentSetting.Value != settingFromCsv.Value)
			{
				if(settingFromCsv.EditType == "ReadOnly")
					return updatedValues; // Do not update ReadOnly types

				bool valueChanged = false;
				if (float.TryParse(currentSetting.Value, out float currVal) && float.TryParse(settingFromCsv.Value, out float newVal))
				{
					if (currVal != newVal)
						valueChanged = true;
				}
				else if (currentSetting.Value.Replace("\"", "") != settingFromCsv.Value.Replace("\"", ""))
				{
					valueChanged = true;
				}
                if (valueChanged)
				{
					ValueUpdatedSetting valueUpdated = new ValueUpdatedSetting();
					
					valueUpdated.SettingName = settingFromCsv.Name;
					valueUpdated.OldValue = currentSetting.Value;
					valueUpdated.NewValue = settingFromCsv.Value;
					valueUpdated.OldVersion = currentSetting.VersionNo;
					valueUpdated.NewVersion = settingFromCsv.VersionNo;
					valueUpdated.Reason = reason;
					updatedValues.Add(valueUpdated);
				}
			}

			return updatedValues;
		}
        /// <summary>
        /// This function updates a specific setting based on whether the setting is found in the csv file
        /// and the version number of that particular record is greater than existing database.
        /// Also performs other cutoffs based on settings value, default value, forced updates
        /// </summary>
        /// <param name="currentSettingID">Setting id to be checked in the database</param>
        /// <param name="settingFromCsv">the setting that has been read from the csv file</param>
        /// <param name="fromNotUpdatedSettingFile">the bool flag to store the setting in a csv file</param>
        /// <returns></returns>
        private List<string> UpdateRecord(string currentSettingID, DbSetting settingFromCsv, bool fromNotUpdatedSettingFile = false)
		{
			DbSetting currentSetting = this._unitOfWork.Settings.GetSingle(currentSettingID);
			List<string> returnMsg = new List<string>();
			bool updateFlag = true;
			List<string> nullVals = new List<string>() { "N/A", "" };

			if (!(settingFromCsv.VersionNo > currentSetting.VersionNo))
				return returnMsg;

			if (!fromNotUpdatedSettingFile && !nullVals.Contains(settingFromCsv.High) && !nullVals.Contains(settingFromCsv.Low))
			{
				float hi = float.Parse(settingFromCsv.High);
				float lo = float.Parse(settingFromCsv.Low);
				int val;
				if (currentSetting.Value == currentSetting.DefaultValue)
				{
					val = Convert.ToInt32(settingFromCsv.Value);
				}
				else
				{
					val = Convert.ToInt32(currentSetting.Value);
				}

				if (val < lo || val > hi)
				{
					updateFlag = false;
					if (!(NOT_UPDATED_SETTINGS_DUE_TO_VALUES_OUTSIDE_LIMITS.Find(obj => obj.SettingID == settingFromCsv.SettingID) != null))
					{
						NOT_UPDATED_SETTINGS_DUE_TO_VALUES_OUTSIDE_LIMITS.Add(settingFromCsv);

					}
					return null;

				}
			}
			// If default value has changed in xml.
			if (currentSetting.DefaultValue != settingFromCsv.DefaultValue)
			{
				if ((!(NOT_UPDATED_SETTINGS_DUE_TO_DEFAULT_VALUE_CHANGES.Find(obj => obj.SettingID == settingFromCsv.SettingID) != null)))
				{
					NOT_UPDATED_SETTINGS_DUE_TO_DEFAULT_VALUE_CHANGES.Add(settingFromCsv);
				}
				return null;
			}

			if (settingFromCsv.ForceUpdateValue)
			{
				if (!((NOT_UPDATED_SETTINGS_DUE_TO_FORCED_UPDATE.Find(obj => obj.SettingID == settingFromCsv.SettingID) != null)))
				{
					NOT_UPDATED_SETTINGS_DUE_TO_FORCED_UPDATE.Add(settingFromCsv);
				}
				return null;
			}


			if (currentSetting.Category != settingFromCsv.Category)
			{
				returnMsg.Add(GetStringMessageFormat(currentSettingID, "Category", currentSetting.Category, settingFromCsv.Category));
				currentSetting.Category = settingFromCsv.Category;
			}
			if (currentSetting.EditType != settingFromCsv.EditType)
			{
				returnMsg.Add(GetStringMessageFormat(currentSettingID, "EditType", currentSetting.EditType, settingFromCsv.EditType));
				currentSetting.EditType = settingFromCsv.EditType;
			}
			if (currentSetting.Description != settingFromCsv.Description)
			{
				returnMsg.Add(GetStringMessageFormat(currentSettingID, "Description", currentSetting.Description, settingFromCsv.Description));
				currentSetting.Description = settingFromCsv.Description;
			}
			if (currentSetting.Name != settingFromCsv.Name)
			{
				returnMsg.Add(GetStringMessageFormat(currentSettingID, "Name", currentSetting.Name, settingFromCsv.Name));
				currentSetting.Name = settingFromCsv.Name;
			}
			if (currentSetting.High != settingFromCsv.High)
			{
				returnMsg.Add(GetStringMessageFormat(currentSettingID, "Category", currentSetting.High, settingFromCsv.High));
				currentSetting.High = settingFromCsv.High;
			}
			if (currentSetting.Low != settingFromCsv.Low)
			{
				returnMsg.Add(GetStringMessageFormat(currentSettingID, "Low", currentSetting.Low, settingFromCsv.Low));
				currentSetting.Low = settingFromCsv.Low;
			}

			if (currentSetting.DefaultValue != settingFromCsv.DefaultValue)
			{ 
				returnMsg.Add(GetStringMessageFormat(currentSettingID, "DefaultValue", currentSetting.DefaultValue, settingFromCsv.DefaultValue));
				currentSetting.DefaultValue = settingFromCsv.DefaultValue;
			}
			if (currentSetting.Units != settingFromCsv.Units)
			{
				returnMsg.Add(GetStringMessageFormat(currentSettingID, "Units", currentSetting.Units, settingFromCsv.Units));
				currentSetting.Units = settingFromCsv.Units;
			}

			if (currentSetting.Priority != settingFromCsv.Priority)
			{
				returnMsg.Add(GetStringMessageFormat(currentSettingID, "Priority", currentSetting.Priority.ToString(), settingFromCsv.Priority.ToString()));
				currentSetting.Priority = settingFromCsv.Priority;
			}

			if (currentSetting.AdvancedSetting != settingFromCsv.AdvancedSetting)
			{
				returnMsg.Add(GetStringMessageFormat(currentSettingID, "IsVisible", currentSetting.AdvancedSetting.ToString(), settingFromCsv.AdvancedSetting.ToString()));
				currentSetting.AdvancedSetting = settingFromCsv.AdvancedSetting;
			}

			if (currentSetting.VersionNo != settingFromCsv.VersionNo)
			{
				returnMsg.Add(GetStringMessageFormat(currentSettingID, "VersionNo", currentSetting.VersionNo.ToString(), settingFromCsv.VersionNo.ToString()));
				currentSetting.VersionNo = settingFromCsv.VersionNo;
			}

			settingFromCsv.ForceUpdateValue = settingFromCsv.ForceUpdateValue || fromNotUpdatedSettingFile;

			// csv says setting auto-updated must be performed automatically on DB update, or
			// user has default value for setting in place.  In either case, the csv takes
			// priority when the setting is updated - "self-healing", in a way.
			if (settingFromCsv.ForceUpdateValue || currentSetting.Value == currentSetting.DefaultValue)
			{
				// check ranges on new value - convert strings to numbers, but treat unparsable strings that
				// equal the value stored in the settings.csv's default value field as 'within range', which
				// allows modification of strings, while enforcing range checking on numeric settings
				if (int.TryParse(currentSetting.Value, out int currentIntValue) &&
					int.TryParse(settingFromCsv.Low, out int currentLowVal) &&
					int.TryParse(settingFromCsv.High, out int currentHighVal))
				{
					if (currentIntValue < currentLowVal || currentIntValue > currentHighVal)
					{
						returnMsg.Add(GetStringMessageFormat(currentSettingID, "Value", currentSetting.Value, settingFromCsv.Value));
						currentSetting.Value = settingFromCsv.Value;
					}
				}
				else
				{
					if (currentSetting.Value == currentSetting.DefaultValue)
					{
						returnMsg.Add(GetStringMessageFormat(currentSettingID, "Value", currentSetting.Value, settingFromCsv.Value));
						currentSetting.Value = settingFromCsv.Value;
					}
				}
			}

			if (updateFlag)
			{
				currentSetting.ForceUpdateValue = false;
				this._unitOfWork.Settings.SaveChanges();
				return returnMsg;
			}
			return null;
		}

		/// <summary>
		///     Imports a <see cref="DbPermission" /> from CSV.
		/// </summary>
		///
		private void ImportPermissions()
		{
			string path = daltaRaSpecialFolders.PermissionsFolder;

			this.ImportPermissions(path);
		}
        
		/// <summary>
		///     Imports <see cref="DbPermission" />s for the specified directory.
		/// </summary>
		/// <param name="folderPath">The folder path.</param>
		public void ImportPermissions(string folderPath)
		{
            using (StreamReader sr = new StreamReader(Path.Combine(folderPath, "Permission.csv")))
			{
				using (CsvReader csvReader = new CsvReader(sr, new CsvConfiguration()))
				{
					csvReader.Configuration.RegisterClassMap<DbPermissionMapToImport>();

					IEnumerable<DbPermission> permissionsFromCsv = csvReader.GetRecords<DbPermission>();

					if (permissionsFromCsv == null)
						return;

					foreach (DbPermission permissionFromCsv in permissionsFromCsv)
                    {
						DbPermission existingPermissionInDb = _unitOfWork.Permissions.GetPermission(permissionFromCsv.PermissionID);

						if(existingPermissionInDb != null)
                        {
							if (existingPermissionInDb.PermissionName != permissionFromCsv.PermissionName ||
								existingPermissionInDb.PermissionDescription != permissionFromCsv.PermissionDescription ||
								existingPermissionInDb.Visible != permissionFromCsv.Visible)
							{
								if(existingPermissionInDb.PermissionName != permissionFromCsv.PermissionName)
                                {
									existingPermissionInDb.PermissionName = permissionFromCsv.PermissionName;
									this._auditTrailsService.ReportAction("Import Record", "Permissions", EnumAuditEventLabel.EDIT_USER_PERMISSION.ToString(), existingPermissionInDb.PermissionName, "Name: " + permissionFromCsv.PermissionName);
								}

								if (existingPermissionInDb.PermissionDescription != permissionFromCsv.PermissionDescription)
								{
									existingPermissionInDb.PermissionDescription = permissionFromCsv.PermissionDescription;
									this._auditTrailsService.ReportAction("Import Record", "Permissions", EnumAuditEventLabel.EDIT_USER_PERMISSION.ToString(), existingPermissionInDb.PermissionName, "Description: " + permissionFromCsv.PermissionDescription);
								}

								if (existingPermissionInDb.Visible != permissionFromCsv.Visible)
								{
									existingPermissionInDb.Visible = permissionFromCsv.Visible;
									this._auditTrailsService.ReportAction("Import Record", "Permissions", EnumAuditEventLabel.EDIT_USER_PERMISSION.ToString(), existingPermissionInDb.PermissionName, "Visibility: " + permissionFromCsv.Visible.ToString());
								}

								this._unitOfWork.Permissions.SaveChanges();
							}
						}
						else
                        {
							this._auditTrailsService.ReportAction("Import Record", "Permissions", EnumAuditEventLabel.NEW_USER_PERMISSION.ToString(), permissionFromCsv.PermissionName);
							this._unitOfWork.Permissions.Add(permissionFromCsv);
							this._unitOfWork.Permissions.SaveChanges();
                        }
					}
				}
			}
		}

		/// <summary>
		///     Imports a <see cref="DbUserAccessLevel" /> from CSV. 
		/// </summary>
		/// 
		private void ImportUserAccessLevels()
		{
			string path = daltaRaSpecialFolders.PermissionsFolder;
			this.ImportUserAccessLevels(path);
		}

		/// <summary>
		///     Imports <see cref="DbUserAccessLevel" />s for the specified directory.
		/// </summary>
		/// <param name="folderPath">The folder path.</param>
		public void ImportUserAccessLevels(string folderPath)
		{

			using (StreamReader sr = new StreamReader(Path.Combine(folderPath, "UserAccessLevel.csv")))
			{
				using (CsvReader csvReader = new CsvReader(sr, new CsvConfiguration()))
				{
					csvReader.Configuration.RegisterClassMap<DbUserAccessLevelMapToImport>();

					IEnumerable<DbUserAccessLevel> accessLevelsFromCsv = csvReader.GetRecords<DbUserAccessLevel>();

					foreach (DbUserAccessLevel accessLevelFromCsv in accessLevelsFromCsv)
					{
						this.AddUserAccessLevel(accessLevelFromCsv);
					}
				}
			}
		}

		/// <summary>
		///     Imports a <see cref="DbUserAccessLevelPermission" /> from CSV.
		/// </summary>
		/// 
		private void ImportUserAccessLevelPermissions()
		{
			string path = daltaRaSpecialFolders.PermissionsFolder;
			this.ImportUserAccessLevelPermissions(path);
		}

		/// <summary>
		///     Imports <see cref="DbUserAccessLevelPermission" />s for the specified directory.
		/// </summary>
		/// <param name="folderPath">The folder path.</param>
		public void ImportUserAccessLevelPermissions(string folderPath)
		{
			using (StreamReader sr = new StreamReader(Path.Combine(folderPath, "UserAccessLevelPermission.csv")))
			{
				using (CsvReader csvReader = new CsvReader(sr, new CsvConfiguration()))
				{
					csvReader.Configuration.RegisterClassMap<DbUserAccessLevelPermissionMapToImport>();

					IEnumerable<DbUserAccessLevelPermission> UserAccessLevelPermissionsFromCsv = csvReader.GetRecords<DbUserAccessLevelPermission>();
					foreach (DbUserAccessLevelPermission UserAccessLevelPermissionFromCsv in UserAccessLevelPermissionsFromCsv)
                    {
						this.AddUserAccessLevelPermission(UserAccessLevelPermissionFromCsv);
                    }
						
						
				}
			}
		}

		/// <summary>
		///     Imports a <see cref="DbTool" /> from CSV.
		/// </summary>
		/// 

		public void ImportDefaultSystemTools()
		{
			string path = daltaRaSpecialFolders.ToolClassesFolder;
			this.ImportDefaultSystemTools(path);
		}

		/// <summary>
		///     Imports tool list for the specified directory.
		/// </summary>
		/// <param name="folderPath">The folder path.</param>
		public void ImportDefaultSystemTools(string folderPath)
		{
			this._auditTrailsService.ReportAction("Import Record", "Tools", EnumAuditEventLabel.IMPORT_DEFFAULT_TOOLS.ToString());

			List<string> toolIDsFromCSV = new List<string>();


			using (StreamReader sr = new StreamReader(Path.Combine(folderPath, "DefaultSystemTools.csv")))
			{
				using (CsvReader csvReader = new CsvReader(sr, new CsvConfiguration()))
				{
					csvReader.Configuration.RegisterClassMap<DbToolsMap>();

					List<DbTool> toolsFromCsv = csvReader.GetRecords<DbTool>().ToList();

					if(toolsFromCsv != null)
                    {
						foreach(DbTool toolFromCSV in toolsFromCsv)
                        {
							if (_unitOfWork.Tools.Contains(toolFromCSV.ToolID))
							{
								DbTool updatedTool = _unitOfWork.Tools.GetSingle(toolFromCSV.ToolID);
								if (updatedTool.Name != updatedTool.ToolClass.Description)
								{
									updatedTool.Name = updatedTool.ToolClass.Description;
									_unitOfWork.Tools.SaveChanges();
								}
							}
							else
                            {
								_unitOfWork.Tools.Add(toolFromCSV);
								_unitOfWork.Tools.SaveChanges();
							}
						}


						toolIDsFromCSV = toolsFromCsv.Select(t => t.ToolID).ToList();
						foreach (DbTool generic in _unitOfWork.Tools.SelectBy(t => t.isGeneric && !toolIDsFromCSV.Contains(t.ToolID)).ToList())
						{
							_unitOfWork.Tools.Delete(generic);
							_unitOfWork.Tools.SaveChanges();
						}

					}
				}
			}


		}

		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
			if (disposing)
				if (this._unitOfWork != null)
				{
					this._unitOfWork.Dispose();
					this._unitOfWork = null;
				}
		}
	}
}
