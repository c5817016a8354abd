/*
 * Holds string constants: reserved workflow name keys that share one common suffix, and XML_ names
 * paired with the text each one stands for. Because these are const fields, their values are
 * copied at compile time into every assembly that uses them. A changed value therefore only takes
 * effect in code that is rebuilt against it.
 */
namespace daltaRa.Common
{
    public class wfConstants
    {
        // Workflow Name Keys
        public const string K_RECOVERYWORKFLOWNAME = "RECOVERY-80164A98788C"; // Recovery file select only for daltaRa 7.7
        public const string K_RUNWORKFLOWNAME = "RUN-80164A98788C"; // use for daltaRa 7.7
        public const string K_RESTOREWORKFLOWDATA = "RWF-80164A98788C"; //  Keep for backwards compatabitlty
        public const string K_DBRESTOREDWORKFLOW = "RESTWF-80164A98788C";
        public const string K_VOLUME_VALIDATION_WORKFLOW_NAME = "VVWF-80164A98788C";
        public const string K_DEFAULT_WORKFLOW_NAME = "";

        // General
        public const string XML_BARCODE = "Barcode";
        public const string XML_CREATED_BY = "CreatedBy";
        public const string XML_CREATED_DATE = "CreatedDate";
        public const string XML_TIMEZONE = "Timezone";
        public const string XML_DESCRIPTION = "Description";
        /// <summary>
        /// The value is DisplayVariableLabel, not the constant's own wording. Here and below, any
        /// text built from these constants contains the string value, not the constant name.
        /// </summary>
        public const string XML_DISPLAY_VARIABLE_NAME = "DisplayVariableLabel";
        public const string XML_END_RACK = "EndRack";
        public const string XML_END_POS = "EndPos";
        public const string XML_GROUP_NO = "GroupNo";
        public const string XML_HAS_ERRORS = "HasErrors";
        public const string XML_HAS_WARNINGS = "HasWarnings";
        public const string XML_STATUS = "Status";
        public const string XML_HEADER = "Header";
        public const string XML_INDEX = "Index";
        public const string XML_INPUT_GROUP_INDEX = "InputGroupIndex";
        public const string XML_MODIFIED_BY = "ModifiedBy";
        public const string XML_MODIFIED_DATE = "ModifiedDate";
        public const string XML_NAME = "Name";
        public const string XML_OBJ_LENGTH = "ObjLength";
        /// <summary>
        /// The value is SetVolume, which differs from the constant name. XML_START_VOLUME maps to
        /// plain Volume.
        /// </summary>
        public const string XML_MAX_VOLUME = "SetVolume";
        public const string XML_OBJ_HEIGHT = "ObjHeight";
        public const string XML_INSTALLED_SUBTOOL = "InstalledSubTool";
        public const string XML_OUTPUT_GROUP_INDEX = "OutputGroupIndex";
        public const string XML_POSITION = "Position";
        public const string XML_AUX_GROUP_INDEX = "AuxGroupIndex";
        public const string XML_RECORD_BARCODES = "RecordBarcodes";
        public const string XML_OBJ_CAPPED = "ObjCapped";
        public const string XML_OBJ_COUNT = "ObjCount";
		public const string XML_SOFTWARE_VERSION_CREATED_IN = "SoftwareVersionCreatedIn";
		public const string XML_SOFTWARE_VERSION_LAST_EDITED_IN = "SoftwareVersionLastEditedIn";
        public const string XML_START_RACK = "StartRack";
        public const string XML_START_POS = "StartPos";
		public const string XML_TASK = "Task";
		public const string XML_TASKS = "Tasks";
        public const string XML_TASK_NO = "TaskNo";
        public const string XML_TASK_TYPE = "TaskType";
        public const string XML_TOOL_SERIAL_NO = "ToolSerialNo";
        public const string XML_TOOL_CLASS = "ToolClass";
        public const string XML_TOOL_LOCKED = "ToolLocked";
        public const string XML_VERSION = "Version";
        public const string XML_START_VOLUME = "Volume";
        public const string XML_WORKFLOW = "Workflow";
        public const string XML_WORKFLOW_ID = "WorkflowID";

        /// <summary>
        /// The value drops the Group prefix that the constant name carries.
        /// </summary>
        public const string XML_GROUP_OBJ_TYPE = "ObjType";

        /// <summary>
        /// The value is abbreviated to CTS.
        /// </summary>
        public const string XML_CommonToolStatus = "CTS";

        public const string XML_TASK_NOTES = "TaskNotes";

        public const string XML_CARTRIDGE_TYPE = "CartridgeType";

        public const string XML_GROUP_NEEDLE_TO_BASE_OFFSET = "NeedleToBaseOffset";

        public const string XML_GROUP_ENABLE_VOLUME_VALIDATION = "EnableVolumeValidation";

        //Sample Transfer Table
        public const string XML_SAMPLE_TABLE_GROUP_INDEX_IN = "InGroup";
        public const string XML_SAMPLE_TABLE_GROUP_INDEX_OUT = "OutGroup";
    }
}
