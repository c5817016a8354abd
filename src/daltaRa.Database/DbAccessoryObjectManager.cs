/*
 * Builds and caches a static list of DbAccessoryObject. It opens the SQL Server Compact file
 * daltaRa.sdf in the database folder and inner-joins Accessories to AccessoryClasses on ClassID.
 * Then it copies the accessory columns and the class Description, CommsType and Config into each
 * object. The cache loads on the first read of UpdatedDbAccessoryObject and stays until it is
 * assigned again. Lookups by class and position scan that cached list.
 */
using daltaRa.Common;
using System;
using System.Collections.Generic;
using System.Data.Linq;
using System.IO;
using System.Linq;

namespace daltaRa.Database
{
    public static class DbAccessoryObjectManager
    {

        /// <summary>
        /// Null until the first read or an assignment. Setting it to null makes the next read
        /// reload from the database.
        /// </summary>
        static private List<DbAccessoryObject> m_dbAccessoryObjects;

        static public List<DbAccessoryObject> UpdatedDbAccessoryObject
        {
            get
            {
                if (m_dbAccessoryObjects == null)
                    m_dbAccessoryObjects = GetAllDbAccessoryObjects();

                return m_dbAccessoryObjects;
            }
            set
            {
                m_dbAccessoryObjects = value;
            }
        }
        static public List<DbAccessoryObject> GetAllDbAccessoryObjects()
        {
          
			try
			{
				List<DbAccessoryObject> lstAccessories = new List<DbAccessoryObject>();
				// Resolves to DatabaseFolder\daltaRa.sdf. The connection string appends the
				// password held in DbBase.DBPassword.
				string m_epreptDatabasePath = string.Format("{0}.sdf", Path.Combine(daltaRaSpecialFolders.DatabaseFolder, "daltaRa"));
				using (var conn = new System.Data.SqlServerCe.SqlCeConnection("Data Source=" + m_epreptDatabasePath + ";Password=" + DbBase.DBPassword))
				{
					conn.Open();
					var dbContext = new DataContext(conn);
					// ToList runs the join while the connection is still open inside the using
					// block. Accessories whose ClassID has no class row are left out by the inner
					// join.
					var query =dbContext.GetTable<DbAccessory>().Join(dbContext.GetTable<DbAccessoryClass>(), 
						t1 => t1.ClassID,
						t2 => t2.ClassID ,
						(t1, t2) => new Result 
					{
						AccessoryTable = t1,
						AccessoryClassTable = t2
					}).ToList();
					

					foreach (var item in query)
					{
						var accessoryTable = item.AccessoryTable;
						var accessoryClassTable = item.AccessoryClassTable;
						DbAccessoryObject DbAcc = new DbAccessoryObject();
						DbAcc.AccessoryID = item.AccessoryTable.AccessoryID; ;
						DbAcc.ClassID = item.AccessoryTable.ClassID;
						DbAcc.Position = item.AccessoryTable.Position; ;
						DbAcc.Comms = item.AccessoryTable.Comms;
						DbAcc.IDNo = item.AccessoryTable.IDNo;
						DbAcc.Version = item.AccessoryTable.Version;
						DbAcc.IsActive = item.AccessoryTable.IsActive;
						DbAcc.IsAvailable = item.AccessoryTable.IsAvailable;
						DbAcc.Desc = item.AccessoryClassTable.Description;
						DbAcc.CommsType = item.AccessoryClassTable.CommsType;
						DbAcc.Config = item.AccessoryClassTable.Config;
						lstAccessories.Add(DbAcc);
					}
				 }

				return lstAccessories;
			}
			catch
			{
				// Any failure is replaced by this fixed message with no inner exception, so
				// callers cannot see the underlying error.
				throw new Exception("Error while trying to get accessories. Please Contact Tech Support.");
			}
        }

        /// <summary>
        /// Returns the first cached object that matches both ClassID and Position, or null if none
        /// does. Reading UpdatedDbAccessoryObject here can trigger the database load and its
        /// exception.
        /// </summary>
        static public DbAccessoryObject GetDbAccessoryObjectByClassAndPosition(string classID, int pos)
        {
            DbAccessoryObject dbAccessoryObject = null;
            if (UpdatedDbAccessoryObject != null)
            {
                foreach (var item in UpdatedDbAccessoryObject)
                {
                    if (item.ClassID == classID && item.Position == pos)
                    {
                        dbAccessoryObject = item;
                        break;
                    }
                }
            }
            return dbAccessoryObject;

        }
    }
}
