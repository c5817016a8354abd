/*
 * Defines an aliquot task that moves a sample from one input tube to output tubes, using one of
 * two listed tool types. The constructor fixes the task's groups and tool options. LoadVariables
 * builds the volume and transfer settings once a tool is found. AdjustVariables adds or removes
 * the variables of accessory 7712 to match the output deck group. ExecuteValidation and Execute
 * both set the liquid ID, single-volume mode and input-to-output routing before handing the task
 * to a new LH_Aliquot_BaseProcedure.
 */
using System;
using daltaRa.Accessories;
using daltaRa.Commands;
using daltaRa.Common;
using static daltaRa.Common.ToolData;
using daltaRa.Data;
using TelroLix.Core;
using daltaRa.Database;
using daltaRa.Tasks.Common;

namespace daltaRa.Tasks.LH
{
	[wfTask]
	public class AliquotSample : wfTaskBase
	{
		public AliquotSample() : base()
		{
			TaskID                     = "TKD002";
			IsVisible					= true;
			BaseName					= "Aliquot Sample";
			SortOrder					= gTaskSortOrder.ALIQUOT_SAMPLE;
			EditTaskType				= EnumTaskType.FIXED_SETTINGS;
			HasInputGroup				= EnumHasGroup.MANDATORY;
			ResidualVolumeMode			= TaskData.ResidualVolumeMode.EXTERNAL;
			TaskFunction				= TaskData.LHFunction.ALIQUOT;
			SingleSource				= true;
			//Input radiocontrol initialize
			InputGroupID				= "Sample Tube";
			InputObjectType				= "TUBE";
			InputRackFunction			= "RACK";
			InputIsType					= EnumGroupIs.MUTUAL_EXCLUSIVE;
			//ToolSelction radiocontrol initialize
			ToolType_Options			= new System.Collections.Generic.List<EnumToolType>() { EnumToolType.MC384_50ul, EnumToolType.MC384_150ul };
			CommonTool					= false;
			//HasAuxGroup
			HasAuxGroup					= EnumHasGroup.OPTIONAL;

			//Output radiocontrol initialize
			HasOutputGroup				= EnumHasGroup.MANDATORY;
			OutputGroupID				= "Output Tube";
			OutputObjectType			= _STR.Cat("TUBE", "INTERFACE");
			OutputRackFunction			= _STR.Cat("RACK", "INTERFACE");
			OutputIsType				= EnumGroupIs.MULTIPLE_MEMBER_EXCLUDING;
			// The same accessory ID is compared with the output deck group's RackClassID in
			// AdjustVariables.
			OutputAccessories = "7712";
			TaskQtyValidation			= "O=I";
			SecPerSample				= 30;
			WashGroup					= EnumGroupType.TOOL;
			PrimeGroup					= EnumGroupType.TOOL;
			TaskProcedure 				= BaseName;
		}


		protected override void Dispose(bool disposing) {
			base.Dispose(disposing);
		}

		public override void LoadVariables()
		{
			try
			{
				int ToolVol = 10;
				// If CheckTool leaves no task tool, nothing is added here, and AdjustVariables
				// then returns early on the empty list.
				CheckTool();
				if (CommandBase.TaskTool != null)
				{
					LoadToolVariables();
					ToolVol = CommandBase.TaskTool.ToolClass.MaxVolume;

					//Mandatory Variables
					Variables.Add(new wfTaskVariable(EnumVarName.VOLUME, EnumDataType.Single, "Sample Volume", 1, ToolVol, 0, "µL", 0.0M, false));
					Variables.Add(new wfTaskVariable(EnumVarName.SAPPHIRE_PIERCER, EnumDataType.List, "Requires Serial No. Tool", "Yes|No", "No", "", 0.0M, true));
					LH_Aliquot_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool, "Sample", "Sample Transfer Settings");
					DisplayVariableLabel = "Sample Volume";
					DisplayVariableValue = EnumVarName.VOLUME.ToString();
				}
			}
			catch (DbException dbx)
			{
				// Only database and workflow exceptions are reported through Error; any other
				// exception leaves LoadVariables to its caller.
				Error(dbx.Message);
			}
			catch (wfException wfx)
			{
				Error(wfx.Message);
			}
		}

        public override void AdjustVariables()
        {
			if(Variables == null || Variables.Count == 0)
				return;

            try
            {
                // The accessory variables are loaded only when the output group holds an installed
                // 7712 rack; every other case removes them, so a change of output group brings the
                // variable list back in step.
                if (OutputDeckGroup != null && OutputDeckGroup.IsInstalledAccessory && OutputDeckGroup.RackClassID == "7712")
                {
                    AccessoryBase.AccCommand(new object[] { this }, "LoadAccVariables", "7712");
                }
                else
                {
                    AccessoryBase.AccCommand(new object[] { this }, "RemoveAccVariables", "7712");
                }
                // The shared aliquot adjustment runs after the accessory step, on whatever
                // variable set that step left.
                LH_Aliquot_BaseProcedure.AdjustVariables(this);
            }
            catch (Exception err)
            {
                Error(err.Message);
            }
        }
		

		public override object Construct(string type, object index)
		{
			// Returns an empty string for every type and index.
			return string.Empty;
		}

		public override TaskCompletion ExecuteValidation() {
			
			CommandBase.LiquidID = "Sample";
			MultiVolumeMode = false;
			// LiquidID, MultiVolumeMode and the input-to-output pairing are set before the
			// procedure is created, because the procedure receives this task and runs from its
			// settings.
			SetSourceAndTarget(EnumGroupType.INPUT, EnumGroupType.OUTPUT);
			LH_Aliquot_BaseProcedure lh_aliquot = new LH_Aliquot_BaseProcedure();
			return lh_aliquot.Execute_Validation(this);

		}

		public override TaskCompletion Execute()
		{
			// A Validate run takes the task's validation step, as the SPE tasks' Execute does.
			if (ProcessMode == EnumProcessMode.VALIDATE)
				return ExecuteValidation();
			CommandBase.LiquidID = "Sample";
			MultiVolumeMode = false;
			SetSourceAndTarget(EnumGroupType.INPUT, EnumGroupType.OUTPUT);
			LH_Aliquot_BaseProcedure lh_aliquot = new LH_Aliquot_BaseProcedure();
			// Execute passes null as the second argument, while validation uses the one-argument
			// Execute_Validation.
			return lh_aliquot.Execute_LHAProcedure(this, null);

		}

	}
}
