using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using daltaRa.Database;
using static daltaRa.Database.UofW;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.LH;



namespace daltaRa.Tasks.Wash
{
    /// <summary>
    /// Wash run after a fraction task. It takes the tool handed on by the earlier task
    /// (ConsumerOnly) and uses the same shared wash procedure and variables as Tool_Wash.
    /// </summary>
    [wfTask()]
    public class Post_Wash : wfTaskBase
    {
        public Post_Wash()
        {
            TaskID = "TKD014";						// Taskitems.ID
            IsVisible = true;                       // Taskitems.Visible
            // This exact BaseName is compared in Execute_WAProcedure to skip the wash when the
            // tool is already dirty from a wash group. Renaming it removes that skip.
            BaseName = "Extra Tool Wash - Post Task";               // Not used but good to inform
            SortOrder = gTaskSortOrder.EXTRATOOLWASH_POST;                    // Used to sort TaskItems available in available TaskGroup TreeView
            // As a PostFracTask it is edited and run after a fraction task rather than as a
            // multi-cycle task.
            EditTaskType = EnumTaskType.PostFracTask;       // Behavior of the AddTaskEditor

            HasInputGroup = EnumHasGroup.NoGroup;   // Taskitems.SRCGroup

            ToolType_Options = new List<ToolData.EnumToolType>() { ToolData.EnumToolType.Metal, ToolData.EnumToolType.Plastic };
            EditControl_Options = new List<TaskData.EditControl>() { TaskData.EditControl.WindowsEditor };
            HasAuxGroup = EnumHasGroup.AuxGroup;		// Taskitems.WashGroup
            AuxGroupID = "Wash Solution";
            AuxObjectType = _STR.Cat("TUBE", "NIO_PORT", "NI_PORT");
            AuxRackFunction = "RACK";
            AuxIsType = EnumGroupIs.ReservoirStation;
            AuxAccessories = _STR.Cat("7713" /* small wash reservoir */, "7723" /* 15 mL reservoir */);

            HasOutputGroup = EnumHasGroup.OutputGroup;
            OutputGroupID = "Wash Waste";
            OutputObjectType = _STR.Cat("TUBE", "NIO_PORT", "NO_PORT");
            OutputRackFunction = "RACK";
            OutputIsType = EnumGroupIs.WasteStation;
            OutputAccessories = _STR.Cat("7713" /* small wash reservoir */, "7723" /* 15 mL reservoir*/);

            SecPerSample = 30;                                  // Used for display of Estimated Time 
            WashGroup = EnumGroupType.Wash;                     // Cinter end Wash priming
            PrimeGroup = EnumGroupType.Wash;
            // As a consumer, it returns InheritToolBreakage when the inherited tool info says to
            // complete next.
            InheritTool = ToolData.EnumInheritToolData.ConsumerOnly;         // Passes the undamaged tool Serial# to the successive Task
            TaskProcedure = BaseName;
        }

        /// <summary>
        ///  Class destructor called via the Dispose() method to release allocations
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        /// <summary>
        /// Loads the wfVariable collection of this class for access of task associated variables
        ///  Called from Main.AddTask after GetTaskItemParams() has returned the associated TaskItem data
        /// </summary>
        /// 
        public override void LoadVariables()
        {
            try
            {

                // The wash variables depend on the tool class maximum volume, so they are built
                // only when a tool is present.
                CheckTool();// checks the tool requirement
                if (CommandBase.TaskTool != null)
                {
                    LoadToolVariables();

                    float toolMaxVolume = CommandBase.TaskTool.ToolClass.MaxVolume;
                    LH_Wash_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool, "Wash", "Wash Settings");
                    DisplayVariableLabel = "Wash Volume";
                    DisplayVariableValue = EnumVarName.WASH_VOL.ToString();
                }
            }
            catch (DbException ex)
            {
                Error(ex.Message);
            }
            catch (wfException ex)
            {
                Error(ex.Message);
            }
        }

        /// <summary>
        ///  Handles the driving of the appropriate datagrid for the Task
        ///  Called from within the TaskEditor class
        /// </summary>
        public override void EditControl(object obj)
        {
            LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj);
        }

        /// <summary>
        /// Adjusts the attributes of the wfVariables in accordance to their interdependency
        ///  Called from the WinForms datagrid DataGridControl.ControlToTable(..)
        /// </summary>
        public override void AdjustVariables()
        {
            try
            {
                LH_Wash_BaseProcedure.AdjustVariables(this);
            }
            catch (Exception ex)
            {
                Error(ex.Message);
            }
        }

        public override void LoadAccessory()
        {
            return;
        }

        /// <summary>
        ///  Serves no purpose -> Construct is deprecated
        /// </summary>
        public override object Construct(string type, object index)
        {
            return string.Empty;
        }

        /// <summary>
        /// Execution called from ...
        /// 
        /// The checkbox for SubFracTask is False
        /// </summary>
        public override TaskCompletion ExecuteValidation()  // called when the task is built to simulate the instructions in a LogifileIndex
        {
            // LiquidID is set before the shared procedure runs, so validation messages name the
            // wash liquid.
            CommandBase.LiquidID = "Wash";
            LH_Wash_BaseProcedure procedure = new LH_Wash_BaseProcedure();
            return procedure.Execute_Validation(this);
        }

        /// <summary>
        /// Execution called from the Global MultiCycle.CommandLineExecute(..) - ProcessTask(..)
        /// 
        /// The checkbox for SubFracTask in the TaskParamGroup table must be set True!
        /// </summary>
        public override TaskCompletion Execute()    // called to execute the real task
        {
            CommandBase.LiquidID = "Wash";
            LH_Wash_BaseProcedure procedure = new LH_Wash_BaseProcedure();
            return procedure.Execute_WAProcedure(this);
        }
    }
}
