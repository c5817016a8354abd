using daltaRa.Common;

namespace daltaRa.Commands
{
    // CommandBase.ActiveTool_DeckPos holds where the head is: a deck position 0-15 (0 is the
    // tool park), an accessories-area position 16-21, the SPE ports from 22, or one of the
    // negative codes below. -10 is the wash port, -11 the waste station, -12 a tool held on the
    // head away from any rack, -13 the locked head, -15 over the SPE mix position and -100 not
    // known. Optimized_Zpos counts every code at or below Wash_3 as off the racks, and gives the
    // wash height for the wash codes (the SPE port raise asks it for -15).

    public enum WFRackPositions
    {
        ToolPark = 0,
        Rack_Pos_15 = 15,
        SPE_Pos = 22,
        Wash_1 = -10,
        Waste_1 = -11,
        Wash_2 = -2,
        Wash_3 = -3,
        Wash_4 = -15,
        Waste_2 = -5,
        Waste_3 = -6,
    }

    public enum DeckObjectPos
    {
        Undefined = -100,
        ParkTool = WFRackPositions.ToolPark,
        MixObject = -14,
        MixSPEePosition = -15,
    }

    public enum EnumToolLocation
    {
        WashPort_PermissionToMove = WFRackPositions.Wash_1,
        // The waste station: MoveToolToWaste leaves the head here, the skim check takes -11 as the
        // waste station.
        WashPort_NoPermission = WFRackPositions.Waste_1,
        FrontOfWash = -7,
        TubeMovement = -8,
        Carrier3 = -19,
        Carrier4 = -20,
    }

    /// <summary>
    /// Where an XChange-tool command leaves the head. An engaged tool or probe is at the tool
    /// park, from where Optimized_Zpos gives the travel height.
    /// </summary>
    public enum TOOL_STATE
    {
        TOOL_STATE_ENGAGED = WFRackPositions.ToolPark,
        TOOL_STATE_PROBE_ENGAGED = WFRackPositions.ToolPark,
        TOOL_STATE_WASH = WFRackPositions.Wash_1,
        TOOL_STATE_WASTE = WFRackPositions.Waste_1,
    }

    public enum DECK_POS
    {
        NON_EXIST = DeckObjectPos.Undefined,
    }

    public enum eDeckPositions
    {
        subTool = -12,
        forcedSPEed = -17,
    }

    /// <summary>
    /// How the piercer and needle go into a vial (the Aspirate_ and Dispense_Pierce_Mode settings
    /// hold the number).
    /// </summary>
    public enum EnumPierceMode
    {
        CapFirst,
        CapOnly,
        TowardsSideFirst,
        NeedleInVialDoesntHasCap,
    }

    public enum EnumSPEedToolPosition
    {
        EngagePosition,
        SPEedToMidPortHeight,
        SPEedReadyToPickupWithoutExtraction,
        SPEedFromTubeToSafeHeight,
        SPEedFromRackToSafeCarryExtractHeight,
        ReplaceInRack,
    }

    public enum eSpeedToolStatus
    {
        Stopped,
        SPEedRoller,
        PressdSPEedRoller,
        Engaged,
        Replacing,
        Parked,
    }

    /// <summary>
    /// Whether ExtractNeedle moves back to safety after a pierce (its canPause argument).
    /// </summary>
    public static class enumMoveBackToSafety
    {
        public static class moveAfterPierce
        {
            public const bool Yes = true;
            public const bool No = false;
        }
    }

    /// <summary>
    /// Plunger graphic sources: air and the two auxiliary groups (the screen reads "0", "-1", "-2").
    /// </summary>
    public static class GraphicSource
    {
        public const int AirIndex = 0;
        public const int Aux1Index = -1;
        public const int Aux2Index = -2;
    }

    /// <summary>Tool parameter names of the dispense.</summary>
    public enum EnumDispenseParameter
    {
        DefaultDispenseFlowrate,
    }

    /// <summary>
    /// The drive values under the names ToolCommands uses.
    /// </summary>
    public static class DriveSystems
    {
        public static float microstep_P { get { return daltaRa.Common.CommandLogs.DriveSystemValues.UStepsP; } }
    }
}
