namespace daltaRa.Database
{
    /// <summary>
    /// Define all the constants
    /// </summary>
    public class DbConstants
    {
        /// <summary>
        /// Name of the database
        /// </summary>
        public const string K_DATABASE_NAME = "daltaRa";
        /// <summary>
        /// These names are separate from K_DATABASE_NAME, one for each database file.
        /// </summary>
        public const string K_HELP_DATABASE_NAME = "daltaRaHelp";
        public const string K_AUDIT_TRAILS_DATABASE_NAME = "daltaRaAuditTrails";
    }
}
