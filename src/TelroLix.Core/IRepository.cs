using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;

namespace TelroLix.Core
{
    /// <summary>
    /// The reading half of a repository over one table of T.
    /// </summary>
    public interface IReadOnlyRepository<T> where T : class
    {
        bool Contains(string primaryKey);
        bool Contains(T item);
        bool Contains(Expression<Func<T, bool>> whereCondition);
        int Count();
        int Count(Expression<Func<T, bool>> whereCondition);
        T First();
        IEnumerable<T> GetAll();
        IList<T> GetAll(Expression<Func<T, bool>> whereCondition);
        IQueryable<T> SelectAll();
        IQueryable<T> SelectByExp(Expression<Func<T, bool>> predicate);
        IQueryable<T> SelectBy(Func<T, bool> predicate);
        T GetSingle(Expression<Func<T, bool>> predicate);
        T GetSingle(string primaryKey);
        T GetSingle(string primaryKey, bool throwException);
        System.Data.Linq.Table<T> Table { get; }
    }

    /// <summary>
    /// A repository over one table of T: RepositoryBase's public surface.
    /// </summary>
    public interface IRepository<T> : IReadOnlyRepository<T>, IDisposable where T : class
    {
        event EventHandler<RepositoryChangeEventArgs> EntityAdded;

        void Add(T entity);
        void Attach(T entity);
        void Delete(T entity);
        bool HasChanges { get; }
        bool SaveChanges();
        string CreateUniqueKey();
        string CreateUniqueKey(string prefix);
        void DeleteAll();
        void DeleteAll_X();
    }

    /// <summary>
    /// Raised by a repository when an entity is added; Text says what was added.
    /// </summary>
    public class RepositoryChangeEventArgs : EventArgs
    {
        public string Text { get; set; }
    }

    /// <summary>
    /// One row of the database changes CSV log.
    /// </summary>
    public class DatabaseChangesLog
    {
        public string Timestamp { get; set; }
        public string TableName { get; set; }
        public string ChangeType { get; set; }
        public string Changes { get; set; }
    }
}
