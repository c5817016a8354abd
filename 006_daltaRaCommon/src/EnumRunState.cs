namespace daltaRa.Common
{
    /// <summary>
    /// State of the workflow run (WorkflowRunViewController.State, mirrored in
    /// CommandBase.RunState). Idle is no run at all.
    /// </summary>
    public enum EnumRunState
    {
        Idle,
        Initializing,
        StartUpPrep,
        Starting,
        Started,
        WaitingForStartSync,
        Running,
        Pausing,
        Paused,
        Resuming,
        Reacting,
        Stopped,
        Completed,
        CompletedBackgroundProcessStillRunning,
        Aborted,
        AbortImmediately,
        ErrorState,
        SystemFault,
        Disconnected,
        Broken,
        Homed,

        None = Idle,
        Undefined = Idle,
        Initial = Idle,
        Resumed = Running,
        Complete = Completed,
        Error_Pause = ErrorState,
        NoComms = Disconnected,
    }
}
