/*
 * Shared constants, process-wide settings and helpers for an instrument with racks, tubes and
 * exchangeable tools. They cover deck geometry and limits, axis unit-conversion factors, per-axis
 * speeds, tool and LED enumerations, missing-tube lookups, range-text parsing for tool entries,
 * calibration statistics and tolerance-based float comparison. Nearly all state is static, so a
 * value set through one property (a steps-per-mm factor, the speed factor, an axis speed) is seen
 * by every later caller. Speed setters apply SpeedFactor at the moment of assignment, so the
 * factor must be set before the speeds it should affect. CalibrationData is the one class with
 * per-instance state: its StandardDeviation call fills the fields that RemoveOutliers and the Data
 * properties then read.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace daltaRa.Common
{
  public class DeckInfo
  {
    public static float BasePos = 250;
    public static float XCHANGEtoFootAtZero = 87.8F;
    public static float safetyMargin    = 1.0F;
    /// <summary>
    /// Both foot clearances are computed once, at type initialisation, from safetyMargin declared
    /// just above, so 1.0 is used: 24.9 + 1.0 = 25.9 and 16.0 + 1.0 = 17.0. Changing safetyMargin
    /// later does not update them.
    /// </summary>
    public static float leftFootSpace   = 24.9F + safetyMargin;
    public static float rightFootSpace  = 16.0F + safetyMargin;

    public const float MaxRackHeight = 150.0F;
    public const float MinRackClearance = 5.0F;
    public const float FtoG_Diff = 0.5F;		// G and F diff in mm

    /// <summary>
    /// In both fields, -1 marks a group index or start position that has not been set.
    /// </summary>
    public class GroupIndexes
    {
      public int GroupIndex = -1;
      public int StartPos = -1;
    }
  }

  public class DemoRackFill
  {
    /// <summary>
    /// Holds one entry per rack index, 0 to 20. Each non-null entry is a comma-separated list of
    /// position numbers that have no tube, such as "3,7". A null entry means no position in that
    /// rack is listed as missing.
    /// </summary>
    private static string[] tubesMissingInRack = new string[21];

    /// <summary>
    /// Current rack and position, read by the parameterless TubeExists overload.
    /// </summary>
    public static int m_rackIndex = 0;
    public static int m_posIndex = 0;

    /// <summary>
    /// Called before each lookup. Its body is empty, so the lookups read the array as it stands.
    /// </summary>
    public static void Init()
    {
    }

    public static bool TubeExists()
    {
      return TubeExists(m_rackIndex, m_posIndex);
    }

    /// <summary>
    /// Returns false only when posIndex appears in the rack's missing list. With "3,7" for the
    /// rack, position 7 gives false and position 5 gives true. A rackIndex outside 0..20 throws
    /// IndexOutOfRangeException, and a list item that is not a whole number throws when
    /// Convert.ToInt16 parses it.
    /// </summary>
    public static bool TubeExists(int rackIndex, int posIndex)
    {
      Init();
      if (tubesMissingInRack[rackIndex] != null)
      {
        string[] tubesMissing = tubesMissingInRack[rackIndex].Split(',');

        for (int i = 0; i < tubesMissing.Count(); i++)
        {
          if (posIndex == Convert.ToInt16(tubesMissing[i]))
          {
            return false;
          }
        }
        return true;	// current tube is there
      }
      return true;	// current tube is there
    }

    /// <summary>
    /// Returns -1 when the tube is listed as missing, otherwise defHeight, lowered by 7 when
    /// onSecondLayer. For example, defHeight 50 gives 43 on the second layer. Rack indexes above 15
    /// skip the missing list and go straight to the height rule.
    /// </summary>
    public static float ReturnTubeHeight(int rackIndex, int tubeIndex, float defHeight, bool onSecondLayer = false)
    {
      if (rackIndex <= 15)
      {
        Init();
        if (tubesMissingInRack[rackIndex] != null)
        {
          string[] tubesMissing = tubesMissingInRack[rackIndex].Split(',');

          for (int i = 0; i < tubesMissing.Count(); i++)
          {
            if (tubeIndex == Convert.ToInt16(tubesMissing[i]))
            {
              return -1;
            }
          }

          //second layer tube is lower anyway
          if(onSecondLayer)
          {
            // defHeight is a by-value parameter, so the -= only shapes the returned value.
            return defHeight-=7;
          }
          return defHeight;
        }
      }

      //second layer tube is lower anyway
        if(onSecondLayer)
        {
        return defHeight-=7;
        }
        else
        {
        return defHeight;
        }
    }
  }

  public class DetectType
  {
    public const float NoDetect_GetHeight = -3;
  }

  public static class GroupVisible
  {
    /// <summary>
    /// Only indexes below -100 count as skipped. The unset value -1 used by GroupIndexes is
    /// therefore not a skipped group.
    /// </summary>
    public static bool IsSkipped(int groupIndex)
    {
      return (groupIndex < -100);
    }
  }

  public class SamplerData
  {
    #region Enums

    /// <summary>
    /// Values auto-number from None = 0 (Blue 1 through Same 7, then Blank 8 onwards). GREEN is an
    /// alias sharing Green's value 4, so converting 4 to text may give either name.
    /// </summary>
    public enum LEDColors
    {
      None = 0,
      Blue,
      White,
      Pink,
      Green,
      Orange,
      Red,
      Same,
      // Names the callers use
      Blank,
      LightBlue,
      Off,
      Purple,
      Ready,
      Stored,
      Yellow,
      GREEN = Green
    }

    #endregion


    public const string K_CATEGORY_BARCODES = "Barcodes";
    public const string K_CATEGORY_CALIBRATION = "Calibration";
    public const string K_CATEGORY_POSITION = "Position";
    public const string K_CATEGORY_SET_POSITION = "SetPosition";

    /// <summary>
    /// Same -1000 marker value as Speed.MOVE.
    /// </summary>
    public const float K_CURRENTSETTING = -1000F;

    public const int K_WAIT_FOR_STATE_CHANGE_TIMEOUT = 1000;
    public const int K_WAIT_FOR_COMPLETION_TIMEOUT = 60000;
    public const int K_RESPONSE_POLL_TIME = 50;

    public const int K_MAX_RACKS = 16;
    public const int K_MAX_TOOLS = 12;

    public const int K_MAX_X = 945;
    public const int K_MAX_Y = 330;
    public const int K_MIN_Y = -30;
    public const int K_MAX_Z = 210;
    public const int K_MAX_F = 120;
    public const int K_MAX_R = 2200;
    public const int K_MAX_P_MM = 70;

    public const int K_MAX_PF_SEPARATION = 20;

    public const int K_MAX_RGB = 10;

    public const int K_WASH_STATION_HEIGHT = 84;
    public const int K_WASH_STATION_BASE = 10;
    public const int K_DEFUALT_OFFSET_ABOVE_BASE = 5;
    public const int K_DEFUALT_OFFSET_BELOW_CAP = 5;
    public const int K_SCANRACK_Y = 308;
    public const int K_SCANRACK_Z = 90;
    public const int K_SCANRACK_F = 120;


    public const int K_VIRTUAL_ZERO_Y = 0;

    public static bool NewSystemType = true;

    public const int K_MATWIDTH = 55;
    public const int K_ACCESSORYMAT_WIDTH = 220;
    public const int K_ENCODER_COUNT_PER_REV = 200;

    public const int K_HOME_PLUNGER = 0;
    public const int K_HOME_BUTTON = 1;

    public static float bumperCorrectionZ = 0.10F;

    /// <summary>
    /// Every conversion factor starts at the instrument's drive (the steps per mm the command log
    /// reads positions with). The inverse property is just 1/factor, so a factor of 80 steps per
    /// mm reads back as 0.0125 mm per step.
    /// </summary>
    private static float m_mm_to_XSteps = CommandLogs.DriveSystemValues.DEEFAULT_STEPS_PER_MM["X"];
    /// <summary>
    /// Assigning a new factor changes every later conversion in both directions, because each
    /// inverse property divides by the current field. A factor of zero makes the inverse infinite.
    /// </summary>
    public static float mm_to_XSteps
    {
      get { return m_mm_to_XSteps; }
      set { m_mm_to_XSteps = value; }
    }

    public static float XSteps_to_mm
    {
      get { return 1/m_mm_to_XSteps; }
    }

    private static float m_mm_to_YSteps = CommandLogs.DriveSystemValues.DEEFAULT_STEPS_PER_MM["Y"];
    public static float mm_to_YSteps
    {
      get { return m_mm_to_YSteps; }
      set { m_mm_to_YSteps = value; }
    }

    public static float YSteps_to_mm
    {
      get { return 1/m_mm_to_YSteps; }
    }

    private static float m_mm_to_ZSteps = CommandLogs.DriveSystemValues.DEEFAULT_STEPS_PER_MM["Z"];
    public static float mm_to_ZSteps
    {
      get { return m_mm_to_ZSteps; }
      set { m_mm_to_ZSteps = value; }
    }

    public static float ZSteps_to_mm
    {
      get { return 1/m_mm_to_ZSteps; }
    }

    /// <summary>
    /// The F-axis factor is read from the drive table's "FG" entry.
    /// </summary>
    private static float m_mm_to_FSteps = CommandLogs.DriveSystemValues.DEEFAULT_STEPS_PER_MM["FG"];
    public static float mm_to_FSteps
    {
      get { return m_mm_to_FSteps; }
      set { m_mm_to_FSteps = value; }
    }

    public static float FSteps_to_mm
    {
      get { return 1/m_mm_to_FSteps; }
    }

    /// <summary>
    /// R is converted in degrees, but its factor comes from the same steps-per-mm table under "R".
    /// </summary>
    private static float m_degrees_to_RSteps = CommandLogs.DriveSystemValues.DEEFAULT_STEPS_PER_MM["R"];
    public static float degrees_to_RSteps
    {
      get { return m_degrees_to_RSteps; }
      set { m_degrees_to_RSteps = value; }
    }

    public static float RSteps_to_degrees
    {
      get { return 1/m_degrees_to_RSteps; }
    }

    private static float m_mm_to_PSteps = CommandLogs.DriveSystemValues.DEEFAULT_STEPS_PER_MM["P"];
    public static float mm_to_PSteps
    {
      get { return m_mm_to_PSteps; }
      set { m_mm_to_PSteps = value; }
    }

    public static float PSteps_to_mm
    {
      get { return 1/m_mm_to_PSteps; }
    }

    /// <summary>
    /// The plunger limit is in steps: 70 mm times the factor, so a factor of 100 gives 7000 steps.
    /// </summary>
    public static float Max_P_Steps
    {
      // Computed on each read from the current factor, so it follows any change made through
      // mm_to_PSteps.
      get { return K_MAX_P_MM * m_mm_to_PSteps; }
    }
  }

  /// <summary>
  /// Process-wide axis speeds. Each setter scales the incoming value by SpeedFactor, then caps it
  /// at that axis's max field.
  /// </summary>
  public class Speed
  {
    /// <summary>
    /// Multiplier that SetSpeed applies when a speed is assigned. A value of 1 leaves speeds
    /// unchanged.
    /// </summary>
    private static double m_speedFactor = 1;

    /// <summary>
    /// Passed for a position or a speed of a move: this axis does not move. It is the -1000 the
    /// program uses for "not set" (WF_RUN_TIME.AddTime reads it as the usual time).
    /// </summary>
    public const float MOVE = -1000F;

    /// <summary>
    /// The setters here apply only the max limits. A low or negative speed is stored as scaled,
    /// without reference to the min fields.
    /// </summary>
    public static float maxX = 700F;
    public static float minX = 0.150F;
    public static float maxY = 350F;
    public static float minY = 0.100F;
    public static float maxZ = 130F;
    public static float minZ = 0.025F;
    public static float maxF = 130F;
    public static float minF = 0.025F;
    public static float maxG = 130F;
    public static float minG = 0.025F;
    public static float maxR = 180F;
    public static float minR = 0.15F;
    public static float maxP = 180F;
    public static float minP = 0.025F;
    public static float maxFZ = 130F;
    public static float minFZ = 0.025F;

    /// <summary>
    /// Initial speeds are stored as written, without SpeedFactor applied.
    /// </summary>
    private static float m_X = 700F;
    public static float X
    {
      get { return m_X; }
      set
      {
        // Scaling comes before the cap. With SpeedFactor 0.5, assigning 1000 stores 500; with
        // SpeedFactor 1, it stores maxX, which is 700.
        m_X = SetSpeed(value);
        if (m_X > maxX)
        {
          m_X = maxX;
        }
      }
    }

    private static float m_Y = 350F;
    public static float Y
    {
      get { return m_Y; }
      set
      {
        m_Y = SetSpeed(value);
        if (m_Y > maxY)
          m_Y = maxY;
      }
    }

    private static float m_Z = 100F;
    public static float Z
    {
      get { return m_Z; }
      set
      {
        m_Z = SetSpeed(value);
        if (m_Z > maxZ)
          m_Z = maxZ;
      }
    }

    private static float m_F = 100F;
    public static float F
    {
      get { return m_F; }
      set
      {
        m_F = SetSpeed(value);
        if (m_F > maxF)
          m_F = maxF;
      }
    }

    private static float m_G = 100F;
    public static float G
    {
      get { return m_G; }
      set
      {
        m_G = SetSpeed(value);
        if (m_G > maxG)
          m_G = maxG;
      }
    }

    private static float m_R = 180F;
    public static float R
    {
      get { return m_R; }
      set
      {
        m_R = SetSpeed(value);
        if (m_R > maxR)
          m_R = maxR;
      }
    }

    private static float m_P = 60F;
    public static float P
    {
      get { return m_P; }
      set
      {
        m_P = SetSpeed(value);
        if (m_P > maxP)
          m_P = maxP;
      }
    }

    private static float m_FZ = 100F;
    public static float FZ
    {
      get { return m_FZ; }
      set
      {
        m_FZ = SetSpeed(value);
        if (m_FZ > maxFZ)
          m_FZ = maxFZ;
      }
    }

    /// <summary>
    /// Changing the factor does not rescale speeds already stored. Only later assignments use the
    /// new factor.
    /// </summary>
    public static double SpeedFactor
    {
      get { return m_speedFactor; }
      set { m_speedFactor = value; }
    }

    /// <summary>
    /// Public, so callers can scale a speed without storing it in any axis.
    /// </summary>
    public static float SetSpeed(float speed)
    {
      return (float)(speed * m_speedFactor);
    }

    private static bool m_use_Synchronised_Moves;
    public static bool Use_Synchronised_Moves
    {
      get { return m_use_Synchronised_Moves; }
      set { m_use_Synchronised_Moves = value; }
    }
  }

  public class ToolData
  {
    #region Enums....

    /// <summary>
    /// Explicit values 0 to 4 and -1 to -3 are the core status codes. The added names continue from
    /// AllowUncommonTool = 5 (CanInput 6, CanOutput 7, and so on), so none of them collides with
    /// the negative skipped states.
    /// </summary>
    public enum EnumCommonToolStatus
    {
      Normal = 0,
      StartCommonTool = 1,
      CommonTool = 2,
      EndCommonTool = 3,
      SingleTaskCommonTool = 4,
      StartOutputSkipped = -1,
      OutputSkipped = -2,
      EndOutputSkipped = -3,
      // Names the callers use
      AllowUncommonTool = 5,
      CanInput,
      CanOutput,
      CommonTool_NotAvaiable,
      InputOrOutput,
      IsFirst,
      IsLast,
      NoCommon,
      None,
      NotDefined,
      ReqCommonBasic,
      ReqCommonGroupOnSensor,
      ReqdGroupOnSensor,
      ReqdRepl,
      ReqdReplBasic,
      No_Tip
    }

    /// <summary>
    /// The added names continue numbering after POST_PENDING = 4 (ConsumerOnly 5, Designate 6, and
    /// so on). Undefined shares 0 with NONE, so the two compare equal.
    /// </summary>
    public enum EnumInheritToolData
    {
      NONE = 0,
      PRE = 1,
      POST = 2,
      BATCH = 3,
      POST_PENDING = 4,
      // Names the callers use
      ConsumerOnly,
      Designate,
      FirstInheritTaskToUseTool,
      Inherit,
      InheritNextTools,
      InheritTool,
      IntermediateInherittoolData,
      LastInheritTaskToUseTool,
      LastUsingExternalTool,
      Machine,
      MachineOverride,
      NoInherit,
      NotApplicable,
      ProvideOnly,
      ReplaceTool,
      SameForSource,
      SpeedAssayBuilder,
      SupplierWithConsumer,
      UseDeckGroupTool,
      UseDefaultTool,
      UseNewTool,
      UseSameTool,
      UseTaskTool,
      // A task that sets none has no inherit-tool data
      Undefined = NONE
    }

    /// <summary>
    /// None shares 0 with NONE, so either name matches the same value.
    /// </summary>
    public enum EnumSubToolType
    {
      NONE = 0,
      SP_SPEED = 1,
      SP_SPEMX = 2,
      SP_SPEMX_EL = 3,
      FL_FILTER = 4,

      LH_SYNGLES = 5,
      SP_SWIDDS = 6,
      // Names the callers use
      None = NONE
    }

    /// <summary>
    /// ProVolumeFreeSyringilet takes the next value, 2.
    /// </summary>
    public enum EnumToolCustomType
    {
      NORMAL = 0,
      PTFE = 1,
      // Names the callers use
      ProVolumeFreeSyringilet
    }



    /// <summary>
    /// Members are numbered in order from None = 0. The aliases at the end reuse existing values,
    /// so SPEED equals SPEed, Standard equals STANDARD, Syringe equals SYRINGE, probe equals Probe,
    /// and Pipette_Tip equals None. Inserting a member before the end shifts every later value
    /// wherever these values are stored as numbers.
    /// </summary>
    public enum EnumToolType
    {
      None,
      All,
      Unspecified,
      XX_XCHANGE,
      LH_Syringe,
      LH_HFSyringe,
      LH_LuerFilter,
      LH_SpeedSyringe,
      LH_Pipette,
      XT_Dispenser,
      XT_DispenserLuer,
      LH_Probe,
      LH_LuerConnect,
			LH_Luer,
			TM_Gripper,
			// Names the callers use
			Air_SPEed,
			ASPIRATOR,
			BARCODE,
			Cannula,
			Common,
			Deep,
			Dispenser,
			DISPOSABLE_SAMPLE_TIP,
			DISPOSABLE_TIP,
			DLI_PORT,
			DNI_PORT,
			ElectronicSyringe,
			Empty,
			EndTask,
			ExchangeSyringe,
			ExchangeTool,
			Filtering8,
			FINE_FIXED_TIP,
			Fixed,
			General,
			Gripper,
			GripperTool,
			HDS,
			HighResSyringe,
			Holder,
			HYPODERMIC,
			LCAP_PORT,
			LH96,
			LH_1MLCHANNEL,
			LH_300UL96TIP,
			LH_384_PIN,
			LH_LUER_775,
			LH_Luer_Rinse,
			LH_MULTIBLOK,
			LH_SD,
			LH_SPEedMetal_Syringe,
			LH_TELVIMEX_Syringe,
			LiquidHandlingHFSyringe,
			LiquidHandlingLuerConnectTool,
			LiquidHandlingLuerFilterSyringe,
			LiquidHandlingLuerSyringe,
			LiquidHandlingPipetteSyringe,
			LiquidHandlingProbeTool,
			LiquidHandlingSPEedSyringe,
			LiquidHandlingSyringe,
			LowResSyringeAuto,
			LowVolume,
			LTUBE,
			Luer,
			Luer_Connect,
			Luer_Lock,
			LUER_SYRINGE,
			LuerConnect,
			LuerConnector,
			LuerPipetteTip12,
			LuerPipetteTip6,
			LuerProbe,
			LuerSyringe,
			MC384_150ul,
			MC384_50ul,
			Metal,
			Mixer,
			MULTI,
			MultiChannel,
			MULTISAMPLER,
			NanoliterDispensePump,
			NEEDLE,
			NeedleStation,
			NoToolSelected,
			PartHandler,
			PD_Luer,
			PhysicalTool,
			Piercer,
			PiercerWithNeedle,
			PinTool,
			PIPET,
			Plastic,
			Probe,
			PROBE_PORT,
			ProbeDispenserLuerInner,
			ProbeDispenserLuerOuter,
			ProbeDispenserLuerTool,
			ProbeDispenserTool,
			RackHolder_BC,
			Repipette_On_Span16,
			Script,
			Server,
			Siphron,
			SPE_MX,
			SPEed,
			SPEedSyringe,
			ST_TOOL,
			STANDALONE,
			STANDARD,
			STIFTURE,
			SYRINGE,
			SYRINGE_INJECTOR,
			SYRINGE_READER,
			SYRINGE_USPEED,
			SyringePump,
			SYRINGESAMPLER_UNIWELL_PLATE_ELUTION,
			ToolNone,
			TOUCH_OFF_PROBE,
			TouchTip,
			Transfer_Channel,
			Transfer_Head,
			VirtualSerialTool,
			VirtualSolutionTool,
			VistaGuardOutlet,
			Volume4_5mL,
			Volume9mL,
			WelLabInlet,
			WelLabOutlet,
			XChangeLuer,
			XT_ASPIRATOR,
			XT_Dispenser_24v,
			XT_Pipette,
			XT_Rack,
			XT_SPE_CARTRIDGE,
			XT_Washer,
			Xtender,
			XTPost,
			XTPre,
			XXNozzle,
			XyzTipSampler_XT,
			XyzTipSampler_XT_Wash,
			Z_LH,
			LHDMPipet,
			SPIPETTORNG,
			VERSETTE2,
			XPipetteXT,
			µSPEed,
			// A tool type the workflow editor checks for
			Sample_Container,
			SPEED = SPEed,
			Standard = STANDARD,
			Syringe = SYRINGE,
			probe = Probe,
			// The validator's name for a task that takes no tool
			Pipette_Tip = None
		}

    /// <summary>
    /// The first six members carry the noted values 0 to 5. Always continues at 6.
    /// </summary>
    public enum EnumToolWash
    {
      Post_Pickup,      //0
      Pre_Aspiration,   //1
      Post_Aspiration,  //2
      Pre_Park,         //3
      Post_Dispense,    //4	
      Not_Set,           //5
      // Names the callers use
      Always,
      AutoWash,
      Controller,
      Default,
      DIP,
      EndOfArm,
      EternalTool,
      None,
      Out,
      Piercer,
      PostAspiration,
      PostDispense,
      PostPickup,
      PostWash,
      PreAspiration,
      PreAuxillery,
      PreParkWash,
      PreStow,
      Tool,
      tw_SHORT_WASH,
      WASH_NOW,
      WASH_TO_PARK,
      WashPierce_OnceOnly
    }

    public enum LockStatus
    {
      None,
      Cannot_Lock,
      Locked,
      Can_Lock,
      // Names the callers use
      ToolCanLockAndLock
    }

    public enum eCalib
    {
      serialNumber, validate, expiryRequired, expiryDate, calibrateSyringe, plungerCorrectionRequired, targetVolume, measuredVolume, warningMessage, calculatedCorrectionFactor, syringeCalibrationComplete, editSyringeCalibration, calibrationHistory
    }

    public enum eCalibButtons
    {
      textBox, yesNo, button
    }

    public enum eInfo
    {
      ValidationStatus,
      ToolID,
      ToolType,
      SerialNo,
      MaxVol,
      MinVol,
      NeedleLength,
      Color,
      Reorder
    }

    public enum eToolValidationStatus
    {
      Validated,
      Incomplete,
      Unvalidated,
      Expired
    }

    public enum eUsage
    {
      RegBy,       //0
      Reg,         //1	
      FirstUsed,   //2
      LastUsed,    //3
      XCHANGE,     //4
      Plunger,     //5
      WashType,    //6	
      Washed       //7
    }

    #endregion


    private static float m_FZMoveToInsertNeedle;
    private static float m_FZGMoveToInsertPiercer;
    private static float m_NeedleInsertLengthBelowCap;

    /// <summary>
    /// Null until a caller assigns a position.
    /// </summary>
    private static ToolData.FootPositions m_lastSafeMovePosition;

    public static float FZMoveToInsertNeedle
    {
      get { return m_FZMoveToInsertNeedle; }
      set { m_FZMoveToInsertNeedle = value; }
    }

    public static float FZGMoveToInsertPiercer
    {
      get { return m_FZGMoveToInsertPiercer; }
      set { m_FZGMoveToInsertPiercer = value; }
    }

    public static float NeedleInsertLengthBelowCap
    {
      get { return m_NeedleInsertLengthBelowCap; }
      set { m_NeedleInsertLengthBelowCap = value; }
    }

    public static ToolData.FootPositions LastSafeMoveFootPosition
    {
      get { return m_lastSafeMovePosition; }
      set { m_lastSafeMovePosition = value; }
    }

    public class FootPositions
    {
      public float zPos;
      public float fPos;
      public float gPos;
      public float gOffset;
      public float rPos;
    }

    public class ToolInfo
    {
      public string SerialNo = String.Empty;
      public bool lockState;
    }

    /// <summary>
    /// A value of -1 in the index fields and in runcount means not set.
    /// </summary>
    public class InheritedToolInfo
    {
      public EnumInheritToolData InheritedToolStatus;
      public bool completeNext = false;
      public string inheritSNo = String.Empty;
      public string inheritToolName = String.Empty;
      public int inheritTool_GroupIndex = -1;
      public int inheritTool_TaskIndex = -1;
      public int runcount = -1;
    }

    /// <summary>
    /// Built by SetRange. rs keeps the full parse that minRange, maxRange and entry_Range are
    /// copied from.
    /// </summary>
    public class VolumeRange
    {
      public float minRange;
      public float maxRange;
      public int maxCycles;
      public string entry_Range = String.Empty;
      public string units = String.Empty;
      public string hasAuto = String.Empty;
      public float toolVol;

      public RangeString rs = new RangeString();
    }

    public class RangeString
    {
      public string rangeString = String.Empty;
      public string minRangeStr = String.Empty;
      public string maxRangeStr = String.Empty;
      public float minRange;
      public float maxRange;
      public float toolVol;
      public bool specialNote;
    }

    /// <summary>
    /// Parses a range spec into a VolumeRange from one of three forms. "prefix/min-max" stores the
    /// upper-cased prefix in hasAuto and parses the rest. "ToolVol=&lt;vol&gt;,&lt;min&gt;" stores
    /// the tool volume, the minimum and a cycle count. Anything else is parsed directly by
    /// SetRangeString. A null range throws at Contains.
    /// </summary>
    public static ToolData.VolumeRange SetRange(string range, string units, ToolData.EnumToolType toolType = ToolData.EnumToolType.None, EnumDataType entry_Type = EnumDataType.None, int maxCycles = 10)
    {
      // "Auto/Range-range2%postStr" = 0.001-0.05%/0.01-0.05
      ToolData.VolumeRange vr = new ToolData.VolumeRange();

      if (range != String.Empty)
      {
        if (range.Contains("/"))
        {
          // With "Auto/0.001-0.05", hasAuto becomes "AUTO" and entry_Range first holds
          // "0.001-0.05", before it is replaced by the display text.
          vr.hasAuto = MyString.GetSplit(0, range, "/").ToUpper();
          vr.entry_Range = MyString.GetSplit(1, range, "/");
          RangeString rs = SetRangeString(vr.entry_Range, units);
          vr.rs = rs;

          vr.entry_Range = rs.rangeString;
          vr.minRange = rs.minRange;
          vr.maxRange = rs.maxRange;
          // Equal bounds, including both left at 0 when nothing parsed, replace the range text
          // with the bare units.
          if (vr.minRange == vr.maxRange)
          {
            vr.entry_Range = units;
          }
        }
        else
        {
          if (range.StartsWith("ToolVol"))
          {
            // For "ToolVol=500,10": minRange becomes 10, range is cut to "ToolVol=500", and
            // toolVol becomes 500. Without a comma, the [1] index throws. This branch leaves
            // maxRange at 0 and entry_Range empty.
            vr.minRange = Convert.ToSingle(range.Split(',')[1]);
            range = range.Split(',')[0];		// deal with later

            vr.units = units;
            vr.toolVol = Convert.ToSingle(MyString.GetSplit(1, range, "="));
            // A tool volume of 10000 or more resets maxCycles to 10, even when the caller passed
            // another value. The dispenser types then set 30000 whatever the volume.
            if (vr.toolVol >= 10000)
            {
              maxCycles = 10;
            }
            switch (toolType)
            {
              case EnumToolType.XT_Dispenser:
              case EnumToolType.XT_DispenserLuer:
                maxCycles = 30000;
                break;
            }
            vr.maxCycles = maxCycles;
          }
          else
          {
            RangeString rs = SetRangeString(range, units);
            vr.rs = rs;

            vr.entry_Range = rs.rangeString;
            vr.minRange = rs.minRange;
            vr.maxRange = rs.maxRange;
            if (vr.minRange == vr.maxRange)
            {
              vr.entry_Range = units;
            }
          }
        }
      }
      else if (entry_Type == EnumDataType.ValidDate || range == "")
      {
        // Reached only for an empty range, because any non-empty range took the branch above. The
        // entry text is then just the units.
        vr.entry_Range = units;
      }
      return vr;
    }

    /// <summary>
    /// Builds display text and numeric bounds from "min&lt;sep&gt;max". Separators are tried in the
    /// listed order, and the first one present wins. A '%' in the max part splits it into a prefix
    /// and the real max. For example, "0.001-0.05%0.1" with units "mL" gives "Range: 0.001 -
    /// 0.05/0.1* mL", specialNote true, minRange 0.001 and maxRange 0.1.
    /// </summary>
    public static RangeString SetRangeString(string range, string units)
    {
      RangeString rs = new RangeString();

      rs.minRangeStr = "";
      rs.maxRangeStr = "";

      string preStr = "";
      string[] splits = { "-", ",", ":", "|", "/", "\\", "_" };

      // A ToolVol spec yields only toolVol and the units as text. Both bounds stay 0 because both
      // bound strings remain empty.
      if (range != "" && range.StartsWith("ToolVol"))
      {
        range = range.Split(',')[0];	// deal with at the end

        rs.rangeString = units;
        rs.toolVol = Convert.ToSingle(MyString.GetSplit(1, range, "="));
      }
      else
      {
        for (int i = 0; i < splits.Count(); i++)
        {
          if (range.Contains(splits[i]))
          {
            rs.minRangeStr = MyString.GetSplit(0, range, splits[i]).Trim();

            string mr = MyString.GetSplit(1, range, splits[i]).Trim();
            if (mr.Contains("%"))
            {
              preStr = MyString.GetSplit(0, mr, "%").Trim();
              rs.maxRangeStr = MyString.GetSplit(1, mr, "%").Trim();
            }
            else
            {
              rs.maxRangeStr = mr;
            }
            break;
          }
        }

        rs.specialNote = false;
        if (rs.minRangeStr != "" && rs.maxRangeStr != "")
        {
          if (preStr == "")
          {
            rs.rangeString = String.Format("Range: {0} - {1} {2}", rs.minRangeStr, rs.maxRangeStr, units);
          }
          else
          {
            rs.specialNote = true;
            rs.rangeString = String.Format("Range: {0} - {1}/{2}* {3}", rs.minRangeStr, preStr, rs.maxRangeStr, units);
          }

        }
        else if (rs.minRangeStr != "")
        {
          // Only the lower bound was found, so the text shows it as a minimum.
          rs.rangeString = String.Format("Min Value {0} {1}", rs.minRangeStr, units);
        }
        else if (rs.maxRangeStr != "")
        {
          if (preStr == "")
          {
            rs.rangeString = String.Format("Max Value {0} {1}", rs.maxRangeStr, units);
          }
          else
          {
            rs.specialNote = true;
            rs.rangeString = String.Format("Range: {0}/{1}* {2}", preStr, rs.maxRangeStr, units);
          }
        }
        else
        {
          // No separator found (a single number or empty text) leaves both bounds at 0 and shows
          // only the units.
          rs.rangeString = units;
        }

      }
      // Bounds are parsed from the stored text with Convert.ToSingle, which follows the current
      // culture. A non-numeric part throws FormatException.
      rs.minRange = rs.minRangeStr != "" ? Convert.ToSingle(rs.minRangeStr) : 0;
      rs.maxRange = rs.maxRangeStr != "" ? Convert.ToSingle(rs.maxRangeStr) : 0;

      return rs;
    }
  }

  /// <summary>
  /// Holds the results of the last StandardDeviation call for the Data properties. Each call
  /// overwrites them, so one instance serves one data set at a time.
  /// </summary>
  public class CalibrationData
  {
    #region properties and get accessors
      private int totalRecords;
      private float sum;
      private float average;
      private float sumOfDiff;
      private float stdDev;
      private int failed;

      public float DataAverage
      {
          get
          {
              return average;
          }
      }

      public float DataStdDev
      {
          get
          {
              return stdDev;
          }
      }

      public int DataOutliers
      {
          get
          {
              // Count of values rejected by the last RemoveOutliers call. StandardDeviation resets
              // it to 0.
              return failed;
          }
      }

      public void ClearData()
      {
          totalRecords = 0;
          sum = 0;
          average = 0;
          sumOfDiff = 0;
          stdDev = 0;
          failed = 0;
      }

    #endregion
    #region Calc Stdev
    /// <summary>
    /// Sample standard deviation, dividing by n - 1. For 2, 4, 6 the mean is 4, the squared
    /// differences sum to 8, 8 / 2 = 4, and the result is 2. Leaves average and stdDev in the
    /// fields. Because the arithmetic is float, a single value gives 0/0 and so NaN, and an empty
    /// list gives a NaN average; neither throws.
    /// </summary>
    public float StandardDeviation(List<float> data)
    {
      ClearData();

      totalRecords = data.Count;

      for (int i = 0; i <= data.Count - 1; i++)
      {
        sum += data[i];
      }

      average = sum / totalRecords;
      // From here sum is reused as each item's squared difference, so it no longer holds the
      // total.
      sum = 0;

      for (int i = 0; i <= data.Count - 1; i++)
      {
        //Get the summation of the variance
        sum = data[i] - average;
        sum = sum * sum;

        sumOfDiff += sum;
      }

      stdDev = Convert.ToSingle(Math.Sqrt(sumOfDiff / (totalRecords - 1)));

      return stdDev;
    }
    #endregion

    #region Remove Outliers
      /// <summary>
      /// Removes any values about 2 or more standard deviations from the average.
      /// </summary>
      /// <param name="data"></param>
      /// <param name="passed">true if number of outliers identified is not more than 20% of total length of Data</param>
      /// <returns></returns>
      public List<float> RemoveOutliers(List<float> data, out bool passed)
      {
          List<float> clone_fromData = new List<float>();
          Clone(data, ref clone_fromData);

          // Must run before the loop: it fills average and stdDev and resets failed to 0, so the
          // count below covers only this call.
          StandardDeviation(clone_fromData);
          
          passed = true;

          // The caller's list is emptied and refilled with the kept values, while the method
          // returns the unfiltered copy.
          data.Clear();
          for (int i = 0; i <= clone_fromData.Count - 1; i++)
          {
              // If current value is more or less than 2 std devs from average, then it is an outlier
              if (stdDev == 0 || (Math.Abs(clone_fromData[i] - average) / stdDev) < 1.99)
              {
                  data.Add(clone_fromData[i]);
              }
              else
              {
                  failed++;
              }
          }
          
          // Fails when more than 20% of values are rejected. With 10 values, 3 outliers fail (3 >
          // 2) and 2 outliers pass.
          if (failed > (clone_fromData.Count * 0.2))
          {
              passed = false;
          }

          return clone_fromData;
      }
      /// <summary>
      /// Clone 1 x dimensional list to another
      /// </summary>
      /// <param name="fromData">data which needs cloning</param>
      /// <param name="toData">Target data</param>
      private void Clone(List<float> fromData, ref List<float> toData)
      {
          // toData is cleared first, so its old contents are replaced rather than appended to.
          toData.Clear();
          for (int i = 0; i <= fromData.Count - 1; i++)
          {
              toData.Add(fromData[i]);
          }
      }
      #endregion
  }

  /// <summary>
  /// Tolerance-based float comparisons. Both values are rounded to decimalPlaces, then val1 is
  /// checked against a band of plus or minus precision around the rounded val2. The two-argument
  /// overloads use 2 places and 0.05.
  /// </summary>
  public class Compare
  {
    #region "IsNotSame Comparisons"

    public static bool IsNotSame(float val1, float val2)
    {
      return Compare.IsNotSame(val1, val2, 2, 0.05F);
    }

    /// <summary>
    /// Exact negation of IsSame, with the same rounding and band.
    /// </summary>
    public static bool IsNotSame(float val1, float val2, int decimalPlaces, float precision)
    {
      bool checkRes = false;
      if (!Compare.IsSame(val1, val2, decimalPlaces, precision)) { checkRes = true; }
      return checkRes;
    }
    #endregion

    #region "IsSame Comparisons"
    public static bool IsSame(float val1, float val2)
    {
      return Compare.IsSame(val1, val2, 2, 0.05F);
    }

    public static bool IsSame(float val1, float val2, int decimalPlaces, float precision)
    {
      bool checkRes = false;
      // The band is inclusive. 10.00 against 10.04 is the same; 10.00 against 10.10 is not,
      // because 10.00 lies below 10.05.
      if (Math.Round(val1, decimalPlaces) >= (Math.Round(val2, decimalPlaces) - precision) && Math.Round(val1, decimalPlaces) <= (Math.Round(val2, decimalPlaces) + precision)) { checkRes = true; }
      return checkRes;
    }
    
    #endregion

    #region "IsLessThan Comparisons"
    public static bool IsLessThan(float val1, float val2)
    {
      return Compare.IsLessThan(val1, val2, 2, 0.05F);
    }

    public static bool IsLessThan(float val1, float val2, int decimalPlaces, float precision)
    {
      bool checkRes = false;
      // The second test always holds when the first does, so the result is true only when val1 is
      // below val2 - precision. 10.00 against 10.10 is less (10.00 < 10.05); 10.00 against 10.04
      // is not.
      if (Math.Round(val1, decimalPlaces) < (Math.Round(val2, decimalPlaces) - precision) && Math.Round(val1, decimalPlaces) < (Math.Round(val2, decimalPlaces) + precision)) { checkRes = true; }
      return checkRes;
    }
    
    #endregion

    #region "IsGreaterThan Comparisons"
    public static bool IsGreaterThan(float val1, float val2)
    {
      return Compare.IsGreaterThan(val1, val2, 2, 0.05F);
    }

    public static bool IsGreaterThan(float val1, float val2, int decimalPlaces, float precision)
    {
      bool checkRes = false;
      // Likewise true only when val1 exceeds val2 + precision, so a value inside the band is
      // neither greater nor less.
      if (Math.Round(val1, decimalPlaces) > (Math.Round(val2, decimalPlaces) - precision) && Math.Round(val1, decimalPlaces) > (Math.Round(val2, decimalPlaces) + precision)) { checkRes = true; }
      return checkRes;
    }
    #endregion

    #region "IsLessOrSame Comparisons"

    public static bool IsLessOrSame(float val1, float val2)
    {
      return Compare.IsLessOrSame(val1, val2, 2, 0.05F);
    }

    public static bool IsLessOrSame(float val1, float val2, int decimalPlaces, float precision)
    {
      // A value below the band or inside it returns true. The IsSame test rejects only values
      // above the band.
      if (Compare.IsLessThan(val1, val2, decimalPlaces, precision)) { return true; }
      if (!Compare.IsSame(val1, val2, decimalPlaces, precision)) { return false; }
      return true;
    }
    #endregion

    #region "IsGreaterOrSame Comparisons"
    public static bool IsGreaterOrSame(float val1, float val2)
    {
      return Compare.IsGreaterOrSame(val1, val2, 2, 0.05F);
    }

    public static bool IsGreaterOrSame(float val1, float val2, int decimalPlaces, float precision)
    {
      // A value above the band or inside it returns true. The IsSame test rejects only values
      // below the band.
      if (Compare.IsGreaterThan(val1, val2, decimalPlaces, precision)) { return true; }
      if (!Compare.IsSame(val1, val2, decimalPlaces, precision)) { return false; }
      return true;
    }
    #endregion
  }
}
