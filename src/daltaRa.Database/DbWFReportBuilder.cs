namespace daltaRa.Database
{
    /// <summary>
    /// Complicted table structure for holding all the data to query against in the reports for InformICs
    /// </summary>
    public class DbWFReportBuilder : System.Data.Linq.DataContext 
    {
        /// <summary>
        /// These tables are only declared here. This class has no create method.
        /// </summary>
        public System.Data.Linq.Table<DbWorkflowReport> WorkflowRunData;
        public System.Data.Linq.Table<DbVersion> Versions;
        public System.Data.Linq.Table<DbRack> Racks;
        public System.Data.Linq.Table<DbTask> Tasks;
        public System.Data.Linq.Table<DbObject> Tubes;

        public DbWFReportBuilder(string fileOrConnection)
            : base(fileOrConnection)
        {
        }

        public DbWFReportBuilder(daltaRaDatabase db)
            : base(db.Open())
        {
        }
    }
}
