/*
 * Defines five liquid-handling task types that add a liquid from a source group into output tubes:
 * add reagent and react, add diluent, add internal standard, add reagent, and add surrogate. Each
 * constructor fills in fixed task metadata, such as the allowed tool types, the editable controls,
 * the auxiliary source group, the one-to-one output group and the seconds per sample.
 * LoadVariables builds the editable parameters, with the transfer volume capped by the selected
 * tool's MaxVolume, and hands the remaining settings to LH_Addition_BaseProcedure. Execute writes
 * the liquid name to CommandBase, sets source and target groups, and runs the shared addition
 * procedure, or runs ExecuteValidation instead when ProcessMode is VALIDATE. The classes differ
 * only in labels, limits, tool choices and a few extra steps.
 */
using System;
using System.Collections.Generic;

using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Data;
using daltaRa.Tasks.Common;

namespace daltaRa.Tasks.LH
{
   #region << CLASS DEFINITION >>

   /// <summary>
   /// Add a reagent/chemical to a tube
   /// </summary>
   [wfTaskAttribute]
   public class AddReagentAndReact : wfTaskBase, daltaRa.Database.IDbXmlPersist, daltaRa.Tasks.Common.Task_Interface.iTask
   {
      #region << Constructor >>

      /// <summary>
      /// Initializes a new instance of the <see cref="AddReagentAndReact"/> class.
      /// </summary>
      public AddReagentAndReact()
         : base()
      {
         // BaseName is copied into TaskProcedure at the end of the constructor, so both start with
         // the same text. Changing BaseName afterwards does not update TaskProcedure.
         this.BaseName = "Add Reagent and React";
         this.SortOrder = daltaRa.Common.gTaskSortOrder.ADD_REAGENT_AND_REACT;
         // Each class in this file has a different TaskID (TKD010, TKD009, TKD105, TKD001,
         // TKD006); keep the IDs distinct if another task is added.
         this.TaskID = "TKD010";
         this.BitmapName = "AddReagent.bmp";
         this.IsVisible = true;
         // Three tool types can be chosen here. The internal standard and surrogate tasks leave
         // out FINE_FIXED_TIP.
         this.ToolType_Options = new List<daltaRa.Common.ToolData.EnumToolType> { daltaRa.Common.ToolData.EnumToolType.DISPOSABLE_SAMPLE_TIP, daltaRa.Common.ToolData.EnumToolType.DISPOSABLE_TIP, daltaRa.Common.ToolData.EnumToolType.FINE_FIXED_TIP };
         this.EditTaskType = EnumTaskType.PARAMETRIC;
         this.CommonTool = false;
         this.ResidualVolumeMode = daltaRa.Common.TaskData.ResidualVolumeMode.IN_TARGET;
         this.TaskFunction = daltaRa.Common.TaskData.LHFunction.Add;
         // Both ToolType and Wash are editable for this task. The internal standard and surrogate
         // tasks offer only Wash.
         this.EditControl_Options = new List<daltaRa.Common.TaskData.EditControl> { daltaRa.Common.TaskData.EditControl.ToolType, daltaRa.Common.TaskData.EditControl.Wash };
         // There is no input group. The liquid comes from the auxiliary group instead, which is
         // chosen once (ONE_TIME) and used as a single source per set.
         this.HasInputGroup = EnumHasGroup.NO_GROUP;
         this.HasAuxGroup = EnumHasGroup.ONE_TIME;
         this.AuxGroupID = "Reagent Source";
         // Accepted source object kinds are a tube or one of the listed ports, combined by
         // _STR.Cat together with empty padding arguments. All five classes use the same list.
         this.AuxObjectType = daltaRa.Common._STR.Cat("TUBE", "NIO_PORT", "NI_PORT", "LI_PORT", "", "", "", "", "", "", "", "", "", "");
         this.AuxRackFunction = "RACK";
         this.AuxIsType = daltaRa.Common.EnumGroupIs.SINGLE_PER_SET;
         // Accessory codes for the source are packed the same way as AuxObjectType and passed as
         // given.
         this.AuxAccessories = daltaRa.Common._STR.Cat("7713", "7724", "7723", "", "", "", "", "", "", "", "", "", "", "");
         // The output group is also chosen once, and each entry maps one to one, in contrast to
         // the single source per set above.
         this.HasOutputGroup = EnumHasGroup.ONE_TIME;
         this.OutputGroupID = "Output Tube";
         this.OutputObjectType = "TUBE";
         this.OutputRackFunction = "RACK";
         this.OutputIsType = EnumGroupIs.ONE_TO_ONE;
         // Thirty seconds per sample is used by every task here except AddInternalStandard, which
         // uses 15.
         this.SecPerSample = 30;
         // Wash and prime both refer to the input liquid group, which is also the source passed to
         // SetSourceAndTarget in ExecuteValidation and Execute.
         WashGroup = EnumGroupType.INPUT_LIQUID_TYPE;
         PrimeGroup = EnumGroupType.INPUT_LIQUID_TYPE;
         TaskProcedure = BaseName;
      }

      #endregion

      #region  << IDbProcedurePersist Members >>

      /// <summary>
      /// Load Variable
      /// </summary>        
      public override void LoadVariables()
      {
         // Only database and workflow exceptions are caught and reported through Error. Any other
         // exception goes to the caller, possibly after some variables have already been appended.
         try
         {
            // The default of 10 is replaced by the tool's MaxVolume before any variable uses it.
            int maxVol = 10; // sets the default MaxVolume
            CheckTool();
            // When no task tool is available, nothing is appended to Variables and the display
            // label and value keep their previous values, so the task shows no editable volume.
            if (CommandBase.TaskTool != null)
            {
               // Tool variables are loaded first, and maxVol is then read from the same tool.
               LoadToolVariables();
               maxVol = CommandBase.TaskTool.ToolClass.MaxVolume;
               // The reagent volume is bounded by 0 and the tool's MaxVolume, in µL. For a tool
               // with MaxVolume 200, entries from 0 to 200 are allowed. AddReagent uses a lower
               // bound of 1 instead.
               Variables.Add(new wfTaskVariable(EnumVarName.TRANSFER_VOL, EnumDataType.REAL, "Reagent Volume", 0.0f, maxVol, 0, "µL", 0.0m, false));
               // The serial-number tool requirement is a Yes|No choice that defaults to No.
               Variables.Add(new wfTaskVariable(EnumVarName.REQUIRE_SERIAL_NO_TOOL, EnumDataType.STRING_LIST, "Requires Serial No. Tool", "Yes|No", "No", "", 0.0m, true));
               // Only this class adds a minimum reaction time: an integer from 0 to 3000 minutes.
               // This, and the air-gap step in AdjustVariables, is what sets it apart from
               // AddReagent.
               Variables.Add(new wfTaskVariable(EnumVarName.REACTION_MIN_TIME, EnumDataType.INT, "Minimum Reaction time", 0.0f, 3000, 0, "min", 0.1m, false));
               // The shared loader appends the remaining transfer settings under the "Reagent"
               // label. Its section title differs from AddReagent's by the words "and React".
               LH_Addition_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool, "Reagent", "Reagent Transfer and React Settings");
               // DisplayVariableValue holds the enum name of TRANSFER_VOL as a string. It must
               // match the name used when that variable was added, or the displayed value cannot
               // be resolved to it.
               DisplayVariableLabel = "Reag Volume";
               DisplayVariableValue = EnumVarName.TRANSFER_VOL.ToString();
            }
         }
         catch (daltaRa.Database.DbException exc) { Error(exc.Message); }
         catch (wfException exc) { Error(exc.Message); }
      }

      #endregion

      #region  << IDbXmlPersist Members >>

      /// <summary>
      /// Adjust the Variables according to re-load (Instrument) mechanism
      /// </summary>
      public override void AdjustVariables()
      {
         // Unlike LoadVariables, this catches every exception type and reports it through Error.
         try
         {
            // The air-gap volume variable is shown or hidden according to isAirGapCompatible
            // before the shared adjustment runs. No other class in this file takes this step.
            ShowVariable(EnumVarName.AIR_GAP_VOL.ToString(), Variables, isAirGapCompatible);
            LH_Addition_BaseProcedure.AdjustVariables(this);
         }
         catch (Exception exc) { Error(exc.Message); }
      }

      #endregion

      #region  << iTask Members >>

      /// <summary>
      /// DoEditControl
      /// </summary>
      /// <param name="obj"></param>
      public override void EditControl(object obj) { LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj); }

      /// <summary>
      /// Load the Accessory
      /// </summary>
      public override void LoadAccessory()
      {
         // The task itself is handed to the accessory manager, which has access to the accessory
         // lists set in the constructor.
         Accessories.AccessoryBase.ManageAccessories(this);
      }

      /// <summary>
      /// Construct the Instruction for the Task.
      /// </summary>
      public override object Construct(string type, object index)
      {
         // Returns an empty string whatever type and index are given. This task builds no
         // instruction text here.
         return string.Empty; // default returns empty string
      }

      /// <summary>
      /// Do Validation step for the task
      /// </summary>
      /// <returns>returns TaskCompletion</returns>
      public override TaskCompletion ExecuteValidation()
      {
         // The liquid name is written to CommandBase before the procedure is created, so the
         // procedure run below sees "Reagent" for this task.
         CommandBase.LiquidID = "Reagent";
         // Validation always runs with MultiVolumeMode turned off.
         MultiVolumeMode = false;
         // The source is the input liquid group and the target is the first output group. Execute
         // uses the same pair.
         SetSourceAndTarget(EnumGroupType.INPUT_LIQUID_TYPE, EnumGroupType.OUTPUTA_LIQUID_TYPE);
         // Each call creates its own LH_Addition_BaseProcedure instead of reusing one.
         LH_Addition_BaseProcedure Proc = new LH_Addition_BaseProcedure();
         // Null is passed as the second argument, and the procedure's TaskCompletion is returned
         // as is.
         return Proc.Execute_Validation(this, null);
      }

      /// <summary>
      /// Construct the Instruction for the Task.
      /// </summary>
      public override TaskCompletion Execute()
      {
         // A Validate run takes the task's validation step, as the SPE tasks' Execute does.
         if (ProcessMode == EnumProcessMode.VALIDATE)
            return ExecuteValidation();
         // This repeats the validation setup except for MultiVolumeMode, which Execute leaves at
         // whatever value it already holds.
         CommandBase.LiquidID = "Reagent";
         SetSourceAndTarget(EnumGroupType.INPUT_LIQUID_TYPE, EnumGroupType.OUTPUTA_LIQUID_TYPE);
         LH_Addition_BaseProcedure Proc = new LH_Addition_BaseProcedure();
         // The normal run goes through Execute_LHAProcedure rather than Execute_Validation, with
         // the same arguments.
         return Proc.Execute_LHAProcedure(this, null);
      }

      #endregion
   }

   #endregion

   #region << CLASS DEFINITION >>

   /// <summary>
   /// Configures the add-diluent task. Apart from its labels, it differs from AddReagent in having
   /// an empty bitmap name, no prime group, an explicitly empty OutputAccessories, and a
   /// LoadVariables that does nothing when Reloadvariables is false.
   /// </summary>
   [wfTaskAttribute]
   public class AddDiluent : wfTaskBase, daltaRa.Database.IDbXmlPersist, daltaRa.Tasks.Common.Task_Interface.iTask
   {
      #region << Constructor >>

      /// <summary>
      /// Initializes a new instance of the <see cref="AddDiluent"/> class.
      /// </summary>
      public AddDiluent()
         : base()
      {
         this.BaseName = "Add Diluent";
         this.SortOrder = daltaRa.Common.gTaskSortOrder.ADD_DILUENT;
         this.TaskID = "TKD009";
         // No bitmap file is named for this task, unlike the other four.
         this.BitmapName = "";
         this.IsVisible = true;
         this.ToolType_Options = new List<daltaRa.Common.ToolData.EnumToolType> { daltaRa.Common.ToolData.EnumToolType.DISPOSABLE_SAMPLE_TIP, daltaRa.Common.ToolData.EnumToolType.DISPOSABLE_TIP, daltaRa.Common.ToolData.EnumToolType.FINE_FIXED_TIP };
         this.EditTaskType = EnumTaskType.PARAMETRIC;
         this.CommonTool = false;
         this.ResidualVolumeMode = daltaRa.Common.TaskData.ResidualVolumeMode.IN_TARGET;
         this.TaskFunction = daltaRa.Common.TaskData.LHFunction.Add;
         this.EditControl_Options = new List<daltaRa.Common.TaskData.EditControl> { daltaRa.Common.TaskData.EditControl.ToolType, daltaRa.Common.TaskData.EditControl.Wash };
         this.HasInputGroup = EnumHasGroup.NO_GROUP;
         this.HasAuxGroup = EnumHasGroup.ONE_TIME;
         this.AuxGroupID = "Diluent Source";
         this.AuxObjectType = daltaRa.Common._STR.Cat("TUBE", "NIO_PORT", "NI_PORT", "LI_PORT", "", "", "", "", "", "", "", "", "", "");
         this.AuxRackFunction = "RACK";
         this.AuxIsType = daltaRa.Common.EnumGroupIs.SINGLE_PER_SET;
         this.AuxAccessories = daltaRa.Common._STR.Cat("7713", "7724", "7723", "", "", "", "", "", "", "", "", "", "", "");
         this.HasOutputGroup = EnumHasGroup.ONE_TIME;
         this.OutputGroupID = "Output Tube";
         this.OutputObjectType = "TUBE";
         this.OutputRackFunction = "RACK";
         this.OutputIsType = EnumGroupIs.ONE_TO_ONE;
         // Output accessories are set explicitly to an empty string. The other classes do not
         // assign this property.
         this.OutputAccessories = "";
         this.SecPerSample = 30;
         // Only the wash group is set. PrimeGroup is not assigned in this constructor, unlike in
         // the other tasks in this file.
         WashGroup = EnumGroupType.INPUT_LIQUID_TYPE;
         TaskProcedure = BaseName;
      }

      #endregion

      #region  << IDbProcedurePersist Members >>

      /// <summary>
      /// Load Variable
      /// </summary>        
      public override void LoadVariables()
      {
         // Only database and workflow exceptions are reported through Error. Any other exception
         // goes to the caller.
         try
         {
            // When Reloadvariables is false, the method returns before CheckTool, so Variables,
            // the display label and the display value are left exactly as they were.
            if (!Reloadvariables)
               return;
            int maxVol = 10; // sets the default MaxVolume
            CheckTool();
            // With no task tool, no diluent variables are added.
            if (CommandBase.TaskTool != null)
            {
               LoadToolVariables();
               maxVol = CommandBase.TaskTool.ToolClass.MaxVolume;
               // The diluent volume is bounded by 1 and the tool's MaxVolume, so an empty transfer
               // of 0 µL cannot be entered.
               Variables.Add(new wfTaskVariable(EnumVarName.TRANSFER_VOL, EnumDataType.REAL, "Diluent Volume", 1.0f, maxVol, 0, "µL", 0.0m, false));
               Variables.Add(new wfTaskVariable(EnumVarName.REQUIRE_SERIAL_NO_TOOL, EnumDataType.STRING_LIST, "Requires Serial No. Tool", "Yes|No", "No", "", 0.0m, true));            
               // The remaining diluent settings are appended by the shared loader under its own
               // section title.
               LH_Addition_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool, "Diluent", "Diluent Transfer Settings");
               DisplayVariableLabel = "Diluent Volume";
               DisplayVariableValue = EnumVarName.TRANSFER_VOL.ToString();
            }
         }
         catch (daltaRa.Database.DbException exc) { Error(exc.Message); }
         catch (wfException exc) { Error(exc.Message); }
      }

      #endregion

      #region  << IDbXmlPersist Members >>

      /// <summary>
      /// Adjust the Variables according to re-load (Instrument) mechanism
      /// </summary>
      public override void AdjustVariables()
      {
         // This catches every exception type from the shared adjustment and reports it through
         // Error.
         try
         {
            // No air-gap step is taken here; only the shared adjustment runs.
            LH_Addition_BaseProcedure.AdjustVariables(this);
         }
         catch (Exception exc) { Error(exc.Message); }
      }

      #endregion

      #region  << iTask Members >>

      /// <summary>
      /// DoEditControl
      /// </summary>
      /// <param name="obj"></param>
      public override void EditControl(object obj) { LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj); }
      
      /// <summary>
      /// Load the Accessory
      /// </summary>
      public override void LoadAccessory()
      {
         // The task itself is handed to the accessory manager, including the explicitly empty
         // output accessory list.
         Accessories.AccessoryBase.ManageAccessories(this);
      }

      /// <summary>
      /// Construct the Instruction for the Task.
      /// </summary>
      public override object Construct(string type, object index)
      {
         // Returns an empty string regardless of its arguments.
         return string.Empty; // default returns empty string
      }

      /// <summary>
      /// Do Validation step for the task
      /// </summary>
      /// <returns>returns TaskCompletion</returns>
      public override TaskCompletion ExecuteValidation()
      {
         // The liquid name "Diluent" is written to CommandBase before the validation procedure
         // runs.
         CommandBase.LiquidID = "Diluent";
         // Validation always runs with MultiVolumeMode turned off.
         MultiVolumeMode = false;
         SetSourceAndTarget(EnumGroupType.INPUT_LIQUID_TYPE, EnumGroupType.OUTPUTA_LIQUID_TYPE);
         LH_Addition_BaseProcedure Proc = new LH_Addition_BaseProcedure();
         // Each call uses a new procedure instance and passes null as the second argument.
         return Proc.Execute_Validation(this, null);
      }

      /// <summary>
      /// Construct the Instruction for the Task.
      /// </summary>
      public override TaskCompletion Execute()
      {
         // A Validate run takes the task's validation step, as the SPE tasks' Execute does.
         if (ProcessMode == EnumProcessMode.VALIDATE)
            return ExecuteValidation();
         // The same liquid name and groups are used as in validation, but MultiVolumeMode is not
         // touched here.
         CommandBase.LiquidID = "Diluent";
         SetSourceAndTarget(EnumGroupType.INPUT_LIQUID_TYPE, EnumGroupType.OUTPUTA_LIQUID_TYPE);
         LH_Addition_BaseProcedure Proc = new LH_Addition_BaseProcedure();
         // The TaskCompletion from the addition procedure is returned unchanged.
         return Proc.Execute_LHAProcedure(this, null);
      }

      #endregion
   }

   #endregion

   #region << CLASS DEFINITION >>

   /// <summary>
   /// Add an Internal standard (IS) to a tube
   /// </summary>
   [wfTaskAttribute]
   public class AddInternalStandard : wfTaskBase, daltaRa.Database.IDbXmlPersist, daltaRa.Tasks.Common.Task_Interface.iTask
   {
      #region << Constructor >>

      /// <summary>
      /// Initializes a new instance of the <see cref="AddInternalStandard"/> class.
      /// </summary>
      public AddInternalStandard()
         : base()
      {
         this.BaseName = "Add Internal Standard";
         this.SortOrder = daltaRa.Common.gTaskSortOrder.ADD_INTERNAL_STANDARD;
         this.TaskID = "TKD105";
         this.BitmapName = "AddReagent.bmp";
         this.IsVisible = true;
         // Only disposable tips are offered; FINE_FIXED_TIP is not in the list.
         this.ToolType_Options = new List<daltaRa.Common.ToolData.EnumToolType> { daltaRa.Common.ToolData.EnumToolType.DISPOSABLE_SAMPLE_TIP, daltaRa.Common.ToolData.EnumToolType.DISPOSABLE_TIP };
         this.EditTaskType = EnumTaskType.PARAMETRIC;
         this.CommonTool = false;
         this.ResidualVolumeMode = daltaRa.Common.TaskData.ResidualVolumeMode.IN_TARGET;
         this.TaskFunction = daltaRa.Common.TaskData.LHFunction.Add;
         // Wash is the only editable control here. ToolType is absent from the list, unlike in the
         // reagent and diluent tasks.
         this.EditControl_Options = new List<daltaRa.Common.TaskData.EditControl> { daltaRa.Common.TaskData.EditControl.Wash };
         this.HasInputGroup = EnumHasGroup.NO_GROUP;
         this.HasAuxGroup = EnumHasGroup.ONE_TIME;
         // The auxiliary group has its own ID but the same object types and accessories as the
         // other tasks.
         this.AuxGroupID = "Int Std Source";
         this.AuxObjectType = daltaRa.Common._STR.Cat("TUBE", "NIO_PORT", "NI_PORT", "LI_PORT", "", "", "", "", "", "", "", "", "", "");
         this.AuxRackFunction = "RACK";
         this.AuxIsType = daltaRa.Common.EnumGroupIs.SINGLE_PER_SET;
         this.AuxAccessories = daltaRa.Common._STR.Cat("7713", "7724", "7723", "", "", "", "", "", "", "", "", "", "", "");
         this.HasOutputGroup = EnumHasGroup.ONE_TIME;
         this.OutputGroupID = "Output Tube";
         this.OutputObjectType = "TUBE";
         this.OutputRackFunction = "RACK";
         this.OutputIsType = EnumGroupIs.ONE_TO_ONE;
         // Fifteen seconds per sample, half of the 30 used by every other class here.
         this.SecPerSample = 15;
         WashGroup = EnumGroupType.INPUT_LIQUID_TYPE;
         PrimeGroup = EnumGroupType.INPUT_LIQUID_TYPE;
         TaskProcedure = BaseName;
      }

      #endregion

      #region  << IDbProcedurePersist Members >>

      /// <summary>
      /// Load Variable
      /// </summary>        
      public override void LoadVariables()
      {
         // Only database and workflow exceptions are caught here. There is no Reloadvariables
         // check, so variables are appended on every call that finds a tool.
         try
         {
            // maxVol is a float here, while the other classes declare it as an int. It is
            // overwritten by the tool's MaxVolume before use.
            float maxVol = 10; // sets the default MaxVolume
            CheckTool();
            if (CommandBase.TaskTool != null)
            {
               LoadToolVariables();
               maxVol = CommandBase.TaskTool.ToolClass.MaxVolume;
               // The lower bound is 0, as in AddReagentAndReact; the upper bound is the tool's
               // MaxVolume.
               Variables.Add(new wfTaskVariable(EnumVarName.TRANSFER_VOL, EnumDataType.REAL, "Internal Standard Volume", 0, maxVol, 0, "µL", 0.0m, false));
               Variables.Add(new wfTaskVariable(EnumVarName.REQUIRE_SERIAL_NO_TOOL, EnumDataType.STRING_LIST, "Requires Serial No. Tool", "Yes|No", "No", "", 0.0m, true));
               // The shorter "Int Std" text is used for both the liquid label and the section
               // title passed to the shared loader.
               LH_Addition_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool, "Int Std", "Int Std Transfer Settings");
               DisplayVariableLabel = "Int Standard Volume";
               DisplayVariableValue = EnumVarName.TRANSFER_VOL.ToString();
            }
         }
         catch (daltaRa.Database.DbException exc) { Error(exc.Message); }
         catch (wfException exc) { Error(exc.Message); }
      }

      #endregion

      #region  << IDbXmlPersist Members >>

      /// <summary>
      /// Adjust the Variables according to re-load (Instrument) mechanism
      /// </summary>
      public override void AdjustVariables()
      {
         // This catches every exception type from the shared adjustment and reports it through
         // Error.
         try
         {
            LH_Addition_BaseProcedure.AdjustVariables(this);
         }
         catch (Exception exc) { Error(exc.Message); }
      }

      #endregion

      #region  << iTask Members >>

      /// <summary>
      /// DoEditControl
      /// </summary>
      /// <param name="obj"></param>
      public override void EditControl(object obj) { LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj); }

      /// <summary>
      /// Load the Accessory
      /// </summary>
      public override void LoadAccessory()
      {
         // The task itself is passed to the accessory manager, as in the other classes.
         Accessories.AccessoryBase.ManageAccessories(this);
      }

      /// <summary>
      /// Construct the Instruction for the Task.
      /// </summary>
      public override object Construct(string type, object index)
      {
         // Returns an empty string whatever type and index are given.
         return string.Empty; // default returns empty string
      }

      /// <summary>
      /// Do Validation step for the task
      /// </summary>
      /// <returns>returns TaskCompletion</returns>
      public override TaskCompletion ExecuteValidation()
      {
         // LiquidID uses the full "Internal Standard" text, while the variable labels above use
         // the shorter form.
         CommandBase.LiquidID = "Internal Standard";
         // Validation always runs with MultiVolumeMode turned off.
         MultiVolumeMode = false;
         SetSourceAndTarget(EnumGroupType.INPUT_LIQUID_TYPE, EnumGroupType.OUTPUTA_LIQUID_TYPE);
         LH_Addition_BaseProcedure Proc = new LH_Addition_BaseProcedure();
         // A new procedure runs the validation, with null as its second argument.
         return Proc.Execute_Validation(this, null);
      }

      /// <summary>
      /// Construct the Instruction for the Task.
      /// </summary>
      public override TaskCompletion Execute()
      {
         // A Validate run takes the task's validation step, as the SPE tasks' Execute does.
         if (ProcessMode == EnumProcessMode.VALIDATE)
            return ExecuteValidation();
         // The same liquid name and group pair are set as in validation before the normal
         // procedure runs.
         CommandBase.LiquidID = "Internal Standard";
         SetSourceAndTarget(EnumGroupType.INPUT_LIQUID_TYPE, EnumGroupType.OUTPUTA_LIQUID_TYPE);
         LH_Addition_BaseProcedure Proc = new LH_Addition_BaseProcedure();
         // The result from Execute_LHAProcedure is returned as is.
         return Proc.Execute_LHAProcedure(this, null);
      }

      #endregion
   }

   #endregion

   #region << CLASS DEFINITION >>

   /// <summary>
   /// Configures the plain add-reagent task. It matches AddReagentAndReact except that it has no
   /// minimum reaction time variable, no air-gap step, a lower volume bound of 1, and a different
   /// settings section title.
   /// </summary>
   [wfTaskAttribute]
   public class AddReagent : wfTaskBase, daltaRa.Database.IDbXmlPersist, daltaRa.Tasks.Common.Task_Interface.iTask
   {
      #region << Constructor >>

      /// <summary>
      /// Initializes a new instance of the <see cref="AddReagent"/> class.
      /// </summary>
      public AddReagent()
         : base()
      {
         this.BaseName = "Add Reagent";
         this.SortOrder = daltaRa.Common.gTaskSortOrder.ADD_REAGENT;
         // TKD001 must stay distinct from the ID of AddReagentAndReact, which shares this task's
         // source group name and bitmap.
         this.TaskID = "TKD001";
         this.BitmapName = "AddReagent.bmp";
         this.IsVisible = true;
         this.ToolType_Options = new List<daltaRa.Common.ToolData.EnumToolType> { daltaRa.Common.ToolData.EnumToolType.DISPOSABLE_SAMPLE_TIP, daltaRa.Common.ToolData.EnumToolType.DISPOSABLE_TIP, daltaRa.Common.ToolData.EnumToolType.FINE_FIXED_TIP };
         this.EditTaskType = EnumTaskType.PARAMETRIC;
         this.CommonTool = false;
         this.ResidualVolumeMode = daltaRa.Common.TaskData.ResidualVolumeMode.IN_TARGET;
         this.TaskFunction = daltaRa.Common.TaskData.LHFunction.Add;
         this.EditControl_Options = new List<daltaRa.Common.TaskData.EditControl> { daltaRa.Common.TaskData.EditControl.ToolType, daltaRa.Common.TaskData.EditControl.Wash };
         this.HasInputGroup = EnumHasGroup.NO_GROUP;
         this.HasAuxGroup = EnumHasGroup.ONE_TIME;
         this.AuxGroupID = "Reagent Source";
         this.AuxObjectType = daltaRa.Common._STR.Cat("TUBE", "NIO_PORT", "NI_PORT", "LI_PORT", "", "", "", "", "", "", "", "", "", "");
         this.AuxRackFunction = "RACK";
         this.AuxIsType = daltaRa.Common.EnumGroupIs.SINGLE_PER_SET;
         this.AuxAccessories = daltaRa.Common._STR.Cat("7713", "7724", "7723", "", "", "", "", "", "", "", "", "", "", "");
         this.HasOutputGroup = EnumHasGroup.ONE_TIME;
         this.OutputGroupID = "Output Tube";
         this.OutputObjectType = "TUBE";
         this.OutputRackFunction = "RACK";
         this.OutputIsType = EnumGroupIs.ONE_TO_ONE;
         // Thirty seconds per sample, the same as AddReagentAndReact.
         this.SecPerSample = 30;
         WashGroup = EnumGroupType.INPUT_LIQUID_TYPE;
         PrimeGroup = EnumGroupType.INPUT_LIQUID_TYPE;
         TaskProcedure = BaseName;
      }

      #endregion

      #region  << IDbProcedurePersist Members >>

      /// <summary>
      /// Load Variable
      /// </summary>        
      public override void LoadVariables()
      {
         // Only database and workflow exceptions are reported through Error. There is no
         // Reloadvariables check here.
         try
         {
            // The default is replaced by the tool's MaxVolume before it is used.
            int maxVol = 10; // sets the default MaxVolume
            CheckTool();
            if (CommandBase.TaskTool != null)
            {
               LoadToolVariables();
               maxVol = CommandBase.TaskTool.ToolClass.MaxVolume;
               // The reagent volume is bounded by 1 and the tool's MaxVolume. For a tool with
               // MaxVolume 50, entries from 1 to 50 µL are accepted.
               Variables.Add(new wfTaskVariable(EnumVarName.TRANSFER_VOL, EnumDataType.REAL, "Reagent Volume", 1.0f, maxVol, 0, "µL", 0.0m, false));
               Variables.Add(new wfTaskVariable(EnumVarName.REQUIRE_SERIAL_NO_TOOL, EnumDataType.STRING_LIST, "Requires Serial No. Tool", "Yes|No", "No", "", 0.0m, true));               
               // The section title "Reagent Transfer Settings" is what separates this task's
               // settings group from the react variant's.
               LH_Addition_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool, "Reagent", "Reagent Transfer Settings");
               DisplayVariableLabel = "Reag Volume";
               DisplayVariableValue = EnumVarName.TRANSFER_VOL.ToString();
            }
         }
         catch (daltaRa.Database.DbException exc) { Error(exc.Message); }
         catch (wfException exc) { Error(exc.Message); }
      }

      #endregion

      #region  << IDbXmlPersist Members >>

      /// <summary>
      /// Adjust the Variables according to re-load (Instrument) mechanism
      /// </summary>
      public override void AdjustVariables()
      {
         try
         {
            // Only the shared adjustment runs; the air-gap variable is not handled here.
            LH_Addition_BaseProcedure.AdjustVariables(this);
         }
         catch (Exception exc) { Error(exc.Message); }
      }

      #endregion

      #region  << iTask Members >>

      /// <summary>
      /// DoEditControl
      /// </summary>
      /// <param name="obj"></param>
      public override void EditControl(object obj) { LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj); }
      
      /// <summary>
      /// Load the Accessory
      /// </summary>
      public override void LoadAccessory()
      {
         Accessories.AccessoryBase.ManageAccessories(this);
      }

      /// <summary>
      /// Construct the Instruction for the Task.
      /// </summary>
      public override object Construct(string type, object index)
      {
         // Returns an empty string regardless of its arguments.
         return string.Empty; // default returns empty string
      }

      /// <summary>
      /// Do Validation step for the task
      /// </summary>
      /// <returns>returns TaskCompletion</returns>
      public override TaskCompletion ExecuteValidation()
      {
         // This uses the same liquid name as AddReagentAndReact, so CommandBase cannot tell the
         // two tasks apart by LiquidID alone.
         CommandBase.LiquidID = "Reagent";
         // Validation always runs with MultiVolumeMode turned off.
         MultiVolumeMode = false;
         SetSourceAndTarget(EnumGroupType.INPUT_LIQUID_TYPE, EnumGroupType.OUTPUTA_LIQUID_TYPE);
         LH_Addition_BaseProcedure Proc = new LH_Addition_BaseProcedure();
         // A new procedure runs the validation, with null as its second argument.
         return Proc.Execute_Validation(this, null);
      }

      /// <summary>
      /// Construct the Instruction for the Task.
      /// </summary>
      public override TaskCompletion Execute()
      {
         // A Validate run takes the task's validation step, as the SPE tasks' Execute does.
         if (ProcessMode == EnumProcessMode.VALIDATE)
            return ExecuteValidation();
         // The same setup as validation, minus the MultiVolumeMode reset.
         CommandBase.LiquidID = "Reagent";
         SetSourceAndTarget(EnumGroupType.INPUT_LIQUID_TYPE, EnumGroupType.OUTPUTA_LIQUID_TYPE);
         LH_Addition_BaseProcedure Proc = new LH_Addition_BaseProcedure();
         // The result from the addition procedure is returned unchanged.
         return Proc.Execute_LHAProcedure(this, null);
      }

      #endregion
   }

   #endregion

   #region << CLASS DEFINITION >>

   /// <summary>
   /// Configures the add-surrogate task. Its source group is named "Surrogate Tube", only
   /// disposable tips and the Wash control are offered, and, like AddDiluent, it leaves its
   /// variables alone when Reloadvariables is false.
   /// </summary>
   [wfTaskAttribute]
   public class AddSurrogate : wfTaskBase, daltaRa.Database.IDbXmlPersist, daltaRa.Tasks.Common.Task_Interface.iTask
   {
      #region << Constructor >>

      /// <summary>
      /// Initializes a new instance of the <see cref="AddSurrogate"/> class.
      /// </summary>
      public AddSurrogate()
         : base()
      {
         this.BaseName = "Add Surrogate";
         this.SortOrder = daltaRa.Common.gTaskSortOrder.ADD_SURROGATE;
         this.TaskID = "TKD006";
         // This is the only class here that names its own AddSurrogate bitmap.
         this.BitmapName = "AddSurrogate.bmp";
         this.IsVisible = true;
         this.ToolType_Options = new List<daltaRa.Common.ToolData.EnumToolType> { daltaRa.Common.ToolData.EnumToolType.DISPOSABLE_SAMPLE_TIP, daltaRa.Common.ToolData.EnumToolType.DISPOSABLE_TIP };
         this.EditTaskType = EnumTaskType.PARAMETRIC;
         this.CommonTool = false;
         this.ResidualVolumeMode = daltaRa.Common.TaskData.ResidualVolumeMode.IN_TARGET;
         this.TaskFunction = daltaRa.Common.TaskData.LHFunction.Add;
         this.EditControl_Options = new List<daltaRa.Common.TaskData.EditControl> { daltaRa.Common.TaskData.EditControl.Wash };
         this.HasInputGroup = EnumHasGroup.NO_GROUP;
         this.HasAuxGroup = EnumHasGroup.ONE_TIME;
         this.AuxGroupID = "Surrogate Tube";
         this.AuxObjectType = daltaRa.Common._STR.Cat("TUBE", "NIO_PORT", "NI_PORT", "LI_PORT", "", "", "", "", "", "", "", "", "", "");
         this.AuxRackFunction = "RACK";
         this.AuxIsType = daltaRa.Common.EnumGroupIs.SINGLE_PER_SET;
         this.AuxAccessories = daltaRa.Common._STR.Cat("7713", "7724", "7723", "", "", "", "", "", "", "", "", "", "", "");
         this.HasOutputGroup = EnumHasGroup.ONE_TIME;
         this.OutputGroupID = "Output Tube";
         this.OutputObjectType = "TUBE";
         this.OutputRackFunction = "RACK";
         this.OutputIsType = EnumGroupIs.ONE_TO_ONE;
         this.SecPerSample = 30;
         WashGroup = EnumGroupType.INPUT_LIQUID_TYPE;
         PrimeGroup = EnumGroupType.INPUT_LIQUID_TYPE;
         TaskProcedure = BaseName;
      }

      #endregion

      /// <summary>
      /// Adds no cleanup of its own; disposal goes entirely through wfTaskBase.
      /// </summary>
      protected override void Dispose(bool disposing)
      {
         base.Dispose(disposing);
      }

      #region  << IDbProcedurePersist Members >>
      
      /// <summary>
      /// Load Variable
      /// </summary>        
      public override void LoadVariables()
      {
         // Only database and workflow exceptions are reported through Error. Any other exception
         // goes to the caller.
         try
         {
            // When Reloadvariables is false, the method returns before CheckTool and adds nothing,
            // so the existing variables and display settings stay in place.
            if (!Reloadvariables)
               return;
            int maxVol = 10; // sets the default MaxVolume
            CheckTool();
            if (CommandBase.TaskTool != null)
            {
               LoadToolVariables();
               maxVol = CommandBase.TaskTool.ToolClass.MaxVolume;
               // The surrogate volume is bounded by 1 and the tool's MaxVolume, in µL.
               Variables.Add(new wfTaskVariable(EnumVarName.TRANSFER_VOL, EnumDataType.REAL, "Surrogate Volume", 1.0f, maxVol, 0, "µL", 0.0m, false));
               Variables.Add(new wfTaskVariable(EnumVarName.REQUIRE_SERIAL_NO_TOOL, EnumDataType.STRING_LIST, "Requires Serial No. Tool", "Yes|No", "No", "", 0.0m, true));            
               // The remaining surrogate transfer settings come from the shared loader.
               LH_Addition_BaseProcedure.LoadTaskVariables(this, CommandBase.TaskTool, "Surrogate", "Surrogate Transfer Settings");
               DisplayVariableLabel = "Surrogate Volume";
               DisplayVariableValue = EnumVarName.TRANSFER_VOL.ToString();
            }
         }
         catch (daltaRa.Database.DbException exc) { Error(exc.Message); }
         catch (wfException exc) { Error(exc.Message); }
      }

      #endregion

      #region  << IDbXmlPersist Members >>

      /// <summary>
      /// Adjust the Variables according to re-load (Instrument) mechanism
      /// </summary>
      public override void AdjustVariables()
      {
         try
         {
            // Only the shared adjustment runs here, and any exception from it is reported through
            // Error.
            LH_Addition_BaseProcedure.AdjustVariables(this);
         }
         catch (Exception exc) { Error(exc.Message); }
      }

      #endregion

      #region  << iTask Members >>

      /// <summary>
      /// DoEditControl
      /// </summary>
      /// <param name="obj"></param>
      public override void EditControl(object obj) { LH_BaseProcedure.Instance.DoEditControl(this, (bool)obj); }

      /// <summary>
      /// Load the Accessory
      /// </summary>
      public override void LoadAccessory()
      {
         Accessories.AccessoryBase.ManageAccessories(this);
      }

      /// <summary>
      /// Construct the Instruction for the Task.
      /// </summary>
      public override object Construct(string type, object index)
      {
         // Returns an empty string whatever type and index are given.
         return string.Empty; // default returns empty string
      }

      /// <summary>
      /// Do Validation step for the task
      /// </summary>
      /// <returns>returns TaskCompletion</returns>
      public override TaskCompletion ExecuteValidation()
      {
         // "Surrogate" is written to CommandBase before the validation procedure is created.
         CommandBase.LiquidID = "Surrogate";
         // Validation always runs with MultiVolumeMode turned off.
         MultiVolumeMode = false;
         SetSourceAndTarget(EnumGroupType.INPUT_LIQUID_TYPE, EnumGroupType.OUTPUTA_LIQUID_TYPE);
         LH_Addition_BaseProcedure Proc = new LH_Addition_BaseProcedure();
         // The validation result comes from a new procedure instance, called with null as its
         // second argument.
         return Proc.Execute_Validation(this, null);
      }

      /// <summary>
      /// Construct the Instruction for the Task.
      /// </summary>
      public override TaskCompletion Execute()
      {
         // A Validate run takes the task's validation step, as the SPE tasks' Execute does.
         if (ProcessMode == EnumProcessMode.VALIDATE)
            return ExecuteValidation();
         // The same liquid name and group pair are used as in validation; MultiVolumeMode keeps
         // its current value.
         CommandBase.LiquidID = "Surrogate";
         SetSourceAndTarget(EnumGroupType.INPUT_LIQUID_TYPE, EnumGroupType.OUTPUTA_LIQUID_TYPE);
         LH_Addition_BaseProcedure Proc = new LH_Addition_BaseProcedure();
         // The normal run's TaskCompletion is returned as is.
         return Proc.Execute_LHAProcedure(this, null);
      }

      #endregion
   }

   #endregion
}
