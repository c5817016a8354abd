namespace daltaRa.Common
{
    /// <summary>
    /// How a tube is shown in the run display (sent as its number with the HighlightTube
    /// command).
    /// </summary>
    public enum enum_TubeStatus
    {
        Unknown,
        DEFAULT = Unknown,
        Suspected,
        Present,
        Found = Present,
        Absent,
        Missing = Absent,
        NotAccessed,
        UsedUp,
        InUse,
        FoundNotInUse,
        AspiratedTo,
        Dispensed,
        SkippedTube
    }

    /// <summary>
    /// How the piercer goes through a cap; the stored pierce-mode settings hold its number.
    /// </summary>
    public enum EnumPierceMode
    {
        CapOnly,
        CapFirst,
        TowardsSideFirst,
        NeedleInVialDoesntHasCap
    }

    /// <summary>
    /// Moves of the SPEed tool with a cartridge.
    /// </summary>
    public enum EnumSPEedToolPosition
    {
        SPEedToMidPortHeight,
        EngagePosition = SPEedToMidPortHeight,
        SPEedReadyToPickupWithoutExtraction,
        SPEedFromTubeToSafeHeight,
        SPEedFromRackToSafeCarryExtractHeight,
        ReplaceInRack
    }

    /// <summary>
    /// Where the SPEed tool's cartridge is, for recovery after a stop.
    /// </summary>
    public enum eSpeedToolStatus
    {
        Stopped,
        SPEedRoller,
        PressdSPEedRoller,
        Engaged,
        Replacing,
        Parked
    }

    /// <summary>
    /// Rack class types, named as wfDeckGroup.IsType expects them.
    /// </summary>
    public enum EnumRackClassType
    {
        TUBE
    }
}
