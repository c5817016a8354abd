/*
 * Holds the editable settings of one workflow task in private fields, behind get/set properties
 * that store what they are given without checks. The settings cover dispensing, wash, prime, mix,
 * shake, reaction, custom steps and anti-drip. CreateVarCollection reads the settings for one
 * syringe action, chosen by a VarTypes value, and copies them into a new VarData of volume, flow
 * rate, pause, needle position and piercer position. Several actions share settings: Dispense
 * reuses the aspirate volume, and the piercer wash and dry steps reuse the wash aspirate flow rate
 * and pause. Position settings that are never set keep -1000, which the code marks as undefined. A
 * static Piercer_Modes table, shared by every instance, maps four piercer mode values to text
 * labels.
 */
using System.Collections.Generic;
using System.Windows.Forms;



namespace daltaRa.Common
{
    /// <summary>
    /// There is no explicit constructor, so a fresh instance holds C# defaults (0, false, the enum
    /// default) except for fields with initializers: the -1000 positions, the empty strings, a
    /// dispenser address of 1 and WaitForShakeCompletion set to true.
    /// </summary>
    public class TaskVariables
    {

        //workflow config
        public static Dictionary<int, string> Piercer_Modes = new Dictionary<int, string>() { { (int)TaskData.PiercerMode.Auto, "Auto" }, { (int)TaskData.PiercerMode.Free, "Piercer-free" } , { (int)TaskData.PiercerMode.Aspirate, "Piercer-free Aspirate" }, { (int)TaskData.PiercerMode.Dispense, "Piercer-free Dispense" } };
        
        
        
        #region General
        /// <summary>
        /// The input, aux and output types are only stored and returned here; CreateVarCollection
        /// does not read them.
        /// </summary>
        private EnumGroupIs m_inputType;
        private EnumGroupIs m_auxType;
        private EnumGroupIs m_outputType;
        private int m_dispenserPort;
      
        /// <summary>
        /// DispenserAddress starts at 1 while DispenserPort starts at 0, so an unconfigured task
        /// reports address 1 on port 0.
        /// </summary>
        private int m_dispenserAddress = 1;
        private int m_aspirateMode; //0-Aspiration, 1- Pierce Aspiration

        private float m_rinseBetweenDispenses;

        //internal null , external null, trough external null

        private string m_washType = string.Empty;
        /// <summary>
        /// The wash strings start empty rather than null, so reading an unconfigured task gives "".
        /// The setters accept null and store it as given.
        /// </summary>
        private string m_washMethod = string.Empty;
        private string m_washWaste = string.Empty;
        
      
        #endregion

        #region Piercer and Wash

        /// <summary>
        /// Of the piercer wash group, CreateVarCollection reads PiercerWashVolume in the
        /// PiercerWash case and PiercerDryVolume in the PiercerDry case. It does not read the
        /// on/off flag or the cycle count.
        /// </summary>
        private bool m_piercerWash;
        private float m_piercerWashVolume;
        private int m_piercerWashCycles;
        private float m_piercerDryVolume;

        /// <summary>
        /// WashVolume feeds both WashAspirate and WashDispense. The aspirate flow rate and pause
        /// also feed PiercerWash and PiercerDry, so a change here reaches several actions.
        /// </summary>
        private bool m_washInWashStation;
        private float m_washVolume;
        private float m_washAspirateFlowrate;
        private float m_washAspiratePause;
        private float m_washDispenseFlowrate;
        private float m_washDispensePause;
        private int m_washCycles;
        private float m_washAirPurgeVolume;

        #endregion

        #region Aspirate and Dispense
        /// <summary>
        /// This one volume is copied into both the Aspirate and the Dispense VarData.
        /// </summary>
        private float m_aspirateVolume;
        /// <summary>
        /// The desired sample volume, air buffer and air gap are stored only; CreateVarCollection
        /// does not add them to any volume.
        /// </summary>
        private float m_setDesiredSampleVolume;
        private float m_airBuffer;
        private float m_aspirateAirGap;

        private float m_AspFlowrate;
        /// <summary>
        /// -1000 is the value VarData uses for an undefined position, so an aspirate position that
        /// was never set reaches the Aspirate VarData as undefined.
        /// </summary>
        private float m_AspPos = -1000;
        private float m_AspPause;

        private float m_DispFlowrate;
        /// <summary>
        /// This holds a TaskData.PiercerPositions value, not a float. The Aspirate and Dispense
        /// cases read its Aspirate and Dispense members to fill PiercerPos.
        /// </summary>
        private TaskData.PiercerPositions m_piercerMode;
        /// <summary>
        /// Starts at -1000 like the aspirate position, so a dispense position that was never set
        /// stays undefined in the Dispense VarData.
        /// </summary>
        private float m_dispensePos = -1000;
        private float m_DispPause;
        #endregion

        #region Rinse and Prime

        /// <summary>
        /// Rinse times are whole numbers, unlike the float pauses used elsewhere in the class.
        /// </summary>
        private int m_rinseTime;
        private int m_preRinseTime;

        private float m_primeVolume;
        /// <summary>
        /// The prime strings start empty, not null. The prime pauses below are ints, while wash and
        /// aspirate pauses are floats.
        /// </summary>
        private string m_primeType = string.Empty;
        private string m_primeMethod = string.Empty;
        private string m_primeFirstToMethod = string.Empty;
        private float m_primeAspFlowrate;
        private int m_primeAspPause;
        private float m_primeDispFlowrate;
        private int m_primeDispPause;
        private int m_primeCycles;
        private int m_interPrimeCycles;

        #endregion

        #region Residual Volume
        /// <summary>
        /// The percentage is stored with no range check: values below 0 or above 100 are kept as
        /// given.
        /// </summary>
        private float m_residualVolumePercentage;
        #endregion

        #region Mix/Vortex
        /// <summary>
        /// The mix strings start empty. The syringe mix fields below are stored only and are not
        /// used by CreateVarCollection.
        /// </summary>
        private string m_MixType = string.Empty;
        private string m_MixMethod = string.Empty;
        
        private float m_syringeMixVolume;
        private float m_syringMixNeedleInsert;
        private float m_syringeMixAspFlowrate;
        private float m_syringeMixAspPause;
        private float m_syringeMixDispFlowrate;
        private float m_syringeMixDispPause;
        private int m_syringeMixCycles;

        /// <summary>
        /// Initialized to "" so a task with no discard target returns an empty string rather than
        /// null.
        /// </summary>
        private string m_discardResidualVolumeTo = "";

        private string m_vortexMixerRMatSpan = "";
        private float m_shakeAccel;
        private float m_shakeSpeed;
        private float m_shakeTime;
        private bool m_waitForShakeCompletion = true; //default true
        #endregion

        #region Reaction
        private int m_reactionTime;
        /// <summary>
        /// Holds the TaskData.React default until set; ReactionTime is only stored here.
        /// </summary>
        private TaskData.React m_setReactionTimeAfter;
        #endregion

        #region Custom
        private float m_customVolume;
        private float m_CustomFlowrate;
        /// <summary>
        /// Both custom positions start undefined (-1000) and are copied unchanged into the Custom
        /// VarData.
        /// </summary>
        private float m_customPiercerPos = -1000;
        private float m_customNeedlePos = -1000;
        private float m_customPause;
        #endregion

        #region Anti-Drip
        /// <summary>
        /// Anti-drip settings are only stored; no VarTypes case reads them.
        /// </summary>
        private bool m_antiDripState;
        private float m_antiDripVolume;
        private float m_antiDripAspirateFlowrate;
        private int m_antiDripAspiratePause;
        #endregion

        #region Decide on all suitable variables for this task

        public EnumGroupIs InputType
        {
            get { return m_inputType; }
            set { m_inputType = value; }
        }

        public EnumGroupIs AuxType
        {
            get { return m_auxType; }
            set { m_auxType = value; }
        }
        public EnumGroupIs OutputType
        {
            get { return m_outputType; }
            set { m_outputType = value; }
        }
        public int DispenserPort
        {
            get { return m_dispenserPort; }
            set { m_dispenserPort = value; }
        }

        public int DispenserAddress
        {
            get { return m_dispenserAddress; }
            set { m_dispenserAddress = value; }
        }


        /// <summary>
        /// Stores any int; nothing here limits it to the two values listed in the field's comment.
        /// </summary>
        public int AspirateMode
        {
            get { return m_aspirateMode; }
            set { m_aspirateMode = value; }
        }
        public float RinseBetweenDispenses
        {
            get { return m_rinseBetweenDispenses; }
            set { m_rinseBetweenDispenses = value; }
        }

        public string WashType
        {
            get { return m_washType; }
            set { m_washType = value; }
        }
        public string WashMethod
        {
            get { return m_washMethod; }
            set { m_washMethod = value; }
        }
        public string WashWaste
        {
            get { return m_washWaste; }
            set { m_washWaste = value; }
        }
        
        public bool PiercerWash
        {
            get { return m_piercerWash; }
            set { m_piercerWash = value; }
        }
        public float PiercerWashVolume
        {
            get { return m_piercerWashVolume; }
            set { m_piercerWashVolume = value; }
        }
        public int PiercerWashCycles
        {
            get { return m_piercerWashCycles; }
            set { m_piercerWashCycles = value; }
        }

        public float PiercerDryVolume
        {
            get { return m_piercerDryVolume; }
            set { m_piercerDryVolume = value; }
        }
        
        public bool WashInWashStation
        {
            get { return m_washInWashStation; }
            set { m_washInWashStation = value; }
        }
        /// <summary>
        /// WashVolume is the volume for both the WashAspirate and WashDispense actions.
        /// </summary>
        public float WashVolume
        {
            get { return m_washVolume; }
            set { m_washVolume = value; }
        }
        /// <summary>
        /// Shared by three actions: WashAspirate, PiercerWash and PiercerDry all take their flow
        /// rate from here.
        /// </summary>
        public float WashAspirateFlowrate
        {
            get { return m_washAspirateFlowrate; }
            set { m_washAspirateFlowrate = value; }
        }
        /// <summary>
        /// Like the wash aspirate flow rate, this pause is used by WashAspirate, PiercerWash and
        /// PiercerDry.
        /// </summary>
        public float WashAspiratePause
        {
            get { return m_washAspiratePause; }
            set { m_washAspiratePause = value; }
        }
        public float WashDispenseFlowrate
        {
            get { return m_washDispenseFlowrate; }
            set { m_washDispenseFlowrate = value; }
        }
        public float WashDispensePause 
        {
            get { return m_washDispensePause; }
            set { m_washDispensePause = value; }
        }
        public int WashCycles
        {
            get { return m_washCycles; }
            set { m_washCycles = value; }
        }
        public float WashAirPurgeVolume
        {
            get { return m_washAirPurgeVolume; }
            set { m_washAirPurgeVolume = value; }
        }
        /// <summary>
        /// Setting this changes the volume of both the Aspirate and the Dispense actions, because
        /// the Dispense case reads it too.
        /// </summary>
        public float AspirateVolume
        {
            get { return m_aspirateVolume; }
            set { m_aspirateVolume = value; }
        }
        public float SetDesiredSampleVolume
        {
            get { return m_setDesiredSampleVolume; }
            set { m_setDesiredSampleVolume = value; }
        }
        public float AirBuffer
        {
            get { return m_airBuffer; }
            set { m_airBuffer = value; }
        }
        public float AspirateAirGap
        {
            get { return m_aspirateAirGap; }
            set { m_aspirateAirGap = value; }
        }
        public float AspirateFlowrate
        {
            get { return m_AspFlowrate; }
            set { m_AspFlowrate = value; }
        }
        /// <summary>
        /// Returns -1000 until set. The Aspirate case copies it as NeedlePos without checking it.
        /// </summary>
        public float AspiratePos
        {
            get { return m_AspPos; }
            set { m_AspPos = value; }
        }
        public float AspiratePause
        {
            get { return m_AspPause; }
            set { m_AspPause = value; }
        }
        public float DispenseFlowrate
        {
            get { return m_DispFlowrate; }
            set { m_DispFlowrate = value; }
        }

        /// <summary>
        /// The Aspirate and Dispense cases read this value's members for their piercer positions,
        /// so it should be set before those actions are built.
        /// </summary>
        public TaskData.PiercerPositions PiercerMode
        {
            get { return m_piercerMode; }
            set { m_piercerMode = value; }
        }

        /// <summary>
        /// Returns -1000 until set. The Dispense case copies it as NeedlePos without checking it.
        /// </summary>
        public float DispensePos
        {
            get { return m_dispensePos; }
            set { m_dispensePos = value; }
        }

        public float DispensePause
        {
            get { return m_DispPause; }
            set { m_DispPause = value; }
        }
        
        public int RinseTime
        {
            get { return m_rinseTime; }
            set { m_rinseTime = value; }
        }
        public int PreRinseTime
        {
            get { return m_preRinseTime; }
            set { m_preRinseTime = value; }
        }
        /// <summary>
        /// One prime volume serves both PrimeAspirate and PrimeDispense.
        /// </summary>
        public float PrimeVolume
        {
            get { return m_primeVolume; }
            set { m_primeVolume = value; }
        }
        public string PrimeType
        {
            get { return m_primeType; }
            set { m_primeType = value; }
        }
        public string PrimeMethod
        {
            get { return m_primeMethod; }
            set { m_primeMethod = value; }
        }
        public string PrimeFirstToMethod
        {
            get { return m_primeFirstToMethod; }
            set { m_primeFirstToMethod = value; }
        }
        public float PrimeAspirateFlowrate
        {
            get { return m_primeAspFlowrate; }
            set { m_primeAspFlowrate = value; }
        }
        /// <summary>
        /// The int is widened to float when copied into VarData.Pause; for example 3 becomes 3.0f.
        /// </summary>
        public int PrimeAspiratePause
        {
            get { return m_primeAspPause; }
            set { m_primeAspPause = value; }
        }
        public float PrimeDispenseFlowrate
        {
            get { return m_primeDispFlowrate; }
            set { m_primeDispFlowrate = value; }
        }
        /// <summary>
        /// Widened to float in the PrimeDispense VarData, the same way as the prime aspirate pause.
        /// </summary>
        public int PrimeDispensePause
        {
            get { return m_primeDispPause; }
            set { m_primeDispPause = value; }
        }
        public int PrimeCycles
        {
            get { return m_primeCycles; }
            set { m_primeCycles = value; }
        }
        public int InterPrimeCycles
        {
            get { return m_interPrimeCycles; }
            set { m_interPrimeCycles = value; }
        }
        /// <summary>
        /// No clamping on set; the value is returned exactly as stored.
        /// </summary>
        public float ResidualVolumePercentage
        {
            get { return m_residualVolumePercentage; }
            set { m_residualVolumePercentage = value; }
        }

        public string MixType
        {
            get { return m_MixType; }
            set { m_MixType = value; }
        }
        public string MixMethod
        {
            get { return m_MixMethod; }
            set { m_MixMethod = value; }
        }
        public float SyringeMixVolume
        {
            get { return m_syringeMixVolume; }
            set { m_syringeMixVolume = value; }
        }

        public float SyringeMixNeedleInsert
        {
            get { return m_syringMixNeedleInsert; }
            set { m_syringMixNeedleInsert = value; }
        }

        public float SyringeMixAspirateFlowrate
        {
            get { return m_syringeMixAspFlowrate; }
            set { m_syringeMixAspFlowrate = value; }
        }
        public float SyringeMixAspiratePause
        {
            get { return m_syringeMixAspPause; }
            set { m_syringeMixAspPause = value; }
        }
        public float SyringeMixDispenseFlowrate
        {
            get { return m_syringeMixDispFlowrate; }
            set { m_syringeMixDispFlowrate = value; }
        }
        public float SyringeMixDispensePause
        {
            get { return m_syringeMixDispPause; }
            set { m_syringeMixDispPause = value; }
        }
        public int SyringeMixCycles
        {
            get { return m_syringeMixCycles; }
            set { m_syringeMixCycles = value; }
        }
        public string DiscardResidualVolumeTo
        {
            get { return m_discardResidualVolumeTo; }
            set { m_discardResidualVolumeTo = value; }
        }

        public string VortexMixerMatSpan
        {
            get { return m_vortexMixerRMatSpan; }
            set { m_vortexMixerRMatSpan = value; }
        }
        public float ShakeAccel
        {
            get { return m_shakeAccel; }
            set { m_shakeAccel = value; }
        }
        public float ShakeSpeed
        {
            get { return m_shakeSpeed; }
            set { m_shakeSpeed = value; }
        }
        public float ShakeTime
        {
            get { return m_shakeTime; }
            set { m_shakeTime = value; }
        }
        public bool WaitForShakeCompletion
        {
            get { return m_waitForShakeCompletion; }
            set { m_waitForShakeCompletion = value; }
        }
        public int ReactionTime
        {
            get { return m_reactionTime; }
            set { m_reactionTime = value; }
        }
        public TaskData.React SetReactionAfter
        {
            get { return m_setReactionTimeAfter; }
            set { m_setReactionTimeAfter = value; }
        }

        /// <summary>
        /// The five custom properties map one-to-one onto the Custom VarData.
        /// </summary>
        public float CustomVolume
        {
            get { return m_customVolume; }
            set { m_customVolume = value; }
        }
        public float CustomFlowrate
        {
            get { return m_CustomFlowrate; }
            set { m_CustomFlowrate = value; }
        }
        public float CustomPiercerPos
        {
            get { return m_customPiercerPos; }
            set { m_customPiercerPos = value; }
        }
        /// <summary>
        /// Until set this returns -1000, so a Custom action with no configured needle position is
        /// built with an undefined needle position.
        /// </summary>
        public float CustomNeedlePos
        {
            get { return m_customNeedlePos; }
            set { m_customNeedlePos = value; }
        }
        public float CustomPause
        {
            get { return m_customPause; }
            set { m_customPause = value; }
        }

        /// <summary>
        /// CreateVarCollection reads none of the anti-drip properties.
        /// </summary>
        public bool AntiDripState
        {
            get { return m_antiDripState; }
            set { m_antiDripState = value; }
        }
        public float AntiDripVolume
        {
            get { return m_antiDripVolume; }
            set { m_antiDripVolume = value; }
        }
        public float AntiDripAspirateFlowrate
        {
            get { return m_antiDripAspirateFlowrate; }
            set { m_antiDripAspirateFlowrate = value; }
        }
        public int AntiDripAspiratePause
        {
            get { return m_antiDripAspiratePause; }
            set { m_antiDripAspiratePause = value; }
        }

	
	    #endregion

        #region SyringeActionSteps

        /// <summary>
        /// None through Custom carry explicit values 0 to 9, and only these values have cases in
        /// CreateVarCollection.
        /// </summary>
        public enum VarTypes
        {
            None = 0,
            Aspirate = 1,
            Dispense = 2,
            WashAspirate = 3,
            WashDispense = 4,
            PrimeAspirate = 5,
            PrimeDispense = 6,
            PiercerWash = 7,
            PiercerDry = 8,
            Custom = 9,
            // Names the callers use
            Default,
            e_Wash,
            e_WashSource,
            NeedleRinsePos,
            PostWashWaste,
            ResidualVolume,
            SPED,
            Wash
        }

        /// <summary>
        /// A plain holder with public mutable fields; a caller may change a returned instance
        /// without affecting the task settings.
        /// </summary>
        public class VarData
        {
            public float Volume; 
            public float Flowrate; 
            public float Pause;
            /// <summary>
            /// Both positions start at -1000, so any case that does not set them still returns
            /// positions marked undefined.
            /// </summary>
            public float NeedlePos = -1000; 
            public float PiercerPos = -1000;
        }

        /// <summary>
        /// Builds a new VarData from this task's current settings. The result is a snapshot:
        /// changing properties later does not affect a VarData that was already returned. A varType
        /// with no case below, such as a value cast from an out-of-range int, falls
        /// through the switch. It returns zero volume, flow and pause with both positions
        /// undefined, the same as None, and nothing is thrown or logged.
        /// </summary>
        public VarData CreateVarCollection(VarTypes varType)
        {            
           
            // A new instance is made on each call, so two calls never share one VarData.
            VarData variables = new VarData();

            switch (varType)
            {
                // These assignments match the VarData initial values; None yields zeros and
                // undefined positions.
                case VarTypes.None:
                    variables.Volume = 0;
                    variables.Flowrate = 0;
                    variables.Pause = 0;
                    variables.NeedlePos = -1000;
                    variables.PiercerPos = -1000;
                    break;
                // Reads the aspirate settings as they are at this moment. For example, with
                // AspirateVolume = 50 and AspiratePos still -1000, the result has Volume 50 and
                // NeedlePos -1000.
                case VarTypes.Aspirate:
                    variables.Volume = AspirateVolume;
                    variables.Flowrate = AspirateFlowrate;
                    variables.Pause = AspiratePause;
                    variables.NeedlePos = AspiratePos;
                    // The piercer position comes from the PiercerMode setting's Aspirate member,
                    // not from a float field of this class.
                    variables.PiercerPos = PiercerMode.Aspirate;
                    break;
                // The Dispense action takes its flow rate, pause and position from the dispense
                // settings but its volume from the aspirate setting.
                case VarTypes.Dispense:
                    variables.Volume = AspirateVolume; //dispense volume is same as asp
                    variables.Flowrate = DispenseFlowrate;
                    variables.Pause = DispensePause;
                    variables.NeedlePos = DispensePos;
                    variables.PiercerPos = PiercerMode.Dispense;
                    break;

                // Neither position is set from task settings; both keep the undefined value.
                case VarTypes.WashAspirate:
                    variables.Volume = WashVolume;
                    variables.Flowrate = WashAspirateFlowrate;
                    variables.Pause = WashAspiratePause;
                    variables.NeedlePos = -1000; //undefined, need position checks when executing task
                    variables.PiercerPos = -1000;
                    break;

                // The volume comes from the piercer wash setting, but the flow rate and pause come
                // from the wash aspirate settings. With PiercerWashVolume = 20 and
                // WashAspirateFlowrate = 5, the result is Volume 20 and Flowrate 5.
                case VarTypes.PiercerWash:
                    variables.Volume = PiercerWashVolume;
                    variables.Flowrate = WashAspirateFlowrate;
                    variables.Pause = WashAspiratePause;
                    variables.NeedlePos = -1000;
                    variables.PiercerPos = -1000;
                    break;

                // Same pattern as PiercerWash, but with the dry volume; positions stay undefined.
                case VarTypes.PiercerDry:
                    variables.Volume = PiercerDryVolume;
                    variables.Flowrate = WashAspirateFlowrate;
                    variables.Pause = WashAspiratePause;
                    variables.NeedlePos = -1000;
                    variables.PiercerPos = -1000;
                    break;

                // This is the only case whose needle position comes from system settings instead
                // of this object. It is looked up on each call, so a change in system settings
                // shows up in the next VarData built.
                case VarTypes.WashDispense:
                    variables.Volume = WashVolume;
                    variables.Flowrate = WashDispenseFlowrate;
                    variables.Pause = WashDispensePause;
                    variables.NeedlePos = daltaRa.Common.SysSettings.ReturnAutoPosValue(CommonSettings.DefaulWashNeedlePos);
                    variables.PiercerPos = -1000; 
                    break;

                // The int prime aspirate pause is converted to float here; both positions stay
                // undefined.
                case VarTypes.PrimeAspirate:
                    variables.Volume = PrimeVolume;
                    variables.Flowrate = PrimeAspirateFlowrate;
                    variables.Pause = PrimeAspiratePause;
                    variables.NeedlePos = -1000; //undefined, need position checks when executing task
                    variables.PiercerPos = -1000;
                    break;

                // Uses the same prime volume as PrimeAspirate, with the dispense flow rate and
                // pause.
                case VarTypes.PrimeDispense:
                    variables.Volume = PrimeVolume;
                    variables.Flowrate = PrimeDispenseFlowrate;
                    variables.Pause = PrimeDispensePause;
                    variables.NeedlePos = -1000;
                    variables.PiercerPos = -1000;
                    break;

                // This is the only case where both the needle and piercer positions come straight
                // from float settings of this class.
                case VarTypes.Custom:
                    variables.Volume = CustomVolume;
                    variables.Flowrate = CustomFlowrate;
                    variables.Pause = CustomPause;
                    variables.NeedlePos = CustomNeedlePos;
                    variables.PiercerPos = CustomPiercerPos;
                    break;                                   
                  
            }


            // Cases with no match in the switch still reach this point, returning the zeroed
            // VarData built above.
            return variables;
             
        }

        #endregion


    }//class
}
