/*
 * Repository for DbToolParameter rows, addressed either by the string ToolParameterID or by a pair
 * of tool class ID and parameter name. Name lookups ignore letter case by lowering both sides. The
 * single-row lookups shown here first check existence with a count and return null when nothing
 * matches, unless the caller asks for an exception.
 */
using System;
using System.Data.Linq;
using System.Linq;
using TelroLix.Core;

namespace daltaRa.Database
{
    public class DbToolParameterRepository : RepositoryBase <DbToolParameter>
    {
        #region Constructors

        public DbToolParameterRepository(DataContext dataContext)
            : base(dataContext, string.Empty)
        {
        }

        #endregion

        #region Public Functions

        /// <summary>
        /// Builds a key from "P", the tool class ID, a dash, and the number padded to at least two
        /// digits. ("7", 3) gives "P7-03", ("7", 12) gives "P7-12" and ("7", 123) gives "P7-123".
        /// </summary>
        public static string GetKey(string toolClassID, int number)
        {
            string result = string.Format("P{0}-{1:00}", toolClassID, number);
            return result;
        }

        #endregion

        #region Overridden Functions

        /// <summary>
        /// Counts matches with a query. If the query throws, it walks every row from GetAll and
        /// stops at the first equal ID.
        /// </summary>
        public override bool Contains(string toolParameterID)
        {
            bool result = false;

            try
            {
                result = (this.Count(c => c.ToolParameterID == toolParameterID) != 0);
            }
            catch
            {
                //force the exception to fire.
                foreach (DbToolParameter param in this.GetAll())
                {
                    if (param.ToolParameterID == toolParameterID)
                    {
                        result = true;
                        break;
                    }
                }
            }

            return result;
        }

        public override bool Contains(DbToolParameter item)
        {
            return Contains(item.ToolParameterID);
        }

        /// <summary>
        /// Unlike the ID overload, this has no fallback, so a failing query throws to the caller.
        /// </summary>
        public bool Contains(string toolClassID, string name)
        {
            bool result = (this.Count(t => t.ToolClassID == toolClassID && t.Name.ToLower() == name.ToLower()) != 0);
            return result;
        }

        public override DbToolParameter GetSingle(string toolParameterID)
        {
            DbToolParameter result = null;
            if (Contains(toolParameterID))
            {
                result = GetSingle(c => c.ToolParameterID == toolParameterID);
            }
            return result;
        }

        public DbToolParameter GetSingle(string toolClassID, string name)
        {
            DbToolParameter result = null;
            if (Contains(toolClassID, name))
            {
                result = GetSingle(t => t.ToolClassID == toolClassID && t.Name.ToLower() == name.ToLower());
            }
            return result;
        }

        /// <summary>
        /// A hit costs two existence counts and a fetch, because the inner GetSingle repeats the
        /// Contains check. A miss either throws DbException naming both values or returns null.
        /// </summary>
        public DbToolParameter GetSingle(string toolClassID, string name, bool throwException)
        {
            DbToolParameter result = null;
            if (Contains(toolClassID, name))
            {
                result = GetSingle(toolClassID, name);
            }
            else
            {
                if (throwException)
                {
                    throw new DbException(string.Format("ToolParameter not found {0}, {1}", toolClassID, name));
                }
            }
            return result;
        }

        /// <summary>
        /// Returns a deferred query that runs each time it is enumerated.
        /// </summary>
        public IQueryable<DbToolParameter> SelectByToolClass(string toolClassID)
        {
            IQueryable<DbToolParameter> toolparameters = this.SelectByExp(t => t.ToolClassID == toolClassID);
            return toolparameters;
        }

        /// <summary>
        /// Enumerates the tool class's parameters and passes each to Delete; a class with no
        /// parameters leads to no Delete call.
        /// </summary>
        public void DeleteByToolClass(string toolClassID)
        {
            IQueryable<DbToolParameter> toolparameters = this.SelectByToolClass(toolClassID);
            foreach (DbToolParameter toolparam in toolparameters)
            {
                this.Delete(toolparam);
            }
        }

        #endregion
    }
}
