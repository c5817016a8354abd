/*
 * Defines a workflow task that washes the tool before a liquid-handling step. The constructor
 * fills in the task's metadata, and the variable and run methods delegate to the wash procedure
 * classes. LoadVariables and AdjustVariables build and tune the task's settings through
 * LH_Wash_BaseProcedure's static helpers. ExecuteValidation and Execute both set
 * CommandBase.LiquidID to "Wash" and then run a new LH_Wash_BaseProcedure against this task.
 * CommandBase.TaskTool and LiquidID are static state shared with those procedures.
 */
using System;
using System.Collections.Generic;

//Application NameSpace
using daltaRa.Common;
using static daltaRa.Common.TaskData;
using static daltaRa.Common.ToolData;
using daltaRa.Database;
using daltaRa.Commands;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.LH;
using daltaRa.Data;

namespace daltaRa.Tasks.Wash
{
    [wfTaskAttribute()]
    public class Pre_Wash : wfTaskBase
    {
        #region Construction and Destructors
        public Pre_Wash()
            : base()
        {
            // The task accepts only pipet and multi tools. Wash solution comes from a selectable
            // auxiliary group of wash-type objects, and waste goes to a selectable output group.
            // There is no input group, no wash or prime group of its own, and no inherited tool
            // data.
            TaskID = "TKD013";
            IsVisible = true;
            BaseName = "Extra Tool Wash - Pre Task";
            SortOrder = gTaskSortOrder.EXTRATOOLWASH_PRE;
            EditTaskType = EnumTaskType.Write;
            ToolType_Options = new List<EnumToolType> { EnumToolType.PIPET, EnumToolType.MULTI };
            EditControl_Options = new List<EditControl> { daltaRa.Common.TaskData.EditControl.btnWash };
            HasInputGroup = EnumHasGroup.NONE;
            HasAuxGroup = EnumHasGroup.SELECT;
            AuxGroupID = "Wash Solution";
            AuxObjectType = _STR.Cat("TUBE", "NIO_PORT", "NI_PORT");
            AuxRackFunction = "RACK";
            AuxIsType = EnumGroupIs.WASH;
            AuxAccessories = _STR.Cat("7713", "7723");
            HasOutputGroup = EnumHasGroup.SELECT;
            OutputGroupID = "Wash Waste";
            OutputObjectType = _STR.Cat("TUBE", "NIO_PORT", "NO_PORT");
            OutputRackFunction = "RACK";
            OutputIsType = EnumGroupIs.WASTE;
            OutputAccessories = _STR.Cat("7713", "7723");
            SecPerSample = 30;
            WashGroup = EnumGroupType.NONE;
            PrimeGroup = EnumGroupType.NONE;
            InheritTool = EnumInheritToolData.NONE;
            TaskProcedure = BaseName;
        }

        /// <summary>
        /// Cleans up the memory that is not managed by the .NET Framework. Additionally, if TRUE is passed in 
        /// then it will also clean up the managed resources. (Use TRUE when this class is called from Dispose(); 
        /// when calling from a destructor then pass FALSE and the Garbage Collector 
        /// will take care of the managed resources.
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }
        #endregion

        #region Variable tab functions
        public override void LoadVariables()
        {
            try
            {
                // When no task tool is available after CheckTool, nothing is loaded and the method
                // returns without an error.
                base.CheckTool();

                if (CommandBase.TaskTool != null)
                {
                    base.LoadToolVariables();

                    var WashParms = CommandBase.TaskTool.ToolClass.MaxVolume;

                    // The wash variables are built by the shared wash procedure for this task and
                    // the current tool, under the names "Wash" and "Wash Settings".
                    LH_Wash_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool, "Wash", "Wash Settings");

                    DisplayVariableLabel = "Wash Volume";
                    DisplayVariableValue = EnumVarName.Biomek.ToString();
                }
            }
            catch (DbException ex) { Error(ex.Message); }
            catch (wfException ex) { Error(ex.Message); }
        }

        public override void EditControl(Object obj)
        {
            // The caller must pass a Boolean in obj; any other type throws an invalid cast here.
            LH_BaseProcedure.Instance.DoEditControl(this, (Boolean)obj);
        }

        public override void AdjustVariables()
        {
            // Any exception is reported through Error instead of being thrown, which is broader
            // than the two types LoadVariables catches.
            try
            {
                LH_Wash_BaseProcedure.AdjustVariables(this);
            }
            catch (Exception exc) { Error(exc.Message); }
        }

        #endregion

        #region Accesor function
        public override void LoadAccessory()
        {

        }
        #endregion

        #region Task Execution Functions

        public override System.Object Construct(String type, object index)
        {
            return String.Empty;
        }

        public override TaskCompletion ExecuteValidation()
        {
            // LiquidID is static on CommandBase, so it is set before the procedure is created, and
            // the procedure then sees "Wash" as the current liquid.
            CommandBase.LiquidID = "Wash";

            // A new procedure object is created on each call, so validation and execution never
            // share an instance.
            LH_Wash_BaseProcedure Wash = new LH_Wash_BaseProcedure();
            return Wash.Execute_Validation(this);
        }

        public override TaskCompletion Execute()
        {
            CommandBase.LiquidID = "Wash";

            LH_Wash_BaseProcedure Wash = new LH_Wash_BaseProcedure();
            // Execution goes through Execute_WAProcedure rather than Execute_Validation, passing
            // false and an empty string as its extra arguments.
            return Wash.Execute_WAProcedure(this, false, String.Empty);
        }
        #endregion
    }
}
