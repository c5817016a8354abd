/*
 * Maps a favourite rack class record to the FavRackClasses table for LINQ to SQL, holding an
 * identity key, a class ID and an optional user name. Each mapped setter calls OnPropertyChanging
 * before it stores the new value and RaisePropertyChanged after, so change notifications surround
 * every write. The two Create factories build unsaved instances. Id is left at zero until the
 * database assigns it.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Data.Linq.Mapping;
using Newtonsoft.Json;
using System.Data.Linq;

namespace daltaRa.Database
{
    [Table(Name = "FavRackClasses")]
    public class DbFavRackClass : DbEntityBase
    {
        int m_Id;
        string m_ClassID;
        string m_username;
        
        public DbFavRackClass(){
        }

        /// <summary>
        /// The database fills this identity column on insert, so a new instance keeps Id 0 until
        /// its changes are submitted.
        /// </summary>
        [Column(IsPrimaryKey = true, IsDbGenerated = true, CanBeNull = false, DbType = "int IDENTITY(1,1)")]
        public int Id
        {
            get
            {
                return m_Id;
            }
            set
            {
                // The change notice must come before the field is overwritten and the changed
                // notice after it.
                OnPropertyChanging("Id");
                m_Id = value;
                RaisePropertyChanged("Id");
            }
        }

        /// <summary>
        /// Not nullable in the column mapping, so ClassID must be set before the entity is saved.
        /// </summary>
        [Column(IsPrimaryKey = false, IsDbGenerated = false, CanBeNull = false, DbType = "nvarchar(100)")]
        public string ClassID
        {
            get
            {
                return m_ClassID;
            }
            set
            {
                OnPropertyChanging("ClassID");
                m_ClassID = value;
                RaisePropertyChanged("ClassID");
            }
        }

        /// <summary>
        /// Nullable in the mapping, unlike ClassID.
        /// </summary>
        [Column(IsPrimaryKey = false, IsDbGenerated = false, CanBeNull = true, DbType = "nvarchar(100)")]
        public string Username
        {
            get
            {
                return m_username;
            }
            set
            {
                OnPropertyChanging("Username");
                m_username = value;
                RaisePropertyChanged("Username");
            }
        }

        /// <summary>
        /// Has no Column attribute, so it is not stored in the table, and JsonIgnore keeps it out
        /// of JSON output.
        /// </summary>
        [JsonIgnore]
        public bool deleteMe
        {
            get;
            set;
        }

        /// <summary>
        /// Sets Username to an empty string rather than null.
        /// </summary>
        public static DbFavRackClass Create(string rackClassID)
        {
            DbFavRackClass favClass = new DbFavRackClass()
            {
                ClassID = rackClassID,
                Username = String.Empty,
                deleteMe = false
            };

            return favClass;
        }

        public static DbFavRackClass Create(string rackClassID, string user)
        {
            DbFavRackClass favClass = new DbFavRackClass()
            {
                ClassID = rackClassID,
                Username = user,
                deleteMe = false
            };

            return favClass;
        }
    }
}
