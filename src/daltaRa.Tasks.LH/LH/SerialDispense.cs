using System;
using System.Collections.Generic;

using daltaRa.Accessories;
using daltaRa.Common;
using daltaRa.Commands;
using static daltaRa.Common.TaskData;
using daltaRa.Database;
using daltaRa.Tasks.Common;
using static daltaRa.Tasks.Common.Task_Interface;
using static daltaRa.Common.ToolData;
using daltaRa.Data;

namespace daltaRa.Tasks.LH
{
  using EditControlEnum = EditControl;

  [wfTask]
  public class SerialDispense : wfTaskBase, IDbXmlPersist , iTask
  {
    public SerialDispense():base()
    {
      this.BaseName                 = "Serial Dispense";       // Basic Name of the Task
      this.TaskID                   = "SD001";

      this.BitmapName               = "SerialDispense.bmp";    // ( 16x16 ) Image for Task representation
      this.IsVisible                = true;

      // Both physical and virtual serial tools are allowed; Execute also treats the virtual
      // solution tool type separately.
      this.ToolType_Options         = new List<EnumToolType>{ EnumToolType.PhysicalTool,EnumToolType.VirtualSerialTool }; // States is this tasks supports both physical and virtual tools
      this.EditTaskType             = EnumTaskType.LiquidTransferType;   // Set Type of Task for this task
      this.CommonTool               = false;                   // The task by design is not using a common tool
      this.MultiVolumeMode          = true;

      this.ResidualVolumeMode       = ResidualVolumeMode.User;
      this.TaskFunction             = LHFunction.Other;

      this.EditControl_Options      = new List<EditControl> { EditControlEnum.GroupSetting }; // Which Group Setting dialog to launch

      this.HasInputGroup            = EnumHasGroup.No;
      this.HasAuxGroup              = EnumHasGroup.Yes;
      this.AuxGroupID               = "Source Tube";
      this.AuxObjectType            = _STR.Cat( "TUBE", "NIO_PORT", "NI_PORT", "LI_PORT" );
      this.AuxRackFunction          = "RACK" ;
      this.AuxIsType                = EnumGroupIs.None;
      this.AuxAccessories           = _STR.Cat( "7713", "7724", "7723");

      this.HasOutputGroup           = EnumHasGroup.Yes;
      this.OutputGroupID            = "Output Tube";
      this.OutputObjectType         = "TUBE";
      this.OutputRackFunction       = "RACK";
      this.OutputIsType             = EnumGroupIs.Different;

      this.SecPerSample             = 30;

      this.TaskProcedure            = BaseName;
    }

    public override void LoadVariables()
    {
      try
      {
        // A fallback of 10 is used only when no tool is found, and in that case no variables are
        // added at all.
        int Edit_MaxVolume = 10;
        CheckTool();
        if (TaskTool != null)
        {
          LoadToolVariables();
          // The start volume's upper limit follows the current tool's maximum volume.
          Edit_MaxVolume = TaskTool.ToolClass.MaxVolume;
          Variables.Add(new wfTaskVariable("StartVolume", EnumDataType.Single, "Starting Dispense Volume", 0, Edit_MaxVolume, 0, "µL", 0.0M, true));
          Variables.Add(new wfTaskVariable(EnumVarName.Task_SerialNumberRequired, EnumDataType.Option, "Requires Serial No. Tool", "Yes|No", "No", "", 0.0M, true));
          Variables.Add(new wfTaskVariable("VolumeIncrement", EnumDataType.Float, "Volume Increment", 0, 0, 0, "µL", (decimal)(0.1), true));
          // Load Block Definitions 
          LH_Addition_BaseProcedure.LoadTaskVariables(this, TaskTool, "Serial Dispense Solution", "Serial Dispense Settings");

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

    public override void AdjustVariables()
    {
      try
      {
        ShowVariable( EnumVarName.Aspirate_AirGapVolume.ToString(), Variables, isAirGapCompatible );
        // Display only the Defined Block Variables
        LH_Addition_BaseProcedure.AdjustVariables( this );
      }
      catch (Exception ex) { Error(ex.Message); }

    }

    public override void EditControl(object obj)
    {
      // Display Edit Dialog
      LH_BaseProcedure.Instance.DoEditControl(this, (Boolean)obj);
    }

    public override void LoadAccessory()
    {
      // Manage the Accessory Mapping with Accessory Objects
      AccessoryBase.ManageAccessories(this);
    }

    public override object Construct(String type, object index)
    {
      // This task builds nothing from Construct and always returns an empty string.
      return "";
    }

    public override TaskCompletion ExecuteValidation()
    {
      // We're operating in a "SerialDispense" mode, where the "OutputDeckGroup" really is a collection of destination tubes, all possibly with different volume settings
      // we need to get the settings for each tube, so that we generate a multi-volume percent for the mix 1:4 algorithm
      // Serial dispense in Validation mode is weird. We want it based on Source Group and Destination Type.  We need ALL
      // of the destination tubes, and the average of their diluted volume (i.e. ResidualVolume keeps track of this) - we need to use that
      // to calculate the percentage of solvent required using the mix 1:4 algorithm

      // First, we need all the destination target information
      Single Start = Variables["StartVolume"].SingleValue;
      Single Increment = Variables["VolumeIncrement"].SingleValue;

      if (OutputDeckGroup == null) return TaskCompletion.Valid;

      // How many destination tubes are there?
      Int32 count = OutputDeckGroup.ValidationCount; // SMT-7307
      Single[] VolumeSplit = new Single[count];

      for (Int32 i = 0; i < count; i++) // SMT-7307
      {
        // Same per-tube volume rule as Execute: Start + i * Increment, with any negative result
        // set to 0 so a falling series never asks for a negative dispense.
        if ((Start + (i * Increment)) < 0) VolumeSplit[i] = 0;
        else VolumeSplit[i] = (Start + (i * Increment));
      }

      CommandBase.LiquidID = "Diluent";

      // Validation runs with multi-volume mode switched off, and VolumeSplit is not passed on
      // (null goes to Execute_Validation), so the per-tube volumes built above do not reach the
      // validation call.
      MultiVolumeMode = false;
      SetSourceAndTarget(EnumGroupType.Source_Aux, EnumGroupType.Destination);

      LH_Addition_BaseProcedure COP = new LH_Addition_BaseProcedure();
      return COP.Execute_Validation(this, null);
    }

    public override TaskCompletion Execute()
    {
      CommandBase.LiquidID = "Serial Dispense Reagent";

      try
      {
        CheckTool();
        if (TaskTool == null) return TaskCompletion.Failed;
        // A task with no output group has nothing to dispense and counts as valid, whereas a
        // missing tool fails the task.
        if (OutputDeckGroup == null) return TaskCompletion.Valid;
        // A Validate run takes the task's validation step, as the SPE tasks' Execute does.
        if (ProcessMode == EnumProcessMode.VALIDATE)
            return ExecuteValidation();

        // We're operating in a "SerialDispense" mode, where the "OutputDeckGroup" really is a collection of destination tubes, all possibly with different volume settings
        // we need to get the settings for each tube, so that we generate a multi-volume percent for the mix 1:4 algorithm
        // Serial dispense in Validation mode is weird. We want it based on Source Group and Destination Type.  We need ALL
        // of the destination tubes, and the average of their diluted volume (i.e. ResidualVolume keeps track of this) - we need to use that
        // to calculate the percentage of solvent required using the mix 1:4 algorithm
        CommandBase.TaskFunction = this.TaskFunction;

        // First, we need all the destination target information
        Single Solution_Volume = Variables.Contains(EnumVarName.Task_SolutionVolume) ? Variables[EnumVarName.Task_SolutionVolume].SingleValue : 0;
        Single Start = Variables["StartVolume"].SingleValue;
        Single Increment = Variables["VolumeIncrement"].SingleValue;

        // How many destination tubes are there?
        Int32 count = OutputDeckGroup.ValidationCount; // SMT-7307
        Single[] VolumeSplit = new Single[count];

        // Tube i gets Start + i * Increment, floored at zero. Example: Start 100, Increment -30,
        // four tubes gives 100, 70, 40, 10; a fifth tube would go to -20 and is set to 0.
        for (Int32 i = 0; i < count; i++) // SMT-7307
        {
          if ((Start + (i * Increment)) < 0) VolumeSplit[i] = 0;
          else VolumeSplit[i] = (Start + (i * Increment));
        }

        SetPiercerMode();
        SetFlowRateAdjustments();

        Boolean UseGlobalSettings = Variables.Contains(EnumVarName.Task_UseGlobalSettings) ? Variables[EnumVarName.Task_UseGlobalSettings].SingleValue == 1 : false;

        // Use Residual Volume Settings
        if (ToolType != EnumToolType.VirtualSolutionTool)
        {
          // Check for Intermittent Prime Setting
          if (ResidualVolumeMode == ResidualVolumeMode.User)
          {
            // Intermittent prime cycles are applied only in user residual mode and only when the
            // tool defines that variable.
            if (Variables.Contains(EnumVarName.Tool_IntermittentPrimeCycles))
              CommandBase.InterPrimeCycles = Variables[EnumVarName.Tool_IntermittentPrimeCycles].IntegerValue;
          }

          // Check for reusable tool
          if (ResidualVolumeMode != ResidualVolumeMode.None)
          {
            Single ResidualVolumeCalc = 0;
            if (Variables.Contains(EnumVarName.Tool_ResidualVolume))
            {
              CommandBase.ResidualVolumeMode = ResidualVolumeMode;
              // The stored residual setting is a percent of the tool's maximum volume. Example: 5
              // on a 1000 µL tool gives 0.05, so 50 µL residual.
              ResidualVolumeCalc = Variables[EnumVarName.Tool_ResidualVolume].SingleValue / 100;
            }
            else
            {
              // With no residual variable on the task, user mode is forced and the system-wide
              // buffer percent from settings is used in its place.
              CommandBase.ResidualVolumeMode = ResidualVolumeMode.User;
              ResidualVolumeCalc = SysData.UofW.Settings.GetSingle("Tool_BufferPercent").SingleValue / 100;
            }
            // Residual volume is always derived from the tool's maximum volume, not from the
            // volumes being dispensed.
            CommandBase.ResidualVolume = (TaskTool.ToolClass.MaxVolume * ResidualVolumeCalc);
          }
        }

        // Load Parameters Value from Database
        CommandBase.taskVariables = LoadTaskVariables();

        // These checks run only when auto-saving, so negative or zero settings are not stopped on
        // a normal run; negative tube volumes are still floored at 0 above.
        if (ProcessMode == EnumProcessMode.AutoSave)
        {
          try
          {
            // Settings are checked only when a source tube is set and at least one destination is
            // not skipped, so an unfinished task can still be auto-saved.
            if (AuxGroupIndex > -1 && UnSkippedGroupIndex(EnumGroupType.Destination) > -1)
            {
              if (Start < 0)
                Validate("A valid Starting Volume for the serial dispense has not been set for this task");
              // An increment of zero is rejected, while a negative increment is accepted, giving a
              // falling series.
              if (Increment == 0)
                Validate("A valid Volume Increment for the serial dispense has not been set for this task");
            }
          }
          catch { return TaskCompletion.Invalid; }
        }

        CommandBase.LiquidID = "Serially Dispensed volumes";
        // The source is the aux group (the single source tube) and the targets are the output
        // tubes, in the order matching VolumeSplit.
        SetSourceAndTarget(EnumGroupType.Source_Aux, EnumGroupType.Destination);
        LH_Addition_BaseProcedure COP = new LH_Addition_BaseProcedure();
        return COP.Execute_LHAProcedure(this, VolumeSplit);
      }
      catch (Exception ex)
      {
        // Check for user aborted exception - no need to include irrelevent message.
        if (ExceptionHandler.IsAbortedException(ex.Message))
          throw new Exception(ex.Message, ex);
        else
          throw new Exception(String.Format("[TASK:] {0}|{1}", this.Name, ex.Message), ex);
      }
      finally
      {
        // Exit runs on success, on every early return and on any exception.
        Exit();
      }
    }

  }
}
