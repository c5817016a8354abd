using System.Data.Linq;
using TelroLix.Core;

namespace daltaRa.Database
{
	/// <summary>
	/// Provides access to the database for Resource Materials.
	/// </summary>
	public class DbResourceRepository : RepositoryBase<DbResource>
	{
		/// <summary>
		/// Create a new DbResourceRepository class.
		/// </summary>
		/// <param name="dataContext">The data context for this repository.</param>
		public DbResourceRepository(DataContext dataContext)
			: base(dataContext, "")
		{
		}
	}
}
