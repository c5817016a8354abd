namespace daltaRa.Common
{
    /// <summary>
    /// Whether a task has an input, auxiliary or output deck group (HasInputGroup, HasAuxGroup,
    /// HasOutputGroup): never, always, or only in some places of a task group, as the editor's
    /// DeckGroupRequired decides. The tasks name "no group" and "a group" in many ways; those names
    /// are aliases of never and always.
    /// </summary>
    public enum EnumHasGroup
    {
        never,
        Never = never,
        False = never,
        FALSE = never,
        No = never,
        NO = never,
        NONE = never,
        NoGroup = never,
        NO_GROUP = never,
        wfNoGroup = never,
        NOTSUPPORTED = never,
        NotAllowed = never,
        NotActive = never,
        Disabled = never,
        Undefined = never,

        always,
        Always = always,
        True = always,
        TRUE = always,
        Yes = always,
        YES = always,
        HasGroup = always,
        ONE_TIME = always,
        OnlyOne = always,
        MANDATORY = always,
        MANDATORY_ONE = always,
        YES_MANDATORY = always,
        YES_INCLUDE_DUP = always,
        REQUIRED = always,
        Required = always,
        REQUIRED_SINGLE_OBJGROUP = always,
        REQUIRED_INPUTOUTPUT_RACK = always,
        NECESSARY = always,
        Optional = always,
        OPTIONAL = always,
        YES_OPTIONAL = always,
        Option_Single = always,
        OPTIONAL_INASSEMBLY_RACK = always,
        SOURCE = always,
        AUX = always,
        AuxGroup = always,
        OutputGroup = always,
        DISPENSE = always,
        Dispense_Multi_Alt = always,
        Sequential_Wash = always,
        OS = always,
        ADD = always,
        LIST = always,
        SELECT = always,

        IfOutputAlso,
        FirstTask,
        LastTask,
        FirstAndLastTask,
        ParallelTasks,
        SequentialTasks,
        SequentialTaskGroupOnly,
        LastSequentialTaskGroupOnly,
        ParrallelTaskGroupOnly
    }
}
