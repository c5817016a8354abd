using System.Collections.Generic;
using System.Data.Linq;
using TelroLix.Core;

namespace daltaRa.Database
{
    /// <summary>
    /// Repository of the tool classes, keyed by ToolClassID.
    /// </summary>
    public class DbToolClassRepository : RepositoryBase<DbToolClass>
    {
        public DbToolClassRepository(DataContext dataContext) : base(dataContext, "")
        {
        }

        public override bool Contains(string toolClassID)
        {
            return Count(c => c.ToolClassID == toolClassID) > 0;
        }

        public override bool Contains(DbToolClass item)
        {
            return Contains(item.ToolClassID);
        }

        public override DbToolClass GetSingle(string toolClassID)
        {
            return GetSingle(toolClassID, false);
        }

        public override DbToolClass GetSingle(string toolClassID, bool throwException)
        {
            if (Contains(toolClassID))
                return base.GetSingle(c => c.ToolClassID == toolClassID);

            if (throwException)
                throw new DbException(string.Format("ToolClassID '{0}' not found", toolClassID));

            return null;
        }

        /// <summary>
        /// The tool classes of one tool type, named as in ToolData.EnumToolType.
        /// </summary>
        public IEnumerable<DbToolClass> GetAllByToolType(string toolType)
        {
            return SelectBy(c => c.ToolType.ToString() == toolType);
        }
    }
}
