/*
 * Drives a liquid-handling task on a sampler deck. It sets which object and accessory types a
 * task's tool may use, aspirates from a source group, dispenses into output tubes one at a time,
 * and can mix by syringe or vortex mixer. DoEditControl sets a task's auxiliary and output type
 * filters from its tool type and can clear group selections that no longer match. DoAspirate
 * releases residual volume, works out the volume to draw, moves into the source and aspirates.
 * Dispense_To_Many loops over output tubes and calls SyringeMix, VortexMix and rinse steps for
 * each dispense. Most hardware steps run only in Run or SingleStep process modes; other modes only
 * write descriptions.
 */
using System;
using System.Runtime.CompilerServices;

namespace daltaRa.Tasks.Common
{
    /// <summary>
    /// Derives from wfTaskBase, so base.Description, base.GraphicStatus and base.ProcessMode act on
    /// this object's own state, while summaries and descriptions sent to the task parameter go to
    /// that task.
    /// </summary>
    public class LH_BaseProcedure : wfTaskBase, daltaRa.Database.IDbXmlPersist
    {
        /// <summary>
        /// Backing field for Instance. It is null until the getter first runs, and null again after
        /// the setter disposes it.
        /// </summary>
        private static LH_BaseProcedure m_instance;

        public LH_BaseProcedure()
        {
            return;
        }

        /// <summary>
        /// Both accessors are marked Synchronized, which for a static property locks on the type,
        /// so lazy creation and disposal cannot interleave.
        /// </summary>
        public static LH_BaseProcedure Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance is null)
                {
                    m_instance = new LH_BaseProcedure();
                }
                // Every read of Instance sets the application's active command name, not just the
                // first read, so fetching the shared object also changes that global.
                daltaRa.Common.AppGlobals.MyActiveCommand = "ToolCommands";
                return m_instance;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // The assigned value is ignored. Any assignment disposes the current object and
                // clears the field, so the next read builds a new one.
                if (m_instance is object)
                {
                    m_instance.Dispose();
                    m_instance = null;
                }
            }
        }

        /// <summary>
        /// Sets the task's auxiliary object type, accessory code and rack function from its tool
        /// type, and for some tools the output type as well. Combined values are built with
        /// _STR.Cat. A field not set in a branch keeps its previous value; for example, a SYRINGE
        /// task leaves AuxRackFunction as it was. A tool type outside the six handled throws before
        /// resetGroups is looked at.
        /// </summary>
        public void DoEditControl(wfTaskBase task, bool resetGroups = false)
        {
            if (task.ToolType == daltaRa.Common.ToolData.EnumToolType.DNI_PORT)
            {
                task.AuxObjectType = "DNI_PORT";
                task.AuxAccessories = "7716";
                task.AuxRackFunction = "DISPENSER";
            }
            else if (task.ToolType == daltaRa.Common.ToolData.EnumToolType.DLI_PORT)
            {
                task.AuxObjectType = "DLI_PORT";
                task.AuxAccessories = "7726";
                task.AuxRackFunction = "DISPENSER";
            }
            else if (task.ToolType == daltaRa.Common.ToolData.EnumToolType.LCAP_PORT)
            {
                task.AuxObjectType = daltaRa.Common._STR.Cat("LCAP", "LI_PORT");
                task.AuxAccessories = "7724";
                task.OutputObjectType = "LCAP";
            }
            else if (task.ToolType == daltaRa.Common.ToolData.EnumToolType.PROBE_PORT)
            {
                task.AuxObjectType = daltaRa.Common._STR.Cat("TUBE", "LI_PORT");
                task.AuxAccessories = "7724";
                // A base name containing "Extra Tool Wash" narrows the auxiliary type to TUBE
                // alone, replacing the combined value set just above, and also sets the output
                // type.
                if (task.BaseName.Contains("Extra Tool Wash"))
                {
                    task.AuxObjectType = "TUBE";
                    task.OutputObjectType = "TUBE";
                }
            }
            else if (task.ToolType == daltaRa.Common.ToolData.EnumToolType.SYRINGE)
            {
                task.AuxObjectType = daltaRa.Common._STR.Cat("TUBE", "SI_PORT", "SIO_PORT");
                task.AuxAccessories = daltaRa.Common._STR.Cat("7713", "7725");
            }
            else if (task.ToolType == daltaRa.Common.ToolData.EnumToolType.NEEDLE)
            {
                task.AuxObjectType = daltaRa.Common._STR.Cat("TUBE", "NIO_PORT", "NI_PORT");
                task.AuxAccessories = daltaRa.Common._STR.Cat("7713", "7723");
                task.AuxRackFunction = "RACK";
                if (task.BaseName.Contains("Extra Tool Wash"))
                {
                    task.OutputObjectType = daltaRa.Common._STR.Cat("TUBE", "NIO_PORT", "NO_PORT");
                    task.OutputAccessories = daltaRa.Common._STR.Cat("7713", "7723");
                }
            }
            else
            {
                throw new Exception("The tool selected is not supported. Please select a compatible tool.");
            }

            // With resetGroups set, a group already chosen (index above 0) that no longer accepts
            // the newly set object type is deselected by setting its index to -1. An index of 0 or
            // less is left as it is.
            if (resetGroups)
            {
                {
                    var withBlock = task;
                    if (withBlock.AuxDeckGroup is object && withBlock.AuxGroupIndex > 0)
                    {
                        if (withBlock.AuxDeckGroup.IsType(withBlock.AuxObjectType) == false)
                        {
                            withBlock.AuxGroupIndex = -1;
                            // Deselecting the auxiliary group also resets the wash group: rack
                            // tubes for a needle tool, reagent for every other tool.
                            if (withBlock.ToolType == daltaRa.Common.ToolData.EnumToolType.NEEDLE)
                                withBlock.WashGroup = daltaRa.Common.EnumGroupType.RackTubeType;
                            else
                                withBlock.WashGroup = daltaRa.Common.EnumGroupType.ReagentType;
                        }
                    }

                    if (withBlock.OutputDeckGroup is object && withBlock.OutputGroupIndex > 0)
                    {
                        if (withBlock.OutputDeckGroup.IsType(withBlock.OutputObjectType) == false)
                        {
                            withBlock.OutputGroupIndex = -1;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Aspirates reagent from dgIn toward dgOut and returns the VolData holding the aliquot
        /// total, the prime and residual volumes and a completion code. On the non-DNI path a
        /// non-OK code from the volume lookup returns early, before anything is drawn, so callers
        /// must check completionCode. methodIndex is fixed at 1 and passed to both the refill check
        /// and the tube lookup.
        /// </summary>
        public daltaRa.Common.VolData DoAspirate(daltaRa.Sampler.wfDeckGroup dgIn, daltaRa.Sampler.wfDeckGroup dgOut, int aliquotTarget, float[] aspVolume, wfTaskBase task, int startIndex = -1, bool SingleTube = false)
        {
            daltaRa.Common.VolData volData = new daltaRa.Common.VolData();
            // Stays 0 unless the task defines a syringe-needle aspirate pause.
            float mixedSyringeAspirateDelay = 0.0f;
            int methodIndex = 1;
            if (task.Variables.Contains(daltaRa.Common.EnumVarName.SyringeNeedleAspPause))
            {
                mixedSyringeAspirateDelay = task.Variables[daltaRa.Common.EnumVarName.SyringeNeedleAspPause].SingleValue;
            }

            // The aspirate pause and flow rate are read without a Contains check, so the task must
            // define both.
            float aspPause = task.Variables[daltaRa.Common.EnumVarName.ReagentAspPause].SingleValue;
            float aspFlowRate = task.Variables[daltaRa.Common.EnumVarName.ReagentAspFlowrate].SingleValue;
            // -1000 is the insert value used when AspirateNeedleInsert is absent; the SyringeMix
            // overload passes the same value as its default.
            float supplyPressure = -1000f;
            if (task.Variables.Contains(daltaRa.Common.EnumVarName.AspirateNeedleInsert))
            {
                supplyPressure = task.Variables[daltaRa.Common.EnumVarName.AspirateNeedleInsert].SingleValue;
            }

            // Only the summary text is chosen here. string.Format fills {0} to {3}, and the
            // angle-bracket placeholders reach Summary unchanged. Input-tube sources are described
            // by InputGroupIndex, and every other branch by AuxGroupIndex.
            if (task.AdditionSourceType == daltaRa.Common.EnumGroupType.InputTubeType)
            {
                task.Summary(string.Format("Aspirate {2} from the tubes in <[InputGroupIndex],{0},{1}> and dispense <[AspirateVolume]µL,{0},{1}> into the tube in <[OutputGroupIndex], {0}, {1}>", task.GroupNo, task.TaskNo, daltaRa.Commands.CommandBase.LiquidID));
            }
            else if (task.BaseName == "Make Up To Volume")
            {
                // The per-tube wording is used only when multi-volume mode is on and more than one
                // volume was given.
                if (task.MultiVolumeMode == true && aspVolume.Length > 1)
                {
                    task.Summary(string.Format("Aspirate {2} from the tubes in <[AuxGroupIndex],{0},{1}> and make up to {3}µL for each tube in <[OutputGroupIndex], {0}, {1}>", task.GroupNo, task.TaskNo, daltaRa.Commands.CommandBase.LiquidID, task.Variables.GetSingle("MakeUptoVolume").SingleValue));
                }
                else
                {
                    task.Summary(string.Format("Aspirate {2} from the tubes in <[AuxGroupIndex],{0},{1}> and make up to {3}µL for the tube in <[OutputGroupIndex], {0}, {1}>", task.GroupNo, task.TaskNo, daltaRa.Commands.CommandBase.LiquidID, task.Variables.GetSingle("MakeUptoVolume").SingleValue));
                }
            }
            else if (task.BaseName == "Serial Dispense" || task.BaseName == "Variable Dispense")
            {
                // Without an AspirateVolume variable, the summary leaves out the volume
                // placeholder.
                if (task.Variables.Contains("AspirateVolume"))
                {
                    task.Summary(string.Format("Aspirate {2} from the tubes in <[AuxGroupIndex],{0},{1}> and dispense <[AspirateVolume]µL,{0},{1}> into the tube in <[OutputGroupIndex], {0}, {1}>", task.GroupNo, task.TaskNo, daltaRa.Commands.CommandBase.LiquidID));
                }
                else
                {
                    task.Summary(string.Format("Aspirate {2} from the tubes in <[AuxGroupIndex],{0},{1}> and dispense into the tube in <[OutputGroupIndex], {0}, {1}>", task.GroupNo, task.TaskNo, daltaRa.Commands.CommandBase.LiquidID));
                }
            }
            else
            {
                task.Summary(string.Format("Aspirate {2} from the tubes in <[AuxGroupIndex],{0},{1}> and dispense <[AspirateVolume]µL,{0},{1}> into the tube in <[OutputGroupIndex], {0}, {1}>", task.GroupNo, task.TaskNo, daltaRa.Commands.CommandBase.LiquidID));
            }

            // Asks whether the syringe is refilling for this task at the output group's current
            // object. Residual release is skipped only when that is true and InterPrimeCycles is
            // below 1; otherwise any residual volume in the tool is dispensed first.
            bool CooldownPrimeAfterRefill = daltaRa.Commands.PrimeCommands.Instance.SyringeIsRefilling(task.TaskFunction, task.OutputDeckGroup.CurrentObjIndex, methodIndex);
            bool SkipResidualRelease = CooldownPrimeAfterRefill && daltaRa.Commands.CommandBase.InterPrimeCycles < 1;
            if (SkipResidualRelease == false)
            {
                daltaRa.Commands.ResidualVolumeCommands.Instance.DispenseResidualVolume(true);
            }

            // Get aspirate volume 
            if (daltaRa.Commands.CommandBase.ActiveTool.ToolClass.ToolType == daltaRa.Common.ToolData.EnumToolType.DNI_PORT)
            {
                // A DNI_PORT active tool takes its volumes from the dispenser's MaxAliquots. It
                // skips subtool handling, the move to the source, priming and the completion
                // check, and goes straight to the aspirate call below. This test reads the active
                // tool, not task.ToolType.
                volData = daltaRa.Commands.XT_Dispenser.Instance.MaxAliquots(aspVolume, startIndex, task.AdditionSource, task.AdditionSource.StartPos);
            }
            else
            {
                daltaRa.Commands.LH_Luer.Instance.ManageAspirateSubTool(task.AdditionSource, daltaRa.Commands.CommandBase.ActiveSubToolGroup, task.SubtoolClassID_Aspirate);
                // Prime volumes depend on the refill state and on whether the task tool's volume
                // is zero.
                daltaRa.Common.PrimeVolumes primevol = daltaRa.VolumeValidation_Prime.Instance.GetPrimeVolumes(CooldownPrimeAfterRefill, daltaRa.Commands.CommandBase.TaskTool.ToolVolume == 0f);
                // When residual release was skipped above and the expected residual is already in
                // the tool, no extra residual buffer is drawn. The non-short-circuit & means the
                // residual check is evaluated even when SkipResidualRelease is false.
                if (daltaRa.Commands.ResidualVolumeCommands.Instance.ExpectedResidualVolumeIsInTool(daltaRa.Commands.CommandBase.taskVariables, false) & SkipResidualRelease)
                {
                    primevol.ResidualVolume = 0f;
                }

                // Installed accessories are driven through AccCommand by command name. The object
                // array's order must match what the accessory's GotoReagentPort_VolArray handler
                // expects, and its result is cast to VolData.
                if (dgIn.IsInstalledAccessory)
                {
                    // wfGotoPort.Instance.GotoReagentPort for every object is a little trickier since we can't access the pump command directly.
                    // Instead we call a function that will be defined in the override of wfGotoPort.Instance.GotoReagentPort().
                    volData = (daltaRa.Common.VolData)daltaRa.Accessories.AccessoryBase.AccCommand(new object[] { task.TaskType, aliquotTarget, dgIn, dgOut, aspVolume, supplyPressure, primevol, -1, startIndex, true }, "GotoReagentPort_VolArray", dgIn.RackClassID);
                }
                else
                {
                    // For plain tubes, the returned sourceIndex is written back to
                    // dgIn.CurrentObjIndex, so the move, priming and aspirate calls below act on
                    // that object.
                    volData = daltaRa.Commands.TubeCommands.Instance.GotoReagentTube(task.TaskType, aliquotTarget, dgIn, dgOut, aspVolume, -1001d, primevol, methodIndex, startIndex, SingleTube);
                    dgIn.CurrentObjIndex = volData.sourceIndex;
                }

                // A non-OK code returns before connecting, moving, priming or aspirating.
                if (volData.completionCode != daltaRa.Common.CompletionCode.OK)
                {
                    return volData;
                }
                else
                {
                    if (dgIn.IsInstalledAccessory)
                    {
                        // This finally performs the ConnectToPort for every object.  This allows exception handling after the function above (i.e. if there are not enough tubes).
                        daltaRa.Accessories.AccessoryBase.AccCommand(new object[] { dgIn }, "ConnectToPort", dgIn.RackClassID);
                    }
                    else
                    {
                        // AspirateNeedleInsert comes from the Contains check above, so this tube
                        // path uses the -1000 default when that variable is absent.
                        daltaRa.Commands.ToolCommands.Instance.MoveToolTo(daltaRa.Common.EnumToolPosition.Aspirate, dgIn, task.PiercerPos.Aspirate, supplyPressure);
                    }

                    // Priming runs after the tool has reached the source, using the task's
                    // aspirate blowout group.
                    daltaRa.Commands.PrimeCommands.Instance.PrimeController(CooldownPrimeAfterRefill, dgIn, task.GetTaskDeckGroup(daltaRa.Common.EnumVarName.AspirateBlowoutGroup));
                    // The status text mentions the residual buffer only when one is being drawn.
                    if (volData.primevolumes.ResidualVolume > 0f)
                    {
                        task.GraphicStatus(string.Format("Aspirating {0} µL of {1} from {2} with a {3} µL residual buffer volume...", volData.totalVolume_Aliquots, daltaRa.Commands.CommandBase.LiquidID, task.AdditionSource.TubeID(-1), volData.primevolumes.ResidualVolume));
                    }
                    else
                    {
                        task.GraphicStatus(string.Format("Aspirating {0} µL of {1} from {2} ...", volData.totalVolume_Aliquots, daltaRa.Commands.CommandBase.LiquidID, task.AdditionSource.TubeID(-1)));
                    }
                }
            }

            // Aspirate aspiratevolume + residual volume
            daltaRa.Commands.AspirateCommands.Instance.Aspirate(daltaRa.Common.TaskData.AspDispType.ReagentAsp, dgIn, volData.totalVolume_Aliquots, volData.primevolumes.ResidualVolume, aspFlowRate, aspPause, mixedSyringeAspirateDelay, false, true, 0f, task.AdditionSource.StartPos, false);

            // Disconnects from the source only after the aspirate, on every path that reaches this
            // point, the DNI_PORT path included.
            daltaRa.Commands.TubeCommands.Instance.DisconnectFromObject(dgIn);
            return volData;
        }

        /// <summary>
        /// Dispenses into successive output tubes of deckGroup until the group reaches its end
        /// object or targetAliquots tubes have been counted. The do-while runs at least once. Zero
        /// volumes are skipped: Variable Dispense marks that tube as skipped, and other task types
        /// just make no dispense. Returns the first non-OK code met, or OK. Any exception is
        /// rethrown through the catch at the end.
        /// </summary>
        public daltaRa.Common.CompletionCode Dispense_To_Many(wfTaskBase task, daltaRa.Sampler.wfDeckGroup deckGroup, float[] aspirateVolume, float dispFlowrate, float pause, int targetAliquots, int startIndex, daltaRa.Sampler.wfDeckGroup auxGroup, float dispNeedleInsert, daltaRa.Common.TaskVariables Vars = null)
        {
            daltaRa.Common.CompletionCode hr = daltaRa.Common.CompletionCode.OK;
            int taskIndex = daltaRa.Commands.CommandBase.TaskIndexInWorkflow;
            // Syringe mixing after each dispense is turned on by a case-insensitive match on the
            // shared mix type.
            bool syrmix = false;
            // Shared.mixType = "Vortex Mix" or "Serial Dispense" or "All Dispenses" or "Syringe Mix"; No value if mixing not enabled
            if (daltaRa.Common.TaskData.mixType.ToUpper() == "SYRINGE MIX")
            {
                syrmix = true;
            }

            try
            {
                // In multi-volume mode the description gives no volume; otherwise it shows only
                // aspirateVolume[0].
                if (task.MultiVolumeMode == true)
                {
                    base.Description(string.Format("Dispense a series of variable volume aliquots into the tubes in Group {0}", deckGroup.GroupIndex));
                }
                else
                {
                    base.Description(string.Format("Dispense a {0} µL aliquot into the tubes in Group {1}", aspirateVolume[0], deckGroup.GroupIndex));
                }

                base.Description(string.Format("/info/(Dispense flowrate: {0} µL/sec, Pause: {1} sec)", dispFlowrate, pause));

                // Execute command only in Performance mode
                if (base.ProcessMode != daltaRa.Common.EnumProcessMode.Run & base.ProcessMode != daltaRa.Common.EnumProcessMode.SingleStep)
                {
                    // Outside Run and SingleStep, only the descriptions above are written and OK
                    // is returned.
                    return hr;
                }
                else
                {
                    // dispense aspiratevolume 
                    int n = 0;
                    // reagentTubes will be dispensed into the tubes in deckGroup.
                    do
                    {
                        float dispVol = 0.0f;
                        deckGroup.AllowSetNextObject = true;
                        // The volume comes from aspirateVolume at the index GetNextFoundIndex
                        // returns for the group's current index, looked up before GotoNextObject
                        // advances the group, so aspirateVolume must cover every such index. For
                        // example, with {50, 0, 20} and indexes 0, 1, 2 returned in turn, the tube
                        // at index 1 gets no dispense.
                        int nfi = daltaRa.Commands.TubeCommands.Instance.GetNextFoundIndex(deckGroup, deckGroup.CurrentObjIndex, daltaRa.Common.EnumGroupType.OutputTubeType);
                        dispVol = aspirateVolume[nfi];

                        // n counts every tube visited, zero-volume ones included. It is both the
                        // loop limit checked against targetAliquots and the count passed to
                        // Dispense.
                        n += 1;
                        if (dispVol > 0f)
                        {
                            base.GraphicStatus(string.Format("Dispensing {0} µL of {1} to {2}", dispVol, daltaRa.Commands.CommandBase.LiquidID, deckGroup.TubeID(-1)));
                        }

                        daltaRa.Commands.LH_Luer.Instance.ManageWashAndPrimeSubTool(deckGroup);
                        // A failed move becomes a CommandException, which the catch below treats
                        // like any other failure.
                        if (daltaRa.Commands.TubeCommands.Instance.GotoNextObject(deckGroup) != daltaRa.Common.CompletionCode.OK)
                        {
                            throw new daltaRa.Commands.CommandException(string.Format("No tubes found for Group {0}", deckGroup.GroupIndex));
                        }

                        // The index after the move, used to mark a skipped tube.
                        int DispCurIndex = deckGroup.CurrentObjIndex;
                        // Only syringe or probe tools are moved into the tube, and only when there
                        // is volume. Syringe mixing uses the Aspirate position with the -1000
                        // insert value; otherwise the MixAndDispense position with
                        // dispNeedleInsert is used.
                        if (daltaRa.Commands.CommandBase.ActiveTool.ToolClass.IsSyringe | daltaRa.Commands.CommandBase.ActiveTool.ToolClass.IsProbe)
                        {
                            if (dispVol > 0f)
                            {
                                if (daltaRa.Common.TaskData.mixType.ToUpper() == "SYRINGE MIX")
                                {
                                    daltaRa.Commands.ToolCommands.Instance.MoveToolTo(daltaRa.Common.EnumToolPosition.Aspirate, deckGroup, task.PiercerPos.Dispense, -1000f);
                                }
                                else
                                {
                                    daltaRa.Commands.ToolCommands.Instance.MoveToolTo(daltaRa.Common.EnumToolPosition.MixAndDispense, deckGroup, task.PiercerPos.Dispense, dispNeedleInsert);
                                }
                            }
                        }

                        if (task.BaseName == "Variable Dispense")
                        {
                            // A zero-volume tube is highlighted and marked skipped, yet is still
                            // recorded as dispensed in this task.
                            if (dispVol == 0f)
                            {
                                deckGroup.CurrentObjIndex = DispCurIndex;
                                daltaRa.Commands.CommandBase.HighlightTube(deckGroup, daltaRa.Common.enum_TubeStatus.SkippedTube);
                                deckGroup.DeckObjects[DispCurIndex].ObjUsed = daltaRa.Common.DeckGroups.EnumObjUsed.Skipped;
                                deckGroup.ObjDispensedInTask(DispCurIndex, true);
                            }
                            else
                            {
                                daltaRa.Common.CompletionCode dispenseCode = daltaRa.Commands.DispenseCommands.Instance.Dispense(daltaRa.Common.TaskData.AspDispType.TubeDisp, deckGroup, dispVol, dispFlowrate, pause, n, true, true, true, 0f, true, true);
                                if (hr == daltaRa.Common.CompletionCode.OK) hr = dispenseCode;
                            }
                        }
                        else if (dispVol > 0f)
                        {
                            // Non-Variable tasks run anti-drip before dispensing, and pass false
                            // instead of true as Dispense's eleventh argument.
                            daltaRa.Commands.AntiDripCommands.Instance.DispenseAntiDrip(deckGroup);
                            daltaRa.Common.CompletionCode dispenseCode = daltaRa.Commands.DispenseCommands.Instance.Dispense(daltaRa.Common.TaskData.AspDispType.TubeDisp, deckGroup, dispVol, dispFlowrate, pause, n, true, true, true, 0f, false, true);
                            if (hr == daltaRa.Common.CompletionCode.OK) hr = dispenseCode;
                        }

                        // ObjCompleted rises for every tube visited, whether skipped or not.
                        task.ObjCompleted += 1;
                        daltaRa.Commands.TubeCommands.Instance.Get_Current_Rack(deckGroup);
                        // Syringe mixing follows a positive dispense and uses the shared
                        // taskVariables rather than Vars.
                        if (syrmix & dispVol > 0f)
                        {
                            float mixVolume = task.Variables[daltaRa.Common.EnumVarName.SyringeMixVolume].SingleValue;
                            Instance.SyringeMix(task, deckGroup, daltaRa.Commands.CommandBase.taskVariables);
                        }

                        daltaRa.Commands.TubeCommands.Instance.DisconnectFromObject(deckGroup);
                        // A result is kept only while hr is still OK, so the first failed dispense
                        // or tube close, not a later success, is what this method returns.
                        daltaRa.Common.CompletionCode closeCode = daltaRa.Commands.TubeCommands.Instance.CLoseEppendorfTube(task.OutputDeckGroup);
                        if (hr == daltaRa.Common.CompletionCode.OK) hr = closeCode;

                        // Vortex mixing after each dispense needs an exact match on the mix type
                        // but only a case-insensitive match on the mix method.
                        if (daltaRa.Common.TaskData.mixType == "Vortex Mix" && daltaRa.Common.TaskData.mixMethod.ToUpper() == "EACH DISPENSE")
                        {
                            VortexMix(task);
                        }

                        // Rinse and plunger bookkeeping follow a positive dispense when
                        // RinseBetweenDispenses is defined, and then only if the group is not at
                        // its last object or the variable's value is NEVER. The rinse reads Vars
                        // and runs only when its RinseBetweenDispenses is above zero; the plunger
                        // cycle is counted and saved in either case.
                        if (dispVol > 0f && task.Variables.Contains(daltaRa.Common.EnumVarName.RinseBetweenDispenses))
                        {
                            if (deckGroup.IsAtEndObj() == false || task.Variables[daltaRa.Common.EnumVarName.RinseBetweenDispenses].Value == "NEVER")
                            {
                                if (Vars.RinseBetweenDispenses > 0f)
                                {
                                    daltaRa.Commands.WashCommands.Instance.Rinse(Vars.RinseBetweenDispenses);
                                }

                                daltaRa.Commands.CommandBase.ActiveTool.PlungerCyclesIncrement();
                                daltaRa.Commands.CommandBase.ActiveTool.SaveChanges(daltaRa.Data.SysData.UofW);
                            }
                        }

                        // Run timers advance once per tube visited.
                        daltaRa.Commands.WFRunTimers.AddCompleted(1);
                        daltaRa.Commands.WFRunTimers.UpdateSetSampleTime();
                    }
                    while (!(deckGroup.IsAtEndObj() || n >= targetAliquots));
                    // The loop ends when the group is at its end object or n has reached
                    // targetAliquots. With targetAliquots 3 and five tubes, it stops after the
                    // third tube.
                    return hr;
                }
            }
            catch (Exception ex)
            {
                // Needle-blockage failures are rethrown as they are. Aborts are rethrown as a new
                // Exception that keeps only the message. Anything else is wrapped by AddException
                // with the dispense-failure label.
                if (ex.Message.Contains("[SAMPLER:]Dispense Failed - Possible needle blockage"))
                {
                    throw;
                }
                else if (daltaRa.Common.ExceptionHandler.IsAbortedException(ex.Message))
                {
                    throw new Exception(ex.Message);
                }
                else
                {
                    throw new Exception(daltaRa.Common.ExceptionHandler.AddException(ex.Message, "[COMMAND:]Dispense reagent failed"));
                }
            }
        }

        /// <summary>
        /// Writes end-of-task mix descriptions to the task. In Run or SingleStep mode it then
        /// passes the auxiliary and output groups to the syringe helper's DoSyringeMixAll. When
        /// both insert lengths are zero and the mode is not SingleStep, it returns OK before
        /// writing anything.
        /// </summary>
        public daltaRa.Common.CompletionCode SyringeMixAll(wfTaskBase task, daltaRa.Sampler.wfDeckGroup ag, daltaRa.Sampler.wfDeckGroup og, daltaRa.Common.TaskVariables tv, float piercerPos)
        {
            // don't mix in demo mode with type mouse, 2 or 3Dmill
            if (daltaRa.Commands.CommandBase.ActiveInfo_PiercerInsertLength == 0f & daltaRa.Commands.CommandBase.ActiveInfo_NeedleInsertLength == 0f & base.ProcessMode != daltaRa.Common.EnumProcessMode.SingleStep)
            {
                return daltaRa.Common.CompletionCode.OK;
            }

            task.Description(string.Format("Mix the liquid in all tubes in Group{0} when task completed using {1} x {2} µL aspirate and dispense cycles", og.GroupIndex, tv.SyringeMixCycles, tv.SyringeMixVolume));
            task.Description(string.Format("/info/(Mix Aspirate flowrate: {0} µL/sec, Mix Dispense flowrate: {1} µL/sec, Mix Aspirate Pause: {2} sec, Mix Dispense Pause: {3} sec)", tv.SyringeMixAspirateFlowrate, tv.SyringeMixDispenseFlowrate, tv.SyringeMixAspiratePause, tv.SyringeMixDispensePause));
            // Execute command only in Run mode
            if (base.ProcessMode != daltaRa.Common.EnumProcessMode.Run & base.ProcessMode != daltaRa.Common.EnumProcessMode.SingleStep)
            {
                return daltaRa.Common.CompletionCode.OK;
            }

            return daltaRa.Commands.LH_Syringe.Instance.DoSyringeMixAll(ag, og, tv, piercerPos);
        }

        /// <summary>
        /// Passes -1000 for the piercer, aspirate and dispense positions, the same value DoAspirate
        /// and Dispense_To_Many use as an insert default.
        /// </summary>
        public daltaRa.Common.CompletionCode SyringeMix(wfTaskBase task, daltaRa.Sampler.wfDeckGroup og, daltaRa.Common.TaskVariables tv)
        {
            return SyringeMix(task, og, tv, -1000f, -1000f, -1000f);
        }

        /// <summary>
        /// Describes the mix according to the task variables' mix method, matched
        /// case-insensitively; a method other than EACH DISPENSE or END OF TASK writes no
        /// description. In Run or SingleStep mode it then delegates to DoSyringeMix with the given
        /// positions.
        /// </summary>
        public daltaRa.Common.CompletionCode SyringeMix(wfTaskBase task, daltaRa.Sampler.wfDeckGroup og, daltaRa.Common.TaskVariables tv, float piercerPos, float aspiratePos, float dispensePos)
        {
            // don't mix in demo mode with type mouse, 3Dmill
            if (daltaRa.Commands.CommandBase.ActiveInfo_PiercerInsertLength == 0f & daltaRa.Commands.CommandBase.ActiveInfo_NeedleInsertLength == 0f & base.ProcessMode != daltaRa.Common.EnumProcessMode.SingleStep)
            {
                return daltaRa.Common.CompletionCode.OK;
            }

            {
                var withBlock = task;
                if (tv.MixMethod.ToUpper() == "EACH DISPENSE")
                {
                    withBlock.Description(string.Format("Mix the liquid in Group{0} after each dispense using {1} x {2} µL aspirate and dispense cycles", og.GroupIndex, tv.SyringeMixCycles, tv.SyringeMixVolume));
                    withBlock.Description(string.Format("/info/(Mix Aspirate flowrate: {0} µL/sec, Mix Dispense flowrate: {1} µL/sec, Mix Aspirate Pause: {2} sec, Mix Dispense Pause: {3} sec)", tv.SyringeMixAspirateFlowrate, tv.SyringeMixDispenseFlowrate, tv.SyringeMixAspiratePause, tv.SyringeMixDispensePause));
                }
                else if (tv.MixMethod.ToUpper() == "END OF TASK")
                {
                    withBlock.Description(string.Format("Mix the liquid in all tubes in Group{0} when task completed using {1} x {2} µL aspirate and dispense cycles", og.GroupIndex, tv.SyringeMixCycles, tv.SyringeMixVolume));
                    withBlock.Description(string.Format("/info/(Mix Aspirate flowrate: {0} µL/sec, Mix Dispense flowrate: {1} µL/sec , Mix Aspirate Pause: {2} sec, Mix Dispense Pause: {3} sec)", tv.SyringeMixAspirateFlowrate, tv.SyringeMixDispenseFlowrate, tv.SyringeMixAspiratePause, tv.SyringeMixDispensePause));
                }
                // Execute command only in Run mode

            }

            if (base.ProcessMode != daltaRa.Common.EnumProcessMode.Run & base.ProcessMode != daltaRa.Common.EnumProcessMode.SingleStep)
            {
                return daltaRa.Common.CompletionCode.OK;
            }

            return daltaRa.Commands.LH_Syringe.Instance.DoSyringeMix(og, tv, piercerPos, aspiratePos, dispensePos);
        }


        /// <summary>
        /// Sets the run-time procedure name on every call. Returns OperatorSkipped when the shared
        /// mix type is not exactly "Vortex Mix", and OK otherwise, whether or not the mixer ran.
        /// Mixing happens only in Run mode (SingleStep does not count here) and only when a vortex
        /// mixer is installed at the bay of the output group's current rack.
        /// </summary>
        public daltaRa.Common.TaskCompletion VortexMix(wfTaskBase task)
        {
            daltaRa.Common.WF_RUN_TIME.WorkflowRunTimeData.TaskProcedure = "Vortex Mix";
            if (daltaRa.Common.TaskData.mixType == "Vortex Mix")
            {
                // MixMethod is read without a Contains check, so the task must define it.
                if (task.Variables[daltaRa.Common.EnumVarName.MixMethod].Value.ToUpper() == "EACH DISPENSE")
                {
                    task.Description(string.Format("Mix the tubes in Group {0} after each dispense using the vortex mixer", task.OutputDeckGroup.GroupIndex));
                    task.Description(string.Format("/info/(Time: {0} sec, Speed: {1} rpm, Acceleration time: {2} sec", daltaRa.Common.TaskData.VortexMixer.time, daltaRa.Common.TaskData.VortexMixer.speed, daltaRa.Common.TaskData.VortexMixer.acceleration));
                }
                else if (task.Variables[daltaRa.Common.EnumVarName.MixMethod].Value.ToUpper() == "END OF TASK")
                {
                    task.Description(string.Format("Mix the tubes in Group {0} when all dispenses are completed using the vortex mixer", task.OutputDeckGroup.GroupIndex));
                    task.Description(string.Format("/info/(Time: {0} sec, Speed: {1} rpm, Acceleration time: {2} sec", daltaRa.Common.TaskData.VortexMixer.time, daltaRa.Common.TaskData.VortexMixer.speed, daltaRa.Common.TaskData.VortexMixer.acceleration));
                }
                // Execute command only in Performance mode
                if (daltaRa.Commands.CommandBase.ProcessMode != daltaRa.Common.EnumProcessMode.Run)
                {
                    return daltaRa.Common.TaskCompletion.OK;
                }
                else
                {
                    if (daltaRa.Common.AppGlobals.VortexMixer.IsInstalledAtBay(task.OutputDeckGroup.CurrentRack.Position))
                    {
                        // Update the serialPort with current deckGroup address.
                        int serialPort;
                        // The bay's accessory address is stored on the output group and also
                        // passed as the last argument of the mix command.
                        task.OutputDeckGroup.SerialPort = serialPort = daltaRa.Common.AppGlobals.VortexMixer.GetAccessoryAddressByBay(task.OutputDeckGroup.CurrentRack.Position);
                        // The bay is sent one-based, so rack position 0 is sent as "1". The active
                        // bay is set before the mix command is sent.
                        daltaRa.Accessories.AccessoryBase.AccCommand(new object[] { (task.OutputDeckGroup.CurrentRack.Position + 1).ToString() }, daltaRa.Common.VortexMixerCommands.SetActiveBay.ToString(), "7505");
                        daltaRa.Accessories.AccessoryBase.AccCommand(new object[] { daltaRa.Common.TaskData.VortexMixer.acceleration, daltaRa.Common.TaskData.VortexMixer.speed, daltaRa.Common.TaskData.VortexMixer.time, daltaRa.Common.TaskData.VortexMixer.waitForCompletion, serialPort }, daltaRa.Common.VortexMixerCommands.VortexMix.ToString(), "7505");
                    }
                    return daltaRa.Common.TaskCompletion.OK;
                }
            }
            return daltaRa.Common.TaskCompletion.OperatorSkipped;
        }
    }
}
