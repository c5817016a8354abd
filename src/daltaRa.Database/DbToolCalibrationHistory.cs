using System.Data.Linq.Mapping;
using System.Data.Linq;
using Newtonsoft.Json;


namespace daltaRa.Database
{
	/// <summary>
	/// Each row is one calibration of a tool. It links to the tool through ToolID and to a
	/// signature record through ID.
	/// </summary>
	[Table(Name = "ToolCalibrationHistory")]
	public class DbToolCalibrationHistory : DbEntityBase
	{   
		private int m_callibrationID;
		private string m_toolID;
		private long m_timeStamp;
		private string m_userName;
		private bool  m_Enable21CFRPart11;
		private string m_eSignatureID;
		private long m_calibrationExpiryDate;
		private float m_calibrationCorrectionFactor;
		private string m_calibrationTargetVolume;
        private string m_calibrationMeasuredVolume; 
        #region Constructors
		
		/// <summary>
		/// Creates a new <see cref="DbToolCalibrationHistory"/> object.
		/// </summary>
		public DbToolCalibrationHistory()
		{
		}
		
		#endregion
		
		#region Data bound properties
		/// <summary>
		/// Gets or sets the tool callibration ID.
		/// </summary>
		/// <value>The calibration unique id .</value>
		public const string PK_CALIBRATION_ID = "CalibrationID";
		/// <summary>
		/// The database assigns this value on insert, so it stays 0 until the row is submitted.
		/// PK_CALIBRATION_ID is used as the notification name and must match the property name.
		/// </summary>
		[Column(IsPrimaryKey = true, IsDbGenerated = true)]
		
		public int CalibrationID
		
		{
			get { return m_callibrationID; }

			set
			{
				// Changing is raised before the field is written and changed after it, so
				// listeners see the old value first and then the new one. Every setter in this
				// class keeps that order.
				OnPropertyChanging(PK_CALIBRATION_ID);
				m_callibrationID = value;
				RaisePropertyChanged(PK_CALIBRATION_ID);
			}
		}

        /// <summary>
        /// Gets or sets the tool  id.
        /// </summary>
        /// <value>The tool id.</value>
        [Column(DbType = "nvarchar(50)")]
        public string ToolID
        {
            get { return m_toolID; }

            set
            {
                OnPropertyChanging("ToolID");
                m_toolID = value;
                RaisePropertyChanged("ToolID");
            }
        }
		

		/// <summary>
		/// This keeps its default value, so Tool returns null until it is assigned or loaded
		/// through ToolID.
		/// </summary>
		private EntityRef<DbTool> m_tool;

		/// <summary>
		/// Gets or sets the tool of this calibration.
		/// </summary>
		/// <value>The tool of this calibration.</value>
		[JsonIgnore]
		[Association(Name = "FK_ToolCalibrationHistory_Tool", Storage = "m_tool", IsForeignKey = true, DeleteRule = "Cascade", ThisKey = "ToolID", OtherKey = "ToolID")]
		public DbTool Tool
		{
			// JSON carries only ToolID, not the related tool. The cascade rule means that deleting
			// the tool in the database removes its calibration rows.
			get { return m_tool.Entity; }
			set
			{
				OnPropertyChanging("Tool");
				m_tool.Entity = value;
				RaisePropertyChanged("Tool");
			}
		}



        /// <summary>
        /// Gets or sets the tool calibration time stamp.
        /// </summary>
        /// <value>The tool calibration time stamp .</value>
        [Column(DbType = "bigint")]
        public long TimeStamp
        {
            get { return m_timeStamp; }
            set
            {
                OnPropertyChanging("TimeStamp");
                m_timeStamp = value;
                RaisePropertyChanged("TimeStamp");
            }
        }
		
	    /// <summary>
        /// Gets or sets the tool calibration username.
        /// </summary>
        /// <value>The tool calibration username.</value>
        [Column(DbType = "nvarchar(100)")]
        public string UserName
        {
            get { return m_userName; }
            set
            {
                OnPropertyChanging("UserName");
                m_userName = value;
                RaisePropertyChanged("UserName");
            }
        }
		/// <summary>
        /// Gets or sets the tool calibration flag that shows if the use of electronic signatures and 
		/// audit trails have been enabled or not .
        /// </summary>
        /// <value>Specifies if Electronic Signature has been enabled or not .</value>
        [Column(DbType = "bit")]
        public bool Enable21CFRPart11
        {
            // This is false when it is never set.
            get { return m_Enable21CFRPart11; }

            set
            {
                OnPropertyChanging("Enable21CFRPart11");
                m_Enable21CFRPart11 = value;
                RaisePropertyChanged("Enable21CFRPart11");
            }
        }

		/// <summary>
        /// Gets or sets the Electronic Signature's unique id .
        /// </summary>
        /// <value>The Electronic Signature's unique id .</value>
        [Column(DbType = "nvarchar(20)")]
        public string ID
        {
            // This is the signature key. The ESignature association names it as ThisKey, and the
            // notifications use the literal "ID", so a rename must update both. Values longer than
            // 20 characters do not fit the column.
            get { return m_eSignatureID; }

            set
            {
                OnPropertyChanging("ID");
				m_eSignatureID = value;
                RaisePropertyChanged("ID");
            }
        }
		
		
		/// <summary>
		/// ESignature stays null until it is assigned or loaded through ID. Deleting the referenced
		/// signature cascades to these rows, as with Tool.
		/// </summary>
		private EntityRef<DbElectronicSignatures> m_eSignature;

		/// <summary>
		/// Gets or sets the Electronic Signatures entity related to this calibration.
		/// </summary>
		/// <value>The eSignatures of this calibration.</value>
		[JsonIgnore]
		[Association(Name = "FK_ToolCalibrationHistory_ESignature", Storage = "m_eSignature", IsForeignKey = true, DeleteRule = "Cascade", ThisKey = "ID", OtherKey = "ID")]
		public DbElectronicSignatures ESignature
		{
			get { return m_eSignature.Entity; }
			set
			{
				OnPropertyChanging("ESignature");
				m_eSignature.Entity = value;
				RaisePropertyChanged("ESignature");
			}
		}
		
		
		/// <summary>
        /// Gets or sets the tool calibration expiry date.
        /// </summary>
        /// <value>The Tool calibration expiry date.</value>
        [Column(DbType = "bigint")]
        public long CalibrationExpiryDate
        {
            get { return m_calibrationExpiryDate; }
            set
            {
                OnPropertyChanging("CalibrationExpiryDate");
                m_calibrationExpiryDate = value;
                RaisePropertyChanged("CalibrationExpiryDate");
            }
        }
		
		/// <summary>
        /// Gets or sets the tool calibration correction factor .
        /// </summary>
        /// <value>The tool calibration correction factor .</value>
        [Column(DbType = "nvarchar(200)")]
        public float CalibrationCorrectionFactor
        {
            get { return m_calibrationCorrectionFactor; }
            set
            {
                OnPropertyChanging("CalibrationCorrectionFactor");
                m_calibrationCorrectionFactor = value;
                RaisePropertyChanged("CalibrationCorrectionFactor");
            }
        }
		
		/// <summary>
        /// Gets or sets the Tool calibration Target Volume .
        /// </summary>
        /// <value>The Tool calibration Target Volume .</value>
        [Column(DbType = "nvarchar(200)")]
        public string CalibrationTargetVolume
        {
            // Volumes are stored as text of up to 200 characters, not as numbers.
            get { return m_calibrationTargetVolume; }

            set
            {
                OnPropertyChanging("CalibrationTargetVolume");
                m_calibrationTargetVolume = value;
                RaisePropertyChanged("CalibrationTargetVolume");
            }
        }
				
		 /// <summary>
        /// Gets or sets the Tool calibration Measured Volume .
        /// </summary>
        /// <value>The Tool calibration Measured Volume .</value>
        [Column(DbType = "nvarchar(200)")]
        public string CalibrationMeasuredVolume
        {
            get { return m_calibrationMeasuredVolume; }

            set
            {
                OnPropertyChanging("CalibrationMeasuredVolume");
                m_calibrationMeasuredVolume = value;
                RaisePropertyChanged("CalibrationMeasuredVolume");
            }
        }

        #endregion

    }

		

}
