/*
 * Defines the data classes that hold the saved state of a workflow run so it can be resumed after
 * a failure. WorkflowRecoveryObject is the root. It holds a run state, a WorkflowRecoveryDetails
 * record, task groups and deck groups. The details record keeps the workflow name, run id, record
 * number and three position indexes. Each task group lists tasks with completion flags and
 * variable name/value pairs. Each deck group lists deck objects with found, used, dispensed and
 * volume values. The lower-case wf* classes form a lighter parallel shape built from
 * auto-properties. No class holds logic, so keeping the indexes and lists consistent is left to
 * the code that fills them.
 */
using System;
using System.Collections.Generic;

using static daltaRa.Common.WF_RUN_TIME;
using daltaRa.Common;
using daltaRa.Sampler;

namespace daltaRa.Commands
{
    /// <summary>
    /// This class holds only the state enum used by WorkflowRecoveryObject.
    /// </summary>
    public class WorkflowRunFailureRecovery
    {
        /// <summary>
        /// Unknown is the value a new WorkflowRecoveryObject starts with.
        /// </summary>
        public enum EnumWorkflowState
        {
            Complete,
            Failed,
            Running,
            Unknown,
        }
    }
	public class wfRecoveryWorkflow
	{
// ReSharper disable InconsistentNaming
		public string Name { get; set; }
		/// <summary>
		/// These auto-properties start at 0, unlike the -1 defaults in WorkflowRecoveryDetails.
		/// </summary>
		public int activeTaskgroup { get; set; }
        public int activeTask { get; set; }
		public List<wfRecoveryTaskGroup> TaskGroups { get; set; }
		public List<wfDeckGroup> DeckGroups { get; set; }
// ReSharper restore InconsistentNaming
	}

	public class wfRecoveryTaskGroup
	{
		public List<wfRecoveryTaskBase> Tasks { get; set; }
	}
    /// <summary>
    /// Has the same shape as WorkflowRecoveryTask: Completed, TaskNo, GroupNo and ObjCompleted line
    /// up with TaskCompleted, TaskIndex, TaskGroupIndex and TaskObjectCompleted. Here the numbers
    /// start at 0 rather than -1.
    /// </summary>
    public class wfRecoveryTaskBase
    {
        // ReSharper disable InconsistentNaming
        public bool Completed { get; set; }
        public int TaskNo { get; set; }
        public int GroupNo { get; set; }
        /// <summary>
        /// This is an int count or index, not a completion flag.
        /// </summary>
        public int ObjCompleted { get; set; }
        // ReSharper restore InconsistentNaming
    }

    	#region Class WorkflowRecoveryObject
	/// <summary>
	/// The internal recovery object that is saved as it doesn't lend it's self to XML serialisation very neatly.
	///</summary>	
	public class WorkflowRecoveryObject
	{
		private WorkflowRecoveryDetails m_workflowDetails;
		/// <summary>
		/// Both lists stay null until they are assigned, so a caller must set them before adding
		/// items.
		/// </summary>
		private List<WorkflowRecoveryTaskGroup> m_workflowTaskGroups;
		private List<WorkflowRecoveryDeckGroup> m_workflowDeckGroups;
		/// <summary>
		/// A new object starts as Unknown until a run state is assigned.
		/// </summary>
		private WorkflowRunFailureRecovery.EnumWorkflowState m_workflowRunState = WorkflowRunFailureRecovery.EnumWorkflowState.Unknown;

		public WorkflowRunFailureRecovery.EnumWorkflowState WorkflowRunState
		{
			get
			{
				return m_workflowRunState;
			}
			set
			{
				m_workflowRunState = value;
			}
		}
		public WorkflowRecoveryDetails WorkflowDetails
		{
			get
			{
				return m_workflowDetails;
			}
			set
			{
				m_workflowDetails = value;
			}
		}
		public List<WorkflowRecoveryTaskGroup> TaskGroups
		{
			get
			{
				return m_workflowTaskGroups;
			}
			set
			{
				m_workflowTaskGroups = value;
			}
		}
		public List<WorkflowRecoveryDeckGroup> DeckGroups
		{
			get
			{
				return m_workflowDeckGroups;
			}
			set
			{
				m_workflowDeckGroups = value;
			}
		}
	}
	#endregion

	#region Class WorkflowRecoveryDeckGroup
	///<summary>
	///
	/// WorkflowRecoveryDeckGroup Data Object
	/// Description : WorkflowRecoveryDeckGroup
	/// 
	///</summary>	
	public class WorkflowRecoveryDeckGroup
	{
		#region Attributes 
		/// <summary>
		/// Every index starts at -1, so a group that was never positioned can be told apart from
		/// one at index 0.
		/// </summary>
		private bool m_previouslyUsed = false;
		private int m_currentObjectIndex = -1;
		private int m_currentRackIndex = -1;
		private int m_currentPosIndex = -1;
		private int m_deckGroupIndex = -1;
		/// <summary>
		/// Starts false and is only changed through AllowSetNextObj.
		/// </summary>
		private bool m_allowSetNextObj = false;
		/// <summary>
		/// Stays null until it is assigned, like the lists in WorkflowRecoveryObject.
		/// </summary>
		private List<WorkflowRecoveryDeckObject> m_deckObjects;

		#endregion //Attributes

		#region Attributes Accessors
		public bool PreviouslyUsed
		{
			get
			{
				return m_previouslyUsed;
			}
			set
			{
				m_previouslyUsed = value;
			}
		}
		public int CurrentObjectIndex
		{
			get
			{
				return m_currentObjectIndex;
			}
			set
			{
				m_currentObjectIndex = value;
			}
		}
		public int CurrentRackIndex
		{
			get
			{
				return m_currentRackIndex;
			}
			set
			{
				m_currentRackIndex = value;
			}
		}
		public int CurrentPosIndex
		{
			get
			{
				return m_currentPosIndex;
			}
			set
			{
				m_currentPosIndex = value;
			}
		}
		public int DeckGroupIndex
		{
			get
			{
				return m_deckGroupIndex;
			}
			set
			{
				m_deckGroupIndex = value;
			}
		}
		public bool AllowSetNextObj
		{
			get
			{
				return m_allowSetNextObj;
			}
			set
			{
				m_allowSetNextObj = value;
			}
		}
		public List<WorkflowRecoveryDeckObject> DeckObjects
		{
			get
			{
				return m_deckObjects;
			}
			set
			{
				m_deckObjects = value;
			}
		}
		#endregion //Attributes Accessors
	}
	#endregion

	#region Class WorkflowRecoveryDeckObject
	///<summary>
	///
	/// WorkflowRecoveryDeckObject Data Object
	/// Description : WorkflowRecoveryDeckObject
	/// 
	///</summary>	
	public class WorkflowRecoveryDeckObject
	{
		#region Attributes 
		/// <summary>
		/// Starts at -1 until the object is matched to a deck position.
		/// </summary>
		private int m_objectIndex = -1;
		/// <summary>
		/// Found and Used hold their enum's zero value until they are set.
		/// </summary>
		private wfObj.EnumObjFound m_found;
		private DeckGroups.EnumObjUsed m_used;
		private bool m_dispensed;
		/// <summary>
		/// Starting at -1 lets a stored volume of 0 be told apart from a volume that was never
		/// recorded.
		/// </summary>
		private float m_volume = -1;

		#endregion //Attributes

		#region Attributes Accessors
		public int ObjectIndex
		{
			get
			{
				return m_objectIndex;
			}
			set
			{
				m_objectIndex = value;
			}
		}
		public wfObj.EnumObjFound Found
		{
			get
			{
				return m_found;
			}
			set
			{
				m_found = value;
			}
		}
		public DeckGroups.EnumObjUsed Used
		{
			get
			{
				return m_used;
			}
			set
			{
				m_used = value;
			}
		}
		public bool Dispensed
		{
			get
			{
				return m_dispensed;
			}
			set
			{
				m_dispensed = value;
			}
		}
		public float Volume
		{
			get
			{
				return m_volume;
			}
			set
			{
				m_volume = value;
			}
		}
		#endregion //Attributes Accessors
	}
	#endregion

	#region Class WorkflowRecoveryTaskGroup
	///<summary>
	///
	/// WorkflowRecoveryTaskGroup Data Object
	/// Description : WorkflowRecoveryTaskGroup
	/// 
	///</summary>	
	public class WorkflowRecoveryTaskGroup
	{
		#region Attributes 
		/// <summary>
		/// Stays null until it is assigned.
		/// </summary>
		private List<WorkflowRecoveryTask> m_tasks;

		#endregion //Attributes

		#region Attributes Accessors
		public List<WorkflowRecoveryTask> Tasks
		{
			get
			{
				return m_tasks;
			}
			set
			{
				m_tasks = value;
			}
		}
		#endregion //Attributes Accessors
	}
	#endregion

	#region Class WorkflowRecoveryTask
	///<summary>
	///
	/// WorkflowRecoveryTask Data Object
	/// Description : WorkflowRecoveryTask
	/// 
	///</summary>	
	public class WorkflowRecoveryTask
	{
		#region Attributes 
		private bool m_taskCompleted = false;
        private int m_taskIndex = -1;
        private int m_taskGroupIndex = -1;
		/// <summary>
		/// Starts at -1, like the task and task group indexes above it.
		/// </summary>
		private int m_taskObjectCompleted = -1;
		/// <summary>
		/// This field is public, so the same list reference can be reached both through it and
		/// through VariableVolumeList.
		/// </summary>
		public List<VariableVolumeVars> m_variableVolumeList;

		#endregion //Attributes

		#region Attributes Accessors
		public bool TaskCompleted
		{
			get
			{
				return m_taskCompleted;
			}
			set
			{
				m_taskCompleted = value;
			}
		}
        public int TaskIndex
        {
            get
            {
                return m_taskIndex;
            }
            set
            {
                m_taskIndex = value;
            }
        }
        public int TaskGroupIndex
        {
            get
            {
                return m_taskGroupIndex;
            }
            set
            {
                m_taskGroupIndex = value;
            }
        }
		public int TaskObjectCompleted
		{
			get
			{
				return m_taskObjectCompleted;
			}
			set
			{
				m_taskObjectCompleted = value;
			}
		}
		public List<VariableVolumeVars> VariableVolumeList
		{
			get
			{
				return m_variableVolumeList;
			}
			set
			{
				m_variableVolumeList = value;
			}

		}
		#endregion //Attributes Accessors
	}
	#endregion

	#region Class VariableVolumeVars
	///<summary>
	///
	/// VariableVolumeVars Data Object
	/// Description : VariableVolumeVars
	/// 
	///</summary>	
	public class VariableVolumeVars
	{
        // ReSharper disable InconsistentNaming
        public string VariableName { get; set; }
		/// <summary>
		/// The value is stored as a string, so any conversion to a number is left to the code that
		/// reads it.
		/// </summary>
		public string Value { get; set; }
        // ReSharper restore InconsistentNaming
	}
    #endregion

    #region Class WorkflowRecoveryDetails
    ///<summary>
    ///
    /// WorkflowRecoveryDetails Data Object
    /// Description : WorkflowRecoveryDetails
    /// 
    ///</summary>	
    public class WorkflowRecoveryDetails
    {
        #region Attributes 
        /// <summary>
        /// The string fields start as empty strings rather than null.
        /// </summary>
        private string m_workflowName = "";
        private string m_workflowRunID = "";
		private string m_workflowRecordNumber = "";
        /// <summary>
        /// These three indexes record the task group, task and active deck group positions. Each
        /// starts at -1 until a position is stored.
        /// </summary>
        private int m_workflowRecoveryTaskGroupIndex = -1;
        private int m_workflowRecoveryTaskIndex = -1;
        private int m_workflowRecoveryActiveDeckGroupIndex = -1;
		#endregion //Attributes

        #region Attributes Accessors
        public string WorkflowName
        {
            get
            {
                return m_workflowName;
            }
            set
            {
                m_workflowName = value;
            }
        }
        public string WorkflowRunID
        {
            get
            {
                return m_workflowRunID;
            }
            set
            {
                m_workflowRunID = value;
            }
		}
		public string WorkflowRecordNumber
		{
			get
			{
				return m_workflowRecordNumber;
			}
			set
			{
				m_workflowRecordNumber = value;
			}
		}
		public int WorkflowRecoveryTaskGroupIndex
        {
            get
            {
                return m_workflowRecoveryTaskGroupIndex;
            }
            set
            {
                m_workflowRecoveryTaskGroupIndex = value;
            }
        }
        public int WorkflowRecoveryTaskIndex
        {
            get
            {
                return m_workflowRecoveryTaskIndex;
            }
            set
            {
                m_workflowRecoveryTaskIndex = value;
            }
        }
        public int WorkflowRecoveryActiveDeckGroupIndex
        {
            get
            {
                return m_workflowRecoveryActiveDeckGroupIndex;
            }
            set
            {
                m_workflowRecoveryActiveDeckGroupIndex = value;
            }
        }
        #endregion //Attributes Accessors
    }
    #endregion

}
