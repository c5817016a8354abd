/*
 * Defines a batch task that dispenses a set volume from input tubes into batched output tubes
 * through LH_Addition_BaseProcedure. LoadVariables builds the volume and addition settings once a
 * tool is found. AdjustVariables reuses the aliquot adjustment. Execute checks the tool, sends
 * Validate runs to ExecuteValidation, and reads the task's variables into locals and into shared
 * CommandBase and TaskData fields: prime cycles, residual volume, mixing and the reaction flag. It
 * then runs the procedure. A Reversetracking run stops after this setup with Complete. Every path
 * through Execute ends in Exit, and errors that are not aborts are rethrown with the task name.
 */
using System;
using daltaRa.Common;
using static daltaRa.Common.ToolData;
using daltaRa.Database;
using daltaRa.Tasks.Common;
using daltaRa.Commands;
using TelroLix.Core;
using daltaRa.Data;
namespace daltaRa.Tasks.LH
{
    [wfTask]
    public class BatchManyToMany : wfTaskBase
    {
        public BatchManyToMany()
            : base()
        {
            BaseName            = "Batch Many To Many";
            SortOrder			= gTaskSortOrder.BATCH_MANY_TO_MANY;
            TaskID = "TKD012";
            BitmapName = "BatchManyToMany.bmp";
            IsVisible = true;
            ToolType_Options = new System.Collections.Generic.List<EnumToolType>() { EnumToolType.MC384_50ul, EnumToolType.MC384_150ul };
            EditTaskType = EnumTaskType.USER_SELECT;
            CommonTool = false;
            ResidualVolumeMode = TaskData.ResidualVolumeMode.EXTERNAL;
            TaskFunction = TaskData.LHFunction.MVAL;
            SingleSource = true;
            // The balance-tip control listed here is the one EditControl passes to the shared edit
            // handler.
            EditControl_Options = new System.Collections.Generic.List<TaskData.EditControl>() { TaskData.EditControl.BALANCETIP };
            //Input radiocontrol initialize
            HasInputGroup = EnumHasGroup.MANDATORY;
            InputGroupID = "Input Tube";
            InputObjectType = "TUBE";
            InputRackFunction = "RACK";
            InputIsType = EnumGroupIs.MUTUAL_EXCLUSIVE;
            // These input accessory IDs are set here, while LoadAccessory below is left empty.
            InputAccessories = _STR.Cat("7713", "7723");
            //aliquot output
            HasAuxGroup = EnumHasGroup.OPTIONAL;

            //validation output

            HasOutputGroup = EnumHasGroup.MANDATORY;
            OutputGroupID = "Batched Tube";
            OutputObjectType = "TUBE";
            OutputRackFunction = "RACK";
            OutputIsType = EnumGroupIs.MULTIPLE_MEMBER_EXCLUDING;
            SecPerSample = 30;
            WashGroup = EnumGroupType.TOOL;
            PrimeGroup = EnumGroupType.TOOL;
			TaskProcedure = BaseName;
		}

        public override void LoadVariables()
        {
            try
            {
                int ToolVol = 10;
                CheckTool();
                if (CommandBase.TaskTool != null)
                {
                    LoadToolVariables();
                    ToolVol = CommandBase.TaskTool.ToolClass.MaxVolume;

                    //Mandatory Variables
                    Variables.Add(new wfTaskVariable(EnumVarName.VOLUME, EnumDataType.Single, "Sample Batch Volume", 1, ToolVol, 0, "µL", 0.0M, false));
                    Variables.Add(new wfTaskVariable(EnumVarName.SAPPHIRE_PIERCER, EnumDataType.List, "Requires Serial No. Tool", "Yes|No", "No", "", 0.0M, true));
                    // The shared addition loader fills in the dispense settings, and
                    // EQUALIZE_FINAL_VOLUME is then dropped from the list so this task does not
                    // offer it.
                    LH_Addition_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool, "Batch Dispense Volume", "Batch Dispense Settings");
                    Variables.Remove(EnumVarName.EQUALIZE_FINAL_VOLUME.ToString());
                    DisplayVariableLabel = "Batch Volume";
                    DisplayVariableValue = EnumVarName.VOLUME.ToString();
                }
            }
            catch (DbException dbx)
            {
                Error(dbx.Message);
            }
            catch (wfException wfx)
            {
                Error(wfx.Message);
            }
        }

        public override void AdjustVariables()
        {
            try
            {
                // Unlike AliquotSample, this has no early return for an empty Variables list, so
                // the shared adjustment runs even when LoadVariables added nothing.
                LH_Aliquot_BaseProcedure.AdjustVariables(this);
            }
            catch (Exception err)
            {
                Error(err.Message);
            }
        }

		public override void EditControl(object obj)
		{
            // The cast needs a boxed bool: a null obj throws NullReferenceException, and any other
            // type throws InvalidCastException.
            LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj);
		}

		public override void LoadAccessory()
		{
		}

		public override object Construct(string type, object index)
		{
			return string.Empty;
		}

		public float dispensePos { get; set; }

        public override TaskCompletion ExecuteValidation() {
			// Liquid ID For Addition Task
			CommandBase.LiquidID = "Batch Addition Source";
			MultiVolumeMode = false;
			SetSourceAndTarget(EnumGroupType.INPUT, EnumGroupType.OUTPUT);
			LH_Addition_BaseProcedure lh_aliquot = new LH_Addition_BaseProcedure();
			return lh_aliquot.Execute_Validation(this, null);

		}

		public override TaskCompletion Execute() {
			try
			{
				// CheckTool must run before the null test below; with no tool the task returns
				// Aborted, and the finally block still calls Exit.
				CheckTool();
				SetSourceAndTarget(EnumGroupType.INPUT, EnumGroupType.OUTPUT);
				if (CommandBase.TaskTool == null) { return TaskCompletion.Aborted; }
				// A Validate run takes the task's validation step, as the SPE tasks' Execute does.
				if (ProcessMode == EnumProcessMode.VALIDATE)
					return ExecuteValidation();
				// Task options
				float? SourceVol = Variables.Contains(EnumVarName.SOURCE_VOLUME) ? Variables[EnumVarName.SOURCE_VOLUME].SingleValue : (float?) null;
				float? AbsorbLoops = Variables.Contains(EnumVarName.ABSORB_LOOPS) ? Variables[EnumVarName.ABSORB_LOOPS].SingleValue : (float?) null;
				// Variables read through the indexer with no Contains test are expected to exist
				// after LoadVariables; optional ones fall back to null.
				float? ZOffset = Variables[EnumVarName.Z_OFFSET].SingleValue;
				float? XOffset = Variables[EnumVarName.X_OFFSET].SingleValue;
				int BatchQty = OutputDeckGroup.ValidationCount;
				// Each batch gets the same VOLUME value; for example, a ValidationCount of 3 and a
				// volume of 20 give {20, 20, 20}.
				float[] batchVolumes = new float[BatchQty];
				for (int batch = 0; batch < BatchQty; batch++)
				{
					batchVolumes[batch] = Variables[EnumVarName.VOLUME].SingleValue;
				}
				bool? pickupAtSource = (Variables.Contains(EnumVarName.PICKUP_AT_SOURCE) ? Variables[EnumVarName.PICKUP_AT_SOURCE].BoolValue : (bool?)null);
				bool? FillTip = Variables.Contains(EnumVarName.FILL_TIP) ? Variables[EnumVarName.FILL_TIP].BoolValue : (bool?) null;
				float? EquVolume = (Variables[EnumVarName.EQUALIZE_VOLUME].SingleValue);
				float? OverDispenseVolume = (Variables[EnumVarName.OVERDISPENSE_VOLUME].SingleValue);
				SetPiercerMode();
				SetFlowRateAdjustments();
				// Optional tip or utip swap area.
				CommandBase.InterPrimeCycles = 0;
				if (Variables.Contains(EnumVarName.PRIME_CYCLES))
				{
					CommandBase.InterPrimeCycles = Variables[EnumVarName.PRIME_CYCLES].IntegerValue;
				}
				float? tipWasteVolume = Variables.Contains(EnumVarName.TIP_WASTE_VOLUME) ? Variables[EnumVarName.TIP_WASTE_VOLUME].SingleValue : (float?) null;
				float? tipWasteTimes = Variables.Contains(EnumVarName.TIP_WASTE_TIMES) ? Variables[EnumVarName.TIP_WASTE_TIMES].SingleValue : (float?) null;
				float? ExcessLiquidOffset = (Variables[EnumVarName.EXCESS_LIQUID_OFFSET].SingleValue);
				float? ExcessLiquidGain = Variables.Contains(EnumVarName.EXCESS_LIQUID_GAIN) ? Variables[EnumVarName.EXCESS_LIQUID_GAIN].SingleValue : (float?) null;
				float? ExcessLiquidVolume = Variables.Contains(EnumVarName.EXCESS_LIQUID_VOLUME) ? Variables[EnumVarName.EXCESS_LIQUID_VOLUME].SingleValue : (float?) null;
				string AspirateWell = Variables[EnumVarName.EXCESS_LIQUID_ASPIRATE_WELL].Value.Trim().ToUpper();
				string PIPA_MODE = Variables[EnumVarName.EXCESS_LIQUID_PIPA_MODE].Value.Trim().ToUpper();
				//TipTouch options
				float? EjectActionDistance = (Variables[EnumVarName.TIP_TOUCH_EJECT_POSITION].SingleValue);
				int? TipTouchCount = (Variables[EnumVarName.TIP_TOUCH_COUNT].IntegerValue);
				float? TipTouchSpacer = (Variables[EnumVarName.TIP_TOUCH_SPACER].SingleValue);
				float? TipRadius = (Variables[EnumVarName.TIP_TOUCH_OFFSET].SingleValue);
				float? HeadOffset = (Variables[EnumVarName.TIP_HEAD_OFFSET_HEIGHT].SingleValue);
				float? TIP_REMOVAL_SPEED = (Variables[EnumVarName.TIP_REMOVAL_SPEED].SingleValue);
				//wash liquids
				SetWashLiquids(false);
				string WASH_LIQUID1 = Variables[EnumVarName.WASH_LIQUID1].Value.Trim().ToUpper();
				string WASH_LIQUID2 = Variables[EnumVarName.WASH_LIQUID2].Value.Trim().ToUpper();
				string WASH_MODE = Variables[EnumVarName.WASH_MODE].Value.ToUpper();
				float? WASH_ASPIRATE_OFFSET = (Variables[EnumVarName.WASH_ASPIRATE_OFFSET].SingleValue);
				float? WASH_ASPIRATE_VOLUME = (Variables[EnumVarName.WASH_ASPIRATE_VOLUME].SingleValue);
				float? WASH_DISPENSE_VOLUME = (Variables[EnumVarName.WASH_DISPENSE_VOLUME].SingleValue);
				float? WASH_MAXTIP_VOLUME_MULTIPLIER = (Variables[EnumVarName.WASH_MAXTIP_VOLUME_MULTIPLIER].SingleValue);
				int? WASH_STACK_NUM_WASH = (Variables[EnumVarName.WASH_STACK_NUM_WASH].IntegerValue);
				float? WASH_PERCENT = (Variables[EnumVarName.WASH_PERCENT].SingleValue);
				CommandBase.PrimeTo_DeckGroup = GetTaskDeckGroup(EnumVarName.PRIME_TO_WELL);
				// MixTip Well Options
				TaskData.mixType = "OFF";
				if (Variables.Contains(EnumVarName.MIX_TYPE))
				{
					TaskData.mixType = Variables[EnumVarName.MIX_TYPE].Value;
				}
				TaskData.mixMethod = "Each Dispense";
				TaskData.VortexMixer.matSpan = "";  // force to off
				if (Variables.Contains(EnumVarName.MIXTIP_MATTYPE))
				{
					TaskData.VortexMixer.matSpan = Variables[EnumVarName.MIXTIP_MATTYPE].Value;
				}
				TaskData.VortexMixer.acceleration = 0;
				if (Variables.Contains(EnumVarName.VORTEXMIXER_ACCELERATION))
				{
					TaskData.VortexMixer.acceleration = Variables[EnumVarName.VORTEXMIXER_ACCELERATION].IntegerValue;
				}
				TaskData.VortexMixer.speed = 0;
				if (Variables.Contains(EnumVarName.VORTEXMIXER_SPEED))
				{
					TaskData.VortexMixer.speed = Variables[EnumVarName.VORTEXMIXER_SPEED].IntegerValue;
				}
				TaskData.VortexMixer.time = 0;
				if (Variables.Contains(EnumVarName.VORTEXMIXER_TIME))
				{
					TaskData.VortexMixer.time = Variables[EnumVarName.VORTEXMIXER_TIME].IntegerValue;
				}
				TaskData.VortexMixer.waitForCompletion = false;
				if (Variables.Contains(EnumVarName.WAIT_FOR_COMPLETION))
				{
					TaskData.VortexMixer.waitForCompletion = Variables[EnumVarName.WAIT_FOR_COMPLETION].BoolValue;
				}
				// The lid-close setting is cleared to empty unless the task defines it.
				CommandBase.CloseEppendorfLid = string.Empty;
				if(Variables.Contains(EnumVarName.CLOSE_EPPENDORF_LID))
					CommandBase.CloseEppendorfLid = Variables[EnumVarName.CLOSE_EPPENDORF_LID].Value;

				if(ResidualVolumeMode == TaskData.ResidualVolumeMode.EXTERNAL
				   && Variables.Contains(EnumVarName.PRIME_CYCLES))
					CommandBase.InterPrimeCycles = Variables[EnumVarName.PRIME_CYCLES].IntegerValue;

				// In MANUAL mode the shared residual volume is left untouched. Otherwise the
				// fraction comes from BUFFER_PERCENT when present, and from the system
				// Tool_BufferPercent setting with EXTERNAL mode when not.
				if (ResidualVolumeMode != TaskData.ResidualVolumeMode.MANUAL)
				{
					float ResidualVolume = 0.0F;
					if (Variables.Contains(EnumVarName.BUFFER_PERCENT))
					{
						CommandBase.ResidualVolumeMode = ResidualVolumeMode;
						ResidualVolume = Variables[EnumVarName.BUFFER_PERCENT].SingleValue / 100.0F;
					}
					else 
					{
						CommandBase.ResidualVolumeMode = TaskData.ResidualVolumeMode.EXTERNAL;
						ResidualVolume = SysData.UofW.Settings.GetSingle("Tool_BufferPercent").SingleValue / 100.0F;
					}
					// The fraction is scaled by the tool's MaxVolume; a MaxVolume of 50 with a
					// buffer of 10 gives 50 × 0.10 = 5.0. TaskTool is non-null here because of the
					// earlier abort check.
					CommandBase.ResidualVolume = CommandBase.TaskTool.ToolClass.MaxVolume * ResidualVolume;
				}
				CommandBase.taskVariables = LoadTaskVariables();
				// The reaction flag defaults to NO_FUNCTION and becomes REACTION_ON only when the
				// task has SET_REACTION_TIME_AFTER.
				CommandBase.taskVariables.SetReactionAfter = TaskData.React.NO_FUNCTION;
				if(Variables.Contains(EnumVarName.SET_REACTION_TIME_AFTER))
				{
					CommandBase.taskVariables.SetReactionAfter = TaskData.React.REACTION_ON;
					float? Time = Variables[EnumVarName.SET_REACTION_TIME_AFTER].SingleValue;
				}
				if (ProcessMode == EnumProcessMode.Reversetracking)
				{
					// A Reversetracking run ends here with Complete, after the shared settings are
					// in place but before any dispensing.
					return TaskCompletion.Complete;
				}
				// Source and target are set again, and the liquid ID is set, just before the
				// procedure that reads them is created.
				SetSourceAndTarget(EnumGroupType.INPUT, EnumGroupType.OUTPUT);
				CommandBase.LiquidID = "Batch Addition Source";
				LH_Addition_BaseProcedure lh_aliquot = new LH_Addition_BaseProcedure();
				return lh_aliquot.Execute_LHAProcedure(this, null);
			}
			catch (Exception TaskErr)
			{
				// Abort messages are rethrown with their text unchanged. Any other error gets a
				// "[TASK:] name|message" prefix; for example, a task named B1 failing with X gives
				// "[TASK:] B1|X".
				if (ExceptionHandler.IsAbortedException(TaskErr.Message))
				{
					throw new Exception(TaskErr.Message, TaskErr);
				}
				throw new Exception(string.Format("[TASK:] {0}|{1}", Name, TaskErr.Message), TaskErr);
			}
			finally
			{
				// Exit runs on every path out of Execute: the Aborted return, the validation
				// return, the Reversetracking return, normal completion and rethrown errors.
				Exit();
			}
        }
    }
}
