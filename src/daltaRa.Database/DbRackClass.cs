/*
 * Maps one row of the RackClasses table through LINQ to SQL and adds the rules that read the
 * class's packed string columns. Most setters bracket each change with OnPropertyChanging and
 * RaisePropertyChanged; a few assign with no notices. DefaultObjVolumeRange is parsed once, on
 * first use, into a private list of volume, height, offset and type entries. Every tube lookup,
 * list builder and min/max property reads that list. Type strings such as "NAME[lo-hi]" drive
 * IsType and ObjectTypeByPosition, which can also mark a rack's objects compatible; an accessory's
 * Comms or Config can extend those strings for a rack position. Outer centers, margins and
 * overlaps come from OuterTubeCenters, RackMargin, OffsetX and the Objects association.
 */
namespace daltaRa.Database
{
    #region Using Directives
    using System;
    using System.Collections.Generic;
    using System.Data.Linq;
    using System.Data.Linq.Mapping;
    using System.Drawing;
    using System.IO;

    using daltaRa.Common;

    using Newtonsoft.Json;
    using System.ComponentModel;

    
    
    #endregion
    
    /// <summary>
    /// Each instance is one row keyed by ClassID. The Objects, Racks and AccessoryClass
    /// associations all join on that key.
    /// </summary>
    [Table(Name = "RackClasses")]
    public class DbRackClass : DbEntityBase
    {
        #region=============================================================== Declarations

        /// <summary>
        /// Property name passed to both change notices in the ClassID setter, so those notices name
        /// the mapped key property.
        /// </summary>
        public const string PK_RACK_CLASS_ID = "ClassID";
        #endregion=============================================================== Declarations

        #region================================================================ Constructor(s)
        public DbRackClass()
        {
        }
        #endregion================================================================ Constructor(s)

        #region============================================================ Class Properties

        #region======================================================== Primary Key

        /// <summary>
        /// The caller supplies ClassID; the database does not generate it, and it cannot be null.
        /// It is also the join key for all three associations below.
        /// </summary>
        [global::System.Data.Linq.Mapping.ColumnAttribute(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = "nvarchar(50)")]
        public string ClassID
        {
            get
            {
                return this.m_ClassID;
            }

            set
            {
                // The changing notice goes out before the field is overwritten and the changed
                // notice after it, so a listener of the first still sees the old value; the
                // notifying setters below keep the same order.
                this.OnPropertyChanging(PK_RACK_CLASS_ID);
                this.m_ClassID = value;
                RaisePropertyChanged(PK_RACK_CLASS_ID);
            }
        }

        /// <summary>
        /// Second name for ClassID. Reads and writes pass straight through, so its setter raises
        /// the ClassID notices, and JsonIgnore keeps the key from being serialized twice.
        /// </summary>
        [JsonIgnore]
        public string ClassCode
        {
            get
            {
                return ClassID;
            }

            set
            {
                ClassID = value;
            }
        }
        #endregion======================================================== Primary Key

        #region======================================================= Property Backers

        private int m_capacity;
        private float m_defaultObjHeight;
        private float m_needleOffsetDefault;
        private float m_capDiameterDefault;
        private float m_capThicknessDefault;
        /// <summary>
        /// Starts at -1 as a marker. While it stays at -1 or below, DefaultObjectDiameter returns
        /// the cap diameter instead.
        /// </summary>
        public float m_objDiameterDefault = -1;
        private float m_additionalRMoveRightMargin = 0;
        private bool m_canBarcode = false;
        private float m_offsetX;
        private float m_offsetY;
        private float m_offsetZ;
        private bool m_rack_isAvailable;
        private float m_mechanicalMaxRpm;
        private float m_recommendedRpm;
        private float m_minimumRpm;
        
        private float m_mechanicalMaxRpm_7506;
        private float m_recommendedRpm_7506;
        private float m_minimumRpm_7506;
        private float m_height;
        private string m_defaultObjVolumeRange = "";
        private bool m_isAccessory;
        private string m_description = string.Empty;
        private string m_icon = string.Empty;
        private string m_matID = string.Empty;
        private string m_matSegments = "1";
        private string m_type = string.Empty;
        /// <summary>
        /// MatSegments starts as the string "1" and MatSpan as 1. MatSpan also scales the
        /// right-center fallback in SetOuter_Centers.
        /// </summary>
        private int m_matSpan = 1;
        private string m_name = string.Empty;
        private string m_tagOffsets = string.Empty;
        private string m_ClassID = string.Empty;
        private string m_signature = string.Empty;
        private string m_version = string.Empty;
        private float m_tube_BaseVolume;
        private float m_tubeDetectOffset = 30;

        /// <summary>
        /// Parsed form of DefaultObjVolumeRange, kept in the order of the range string.
        /// SetupHeightsAndVolumes fills it only while it is empty. The first and last entries stand
        /// for the minimum and maximum heights, and nothing sorts them.
        /// </summary>
        private List<VolumeAndHeightData> m_VolumesAndHeights = new List<VolumeAndHeightData>();
        /// <summary>
        /// One parsed entry of the volume range. height is the tube height as written. totalHeight
        /// adds the shared base thickness, or is the rack Height when no height was given. offsetZ
        /// falls back to the rack OffsetZ, and tubeType ends with the height in mm.
        /// </summary>
        private class VolumeAndHeightData
        {
            public float volume;
            public float height;
            public float tubeBaseThickness;
            public float totalHeight;
            public float offsetZ;
            public string ID = "";
            public string Name = "";
            public string tubeType = "";

            public VolumeAndHeightData()
            {

            }

        }

        private string m_Zones = "D";
        private bool m_isVisible = true;
        /// <summary>
        /// These start with non-zero values (touch offset 1.8, pierce depth 5, needle extend -1,
        /// needle-to-base -1). The values hold until a setter or a loaded row replaces them.
        /// </summary>
        private float m_touchOffset = 1.8f;
        private string m_commsType = "";
        private string m_tubeType = "";
        private float m_DefaultPierceDepth = 5;
        private float m_DefaultNeedleExtend = -1;
        /// <summary>
        /// Held as "left:right". The RackMargin setter stores null or empty as "-1", and
        /// Outer_Margin ignores a side that parses to -1.
        /// </summary>
        private string m_rackMargin = "0";
        private string m_OuterTubeCenters = string.Empty;
        /// <summary>
        /// Held as "baseVolume:ulPerMm". The Tube_VolumeData setter splits it into Tube_BaseVolume
        /// and Tube_ul_Per_mm.
        /// </summary>
        private string m_tube_VolumeData = "0:0";
        private float m_needleToBaseOffset = -1;
        private string m_safeFlowrate = "";
        private string m_tube_ul_per_mm = "";
        #endregion======================================================= Property Backers

        #region====================================================== Class Table Columns

        [Column(DbType = "nvarchar(200)")]
        public string Type
        {
            get
            {
                return m_type;
            }

            set
            {
                OnPropertyChanging("Type");
                // Stored in upper case, so GetCorrectedType and isOfPortType see upper-case class
                // types. A null value throws at ToUpper.
                m_type = value.ToUpper();
                RaisePropertyChanged("Type");
            }
        }

        /// <summary>
        /// Outer_Overlap adds this to the right-side overlap.
        /// </summary>
        [Column]
        public float AdditionalRMoveRightMargin
        {
            get
            {
                return m_additionalRMoveRightMargin;
            }

            set
            {
                OnPropertyChanging("AdditionalRMoveRightMargin");
                m_additionalRMoveRightMargin = value;
                RaisePropertyChanged("AdditionalRMoveRightMargin");
            }
        }

        /// <summary>
        /// Builds the type string for one rack position. A non-accessory class, or an accessory
        /// with no record for this class and position, keeps Type. Comms starting with "&amp;" is
        /// checked before Config. A Config starting with "+" or "&amp;" is appended after a comma,
        /// and one starting with "=" replaces the type. Replace strips every occurrence of the
        /// marker, not only the first. Example: Type "TUBE" and Config "+BARCODE[0-3]" give
        /// "TUBE,BARCODE[0-3]".
        /// </summary>
        public string GetCorrectedType(int pos)
        {
            if(this.IsAccessory)
            {
                DbAccessoryObject acc = DbAccessoryObjectManager.GetDbAccessoryObjectByClassAndPosition(this.ClassID, pos);
                if (acc != null)
                {
                    if (acc.Comms.StartsWith("&"))
                    {
                        return string.Format("{0},{1}", m_type, acc.Comms.Replace("&", ""));
                    }
                    else if (acc.Config.StartsWith("+"))
                    {
                        return string.Format("{0},{1}", m_type, acc.Config.Replace("+", ""));
                    }

                    else if (acc.Config.StartsWith("&"))
                    {
                        return string.Format("{0},{1}", m_type, acc.Config.Replace("&", ""));
                    }
                    else if (acc.Config.StartsWith("="))
                    {
                        // The "=" form drops the class Type entirely, so IsType sees only the
                        // accessory's list for that position.
                        return acc.Config.Replace("=", "");
                    }


                }

            }

            return m_type;


        }

        /// <summary>
        /// Same accessory lookup as GetCorrectedType, but for the description. With a Version set,
        /// a Config starting with "+" (after leading spaces) is appended as written, marker
        /// included. A Config starting with "=" is returned whole, "=" still in it. Without a
        /// Version, a non-empty Desc is appended. Example: Description "Rack A", a Version, and
        /// Config " +heated" give "Rack A, +heated". Every other case returns Description.
        /// </summary>
        public string GetCorrectedDesc(int pos)
        {
            if (IsAccessory)
            {
                DbAccessoryObject acc = DbAccessoryObjectManager.GetDbAccessoryObjectByClassAndPosition(ClassID, pos);
                if (acc != null)
                {
                        if (acc.Version != string.Empty)
                        {
                            if (acc.Config != string.Empty)
                            {
                                if (acc.Config.TrimStart(' ').StartsWith("+"))
                                    return string.Format("{0},{1}", Description, acc.Config);
                                else if (acc.Config.TrimStart(' ').StartsWith("="))
                                    return acc.Config;
                            }
                        }
                        else
                        {
                            if (acc.Desc != string.Empty)
                            {
                                return string.Format("{0},{1}", Description, acc.Desc);
                       
                            }
                        }
                   }
            }

            return Description;
           
        } 

        /// <summary>
        /// Capacity drives MaxObjects, and through it the right-center fallback in
        /// SetOuter_Centers.
        /// </summary>
        [Column(CanBeNull = false)]
        public int Capacity
        {
            get
            {
                return m_capacity;
            }

            set
            {
                OnPropertyChanging("Capacity");
                m_capacity = value;
                RaisePropertyChanged("Capacity");
            }
        }

        [Column(DbType = "nvarchar(100)")]
        public string Name
        {
            get
            {
                return m_name;
            }

            set
            {
                OnPropertyChanging("Name");
                m_name = value;
                RaisePropertyChanged("Name");
            }
        }

        [Column(DbType = "nvarchar(200)")]
        public string Description
        {
            get
            {
                return m_description;
            }

            set
            {
                OnPropertyChanging("Description");
                m_description = value;
                RaisePropertyChanged("Description");
            }
        }

        [Column]
        public string Version
        {
            get
            {
                return m_version;
            }

            set
            {
                OnPropertyChanging("Version");
                m_version = value;
                RaisePropertyChanged("Version");
            }
        }

        [Column(DbType = "nvarchar(50)")]
        public string Icon
        {
            get
            {
                return m_icon;
            }

            set
            {
                OnPropertyChanging("Icon");
                m_icon = value;
                RaisePropertyChanged("Icon");
            }
        }

       
        /// <summary>
        /// The Zones, IsVisible, IsAccessory, Rack_IsAvailable, CommsType and NeedleToBaseOffset
        /// setters assign without the changing and changed notices that the other column setters
        /// raise.
        /// </summary>
        [Column]
        public string Zones
        {
            get
            {
                return m_Zones;
            }
            set
            {
                m_Zones = value;

            }
        }

        [Column]
        public bool IsVisible
        {
            get
            {
                return m_isVisible;
            }
            set
            {
                m_isVisible = value;

            }
        }

        [Column(CanBeNull = false)]
        public float TouchOffset
        {
            get
            {
                return m_touchOffset;
            }
            set
            {
                OnPropertyChanging("TouchOffset");
                m_touchOffset = value;
                RaisePropertyChanged("TouchOffset");
            }
        }

        [Column(CanBeNull = false)]
        public bool IsAccessory
        {
            get
            {
                return m_isAccessory;
            }

            set
            {
                m_isAccessory = value;
            }
        }

        [Column]
        public bool Rack_IsAvailable
        {
            get
            {
                return m_rack_isAvailable;
            }
            set
            {
                m_rack_isAvailable = value;
            }
        }

        [Column]
        public string CommsType
        {
            get
            {
                return m_commsType;
            }
            set
            {
                m_commsType = value;
            }
        }
       

        #region========================================================== Tube Data

        /// <summary>
        /// Packed tube range read by SetupHeightsAndVolumes. Entries are comma-separated as
        /// volume[:height[:offsetZ]], with an optional |type after the last field. The base
        /// thickness is read only from a [thickness] prefix on the first entry. A leading "&lt;"
        /// leaves the parsed list empty.
        /// </summary>
        [global::System.Data.Linq.Mapping.ColumnAttribute]
        public string DefaultObjVolumeRange
        {
            get
            {
                return this.m_defaultObjVolumeRange;
            }
            set
            {
                this.OnPropertyChanging("DefaultObjVolumeRange");
                this.m_defaultObjVolumeRange = value;
                RaisePropertyChanged("DefaultObjVolumeRange");
            }
        }

        [global::System.Data.Linq.Mapping.ColumnAttribute(CanBeNull = false)]
        public float DefaultCapDiameter
        {
            get
            {
                return this.m_capDiameterDefault;
            }
            set
            {
                this.OnPropertyChanging("DefaultCapDiameter");
                this.m_capDiameterDefault = value;
                RaisePropertyChanged("DefaultCapDiameter");
            }
        }

        [global::System.Data.Linq.Mapping.ColumnAttribute(CanBeNull = false)]
        public float DefaultCapThickness
        {
            get
            {
                return this.m_capThicknessDefault;
            }
            set
            {
                this.OnPropertyChanging("DefaultCapThickness");
                this.m_capThicknessDefault = value;
                RaisePropertyChanged("DefaultCapThickness");
            }
        }

        [global::System.Data.Linq.Mapping.ColumnAttribute(CanBeNull = false)]
        public float DefaultObjectDiameter
        {
            get
            {
                // Returns the object diameter only when it is above -1; at the -1 default it falls
                // back to DefaultCapDiameter. Example: object diameter -1 and cap diameter 16 give
                // 16, while object diameter 0 gives 0.
                if (m_objDiameterDefault > -1)
                    return this.m_objDiameterDefault;
                else
                    return this.m_capDiameterDefault;
            }
            set
            {
                this.OnPropertyChanging("DefaultObjectDiameter");
                this.m_objDiameterDefault = value;
                RaisePropertyChanged("DefaultObjectDiameter");
            }
        }

       
        [global::System.Data.Linq.Mapping.ColumnAttribute(CanBeNull = false)]
        public float DefaultObjectHeight
        {
            get
            {
                return this.m_defaultObjHeight;
            }
            set
            {
                this.OnPropertyChanging("DefaultObjectHeight");
                this.m_defaultObjHeight = value;
                RaisePropertyChanged("DefaultObjectHeight");
            }
        }

        [JsonIgnore]
        public float DefaultObjHeight_Min
        {
            get
            {
                SetupHeightsAndVolumes();
                 // Returns the first entry's totalHeight, or 0 when the range yields no entries.
                 // ObjHeight_Min falls back to Height instead.
                 if (m_VolumesAndHeights.Count > 0)
                     return m_VolumesAndHeights[0].totalHeight; 
                 else
                     return 0;
            }
        }

        [JsonIgnore]
        public float DefaultObjHeight_Max
        {
            // This fills the list first, like DefaultObjHeight_Min.
            get
            {
                SetupHeightsAndVolumes();
                if (m_VolumesAndHeights.Count > 0)
                    return m_VolumesAndHeights[m_VolumesAndHeights.Count - 1].totalHeight;
                else
                    return 0;
            }
        }

        [JsonIgnore]
        public string TubeType
        {
            get
            {
                return this.m_tubeType;
            }
            set
            {
                this.OnPropertyChanging("TubeType");
                this.m_tubeType = value;
                RaisePropertyChanged("TubeType");
            }
        }

        /// <summary>
        /// Parses the range up front, so format errors in DefaultObjVolumeRange surface here rather
        /// than inside a later lookup.
        /// </summary>
        public void Init_HeightAndVolumeData()
        {
            SetupHeightsAndVolumes();
        }



        [global::System.Data.Linq.Mapping.ColumnAttribute(CanBeNull = false)]
        public bool CanBarcode
        {
            get
            {
                return this.m_canBarcode;
            }
            set
            {
                this.OnPropertyChanging("CanBarcode");
                this.m_canBarcode = value;
                RaisePropertyChanged("CanBarcode");
            }
        }  

        #endregion

        [Column(CanBeNull = false)]
        public float DefaultPierceDepth
        {
            get
            {
                return m_DefaultPierceDepth;
            }
            set
            {
                OnPropertyChanging("DefaultPierceDepth");
                m_DefaultPierceDepth = value;
                RaisePropertyChanged("DefaultPierceDepth");
            }
        }

        [Column(CanBeNull = false)]
        public float DefaultNeedleOffset
        {
            get
            {
                return m_needleOffsetDefault;
            }
            set
            {
                OnPropertyChanging("DefaultNeedleOffset");
                m_needleOffsetDefault = value;
                RaisePropertyChanged("DefaultNeedleOffset");
            }
        }

        [Column(CanBeNull = false)]
        public float DefaultNeedleExtend
        {
            get
            {
                return m_DefaultNeedleExtend;
            }
            set
            {
                OnPropertyChanging("DefaultNeedleExtend");
                m_DefaultNeedleExtend = value;
                RaisePropertyChanged("DefaultNeedleExtend");
            }
        }

        [Column(CanBeNull = false)]
        public float TubeDetectOffset
        {
            get
            {
                return this.m_tubeDetectOffset;
            }
            set
            {
                this.OnPropertyChanging("TubeDetectOffset");
                this.m_tubeDetectOffset = value;
                RaisePropertyChanged("TubeDetectOffset");
            }
        }

        #region==================================================== Position Offsets

        [Column(CanBeNull = false)]
        public float Height
        {
            get
            {
                return m_height;
            }

            set
            {
                OnPropertyChanging("Height");
                m_height = value;
                RaisePropertyChanged("Height");
            }
        }

        [global::System.Data.Linq.Mapping.ColumnAttribute]
        public float OffsetX
        {
            get
            {
                return m_offsetX;
            }

            set
            {
                OnPropertyChanging("OffsetX");
                m_offsetX = value;
                RaisePropertyChanged("OffsetX");
            }
        }

        [global::System.Data.Linq.Mapping.ColumnAttribute]
        public float OffsetY
        {
            get
            {
                return m_offsetY;
            }

            set
            {
                OnPropertyChanging("OffsetY");
                m_offsetY = value;
                RaisePropertyChanged("OffsetY");
            }
        }

        [global::System.Data.Linq.Mapping.ColumnAttribute]
        public float OffsetZ
        {
            get
            {
                return m_offsetZ;
            }

            set
            {
                OnPropertyChanging("OffsetZ");
                m_offsetZ = value;
                RaisePropertyChanged("OffsetZ");
            }
        }

        /// <summary>
        /// index is a position in the Objects list. The result adds the class X offset to that
        /// object's X, so OffsetX 10 and Objects[2].X 36 give 46.
        /// </summary>
        public float Corrected_Xpos(int index)
        {
            return OffsetX + Objects[index].X;
        }

        public float Corrected_Ypos(int index)
        {
            return OffsetY + Objects[index].Y;
        }

        /// <summary>
        /// Maps "X", "Y" and "Z" to pieces 0, 1 and 2 of the comma-separated TagOffsets and adds
        /// that piece to a base of 4. Example: TagOffsets "2,-3,5" with "Y" gives 4 + (-3) = 1. An
        /// empty piece counts as 0. A piece must be a whole number in Int16 range, or
        /// Convert.ToInt16 throws.
        /// </summary>
        public float GetTagOffset(string offset)
        {
            int offsetID = -1;
            float sum = 4;
            switch (offset)
            {
                case "X":
                    offsetID = 0;
                    break;
                case "Y":
                    offsetID = 1;
                    break;
                case "Z":
                    offsetID = 2;
                    break;
            }

            string offsetVal = MyString.GetSplit(offsetID, m_tagOffsets, ",");
            if (string.IsNullOrEmpty(offsetVal))
                offsetVal = "0"; // not found (a class with no tag offsets), set a default
            return sum += Convert.ToInt16(offsetVal);
        }

        [Column(DbType = "nvarchar(200)")]
        public string TagOffsets
        {
            get
            {
                return m_tagOffsets;
            }

            set
            {
                OnPropertyChanging("TagOffsets");
                m_tagOffsets = value;
                RaisePropertyChanged("TagOffsets");
            }
        }

        #endregion================================================== Position Offsets

        #region==================================================== Reservior Offsets

        [Column(DbType = "nvarchar(200)")]
        public string MatID
        {
            get
            {
                return m_matID;
            }

            set
            {
                OnPropertyChanging("MatID");
                m_matID = value;
                RaisePropertyChanged("MatID");
            }
        }

        [Column]
        public int MatSpan
        {
            get
            {
                return m_matSpan;
            }

            set
            {
                OnPropertyChanging("MatSpan");
                m_matSpan = value;
                RaisePropertyChanged("MatSpan");
            }
        }

        [Column(DbType = "nvarchar(200)")]
        public string MatSegments
        {
            get
            {
                return m_matSegments;
            }

            set
            {
                OnPropertyChanging("MatSegments");
                m_matSegments = value;
                RaisePropertyChanged("MatSegments");
            }
        }
       
        #endregion==================================================== Reservior Offsets

        [Column(DbType = "nvarchar(25)")]
        public string RackMargin
        {
            get
            {
                return m_rackMargin;
            }
            set
            {
                OnPropertyChanging("RackMargin");
                // Null or empty is stored as "-1" rather than kept. Outer_Margin then reads -1 for
                // the left side and skips the comparison.
                if (value == null || value == String.Empty)
                    value = "-1";
                m_rackMargin = value;
                RaisePropertyChanged("RackMargin");
            }
        }

        [Column(DbType = "nvarchar(25)")]
        public string OuterTubeCenters
        {
            get
            {
                return m_OuterTubeCenters;
            }
            set
            {
                OnPropertyChanging("OuterTubeCenters");
                m_OuterTubeCenters = value;
                RaisePropertyChanged("OuterTubeCenters");
            }
        }

        [Column(DbType = "nvarchar(200)")]
        public string Tube_VolumeData
        {
            get
            {
                return this.m_tube_VolumeData;
            }
            set
            {
                OnPropertyChanging("Tube_VolumeData");

                // Empty or "0" leaves the previous value and the derived fields untouched, though
                // the changed notice still fires. Otherwise the field is assigned first, because
                // the two splits below read it back through the property. The text before ":" goes
                // through float.Parse under the current culture, and the text after it stays a
                // string. Example: "150:12.5" sets Tube_BaseVolume to 150 and Tube_ul_Per_mm to
                // "12.5".
                if (value != string.Empty && value != "0")
                {
                    m_tube_VolumeData = value;
                    Tube_BaseVolume = float.Parse(MyString.GetSplit(0, Tube_VolumeData, ":"));
                    Tube_ul_Per_mm = MyString.GetSplit(1, Tube_VolumeData, ":");
                }

                RaisePropertyChanged("Tube_VolumeData");
            }
        }

        /// <summary>
        /// Routes to the subtracting solver whenever any "-" appears, and otherwise to the all-plus
        /// solver. Both expect terms written as c*x^p, x^p, c*x or a constant.
        /// </summary>
        public static double SolvePolynomialStringEquation(double variable_x, string polynomial)
        {
            // will soon implement methods to verify the validity of the polynomials before performing 
            // the calculation, to avoid unexpected crashes, but should be okay for now. (after 7112 sites are completed)

            if (!polynomial.Contains("-"))
            {
                // will return just the positive polynomial when polynomial has only + signs, or a single variable at x^1
                return SolvePositivePolynomialStringEquation(variable_x, polynomial);
            }
            else
            {
                // will return a negative polynomial if there are negative terms in the polynomial
                return SolveNegativePolynomialStringEquation(variable_x, polynomial);
            }
        }

        /// <summary>
        /// Splits on "+" first, then splits each piece on "-". The first fragment is added and
        /// every later fragment is subtracted. Example: "2*x^2+3*x-4" at x = 2: "2*x^2" adds 8, and
        /// "3*x-4" adds 6 then subtracts 4, for a total of 10. A leading minus, as in "-2*x",
        /// leaves an empty first fragment, which is skipped so only the subtraction happens.
        /// </summary>
        public static double SolveNegativePolynomialStringEquation(double variable_x, string polynomial)
        {
            // returns a solution of the negative polynomial

            // will soon implement methods to verify the validity of the polynomials before performing 
            // the calculation, to avoid unexpected crashes, but should be okay for now. (after 7112 sites are completed)

            double sum = 0;

            // split the overall multi-polynomial into the addition/substraction terms
            // i.e, 'r2x^2 + bx - a'
            // will split it as 'rx2^2' then 'bx' then 'a'
            string[] posOrMinusPolys = polynomial.Split('+');

            foreach (string pOm in posOrMinusPolys)
            {
                // test for - sign
                if (pOm.Contains("-"))
                {
                    //split by -
                    string[] neg = pOm.Split('-');
                    if (neg[0].Length > 0)
                        sum += SolvePositivePolynomialStringEquation(variable_x, neg[0]);

                    // will loop subtracting subsequenet positive polynomials from the total sum, this should take care 
                    // of any polynomials with numerous - signs within the same group. 
                    for (int i = 1; i < neg.Length; i++)
                        sum -= SolvePositivePolynomialStringEquation(variable_x, neg[i]);
                }
                else
                    sum += SolvePositivePolynomialStringEquation(variable_x, pOm);
            }

            return sum;
        }

        public static double SolvePositivePolynomialStringEquation(double x_variable, string polynomial)
        {
            // takes a string representation of a positive polynomial equation, and returns the result of solving the equation for variable = x_variable

            // will soon implement methods to verify the validity of the polynomials before performing 
            // the calculation, to avoid unexpected crashes, but should be okay for now. (after 7112 sites are completed)

            double sum = 0;

            // don't allow entry of negative polynomials using this function 
            if (polynomial.Contains("-") || polynomial.Contains("/"))
                throw new Exception("Invalid Polynomial!");

            // decompose the polynomial 'rx^2 + bx' into terms 'rx^2' then 'bx'
            string[] polys = polynomial.Split('+');

            foreach (string p in polys)
            {
                double coeff = 0;
                double power = 0;

                // want to extract a coefficient and a power variable for each term 

                if (p.Contains("x") && p.Contains("*") && p.Contains("^"))
                {
                    // r*x^2 term ...
                    coeff = Convert.ToDouble(p.Split('*')[0]);
                    // Only the text after the first "^" is read as the power. Coefficients and
                    // powers parse with the current culture's decimal separator.
                    power = Convert.ToDouble(p.Split('^')[1]);
                }
                else if (p.Contains("x") && p.Contains("^"))
                {
                    // x^2 term ...
                    coeff = 1; // (e.g times by 1 : 1 * x^2)
                    power = Convert.ToDouble(p.Split('^')[1]);
                }
                else if (p.Contains("x") && p.Contains("*"))
                {
                    // r*x term ...
                    coeff = Convert.ToDouble(p.Split('*')[0]);
                    power = 1; // (e.g to the power of 1 : x^1)
                }
                else
                {
                    // just a constant term ... 
                    coeff = Convert.ToDouble(p);
                    power = 0; // (e.g to the power of 0 : 1 * x^0)
                }

                // solve each equation in the left handed expansion, and sum the result into local var sum 
                sum += coeff * Math.Pow(x_variable, power);
            }

            return sum;
        }
        

        [Column]
        public float NeedleToBaseOffset
        {
            get
            {
                return m_needleToBaseOffset;
            }
            set
            {
                m_needleToBaseOffset = value;
            }
        }

        /// <summary>
        /// The getter and the setter both turn null into an empty string, so RackSafe_Flowrate only
        /// sees text or empty.
        /// </summary>
        [Column(DbType = "nvarchar(30)")]
        public string SafeFlowrate
        {
            get
            {
                if (m_safeFlowrate != null)
                    return m_safeFlowrate;
                else
                    return "";
            }
            set
            {
                m_safeFlowrate = value == null ? "" : value;
            }
        }

        /// <summary>
        /// Returns -1 when no safe flowrate is stored. Otherwise it returns the stored text parsed
        /// by float.Parse under the current culture, which throws on non-numeric text.
        /// </summary>
        [JsonIgnore]
        public float RackSafe_Flowrate
        {
            get
            {
                if (m_safeFlowrate == null || m_safeFlowrate == "")
                    return -1;
                else
                    return float.Parse(m_safeFlowrate);
            }
        }

        #region============================================================== AntiCrash Rpm Limits

        [Column(DbType = "nvarchar(100)")]
        public float MechanicalMaxRpm
        {
            get
            {
                return m_mechanicalMaxRpm;
            }
            set
            {
                OnPropertyChanging("MechanicalMaxRpm");
                m_mechanicalMaxRpm = value;
                RaisePropertyChanged("MechanicalMaxRpm");
            }
        }

        [Column(DbType = "nvarchar(100)")]
        public float RecommendedRpm
        {
            get
            {
                return m_recommendedRpm;
            }
            set
            {
                OnPropertyChanging("RecommendedRpm");
                m_recommendedRpm = value;
                RaisePropertyChanged("RecommendedRpm");
            }
        }

        [Column(DbType = "nvarchar(100)")]
        public float MinimumRpm
        {
            get
            {
                return m_minimumRpm;
            }
            set
            {
                OnPropertyChanging("MinimumRpm");
                m_minimumRpm = value;
                RaisePropertyChanged("MinimumRpm");
            }
        }
        #endregion 

        #region Vortex rack specific attributes

        [Column(DbType = "nvarchar(100)")]
        public float MechanicalMaxRpm_7506
        {
            get
            {
                return m_mechanicalMaxRpm_7506;
            }
            set
            {
                OnPropertyChanging("MechanicalMaxRpm_7506");
                m_mechanicalMaxRpm_7506 = value;
                RaisePropertyChanged("MechanicalMaxRpm_7506");
            }
        }

        [Column(DbType = "nvarchar(100)")]
        public float RecommendedRpm_7506
        {
            get
            {
                return m_recommendedRpm_7506;
            }
            set
            {
                OnPropertyChanging("RecommendedRpm_7506");
                m_recommendedRpm_7506 = value;
                RaisePropertyChanged("RecommendedRpm_7506");
            }
        }

        [Column(DbType = "nvarchar(100)")]
        public float MinimumRpm_7506
        {
            get
            {
                return m_minimumRpm_7506;
            }
            set
            {
                OnPropertyChanging("MinimumRpm_7506");
                m_minimumRpm_7506 = value;
                RaisePropertyChanged("MinimumRpm_7506");
            }
        }

        #endregion

        /// <summary>
        /// JSON skips this value, but it does carry Tube_VolumeData, whose setter refills this
        /// string and Tube_BaseVolume.
        /// </summary>
        [JsonIgnore]
        public string Tube_ul_Per_mm
        {
            get
            {
                return this.m_tube_ul_per_mm;
            }
            set
            {
                this.OnPropertyChanging("Tube_ul_Per_mm");
                this.m_tube_ul_per_mm = value;
                RaisePropertyChanged("Tube_ul_Per_mm");
            }
        }


        [JsonIgnore]
        public float Tube_BaseVolume
        {
            get
            {
                return this.m_tube_BaseVolume;
            }
            set
            {
                this.OnPropertyChanging("Tube_BaseVolume");
                this.m_tube_BaseVolume = value;
                RaisePropertyChanged("Tube_BaseVolume");
            }


        }

        /// <summary>
        /// Init the tube volume dictionary with the pre-set tube volume range that is defined in the seed data
        /// </summary>
        public void SetupHeightsAndVolumes()
        {
            // Runs only while the list is empty, so the range is parsed once per instance. Later
            // changes to DefaultObjVolumeRange, Height or OffsetZ do not refresh entries already
            // built.
            if (m_VolumesAndHeights.Count == 0)
            {
                // A range starting with "<" leaves the list empty, so every lookup returns its
                // empty-list value.
                if (DefaultObjVolumeRange.StartsWith("<"))
                {
                    // ignore volume range, assume template class processing has been completed
                    // previously;
                    return;
                }

                int key = 0;
                // Each comma-separated entry becomes one list entry, in order, with IDs counting
                // from 1. An empty range still gives one empty entry, and Convert.ToSingle on an
                // empty volume throws FormatException.
                string[] tubeVolRange = DefaultObjVolumeRange.Split(',');

                float baseTubeThickness = 0;
                // The base thickness sits between "[" and "]" in the first entry only and is added
                // to every entry's totalHeight. Example: "[2]1500:40" gives a thickness of 2.
                if (tubeVolRange[0].Contains("]"))
                    baseTubeThickness = Convert.ToSingle(tubeVolRange[0].Split('[')[1].Split(']')[0]);

                for (int i = 0; i < tubeVolRange.Length; i++)
                {
                    key++;
                    VolumeAndHeightData vh = new VolumeAndHeightData();
                    vh.ID = key.ToString();
                    vh.Name = "";
                    // Without ":" or "]", the whole entry is the volume. Otherwise the
                    // ":"-separated fields are volume, height and offsetZ, and a "|" in the last
                    // field splits off the tube type. When "]" is present, the volume is the text
                    // after it.
                    string m_tubeVolume = tubeVolRange[i];
                    string m_tubeOffsetZ = string.Empty;
                    string m_tubeHeight = string.Empty;
                    string m_tubeType = string.Empty;

                    // the strings can either be xxx, xx:yy, or xx:yy:zz 
                    // as we add more possibilities for the tube Z pos

                    if (tubeVolRange[i].Contains(":") && tubeVolRange[i].Contains("]"))
                    {
                        // [5:65|9.0, ...
                        m_tubeVolume = tubeVolRange[i].Split(':')[0].Contains("]") ? tubeVolRange[i].Split(':')[0].Split(']')[1] : tubeVolRange[i].Split(':')[0];

                        // Example: "[2]1500:40:12|A" splits into "[2]1500", "40" and "12|A",
                        // giving volume 1500, height 40, offsetZ 12 and type A.
                        if (tubeVolRange[i].Split(':').Length > 2)
                        {   // there is height and offsetZ
                            m_tubeHeight = tubeVolRange[i].Split(':')[1];
                            if (tubeVolRange[i].Split(':')[2].Contains("|"))
                            {
                                m_tubeOffsetZ = tubeVolRange[i].Split(':')[2].Split('|')[0];
                                m_tubeType = tubeVolRange[i].Split(':')[2].Split('|')[1];
                            }
                            else
                            {
                                m_tubeOffsetZ = tubeVolRange[i].Split(':')[2];
                            }

                        }
                        else if (tubeVolRange[i].Split(':').Length > 1)
                        {   // there is just height
                            if (tubeVolRange[i].Split(':')[1].Contains("|"))
                            {
                                m_tubeHeight = tubeVolRange[i].Split(':')[1].Split('|')[0];
                                m_tubeType = tubeVolRange[i].Split(':')[1].Split('|')[1];
                            }
                            else
                            {
                                m_tubeHeight = tubeVolRange[i].Split(':')[1];
                            }
                            
                        }

                    }
                    else if (tubeVolRange[i].Contains("]"))
                    {
                        // A bracket with no ":" leaves only the volume after "]", so height and
                        // offsetZ take the fallbacks below.
                        m_tubeVolume = tubeVolRange[i].Split(']')[1];
                    }
                    else if(tubeVolRange[i].Contains(":"))
                    {
                        // Same field rules as the bracketed branch, with the first ":" field taken
                        // whole as the volume.
                        m_tubeVolume = tubeVolRange[i].Split(':')[0];

                        if (tubeVolRange[i].Split(':').Length > 2)
                        {   // there is height and offsetZ
                            m_tubeHeight = tubeVolRange[i].Split(':')[1];

                            if (tubeVolRange[i].Split(':')[2].Contains("|"))
                            {
                                m_tubeOffsetZ = tubeVolRange[i].Split(':')[2].Split('|')[0];
                                m_tubeType = tubeVolRange[i].Split(':')[2].Split('|')[1];
                            }
                            else
                            {
                                m_tubeOffsetZ = tubeVolRange[i].Split(':')[2];
                            }

                        }
                        else if (tubeVolRange[i].Split(':').Length > 1)
                        {   // there is just height
                            
                            if (tubeVolRange[i].Split(':')[1].Contains("|"))
                            {
                                m_tubeHeight = tubeVolRange[i].Split(':')[1].Split('|')[0];
                                m_tubeType = tubeVolRange[i].Split(':')[1].Split('|')[1];
                            }
                            else
                            {
                                m_tubeHeight = tubeVolRange[i].Split(':')[1];
                            }


                        }

                    }

                    vh.tubeBaseThickness = baseTubeThickness;
                    
                        vh.volume = Convert.ToSingle(m_tubeVolume);
                    
                    
                    // Without a height, height stays 0 and totalHeight is the rack Height, with no
                    // base thickness added. Example: thickness 2 and height "40" give height 40
                    // and totalHeight 42.
                    if (m_tubeHeight != string.Empty)
                    {
                        vh.height = Convert.ToSingle(m_tubeHeight);
                        vh.totalHeight = Convert.ToSingle(m_tubeHeight) + baseTubeThickness;
                    }
                    else
                        vh.totalHeight = Height;

                    // offsetZ falls back to the rack OffsetZ as it stands at parse time.
                    if (m_tubeOffsetZ != string.Empty)
                        vh.offsetZ = Convert.ToSingle(m_tubeOffsetZ);
                    else
                        vh.offsetZ = OffsetZ;

                    // The height suffix becomes part of tubeType. Lookups that compare tubeType
                    // need the full text, such as "A (40mm)", or "(65mm)" for an untyped entry.
                    if (m_tubeType != string.Empty)
                        vh.tubeType = m_tubeType + string.Format(" ({0}mm)", vh.height);
                    else
                        vh.tubeType = string.Format("({0}mm)", vh.height);

                    m_VolumesAndHeights.Add(vh); 

                }
            }
        }

        /// <summary>
        /// Return a list of tube volumes pre-set for use with the current rackClasses
        /// </summary>
        /// <returns> A List of strings represent tube volumes ie "50 uL - 50ml - 65mm"
        /// </returns>
        public List<string> CompatibleTubeVolumesList()
        {
            List<string> tubeVolTypHgt = new List<string>(); 
            SetupHeightsAndVolumes();

            // An empty parse returns null rather than an empty list. Each string comes from
            // TaskData.FormatSelectedTube, given the volume, tube type and height as text.
            if (m_VolumesAndHeights.Count == 0)
                return null;

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
            {
                 tubeVolTypHgt.Add(TaskData.FormatSelectedTube(m_VolumesAndHeights[i].volume.ToString(), m_VolumesAndHeights[i].tubeType.ToString(), m_VolumesAndHeights[i].height.ToString()));
            }
           
            return tubeVolTypHgt;
        }

        public List<string> CompatibleTubeVolumesAndTypesList()
        {
            List<string> tubeVolTypHgt = new List<string>();
            SetupHeightsAndVolumes();

            if (m_VolumesAndHeights.Count == 0)
                return null;

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
            {
                // Volume is divided by 1000 for display, so 5000 with type "(65mm)" gives "5 ml -
                // (65mm)".
                tubeVolTypHgt.Add(String.Format("{0} ml - {1}", m_VolumesAndHeights[i].volume / 1000, m_VolumesAndHeights[i].tubeType) );
            }

            return tubeVolTypHgt;
        }

        public List<float> CompatibleTubeVolumes()
        {
            List<float> tubeVol = new List<float>();
            SetupHeightsAndVolumes();

            if (m_VolumesAndHeights.Count == 0)
                return null;

            // Volumes are read back by evaluating each formatted string from
            // CompatibleTubeVolumesList with eVal, not from the entries directly, so the result
            // depends on that formatting.
            List<string> tubes = CompatibleTubeVolumesList();
            foreach (string tube in tubes)
            {
                float parse = 0;
                try
                {
                    parse = new eVal(tube).ToFloat();
                }
                catch (Exception e)
                {
                    SysDebug.WriteException("CompatibleTubeVolumes() Exception:\n" + e.Message);
                    parse = new eVal(tube).ToFloat();
                }

                tubeVol.Add(parse);
   
            }
                
            return tubeVol;
        }


        public List<float> CompatibleTubeHeights()
        {
            List<float> tubeHeights = new List<float>();
            SetupHeightsAndVolumes();

            if (m_VolumesAndHeights.Count == 0)
                return null;

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
            {
                // Raw height, without the base thickness that totalHeight carries.
                tubeHeights.Add(m_VolumesAndHeights[i].height);
            }

            return tubeHeights;
        }

        public List<string> CompatibleTubeHeightsAsStrings()
        {
            List<string> h = new List<string>();
            SetupHeightsAndVolumes();

            if (m_VolumesAndHeights.Count == 0)
                return null;

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
            {
                h.Add(String.Format("{0} mm", m_VolumesAndHeights[i].height));
            }

            return h;
        }

        /// <summary>
        /// Works from the range string passed in, not the parsed list. It takes everything after
        /// the first "]" and returns the height field of each entry whose volume equals the first
        /// word of selectedVolume with "000" appended. Example: "5 ml" and "[2]5000:65,5000:70"
        /// give ["65", "70"]. Any failure, including a range with no "]", is rethrown as one
        /// generic exception.
        /// </summary>
        public List<string> GetRespectiveHeight(string selectedVolume, string volumeAndHeightRange)
        {
            try
            {
                List<string> h = new List<string>();
                string[] tubeVolRange = volumeAndHeightRange.Split(']')[1].Split(',');
                for (int i = 0; i < tubeVolRange.Length; i++)
                {
                    if (selectedVolume.Split(' ')[0] + "000" == tubeVolRange[i].Split(':')[0])
                    {
                        h.Add(tubeVolRange[i].Split(':')[1]);
                    }
                }

                return h;
            }
            catch
            {
                throw new Exception("Error while getting tube heights.");
            }
        }


        /// <summary>
        /// Returns -1 when the range yields no entries and 0 when no entry has this exact volume.
        /// Otherwise it returns the first match's totalHeight, using exact float equality.
        /// </summary>
        public float GetHeightByVolume(float volume)
        {
            //test through volumes that are compatiable with rack, return height for corresponding volume
            SetupHeightsAndVolumes();

            if (m_VolumesAndHeights.Count == 0)
                return -1;

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
            {
                if (volume == m_VolumesAndHeights[i].volume)
                {
                    return m_VolumesAndHeights[i].totalHeight; 
                }
            }

            return 0;
        }

        /// <summary>
        /// Returns the totalHeight of each entry in range order, or null when there are none.
        /// </summary>
        public List<float> GetHeights()
        {
            SetupHeightsAndVolumes();
            if (m_VolumesAndHeights.Count == 0)
                return null;
            List<float> l = new List<float>();

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
                l.Add(m_VolumesAndHeights[i].totalHeight);

            return l; 

        }

        /// <summary>
        /// Both the volume and the full tubeType text, including its "(NNmm)" suffix, must match.
        /// Returns -1 when empty and 0 when nothing matches.
        /// </summary>
        public float GetHeightByVolumeAndTubeType(float volume, string tubeType)
        {
            //test through volumes that are compatiable with rack, return height for corresponding volume
            SetupHeightsAndVolumes();

            if (m_VolumesAndHeights.Count == 0)
                return -1;

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
            {
                if (volume == m_VolumesAndHeights[i].volume && tubeType == m_VolumesAndHeights[i].tubeType)
                {
                    return m_VolumesAndHeights[i].totalHeight;
                }
            }

            return 0;
        }

        /// <summary>
        /// Compares height with each totalHeight through Compare.IsSame and returns that entry's
        /// offsetZ. With no entries or no match, the rack OffsetZ is returned.
        /// </summary>
        public float GetOffsetZByHeight(float height)
        {
            //test through heights that are compatiable with rack, return offsetZ for corresponding height
            SetupHeightsAndVolumes();

            if (m_VolumesAndHeights.Count == 0)
                return OffsetZ;

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
            {
                if (daltaRa.Common.Compare.IsSame(height, m_VolumesAndHeights[i].totalHeight))
                {
                    return m_VolumesAndHeights[i].offsetZ;
                }
            }

            return OffsetZ;
        }

        /// <summary>
        /// Takes tubeType first, unlike GetHeightByVolumeAndTubeType. It needs an exact volume
        /// match and the full tubeType text, and falls back to the rack OffsetZ.
        /// </summary>
        public float GetOffsetZByVolumeAndTubeType(string tubeType, float volume)
        {
            //test through volumes that are compatiable with rack, return offsetZ for corresponding volume
            SetupHeightsAndVolumes();

            if (m_VolumesAndHeights.Count == 0)
                return OffsetZ;

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
            {
                if (volume == m_VolumesAndHeights[i].volume && tubeType == m_VolumesAndHeights[i].tubeType)
                {
                    return m_VolumesAndHeights[i].offsetZ;
                }
            }

            return OffsetZ;
        }

        /// <summary>
        /// Returns the full tubeType of the first entry whose volume matches exactly and whose
        /// totalHeight matches through Compare.IsSame. Returns an empty string otherwise.
        /// </summary>
        public string GetTubeTypeByVolumeAndHeight(float volume, float height)
        {
            SetupHeightsAndVolumes();

            if (m_VolumesAndHeights.Count == 0)
                return "";

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
            {
                if (volume == m_VolumesAndHeights[i].volume && daltaRa.Common.Compare.IsSame(height, m_VolumesAndHeights[i].totalHeight))
                {
                    return m_VolumesAndHeights[i].tubeType;
                }
            }

            return "";
        }

        /// <summary>
        /// Compares against Name, which SetupHeightsAndVolumes sets to an empty string for every
        /// entry. Returns -1 when empty and 0 when nothing matches.
        /// </summary>
        public float GetHeightByName(string name)
        {
            SetupHeightsAndVolumes();

            if (m_VolumesAndHeights.Count == 0)
                return -1;

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
            {
                if (name == m_VolumesAndHeights[i].Name)
                {
                    return m_VolumesAndHeights[i].totalHeight;
                }
            }

            return 0;
        }

        /// <summary>
        /// Uses exact float equality against totalHeight, unlike GetOffsetZByHeight.
        /// </summary>
        public string GetNameByHeight(float height)
        {
            SetupHeightsAndVolumes();

            if (m_VolumesAndHeights.Count == 0)
                return "";

            for (int i = 0; i < m_VolumesAndHeights.Count; i++)
            {
                if (height == m_VolumesAndHeights[i].totalHeight)
                {
                    return m_VolumesAndHeights[i].Name;
                }
            }

            return "";
        }

        /// <summary>
        /// Returns the first entry's volume, which is the smallest only if the range lists volumes
        /// in ascending order, or -1 when there are none.
        /// </summary>
        [JsonIgnore]
        public float MinVolume
        {
            get
            {
                SetupHeightsAndVolumes();

                if (m_VolumesAndHeights.Count == 0)
                    return -1;
                return m_VolumesAndHeights[0].volume;
            }
        }

        /// <summary>
        /// Returns the first entry's totalHeight, falling back to the rack Height when the range
        /// yields nothing.
        /// </summary>
        [JsonIgnore]
        public float ObjHeight_Min
        {
            get
            {
                SetupHeightsAndVolumes();

                if (m_VolumesAndHeights.Count == 0)
                    return Height;

                return m_VolumesAndHeights[0].totalHeight; 
            }
        }

        /// <summary>
        /// Returns the last entry's totalHeight, or -1 when empty, where DefaultObjHeight_Max gives
        /// 0.
        /// </summary>
        [JsonIgnore]
        public float ObjHeight_Max
        {
            get
            {
                SetupHeightsAndVolumes();

                if (m_VolumesAndHeights.Count == 0)
                    return -1;

                return m_VolumesAndHeights[m_VolumesAndHeights.Count - 1].totalHeight;
            }
        }

        /// <summary>
        /// True only when the range string holds a comma. A single-entry range reports false even
        /// though the list holds one entry.
        /// </summary>
        [JsonIgnore]
        public bool HasVolumeRange
        {
            get
            {
                if (this.DefaultObjVolumeRange.Contains(","))
                    return true;

                return false;
            }
        }

        /// <summary>
        /// Side selector for centers, margins and overlaps; the upper-case names are aliases for
        /// the same values.
        /// </summary>
        public enum pos { left, right, LEFT = left, RIGHT = right };
        [JsonIgnore]
        public float LeftCenter
        {
            get
            {
                // -1 doubles as the not-computed marker. The center is computed on first read and
                // cached, and a computed value of exactly -1 is recomputed on every read.
                // Assigning LeftCenter overrides the cache.
                if (m_leftCenter == -1)
                    m_leftCenter = SetOuter_Centers(pos.left);
                
                return m_leftCenter;
            }
            set
            {
               m_leftCenter = value;
            }
        }
        
        private float m_leftCenter = -1;

        [JsonIgnore]
        public float RightCenter
        {
            get
            {
                // Same caching and override rule as LeftCenter.
                if (m_rightCenter == -1)
                    m_rightCenter = SetOuter_Centers(pos.right);

                return m_rightCenter;
            }
            set
            {
                m_rightCenter = value;
            }
        }
        private float m_rightCenter = -1;

        /// <summary>
        /// Prefers the stored "left:right" pieces of OuterTubeCenters; otherwise it derives each
        /// center from the objects. Left is OffsetX plus the first object's X. Right is MatSpan *
        /// 55 minus (OffsetX plus the last object's X): MatSpan 2, OffsetX 10 and last X 80 give
        /// 110 - 90 = 20. With neither source the result is 0.
        /// </summary>
        private float SetOuter_Centers(pos centerSide)
        {
            float c = 0;
            switch (centerSide)
            {
                case pos.left:
                    // The stored pair is used only when it holds ":" and the piece is not null,
                    // and that piece must parse as a float.
                    if (OuterTubeCenters != null &&  OuterTubeCenters.Contains(":") && MyString.GetSplit(0, OuterTubeCenters, ":") != null)
                    {
                        c = Convert.ToSingle(MyString.GetSplit(0, OuterTubeCenters, ":"));
                    }
                    else if (Objects.Count > 0)
                    {
                        c = OffsetX + Objects[0].X;
                    }
                    break;
                case pos.right:
                    if (OuterTubeCenters != null && OuterTubeCenters.Contains(":") && MyString.GetSplit(1, OuterTubeCenters, ":") != null)
                    {
                        c = Convert.ToSingle(MyString.GetSplit(1, OuterTubeCenters, ":"));
                    }
                    else if (Objects.Count > 0)
                    {
                        // MaxObjects is Capacity - 1, so Objects must hold at least Capacity items
                        // for this index to exist.
                        c = (MatSpan * 55) - (OffsetX + Objects[MaxObjects].X);
                    }
                    break;
            }

            return c;
        }

        /// <summary>
        /// The left margin is LeftCenter minus half of DefaultObjectDiameter, and the right is
        /// RightCenter plus half. With compareRackMargin set, a smaller RackMargin piece other than
        /// -1 replaces it. Example: LeftCenter 20 and diameter 16 give 12, and RackMargin "10:5"
        /// with the flag gives 10.
        /// </summary>
        public float Outer_Margin(pos marginSide, bool compareRackMargin=false)
        {
            float c = 0;
            float rackMarginSide = -1;

            switch (marginSide)
            {
                case pos.left:
                    // rackMarginSide stays -1 when the piece is empty, and -1 skips the comparison
                    // below; a RackMargin of "-1" ends the same way.
                    if (this.RackMargin != string.Empty && MyString.GetSplit(0, RackMargin, ":") != string.Empty)
                    {
                        rackMarginSide = Convert.ToSingle(MyString.GetSplit(0, RackMargin, ":"));
                    }

                    c = LeftCenter - (DefaultObjectDiameter / 2);
                    break;
                case pos.right:
                    if (this.RackMargin != string.Empty && MyString.GetSplit(1, RackMargin, ":") != string.Empty)
                    {
                        rackMarginSide = Convert.ToSingle(MyString.GetSplit(1, RackMargin, ":"));
                    }
                    
                    c = RightCenter + (DefaultObjectDiameter / 2);
                    break;
            }

            if (compareRackMargin && rackMarginSide != -1 && rackMarginSide < c )
            {
                c = rackMarginSide; 
            }


            return c;
        }

        /// <summary>
        /// Left is DeckInfo.leftFootSpace minus LeftCenter. Right is DeckInfo.rightFootSpace minus
        /// RightCenter, plus AdditionalRMoveRightMargin. Example: right foot space 30, RightCenter
        /// 20 and an extra 5 give 15.
        /// </summary>
        public float Outer_Overlap(pos  overlapSide)
        {
            float c = 0;

            switch (overlapSide)
            {
                case pos.left:
                    c = DeckInfo.leftFootSpace - LeftCenter;
                    break;
                case pos.right:
                    c = DeckInfo.rightFootSpace - RightCenter + AdditionalRMoveRightMargin;
                    break;
            }

            return c;
        }

        /// <summary>
        /// Highest object index: Capacity 24 gives 23. Capacity 0 or below gives 0, the same as
        /// Capacity 1.
        /// </summary>
        public int MaxObjects
        {
            get
            {
                if (m_capacity <= 0)
                    return 0;

                return m_capacity - 1;
            }
        }

        /// <summary>
        /// An empty icon gives an empty path instead of the images folder itself.
        /// </summary>
        public string IconFullPath
        {
            get
            {
                if (string.IsNullOrEmpty(m_icon))
                {
                    return string.Empty;
                }

                return Path.Combine(daltaRaSpecialFolders.ImagesFolder, m_icon);
            }
        }
        #endregion================================================== Class Table Columns

        #endregion=========================================================== Class Properties

        #region=========================================================== Foreign Key Lists
        /// <summary>
        /// Objects whose ClassID equals this key. The setter copies the given items into this set
        /// through Assign rather than swapping in the passed set.
        /// </summary>
        private EntitySet<DbObject> m_objects = new EntitySet<DbObject>();

        [JsonIgnore]
        [Association(Name = "FK_Class_Objects"
            , DeleteRule = "Cascade"
            , Storage = "m_objects"
            , OtherKey = "ClassID"
            , ThisKey = "ClassID")]
        public EntitySet<DbObject> Objects
        {
            get
            {
                return m_objects;
            }
            set
            {
                this.m_objects.Assign(value);
            }
        }

        private EntitySet<DbRack> m_racks = new EntitySet<DbRack>();

        [Association(Name = "FK_RackClass_Racks"
            , DeleteRule = "Cascade"
            , Storage = "m_racks"
            , OtherKey = "ClassID"
            , ThisKey = "ClassID")]
        [JsonIgnore]
        public EntitySet<DbRack> Racks
        {
            get
            {
                return m_racks;
            }
            set
            {
                this.m_racks.Assign(value);
            }
        }

        private EntitySet<DbAccessoryClass> m_accessoryClass = new EntitySet<DbAccessoryClass>();

        [Association(Name = "FK_RackClass_AccessoryClass"
            , DeleteRule = "Cascade"
            , Storage = "m_accessoryClass"
            , OtherKey = "ClassID"
            , ThisKey = "ClassID")]
        [JsonIgnore]
        public EntitySet<DbAccessoryClass> AccessoryClass
        {
            get
            {
                return m_accessoryClass;
            }
            set
            {
                this.m_accessoryClass.Assign(value);
            }
        }

        #endregion========================================================= Foreign Key Lists

        #region=================================================================== Functions
        /// <summary>
        /// Without a position, the accessory lookup runs with -1.
        /// </summary>
        public string Desc(int rackPos = -1)
        {
            return this.GetCorrectedDesc(rackPos);    
        }

        /// <summary>
        /// Reads the class Type only, not the position-corrected type, and matches "PORT" anywhere
        /// inside a comma-separated piece.
        /// </summary>
        public bool isOfPortType()
        {
            foreach (string s in this.Type.Split(','))
            {
                if (s.Contains("PORT"))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Tests whether this class accepts any of the comma-separated target types, and can mark
        /// which of a rack's objects fit. Each class type piece is "NAME", "NAME[lo-hi]" or
        /// "NAME[n]", and matching pieces add their positions to compatiblePositions. With one
        /// target, the scan stops at the first accepted match. With several, it keeps scanning so
        /// positions from every matching target accumulate.
        /// </summary>
        public bool IsType(string targetType, int objPos = -1, DbRack rack = null, int rackPos = -1, bool UpdateObjects = true)
        {
            string[] targetTypes = targetType.Split(',');
            bool hasMultipleTargetTypes = false;
            if (targetTypes.Length > 1)
            {
                hasMultipleTargetTypes = true;
            }

            // An "ALL" first target accepts everything and marks each object of a supplied rack
            // compatible, whatever UpdateObjects says.
            if (targetTypes[0].ToUpper() == "ALL")
            {
                if (rack != null)
                {
                    for (short i = 0; i < rack.Objects.Count; i++)
                    {
                        rack.Objects[i].Compatible = true;
                    }
                }
                return true;
            }

            string rackClassTypes = Type;

            if (rack != null)
            {
                // With a rack, the accessory Comms or Config for the rack's Position can extend or
                // replace Type.
                rackClassTypes = GetCorrectedType(rack.Position);
            }

            if (rackClassTypes == string.Empty)
            {
                SysDebug.WriteDebugError(string.Format("'Type' information is not available for {0}", Name));
                return false;
            }

            string[] rackClassType = rackClassTypes.Split(',');

            string tube_classType = string.Empty;
            string tube_PosList = string.Empty;
            List<short> compatiblePositions = new List<short>();

            bool compatible = false;
            for (int t = 0; t < targetTypes.Length; t++)
            {
                for (int i = 0; i < rackClassType.Length; i++)
                {
                    tube_PosList = string.Empty;
                    if (rackClassType[i].Contains("["))
                    {
                        // Splits "NAME[...]" into the upper-case name and the text inside the
                        // bracket, with the closing "]" trimmed.
                        tube_classType = MyString.GetSplit(0, rackClassType[i], "[").ToUpper().Trim();
                        tube_PosList = MyString.GetSplit(1, rackClassType[i], "[").TrimEnd(Convert.ToChar("]"));
                    }
                    else
                    {
                        tube_classType = rackClassType[i].ToUpper().Trim();
                    }

                    string targetClassType = targetTypes[t].ToUpper().Trim();

                    if (IsCompatible(tube_classType, targetClassType))
                    {
                        // A hyphen means an inclusive range: "TUBE[0-3]" adds 0, 1, 2 and 3,
                        // skipping duplicates. Other bracket text is read as comma-separated
                        // numbers, added as given.
                        if (tube_PosList.Contains("-"))
                        {
                            string[] posExtremes = tube_PosList.Split('-');
                            short posLo = 0;
                            short posHi = 0;
                            try
                            {
                                posLo = new eVal(posExtremes[0]).ToInt16();
                            }
                            catch (Exception e)
                            {
                                SysDebug.WriteException("IsType() Exception A:\n" + e.Message);
                                posLo = new eVal(posExtremes[0]).ToInt16();
                            }

                            try
                            {
                                posHi = new eVal(posExtremes[1]).ToInt16();
                            }
                            catch (Exception e)
                            {
                                SysDebug.WriteException("IsType() Exception B:\n" + e.Message);
                                posHi = new eVal(posExtremes[1]).ToInt16();
                            }

                            for (short j = posLo; j <= posHi; j++)
                            {
                                if (!compatiblePositions.Contains(j))
                                {
                                    compatiblePositions.Add(j);
                                }
                            }
                        }
                        else if (tube_PosList != string.Empty)
                        {
                            string[] specificPositions = tube_PosList.Split(',');

                            for (int k = 0; k < specificPositions.Length; k++)
                            {
                                short pos = 0;
                                try
                                {
                                    pos = new eVal(specificPositions[k]).ToInt16();
                                }
                                catch (Exception e)
                                {
                                    SysDebug.WriteException("IsType() Exception C:\n" + e.Message);
                                    pos = new eVal(specificPositions[k]).ToInt16();
                                }
                                compatiblePositions.Add(pos);
                            }
                        }

                        // i know, i know, this could have been condensed into one simple if-block...
                        // but only in concrete form, not abstract form... since it is entirly possible
                        // that a barcode could be placed in, say, a 60x1.5 before we get around to 
                        // setting it compatible. 

                        // let's get rid of the problem in general by using 2 parts of an if-block... message me 
                        // if you can't parse this:


                        // if this function has been called specific to the need of only one certain object in the rack 
                        if (objPos > -1)
                        {
                            // For one object, a match counts only when MyString.IsInRange finds
                            // objPos among the positions gathered so far. Example: Type
                            // "TUBE[0-11],BARCODE[0-5]", target "BARCODE" and objPos 3. TUBE fails
                            // the name test, BARCODE adds 0 to 5, and the call returns true when
                            // IsInRange finds 3 there.
                            if (MyString.IsInRange((short)objPos, compatiblePositions))
                            {
                                compatible = true;

                                if (hasMultipleTargetTypes)
                                {
                                    continue;
                                }
                                else
                                {
                                    break;
                                }
                            }
                        }
                        else  // simply if we're not interested in one certain object ... (objPos<0) 
                        {
                            // Without objPos, any name match is enough, including a piece with no
                            // bracket that adds no positions.
                            compatible = true;

                            if (!hasMultipleTargetTypes)
                                break;
                        }
                    }
                }

                // Leaves the outer loop after a hit only when there is a single target.
                if (compatible && !hasMultipleTargetTypes)
                {
                    break;
                }
            }

            // update the object.compatible field for each record. 
            if (UpdateObjects && rack != null && compatiblePositions.Count > 0)
            {
                // Objects are re-marked only when the call succeeded and gathered positions. List
                // index i is compared with those positions, so bracket numbers act as zero-based
                // object indices. Example: positions 0 to 3 on a six-object rack mark 0 to 3
                // compatible and 4 to 5 not. A match from an unbracketed piece leaves the flags as
                // they were.
                if (compatible)
                {
                    for (short i = 0; i < rack.Objects.Count; i++)
                    {
                        if (compatiblePositions.Contains(i))
                        {
                            rack.Objects[i].Compatible = true;
                        }
                        else
                        {
                            rack.Objects[i].Compatible = false;
                        }
                    }
                }
            }

            return compatible;
        }

        /// <summary>
        /// Negates IsType with UpdateObjects forced on, so the rack's object flags are updated by
        /// the negative test too.
        /// </summary>
        public bool IsNotType(string targetType, int objPos = -1, DbRack rack = null, int rackPos = -1)
        {
            return !this.IsType(targetType, objPos, rack, rackPos, true);
        }

        /// <summary>
        /// Returns the upper-case name of the first bracketed type piece whose range or list
        /// contains objPos, using the corrected type for rackPos. Unbracketed pieces never match,
        /// and no hit gives an empty string. Example: "TUBE[0-11],BARCODE[0-5]" with objPos 3 gives
        /// "TUBE", because TUBE comes first.
        /// </summary>
        public string ObjectTypeByPosition(int rackPos, int objPos)
        {
            string[] rackClassType = GetCorrectedType(rackPos).Split(',');
            string tube_classType = string.Empty;
            string tube_PosList = string.Empty;
            for (int i = 0; i < rackClassType.Length; i++)
            {
                tube_PosList = "";
                tube_classType = "";

                if (rackClassType[i].Contains("["))
                {
                    tube_classType = MyString.GetSplit(0, rackClassType[i], "[").ToUpper().Trim();
                    tube_PosList = MyString.GetSplit(1, rackClassType[i], "[").TrimEnd(Convert.ToChar("]"));

                    if (tube_PosList.Contains("-"))
                    {
                        string[] posExtremes = tube_PosList.Split('-');
                        short posLo = 0;
                        short posHi = 0;

                        try
                        {
                            posLo = new eVal(posExtremes[0]).ToInt16();
                        }
                        catch (Exception e)
                        {
                            SysDebug.WriteException("ObjectTypeByPosition() Exception A:\n" + e.Message);
                            posLo = new eVal(posExtremes[0]).ToInt16();
                        }

                        try
                        {
                            posHi = new eVal(posExtremes[1]).ToInt16();
                        }
                        catch (Exception e)
                        {
                            SysDebug.WriteException("ObjectTypeByPosition() Exception B:\n" + e.Message);
                            posHi = new eVal(posExtremes[1]).ToInt16();
                        }

                        for (short j = posLo; j <= posHi; j++)
                        {
                            if (j == objPos)
                            {
                                return tube_classType;
                            }
                        }
                    }
                    else if (tube_PosList != string.Empty)
                    {
                        string[] specificPositions = tube_PosList.Split(',');

                        for (int k = 0; k < specificPositions.Length; k++)
                        {
                            if (new eVal(specificPositions[k]).ToInt16() == objPos)
                            {
                                return tube_classType;
                            }
                        }
                    }
                }
            }
            return "";
        }

        /// <summary>
        /// Case-insensitive equality, or, with a trailing "*" on the target, a substring test.
        /// "TUB*" matches "TUBE" and also "XTUBE", since the stripped target may sit anywhere in
        /// rackType.
        /// </summary>
        public bool IsCompatible(string rackType, string targetType)
        {
            if (targetType.Trim().EndsWith("*") &&
                rackType.Trim().ToUpper().Contains(targetType.Trim().ToUpper().Replace("*", "")))
                return true;

            if (rackType.Trim().ToUpper() == targetType.Trim().ToUpper())
                return true;

            return false;
        }

        /// <summary>
        /// Filters a comma-separated requirement list. A "KEY:TYPE" piece contributes TYPE only
        /// when its trimmed upper-case KEY equals bsMatch as given, so bsMatch must already be
        /// upper case. Pieces without ":" are kept whole, spaces included. Example:
        /// "A:TUBE,PLATE,B:VIAL" with "A" gives ["TUBE", "PLATE"]. An empty input yields one empty
        /// string.
        /// </summary>
        public string[] GetRequiredRackType(string ReqRackType, string bsMatch)
        {
            string[] typeSplit = ReqRackType.Split(',');
            string[] typeSplit1 = null;
            string[] requiredList = new string[0];
            int j = -1;

            for (int i = 0; i < typeSplit.Length; i++)
            {

                if (typeSplit[i].Contains(":"))
                {
                    typeSplit1 = typeSplit[i].Split(':');

                    if (typeSplit1[0].Trim().ToUpper() == bsMatch)
                    {
                        j++;
                        // The result array grows by one for each kept piece, keeping the input
                        // order.
                        Array.Resize(ref requiredList, j + 1);
                        requiredList[j] = typeSplit1[1];
                    }
                }
                else
                {
                    j++;
                    Array.Resize(ref requiredList, j + 1);
                    requiredList[j] = typeSplit[i];
                }
            }
            return requiredList;
        }

        /// <summary>
        /// No rack is passed, so no object flags are touched.
        /// </summary>
        public bool IsRackFunction(string reqRackFunction)
        {
            return IsType(reqRackFunction, -1, null, -1, true);
        }
        #endregion================================================================ Functions

        #region=================================================================== Overrides
        public override string ToString()
        {
            return string.Format("RackClassID={0}, Description={1}", m_ClassID, m_description);
        }
        #endregion================================================================ Overrides

        #region================================================================== Specials
        public static DbRackClass Create()
        {
            return new DbRackClass();
        }

        /// <summary>
        /// Sets ClassID, Name and Description through their setters, so each raises its change
        /// notices; every other column keeps its field default.
        /// </summary>
        public static DbRackClass Create(
                                            string rackClassID
                                            , string name
                                            , string signature
                                            , string description)
        {
            return new DbRackClass
            {
                ClassID = rackClassID
                ,
                Name = name
                ,
                Description = description
            };
        }
        #endregion=============================================================== Specials

        /// <summary>
        /// Reads the icon from ImageFolderPath, not the daltaRaSpecialFolders.ImagesFolder that
        /// IconFullPath uses. Returns null when the file is missing, which includes an empty icon,
        /// since that path names the folder itself. Bitmap.FromFile keeps the file open until the
        /// image is disposed, so the caller owns the bitmap and should dispose it.
        /// </summary>
        public Bitmap GetBackground()
        {
            string p = Path.Combine(ImageFolderPath, m_icon);
            var fi = new FileInfo(p);
            if (!fi.Exists)
                return null;
            return (Bitmap)Bitmap.FromFile(p);
        }

        /// <summary>
        /// Maps "2 Pin" to RecommendedRpm and "4 Pin" to RecommendedRpm_7506, each counting as
        /// compatible when above 0. Any other text throws, and an empty string is named as such in
        /// the message.
        /// </summary>
        public bool IsCompatibleWithVortexType(string vortexType)
        {
            if (vortexType == "2 Pin")
                return this.RecommendedRpm > 0;
            else if (vortexType == "4 Pin")
                return this.RecommendedRpm_7506 > 0;
            else
                throw new Exception("DbRackClass->IsCompatibleWithVortexType() method was passed an invalid parameter:" + (vortexType.Length == 0 ? "EMPTY_STRING_PASSED" : vortexType));
        }
    }
}
