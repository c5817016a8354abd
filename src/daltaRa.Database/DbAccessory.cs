/*
 * LINQ to SQL entity for the Accessories table, keyed by AccessoryID and linked to
 * DbAccessoryClass through ClassID. Every mapped setter calls OnPropertyChanging before storing
 * the value and RaisePropertyChanged after it, so change tracking sees each edit. The JsonIgnore
 * members are not columns: Acc_Index is parsed from IDNo, while Address, InputPort, OutputPort and
 * SerialPort are read from the Comms string at fixed character positions or from a comma-separated
 * S token. DbAccessoryObjectManager copies these columns into DbAccessoryObject.
 */
using System;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using daltaRa.Common;
using Newtonsoft.Json;

namespace daltaRa.Database
{
    [Table(Name = "Accessories")]
    public class DbAccessory : DbEntityBase
    {
        public DbAccessory()
        {
        }
      
        /// <summary>
        /// ClassID and AccessoryID both receive accessoryID, so the class association looks for a
        /// DbAccessoryClass whose ClassID equals this accessory's own ID. Comms defaults to an
        /// empty string.
        /// </summary>
        public static DbAccessory Create(string accessoryID, int matPosition, string comms = "")
        { 

            return new DbAccessory() 
            {
                ClassID = accessoryID,
                Position = matPosition,
                AccessoryID = accessoryID,
                Comms = comms
            };
        }

        string m_accessoryID;
        public const string PK_ACCESSORY_ID = "AccessoryID";
        /// <summary>
        /// The key is not database-generated, so callers must supply a unique AccessoryID before
        /// inserting.
        /// </summary>
        [Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = "nvarchar(50)")]
        public string AccessoryID
        {
            get { return m_accessoryID; }
            set
            {
                OnPropertyChanging(PK_ACCESSORY_ID);
                m_accessoryID = value;
                RaisePropertyChanged(PK_ACCESSORY_ID);
            }
        }
        /// <summary>
        /// "0000" stays the ClassID until Create or the setter replaces it.
        /// </summary>
        string m_ClassID = "0000";
        [Column(Name="ClassID", DbType = "nvarchar(50)")]
        public string ClassID
        {
            get { return m_ClassID; }
            set
            {
                OnPropertyChanging("ClassID");
                m_ClassID = value;
                RaisePropertyChanged("ClassID");
            }
        }

        /// <summary>
        /// Filled by LINQ to SQL through the Storage name, matching this row's ClassID to
        /// DbAccessoryClass.ClassID.
        /// </summary>
        EntityRef<DbAccessoryClass> m_accessoryClass;
        [JsonIgnore]
        [Association(Name = "FK_Accessories_AccessoryClass", Storage = "m_accessoryClass", IsForeignKey = true, DeleteRule = "Cascade", ThisKey="ClassID", OtherKey = "ClassID")]
        public DbAccessoryClass AccessoryClass
        {
            get
            {
                return this.m_accessoryClass.Entity;
            }
            set
            {
                OnPropertyChanging("AccessoryClass");
                m_accessoryClass.Entity = value;
                RaisePropertyChanged("AccessoryClass");
            }
        }

        /// <summary>
        /// -1 marks a position that was never set.
        /// </summary>
        int m_Position = -1;
        [Column]
        public int Position
        {
            get
            {
                return m_Position;
            }
            set
            {
                OnPropertyChanging("Position");
                m_Position = value;
                RaisePropertyChanged("Position");
            }
        }
        /// <summary>
        /// The column allows NULL, which is why the Comms-based getters below check for null before
        /// parsing.
        /// </summary>
        string m_comms = "";

        [Column(DbType = "nvarchar(100)", CanBeNull = true)]
        public string Comms
        {
            get
            {
                return m_comms;
            }
            set
            {
                OnPropertyChanging("Comms");
                m_comms = value;
                RaisePropertyChanged("Comms");
            }
        }
        string m_IDNo = "0";
        [Column(DbType = "nvarchar(50)", CanBeNull = true)]
        public string IDNo
        {
            get { return m_IDNo; }
            set
            {
                OnPropertyChanging("IDNo");
                m_IDNo = value;
                RaisePropertyChanged("IDNo");
            }
        }

        string m_version = string.Empty;
        [Column(DbType = "nvarchar(20)", CanBeNull=true)]
        public string Version
        {
            get { return m_version; }
            set
            {
                OnPropertyChanging("Version");
                m_version = value;
                RaisePropertyChanged("Version");
            }
        }

        /// <summary>
        /// Non-nullable bit column. A new instance writes false unless the flag is set.
        /// </summary>
        bool m_isAvailable;
        [Column(CanBeNull = false)]
        public bool IsAvailable
        {
            get { return m_isAvailable; }
            set
            {
                OnPropertyChanging("IsAvailable");
                m_isAvailable = value;
                RaisePropertyChanged("IsAvailable");
            }
        }

        bool m_isActive;
        [Column(CanBeNull = false)]
        public bool IsActive
        {
            get { return m_isActive; }
            set
            {
                OnPropertyChanging("IsActive");
                m_isActive = value;
                RaisePropertyChanged("IsActive");
            }
        }
        
     
        public enum NonMatAccPos
        {
            MSInterface = 6
        }

        [JsonIgnore]
        public int Acc_Index
        {
            
            // Uses the text before the first colon, or all of IDNo if it has no colon. Numeric
            // text is converted with Convert.ToInt16, and anything else gives 0. For example,
            // "3:1" gives 3, "abc" gives 0, and null or "" gives 0. Convert.ToInt16 throws for
            // numbers outside -32768..32767.
            get
            {
                if (!string.IsNullOrEmpty(IDNo))
                {
                    string strVal = "";
                    if (IDNo.Contains(":"))
                    {
                        strVal = IDNo.Split(':')[0];
                    }
                    else
                    {
                        strVal = IDNo;
                    }
                    
                    if(MyString.IsNumeric(strVal))
                        return Convert.ToInt16(strVal);
                    else
                        return 0;
                }
                else
                    return 0;
            }

        }

        int m_address = -1;
        [JsonIgnore]
        public int Address
        {
            get
            {
                // Comms must start with A or B and be longer than 5 characters. In that case the
                // single character at index 5 is parsed; for example, "A1-2-3" gives 3. Otherwise
                // the stored value (default -1) is returned, so the setter only has a visible
                // effect when Comms does not match. A non-digit at index 5 makes Convert.ToInt16
                // throw.
                if (m_comms != null && (m_comms.StartsWith("A") || m_comms.StartsWith("B")))
                {
                    if(m_comms.Length > 5)
                        return Convert.ToInt16(m_comms.Substring(5, 1));
                }
                
                return m_address;
            }
            set
            {
                m_address = value;
            }
        }

        int m_inputPort = -1;
        [JsonIgnore]
        public int InputPort
        {
            get
            {
                // Same rule as Address, but reads index 3, so "A1-2-3" gives 2.
                if (m_comms != null && (m_comms.StartsWith("A") || m_comms.StartsWith("B")))
                {
                    if (m_comms.Length > 5)
                        return Convert.ToInt16(m_comms.Substring(3, 1));
                }

                return m_inputPort;
            }
            set
            {
                m_inputPort = value;
            }
        }

        int m_outputPort = -1;
        [JsonIgnore]
        public int OutputPort
        {
            get
            {
                // Same rule as Address, but reads index 1, so "A1-2-3" gives 1.
                if (m_comms != null && (m_comms.StartsWith("A") || m_comms.StartsWith("B")))
                {
                    if (m_comms.Length > 5)
                        return Convert.ToInt16(m_comms.Substring(1, 1));
                }

                return m_outputPort;
            }
            set
            {
                m_outputPort = value;
            }
        }


        [JsonIgnore]
        public int SerialPort
        {
            get
            {
                // A null Comms is treated as empty. Each comma-separated token is trimmed, and the
                // first one starting with S is parsed after its S. For example, "A1-2-3, S4" gives
                // 4. If no token starts with S, the result is -1.
                foreach (string str in (m_comms ?? "").Split(','))
                {
                    string val = str.Trim();
                    if (val.StartsWith("S"))
                    {
                        return Convert.ToInt16(val.Substring(1));
                    }
                }

                return -1;
            }
        }
    }
}
