namespace daltaRa.Common
{
    /// <summary>
    /// What a task step reports back to the workflow run. The run goes on with the next sample
    /// only on Success; each other value ends the task. Names that the tasks use for the same
    /// result share its value.
    /// </summary>
    public enum TaskCompletion
    {
        Success = 0,
        OK = Success,
        SUCCESS = Success,
        Successful = Success,
        SUCCEEDED = Success,
        Good = Success,
        Normal = Success,
        Passed = Success,
        Valid = Success,
        VALIDATED = Success,
        TaskValidated = Success,
        Executed = Success,
        Complete = Success,
        Completed = Success,
        TO_Completed = Success,
        Continue = Success,
        TO_Continue = Success,
        SAMPLES_FOUND = Success,
        // EndOfTask.ProcessEndOfTask's answer while the task's group has samples left: the run
        // goes on with the next sample.
        NoEndOfTask = Success,

        /// <summary>
        /// A task that runs once (IO control, prompt) has done its work: the run ends the task
        /// and goes on with the next one, as with any value other than Success.
        /// </summary>
        CONTINUE,
        COMPLETED = CONTINUE,

        /// <summary>No result yet, or nothing done.</summary>
        None,
        NONE = None,
        NoCompletion = None,
        NoActionTaken = None,

        /// <summary>The task has no samples left to work on.</summary>
        NoMoreObject,
        NO_SAMPLES_REMAIN = NoMoreObject,
        TO_AlreadyCompleted = NoMoreObject,
        EndOfRuns = NoMoreObject,

        NotComplete,
        NotCurrentCommand,
        EndOfTaskAndWorkflow,
        // The task has done its last sample but is not the last task of its group: the run ends
        // the task and goes on with the group's other tasks.
        TaskSucceededButGroupNotCompleted,
        EndOfTask = TaskSucceededButGroupNotCompleted,
        ValidationComplete,
        ValidateTaskEnd,
        SourceFilterLoadCompleted,
        TerminateEndOfRack,
        DummyWrapToNextTube,

        Failure,
        Failed = Failure,
        FAILED = Failure,
        Fail = Failure,
        TO_Failed = Failure,

        Error,
        ERROR = Error,
        Error_General = Error,
        TASK_ERROR = Error,
        TaskCannotCompleteError,
        CommandRunError,
        EndOnSoftwareError,
        EndOnHardwareError,
        CarrierMoveProblem,
        AccessoryPortMoveFailed,
        PeripheralError,
        Cancel_LHTypeError,

        Warning,
        UnrecovWarn,

        Aborted,
        Abort = Aborted,
        TASK_ABORTED = Aborted,
        Cancel,
        TO_Cancelled = Cancel,
        UserCancel,
        Retry,
        Skipped,
        Skip = Skipped,
        TO_Ignored = Skipped,
        OperatorSkipped,
        Invalid,
        InvalidSetNotEnoughSource,
        InvalidSetNotEnoughOutput,
        InvalidSetNoTools,
        ITEM_NOT_FOUND,
        WaitingForRack,

        SourceEmpty,
        SourceNotFound,
        SourceDepleted,
        OutputDepleted,
        NoOutput,
        DestinationDepleted,
        AuxiliaryDepleted,
        DispensersDepleted,
        RackEmpty,
        DeckEmpty,

        NoTool,
        ToolError,
        TOOL_FAILED,
        ToolNotFound,
        ToolInaccessible,
        InheritToolBreakage,
        AccNeedleStation
    }
}
