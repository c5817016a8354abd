/*
 * Collects workflow messages in a plain list and filters them by message ID or by any predicate.
 * Dispose only empties the list.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace daltaRa.Common
{
    public class wfMessageRepository : List<wfMessageEventArgs>, IDisposable
    {
        
        #region Constructor
        public wfMessageRepository()
        {
        }
        #endregion
 
        /// <summary>
        /// Enumerates the filter immediately, so the count reflects the list at the moment of the
        /// call.
        /// </summary>
        public int CountByCategory(EnumMessageID messageID)
        {
            return SelectBy(messageID).Count();
        }

        #region Implementation of IDisposable

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        // Protected implementation of Dispose pattern. 
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                Clear();
            }
        }

        #endregion

        /// <summary>
        /// Where with a Func binds to the in-memory LINQ overload. The filter therefore runs lazily
        /// over the list each time the result is enumerated, and adding to the list during that
        /// enumeration throws InvalidOperationException.
        /// </summary>
        public IQueryable<wfMessageEventArgs> SelectBy(Func<wfMessageEventArgs, bool> predicate)
        {
            return this.AsQueryable().Where(predicate).AsQueryable();
        }


        public IQueryable<wfMessageEventArgs> SelectBy(EnumMessageID messageID)
        {
            return SelectBy(c => c.MessageID == messageID);
        }


    }
}
