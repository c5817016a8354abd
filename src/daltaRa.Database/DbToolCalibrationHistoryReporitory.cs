/*
 * A repository for tool calibration history rows that checks whether a row exists by
 * CalibrationID, lists every row and filters rows by ToolID.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TelroLix.Core;
using System.Data.Linq;

namespace daltaRa.Database
{
    public class DbToolCalibrationHistoryReporitory : RepositoryBase<DbToolCalibrationHistory>, IRepository<DbToolCalibrationHistory>
    {
        public DbToolCalibrationHistoryReporitory(DataContext dataContext)
            : base(dataContext, "")
        {
        }

        /// <summary>
        /// Returns true only when the table holds at least one row, so an empty table reads as
        /// false.
        /// </summary>
        public bool TableExist()
        {
            return (base.Count()) != 0;
        }

        public override bool Contains(DbToolCalibrationHistory item)
        {
            return (base.Count(c => c.CalibrationID == item.CalibrationID)) != 0;
        }

        public IEnumerable<DbToolCalibrationHistory> GetAllCalibrationHistory()
        {
            return base.GetAll();
        }

        public IEnumerable<DbToolCalibrationHistory> GetCalibrationHistoryPerTool(string toolID)
        {
            // The Where filter is deferred and runs only when the result is enumerated.
            return base.Table.Where(c => c.ToolID == toolID); 
        }
    }
}
