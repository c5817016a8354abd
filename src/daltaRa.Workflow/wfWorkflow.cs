/*
 * Holds one workflow in memory: its header details, racks by deck position, deck groups, task
 * groups and sample-table relationships. LoadFromXMLStream reads a saved XML file in a fixed
 * order. It reads the header first, then the racks. Next it mirrors the racks into the shared
 * DeckData.gWFRacks list, then reads the deck groups, and only then the tasks, which point back at
 * those deck groups. SaveToXMLStream writes the same elements back. Loading also changes static
 * AppGlobals and CommandBase state and shows dialogs; failures are reported through HasLoadErrors,
 * HasToolConformanceExpiryError and LoadError rather than by exceptions.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using TelroLix.Core;
using TelroLix.Extensions;
using TelroLix.Helpers;

using PL = daltaRa.PresentationLayer;
using daltaRa.Database;
using daltaRa.Workflow;
using daltaRa.Commands;
using daltaRa.Sampler;
using daltaRa.Data;
using daltaRa.Common;
using daltaRa.Tasks.Common;
using daltaRa.CSPopup;

using System.Security;


namespace daltaRa.Workflow
{
    /// <summary>
    /// Observable workflow model whose property setters raise change notifications for the bound
    /// UI; it owns and disposes its rack, deck group and task group collections.
    /// </summary>
    public class wfWorkflow : ObservableObject, IDisposable
    {
        /// <summary>
        /// Given a fresh Guid in InitNew; nothing in this class writes it to or reads it from the
        /// XML.
        /// </summary>
        protected Guid m_guid;
        /// <summary>
        /// Created with this workflow as its owner in InitNew; Dispose sets it to null, so members
        /// that walk the task groups must not be called after disposal.
        /// </summary>
        private wfTaskGroups m_taskGroups;

        private string m_createdBy = string.Empty;
        private string m_createdDate = string.Empty;
        /// <summary>
        /// Starts as the local time zone Id; a header load with IDs and dates replaces it with the
        /// stored Timezone text.
        /// </summary>
        private string m_timezone = string.Empty;

        /// <summary>
        /// Set from the header, from a database row, or through WorkflowID; it is only read and
        /// saved here and never generated.
        /// </summary>
        private string m_workflowID;

        private string m_name = string.Empty;

        private string m_modifiedBy = string.Empty;
        private string m_modifiedDate = string.Empty;
        /// <summary>
        /// Defaults to "1.1" and is overwritten from the header Version; after a load it is parsed
        /// to a float, and any value below 1.2 triggers DoUpdateCheck.
        /// </summary>
        private string m_version = string.Empty;

        private bool m_isLoadingForReports = false;
        private bool m_hasToolConformanceExpiry = false;
        private bool m_hasLoadErrors = false;
        private bool m_hasErrors = false;
        private bool m_hasWarnings = false;

        /// <summary>
        /// Copied from the header on load; SaveToXMLStream writes it back unless the file is new,
        /// in which case the current software version is stamped instead.
        /// </summary>
        private string m_softVerCreatedIn = string.Empty;
        /// <summary>
        /// Read from SoftwareVersionLastEditedIn in the header; when it is not empty,
        /// DoSPEmxRackDeckGroupShifting parses it with the Version constructor, so it must be a
        /// dotted version string.
        /// </summary>
        public string m_softVerLastEditedIn = string.Empty;

        private string m_description = string.Empty;
        /// <summary>
        /// Comma-separated class IDs of the accessory racks moved by CheckWFAccessory; it is reset
        /// to empty at the start of each of its runs.
        /// </summary>
        public string accessoriesToConfirmOnWFLoadMisMatch = string.Empty;
        private string m_wFRunID = string.Empty;
        /// <summary>
        /// The only enable flag that starts true; the other scan and height flags start false.
        /// </summary>
        private bool m_enableTubeDetection = true;

        /// <summary>
        /// Racks indexed by deck position (the code uses slots 0 to 15 for the deck and 16 to 22
        /// for accessories), with null for unused positions.
        /// </summary>
        wfRacks m_wfRacks = new wfRacks();
        /// <summary>
        /// Holds only the non-null racks from m_wfRacks, rebuilt on each full load; this list, not
        /// m_wfRacks, is what SaveToXMLStream writes.
        /// </summary>
        wfRacks m_wFRacks_List = new wfRacks();
        /// <summary>
        /// Indexed by deck group index; null slots are allowed, and GetNextDeckGroup reuses them.
        /// </summary>
        wfDeckGroups m_deckGroups = new wfDeckGroups();

        /// <summary>
        /// Holds the status that was replaced by the most recent Status assignment.
        /// </summary>
        private string m_previousStatus = "Draft";
        private string m_status = "Draft";


        /// <summary>
        /// Each entry is a two-element array of input group and output group; null means no
        /// relationships, and it is never an empty list after a load without a SampleTable element.
        /// </summary>
        private List<int[]> m_sampleTableRelationships = null;

        /// <summary>
        /// When true, ResetDeckGroups returns at once without resetting anything.
        /// </summary>
        public bool runningRestore = false;
        private bool m_EnableGetTubeHeights = false;
        private bool m_enableTubeScan = false;
        private bool m_clearRackObjHeights = false;
        private bool m_enableRackScan = false;
        private bool m_enableToolScan = false;
        private bool m_enableWorkflowData = false;

        /// <summary>
        /// The active task group and task indices are only stored here; nothing in this class reads
        /// them.
        /// </summary>
        private int m_activeTaskGroup = 0;
        private int m_activeTask = 0;

        /// <summary>
        /// Public field that also backs the LoadError property; it holds the text of the last load
        /// failure or of the missing-accessories message.
        /// </summary>
        public string m_loadError = "";

        /// <summary>
        /// A new workflow is initialised at once, so every collection exists and the creation date
        /// and time zone are set before any load.
        /// </summary>
        public wfWorkflow()
            : base()
        {
            InitNew();
        }



        /// <summary>
        /// Error and warning flags start true; a header load replaces them with the stored values,
        /// which default to false when absent.
        /// </summary>
        private void InitNew()
        {
            m_taskGroups = new wfTaskGroups(this);
            m_version = "1.1";
            m_guid = Guid.NewGuid();
            m_name = "";
            this.HasChanges = false;
            m_hasErrors = true;
            m_hasWarnings = true;
            daltaRaDateTime daltaRaDateNow = new daltaRaDateTime();
            // The creation date uses the daltaRaDateTime standard date string, the same format a
            // header load produces from CreatedDate.
            m_createdDate = daltaRaDateNow.GetStandardDateString(false);
            m_timezone = TimeZoneInfo.Local.Id.ToString();
        }

        public string Name
        {
            get { return m_name; }
            set
            {
                m_name = value;
                // Setters that call RaisePropertyChanged notify bindings; plain setters such as
                // WFRunID and the Enable flags do not.
                RaisePropertyChanged("Name");
            }
        }

        public string WFRunID
        {
            get { return m_wFRunID; }
            set { m_wFRunID = value; }
        }

        public string Description
        {
            get { return m_description; }
            set
            {
                m_description = value;
                RaisePropertyChanged("Description");
            }
        }

        public string CreatedBy
        {
            get { return m_createdBy; }
            set
            {
                m_createdBy = value;
                RaisePropertyChanged("CreatedBy");
            }
        }

        /// <summary>
        /// Read-only; only InitNew and the loaders set the creation date.
        /// </summary>
        public string CreatedDate
        {
            get { return m_createdDate; }
        }

        public string TimeZone
        {
            get { return m_timezone; }
        }

        /// <summary>
        /// Private, so outside code sets the modifier only through the loaders.
        /// </summary>
        private string ModifiedBy
        {
            get { return m_modifiedBy; }
            set
            {
                m_modifiedBy = value;
                RaisePropertyChanged("ModifiedBy");
            }
        }

        public bool IsLoadingForReports
        {
            get { return m_isLoadingForReports; }
            set { m_isLoadingForReports = value; }
        }

        public bool HasToolConformanceExpiryError
        {
            get { return m_hasToolConformanceExpiry; }
            set { m_hasToolConformanceExpiry = value; }
        }

        public bool HasLoadErrors
        {
            get { return m_hasLoadErrors; }
            set { m_hasLoadErrors = value; }
        }

        public bool HasErrors
        {
            get { return m_hasErrors; }
            set { m_hasErrors = value; }
        }

        public bool HasWarnings
        {
            get { return m_hasWarnings; }
            set { m_hasWarnings = value; }
        }

        public bool EnableGetTubeHeights
        {
            get { return m_EnableGetTubeHeights; }
            set { m_EnableGetTubeHeights = value; }
        }

        public bool EnableTubeScan
        {
            get { return m_enableTubeScan; }
            set { m_enableTubeScan = value; }
        }

        public bool EnableTubeDetection
        {
            get { return m_enableTubeDetection; }
            set { m_enableTubeDetection = value; }
        }

        public bool ClearRackObjHeights
        {
            get { return m_clearRackObjHeights; }
            set { m_clearRackObjHeights = value; }
        }

        public bool EnableRackScan
        {
            get { return m_enableRackScan; }
            set { m_enableRackScan = value; }
        }

        public bool EnableToolScan
        {
            get { return m_enableToolScan; }
            set { m_enableToolScan = value; }
        }

        public bool EnableWorkflowData
        {
            get { return m_enableWorkflowData; }
            set { m_enableWorkflowData = value; }
        }

        /// <summary>
        /// Replacing the task group collection does not dispose the old one.
        /// </summary>
        public wfTaskGroups TaskGroups
        {
            get { return m_taskGroups; }
            set { m_taskGroups = value; }
        }

        public wfRacks WFRacks
        {
            get { return m_wfRacks; }
            set { m_wfRacks = value; }
        }
        public wfRacks WFRacks_List
        {
            get { return m_wFRacks_List; }
            set { m_wFRacks_List = value; }
        }

        /// <summary>
        /// No setter; the deck group collection is replaced only inside LoadFromXMLStream.
        /// </summary>
        public wfDeckGroups DeckGroups
        {
            get { return m_deckGroups; }
        }

        public string Version { get { return m_version; } set { m_version = value; RaisePropertyChanged("Version"); } }
        public string WorkflowID { get { return m_workflowID; } set { m_workflowID = value; RaisePropertyChanged("WorkflowID"); } }
        public string PreviousStatus { get { return this.m_previousStatus; } }
        /// <summary>
        /// Each assignment first copies the old value into PreviousStatus, so assigning the same
        /// status twice makes PreviousStatus equal to Status.
        /// </summary>
        public string Status { get { return this.m_status; } set { m_previousStatus = m_status; m_status = value; RaisePropertyChanged("Status"); } }

        public int activeTaskgroup { get { return m_activeTaskGroup; } set { m_activeTaskGroup = value; } }
        public int activeTask { get { return m_activeTask; } set { m_activeTask = value; } }
        /// <summary>
        /// Factory that only runs the constructor.
        /// </summary>
        public static wfWorkflow Create()
        {
            return new wfWorkflow();
        }

        /// <summary>
        /// Standard dispose pattern; the finalizer is suppressed because there is no unmanaged
        /// cleanup beyond the owned collections.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Each owned collection is disposed once and then set to null, so a second Dispose call
        /// finds null and skips it.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (m_wfRacks != null)
                {
                    m_wfRacks.Dispose();
                    m_wfRacks = null;
                }

                if (m_deckGroups != null)
                {
                    m_deckGroups.Dispose();
                    m_deckGroups = null;
                }

                if (m_taskGroups != null)
                {
                    m_taskGroups.Dispose();
                    m_taskGroups = null;
                }

            }
        }

        /// <summary>
        /// Sums Tasks.Count over the task groups; groups with 3 and 2 tasks give 5.
        /// </summary>
        public int GetTaskCount()
        {
            int ret = 0;
            for (int i = 0; i < m_taskGroups.Count; i++)
                ret += m_taskGroups[i].Tasks.Count;
            return ret;
        }

        /// <summary>
        /// Fixed path returned as is; nothing here reads or writes it.
        /// </summary>
        public string TestFilePath { get { return @"C:/Temp/Workflow.xml"; } }

        /// <summary>
        /// Writes the stored XML for wfID to the restored-workflow file path and returns
        /// DbXML.DbXMLToFile's result; it does not fill this instance, so a caller must load that
        /// file afterwards.
        /// </summary>
        public bool LoadFromDB(string wfID)
        {
            bool retval = false;
            string path = daltaRaSpecialFolders.DBRestoredWFFilePath;
            retval = DbXML.DbXMLToFile(wfID, path);
            return retval;
        }

        public string LoadError
        {
            get { return m_loadError; }
            set { m_loadError = value; }
        }

        /// <summary>
        /// Load the stored wf file data into this wf
        /// </summary>
        public void LoadFromXMLFile(string fileName, wfLoadOptions options = wfLoadOptions.All)
        {
            // Converts the name to FileInfo and passes the options on unchanged.
            FileInfo fileInfo = new FileInfo(fileName);
            LoadFromXMLFile(fileInfo, options);
        }

        /// <summary>
        /// Throws FileNotFoundException for a missing file; for an existing one it always loads the
        /// header IDs and dates from the file itself.
        /// </summary>
        public void LoadFromXMLFile(FileInfo fileInfo, wfLoadOptions options)
        {
            if (!fileInfo.Exists)
                throw new FileNotFoundException("File Not Found", fileInfo.FullName);

            FileStream fileStream = null;
            try
            {
                // The stream is closed in the finally block; LoadFromXMLStream catches its own
                // exceptions, so errors usually arrive through HasLoadErrors rather than being
                // thrown here.
                fileStream = new FileStream(fileInfo.FullName, FileMode.Open);
                LoadFromXMLStream(fileStream, options, true);
            }
            finally
            {
                if (fileStream != null)
                {
                    fileStream.Close();
                    fileStream.Dispose();
                }
            }
        }

        /// <summary>
        /// Returns the first null slot searching from index 1, or Count when there is none; slot 0
        /// is returned only when the list is empty. With Creategroup set, the slot is created and
        /// filled: for [g0, g1, null] the result is 2 and slot 2 gets a new group, and for [g0, g1]
        /// a null is inserted at 2 and then replaced.
        /// </summary>
        public int GetNextDeckGroup(bool Creategroup = false)
        {
            int index = DeckGroups.Count;
            for (int i = 1; i < DeckGroups.Count; i++)
            {
                if (DeckGroups[i] == null)
                {
                    index = i;
                    break;
                }
            }

            if (Creategroup)
            {
                // The index is beyond the end only when no gap was found, so this loop adds
                // exactly one slot at index Count.
                if (index > DeckGroups.Count - 1)
                {
                    for (int i = DeckGroups.Count; i <= index; i++)
                    {
                        DeckGroups.Insert(i, null);
                    }

                }

                // A new wfDeckGroup is made only when the chosen slot is still null.
                if (DeckGroups[index] == null)
                {
                    DeckGroups[index] = new wfDeckGroup();
                }

            }
            return index;
        }

        /// <summary>
        /// Fills the header fields from a database row; the dates are stored as ticks and turned
        /// into local-time text with DateTime.ToString, which follows the culture format rather
        /// than daltaRaDateTime.
        /// </summary>
        public void LoadFromDBTableColumns(DbWorkflow dbWorkflow)
        {
            m_workflowID = dbWorkflow.WorkflowID;
            m_name = dbWorkflow.Name;
            m_createdBy = dbWorkflow.CreatedBy;
            m_timezone = TimeZoneInfo.Local.Id.ToString();
            m_createdDate = new DateTime(dbWorkflow.CreatedDate).ToLocalTime().ToString(); ;
            m_modifiedBy = dbWorkflow.ModifiedBy;
            m_modifiedDate = new DateTime(dbWorkflow.ModifiedDate).ToLocalTime().ToString();
            m_status = dbWorkflow.Status;
        }

        /// <summary>
        /// A run row supplies only the ID and name; the creator, dates and status keep their
        /// current values.
        /// </summary>
        public void LoadFromWfRunDBTableColumns(DbWorkflowRun dbWorkflowRun)
        {
            m_workflowID = dbWorkflowRun.WorkflowID;
            m_name = dbWorkflowRun.WorkflowName;
            m_timezone = TimeZoneInfo.Local.Id.ToString();
        }

        /// <summary>
        /// Main loader. Any exception inside is caught at the bottom, recorded in LoadError and
        /// flagged in HasLoadErrors, so callers must check the flags. The early returns for missing
        /// accessories, missing tools or expired tools leave a partial load and skip both the
        /// version update check and the HasChanges reset.
        /// </summary>
        public void LoadFromXMLStream(Stream stream, wfLoadOptions options, bool loadWorkflowIDAndDatesFromXML = false)
        {
            XmlDocument xmlDoc = new XmlDocument();
            // Tool-load state and the vortex mixer requirement are reset before parsing, so values
            // from a previously loaded workflow do not carry over.
            TaskData.ToolLoad.Reset();
            AppGlobals.VortexMixer.workflowRequiresVortexMixer = false;
            try
            {
                xmlDoc.Load(stream);

                // An empty document returns quietly, and no error flag is set.
                if (xmlDoc.DocumentElement == null)
                    return;

                XmlElement workflow = xmlDoc.DocumentElement;
                XmlElement root = (XmlElement)workflow;

                string createdDat = string.Empty;
                string timezone = string.Empty;

                XmlElement header = (XmlElement)workflow.SelectSingleNode("Header");
                if (header != null)
                {
                    // When false, for example for a stream from the database, the ID, name, dates,
                    // creator and status keep whatever LoadFromDBTableColumns or InitNew set.
                    if (loadWorkflowIDAndDatesFromXML)
                    {
                        m_workflowID = T4XmlTextReader.GetString(header, "WorkflowID", string.Empty);
                        m_name = T4XmlTextReader.GetString(header, "Name", string.Empty);
                        createdDat = T4XmlTextReader.GetString(header, "CreatedDate", string.Empty);
                        timezone = T4XmlTextReader.GetString(header, "Timezone", string.Empty);

                        daltaRaDateTime dateTime = new daltaRaDateTime(createdDat);
                        m_createdDate = dateTime.GetStandardDateString(false);
                        m_timezone = timezone;
                        // The same daltaRaDateTime object is cleared and reused to format the
                        // modified date.
                        dateTime.Clear();

                        m_createdBy = T4XmlTextReader.GetString(header, "CreatedBy", string.Empty);

                        createdDat = T4XmlTextReader.GetString(header, "ModifiedDate", string.Empty);
                        m_modifiedDate = dateTime.MakeDateStringFromStringDate(createdDat);
                        m_modifiedBy = T4XmlTextReader.GetString(header, "ModifiedBy", string.Empty);
                        m_status = T4XmlTextReader.GetString(header, "Status", string.Empty);
                    }

                    m_description = T4XmlTextReader.GetString(header, "Description", string.Empty);

                    m_version = T4XmlTextReader.GetString(header, "Version", string.Empty);
                    m_softVerCreatedIn = T4XmlTextReader.GetString(header, "SoftwareVersionCreatedIn", string.Empty);
                    m_softVerLastEditedIn = T4XmlTextReader.GetString(header, "SoftwareVersionLastEditedIn", string.Empty);
                    // Absent flags read as false, which replaces the true values set by InitNew.
                    m_hasErrors = T4XmlTextReader.GetBoolean(header, "HasErrors", false);
                    m_hasWarnings = T4XmlTextReader.GetBoolean(header, "HasWarnings", false);
                }


                // All runs the full load; GetWfData loads only the task groups; any other option
                // loads only the header.
                if (options == wfLoadOptions.All)
                {
                    // Racks load first because both LoadWFRackData and the deck group checks look
                    // racks up by position in WFRacks.
                    WFRacks.Load(root, options);
                    WFRacks_List.Clear();
                    // Null positions are dropped here, so the saved rack list holds only racks
                    // that are really present.
                    WFRacks_List.AddRange(WFRacks.Where(x => x != null).ToList());
                    // Sample-table relationships are cleared and read before the tasks;
                    // AppGlobals.loadedWorkflowHasSampleTableRelationships is later set from them.
                    LoadSampleTableRelationships(root); 
                    AppGlobals.WF_WARNING.RACK.ManageWarningPopup();
                    AppGlobals.VortexMixer.ResetAll(!Mode.IsDemo);

                    // LoadWFRackData rebuilds DeckData.gWFRacks from WFRacks; false means a rack
                    // class is unknown or an accessory is missing, and loading stops before any
                    // deck group or task is read.
                    if (!LoadWFRackData())
                    {
                        HasLoadErrors = true;
                        return;
                    }
                    DeckGroups.Load(root, options);

                    // The method changes the deck groups in place and returns the same collection,
                    // which is stored back.
                    m_deckGroups = DoSPEmxRackDeckGroupShifting(m_deckGroups);

                    foreach (wfDeckGroup dg in DeckGroups)
                    {
                        if (dg != null)
                        {
                            // Class ID "0000" is treated as no rack set, so such groups skip the
                            // rack-type checks.
                            if (dg.CurrentRack != null && dg.CurrentRack.ClassID != "0000") // if a rack has been set in the deck group
                            {
                                // Tube racks and racks passing isPortType("") keep an explicit
                                // validation setting and move from None to Enabled; any other rack
                                // type is forced to None.
                                if (dg.CurrentRack.IsType("TUBE") || dg.CurrentRack.isPortType(""))
                                {
                                    if (dg.EnableVolumeValidaion == EnumEnableVolumeValidation.None)
                                        dg.EnableVolumeValidaion = EnumEnableVolumeValidation.Enabled;
                                }
                                else
                                {
                                    // if the current rack is anything but a tube rack then disable the volume validation
                                    dg.EnableVolumeValidaion = EnumEnableVolumeValidation.None;
                                }
                            }

                            // RackClassID comes from the first rack of the group; an Uncapped
                            // group is changed to NA when that rack class's default cap thickness
                            // is zero or less.
                            if (dg.Racks.Count > 0) // set the deckgroups racklclassid property in order to know whether it is a vial or cuvettte rack to enble validation on the deckgroups selected
                            {
                                dg.RackClassID = dg.Racks[0].ClassID;

                                if (dg.ObjCapped == EnumCapped.Uncapped)
                                {
                                    // GetSingle's result is used directly, so the rack class must
                                    // exist in SysData.
                                    if (SysData.UofW.RackClasses.GetSingle(dg.Racks[0].ClassID).DefaultCapThickness <= 0f)
                                        dg.ObjCapped = EnumCapped.NA;
                                }
                            }

                            //Additional Check to set proper Filter Height when not using USEMANUALFILTERENTRY.
                            if (!AppGlobals.useManualFilterEntry)
                            {
                                if (dg.CurrentRack != null && dg.CurrentRack.ClassID != "0000") // if a rack has been set in the deck group
                                {
                                    // The first matching rack type picks the sub-tool class, and a
                                    // rack matching none leaves the string empty, so the object
                                    // lengths are left alone.
                                    string subtoolclassID = string.Empty;
                                    if (dg.CurrentRack.IsType("SPE RACK"))
                                        subtoolclassID = "0909";
                                    else if (dg.CurrentRack.IsType("FILTER"))
                                        subtoolclassID = "0710";
                                    else if (dg.CurrentRack.IsType("SPE_MX"))
                                        subtoolclassID = "0801";
                                    else if (dg.CurrentRack.IsType("SPEED"))
                                        subtoolclassID = "0800";

                                    if (subtoolclassID.Length > 0)
                                    {
                                        // Every deck object in the group gets the same sub-tool
                                        // length.
                                        float subtoolLength = SysData.UofW.SubToolClasses.GetSingle(subtoolclassID).SubToolLength;
                                        for (int i = 0; i < dg.DeckObjects.Count; i++)
                                            dg.DeckObjects[i].ObjLength = subtoolLength;
                                    }
                                }
                            }
                        }
                    }

                    // In validation mode the accessory reconciliation and the tube volume
                    // adjustment are skipped; both can change racks and show messages.
                    if (CommandBase.ProcessMode != EnumProcessMode.Workflow_Validation_Mode)
                    {
                        CheckWFAccessory();
                        Check_MaxTubeVolume();
                    }

                    // Both global lists are cleared here because task loading fills them; the
                    // checks below read only this workflow's entries.
                    AppGlobals.missingRegisteredTools.Clear();
                    AppGlobals.tasksWithRequiredRegisteredToolSetToYes.Clear();

                    m_taskGroups.Load(root, options);

                    // Entries containing "not found" are listed by the text after their first
                    // colon ("a:b" gives "b"); finding any of them blocks the load.
                    if (AppGlobals.missingRegisteredTools.Count() > 0)
                    {
                        string lineBreak = Environment.NewLine;
                        string missingToolsStr = "";

                        for (int j = 0, l = AppGlobals.missingRegisteredTools.Count(); j != l; j++)
                        {
                            if (AppGlobals.missingRegisteredTools[j].Contains("not found"))
                            {
                                missingToolsStr += AppGlobals.missingRegisteredTools[j].Split(':')[1] + lineBreak;
                            }
                        }

                        if (missingToolsStr.Length > 0)
                        {
                            string Err = "Suitable substitute tools could not be found for the following tools required by this workfow:" +
                            lineBreak + missingToolsStr + "The workflow cannot be loaded until suitable replacement tools are registered(scanned) on this system.From " +
                            "Main Menu go to Resources->Tools then click “Scan Tools” to scan and register tools.";
                            // The message is shown and the load stops with HasLoadErrors set.
                            Helpers.ShowMessage(Err, "Ok", true, null, "", -1, -1, true, true, 0, null, "");
                            HasLoadErrors = true;
                            return; // Wf will not load with a required tool missing
                        }
                        // check to see what type of warning is needed when a tool required by the workflow is not registered/scanned
                        else if (AppGlobals.tasksWithRequiredRegisteredToolSetToYes.Count() == 0)
                        {
                            // this workflow does not require a registered tool for any tasks so we can just warn the user what tools are required that are not
                            // registered/scanned but they do not need to go back to main menu
                            string toolsHeader = lineBreak + "This workflow requires the following tools which are not registered(scanned) on this system." + lineBreak + lineBreak;
                            string footer = lineBreak + "Click “Continue” for these tools to be automatically replaced with generic tools or click" + lineBreak + "“Go Back To Main Menu” if you have the required physical tools to be registered/scanned." + lineBreak + "To Scan/Register Tools from Main Menu go to Resources->Tools then click “Scan Tools” to scan and register tools." + lineBreak + "Once complete you can then load this workflow again.";
                            // When no task insists on a registered tool, the user picks; a reply
                            // equal to the upper-case text of the first button ends the load, and
                            // any other reply continues.
                            string clkBtn = ShowRequiredRegisterdToolsWarning(ref AppGlobals.missingRegisteredTools, toolsHeader, footer, "Go Back To Main Menu|Continue");
                            if (clkBtn == "GO BACK TO MAIN MENU")
                            {
                                HasLoadErrors = true;
                                return; // Wf will not load with a required tool missing
                            }
                        }
                        else
                        {
                            // At least one task requires a registered tool; only Continue is
                            // offered and the load goes on, leaving the tools to be reallocated
                            // before a run.
                            string toolsHeader = "This Workflow has been configured with the following Registered Serial Number Tools " + lineBreak +
                            "which have been nominated against a specific Task or Tasks in the original Workflow." + lineBreak + lineBreak;

                            string footer = lineBreak + "You will be required to reallocate these nominated syringes with a Registered(scanned) or Generic Syringe on your system." + lineBreak +
                            "The Workflow will not run until this is done. If you no longer want to use a nominated syringe for the Task, " + lineBreak +
                            "set “Requires Serial No. Tool” to “No” in the Task settings.";

                            ShowRequiredRegisterdToolsWarning(ref AppGlobals.missingRegisteredTools, toolsHeader, footer, "Continue");
                        }
                    }

                    // Tool conformance expiry is skipped when loading for reports; an expired tool
                    // stops the load with HasToolConformanceExpiryError set.
                    if (!IsLoadingForReports)
                    {
                        if (!CheckToolConformance())
                        {
                            m_hasToolConformanceExpiry = true;
                            return;
                        }
                    }

                    // -1 means no vacuum manifold has been found yet; the first qualifying SPE
                    // task below sets it, and later ones leave it alone.
                    AppGlobals.vacManifoldDeckPosition = -1;

                    AppGlobals.loadedWorkflowHasSampleTableRelationships = this.Get_SampleTableRelationships().Count() > 0;

                    // This pass needs the deck groups and tasks both loaded, because each task is
                    // tied to the deck groups and its stored group indices are turned into display
                    // strings.
                    foreach (wfTaskGroup wfTaskGroup in m_taskGroups)
                    {
                        foreach (wfTaskBase task in wfTaskGroup.Tasks)
                        {
                            // determine how far this task is from the last task in this taskgroup
                            task.TasksInGroup = (wfTaskGroup.Tasks.Count - 1);

                            // determine how far this taskgroup is from the last taskgroup in this wf
                            task.TaskGroupsInWf = (m_taskGroups.Count - 1);

                            // refer all tasks to the wf deckgoups so that deckgroups can be 
                            // selected from the rack popup
                            task.DeckGroups = this.m_deckGroups;

                            // Adjust the variable values of older version workflows to
                            // acount for additional variables that have been introduced
                            task.AdjustVariables();

                            // The stored in/out deckgroup indices need to be updated to keep them 
                            // synchronized with the deckgroup list source
                            // (required when the the list has been sorted during load)
                            task.Variables.ReLoadFromVariablesBank(task);

                            // Update the deckgroup variables so that ToShortstring is
                            UpdateSettingsDeckGroups(task);

                            // *******************************************************
                            // Task specific workflow load settings
                            // *******************************************************
                            if ((task.BaseName == "µSPEed Elute") && task.Variables.Contains(EnumVarName.ELUTEVOLUME) && (Convert.ToInt32(task.Variables[EnumVarName.ELUTEVOLUME].Value) < 100))
                                CommandBase.SetDeckGroupList(task.ToolClassID, DeckGroups);

                            // determine from the tasks assigned deckgroups 
                            // Specifically, is there an input deckgroup? 
                            // and is it a vacuum manifold?
                            if (task.OutputDeckGroup != null && (task.BaseName.Contains("Vortex Mix") || (task.Variables.Contains(EnumVarName.SECONDARY_USERTASK) && task.Variables[EnumVarName.SECONDARY_USERTASK].Value == "Vortex Mix")))
                            {
                                // Update AppGlobals
                                AppGlobals.VortexMixer.AddEntry(task.OutputDeckGroup.CurrentRack.Position, task.OutputDeckGroup.CurrentRack.ClassID);
                                AppGlobals.VortexMixer.Graphics.AddEntry(task.OutputDeckGroup.CurrentRack.Position);
                                AppGlobals.VortexMixer.workflowRequiresVortexMixer = true;

                                // Update simulated Serial Number if we are in demo mode
                                if (Mode.IsDemo)
                                {
                                    string posStr = task.OutputDeckGroup.CurrentRack.Position.ToString();
                                    // The demo serial puts "00" before two-digit positions and
                                    // "000" before any other length, then the class ID: position
                                    // 12 with class C gives "0012C", and position 5 gives "0005C".
                                    AppGlobals.VortexMixer.AddSerial((posStr.Length == 2 ? "00" : "000") + posStr + task.OutputDeckGroup.CurrentRack.ClassID, task.OutputDeckGroup.CurrentRack.Position);
                                }
                            }
                            else if (task.InputDeckGroup != null)
                            {
                                // The name must contain "SPE" followed by a space, and the input
                                // group's rack must be of VAC type.
                                if (task.BaseName.Contains("SPE ") && task.InputDeckGroup.CurrentRack.IsType("VAC"))
                                {
                                    int thisVacPosition = task.InputDeckGroup.CurrentRack.Position;
                                    if (AppGlobals.vacManifoldDeckPosition == -1)
                                    {
                                        AppGlobals.vacManifoldDeckPosition = thisVacPosition;
                                    }
                                }
                            }
                        }
                    }
                }
                else if (options == wfLoadOptions.GetWfData)
                {
                    // A data-only load reads the tasks without racks or deck groups, so none of
                    // the task linking above happens.
                    m_taskGroups.Load(root, options);
                }

                float fVersion = 0;
                try
                {
                    // The header Version text is parsed to a float for the update check below.
                    fVersion = (new eVal(Version).ToFloat());
                }
                catch (Exception ex)
                {
                    SysDebug.WriteException("Load() Exception:\n" + ex.Message);
                                        fVersion = (new eVal(Version).ToFloat());

                }

                // Below 1.2, racks whose height and volume are both still -1 are filled in from
                // the deck group tube volumes.
                if (fVersion < 1.2f) // Do between 1.1 and 1.2 as there was no used changes from 1.0 - 1.1
                    DoUpdateCheck();

                // Reached only when loading ran to the end, so the freshly loaded workflow counts
                // as unchanged.
                this.HasChanges = false;

            }
            catch (Exception ex)
            {
                // Any failure, including XML parse errors and FormatException from numeric fields,
                // is turned into LoadError and HasLoadErrors instead of being thrown.
                Console.WriteLine(ex.Message);
                LoadError = ex.Message;

                HasLoadErrors = true;
            }
        }

        /// <summary>
        /// Shows the missing registered tools in a three-column table and returns the button text
        /// the user clicked; for a workflow whose name contains "Vortex Mix" nothing is shown and
        /// "" is returned. Each entry is split on '|' into name, part number and serial, so it
        /// needs at least two '|' characters or the indexing throws.
        /// </summary>
        public string ShowRequiredRegisterdToolsWarning(ref List<string> missing_Registered_Tools, string msg, string footer, string buttons)
        {
            string dialogReply = "";

            if (!Name.Contains("Vortex Mix"))
            {
                System.Data.DataTable SerialsTbl = new System.Data.DataTable();
                System.Data.DataColumn col1 = new System.Data.DataColumn("Tool Name");
                System.Data.DataColumn col2 = new System.Data.DataColumn("Part Number");
                System.Data.DataColumn col3 = new System.Data.DataColumn("Serial");
                SerialsTbl.Columns.Add(col1);
                SerialsTbl.Columns.Add(col2);
                SerialsTbl.Columns.Add(col3);

                string[] missingToolsArr = missing_Registered_Tools.ToArray();
                for (int j = 0, l = missingToolsArr.Count(); j != l; j++)
                {
                    // Each entry is split three times, once for each column.
                    SerialsTbl.Rows.Add(new object[] { missingToolsArr[j].Split('|')[0], missingToolsArr[j].Split('|')[1], missingToolsArr[j].Split('|')[2] });
                }

                dialogReply = Helpers.ShowMessage(msg, buttons, true, null, "", -1, -1, true, true, 0, SerialsTbl, footer);

                // Set whatever the user answered, so later tool loading replaces every tool.
                TaskData.ToolLoad.ReplaceAllTools = true;

            }
            return dialogReply;
        }

        /// <summary>
        /// Runs only when the last-edited version is known and below the cutoff. For deck groups on
        /// racks of class "0052", it records which positions each rack already uses, then moves
        /// each group that sits on a single rack down by one position when the new start is free
        /// and in range. Groups are handled in rising start order so that a lower group frees a
        /// slot before the next group needs it.
        /// </summary>
        private wfDeckGroups DoSPEmxRackDeckGroupShifting(wfDeckGroups deckGroups)
        {
            //Note: Files with version earlier than 1.4.6 has wrong sequence of deck for the µSPEmx rack and FilterAccessory
            //This code block will revert the deck index of those mentioned racks
            //This will happen only once.

            if (!string.IsNullOrEmpty(m_softVerLastEditedIn) && (AppGlobals.SPEMX_RACKPOSITION_CUTOFF_VERSION.CompareTo(new Version(m_softVerLastEditedIn)) > 0))
            {
                //list of positions for the decks, end position is included
                Dictionary<int, List<int>> rackPosMatDictionary = new Dictionary<int, List<int>>();

                //group per time rack has been used in workflow, a rack can be ever longer used if looped
                Dictionary<int, List<wfDeckGroup>> spemxDeckgroupDictionary = new Dictionary<int, List<wfDeckGroup>>();
                // Each non-null group's CurrentRack is read, so every group in the collection must
                // have a current rack.
                foreach (wfDeckGroup dg in deckGroups)
                {
                    if ((dg != null) && (dg.CurrentRack.ClassID == "0052"))
                    {
                        if (!rackPosMatDictionary.ContainsKey(dg.StartRack))
                        {
                            rackPosMatDictionary[dg.StartRack] = new List<int>();
                        }

                        if (!spemxDeckgroupDictionary.ContainsKey(dg.StartRack))
                        {
                            spemxDeckgroupDictionary[dg.StartRack] = new List<wfDeckGroup>();
                        }

                        spemxDeckgroupDictionary[dg.StartRack].Add(dg);
                        int startPos, endPos;
                        // A single-rack group records its own start to end positions inclusive; a
                        // group on 3 from 2 to 5 records 2, 3, 4 and 5 against rack 3.
                        if (dg.StartRack == dg.EndRack)
                        {
                            startPos = dg.StartPos;
                            endPos = dg.EndPos;
                            for (int i = startPos; i <= endPos; i++)
                            {
                                rackPosMatDictionary[dg.StartRack].Add(i);
                            }
                        }
                        else
                        {
                            // A group spanning racks records start position to MaxObjects on its
                            // first rack, 0 to MaxObjects on middle racks and 0 to the end
                            // position on its last rack; such groups are later only clamped, never
                            // shifted.
                            for (int i = dg.StartRack; i <= dg.EndRack; i++)
                            {
                                //if the dictionary does not have the key, add it
                                if (!rackPosMatDictionary.ContainsKey(i))
                                {
                                    rackPosMatDictionary[i] = new List<int>();
                                }

                                //are we dealing with starting rack, ending rack or middle rack
                                if (i == dg.StartRack)
                                {
                                    startPos = dg.StartPos;
                                }
                                else
                                {
                                    startPos = 0;
                                }

                                if (i == dg.EndRack)
                                {
                                    endPos = dg.EndPos;
                                }
                                else
                                {
                                    endPos = dg.CurrentRack.MaxObjects;
                                }
                                //add the index in the dictionary
                                for (int j = startPos; j <= endPos; j++)
                                {
                                    rackPosMatDictionary[i].Add(j);
                                }

                            }
                        }

                    }
                }

                //for each group, sort the deckgroups by start position
                var keyList = spemxDeckgroupDictionary.Keys.ToList();
                foreach (int rack in keyList)
                {
                    // Sorting by start matters: for groups A at 1 to 2 and B at 3 to 4, A moves
                    // first to 0 to 1 and frees 2, so B can then move to 2 to 3; in the other
                    // order, B would find 2 still taken.
                    spemxDeckgroupDictionary[rack].Sort((x, y) => x.StartPos.CompareTo(y.StartPos));
                }

                //for each group, check deckgroups and modify them
                foreach (int rack in keyList)
                {
                    //get the deckgroups in each dictionary, modifying them on the fly
                    List<wfDeckGroup> list = spemxDeckgroupDictionary[rack];
                    foreach (wfDeckGroup deckGroup in list)
                    {
                        //If the deckgroup is on the same rack, remove the number from the dictionary and change the start and end postion for the deckgroup
                        if (deckGroup.StartRack == deckGroup.EndRack)
                        {
                            int startPos = deckGroup.StartPos - 1;
                            int endPos = deckGroup.EndPos - 1;

                            // The shift needs the new start to be free on that rack and both new
                            // ends to lie within 0 and MaxObjects, with start not after end;
                            // afterwards the new start is marked used and the old end (new end
                            // plus one) is released.
                            if (!rackPosMatDictionary[deckGroup.StartRack].Contains(startPos) && startPos <= endPos && startPos >= 0 && endPos >= 0 && startPos <= deckGroup.CurrentRack.MaxObjects && endPos <= deckGroup.CurrentRack.MaxObjects)
                            {
                                deckGroup.StartPos = startPos;
                                deckGroup.EndPos = endPos;
                                rackPosMatDictionary[deckGroup.StartRack].Add(deckGroup.StartPos);
                                rackPosMatDictionary[deckGroup.StartRack].Remove((deckGroup.EndPos + 1));
                            }
                        }
                        
                       //sanity check, any new position start greater than end, make it same or lesser than end 
                       if (deckGroup.StartPos > deckGroup.EndPos && deckGroup.StartRack == deckGroup.EndRack)
                            deckGroup.StartPos = deckGroup.EndPos;

                        //Correct index values if out of bounds
                        if (deckGroup.StartPos < 0) deckGroup.StartPos = 0;
                        // Positions are clamped into the range 0 to MaxObjects for every collected
                        // group, shifted or not.
                        if (deckGroup.EndPos < 0) deckGroup.EndPos = 0;
                        if (deckGroup.StartPos > deckGroup.CurrentRack.MaxObjects) deckGroup.StartPos = deckGroup.CurrentRack.MaxObjects;
                        if (deckGroup.EndPos > deckGroup.CurrentRack.MaxObjects) deckGroup.EndPos = deckGroup.CurrentRack.MaxObjects;

                    }
                }

                //transfer the type of group to a flat list
                var deckGroupsToConvert = spemxDeckgroupDictionary.Values.SelectMany(list => list).ToList();

                //Go to original deck groups ad replace them with the updated deckgroups
                foreach (wfDeckGroup dg in deckGroups)
                {
                    if (dg != null)
                    {
                        // Updated positions are copied onto the groups of the collection by
                        // matching GroupIndex, and the first match wins.
                        wfDeckGroup updatedDeckGroup = deckGroupsToConvert.FirstOrDefault(o => o.GroupIndex == dg.GroupIndex);
                        if (updatedDeckGroup != null)
                        {
                            dg.StartPos = updatedDeckGroup.StartPos;
                            dg.EndPos = updatedDeckGroup.EndPos;
                        }

                    }
                }
            }

            return deckGroups;
        }

        /// <summary>
        /// Wraps WFRacks.Load so that a failure gives false with the message in LoadError instead
        /// of an exception.
        /// </summary>
        private bool wfRacksLoad(XmlElement root, wfLoadOptions options)
        {
            bool success = true;
            string loadError = "";
            try
            {
                WFRacks.Load(root, options);
            }
            catch (Exception ex)
            {
                loadError = ex.Message;
            }

            if (loadError != "")
            {
                LoadError = loadError;

                success = false;
            }

            return success;
        }

        /// <summary>
        /// Check if syringes used in this workflow have been expired
        /// </summary>
        /// <returns>Returns false when at least one tool has expired</returns>
        private bool CheckToolConformance()
        {
            if (!Authority.IsAuthorised((EnumPermission)(int)EnumSpecialPermission.Tool_CFM_Expiry))
                return true;

            List<string> allTools = new List<string>();

            // Put all tools into one list in order to query database
            foreach (wfTaskGroup wfTaskGroup in m_taskGroups)
            {
                foreach (wfTaskBase task in wfTaskGroup.Tasks)
                {
                    // Empty serial numbers and those containing '#' are not looked up.
                    if (task.wf_ToolSNo != "" && !task.wf_ToolSNo.Contains("#"))
                        allTools.Add(task.wf_ToolSNo);
                }
            }

            // Query database for tools and check their conformance time
            DbTool dbTool = null;
            // Expiry is stored as ticks; 0 means no expiry, and an expiry at or before now counts
            // as expired.
            DateTime now = DateTime.Now;
            string expiredTools = "";
            int expiredNo = 0;

            for (int i = 0; i < allTools.Count; i++)
            {
                dbTool = SysData.UofW.Tools.GetSingle(allTools[i]);

                // A tool name already in the text is not added again, so a syringe used by several
                // tasks is counted once.
                if (dbTool != null && dbTool.ConformanceExpiry > 0L && now.Ticks >= dbTool.ConformanceExpiry && !expiredTools.Contains(dbTool.Name))
                {
                    //format: Syringe 800, Serial Number: S000800
                    expiredTools += dbTool.Name + Environment.NewLine;
                    expiredNo++;
                }
            }

            if (expiredNo > 0)
            {
                // The wording follows the count: one tool gives "Tool has expired ... needs ...
                // before being used again", and two or more give "Tools have expired ... need ...
                // before they can be used again"; commas are removed from the tool list.
                string msg = string.Format("TOOL CONFORMANCE{2}{2}The following Tool{0} {1} expired:{2}{2}{3}{2}The Tool{0} above need{4} to be checked for conformance and calibration before {5} used again.",
                    expiredNo > 1 ? "s" : "", expiredNo > 1 ? "have" : "has", Environment.NewLine, expiredTools = expiredTools.Replace(",", ""), expiredNo > 1 ? "" : "s", expiredNo > 1 ? "they can be" : "being");

                // The trailing ",OK" supplies the button for the message, and the method then
                // returns false to stop the load.
                wfRack.FireCommandWithMultiThreadCheck(EnumGraphicCommandID.ShowMessage, msg + string.Format(",OK"));

                return false;
            }

            return true;
        }

        public bool LoggedInUserIsAbleToRegisterResources()
        {
            // Only passes back the authorisation check for registering scanned resources.
            bool RegScannedUserCanRegisterResources = Authority.IsAuthorised((EnumPermission)(int)EnumSpecialPermission.CanRegisterScannedResources);

            return RegScannedUserCanRegisterResources;
        }

        /// <summary>
        /// For each deck-group combo variable whose value contains ':', the integer after the first
        /// ':' is taken as a deck group index, and the value is replaced with that group's short
        /// string, or "*" when the slot is null. For a value "x:3" that is
        /// DeckGroups[3].ToShortString(). Text that is not numeric, or an index past the end,
        /// throws.
        /// </summary>
        public void UpdateSettingsDeckGroups(wfTaskBase task)
        {
            foreach (wfTaskVariable taskVariable in task.Variables)
            {
                //This is a very similar function as CommandHelpers.GetDeckgroupIndexFromVariable when extracting index of wfdeckgroup list
                //It's not replacing direct use of startrack, startpos, endrack, endpos of wfdeckgroup in wfTask because will break or alter current workflow 
                //and that approach will be discussed and if needed, techno debt will be made
                if (taskVariable.DataType == EnumDataType.DeckGroupCombo && taskVariable.Value.Contains(":"))
                {
                    int index = int.Parse(taskVariable.Value.Split(':')[1]);
                    wfDeckGroup dg = DeckGroups[index];
                    if (dg != null)
                        taskVariable.Value = dg.ToShortString();
                    else
                        taskVariable.Value = "*";
                }
            }
        }

        /// <summary>
        /// Fills missing rack data: a rack with both DefaultObjHeight and MaxTubeVolume at -1 gets
        /// the largest tube volume set in its deck groups. Its height then comes from the volume
        /// range, or from the class minimum height when the class has no range. Racks whose groups
        /// set no volume stay at -1. It always returns true.
        /// </summary>
        private bool DoUpdateCheck()
        {
            foreach (wfRack rack in WFRacks)
            {
                if (rack != null)
                {
                    if (rack.DefaultObjHeight == -1 && rack.MaxTubeVolume == -1)
                    {
                        float maxVolume = GetMaxRackVolume(rack);
                        if (maxVolume > 0)
                        {
                            DbRackClass rackClass = SysData.UofW.RackClasses.GetSingle(rack.ClassID);
                            rack.MaxTubeVolume = maxVolume;
                            rack.DefaultObjHeight = rackClass.HasVolumeRange ? rackClass.GetHeightByVolume(maxVolume) : rackClass.DefaultObjHeight_Min;
                        }
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Returns the largest SetTubeVolume over the deck objects of every deck group that spans
        /// the rack's position, or 0 when none. On the group's start rack it scans from StartPos to
        /// the class MaxObjects minus one, on its end rack from 0 to EndPos, and on middle racks
        /// all objects; the break stops after the matching rack in each group.
        /// </summary>
        private float GetMaxRackVolume(wfRack rack)
        {
            float retval = 0;
            foreach (wfDeckGroup dg in DeckGroups)
            {
                if (dg == null)
                    continue;
                for (int i = dg.StartRack; i <= dg.EndRack; i++)
                {
                    if (i == rack.Position)
                    {
                        if (i == dg.StartRack)
                        {
                            for (int j = dg.StartPos; j < SysData.UofW.RackClasses.GetSingle(rack.ClassID).MaxObjects; j++)
                            {
                                if (dg.DeckObjects[j].SetTubeVolume > retval)
                                {
                                    retval = dg.DeckObjects[j].SetTubeVolume;
                                }
                            }
                            break;
                        }
                        else if (i == dg.EndRack)
                        {
                            for (int j = 0; j <= dg.EndPos; j++)
                            {
                                if (dg.DeckObjects[j].SetTubeVolume > retval)
                                {
                                    retval = dg.DeckObjects[j].SetTubeVolume;
                                }
                            }
                            break;
                        }
                        else
                        {
                            for (int j = 0; j < SysData.UofW.RackClasses.GetSingle(rack.ClassID).MaxObjects; j++)
                            {
                                if (dg.DeckObjects[j].SetTubeVolume > retval)
                                {
                                    retval = dg.DeckObjects[j].SetTubeVolume;
                                }
                            }
                            break;
                        }
                    }
                }
            }
            return retval;
        }

        /// <summary>
        /// Serialises into memory with the new-workflow and run-file flags both false, so the
        /// stored created-in version is written.
        /// </summary>
        public byte[] GetWorkflowInByteArray()
        {
            byte[] fileInByteArray;
            using (var memoryStream = new System.IO.MemoryStream())
            {

                // ToArray below still works after the writer closes, because MemoryStream.ToArray
                // can be read from a closed stream.
                SaveToXMLStream(memoryStream, false, false);

                fileInByteArray = memoryStream.ToArray();
            }
            return fileInByteArray;
        }

        public void SaveAsXml(string fileName)
        {
            FileInfo fileInfo = new FileInfo(fileName);
            SaveAsXml(fileInfo);
        }

        /// <summary>
        /// Picks the created-in version rule from the file state: an existing file is deleted and
        /// keeps its stored version; a missing file at any path other than the run file counts as
        /// new and gets the current software version; a missing run file keeps the stored value.
        /// </summary>
        public void SaveAsXml(FileInfo fileInfo)
        {
            bool newWorkflow = false;
            bool isRunFile = false;

            // The directory is ensured before the old file is deleted and a new one created.
            fileInfo.CheckDirectoryExists();

            if (fileInfo.Exists) fileInfo.Delete();
            else if (fileInfo.FullName != daltaRaSpecialFolders.RunFilePath) newWorkflow = true;
            else isRunFile = true;

            FileStream fileStream = new FileStream(fileInfo.FullName, FileMode.Create);
            SaveToXMLStream(fileStream, newWorkflow, isRunFile);
            if (fileStream != null)
                fileStream.Close();
        }

        /// <summary>
        /// Writes a Workflow element with a Header, then the rack list, the sample table, the deck
        /// groups and the task groups, in the order LoadFromXMLStream expects. Any exception is
        /// rethrown to the caller. SoftwareVersionLastEditedIn always gets the running software
        /// version, so a later load skips the rack shifting once the cutoff is passed.
        /// </summary>
        public void SaveToXMLStream(Stream stream, bool newWorkflow = false, bool isRunFile = false)
        {
            try
            {
                // Wrap a XmlTextWriter around the stream.
                T4XmlTextWriter xmlW = new T4XmlTextWriter(stream);

                // Use indenting for readability.
                xmlW.Formatting = Formatting.Indented;

                // Write the XML declaration.
                xmlW.WriteStartDocument(true);
                xmlW.WriteStartElement("Workflow");
                xmlW.WriteStartElement("Header");

                xmlW.Write("WorkflowID", m_workflowID);
                xmlW.Write("Name", m_name);
                xmlW.Write("CreatedDate", m_createdDate);
                xmlW.Write("Timezone", m_timezone);
                xmlW.Write("CreatedBy", m_createdBy);
                xmlW.Write("ModifiedDate", m_modifiedDate);
                xmlW.Write("ModifiedBy", m_modifiedBy);
                xmlW.Write("Status", m_status);
                xmlW.Write("HasErrors", m_hasErrors);
                xmlW.Write("HasWarnings", m_hasWarnings);
                xmlW.Write("Version", m_version);
                xmlW.Write("Description", m_description);

                xmlW.Write("SoftwareVersionLastEditedIn", AppGlobals.softwareVersionNumber);
                // A new workflow is stamped with the current version; any other save writes the
                // stored created-in version, or empty when none is known.
                if (newWorkflow) xmlW.Write("SoftwareVersionCreatedIn", AppGlobals.softwareVersionNumber);
                else if (!isRunFile) xmlW.Write("SoftwareVersionCreatedIn", m_softVerCreatedIn);
                else if (m_softVerCreatedIn.Length > 0) xmlW.Write("SoftwareVersionCreatedIn", m_softVerCreatedIn);
                else xmlW.Write("SoftwareVersionCreatedIn", "");

                xmlW.WriteEndElement();

                // Only the non-null racks are written, taken from WFRacks_List rather than the
                // position-indexed WFRacks.
                WFRacks_List.Save(xmlW);
                SaveSampleTableRelationships(xmlW);
                DeckGroups.Save(xmlW);
                TaskGroups.Save(xmlW);

                xmlW.WriteEndElement();
                xmlW.Close();
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// For a deck group whose start rack has MaxTubeVolume 0, it chooses a volume and height
        /// from the rack class. It then raises MaxTubeVolume on every rack the group spans up to
        /// that volume, and sets their default object height. The backward-compatibility message is
        /// shown at most once per deck group, and only when a rack already had a nonzero maximum.
        /// WFRacks must hold a rack at each spanned position.
        /// </summary>
        public void Check_MaxTubeVolume()
        {
            float height = 0;
            float volume = 0;


            foreach (wfDeckGroup dg in DeckGroups)
            {
                if (dg != null)
                {
                    if (WFRacks[dg.StartRack].MaxTubeVolume == 0)
                    {
                        DbRackClass rack = SysData.UofW.RackClasses.GetSingle(WFRacks[dg.StartRack].ClassID);

                        if (rack.HasVolumeRange)
                        {
                            // The volume ends as the largest of the group's set volume and every
                            // compatible volume: a set volume of 3 with compatible volumes 2, 5
                            // and 10 gives 10.
                            List<float> compatibleVolumes = rack.CompatibleTubeVolumes();
                            volume = dg.DeckObjects.MaxTubeSetVolume;
                            foreach (float val in compatibleVolumes)
                            {
                                if (volume < val) volume = val;
                            }
                            height = rack.GetHeightByVolume(volume);
                        }
                        else
                        {
                            // Without a volume range, the class minimum volume and minimum object
                            // height are used.
                            volume = rack.MinVolume;
                            height = rack.DefaultObjHeight_Min;
                        }

                    }

                    bool warningdisplayed = false;
                    if (volume > 0)
                    {
                        for (int r = dg.StartRack; r <= dg.EndRack; r++)
                        {
                            if (volume > WFRacks[r].MaxTubeVolume)
                            {
                                if (WFRacks[r].MaxTubeVolume != 0 && !warningdisplayed)
                                {
                                    wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowMessage, string.Format("For backward compatibility some of the tube heights have been modified and could effect the workflow validation{0}The workflow should be checked and edited as required", Environment.NewLine));
                                    warningdisplayed = true;
                                }

                                WFRacks[r].MaxTubeVolume = volume;
                            }

                            WFRacks[r].DefaultObjHeight = height;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Whether the reset is skipped depends on the runningRestore field. Otherwise each deck
        /// group's validation count, previous-use flags and deck objects are reset, and the static
        /// CommandBase match flags are cleared.
        /// </summary>
        public void ResetDeckGroups(bool runningWfRestore)
        {
            // dont run reset logic when we are loading a wf being sent to the failed queue as reload of the wf will bring up an error "readfile daltaRaFile.ToolsBank(cmd 55)
            // then an error caused by the bio reader dialog will alwyais pop up when the OK button is clicked (the cmd 54 ExecInteractiveWait4Response in DoInitWaterLine), this will then cause the demo to repeat(restart test )
            // after eventual fail.we still want to runningRestore to be set to true but we dont want to reset the deckgroups, thats all
            if (runningRestore) // if running the restore wf after a demo fail.. no reset required
                return;


            //this is new and to fix the issue of demo completeing only 1 time the very first run then it loses all the orange groups and fails always after that
            for (int i = 0; i < DeckGroups.Count; i++)
            {
                if (DeckGroups[i] != null)
                {
                    DeckGroups[i].ValidationCount = 0;
                    DeckGroups[i].GroupPrevUsed = false;
                    DeckGroups[i].GroupPrevDispensed = false;
                    DeckGroups[i].ResetDeckObjects();
                }
            }

            // These static flags are shared by every command, so clearing them here keeps matches
            // from an earlier run out of the next one.
            CommandBase.MatchedDispense = false;
            CommandBase.MatchedTubes = false;
            CommandBase.MatchedTaskGroup = false;
        }

        /// <summary>
        /// Returns a new flat list of every task, in task-group order and then task order within
        /// each group.
        /// </summary>
        public List<wfTaskBase> GetTaskList()
        {
            List<wfTaskBase> allTasks = new List<wfTaskBase>();
            allTasks.Clear();

            //Add all tasks from taskgroups
            //We don't need to iterate for all taskGroups to check for their own tasks as TaskGroups can't be empty
            //It is safeguard at UI, listbox won't allow to remove last item.
            for (int i = 0; i < m_taskGroups.Count; i++)
            {
                wfTaskGroup taskgroup = m_taskGroups[i];

                for (int j = 0; j < taskgroup.Tasks.Count; j++)
                {
                    wfTaskBase task = taskgroup.Tasks[j];
                    allTasks.Add(task);
                }
            }

            return allTasks;
        }

        public override string ToString()
        {
            // An empty or null name falls back to the type name from the base ToString.
            if (string.IsNullOrEmpty(m_name))
            {
                return base.ToString();
            }
            else
            {
                return m_name;
            }
        }

        public static wfWorkflow UpdateWFRestorePoints(wfWorkflow wf, WorkflowRecoveryObject failedWfRecoveryObject = null)
        {
            // Delegates fully to WFRunRestore.LoadRecoveryWF and returns the workflow it gives
            // back.
            return WFRunRestore.LoadRecoveryWF(wf, failedWfRecoveryObject);
        }

        /// <summary>
        /// The shared DeckData.gWFRacks list is created or emptied, then given 23 blank DbRack
        /// entries (indices 0 to 22), so that every deck and accessory position can be indexed
        /// directly. Accessories are then filled in only when asked.
        /// </summary>
        public void ResetWFRacks(bool preloadAccessories = false)
        {
            // Clear the DeviceBank
            if (DeckData.gWFRacks == null)
            {
                DeckData.gWFRacks = new List<DbRack>();
            }
            else
            {
                DeckData.gWFRacks.Clear();
            }

            for (int i = 0; i <= 22; i++)
            {
                DeckData.gWFRacks.Add(new DbRack());
            }

            if (preloadAccessories)
            {
                PreLoadAccessoriesToRacks();
            }
        }

        /// <summary>
        /// Each database accessory at positions 16 to 22 replaces its slot in DeckData.gWFRacks
        /// with a rack built from its class, with height values taken from the rack class.
        /// ResetWFRacks must run first so that all 23 slots exist.
        /// </summary>
        public void PreLoadAccessoriesToRacks()
        {

            List<DbAccessory> dbAccessories = SysData.UofW.Accessories.GetAll().ToList();
            for (int i = 0; i < dbAccessories.Count; i++)
            {
                // Accessories at 15 or below, or above 22, are ignored.
                if (dbAccessories[i].Position > 15 && dbAccessories[i].Position <= 22)
                {
                    int pos = dbAccessories[i].Position;
                    DeckData.gWFRacks[pos] = new DbRack();
                    DeckData.gWFRacks[pos] = DbRack.Create(dbAccessories[i].ClassID, pos, -1, true, false, pos);
                    DeckData.gWFRacks[pos].RackClass = dbAccessories[i].AccessoryClass.RackClass;
                    DeckData.gWFRacks[pos].Position = pos;
                    DeckData.gWFRacks[pos].DefaultObjectHeight = DeckData.gWFRacks[pos].RackClass.DefaultObjectHeight;
                    DeckData.gWFRacks[pos].ObjHeight = DeckData.gWFRacks[pos].DefaultObjectHeight;
                    DeckData.gWFRacks[pos].ClassID = dbAccessories[i].ClassID;
                }
            }
        }

        /// <summary>
        /// For a rack above position 15, it returns true when any accessory slot from 16 to 22
        /// holds the same class ID, even at a different position; racks at 15 or below always give
        /// false.
        /// </summary>
        public bool CheckAccessoriesLoaded(wfRack rack)
        {
            if (rack.Position > 15)
            {
                for (int i = 16; i <= 22; i++)
                {
                    if (DeckData.gWFRacks[i].ClassID == rack.ClassID)
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Rebuilds DeckData.gWFRacks and copies each deck rack (positions 0 to 15) into it with
        /// its class geometry, then marks used accessory slots. It collects every rack class that
        /// is unknown or whose accessory is not installed. If any is missing, it shows one message,
        /// offers to open accessory configuration, and returns false. An unknown class at a deck
        /// position instead returns false at once, with LoadError from RackClassLoadError.
        /// </summary>
        public bool LoadWFRackData()
        {
            ResetWFRacks(false);
            PreLoadAccessoriesToRacks();

            bool isAccessoriesMissing = false;
            string messageAboutMissingAccessories = "The current workflow requires the following accessories to be installed and configured:" + Environment.NewLine + Environment.NewLine;
            string missingAccessories = "";
            string additinalMessage = "Please install and configure the required accessories and re-open the workflow.";

            List<String> confirmedMissingAccessorieClassIds = new List<string>();
            foreach (wfRack rack in WFRacks)
            {
                if (rack != null)
                {
                    int pos = rack.Position;
                    string neededAccessoryClassID = string.Empty;

                    // A rack needs attention when its class is not registered or, above position
                    // 15, when no loaded accessory has its class.
                    if (!SysData.UofW.RackClasses.Contains(rack.ClassID) || (pos > 15 && !CheckAccessoriesLoaded(rack)))
                        neededAccessoryClassID = rack.ClassID;

                    //If the accessories are installed, setup those accessories in wf racks
                    if (pos > -1 && pos <= 15)
                    {
                        DbRack dbRack = DeckData.gWFRacks[pos];

                        dbRack.ClassID = rack.ClassID;
                        // A null class means the class ID is not registered; loading stops here
                        // before any later rack is copied.
                        dbRack.RackClass = SetRackClass(dbRack.ClassID);
                        if (dbRack.RackClass == null)
                        {
                            LoadError = wfRack.RackClassLoadError(dbRack.ClassID);
                            return false;
                        }

                        dbRack.Position = rack.Position;

                        //Setting isinstall as true is confirmed in WFRackModelPM class, so it is valid
                        dbRack.IsInstalled = true;
                        dbRack.InstalledSubTool = rack.InstalledSubTool;
                        dbRack.MaxTubeVolume = rack.MaxTubeVolume;
                        dbRack.DefaultObjectHeight = rack.DefaultObjHeight;
                        if (dbRack.RackClass.HasVolumeRange)
                        {
                            dbRack.IsTubeTypeSelected = true;
                        }

                        // The slot counts as used by the workflow only when the position-indexed
                        // rack exists, has a class ID and a valid position.
                        if (((WFRacks[pos] != null) && (WFRacks[pos].ClassID != string.Empty) && (WFRacks[pos].Position > -1)))
                        {
                            dbRack.IsUsedByWorkflow = true;
                        }
                        else
                        {
                            dbRack.IsUsedByWorkflow = false;
                        }

                        Rack_Info.Rack_Data rd = new Rack_Info.Rack_Data();
                        rd.ClassID = dbRack.RackClass.ClassID;
                        rd.Index = pos;
                        rd.Deck_pos = dbRack.Position;

                        rd.Mat_Span = dbRack.RackClass.MatSpan;
                        rd.LeftMargin = dbRack.RackClass.Outer_Margin(DbRackClass.pos.LEFT);
                        rd.RightMargin = dbRack.RackClass.Outer_Margin(DbRackClass.pos.RIGHT);
                        rd.LeftOverlap = dbRack.RackClass.Outer_Overlap(DbRackClass.pos.LEFT);
                        rd.RightOverlap = dbRack.RackClass.Outer_Overlap(DbRackClass.pos.RIGHT);
                        // A zero minimum or maximum object height in the class falls back to the
                        // class Height.
                        if (dbRack.RackClass.ObjHeight_Min == 0)
                            rd.MinObjHeight = dbRack.RackClass.Height;
                        else
                            rd.MinObjHeight = dbRack.RackClass.ObjHeight_Min;

                        if (dbRack.RackClass.ObjHeight_Max == 0)
                            rd.MaxObjHeight = dbRack.RackClass.Height;
                        else
                            rd.MaxObjHeight = dbRack.RackClass.ObjHeight_Max;

                        rd.ClassName = dbRack.RackClass.Name;

                        dbRack.RackData = rd;
                        rd = null;

                    }
                    //or make it available
                    else if (pos > -1 && pos > 15 && ((WFRacks[pos] != null) && (WFRacks[pos].ClassID != string.Empty) && (WFRacks[pos].Position > -1)))
                    {
                        DeckData.gWFRacks[pos].IsUsedByWorkflow = true;
                    }

                    // Each missing class ID is reported only once, however many racks use it.
                    if (neededAccessoryClassID != string.Empty && !confirmedMissingAccessorieClassIds.Contains(neededAccessoryClassID))
                    {
                        isAccessoriesMissing = true;
                        DbRackClass missingAccessory = SysData.UofW.RackClasses.GetSingle(rack.ClassID);
                        // An unregistered class is listed by its ID, a registered one by its name
                        // with commas removed.
                        if (missingAccessory == null) // AccessoryClasses somehow got messed up 
                            missingAccessories += string.Format("Accessory ID: {0}{1}", rack.ClassID, Environment.NewLine);
                        else
                            missingAccessories += string.Format("- {0}{1}", missingAccessory.Name.Replace(",", ""), Environment.NewLine);

                        confirmedMissingAccessorieClassIds.Add(neededAccessoryClassID);
                    }
                }
            }

            if (isAccessoriesMissing)
            {
                // The shared reply is cleared before the message fires, so only a reply given to
                // this message can match "CONFIGURE ACCESSORIES".
                Msg.dialogMessage = string.Empty;
                Msg.dialogReply = DialogResult.None;

                // The message text and the ",OK|Configure Accessories" button spec are joined into
                // LoadError, which is also what gets shown.
                LoadError = string.Format("{0}{1}", messageAboutMissingAccessories + missingAccessories + Environment.NewLine + additinalMessage, ",OK|Configure Accessories");

                //needs to fire event here to request accessories then exit
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowMessage, LoadError);
                if (Msg.dialogMessage == "Configure Accessories".ToUpper())
                {
                    // Opening accessory configuration needs permission; without it, a
                    // not-authorised message is shown instead.
                    if (Authority.IsAuthorised((EnumPermission)(int)EnumBasicPermission.ConfigureAccessories))
                    {
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.OpenConfigureAccessories);
                    }
                    else
                    {
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.ShowMessage, Authority.GetNotAuthorisedMessage("configure accessories") + ",OK");
                    }
                }
            }

            return !isAccessoriesMissing;
        }

        /// <summary>
        /// Builds one DbRack for each input rack that is in range (deck positions 0 to 15, or 16 to
        /// 22 when only accessories are wanted) and has a known class. Out-of-range and null racks
        /// get DbRack.CreateNull(j). A rack with an unknown class adds no entry. j counts every
        /// input item, so RackData.Index keeps the input list index.
        /// </summary>
        public List<DbRack> Convert_WfRacks_To_DBRacks(List<wfRack> racks, bool AccessoriesOnly = false)
        {
            //setup the up DBRack for wf
            DbRackClass rackClass = null;
            List<DbRack> TransferRacks = new List<DbRack>();

            //preloaded accessories
            DbRack tempRackClass = null;

            //define range that will read the racks
            int start = 0;
            int end = 15;
            if (AccessoriesOnly)
            {
                start = 16;
                end = 22;
            }

            int j = -1;
            foreach (wfRack wfrack in racks)
            {
                j++;
                //filter out only the accessories
                if (wfrack != null && wfrack.Position >= start && wfrack.Position <= end)
                {
                    rackClass = SetRackClass(wfrack.ClassID);

                    // Skipping here bypasses the Add below; no placeholder is added for this rack.
                    if (rackClass == null)
                    {
                        continue;
                    }

                    tempRackClass = new DbRack();

                    tempRackClass.Position = wfrack.Position;
                    tempRackClass.ClassID = wfrack.ClassID;
                    tempRackClass.IsInstalled = true;
                    tempRackClass.IsUsedByWorkflow = true;
                    tempRackClass.RackClass = rackClass;
                    tempRackClass.MaxTubeVolume = wfrack.MaxTubeVolume;
                    tempRackClass.DefaultObjectHeight = wfrack.DefaultObjHeight;

                    Rack_Info.Rack_Data rd = new Rack_Info.Rack_Data();
                    rd.ClassID = rackClass.ClassID;
                    rd.Index = j;
                    rd.Deck_pos = wfrack.Position;

                    rd.Mat_Span = rackClass.MatSpan;
                    rd.LeftMargin = rackClass.Outer_Margin(DbRackClass.pos.LEFT);
                    rd.RightMargin = rackClass.Outer_Margin(DbRackClass.pos.RIGHT);
                    rd.LeftOverlap = rackClass.Outer_Overlap(DbRackClass.pos.LEFT);
                    rd.RightOverlap = rackClass.Outer_Overlap(DbRackClass.pos.RIGHT);
                    if (rackClass.ObjHeight_Min == 0)
                        rd.MinObjHeight = rackClass.Height;
                    else
                        rd.MinObjHeight = rackClass.ObjHeight_Min;

                    if (rackClass.ObjHeight_Max == 0)
                        rd.MaxObjHeight = rackClass.Height;
                    else
                        rd.MaxObjHeight = rackClass.ObjHeight_Max;

                    rd.ClassName = rackClass.Name;

                    tempRackClass.RackData = rd;
                    rd = null;
                }
                else
                {
                    // The placeholder carries the input index, so positions outside the range
                    // remain in the output.
                    tempRackClass = DbRack.CreateNull(j);
                }

                TransferRacks.Add(tempRackClass);
                tempRackClass = null;
            }

            return TransferRacks;
        }

        //Details: following from findarack in findtubes module, it finds the current accessories used in the
        //wf and checks their classIDs against accessory bank to toggle the isInstalled field to true if exists or false if it does not
        //then use the default rack addition method wfracks.insertrack and wfracks.removerack to toggle accessories on and off
        private void CheckWFAccessory()
        {
            try
            {
                accessoriesToConfirmOnWFLoadMisMatch = "";
                bool accessoriesUsedInWf = false;
                // No accessory racks in the workflow means there is nothing to compare.
                for (int i = 16; i <= 22; i++)
                {
                    if (WFRacks[i] != null)
                    {
                        accessoriesUsedInWf = true;
                        break;
                    }
                }

                //Simple exit if no Accessories exist in the Workflow
                if (!accessoriesUsedInWf)
                    return;

                bool samePositions = false;
                int dgCount = DeckGroups.Count();
                for (int i = 0; i < dgCount; i++)
                {
                    if (DeckGroups[i] != null && DeckGroups[i].StartRack >= 16)
                    {
                        // A null slot on either side is read as "0000", so a missing rack compares
                        // as that class.
                        string deckClassID = DeckData.gWFRacks[DeckGroups[i].StartRack] != null ? DeckData.gWFRacks[DeckGroups[i].StartRack].ClassID : "0000";
                        string wfClassID = WFRacks[DeckGroups[i].StartRack] != null ? WFRacks[DeckGroups[i].StartRack].ClassID : "0000";
                        // samePositions is set true on the first class mismatch, and only then
                        // does the remapping below run.
                        if (deckClassID != wfClassID)
                        {
                            samePositions = true;
                            break;
                        }
                    }
                }

                //Exit if the accessories match.
                if (!samePositions)
                    return;

                wfRack[] newRacks = new wfRack[23];
                for (int i = 0; i < dgCount; i++)
                {

                    if (DeckGroups[i] != null && DeckGroups[i].StartRack >= 16)
                    {
                        wfDeckGroup deckGroup = DeckGroups[i];
                        // The workflow rack at the group's start must exist, or the ClassID read
                        // throws and is rethrown with the prefix.
                        wfRack rack = WFRacks[deckGroup.StartRack];

                        if (rack.ClassID != "0000")
                        {
                            // The installed accessory with this class must exist in the database;
                            // its position becomes both the start and end rack, so the group then
                            // covers one accessory rack.
                            int position = SysData.UofW.Accessories.GetSingleByClassID(rack.ClassID).Position;
                            deckGroup.StartRack = position;
                            deckGroup.EndRack = position;
                            deckGroup.CurrentRack = DeckData.gWFRacks[position];
                            deckGroup.CurrentRack.IsUsedByWorkflow = true;
                            // When several groups share a class, the first group's rack properties
                            // are the ones copied.
                            if (newRacks[position] == null)
                            {
                                newRacks[position] = new wfRack();
                                newRacks[position].Position = position;
                                newRacks[position].ClassID = rack.ClassID;
                                newRacks[position].DefaultObjHeight = rack.DefaultObjHeight;
                                newRacks[position].HasChanges = rack.HasChanges;
                                newRacks[position].Index = position;
                                newRacks[position].InstalledSubTool = rack.InstalledSubTool;
                                newRacks[position].IsUsed = rack.IsUsed;
                                newRacks[position].MaxTubeVolume = rack.MaxTubeVolume;
                            }
                        }
                    }
                }

                for (int i = 16; i <= 22; i++)
                {
                    WFRacks[i] = newRacks[i];
                    if (newRacks[i] != null)
                    {
                        // A comma follows every ID except the one in slot 22: racks in 16 and 18
                        // give "X,Y,", and racks in 18 and 22 give "X,Y".
                        accessoriesToConfirmOnWFLoadMisMatch += newRacks[i].ClassID + (i == 22 ? "" : ",");
                    }

                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Error -> CheckWFAccessory() Failed:\n{0}", ex.Message));
            }
        }

        /// <summary>
        /// Returns a dialog spec of the message, then ",OK|Configure Accessories," and then the
        /// header. It lists each database accessory whose class ID appears as a substring of
        /// wfAccessories, with its position plus one, so position 16 is shown as deck position 17.
        /// </summary>
        public string GetConfigurationMisMatchMessage(string wfAccessories)
        {
            string lineBreak = System.Environment.NewLine;

            string image = lineBreak + "WARNING" + lineBreak + lineBreak;
            image += "Current accessory positions do not match those saved in the workflow." + lineBreak + lineBreak;
            List<DbAccessory> dbAccessories = SysData.UofW.Accessories.GetAll().ToList();

            string text = "<── Ensure the following accessories are in the same positions as the image" + lineBreak + "shown to the left." + lineBreak;
            for (int i = 0; i < dbAccessories.Count(); i++)
            {
                if (wfAccessories.Contains(dbAccessories[i].ClassID))
                {
                    text += string.Format("{0}: deck position {1}{2}", GetAccessoryDescription(dbAccessories[i].ClassID), (dbAccessories[i].Position + 1), lineBreak);
                }
            }

            string msg = image + text + string.Format("{0}{0}{0}Press OK to confirm configuration matches the image OR Click Configure Accessories.", lineBreak);
            string header = "Accessory positions were different when the workflow was saved";
            string buttons = string.Format("{0},OK|Configure Accessories,{1}", msg, header);
            return buttons;
        }

        /// <summary>
        /// The listed class IDs map to display names; any other ID is returned unchanged.
        /// </summary>
        private string GetAccessoryDescription(string accID)
        {
            switch (accID)
            {
                case "7713":
                    return "10 Port Solvent Manifold";

                case "7716":
                    return "Probe Dispenser";

                case "7726":
                    return "Probe Dispenser Luer";

                case "7718":
                    return "Aspiration Needle Pickup Station";

                case "7719":
                    return "Disposal Station";

                case "7723":
                    return "4 Port Solvent Manifold - Needle Ports";

                case "7724":
                    return "4 Port Solvent Manifold - Luer Ports";

                case "7725":
                    return "4 Port Solvent Manifold - SPEed Ports";

                case "7717":
                    return "Vacuum Controller";

                case "7720":
                    return "Temperature Controller";
                default:
                    return accID;

            }
        }

        /// <summary>
        /// Only looks up the class and changes no state; it returns null for an unregistered ID,
        /// which callers use to detect unknown racks.
        /// </summary>
        public DbRackClass SetRackClass(string rackID)
        {
            if (SysData.UofW.RackClasses.Contains(rackID))
            {
                return SysData.UofW.RackClasses.GetSingle(rackID);
            }

            return null;
        }

        /// <summary>
        /// True when any other non-null deck group (GroupIndex not equal to deckId) spans
        /// rackPosition between its start and end racks inclusive; a group spanning 2 to 4 keeps
        /// rack 3 in use.
        /// </summary>
        public bool IsRackStillUsed(int deckId, int rackPosition)
        {
            foreach (wfDeckGroup deckGroup in m_deckGroups.Where(x => x != null && x.GroupIndex != deckId))
            {
                int deckStart = deckGroup.StartRack;
                int deckEnd = deckGroup.EndRack;

                if (rackPosition >= deckStart && rackPosition <= deckEnd)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Rebuilds the pairs from "in,out" strings, the same format Get_SampleTableRelationships
        /// produces; a null or empty list leaves none. Text after a second comma is ignored, and
        /// text that is not numeric throws from Convert.ToInt32.
        /// </summary>
        public void SetupSampleTableRelationships(List<string> rows)
        {
            ClearSampleTableRelationships();

            if (rows != null && rows.Count > 0)
            {
                m_sampleTableRelationships = new List<int[]>();
                int[] relationship = null;
                int rowc = rows.Count;
                for (int i = 0; i < rowc; i++)
                {
                    relationship = new int[2];
                    relationship[0] = Convert.ToInt32(rows[i].Split(',')[0]);
                    relationship[1] = Convert.ToInt32(rows[i].Split(',')[1]);
                    m_sampleTableRelationships.Add(relationship);
                    relationship = null;
                }
            }
        }

        public void ClearSampleTableRelationships()
        {
            m_sampleTableRelationships = null;
        }

        /// <summary>
        /// Nothing is written when there are no relationships; otherwise each pair becomes a
        /// Relationship element with InGroup and OutGroup.
        /// </summary>
        public void SaveSampleTableRelationships(T4XmlTextWriter xmlW)
        {
            if ((m_sampleTableRelationships != null) && (m_sampleTableRelationships.Count > 0))
            {


                int relationshipCount = m_sampleTableRelationships.Count;

                xmlW.WriteStartElement("SampleTable");
                for (int i = 0; i < relationshipCount; i++)
                {
                    xmlW.WriteStartElement("Relationship");
                    xmlW.Write("InGroup", m_sampleTableRelationships[i][0]);
                    xmlW.Write("OutGroup", m_sampleTableRelationships[i][1]);
                    xmlW.WriteEndElement();
                }
                xmlW.WriteEndElement();

            }
        }

        /// <summary>
        /// Relationships are read only when the EnableSampleTable setting is true; with it off they
        /// stay null, and a later save writes no SampleTable element. A child without InGroup or
        /// OutGroup reads "", Convert.ToInt32 throws, and LoadFromXMLStream records that as a load
        /// error.
        /// </summary>
        public void LoadSampleTableRelationships(XmlElement parent)
        {
            ClearSampleTableRelationships();

            if (SysData.UofW.Settings.GetSingle("EnableSampleTable").BoolValue)
            {
                XmlElement sampleTableElement = (XmlElement)parent.SelectSingleNode("SampleTable");
                if (sampleTableElement == null)
                    return;

                int relationshipc = sampleTableElement.ChildNodes.Count;
                int[] relationship = null;
                // The list is created before the loop, so a SampleTable element with no children
                // gives an empty list rather than null.
                m_sampleTableRelationships = new List<int[]>();
                for (int i = 0; i < relationshipc; i++)
                {

                    XmlNode sampleTable = sampleTableElement.ChildNodes[i];
                    relationship = new int[2];

                    relationship[0] = Convert.ToInt32(T4XmlTextReader.GetString((XmlElement)sampleTable, "InGroup", ""));
                    relationship[1] = Convert.ToInt32(T4XmlTextReader.GetString((XmlElement)sampleTable, "OutGroup", ""));
                    m_sampleTableRelationships.Add(relationship);
                    relationship = null;
                }
            }
        }

        /// <summary>
        /// Returns a new list of "in,out" strings, such as "2,5" for the pair [2, 5], or an empty
        /// list when none are set.
        /// </summary>
        public List<string> Get_SampleTableRelationships()
        {
            List<string> relationships = new List<string>();

            if (m_sampleTableRelationships != null)
            {
                for (int i = 0, l = m_sampleTableRelationships.Count; i != l; i++)
                {
                    relationships.Add(string.Format("{0},{1}", m_sampleTableRelationships[i][0], m_sampleTableRelationships[i][1]));
                }

            }

            return relationships;
        }
    }
}
