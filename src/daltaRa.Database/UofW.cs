/*
 * Keeps one shared unit of work in static state and forwards four repository accessors to it.
 * UofWork must be assigned before any accessor is read, and reassigning it redirects all of them.
 */
using System.Data.SqlServerCe;
namespace daltaRa.Database
{
    public static class UofW
    {
        static DbUnitOfWork m_unitOfWork;

        public static DbUnitOfWork UofWork { get { return m_unitOfWork; } set { m_unitOfWork = value; } }
        // The repositories by the names the deck layout uses (UofW.RackClasses, ...).
        public static DbRackClassRepository RackClasses { get { return m_unitOfWork.RackClasses; } }
        public static DbFavRackClassRepository FavRackClasses { get { return m_unitOfWork.FavRackClasses; } }
        public static DbSubToolClassRepository SubToolClasses { get { return m_unitOfWork.SubToolClasses; } }
        public static DbAccessoryRepository Accessories { get { return m_unitOfWork.Accessories; } }
    }
}
