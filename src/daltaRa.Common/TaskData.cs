using System.Globalization;

namespace daltaRa.Common
{
    /// <summary>
    /// Settings of the task being run that the commands read, and the kinds of task settings.
    /// The main program imports it as daltaRa.Common.TaskData.
    /// </summary>
    public static class TaskData
    {
        /// <summary>
        /// Kind of aspirate or dispense step a command carries out.
        /// </summary>
        public enum AspDispType
        {
            None,
            Air,
            AirGap,
            AntiDrip,
            ASP_NOPREPOST,
            AspDisp,
            Aspirate,
            ASPIRATEDISPENSE,
            AspirateFromFlowwcell,
            AspiratesAndDispenses,
            AspiratesOnly,
            Direct,
            DispensBackToSource,
            Dispense,
            Dispense_and_Airgap,
            Dispense_and_LH_RESET,
            Dispense_Aspirate_and_Airgap,
            Dispense_Needle_Clean,
            Dispense_Push,
            Dispense_Push_Aspirate,
            Dispense_to_Empty,
            Dispense_Touch_Discharge,
            DispenseToFlowWCell,
            FromAir,
            FromGroup,
            FromPrimeSourceGroup,
            FromSPE,
            Function,
            Lapse,
            LapseObjs,
            NON,
            Normal,
            OverAspirate,
            PIPETTEORNG_TO_PIPETTEORNG,
            PortWasteDisp,
            PostWash,
            PreAntiDrip,
            PreDispense,
            ProbeWash,
            ReagentAsp,
            RegularAspDisp,
            RepDestTip,
            Script,
            SingleLiquid,
            SINGLETRANSFER,
            SPE,
            SPEed,
            SPEed_Aspirate__InvalidateTracking,
            ThroughSpeCartridge,
            ToPiercerDry,
            ToPiercerWash,
            Touch_Discharge,
            Touch_Dispense,
            Touch_Eject,
            TouchTo,
            ToWaste_BeforeSyringeMix,
            TubeDisp,
            TubeRacked,
            VialRacked,
            Volume,
            Wash,
            XT_DispenseRoute,
            XT_PrimeRoute,
            Xtendr_DirectTransfer,
            Xtendr_WholeCartridgePreloadTransfer
        }

        /// <summary>
        /// Liquid-handling function of a task (its TaskFunction).
        /// </summary>
        public enum LHFunction
        {
            None,
            Accessory,
            Add,
            Aliquot,
            AspirateMultipleDispenseMultiple,
            AspirateMultipleDispenseSingle,
            Decant,
            DISABLED,
            Distribute,
            Fill,
            Filtering,
            HexPlex120uL_Pickup,
            LH_FUNC_DIL,
            MANY_to_MANY,
            Move,
            MVAL,
            ONE_to_MANY,
            ONE_to_MANY_VARIABLE,
            ONE_To_ONE,
            Other,
            Pool,
            SAMPLE_PREP,
            SERIALDIL,
            SET_SAMPLE_VOLUME,
            SPE,
            SPE_TOOL,
            TASK,
            TempControl,
            TRANSFER,
            UseExternalAccessories,
            VortexMix,
            WashAddition,
            ALIQUOT = Aliquot,
            NONE = None
        }

        /// <summary>
        /// Edit controls a task shows in the workflow editor (EditControl_Options).
        /// </summary>
        public enum EditControl
        {
            AspDispPosition,
            Aux_DeckArea,
            BALANCETIP,
            btnWash,
            DeckGroups,
            DestsLast,
            DO_NOT_ADD_EDIT_GRP,
            Enabled,
            gnAccessory,
            Input_DeckArea,
            Mix,
            Output_DeckArea,
            Repipette_Control_Deck_1_Area,
            SourcesLast,
            Syringe,
            ToolType,
            VAR_SECONDGROUP,
            VOLUME,
            Wash,
            WindowsEditor,
            GroupSetting,
            Volume = VOLUME
        }

        /// <summary>
        /// Where the residual volume of the tool goes after a task.
        /// </summary>
        public enum ResidualVolumeMode
        {
            None,
            AFTER_TASK,
            AutoRefill,
            Bulk,
            ConfigSetting,
            EXTERNAL,
            IN_TARGET,
            MANUAL,
            NoResidualVolume,
            NotApplicable,
            RESIDUAL,
            RVM_SHARE,
            rvmNONE,
            Singular,
            User
        }

        /// <summary>
        /// When a reaction time is counted and what is waited for (TaskVariables.SetReactionAfter,
        /// CommandBase.WaitUntil).
        /// </summary>
        public enum React
        {
            NO_FUNCTION,
            All,
            Before,
            CondensationDelay,
            NoReactionAfter,
            Post,
            Pre,
            REACTION_ON,
            ReactionTimerOn,
            ReadyForAction,
            ReadyForAspirate,
            ReadyForDispense,
            SetReactionAfter,
            Time
        }

        /// <summary>
        /// Use of the piercer: automatic, or free of it for aspirate, dispense or both.
        /// </summary>
        public enum PiercerMode
        {
            Auto,
            Free,
            Aspirate,
            Dispense
        }

        /// <summary>
        /// Piercer positions of a step's aspirate and dispense (TaskVariables.PiercerMode).
        /// </summary>
        public class PiercerPositions
        {
            public float Aspirate;
            public float Dispense;
        }

        /// <summary>
        /// Magnetic stirrer settings of a syringe-mix step: times in seconds, speeds in rpm.
        /// </summary>
        public class MagStir_SyrMix_Settings
        {
            public int stir_time;
            public int stir_rpm;
            public int stir_pulse_on_time;
            public int stir_pulse_rpm;
            public int stir_pulse_off_time;
            public int stir_pulse_off_rpm;
            public int stir_pulse_total_time;
            public int stir_until_at_speed;
            public bool stir_wfc;

            public MagStir_SyrMix_Settings(int stirTime, int stirRpm, int pulseOnTime, int pulseRpm, int pulseOffTime, int pulseOffRpm,
                int pulseTotalTime, int untilAtSpeed, bool waitForCompletion)
            {
                stir_time = stirTime;
                stir_rpm = stirRpm;
                stir_pulse_on_time = pulseOnTime;
                stir_pulse_rpm = pulseRpm;
                stir_pulse_off_time = pulseOffTime;
                stir_pulse_off_rpm = pulseOffRpm;
                stir_pulse_total_time = pulseTotalTime;
                stir_until_at_speed = untilAtSpeed;
                stir_wfc = waitForCompletion;
            }
        }

        /// <summary>
        /// How many objects a deck group can still take (wfDeckGroup.TargetCapacityData).
        /// </summary>
        public class GroupListData
        {
        }

        /// <summary>
        /// Vortex mixer settings of the task being run.
        /// </summary>
        public static class VortexMixer
        {
            public static int speed;
            public static int acceleration;
            public static int time;
            public static bool waitForCompletion;
            public static string matSpan = string.Empty;
        }

        /// <summary>
        /// Whether the tools a workflow needs are on the deck: set while the workflow is loaded
        /// and its tools checked.
        /// </summary>
        public static class ToolLoad
        {
            public static bool ReplaceAllTools;
            // All found until a load finds one missing (wfTaskBase.CheckTool)
            public static bool AllToolsFound = true;
            public static bool ChangeRequired;

            public static void Reset()
            {
                ReplaceAllTools = false;
                AllToolsFound = true;
                ChangeRequired = false;
            }
        }

        /// <summary>
        /// Mix type ("Vortex Mix", "Magnetic Stirrer", "OFF", ...) and mix method ("Each
        /// Dispense", "End of Task") of the task being run.
        /// </summary>
        public static string mixType = string.Empty;
        public static string mixMethod = string.Empty;

        public static EnumTaskType TaskType = EnumTaskType.Undefined;
        public static bool MultiVolumeMode;

        /// <summary>
        /// A tube choice as shown in the tube editor: "50000 uL - A - 65mm" (volume in uL, tube
        /// type, height in mm). The volume comes first so that the text reads as a number.
        /// </summary>
        public static string FormatSelectedTube(string volume, string tubeType, string height)
        {
            return string.Format("{0} uL - {1} - {2}mm", volume, tubeType, height);
        }

        /// <summary>
        /// A tube choice as listed by DbRackClass.CompatibleTubeVolumesAndTypesList: "50 ml - A"
        /// for 50000 uL of type A.
        /// </summary>
        public static string FormatSelectedTubeVolumeAndHeight(float volume, string tubeType, float height)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0} ml - {1}", volume / 1000, tubeType);
        }
    }
}
