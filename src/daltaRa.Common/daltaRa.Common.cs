/*
 * Gives the rest of the program shared names for workflow steps, workflow variables, wash and
 * consumable states, foot and piercer move modes, and fixed hardware codes. The enums hold plain
 * integers assigned in declaration order. Several enums then add further names, and some of those
 * are explicit aliases that reuse an earlier member's number. The static classes hold string
 * constants that are compared as exact text: object-type labels, pause labels, four-digit subtool
 * and rack codes, plus two pairs of integer limits. Three small interfaces describe read-only
 * workflow data, a message sink and an interaction handler, and nothing here keeps state or needs
 * calls in any order.
 */
using System.Windows.Forms;
using System.Threading;
using System.Management;
using CsvHelper;

using Ionic.Zip;
using Newtonsoft.Json;
using System.IO.Compression;



#nullable enable
namespace daltaRa.Common
{
    /// <summary>
    /// Members take the implicit values 0, 1, 2 and so on, in declaration order. Adding a member
    /// anywhere but the end renumbers every member after it, so a stored or cast numeric value
    /// would then name a different step.
    /// </summary>
    public enum EnumWFRunTime
    {
        /// <summary>
        /// Aspirate is 0 and each following name adds one, so in this first block a member's value
        /// is its position counted from zero.
        /// </summary>
        Aspirate,
        Dispense,
        Mix,
        Probe,
        FirstTouchOff,
        UnPark,
        UnParkAndInit,
        ParkSystem,
        MoveXY_DiffRack,
        MoveXY_SameRack,
        MoveInAndOutOfTube,
        ToolScan,
        RackScan,
        GroupDetect,
        TubeDetect,
        LuerAspNeedlePickup,
        LuerAspNeedleDropoff,
        LuerAspNeedleTipTouchOff,
        SPECartridgeTopTouchOff,
        SPECartridgePickup,
        SPECartridgeEngage,
        SPECartridgeNeedleTipTouchOff,
        SPECartridgePark,
        SPEedPickupFromRack,
        SPEedReplaceInRack,
        SPEedDisengageInRack,
        FilterPickup,
        FilterNeedleTipTouchOff,
        ToolPickup,
        ToolPickup_Needle,
        SPEedToolPickup,
        ToolDropoff,
        ToolDropoff_Needle,
        SPEedToolDropOff,
        ProbeDispPickup,
        ProbeDispDropoff,
        ProbeRinseConnectToWash,
        PlungerPause,
        ReactionTime,
        PauseTask_Pause,
        PauseTask_Schedule,
        MoveToolToWaste,
        MoveToolToFrontOfWash,
        MoveToolTo_IntoWash,
        MoveToolTo_SpeedSyringeTipWash,
        FilterDropOff,
        NeedleTipTouchOffTravelTime,
        RinseLH,
        MoveNeedleInsideVial,
        ProbeRinseDisconnectFromWash,
        LHSyringeRinseDisconnectFromWash,
        MoveToolToWash,
        MoveFromWashToDeck,
        /// <summary>
        /// GetCoilFrequency is the 54th member and so has the value 53, which leaves 54 for
        /// ALL_OVERHEADS_accounted below.
        /// </summary>
        GetCoilFrequency,
        // Names the callers use
        ALL_OVERHEADS_accounted,
        /// <summary>
        /// AspirateCommand is 55, a separate value from Aspirate at 0, so a switch case for one
        /// does not catch the other.
        /// </summary>
        AspirateCommand,
        DetectTubeHeight_SingleScan,
        ESte,
        Etot,
        Goto_SPEedDiffRack,
        Goto_SPEedSameRack,
        GotoCommand_DIFF_Rack,
        GotoCommand_Same_Rack,
        GROUP_DETECT,
        LockCommands_LockSystem,
        MAGNETIC_STIRRER_IO,
        /// <summary>
        /// MIX_TIME is 66 and Mix is 2; the similar wording does not make them equal.
        /// </summary>
        MIX_TIME,
        MoveToolTo_Disp_Asp,
        MoveToolTo_Wash_Ext,
        MoveToolTo_WashOrWaste,
        MoveToolTo_WashTip_Ext,
        NEEDLE_WASH,
        ParkCommand,
        /// <summary>
        /// Pause is 73, a separate member from PauseTask_Pause at 39 and PlungerPause at 37.
        /// </summary>
        Pause,
        Pickup_Filter,
        Pickup_Filter_MultiMoves,
        PickupCommand,
        PRE_POST_RUN,
        RinseCommand_MovesInit,
        RinseCommand_PauseOnly,
        SimDur_wf_Rinse,
        SimDur_wf_ToolPark_has_ndl,
        SimDur_wf_ToolPark_no_ndl,
        SimDur_wf_ToolPickup_has_ndl,
        SimDur_wf_ToolPickup_no_ndl,
        SPEedPark,
        SPEedPickup,
        SPEedReplaceRack,
        SPEedUnload,
        Stir,
        TIMETOCOMPLETECALIB,
        TIMETOCOMPLETEINIT,
        Tool_AntiDrip,
        Tool_AntiDrip_2xMove,
        TUBE_HEIGHT_DET,
        WF,
        /// <summary>
        /// XCHANGE_TOOL_MOVEMENT is the last member at 96, giving 97 members in all, and a name
        /// appended after it would take 97.
        /// </summary>
        XCHANGE_TOOL_MOVEMENT
    }

    /// <summary>
    /// The same numbering rule applies here: append new names at the end. ToString yields the
    /// member name, so renaming a member also changes its text form.
    /// </summary>
    public enum EnumVarName
    {
        /// <summary>
        /// None is 0, so it is what a field of this type reads as when it was never set.
        /// </summary>
        None,
        Tool,
        CloseLid,
        /// <summary>
        /// ReactionTime here is 3, while EnumWFRunTime.ReactionTime is 38; the two enums share some
        /// names but not their numbers, so a cast from one to the other by value changes the
        /// meaning.
        /// </summary>
        ReactionTime,
        SPEmx_Bidirectional,

        /// <summary>
        /// Blank lines add nothing to the numbering, so Description is 5, one past
        /// SPEmx_Bidirectional.
        /// </summary>
        Description,
        InputGroupDesc,
        ReagentGroupDesc,
        OutputGroupDesc,

        MatchOutputTubes,
        MatchDispensed,
        SingleDispense,
        HasParticulates,

        SubTool_Aspirate,
        SubTool_Dispense,
        AspirateVolume,
        /// <summary>
        /// The numbered AspirateVolume_ names follow AspirateVolume without a gap, so
        /// AspirateVolume_n equals AspirateVolume plus n; with AspirateVolume at 15,
        /// AspirateVolume_5 is 20.
        /// </summary>
        AspirateVolume_1,
        AspirateVolume_2,
        AspirateVolume_3,
        AspirateVolume_4,
        AspirateVolume_5,
        MinAndMaxSetVolumeRange,

        AutoAdjustFlowRate,
        PiercerMode,
        OverAspiratePercent,
        ResidualVolumePercentage,

        AspirateAirGap,
        AspirateFlowrate,
        AspiratePause,
        AspiratePos,
        DefaultAspirateFlowrate,
        DefaultAspirateFlowrateLoad,
        DefaultAspirateFlowrateWash,
        DefaultAspirateFlowrateElute,
        DefaultAspirateFlowrateMax,
        DefaultAspiratePause,

        DispenseFlowrate,
        DispensePause,
        DispenseOptions,
        DispensePos,
        DefaultDispenseFlowrate,
        DefaultDispenseFlowrateLoad,
        DefaultDispenseFlowrateWash,
        DefaultDispenseFlowrateElute,
        DefaultDispenseFlowrateMax,
        DefaultDispensePause,

        DiscardVolume,
        DiscardGroup,
        Replicates,

        /// <summary>
        /// WashCycles in this group has its own value, different from WASH_CYCLES, WASH_CYCLE,
        /// gWashCycles, ToolWashCycles and the other wash-cycle names further down, so == between
        /// any two of them is false.
        /// </summary>
        WashParameters,
        WashType,
        WashMethod,
        WashWaste,
        WashPort,
        WashVolume,
        WashAspirateFlowrate,
        WashAspiratePause,
        WashDispenseFlowrate,
        WashDispensePause,
        WashCycles,
        WashAirPurgeVolume,
        WashInWashStation,
        AspirateFromGroupDispenseToWashStation,

        PreRinseNeedle,
        PiercerWash,
        PiercerWashVolume,
        PiercerWashCycles,
        PiercerDry,

        DefaultWashVolume,
        DefaultwashFlowrate,
        DefaultWashAspirateFlowrate,
        DefaultWashDispenseFlowrate,
        DefaultWashPause,
        DefaultWashCycles,
        DefaultWashAirPurgeVolume,
        
        DrainRack,

        RinseParameters,
        RinseType,
        RinseTime,
        PreRinseTime,
        RinseBetweenDispenses,
        DefaultNeedleRinseTime,

        MixParameters,   
        MixType,
        MixMethod,

        SyringeMixType,
        SyringeMixNeedleInsert,
        SyringeMixVolume,
        SyringeMixAspirateFlowrate,
        SyringeMixDispenseFlowrate,
        SyringeMixAspiratePause,
        SyringeMixDispensePause,
        SyringeMixCycles,

        VortexMixerMatSpan,
        VortexMixerSpeed,
        VortexMixerAcceleration,
        VortexMixerTime,
        VortexMixerPause,
        VortexMixerDefaultTime,

        WaitForCompletion,
        DiscardResidualVolumeTo,

        StirRPM,
        StirTime,
        StirPulseRPM,
        StirPulseTime,
        StirPulseTopSpeed,
        StirPulseInterval,
        StirPulseDuration,
        StirPower,
        StirWFC,
        StirMode,

        /// <summary>
        /// PrimeParameters through DefaultPrimeCycles are 16 consecutive values, and PrimeCycles
        /// and InterPrimeCycles here differ from PRIME_CYCLES, INTERMEDIATE_PRIME_CYCLES and
        /// InterPrime_Cycles among the caller names.
        /// </summary>
        PrimeParameters,
        PrimeType,
        PrimeMethod,
        PrimeFirstToMethod,
        PrimeVolume,
        PrimeAspirateFlowrate,
        PrimeAspiratePause,
        PrimeDispenseFlowrate,
        PrimeDispensePause,
        PrimeCycles,
        InterPrimeCycles,
        DefaultPrimeVolume,
        DefaultPrimeAspirateFlowrate,
        DefaultPrimePause,
        DefaultPrimeDispenseFlowrate,
        DefaultPrimeCycles,

        DefaultGripperTubeODMin,
        DefaultGripperTubeODMax,
        DefaultGripperSpeedMax,
        DefaultTubeHeight,

        SPEedType,
        SampleLoadType,

        VacManifoldParameters,
        VacManifoldUse,
        VacManifold_Divert,
        VacManifold_Vacuum,

        PreDispenseVolume,
        PreDispenseMethod,

        Timer,
        WaitDelay,
        WaitForStable,
        EndOfTask_Action,

        Foot_ParkPos,
        On_Off,

        Temperature,
        Cycles,

        RequiresRegisteredTool,

        /// <summary>
        /// General_1 to General_5 are consecutive, so General_n is General_1 plus n minus 1, and
        /// the same holds for Note1 to Note5 below.
        /// </summary>
        General_1,
        General_2,
        General_3,
        General_4,
        General_5,

        Note1,
        Note2,
        Note3,
        Note4,
        Note5,

        PauseType,
        PauseTime,
        ScheduleTime,
        PauseMessage,
        ScheduleMessage,

        SetDesiredSampleVolume,
        AirBuffer,
        AdjustVolume,
        MeasuredVolume,
        TaskToolClass,

        AntiDripState,
        DefaultAntiDripVolume,
        DefaultAntiDripAspirateFlowrate,
        DefaultAntiDripAspiratePause,
        // Names the callers use
        ABSORB_LOOPS,
        /// <summary>
        /// From ABSORB_LOOPS onward the list has no gaps and each name is one more than the one
        /// above it; inserting a name here shifts every later member, and the aliases at the end
        /// move with their targets.
        /// </summary>
        Acceleration,
        AccessoriesSettings,
        AddFlowrate,
        AddPausesec,
        AddToPrevious,
        AIR_DRY_SOLVENT_VOLUME,
        AIR_GAP_VOL,
        AIR_GAP_VOLUME,
        AIRGAP,
        AntiDripAspirateFlowrate,
        AntiDripAspiratePause,
        AntiDripEnable,
        AntiDripFlowrate,
        AntiDripVol,
        AntiDripVolume,
        ASP_FROMGROUP,
        ASP_PAUSE,
        Aspflowrate,
        Aspirate_AirGapVolume,
        ASPIRATE_FLOWRATE,
        ASPIRATE_PAUSE,
        ASPIRATE_POS,
        /// <summary>
        /// Aspirate_Volume, with an underscore, is a different member from AspirateVolume in the
        /// first group, and the alias ASPIRATE_VOLUME at the end copies this one, not
        /// AspirateVolume.
        /// </summary>
        Aspirate_Volume,
        AspirateBlowoutGroup,
        AspirateExtraPercentage,
        AspirateHeight,
        AspirateNeedleInsert,
        AspirateNeedlePos,
        AspirateNeedlePosition,
        AspiratePwm,
        AspiratePwmAdjustment_Settings,
        AspirateSingle,
        AspirateVol,
        AspireNeedlePosition,
        AspMixDisp_Before_Operation_Mode,
        AspPausesec,
        AspPiercerPosition,
        AspPosition,
        AspPosLock,
        AUTO_ADJUST_FLOWRATE,
        AutoDispPos,
        AutomagicFlowrate,
        AUX_DISPENSE_OPTIONS,
        BarcodeSubTool,
        Base_SPE_PlungerBlowout,
        Biomek,
        BUFFER_PERCENT,
        BufferVolume,
        CALCULATE_LIQUID_HEIGHT,
        CART_PRIME_TO_WASTE,
        CLOSE_EPPENDORF_LID,
        CloseEppendorfLid,
        CloseTube,
        DEAD_VOLUME,
        DEVICENAME,
        Diluent_Liquid,
        Diluent_Volume,
        DISCARD_VOLUME,
        DiscardVolumeValue,
        Disflowrate,
        DISP_PAUSE,
        DispAirGap,
        DisPausesec,
        DispDeadVolume,
        DISPENSE_CONTROL,
        DISPENSE_FLOWRATE,
        DISPENSE_OPTION,
        DISPENSE_OPTIONS,
        DISPENSE_PAUSE,
        DISPENSE_POS,
        DISPENSE_POSITION,
        DispenseBarcodeSubTool,
        DispenseNeedlePos,
        DispenseNeedlePosition,
        DispenseOption,
        DispensePosition,
        DispensePwm,
        DispenseSequence,
        DispenseSpeed,
        DispenseTo,
        Dispose_Units,
        DispPiercerPosition,
        DispPosition,
        DispSpeed,
        DownTermianteInTube,
        DRAIN_OPTIONS,
        DrainRackUsing,
        Duration,
        EjectAfterDispense,
        ELUTEVOLUME,
        ELUTION_CYCLES,
        EnableAntiDrip,
        EnableAntiDripProcedure,
        EppendorfTubeLid,
        EQUALIZE_FINAL_VOLUME,
        EQUALIZE_VOLUME,
        EXCESS_LIQUID_ASPIRATE_WELL,
        EXCESS_LIQUID_GAIN,
        EXCESS_LIQUID_OFFSET,
        EXCESS_LIQUID_PIPA_MODE,
        EXCESS_LIQUID_VOLUME,
        ExtendedTask,
        ExtendedTaskFunction,
        FILL_TIP,
        FilterHoldup_WasteTo,
        FilterHoldUpVolume,
        FlowrateMinMax,
        FlowrateMinMaxTwo,
        gAccelerationTime,
        gAntiDripBeforeBreak,
        gAntiDripBeforeBreakDuration,
        gAntiDripBeforeBreakHeight,
        gAntiDripBeforeBreakInBath,
        gAspLocationGroup,
        gAspMethod,
        gDrainRackPosition,
        gDrainWashMethod,
        gKeepItSimpleStupid,
        gMixGroup,
        gMixLocation,
        gMixLocationOptions,
        gMSMixDuration,
        gMSMixMode,
        gMSMixRPM,
        gMSMixWFC,
        gMSTimedDuration,
        gMSTimedPulseDuration,
        gMSTimedPulseInterval,
        gMSTimedPulseMaxRPM,
        gMSTimedPulseRPM,
        gMSWellDepth,
        gPrimeDestStationGroup,
        gPrimeDestTrayColumn,
        gPrimeDestTrayRow,
        gPrimeDestTubeGroup,
        gPrimeEmptyBehavior,
        gPrimeSourceTrayColumn,
        gPrimeSourceTrayRow,
        gPrimeSourceTubeGroup,
        gPrimeType,
        gPrimeWasteGroup,
        gResetModuleOnError,
        gShakeRPM,
        gShakerType,
        gShakeTime,
        gSyringeMixAbove,
        gSyringeMixCycles,
        gSyringeMixFlowRate,
        gSyringeMixFlushFlowRate,
        gSyringeMixFlushOption,
        gSyringeMixFlushStopVol,
        gSyringeMixPauseDuration,
        gSyringeMixWasteGroup,
        gTotalSolventVolume,
        gV_Aliquot_Vol,
        gV_HSM_AspiratePos,
        gVortexWaitForCompletion,
        gWashAlcoholGroup,
        gWashAlcoholMethod,
        gWashAntiDripDuration,
        gWashAntiDripHeight,
        gWashAntiDripInBath,
        gWashCycles,
        gWashDwellTime,
        gWashEmptyWasteBefore,
        gWashGroup,
        gWashPostrinseDuration,
        gWashPrewashDuration,
        gWashPrewashGroup,
        gWashPrewashMethod,
        gWashType,
        gWashWasteGroup,
        HasEquipment,
        HCWaitForBlocking,
        header_priming,
        header_washing,
        InGroupIndex,
        InOutPositionMatch,
        InputTubeSettingsGroup,
        INTERMEDIATE_PRIME_CYCLES,
        InterPrime_Cycles,
        InterTaskDelay,
        IsShakeYAxisEnabled,
        KEEP_SOURCE_ON_GRAVITY,
        KEEP_SUPERNATANT,
        KEEP_TIP,
        LID,
        LIQUID_PRIME_VOLUME,
        LOAD_VOLUME,
        Mag_Mix_StirMode,
        Mag_Mix_StirOffPulse,
        Mag_Mix_StirOnPulse,
        Mag_Mix_StirringForeverOption,
        Mag_Mix_StirringRPM,
        Mag_Mix_StirringRPM_Reaction_Mix,
        Mag_Mix_StirringTime,
        Mag_Mix_StirringTime_Reaction_Mix,
        Mag_Mix_StirStopTimeForEndTaskStirOperation,
        Mag_Mix_WaitBeforeStirringSeconds,
        MagStir_CentralDispenseHeight_mm,
        MagStir_RadialDisplacement_mm,
        MagStirBeforeMixingDelay,
        MagStirDiscardResidualToDeckGroup,
        MagStirMixMode,
        MagStirMixTime_sec,
        MagStirMixTotalTime_sec,
        MagStirPulseOffTime_sec,
        MagStirPulseOnTime_sec,
        MagStirRoundRobin,
        MatrixAcceleration,
        MatrixMixTime,
        MatrixSpanSelector,
        MatrixSpeed,
        MatrixWaitForCompletion,
        MaxTOOL_WASH_CYCLES,
        MIX_ACCEL_TIME,
        MIX_AFTER,
        MIX_MODE_SAMPLE_SECONDS,
        Mix_Power,
        Mix_Pulse_Duration,
        Mix_Pulse_Interval,
        Mix_Pulse_RPM,
        Mix_Pulse_Time,
        Mix_Pulse_TopSpeed,
        MIX_SETTINGS_MOMENT_TYPE,
        MIX_SPEED,
        Mix_Speed_Mode,
        Mix_Standard_RPM,
        Mix_Standard_Time,
        MIX_SWITCH,
        MIX_TIME,
        MIX_TYPE,
        Mix_WFC,
        MixMode,
        MIXTIP_MATTYPE,
        MixVortexMode,
        MULT_VOL_TO_WASTE,
        Multi_Aspirate,
        MultiDispensing,
        NEEDLE,
        NEEDLE_PRE_RINSE_TIME,
        NEEDLE_RINSE_TIME,
        Needle_SurfaceMode_DispZOffsetFromPreviousSurface,
        Needle_SurfaceMode_WithdrawSpeed,
        NeedleChangeOption,
        NeedlePosition,
        NeedlePosition_Dispense,
        NeedlePosition_Mix,
        NeedlePosition_Prime,
        NeedlePreRinseTime_Sec,
        NeedleRinseMethod,
        NeedleRinseTime,
        NeedleRinseTime_Sec,
        /// <summary>
        /// NoVariable, Null and wvnNone are ordinary members with their own nonzero values, each
        /// distinct from None, and only None and its alias NONE equal 0. Null here is a name, not a
        /// null reference.
        /// </summary>
        NoVariable,
        Null,
        OneAliquotHighPos,
        OutGroupIndex,
        OutputVolume,
        OverAspirateVolume,
        OVERDISPENSE_VOLUME,
        PAUSE,
        PAUSE_ACTION,
        PAUSE_CUSTOM_TIME,
        PAUSE_MESSAGE,
        PAUSE_TIME,
        PICKUP_AT_SOURCE,
        PIERCER_DRY_VOLUME,
        PIERCER_DRYVOL,
        PIERCER_WASH,
        PIERCER_WASH_CYCLES,
        PIERCER_WASH_VOLUME,
        PIERCER_WASHCYCLE,
        PIERCER_WASHVOL,
        PiercerCheckMode,
        PiercerDryVolume,
        PiercerPostWashVolume,
        PinsMotor,
        PlateRotororCupGroup,
        PlateTubes,
        PostWashSettings,
        PRE_DISPENSE_METHOD,
        PRE_DISPENSE_VOL,
        PRE_DISPENSE_VOLUME,
        PRE_SCAN_TUBE,
        PreDispenseDelay,
        PRIME_ASPIRATE_FLOWRATE,
        PRIME_ASPIRATE_PAUSE,
        PRIME_CYCLES,
        PRIME_DISPENSE_FLOWRATE,
        PRIME_DISPENSE_PAUSE,
        PRIME_GROUP,
        Prime_Method,
        PRIME_QTY,
        Prime_Settings,
        Prime_TargetDeckGroupID,
        PRIME_TO,
        PRIME_TO_LOCATION,
        PRIME_TO_STATION,
        PRIME_TO_WELL,
        Prime_Type,
        PRIME_VOLUME,
        PrimeAddFlowrate,
        PrimeAddPausesec,
        PrimeAspirateExtraPercentage,
        PrimeAspirateSec,
        PrimeAspPause,
        PrimeAspPWM,
        PrimeCyclesRefill,
        PrimeDispPause,
        PrimeDispPWM,
        PrimeFlowOption,
        PrimeFlowrate,
        PrimeGroup,
        PrimeLocation,
        PrimeMethodSelection,
        PrimeMode,
        PrimePause,
        PrimeSettings,
        PrimeStation,
        /// <summary>
        /// PrimeTo is its own member, separate from PRIME_TO; the Prime_To alias at the end copies
        /// PRIME_TO's value, so PrimeTo does not equal Prime_To.
        /// </summary>
        PrimeTo,
        PrimeToTube,
        PrimeToTube_Volume,
        PrimeWaste,
        Processing_Cycles,
        Pulse_Intervals_Time,
        Pulse_SP_Interval_Pause,
        Pulse_SP_Interval_Pulse,
        Pulse_SP_Interval_Speed,
        Pulse_SP_Interval_Time,
        REACTION_MIN_TIME,
        ReagentAspFlowrate,
        ReagentAspPause,
        ReagentMixSpeed,
        REF_ID,
        RegisteredTool,
        RepeatDays,
        RepLoad1,
        RepLoad2,
        REQ_STN,
        REQUIRE_SERIAL_NO_TOOL,
        Requires_Registered_Tool,
        ResidualVolume,
        ResidualVolumeBufferPercent,
        ResumeDateTime,
        RINSE_TIME,
        RinseSettings,
        SafeHeightAspFlowrate,
        SafeHeightAspPause,
        SAMPLE_SELECT_TYPE,
        SampleorSolutionTubeorTipGroup,
        SampleVolume,
        SAPPHIRE_PIERCER,
        Schedule_CustomDaysOfWeek,
        SECONDARY_USERTASK,
        Serial_Number,
        SET_REACTION_TIME_AFTER,
        SINGLE_DISPENSE,
        SingleAddMode,
        SingleAspirate,
        SOURCE_VOLUME,
        SourceLiquid,
        SourceVolume,
        SpanSize,
        SPE_Air_Dry_Cycles,
        SPE_AQ_LOAD_VOLUME,
        SPE_BIDIRECTIONAL_FLOW_MODE,
        SPE_CARTRIDGE_CAPACITY,
        SPE_EQ_PRIME_VOLUME,
        SPE_MX_Bidirectional_Cartridge_Flow,
        SPE_PRIME_MODE,
        SPE_PRIME_VOLUME_DESTINATION,
        SPE_TaskMode_ValveRinse,
        SPEC_TOOL_CHECK,
        Speed,
        SPEed_Auto_Adjust_Flowrate,
        SpeedIndependantLiquids,
        SpeedIndependantLiquidsList,
        SrcID1,
        START_MESSAGE,
        START_TIME,
        StaticTaskVariables,
        Std_Duration,
        Std_Speed,
        STIRRER_MODE,
        STIRRER_SWITCH,
        STIRRER_TIMER_ON_MODE,
        STIRRER_TIMER_ON_MODE_Interval,
        StirSpeed,
        STRING_EMAIL,
        SUPPMIX_VOL,
        SyringeAspiratePause,
        SyringeAspiratePWM,
        SyringeDispensePause,
        SyringeDispensePWM,
        SyringeMix_Height,
        SyringeMix_Volume,
        SyringeMixHeight_mm,
        SyringeMixRepeats,
        SyringeMixStartAtDispense,
        SyringeNeedleAspPause,
        SyringeWashCycles,
        SyringeWashVolume,
        SysLiq_Bottle,
        TASK_MIX_SWITCH,
        Task_SerialNumberRequired,
        Task_SolutionVolume,
        Task_UseGlobalSettings,
        TaskVolume,
        Temperature_Start,
        Temperature_TimeSec,
        TIP_HEAD_OFFSET_HEIGHT,
        TIP_REMOVAL_SPEED,
        TIP_TOUCH_COUNT,
        TIP_TOUCH_EJECT_POSITION,
        TIP_TOUCH_OFFSET,
        TIP_TOUCH_SPACER,
        TIP_WASTE_TIMES,
        TIP_WASTE_VOLUME,
        Tool_IntermittentPrimeCycles,
        Tool_MixOption,
        Tool_MixType,
        Tool_ResidualVolume,
        Tool_Sub_Wash,
        TOOL_VOLUME,
        TOOL_WASH_ASPIRATE_FLOWRATE,
        TOOL_WASH_CYCLES,
        TOOL_WASH_DISPENSE_FLOWRATE,
        TOOL_WASH_METHOD,
        TOOL_WASH_VOLUME,
        ToolCycles,
        ToolResidVolume1ID,
        ToolSize,
        ToolVolume,
        ToolWash_AspiratePause,
        ToolWash_AspiratePwm,
        ToolWash_Cycles,
        ToolWash_DeckGroupID,
        ToolWash_DispensePause,
        ToolWash_DispensePwm,
        ToolWash_Mode,
        ToolWash_Settings,
        ToolWash_TargetDeckGroupID,
        ToolWash_Volume,
        ToolWashAspirationFlowrate,
        ToolWashAspirationPause,
        ToolWashCycles,
        ToolWashDispenseFlowrate,
        ToolWashDispensePause,
        ToolWashMode,
        ToolWashSettings,
        ToolWashSource,
        ToolWashVolume,
        ToolWashWasteStation,
        TOTAL_PRIME_TIME,
        TOTAL_WASH_TIME,
        TRANSFER_VOL,
        TubeGroupDiscardVolume,
        TubeGroupMixResidual,
        TubeGroupPrimeWaste,
        TubeGroupSource,
        TubeGroupWasteVolume,
        TubePauseMinMax,
        TubePauseMinMaxTwo,
        USE_WASH_STN,
        UsedVol,
        ValidationAspirateVolume,
        ValidationPipTipCount,
        VarDisp,
        VariableWashVolume,
        VarsList,
        VOL,
        VolPlus_PlateTubeConsumable,
        /// <summary>
        /// VOLUME_CYCLES follows directly, so it holds VOLUME plus one, which matters for the alias
        /// Volume at the end.
        /// </summary>
        VOLUME,
        VOLUME_CYCLES,
        VortexAccTime,
        VortexMix_Acceleration,
        VortexMix_MaterialSpan,
        VortexMix_Speed,
        VortexMix_Time,
        VortexMix_WaitForCompletion,
        VORTEXMIXER_ACCELERATION,
        VORTEXMIXER_SPEED,
        VORTEXMIXER_TIME,
        VortexSpeed,
        VortexTime,
        VortexType,
        VVAspirateNeedle,
        WAIT_DELAY,
        WAIT_FOR_COMPLETION,
        WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING,
        WASH_ASPIRATE_FLOW,
        WASH_ASPIRATE_OFFSET,
        WASH_ASPIRATE_PAUSE,
        WASH_ASPIRATE_VOLUME,
        Wash_Basic_FixedWashTypeList,
        Wash_Basic_Steps,
        Wash_Basic_WashSol,
        Wash_Basic_WashVol,
        Wash_Basic_WashVolCheck,
        WASH_BETWEEN_SAMPLES,
        WASH_BUFF_SOURCE_GROUP_INDEX,
        WASH_CYCLE,
        WASH_CYCLES,
        WASH_DISPENSE_FLOW,
        WASH_DISPENSE_PAUSE,
        WASH_DISPENSE_VOLUME,
        WASH_GROUP,
        WASH_LIQUID1,
        WASH_LIQUID2,
        WASH_MAXTIP_VOLUME_MULTIPLIER,
        WASH_MODE,
        WASH_PERCENT,
        WASH_QTY,
        Wash_Source_Grp,
        WASH_STACK_NUM_WASH,
        WASH_STATION,
        WASH_TYPE,
        Wash_Usage_ToUse,
        WASH_VOL,
        Wash_Waste_Grp,
        Wash_WasteLvl,
        WashAspirateSec,
        WashDispenseSec,
        WashMaterial,
        WashPiercer,
        WashPiercerAirDryVolume,
        WashPiercerCycles,
        WashPiercerVolume,
        WashPierceTool,
        WashPreRinseNeedleTime,
        WashPrerinseTime,
        WashRinseNeedleTime,
        WashSettings,
        WashSource,
        WashStation,
        WashTime,
        WashTo,
        WashToolUsing,
        WashWasteLocation,
        WashWasteTo,
        WASTE_STATION,
        WasteStation,
        WasteTo,
        WasteTubeorTipsGroup,
        Widget,
        wvnAdjustVolume,
        wvnAspirateFlowrate,
        wvnAspirateNeedlePos,
        wvnAspiratePause,
        wvnAspirateVolume,
        wvnAutoAdjustFlowRate,
        wvnBufferPercentage,
        wvnCloseLid,
        wvnCycles,
        wvnDesiredSampleVolume,
        wvnDispenseFlowrate,
        wvnDispenseNeedlePos,
        wvnDispenseOptions,
        wvnDispensePause,
        wvnInterPrimeCycles,
        wvnMeasuredVolume,
        wvnNeedlePrerinseTime,
        wvnNeedleRinseTime,
        wvnNone,
        wvnPrimeToIndex,
        wvnRequireSerialNoTool,
        wvnToolWashMethod,
        wvnToolWashSettings,
        wvnToolWashUsing,
        wvnTubeToleranceRange,
        wvnWashAspirateFlowrate,
        wvnWashAspiratePause,
        wvnWashCycleCount,
        wvnWashDispenseFlowrate,
        wvnWashDispensePause,
        wvnWashPumpCycles,
        wvnWashPumpToolSize,
        wvnWashVolume,
        wvnWashWasteTo,
        X_OFFSET,
        Z_OFFSET,
        AspVolume,
        Default,
        DefaultSingleAspirateDepth,
        DefaultSingleAspirateOption,
        DefaultSingleDispenseDepth,
        DiluterVolume,
        DispensePiercerMode,
        DispenserAirGap,
        DisposeResidualTo,
        DrainRackOptions,
        KeepPurgeToWaste,
        PostReactionTime,
        PreDispenseTubeTop,
        Prev_Dispensed,
        PrimeIntermediateCycles,
        PrimeOption,
        PutOnEppendorf,
        ResidualVolumeBuffer,
        SequentialHead,
        StandardDispenseFlowrate,
        StandardDispensePause,
        StandardFlowrate,
        StandardPause,
        StirEndMode,
        StirPulseOffSpeed,
        StirPulseOffTime,
        StirPulseOnSpeed,
        StirPulseOnTime,
        StirPulseTotalTime,
        StirUntilAtSpeed,
        StirWaitForCompletion,
        SyrineMix_InsertPosition,
        SyrineMix_Rpttime,
        ToolWash,
        ToolWashAspirateFlowrate,
        ToolWashLocation,
        TubeTop,
        VortexMix_Complete,
        VortexMixType,
        WashWasteStation,
        WasteTubeDispensePos,
        // Variables the workflow editor checks by name
        DESIRED_SAMPLE_VOLUME,
        /// <summary>
        /// DESIRED_SAMPLE_VOLUME and SAMPLE_TUBE_LOCATION have no explicit value, so they take the
        /// next two numbers after WasteTubeDispensePos.
        /// </summary>
        SAMPLE_TUBE_LOCATION,
        /// <summary>
        /// Each name from here on is set to an earlier member and shares its number. So == treats
        /// the two as equal and Enum.Parse of either spelling gives the same value, but ToString on
        /// that value may print either name and need not keep the spelling that was used.
        /// </summary>
        ASPIRATE_VOLUME = Aspirate_Volume,
        /// <summary>
        /// The pairs that differ only in case (CYCLES and Cycles, NONE and None, Volume and VOLUME)
        /// each share one value, so a case-insensitive Enum.Parse gets the same number whichever
        /// spelling it matches.
        /// </summary>
        CYCLES = Cycles,
        DILUENT_VOLUME = Diluent_Volume,
        NONE = None,
        PRIME_METHOD = Prime_Method,
        Prime_To = PRIME_TO,
        PRIME_TYPE = Prime_Type,
        /// <summary>
        /// A name added after this alias without an explicit value would take VOLUME plus one, the
        /// value VOLUME_CYCLES already holds, and so would silently equal it.
        /// </summary>
        Volume = VOLUME
    }

    /// <summary>
    /// The interface exposes Value for reading only; it declares no setter.
    /// </summary>
    public interface IwfData
    {
        /// <summary>
        /// An implementing class may add a setter, but code that holds the object only as IwfData
        /// can only read Value.
        /// </summary>
        string Value { get; }
    }

    /// <summary>
    /// Because of params, a call that passes no args gets an empty array rather than null. A caller
    /// can still pass null explicitly.
    /// </summary>
    public interface IwfMessages
    {
        void Description(string msg);
        void Graphic(EnumGraphicCommandID id, params string[] args);
        void Error(string msg);
    }

    /// <summary>
    /// Internal, so only code in this assembly can implement or call it.
    /// </summary>
    internal interface IInteractionHandler{
        void ProcessInteractionEvent(InteractionOutput output);
    }

    /// <summary>
    /// string == compares ordinally and is case-sensitive, so each value must be reproduced
    /// exactly. In several places the constant's name and its value differ.
    /// </summary>
    public static class OBJTYPE
    {
        /// <summary>
        /// OBJTYPE, RackIds and SubToolIds reuse several constant names (SPEED, SPE_MX, FILTER,
        /// MS_INTERFACE, DISPENSER) for different text, such as "SPEED" here against RackIds.SPEED
        /// "0050". Each reference therefore needs its class prefix to pick the intended kind of
        /// value.
        /// </summary>
        public const string SPEED = "SPEED";
        public const string SPE_MX = "SPE_MX";
        /// <summary>
        /// This label holds a space, unlike the underscores and hyphens in its neighbours, so a
        /// match needs the exact spelling.
        /// </summary>
        public const string SPE_RACK = "SPE RACK";
        public const string FILTER = "FILTER";
        public const string SINGLE = "SINGLE";
        /// <summary>
        /// VORTEX_MIXER and STIRRER carry different labels, "SHAKER" and "STIRRER", so neither ever
        /// matches the other.
        /// </summary>
        public const string VORTEX_MIXER = "SHAKER";
        /// <summary>
        /// The stored label is "SHAKER", not the constant's name. Only the string is compared, so
        /// the constant can be renamed freely but the value must stay.
        /// </summary>
        public const string STIRRER = "STIRRER";
        /// <summary>
        /// The value uses a hyphen, "SUB-UNDER", where the constant name has an underscore.
        /// </summary>
        public const string SUB_UNDER = "SUB-UNDER";
        /// <summary>
        /// The label is "INTERFACE", without the MS_ prefix, and RackIds.MS_INTERFACE is a
        /// different value, the code "7712".
        /// </summary>
        public const string MS_INTERFACE = "INTERFACE";
        public const string DISPENSER = "DISPENSER";
        /// <summary>
        /// TEMP_CONTROL drops the underscore in its text, "TEMPCONTROL", while ACC_CONTROL keeps
        /// it.
        /// </summary>
        public const string TEMP_CONTROL = "TEMPCONTROL";
        public const string ACC_CONTROL = "ACC_CONTROL";
        /// <summary>
        /// Likewise "NEEDLESTATION" has no underscore.
        /// </summary>
        public const string NEEDLE_STATION = "NEEDLESTATION";
        public const string VAC = "VAC";
        public const string BIN = "BIN";
        public const string RACK = "RACK";
        /// <summary>
        /// "ACC" is a prefix of "ACC_CONTROL", so only an exact comparison tells them apart; a
        /// StartsWith("ACC") test would match both.
        /// </summary>
        public const string ACC = "ACC";
        public const string LCAP = "LCAP";
        /// <summary>
        /// "PORT" is also the tail of both DSPORT values, so EndsWith("PORT") matches all three
        /// while == matches only this one.
        /// </summary>
        public const string RC_TYPE_PORT = "PORT";

        /// <summary>
        /// Nested, so callers write OBJTYPE.DSPORT.DNI.
        /// </summary>
        public static class DSPORT
        {
            /// <summary>
            /// "DNI_PORT" and "DLI_PORT" differ only in their second character.
            /// </summary>
            public const string DNI = "DNI_PORT";
            public const string DLI = "DLI_PORT";
        }

    }

    /// <summary>
    /// Dirty has the value 0, so it is the default for a field of this type that was never set.
    /// </summary>
    public enum EnumWashState
    {
        /// <summary>
        /// Dirty, Rinsed and Washed are 0, 1 and 2, and the caller names below continue from 3.
        /// </summary>
        Dirty,
        Rinsed,
        Washed,
        // Names the callers use
        ActiveTool,
        LOADED,
        NeedleDryAwaitTool,
        NotInTank,
        /// <summary>
        /// PartiallyWashed is 7, above Washed at 2, so the numeric order of these members does not
        /// follow Dirty, Rinsed, Washed, and states are compared by equality.
        /// </summary>
        PartiallyWashed,
        Primed,
        /// <summary>
        /// Clean and FullyWashed are both set to Washed, so all three are the value 2 and == treats
        /// them as one; ToString on 2 may print any of the three names.
        /// </summary>
        Clean = Washed,
        DIRTY = Dirty,
        FullyWashed = Washed,
        /// <summary>
        /// NotWashed, wsStatus_NotWashed and DIRTY all equal Dirty, 0, so an unset field matches
        /// each of them. A name added after the last alias without a value would become 1, the same
        /// as Rinsed.
        /// </summary>
        NotWashed = Dirty,
        wsStatus_NotWashed = Dirty
    }
    /// <summary>
    /// NoRinseNoWash has the value 0 and is the default. PurgeWash has the value 4.
    /// </summary>
    public enum EnumWashType
    {
        /// <summary>
        /// NoRinseNoWash, Rinse, Wash and WashOnly are 0 to 3.
        /// </summary>
        NoRinseNoWash,
        Rinse,
        Wash,
        WashOnly,

        PurgeWash,
        // Names the callers use
        AspDisp,
        Brass,
        NeedleRinse,
        /// <summary>
        /// RinseNeedle is 8 and NeedleRinse is 7, both distinct from Rinse at 1, so a test for one
        /// of them does not catch the others.
        /// </summary>
        RinseNeedle,
        Tool,
        TOOL_WASH_POST_TASK,
        /// <summary>
        /// ToolWash is 11, distinct from Tool at 9 and TOOL_WASH_POST_TASK at 10.
        /// </summary>
        ToolWash,
        /// <summary>
        /// Never, None and NoWash share 0 with NoRinseNoWash, so each also matches an unset field.
        /// A name appended after NoWash without a value would become 1 and collide with Rinse.
        /// </summary>
        Never = NoRinseNoWash,
        None = NoRinseNoWash,
        NoWash = NoRinseNoWash
    }

    /// <summary>
    /// Disengaged has the value 0, so a field of this type that was never set reads as Disengaged.
    /// </summary>
    public enum SubToolStatus
    {
        /// <summary>
        /// Tool is on the mount, not engaged
        /// </summary>
        Disengaged,

        /// <summary>
        /// COnsumable is in the mount, engaged in the rack
        /// </summary>
        EngagedInRack,

        /// <summary>
        /// Consumable was picked up to the mount
        /// </summary>
        PickedUp,
        // Names the callers use
        AttachedEngaged,
        /// <summary>
        /// AttachedEngaged, the first caller name, is 3, so AttachedReleased is 4.
        /// </summary>
        AttachedReleased,
        Engaged,
        Inserted,
        INSTALLED,
        /// <summary>
        /// None is 8, not 0, so an unset field of this type reads as Disengaged and a test for None
        /// misses it.
        /// </summary>
        None,
        Occupied,
        Removed,
        /// <summary>
        /// Undefined is the last member, 11, and like None it is not the default.
        /// </summary>
        Undefined
    }

    /// <summary>
    /// The values contain spaces and mixed case. string == is ordinal, so a match needs the exact
    /// text.
    /// </summary>
    public static class PauseType
    {
        public const string PAUSE_TIME = "Pause Time";
        public const string SCHEDULER = "Scheduler";
    }

    /// <summary>
    /// The only member, Data, is also the default value.
    /// </summary>
    public enum EnumWorkFlowDataType
    {
        /// <summary>
        /// The trailing comma after Data is allowed in C# and adds no member.
        /// </summary>
        Data,
    }

    /// <summary>
    /// Codes are four-character strings compared as text, so leading zeros count: "0700" and "700"
    /// are different codes. Public constants are copied into each assembly that uses them when it
    /// is built, so a changed value reaches that assembly only after it is rebuilt.
    /// </summary>
    public static class SubToolIds
    {
        public const string FILTER_ASPIRATION_NEEDLE = "0700"; // 2 position non GPM
        public const string SPSPE_ASPIRATION_NEEDLE = "0701"; // GPM - ALL
        public const string SPE_MX_ASPIRATION_NEEDLE = "0702"; // GPM - not 2 position

        public const string FILTER = "0710";

        public const string SPEED_CARTRIDGE_5uL = "0800";
        public const string SPE_MX_CARTRIDGE_5uL = "0801";

        public const string SPE_CARTRIDGE_6mL_CLOSED = "0901";
        /// <summary>
        /// Codes carry no order. The V2 cartridge has the lower code, "0900", while the first one
        /// has "0901".
        /// </summary>
        public const string SPE_CARTRIDGE_6mL_CLOSED_V2 = "0900";
        /// <summary>
        /// 0904 is declared before 0902 and 0903, and across 0900 to 0909 each code occurs exactly
        /// once, so no two of these constants share a value.
        /// </summary>
        public const string SPE_CARTRIDGE_3mL_CLOSED = "0904";
        public const string AGILENT_JUNIOR_CARTRIDGE = "0902";
        public const string AGILENT_JUNIOR_CARTRIDGE_AND_NEEDLE = "0903";
        public const string BONDELUT_JUNIOR_CARTRIDGE_400_TO_600mG = "0907";
        public const string ALLTECH_SPE_CARTRIDGE = "0905";
        public const string ALLTECH_SPE_CARTRIDGE_250mG = "0906";
        public const string MAXICLEAN = "0908";
        public const string SPSPE_CARTRIDGE_GENERIC = "0909"; // SP-SPE Grip
        public const string SUBTOOL_NOT_ENGAGED = "0000";
    }

    /// <summary>
    /// MoveFeet has the value 0 and is the default. New moves go at the end so existing values keep
    /// their meaning.
    /// </summary>
    public enum Set_feet
    {
        /// <summary>
        /// MoveFeet through MultiFZMove_Out_GFirst are 0 to 14, so the first caller name below
        /// starts at 15.
        /// </summary>
        MoveFeet,
        JoinAndMoveFeet,
        MoveFoot,
        MovePiercer,
        MoveZDown_HoldFeet,
        MoveZUp_HoldFeet,
        MoveZPiercerDown_HoldFoot,
        MoveZPiercerUp_HoldFoot,
        MoveZFootDown_HoldPiercer,
        MoveZFootUp_HoldPiercer,
        SetFootToPiercerPos,
        SetPiercerToFootPos,
        MultiFZMove_In,
        MultiFZMove_Out,
        MultiFZMove_Out_GFirst,
        // Names the callers use
        All,
        FAndG,
        FAndZ,
        FAndZLinear,
        FOnly,
        Mix,
        /// <summary>
        /// The ModeN names are listed in text order (Mode0, Mode1, Mode10 to Mode14, then Mode2 to
        /// Mode9), so their values do not track their digits. Mode0 is 21, Mode10 is 23 and Mode2
        /// is 28, not Mode0 plus 2.
        /// </summary>
        Mode0,
        Mode1,
        Mode10,
        Mode11,
        Mode12,
        Mode13,
        Mode14,
        Mode2,
        Mode3,
        Mode4,
        Mode5,
        Mode6,
        Mode7,
        Mode8,
        Mode9,
        MovePostZ,
        MovePreZ,
        Tip,
        /// <summary>
        /// Z is the last member, at 39, and the semicolon after the closing brace is legal and has
        /// no effect.
        /// </summary>
        Z
    };

    /// <summary>
    /// Being const, the value 20 is compiled into each caller, so changing it needs those callers
    /// rebuilt.
    /// </summary>
    public static class G_POT_Dropoff_Limits
    {
        /// <summary>
        /// MAX_G_POT and F_POT_Dropoff_Limits.MAX_F_POT are both 20 but are separate constants, so
        /// changing one leaves the other as it is.
        /// </summary>
        public const int MAX_G_POT = 20;
    }
    /// <summary>
    /// The default must stay within the limit: 13 is at most 20.
    /// </summary>
    public static class F_POT_Dropoff_Limits
    {
        public const int DEFAULT_F_POT = 13;
        public const int MAX_F_POT = 20;
    }
    /// <summary>
    /// The same rules as SubToolIds apply: match the exact four-character text, and rebuild other
    /// assemblies after changing a value.
    /// </summary>
    public static class RackIds
    {
        /// <summary>
        /// None of these codes equals a SubToolIds code, so the two sets of codes never match each
        /// other.
        /// </summary>
        public const string REAGENT_JAM_JAR_5x50_ML = "0011";
        public const string DISK_FILTERS_70 = "0020";
        public const string DISK_FILTERS_48 = "0021";

        /// <summary>
        /// SPEED and SPEED_1P are 0050 and 0051, SPE_MX is 0052, SPE is 0056 and the two vacuum
        /// manifolds are 0058 and 0059, so these racks share the 005x codes without filling them.
        /// </summary>
        public const string SPEED = "0050";
        public const string SPEED_1P = "0051";

        public const string SPE_MX = "0052";
        public const string SPE = "0056";

        public const string SPE_VAC_MANIFOLD_11_ML = "0058";
        public const string SPE_VAC_MANIFOLD_20_ML = "0059";

        public const string MT_PLATE_96_WELL_x2 = "0090";

        /// <summary>
        /// These codes skip values (0100, 0102, 0106, 0108), so a neighbour's code plus one does
        /// not give the next rack's code.
        /// </summary>
        public const string BELART_21x30_TO_40_ML = "0100";
        public const string BELART_24x20_ML = "0102";
        public const string BELART_60x15_ML = "0106";
        public const string BELART_90x4_ML_TUBE_RACK = "0108";

        public const string TWD_2x24x4_ML_TUBE_RACK = "0110";

        public const string GREINER_2x12x6_ML_TUBE_RACK = "0112";

        public const string HEATER_COOLER_60x1_5_ML_TUBE_RACK = "0114";

        public const string CORNING_CENTRIFUGE_3x500_ML_TUBE_RACK = "0116";

        /// <summary>
        /// The leading underscore is needed because a C# identifier cannot start with a digit.
        /// </summary>
        public const string _24x50_ML_TUBE_RACK = "0117";

        /// <summary>
        /// Like _24x50_ML_TUBE_RACK, this name starts with an underscore because its text begins
        /// with a digit.
        /// </summary>
        public const string _44x15_ML_TUBE_RACK = "0118";

        public const string BELART_DIPPER_TUBE_18x15_ML_TUBE_RACK = "0120";

        public const string BELART_2x30x4_ML_TUBE_RACK = "0154";

        public const string SUPELCO_50x1_5_ML_TUBE_RACK = "0200";

        public const string SUPELCO_36x10_20_ML_TUBE_RACK = "0202";

        public const string AGILENT_7673_100x1_5_ML_TUBE_RACK = "0250";
        public const string AGILENT_G1313_44513_15x6_ML_TUBE_RACK = "0252";
        public const string AGILENT_G1313_44512_40x1_5_ML_TUBE_RACK = "0254";
        public const string AGILENT_G1313_44510_100x1_5_ML_TUBE_RACK = "0256";
        public const string AGILENT_G4514_40153_50x1_5_ML_TUBE_RACK = "0258";
        

        public const string AGILENT_5502_6502_54x1_5_ML_TUBE_RACK = "0264";

        public const string CTC_TRAY20mL_32x10_20_ML_TUBE_RACK = "0280";
        public const string CTC_TRAY20mL_21x1_5_ML_TUBE_RACK = "0281";
        public const string CTC_VT15_2x15x10_20_ML_TUBE_RACK = "0282";
        public const string CTC_VT54_2x54x1_5_ML_TUBE_RACK = "0283";
        public const string CTC_R60_60x10_20_ML_TUBE_RACK = "0284";

        public const string SHIMADZU_105x1_5_ML_TUBE_RACK = "0300";
        public const string SHIMADZU_221_44709_91_150x1_5_TUBE_RACK = "0301";
        public const string SHIMADZU_221_44878_91_96x4_ML_TUBE_RACK = "0305";

        public const string WHEATON_50x20_40_ML_TUBE_RACK = "0420";

        public const string EST_25x20_40_ML_TUBE_RACK = "0430";

        public const string EST_32x10_20_ML_TUBE_RACK = "0431";

        public const string EST_105x1_5_ML_TUBE_RACK = "0432";

        public const string TWD_2x24x8_ML_TUBE_RACK = "0450";

        public const string TWD_2x8x20_40_ML_TUBE_RACK = "0451";

        public const string WATERS_AQUITY_2x48x1_5_ML_TUBE_RACK = "0502";

        public const string SHIMADZU_2x54x1_5_ML_TUBE_RACK = "0503";

        public const string SCION_AS8400_100x1_5_ML_TUBE_RACK = "0540";

        public const string VORTEX_MIXER_2_PIN = "7505";
        public const string VORTEX_MIXER_4_PIN = "7506";
        public const string MS_INTERFACE = "7712";
        public const string SOLVENT_MANIFOLD_10_PORT = "7713";
        public const string DISPENSER = "7716";
        /// <summary>
        /// The 77xx codes are not in numeric order: DISPENSER_LUER, 7726, sits between 7716 and
        /// 7717, and no code in this class repeats.
        /// </summary>
        public const string DISPENSER_LUER = "7726";
        public const string SPE_VACUUM_CONTROLLER = "7717";
        public const string ASPIRATION_NEEDLE_PICKUP_STATION = "7718";
        public const string DISPOSAL_STATION = "7719";
        public const string TEMPERATURE_CONTROLLER = "7720";
        public const string SOLVENT_MANIFOLD_4_PORT_NEEDLE = "7723";
        public const string SOLVENT_MANIFOLD_4_PORT_LUER = "7724";
        public const string SOLVENT_MANIFOLD_4_PORT_SPEED = "7725";
        /// <summary>
        /// MAGNETIC_STIRRER is 7727, one above DISPENSER_LUER's 7726.
        /// </summary>
        public const string MAGNETIC_STIRRER = "7727";
    }
}
