/*
 * Shared base for the database entity classes. It holds, in one place, the foreign-key names used
 * in association mappings and the SQL column types used in column mappings, so derived entities
 * can name them without a prefix (DbResource and DbUser use K_DALTARA_DATE, K_DBTYPE_NAME and
 * FK_USER_ACCESSLEVEL unqualified). Beyond the constants, it keeps one process-wide image folder
 * path, a fixed default date, and a colour-name check that falls back to Red.
 */
using System;
using daltaRa.Common;
using TelroLix.Core;
using System.Drawing;

namespace daltaRa.Database
{
    public class DbEntityBase : ObservableObject
    {
        #region Public Constants

        /// <summary>
        /// Relationship names for Association attributes, as DbUser uses FK_USER_ACCESSLEVEL.
        /// Changing a value changes the relationship name that every mapping using that constant
        /// refers to.
        /// </summary>
        public const string FK_ACCESSORIES_ACCESSORYCLASS = "FK_Accessories_AccessoryClass";
        public const string FK_ACC_CLASS_OBJECTS = "FK_AccessoryClass_Objects";
        public const string FK_RACK_CLASS_OBJECTS = "FK_Class_Objects";
        public const string FK_RACK_OBJECTS = "FK_Rack_Objects";
        public const string FK_RACK_CLASS_RACKS = "FK_RackClass_Racks";
        public const string FK_RACK_CLASS_TUBES = "FK_RackClass_Tubes";
        public const string FK_TASK_GROUP_WORKFLOW_TASK = "FK_TaskGroup_WorkflowTask";
        public const string FK_TASK_PARAMETER_WORKFLOW_TASK = "FK_TaskParameter_WorkflowTask";
        public const string FK_TOOL_CLASS_PARAMETERS = "FK_ToolClass_Parameters";
        public const string FK_SUBTOOL_CLASS_PARAMETERS = "FK_SubToolClass_Parameters";
        public const string FK_TUBE_GROUP_WORKFLOW = "FK_TubeGroup_Workflow";
        public const string FK_WORKFLOW_DATA_TASK = "FK_WorkflowData_Task";
        public const string FK_WORKFLOW_RACK_RACK = "FK_WorkflowRack_Rack";
        public const string FK_WORKFLOW_RUN_WORKFLOW_DATA = "FK_WorkflowRun_workflowData";
        public const string FK_WORKFLOW_TASK_TASK = "FK_WorkflowTask_Task";
        public const string FK_WORKFLOW_TASK_TOOL = "FK_WorkflowTask_Tool";
        public const string FK_WORKFLOW_WORKFLOW_RACK = "FK_Workflow_WorkflowRack";
        public const string FK_WORKFLOW_WORKFLOW_RUN = "FK_Workflow_workflowRun";
        public const string FK_USER_ACCESSLEVEL = "FK_User_AccessLevel";
        public const string FK_USERACCESSLEVELPERMISSION_ACCESSLEVEL = "FK_UserAccessLevelPermission_AccessLevel";
        public const string FK_USERACCESSLEVELPERMISSION_PERMISSION = "FK_UserAccessLevelPermission_Permission";
        public const string FK_ACCESSORYCLASS_RACKCLASS = "FK_AccessoryClass_RackClass";
        public const string FK_RACKCLASS_ACCESSORYCLASS = "FK_RackClass_AccessoryClass";
        public const string FK_USER_USERNAME = "FK_User_UserName";
        public const string FK_ESIGNATURE_TOOLCALIBRATIONHISTORY = "FK_ESignature_ToolCalibrationHistory";
        public const string FK_TOOLCALIBRATIONHISTORY_ESIGNATURE = "FK_ToolCalibrationHistory_ESignature";
        public const string FK_TOOL_TOOLCALIBRATIONHISTORY = "FK_Tool_ToolCalibrationHistory";
        public const string FK_TOOLCALIBRATIONHISTORY_TOOL = "FK_ToolCalibrationHistory_Tool";

        /// <summary>
        /// SQL type texts handed to Column(DbType = ...). Several names share one text; for
        /// example, BARCODE, COLOR, ICON, PASSWORD, SERIAL_NO and STRING_KEY are all nvarchar(50).
        /// Editing one constant therefore changes only the columns that name it, not the others of
        /// the same width.
        /// </summary>
        public const string K_DBTYPE_BARCODE = "nvarchar(50)";
        public const string K_DBTYPE_COLOR = "nvarchar(50)";
        public const string K_DBTYPE_DESC = "nvarchar(200)";
        public const string K_DBTYPE_CONFIG = "nvarchar(200)";
        public const string K_DBTYPE_COMMS_TYPE = "nvarchar(200)";
        public const string K_DBTYPE_FILE_PATH = "nvarchar(500)";
        public const string K_DBTYPE_AUDIT_EVENT = "nvarchar(4000)";
        public const string K_DBTYPE_AUDIT_EVENT_ID = "nvarchar(200)";
        public const string K_DBTYPE_FLOAT = "float";
        public const string K_DBTYPE_ICON = "nvarchar(50)";
        public const string K_DBTYPE_IMAGE = "image";
        public const string K_DBTYPE_INT = "int";
        public const string K_DBTYPE_INTEGER = "bigint";
        public const string K_DBTYPE_NAME = "nvarchar(100)";
        public const string K_DBTYPE_NVARCHAR_2 = "nvarchar(2)";
        public const string K_DBTYPE_NVARCHAR_5 = "nvarchar(5)";
        public const string K_DBTYPE_NVARCHAR_100 = "nvarchar(100)";
        public const string K_DBTYPE_NVARCHAR_150 = "nvarchar(150)";
        public const string K_DBTYPE_NVARCHAR_200 = "nvarchar(200)";
        public const string K_DBTYPE_NVARCHAR_300 = "nvarchar(300)";
        public const string K_DBTYPE_NVARCHAR_500 = "nvarchar(500)";
        public const string K_DBTYPE_NVARCHAR_10 = "nvarchar(10)"; 
        public const string K_DBTYPE_NVARCHAR_20 = "nvarchar(20)";
        public const string K_DBTYPE_NVARCHAR_25 = "nvarchar(25)"; 
        public const string K_DBTYPE_NVARCHAR_30 = "nvarchar(30)"; 
        public const string K_DBTYPE_NVARCHAR_40 = "nvarchar(40)";
        public const string K_DBTYPE_NVARCHAR_50 = "nvarchar(200)";
        public const string K_DBTYPE_PASSWORD = "nvarchar(50)";
        public const string K_DBTYPE_SERIAL_NO = "nvarchar(50)";
        public const string K_DBTYPE_STRING = "nvarchar(100)";
        public const string K_DBTYPE_STRING_KEY = "nvarchar(50)";
        public const string K_DBTYPE_USER_NAME = "nvarchar(100)";
        public const string K_DBTYPE_VERSION = "nvarchar(20)";
        /// <summary>
        /// Colour name that CheckColorName returns for empty input or for a name it rejects.
        /// </summary>
        public const string K_DEFAULT_COLOR_NAME = "Red";
        public const string K_DBTYPE_XMLFILE = "varbinary(max)";
        public const string K_DBTYPE_HELPKEY = "nvarchar(200)";
        public const string K_DBTYPE_HELP = "image";
        /// <summary>
        /// Two storage forms for dates. K_DALTARA_DATE keeps a date as text of up to 40 characters,
        /// as in DbResource's FirstUsed, LastUsed and RegisteredDate. K_DALTARA_DATE_TICKS keeps it
        /// as a 64-bit count that fits a long DateTime.Ticks value, as in DbUser's CreatedDate and
        /// ExpiryDate.
        /// </summary>
        public const string K_DALTARA_DATE = "nvarchar(40)";
        public const string K_DALTARA_DATE_TICKS = "bigint";
        public const string K_DBTYPE_BOOL = "bit";
        public const string K_DBTYPE_AUDIT_EVENT_TIMESTAMP = "nvarchar(200)";
        public const string K_DBTYPE_AUDIT_EVENT_USERNAME = "nvarchar(500)";
        public const string K_DBTYPE_AUDIT_EVENT_SOFTWAREVERSION = "nvarchar(500)";
        public const string K_DBTYPE_AUDIT_EVENT_SYSTEMINFO = "nvarchar(500)";
        public const string K_DBTYPE_AUDIT_EVENT_AREA = "nvarchar(500)";
        public const string K_DBTYPE_AUDIT_EVENT_ELECTRONICRECORD = "nvarchar(500)";
        public const string K_DBTYPE_AUDIT_EVENT_ACTION = "nvarchar(500)";
        public const string K_DBTYPE_AUDIT_EVENT_DESCRIPTION = "nvarchar(4000)";
        public const string K_DBTYPE_AUDITTRAIL_RECORD_LABEL = "nvarchar(200)";               
        public const string K_DBTYPE_AUDITTRAIL_RECORD_DESCRIPTION = "nvarchar(1000)";
        public const string K_DBTYPE_AUDITTRAIL_RECORD_ERECORD = "nvarchar(500)";               
        public const string K_DBTYPE_AUDITTRAIL_RECORD_AUDIT_ACTION = "nvarchar(500)";          
        public const string K_DBTYPE_AUDITTRAIL_RECORD_AUDIT_SUB_ACTION = "nvarchar(500)";      
        public const string K_DBTYPE_AUDITTRAIL_RECORD_ARGUMENTS = "nvarchar(1000)";           
        public const string K_DBTYPE_AUDITTRAIL_RECORD_VERSION = "nvarchar(50)";
        #endregion

        #region Constants

        /// <summary>
        /// Equals the widest nvarchar width in the type list above, the nvarchar(4000) used for
        /// audit event text and descriptions.
        /// </summary>
        public const int MAX_STRING_LENGTH = 4000;

        #endregion

        #region Protected Member Variables

        /// <summary>
        /// Static, so every entity instance and every subclass shares one value; it stays empty
        /// until ImageFolderPath is assigned.
        /// </summary>
        private static string m_imageFolderPath = string.Empty;

        #endregion

        #region Constructor

        public DbEntityBase()
        {
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// No check or trimming on set; whatever string is assigned, including null, is returned as
        /// it was given.
        /// </summary>
        static public string ImageFolderPath
        {
            get { return m_imageFolderPath; }
            set { m_imageFolderPath = value; }
        }

        #endregion

        #region Public Functions

        /// <summary>
        /// Builds a new DateTime for 1 January 1900 at midnight, with unspecified Kind, on every
        /// call.
        /// </summary>
        public static DateTime GetDefaultDateTime()
        {
            return new DateTime(1900, 1, 1);
        }

        #endregion

        #region Protected Functions

        /// <summary>
        /// Returns a colour name to store. Null or empty input returns K_DEFAULT_COLOR_NAME at
        /// once. Any other input is returned unchanged unless Color.FromName throws for it, in
        /// which case the default is returned. So null gives "Red" and "Blue" gives "Blue".
        /// </summary>
        protected string CheckColorName(string colorName)
        {
            string colorNameOut = K_DEFAULT_COLOR_NAME;

            if (string.IsNullOrEmpty(colorName))
            {
                colorNameOut = K_DEFAULT_COLOR_NAME;
                return (colorNameOut);
            }
            else
            {
                colorNameOut = colorName;
            }

            // need to check that the colorname is valid to use

            try
            {
                // Called only to see whether it throws; the Color it returns is discarded, so the
                // check rests entirely on an exception from this call.
                Color.FromName(colorName);
            }
            catch
            {
                colorNameOut = K_DEFAULT_COLOR_NAME;
            }

            return (colorNameOut);
        }

        #endregion
    }
}
