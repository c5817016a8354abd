/*
 * Plain in-memory view that combines one accessory with fields from its accessory class.
 * DbAccessoryObjectManager fills it from a join. It has no Table attribute, and only AccessoryID
 * carries a Column attribute. Setters raise the same change notifications as the mapped entities.
 * Unlike DbAccessory, the address, port and serial values are parsed from CommsType rather than
 * Comms.
 */
using System.Data.Linq.Mapping;
using daltaRa.Common;


namespace daltaRa.Database
{
  
    public class DbAccessoryObject : DbEntityBase
    {
        public DbAccessoryObject()
        {
        }
      
        /// <summary>
        /// The comms argument goes into CommsType, which the parsing getters read, while Comms
        /// stays empty. ClassID is set to the same value as AccessoryID.
        /// </summary>
        public static DbAccessoryObject Create(string accessoryID, int matPosition, string comms = "")
        {
            return new DbAccessoryObject() 
            {
                AccessoryID = accessoryID,
                ClassID = accessoryID,
                Position = matPosition,
                CommsType = comms
            };
        }

        string m_accessoryID;
    
        [Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = "nvarchar(50)")]
        public string AccessoryID
        {
            get { return m_accessoryID; }
            set
            {
                OnPropertyChanging("AccessoryID");
                m_accessoryID = value;
                RaisePropertyChanged("AccessoryID");
            }
        }
        string m_ClassID = "0000";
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
        int m_Position = -1;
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
        /// The parsing getters call StartsWith and Split on this field without a null check, so it
        /// must not be null when they are read.
        /// </summary>
        string m_commsType = "";
     
        public string CommsType
        {
            get
            {
                return m_commsType;
            }
            set
            {
                OnPropertyChanging("CommsType");
                m_commsType = value;
                RaisePropertyChanged("CommsType");
            }
        }

        string m_comms = "";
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
       
        string m_desc = "";
        public string Desc
        {
            get { return m_desc; }
            set
            {
                OnPropertyChanging("Desc");
                m_desc = value;
                RaisePropertyChanged("Desc");
            }
        }
        string m_config = "";
        public string Config
        {
            get { return m_config; }
            set
            {
                OnPropertyChanging("Config");
                m_config = value;
                RaisePropertyChanged("Config");
            }
        }
        string m_IDNo = "0";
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
        bool m_isAvailable;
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

        /// <summary>
        /// This only compares IDNo with string.Empty, so IDNo must be non-null here. The text
        /// before the first colon is converted if it is numeric; for example, "12:3" gives 12 and
        /// "x" gives 0.
        /// </summary>
        public int Acc_Index
        {
            get
            {
                if (IDNo != string.Empty)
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
                        return System.Convert.ToInt16(strVal);
                    else
                        return 0;
                }
                else
                    return 0;
            }
        }

        /// <summary>
        /// Returned whenever CommsType does not start with A or B or has 5 or fewer characters.
        /// </summary>
        int m_address = -1;
        
        public int Address
        {
            get
            {
                // Reads index 5 of CommsType, so "A1-2-3" gives 3. Otherwise the stored value is
                // used.
                if (m_commsType.StartsWith("A") || m_commsType.StartsWith("B"))
                {
                    if(m_commsType.Length > 5)
                        return System.Convert.ToInt16(m_commsType.Substring(5, 1));
                }
                
                return m_address;
            }
            set
            {
                m_address = value;
            }
        }

        int m_inputPort = -1;
        
        public int InputPort
        {
            get
            {
                // Reads index 3 of CommsType, so "A1-2-3" gives 2.
                if (m_commsType.StartsWith("A") || m_commsType.StartsWith("B"))
                {
                    if (m_commsType.Length > 5)
                        return System.Convert.ToInt16(m_commsType.Substring(3, 1));
                }

                return m_inputPort;
            }
            set
            {
                m_inputPort = value;
            }
        }

        int m_outputPort = -1;
        
        public int OutputPort
        {
            get
            {
                // Reads index 1 of CommsType, so "A1-2-3" gives 1.
                if (m_commsType.StartsWith("A") || m_commsType.StartsWith("B"))
                {
                    if (m_commsType.Length > 5)
                        return System.Convert.ToInt16(m_commsType.Substring(1, 1));
                }

                return m_outputPort;
            }
            set
            {
                m_outputPort = value;
            }
        }


     
        public int SerialPort
        {
            get
            {
                // Returns the number after the first trimmed S token, so "A1-2-3,S2" gives 2. With
                // no S token the result is -1.
                foreach (string str in m_commsType.Split(','))
                {
                    string val = str.Trim();
                    if (val.StartsWith("S"))
                    {
                        return System.Convert.ToInt16(val.Substring(1));
                    }
                }

                return -1;
            }
        }
    }
}
