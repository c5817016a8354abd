using daltaRa.Common;

namespace daltaRa.Database
{
    /// <summary>
    /// What the program's databases share.
    /// </summary>
    public static class DbBase
    {
        public static string DBPassword
        {
            get { return CommonSettings.DBKey; }
        }
    }

    /// <summary>
    /// Table names that repositories pass to RepositoryBase, which deletes from them by name.
    /// </summary>
    public static class daltaRaDbTableName
    {
        public const string WORKFLOWS = "Workflows";
    }

    /// <summary>
    /// Priority of a setting or tool parameter.
    /// </summary>
    public enum EnumPriority
    {
        Standard
    }
}
