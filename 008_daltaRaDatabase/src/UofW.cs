using System.Data.SqlServerCe;
namespace daltaRa.Database
{
    /// <summary>
    /// Holds one unit of work shared across the whole process; it stays null until something
    /// assigns it.
    /// </summary>
    public static class UofW
    {
        static DbUnitOfWork m_unitOfWork;

        public static DbUnitOfWork UofWork { get { return m_unitOfWork; } set { m_unitOfWork = value; } }
    }
}
