namespace daltaRa.Common
{
    /// <summary>
    /// How the run screen shows a tube (CommandBase.HighlightTube sends the number).
    /// </summary>
    public enum enum_TubeStatus
    {
        Unknown,
        Suspected,
        Present,
        Absent,
        NotAccessed,
        UsedUp,

        DEFAULT = Unknown,
        Found = Suspected,
        FoundNotInUse = Suspected,
        InUse = Present,
        Missing = Absent,
        SkippedTube = NotAccessed,
        AspiratedTo = UsedUp,
        Dispensed = UsedUp,
    }
}
