/*
 * Works out how much diluent brings each output tube's current in-tube volume up to a user-set
 * target, and hands those per-tube amounts to the shared liquid-handling addition procedure. The
 * constructor fixes the group layout: the source sits in the auxiliary group and the targets are
 * the output tube group. LoadVariables adds the target volume, bounded by the tool's maximum,
 * ahead of the shared addition variables. Execute needs a tool from CheckTool and sends Validate
 * runs to ExecuteValidation. It then puts the residual volume and liquid name on CommandBase,
 * stops there in Predict mode and otherwise runs the addition.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using daltaRa.Tasks.Common;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Sampler;
using daltaRa.Database;
using daltaRa.Data;
using daltaRa.Accessories;

namespace daltaRa.Tasks.LH
{
    /// <summary>
    /// This task allows the user to dispense diluent from a user-specified source to multiple wells on a destination rack(s)
    /// so that the total volume in the destinatin rack is equal to a user-specified volume. The number of wells in the destination
    /// rack to be filled and the number of diluent that is needed for each one can be determined from how much was already
    /// deposited.
    /// </summary>
    [wfTaskAttribute()]  //Loadable Task
    public class MakeUptoVolume : wfTaskBase, IDbXmlPersist, Task_Interface.iTask
    {
        #region Public Constructor and Standard overridden methods.

        /// <summary>
        /// Constructs a new MakeUptoVolume object
        /// </summary>
        public MakeUptoVolume()
        {
            BaseName = "Make Up To Volume";
            SortOrder = gTaskSortOrder.MAKE_UP_TO_VOLUME;
            TaskID = "TKD008";
            BitmapName = "MakeuptoVolume.bmp";

            IsVisible = true;
            ToolType_Options = new List<ToolData.EnumToolType> { ToolData.EnumToolType.Standard, ToolData.EnumToolType.Deep, ToolData.EnumToolType.HDS };
            EditTaskType = EnumTaskType.Lhsecondary;
            CommonTool = false;
            // Multi-volume mode starts on; ExecuteValidation switches it off before calling the
            // shared validator.
            MultiVolumeMode = true;
            // Singular mode lets Execute take the Cycles variable as CommandBase.InterPrimeCycles,
            // and any mode other than Bulk makes Execute set a residual volume.
            ResidualVolumeMode = TaskData.ResidualVolumeMode.Singular;
            TaskFunction = TaskData.LHFunction.Distribute;
            EditControl_Options = new List<TaskData.EditControl> { TaskData.EditControl.SourcesLast, TaskData.EditControl.DestsLast };
            // There is no input group: the source is the auxiliary group, which may be a tube or
            // one of the listed port types on a rack.
            HasInputGroup = EnumHasGroup.FALSE;
            HasAuxGroup = EnumHasGroup.TRUE;
            AuxGroupID = "Source Tube";
            AuxObjectType = _STR.Cat("TUBE", "NIO_PORT", "NI_PORT", "LI_PORT");
            AuxRackFunction = "RACK";
            AuxIsType = EnumGroupIs.IsSource;
            AuxAccessories = _STR.Cat("7713", "7724", "7723");

            // The output tubes are the ones filled; the InTubeVolume of each deck object sets that
            // tube's diluent amount.
            HasOutputGroup = EnumHasGroup.TRUE;
            OutputGroupID = "Output Tube";
            OutputObjectType = "TUBE";
            OutputRackFunction = "RACK";
            OutputIsType = EnumGroupIs.IsTarget;

            SecPerSample = 30;

            //LH Group Variables
            WashGroup = EnumGroupType.LH_INPUT;
            PrimeGroup = EnumGroupType.LH_INPUT;

            base.TaskProcedure = this.BaseName;
        }

        /// <summary>
        /// Load Variables
        /// </summary>
        public override void LoadVariables()
        {
            try
            {
                // The starting value of 10 is replaced by the tool's maximum volume before it
                // becomes the upper bound of the target volume.
                int maxD = 10;
                CheckTool();
                // Without a tool the method returns before any variable is added, so the list gets
                // no MakeUptoVolume entry.
                if (CommandBase.TaskTool == null) return;

                LoadToolVariables();
                maxD = CommandBase.TaskTool.ToolClass.MaxVolume;

                // Group "Options"
                Variables.Add(new wfTaskVariable("MakeUptoVolume", EnumDataType.Int, "Volume to make up to",
                    1.0f, maxD, 0, "µL", 0.0m, true, -1));
                Variables.Add(new wfTaskVariable(EnumVarName.SingleAddMode, EnumDataType.List, "Requires Serial No. Tool", "Yes|No", "No", "", 0.0m, true));

                // AddToPrevious is set to No only after the shared loader runs, so this task's
                // value replaces whatever the loader left.
                LH_Addition_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool, "Make up soultion", "Make up to Volume Settings");
                Variables[EnumVarName.AddToPrevious].Value = "No";

                DisplayVariableLabel = "Make Up To";
                DisplayVariableValue = "MakeUptoVolume";
            }
            catch (DbException ex)
            {
                // Only database and workflow exceptions are caught and reported through Error; any
                // other exception leaves the method.
                base.Error(ex.Message);
            }
            catch (wfException ex)
            {
                base.Error(ex.Message);
            }
        }

        /// <summary>
        /// Adjust Variables list
        /// </summary>
        /// <returns></returns>
        public override void AdjustVariables()
        {
            try
            {
                // Any exception from the shared adjustment is reported through Error instead of
                // propagating.
                LH_Addition_BaseProcedure.AdjustVariables(this);
            }
            catch (Exception ex)
            {
                base.Error(ex.Message);
            }
        }

        /// <summary>
        /// Edit Control. The EditControl options and which group is in Blue color are defined in this method.
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override void EditControl(Object obj)
        {
            // obj must be a boxed bool, since the cast throws for anything else; it is passed on
            // as the order flag.
            LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj); //obj = false original order, true reverse from def.
        }

        /// <summary>
        /// Manage Accessories for this Task.
        /// </summary>
        /// <returns></returns>
        public override void LoadAccessory()
        {
            AccessoryBase.ManageAccessories(this);
        }

        public string Construct(string type, int index)
        {
            return string.Empty;
        }

        /// <summary>
        /// Validation.
        /// </summary>
        /// <returns></returns>
        public override TaskCompletion ExecuteValidation()
        {
            // Each tube's amount is the target minus its current volume, and zero when the tube
            // already holds the target or more.
            float volume = Variables["MakeUptoVolume"].SingleValue;
            int numWells = OutputDeckGroup.ValidationCount;
            float[] diluentAmounts = new float[numWells];
            for (int i = 0; i < numWells; i++)
            {
                if (OutputDeckGroup.DeckObjects[i].InTubeVolume < volume)
                    diluentAmounts[i] = volume - OutputDeckGroup.DeckObjects[i].InTubeVolume;
                else
                    diluentAmounts[i] = 0.0f;
            }

            // The liquid name, single-volume mode and the input-to-source, output-to-target
            // mapping are set before the shared validator runs.
            CommandBase.LiquidID = "Diluent";
            MultiVolumeMode = false;
            this.SetSourceAndTarget(EnumGroupType.LH_INPUT, EnumGroupType.LH_OUTPUT);
            LH_Addition_BaseProcedure task = new LH_Addition_BaseProcedure();

            return task.Execute_Validation(this, null);

        }

        /// <summary>
        /// Execute Task routine.
        /// </summary>
        /// <returns></returns>
        public override TaskCompletion Execute()
        {
            // With no output group there is nothing to fill; this return comes before the try
            // block, so Exit in the finally block is not run.
            if (OutputDeckGroup == null)
                return TaskCompletion.Success;

            try
            {
                //******************************************
                //****** Task Setups ***********************
                //******************************************

                CheckTool();
                // CheckTool must run first, as it supplies CommandBase.TaskTool; returning
                // ToolNotFound still passes through the finally block.
                if (CommandBase.TaskTool == null)
                    return TaskCompletion.ToolNotFound;
                // A Validate run takes the task's validation step, as the SPE tasks' Execute does.
                if (ProcessMode == EnumProcessMode.VALIDATE)
                    return ExecuteValidation();

                float autoEject = Variables.Contains(EnumVarName.EjectAfterDispense) ? Variables[EnumVarName.EjectAfterDispense].SingleValue : 0;

                float volume = Variables["MakeUptoVolume"].SingleValue;
                int numWells = OutputDeckGroup.ValidationCount;
                float[] diluentAmounts = new float[numWells];
                // Example: a 500 µL target with tubes holding 320 µL and 600 µL gives 180 µL and 0
                // µL; a full or overfull tube gets nothing, never a negative amount.
                for (int i = 0; i < numWells; i++)
                {
                    if (OutputDeckGroup.DeckObjects[i].InTubeVolume < volume)
                        diluentAmounts[i] = volume - OutputDeckGroup.DeckObjects[i].InTubeVolume;
                    else
                        diluentAmounts[i] = 0.0f;
                }

                float s = Variables.Contains(EnumVarName.DispenseSequence) ? Variables[EnumVarName.DispenseSequence].SingleValue : 0;

                // Prime cycles come from Cycles only in Singular mode and only when that variable
                // exists; otherwise CommandBase keeps its current value.
                if (ResidualVolumeMode == TaskData.ResidualVolumeMode.Singular
                                                    && Variables.Contains(EnumVarName.Cycles))
                    CommandBase.InterPrimeCycles = Variables[EnumVarName.Cycles].IntegerValue;
                // Outside Bulk mode the residual volume is the tool's maximum times a buffer
                // fraction: a 1000 µL tool with BufferVolume 10 gives 10 / 100 = 0.10, so 100 µL.
                // Without BufferVolume the mode is forced to Singular and the percentage comes
                // from the Tool_BufferPercent setting.
                if (this.ResidualVolumeMode != TaskData.ResidualVolumeMode.Bulk)
                {
                    float bufferPct = 0.0f;
                    if (this.Variables.Contains(EnumVarName.BufferVolume))
                    {
                        CommandBase.ResidualVolumeMode = this.ResidualVolumeMode;
                        bufferPct = Variables[EnumVarName.BufferVolume].SingleValue / 100.0f;
                    }
                    else
                    {
                        CommandBase.ResidualVolumeMode = TaskData.ResidualVolumeMode.Singular;
                        bufferPct = SysData.UofW.Settings.GetSingle("Tool_BufferPercent").SingleValue / 100.0f;
                    }
                    CommandBase.ResidualVolume = CommandBase.TaskTool.ToolClass.MaxVolume * bufferPct;
                }

                CommandBase.LiquidID = "Make up Diluent";
                // VarValuesSet and the CommandBase values above are set before the Predict check,
                // so a Predict run applies them and then returns without calling the addition
                // procedure.
                VarValuesSet = true;
                if (CommandBase.ProcessMode == EnumProcessMode.Predict)
                    return TaskCompletion.Success;

                CommandBase.LiquidID = "Make up Diluent";
                // After the input and output groups are mapped as source and target, a new
                // addition procedure gets the per-tube amounts in output index order.
                this.SetSourceAndTarget(EnumGroupType.LH_INPUT, EnumGroupType.LH_OUTPUT);
                LH_Addition_BaseProcedure task = new LH_Addition_BaseProcedure();
                //******************************************
                //****** Actual Task routine ***************
                //******************************************
                return task.Execute_LHAProcedure(this, diluentAmounts);
            }
            catch (Commands.StoppedException ex)
            {
                // Abort messages are rethrown unchanged; other stops, like the general catch
                // below, get the form [TASK:] name|message, and both keep the original as the
                // inner exception.
                if (ExceptionHandler.IsAbortedException(ex.Message))
                    throw new Exception(ex.Message, ex);
                else
                    throw new Exception(string.Format("[TASK:] {0}|{1}", Name, ex.Message), ex);
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("[TASK:] {0}|{1}", Name, ex.Message), ex);
            }
            finally
            {
                // Exit runs on every path once the try block is entered: after ToolNotFound,
                // validation, Predict, the addition and any exception.
                Exit();
            }
        }

        #endregion
        #region Private Body
        #endregion
    }
}
