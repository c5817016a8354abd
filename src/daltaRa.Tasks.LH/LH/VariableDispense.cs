/*
 * Defines a liquid-handling task that dispenses a separately set volume from one auxiliary source
 * tube into each output tube. The constructor fixes the task's settings: tool types, groups and
 * edit controls. LoadVariables builds the variable list once CheckTool has found a tool.
 * CheckForVariableVolumes adds one VariableVolume_n variable per output object. Execute and
 * ExecuteValidation read those variables into a per-tube float array and pass it to
 * LH_Addition_BaseProcedure, with the auxiliary group as source and the output group as target.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using daltaRa.Accessories;
using daltaRa.Commands;
using daltaRa.Common;
using static daltaRa.Common.TaskData;
using static daltaRa.Common.ToolData;
using daltaRa.Database;
using daltaRa.Data;
using daltaRa.Tasks.Common;
using TelroLix.Core;

namespace daltaRa.Tasks.LH
{
    [wfTask]
	public class VariableDispense : wfTaskBase, IDbXmlPersist
	{
        #region Constructor
		public VariableDispense() : base()
		{
			BaseName = "Variable Dispense";

			TaskID = "SD002";

			ForcedPreScanOutput = true;
			BitmapName = "VariableDispense.bmp";
			IsVisible = true;

			ToolType_Options = new List<EnumToolType>
			{
				EnumToolType.LH_1MLCHANNEL,
				EnumToolType.LH_300UL96TIP,
				EnumToolType.LH_384_PIN
			};

			EditTaskType = EnumTaskType.VALIDATION;
			CommonTool = false;
			// The per-tube array passed to LH_Addition_BaseProcedure relies on multi-volume mode,
			// and ExecuteValidation sets it again before it runs.
			MultiVolumeMode = true;
			ZeroVolumeAllowed = true;
			ResidualVolumeMode = ResidualVolumeMode.RVM_SHARE;
			TaskFunction = LHFunction.LH_FUNC_DIL;

			EditControl_Options = new List<daltaRa.Common.TaskData.EditControl>
			{
				daltaRa.Common.TaskData.EditControl.VOLUME,
				daltaRa.Common.TaskData.EditControl.VAR_SECONDGROUP
			};

			HasInputGroup = EnumHasGroup.NO;

			// The auxiliary group is the source in SetSourceAndTarget, so it is required and holds
			// a single object type.
			HasAuxGroup = EnumHasGroup.NECESSARY;
			AuxGroupID = "Source Tube";
			AuxObjectType = _STR.Cat("TUBE", "NIO_PORT", "NI_PORT", "LI_PORT");
			AuxRackFunction = "RACK";
			AuxIsType = EnumGroupIs.TYPE_SINGLE;
			AuxAccessories = _STR.Cat("7713", "7724", "7723"); //SRS 96, HE tip rack, 96 tips stack

			// The output group's object count sets how many VariableVolume_n variables
			// CheckForVariableVolumes creates.
			HasOutputGroup = EnumHasGroup.NECESSARY;
			OutputGroupID = "Output Tube";
			OutputObjectType = "TUBE";
			OutputRackFunction = "RACK";
			OutputIsType = EnumGroupIs.TYPE_MULTIPLE;
			TaskQtyValidation = "O=O";
			SecPerSample = 30;

			TaskProcedure = BaseName;
		}
        #endregion Constructor

        #region Main Functions

        #region LoadVariables
		public override void LoadVariables()
		{
			float av;

			try
			{
				CheckTool();

				// When CheckTool finds no tool, no variables are added and the task loads with an
				// empty variable set.
				if (TaskTool != null)
				{
					LoadToolVariables();

					av = TaskTool.ToolClass.MaxVolume;

					Variables.Add(new wfTaskVariable("Variable Volumes", EnumDataType.VOLUMELINE, "Variable Dispense Volumes", "NONE", 1.0M));
					Variables.Add(new wfTaskVariable(EnumVarName.Serial_Number, EnumDataType.CHOICE, "Requires Serial No. Tool", "Yes|No", "No", "", 2.0M, true));

					Variables["Variable Volumes"].IsDisabled = true;

					LH_Addition_BaseProcedure.LoadTaskVariables(this, TaskTool, "Variable Dispense Source", "Variable Dispense Settings");

					DisplayVariableLabel = "Vol Increments";
					DisplayVariableValue = "VolumeIncrement";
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
        #endregion LoadVariables

        #region AdjustVariables
		public override void AdjustVariables()
		{
			try
			{
				// Diluent_Liquid visibility follows isAirGapCompatible before the shared addition
				// adjustments run.
				ShowVariable(EnumVarName.Diluent_Liquid.ToString(), Variables, isAirGapCompatible);

				LH_Addition_BaseProcedure.AdjustVariables(this);
                AdjustVariableVolumeInputs();
			}
			catch (Exception ex)
			{
				Error(ex.Message);
			}
		}
        #endregion AdjustVariables

        #region LoadAccessory
		public override void LoadAccessory()
		{
			AccessoryBase.ManageAccessories(this);
		}
        #endregion LoadAccessory

        #region AdjustVariableVolumeInputs
        public void AdjustVariableVolumeInputs()
        {
        }
        #endregion AdjustVariableVolumeInputs

        #region EditControl
		public override void EditControl(object obj)
		{
			LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj);
		}
        #endregion EditControl

        #region Construct
		public override object Construct(string type, object index, DbTool taskTool = null)
		{
			float fVol;

			// Type names are matched case-insensitively, and any unknown type yields an empty
			// string.
			switch (type.ToUpper())
			{
				case "NOTE":
					// The index must be a boxed int, because the unboxing cast throws
					// InvalidCastException for any other type.
					return string.Format("Enter the dispense volume [Tube {0}]", (int)index);
				case "RANGE":
					fVol = 0;
					// The maximum volume is taken first from the taskTool argument, then from
					// ToolClassID, then from TaskTool, and stays 0 if none is available. For
					// example, a tool class with MaxVolume 1000 gives "ToolVol=1000,0".
					if (taskTool != null)
					{
						fVol = SysData.UofW.ToolClasses.GetSingle(taskTool.ToolClassID).MaxVolume;
					}
					else
					{
                        if (ToolClassID != string.Empty)
                        {
						    fVol = SysData.UofW.ToolClasses.GetSingle(ToolClassID).MaxVolume;
                        }
                        else
                        {
                            if (TaskTool != null)
                            {
                                fVol = TaskTool.ToolClass.MaxVolume;
                            }
                        }
					}
					return string.Format("ToolVol={0},0", fVol);
				case "UNITS":
					return "µL";
				default:
					return string.Empty;
			}
		}
        #endregion Construct

        #region CheckForVariableVolumes
        public void CheckForVariableVolumes()
        {
            // Each tube adds 0.001, giving 1.201, 1.202 and so on, which sorts the per-tube
            // variables after Variable Volumes (1.0) and before Serial_Number (2.0).
            decimal dSortOrder = 1.2M;
            for (int n1 = 0; n1 < OutputDeckGroup.ObjectCount; n1++)
            {
                string strVariableName = string.Format("VariableVolume_{0}", n1 + 1);
                dSortOrder += 0.001M;

                // Existing variables are kept, so repeated calls add only new tubes and never
                // duplicate one. Variables for tubes beyond the current count are not removed.
                if (!Variables.Contains(strVariableName))
                {
                    // The allowed range is 0 to the tool's maximum volume, which requires a
                    // non-null TaskTool. Execute returns before reaching this call when CheckTool
                    // finds no tool.
                    Variables.Add(new wfTaskVariable(strVariableName, EnumDataType.FLOAT, string.Format("Dispense Volume [Tube:{0}] ", n1 + 1), 0f, TaskTool.ToolClass.MaxVolume, 0, "µL", dSortOrder, false, -1));

                    // A value saved in the variables bank is restored, and UndoValue is set to it
                    // so that an undo returns to the restored value. The entry is then taken out
                    // of the bank.
                    Variables[strVariableName].Value = Variables.LoadFromVariablesBank(strVariableName);
                    Variables[strVariableName].UndoValue = Variables[strVariableName].Value;
                    Variables.RemoveFromVariablesBank(strVariableName);
                    Variables[strVariableName].EditGroup = 1;
                }
            }
        }
        #endregion CheckForVariableVolumes

        #region ExecuteValidation
		public override TaskCompletion ExecuteValidation()
		{
            // With no output group there is nothing to dispense into, so the task reports success.
            if (OutputDeckGroup == null)
            {
                return TaskCompletion.SUCCESS;
            }

            // The array is sized by ValidationCount, and a tube whose variable does not exist gets
            // 0. For example, a count of 3 with only VariableVolume_1 and _2 present gives [v1,
            // v2, 0].
            float[] fVariableVolumes = new float [ OutputDeckGroup.ValidationCount ];

            for (int n1 = 0; n1 < OutputDeckGroup.ValidationCount; n1++)
            {
                string strVariableName = string.Format("VariableVolume_{0}", n1 + 1);
                fVariableVolumes [n1] = 0f;
                if ( Variables.Contains( strVariableName ) )
                {
                    fVariableVolumes[n1] = Variables[strVariableName].SingleValue;
                }
            }

            LiquidID = "Diluent";
            MultiVolumeMode = true;
            SetSourceAndTarget(EnumGroupType.AUXILIARY, EnumGroupType.OUTPUT);
            LH_Addition_BaseProcedure lh = new LH_Addition_BaseProcedure();
            return lh.Execute_Validation(this, fVariableVolumes);
		}
        #endregion ExecuteValidation

		#region Execute
		public override TaskCompletion Execute()
		{
			try
			{
				TaskCompletion task;

				// CheckTool must resolve TaskTool before anything else, and a missing tool ends
				// the run with ERROR.
				CheckTool();

                if (TaskTool == null)
                {
                    return TaskCompletion.ERROR;
                }

                if (OutputDeckGroup == null)
                {
                    return TaskCompletion.SUCCESS;
                }
                // A Validate run takes the task's validation step, as the SPE tasks' Execute does.
                if (ProcessMode == EnumProcessMode.VALIDATE)
                    return ExecuteValidation();

				LiquidID = "Variable Dispense Reagent";
				float dVolume = 0;
                if (Variables.Contains(EnumVarName.Diluent_Volume))
                {
				    dVolume = Variables[EnumVarName.Diluent_Volume].SingleValue;
                }

                // Creating the per-tube variables first lets the loop below find a variable for
                // every output object.
                CheckForVariableVolumes();

                float[] fVariableVolumes = new float[OutputDeckGroup.ValidationCount];

                for (int n1 = 0; n1 < OutputDeckGroup.ValidationCount; n1++)
                {
                    string strVariableName = string.Format("VariableVolume_{0}", n1 + 1);
                    fVariableVolumes[n1] = 0f;
                    if (Variables.Contains(strVariableName))
                    {
                        fVariableVolumes[n1] = Variables[strVariableName].SingleValue;
                    }
                }

                LiquidID = "Variable Dispense Reagent";
				SetSourceAndTarget(EnumGroupType.AUXILIARY, EnumGroupType.OUTPUT);
				LH_Addition_BaseProcedure lh = new LH_Addition_BaseProcedure();
                task = lh.Execute_LHAProcedure(this, fVariableVolumes);

				return task;
			}
			catch (Exception ex)
			{
				// An aborted exception is rethrown with its message unchanged, so message-based
				// abort detection further up still matches. Any other exception is prefixed as
				// "[TASK:] name|message".
				if (ExceptionHandler.IsAbortedException(ex.Message))
				{
					throw new Exception(ex.Message, ex);
				}
				throw new Exception(string.Format("[TASK:] {0}|{1}", Name, ex.Message), ex);
			}
			finally 
			{
				// Exit runs on every path, including the early ERROR and SUCCESS returns, the
				// validation branch and thrown exceptions.
				Exit();
            }
        }
        #endregion Execute

        #endregion Main Functions
	}
}
