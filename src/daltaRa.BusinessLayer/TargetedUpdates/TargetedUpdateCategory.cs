namespace daltaRa.BusinessLayer.TargetedUpdates
{
    /// <summary>
    /// Names of the category folders in an update file, as the update creator writes them.
    /// </summary>
    public static class TargetedUpdateCategory
    {
        public const string ToolClasses = "ToolClasses";
        public const string RackClasses = "RackClasses";
        public const string Settings = "Settings";
        public const string DefaultWorkflows = "DefaultWorkflows";
        public const string SubToolClasses = "SubToolClasses";
        public const string UserAccessLevels = "UserAccessLevels";
        public const string Help = "Help";
    }
}
