using System;
using daltaRa.Common;
using TelroLix.Core;
using System.Linq;
using System.Collections.Generic;
using System.Data.Linq;

namespace daltaRa.Database
{
    /// <summary>
    /// Repository over the "Accessories" table. AccessoryID is the primary key of that table as it
    /// is rebuilt in DbBuilder.
    /// </summary>
    public class DbAccessoryRepository : RepositoryBase<DbAccessory>, IRepository<DbAccessory>
    {
        public DbAccessoryRepository(DataContext dataContext)
            : base(dataContext, "Accessories")
        {
        }

        #region IRepository<Accessory> Members

        /// <summary>
        /// Returns true if the AccessoryID exists
        /// </summary>
        /// <param name="AccessoryID">Accessory ID</param>
        /// <returns></returns>
        public override bool Contains(string AccessoryID)
        {
            try
            {
                // If the query cannot be translated or run, every row is loaded and compared in
                // memory, so the result does not depend on query translation.
                return Count(c => c.AccessoryID == AccessoryID) > 0;
            }
            catch
            {
                // This fallback reads the whole table. It is only reached when the Count query
                // throws.
                foreach (DbAccessory accessory in GetAll())
                    if (accessory.AccessoryID == AccessoryID)
                        return true;
            }

            return false;
        }

        /// <summary>
        /// Returns true if an accessory exists with the ClassID at the position
        /// </summary>
        /// <param name="classID">Class ID</param>
        /// <param name="pos">Position</param>
        /// <returns></returns>
        public bool ContainsClassIDPos(string classID, int pos)
        {
            try
            {
                // Matches on ClassID and Position together. A ClassID that exists at a different
                // position gives false.
                return Count(c => c.ClassID == classID && c.Position == pos) > 0;
            }
            catch
            {
                foreach (DbAccessory accessory in GetAll())
                    if (accessory.ClassID == classID && accessory.Position == pos)
                        return true;
            }

            return false;
        }


        /// <summary>
        /// Returns true if the AccessoryID exists with the IDNo
        /// </summary>
        /// <param name="AccessoryID">Accessory ID</param>
        /// <param name="IDno">ID number</param>
        /// <returns></returns>
        public bool Contains(string AccessoryID, string IDno)
        {
            try
            {
                // Both AccessoryID and IDNo must match. A null IDNo only matches rows whose IDNo
                // is also null.
                return Count(c => c.AccessoryID == AccessoryID && c.IDNo == IDno) > 0;
            }
            catch
            {
                foreach (DbAccessory accessory in GetAll())
                    if (accessory.AccessoryID == AccessoryID && accessory.IDNo == IDno)
                        return true;
            }

            return false;
        }

        /// <summary>
        /// Returns true if the item exists
        /// </summary>
        /// <param name="item">Item to check</param>
        /// <returns></returns>
        public override bool Contains(DbAccessory item)
        {
            try
            {
                // Only AccessoryID is compared; the other fields of the item are ignored.
                return Count(c => c.AccessoryID == item.AccessoryID) > 0;
            }
            catch
            {
                foreach (DbAccessory accessory in GetAll())
                    if (accessory.AccessoryID == item.AccessoryID)
                        return true;
            }

            return false;
        }

        /// <summary>
        /// Returns a single database item based on the accessoryID or null if not found
        /// </summary>
        /// <param name="AccessoryID">AccessoryID to find</param>
        /// <returns></returns>
        public override DbAccessory GetSingle(string AccessoryID)
        {
            // Any AccessoryID that contains a dash is treated as "ClassID-Position". For example
            // "7716-2" becomes ClassID "7716" at position 2, and the AccessoryID column is not
            // searched at all.
            if (AccessoryID.Contains("-")) // should be Position-1 or Position-2
            {
                var parts = AccessoryID.Split('-');
                // Only the first two parts are used. A non-numeric or out-of-range position makes
                // Convert.ToInt16 throw, and a trailing dash leaves an empty part that also
                // throws.
                return GetSingle(parts[0], Convert.ToInt16(parts[1]));
            }            
            return base.GetSingle(c => c.AccessoryID == AccessoryID);
        }

        /// <summary>
        /// Returns a single database item based on the classID and position or null if not found
        /// </summary>
        /// <param name="classID">ClassID to find</param>
        /// <param name="pos">Position to find</param>
        /// <returns></returns>
        public DbAccessory GetSingle(string classID, int pos)
        {
            return base.GetSingle(c => c.ClassID == classID && c.Position == pos);
        }

        /// <summary>
        /// Returns a single database item based on the classID and position or null if not found
        /// </summary>
        /// <param name="classID">ClassID to find</param>
        /// <param name="pos">Position to find</param>
        /// <returns></returns>
        public DbAccessory GetSingleByClassAndPosition(string classID, int pos)
        {
            return base.GetSingle(c => c.ClassID == classID && c.Position == pos);
        }

        /// <summary>
        /// Returns a single database item based on the position or null if not found
        /// </summary>
        /// <param name="pos">Position to find</param>
        /// <returns></returns>
        public DbAccessory GetSingleByPosition(int pos)
        {
            // Matches on position alone, so the row returned depends on base.GetSingle when
            // several classes share a position.
            return base.GetSingle(c => c.Position == pos);
        }

        /// <summary>
        /// Returns a single database Probe Dispenser item based on the classID, position and serialPort or null if not found
        /// </summary>
        /// <param name="classID">ClassID to find</param>
        /// <param name="pos">Position to find</param>
        /// <param name="serialPort">SerialPort to find</param>
        /// <returns></returns>
        public DbAccessory GetSingleProbeDispenser(string classID, int pos, int serialPort)
        {
            // Adds SerialPort to the match, so dispensers of the same class and position on
            // different ports are kept apart.
            return base.GetSingle(c => c.ClassID == classID && c.Position == pos && c.SerialPort == serialPort);
        }

        /// <summary>
        /// Returns a deferred query. It runs each time it is enumerated, while the DataContext is
        /// still open.
        /// </summary>
        public IEnumerable<DbAccessory> GetAllProbeDispensers()
        {
            var probeDispenserNeedle = @"7716";
            var probeDispenserLuer = @"7726";
            return Table.Where(c => c.ClassID == probeDispenserNeedle || c.ClassID == probeDispenserLuer);
        }

        /// <summary>
        /// Returns a single database item based on the classID and ID or null if not found
        /// </summary>
        /// <param name="ClassID">ClassID to find</param>
        /// <param name="ID">ID to find</param>
        /// <returns></returns>
        public DbAccessory GetSingleByClassAndID(string ClassID, string ID)
        {
            return base.GetSingle(c => c.ClassID == ClassID && c.IDNo == ID);
        }

        /// <summary>
        /// Returns a single database item based on the ClassID or null if not found
        /// </summary>
        /// <param name="ClassID">ClassID to find</param>
        /// <returns></returns>
        public DbAccessory GetSingleByClassID(string ClassID)
        {
            return base.GetSingle(c => c.ClassID == ClassID);
        }

        public IEnumerable<DbAccessory> GetAllByClassID(string ClassID)
        {
            return Table.Where(c => c.ClassID == ClassID);
        }

        /// <summary>
        /// True if at least one accessory of this class exists, at any position.
        /// </summary>
        public bool IsInstalled (string ClassID)
        {
            return (Count(c => c.ClassID == ClassID) != 0);

        }

        public bool IsInstalled (string accessoryID, int matPosition)
        {
            return (Count(c => c.AccessoryID == accessoryID && c.Position == matPosition) != 0);
        }

        /// <summary>
        /// !!! Not thread safe !!!
        /// Creates a unique key
        /// </summary>
        /// <returns>A unique key</returns>
        public override string CreateUniqueKey()
        {
            return (CreateUniqueKey("AC"));
        }

        /// <summary>
        /// !!! Not thread safe !!!
        /// Creates a unique key starting with the specified prefix "xx####"
        /// </summary>
        /// <param name="prefix">Prefix to use</param>
        /// <returns>A unique key</returns>
        public override string CreateUniqueKey(string prefix)
        {
            // The search starts at the row count plus one. For example, with 3 rows and prefix
            // "AC" it tries "AC0004" first and then counts up past any key already taken. The
            // number is at least four digits wide, so 12345 becomes "AC12345".
            string uniqueKey = string.Empty;

            int startNumber = Count() + 1;
            while (true)
            {
                uniqueKey = string.Format("{0}{1:0000}", prefix, startNumber);
                // Each candidate is checked with its own query. Two callers running at the same
                // time can get the same key, because the key is only reserved once the row is
                // inserted.
                if (!Contains(uniqueKey))
                    break;
                startNumber++;
            }

            return (uniqueKey);
        }

        #endregion

    }
}
