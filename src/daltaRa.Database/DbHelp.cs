using System;
using System.Data.Linq.Mapping;
using Newtonsoft.Json;
using System.Data.Linq;
using System.Runtime.CompilerServices;

namespace daltaRa.Database
{
	/// <summary>
	/// Represents a help entity which is stored in the database.
	/// </summary>
	[Table(Name = "Help")]
	public class DbHelp : DbEntityBase
	{
		#region Member variables

		/// <summary>
		/// This string is passed as the property name in change notifications, so it must stay
		/// equal to the HelpKey property name.
		/// </summary>
		public const string PK_HELPKEY = "HelpKey";

		private string m_helpKey = string.Empty;
		private byte[] m_helpData;
		private string m_version = string.Empty;
		static string s_activeHelp;
		#endregion

		#region Constructors

		/// <summary>
		/// Creates a new <see cref="DbHelp"/> object.
		/// </summary>
		public DbHelp()
		{
		}

		#endregion

		#region Data bound properties

		/// <summary>
		/// Gets or sets the help id.
		/// </summary>
		/// <value>The help id.</value>
		[Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = "nvarchar(200)")]
		public string HelpKey
		{
			get { return m_helpKey; }

			set
			{
				OnPropertyChanging(PK_HELPKEY);
				m_helpKey = value;
				RaisePropertyChanged(PK_HELPKEY);
			}
		}

		/// <summary>
		/// Gets or sets the help data.
		/// </summary>
		/// <value>The help data.</value>
		[Newtonsoft.Json.JsonIgnore]
		[Column(DbType = "image", UpdateCheck = UpdateCheck.Never, CanBeNull = true)]
		public byte[] HelpData
		{
			// This blob is left out of JSON and out of update conflict checks, because an image
			// column cannot be compared when an update runs. A changed blob therefore never raises
			// a conflict.
			get { return m_helpData; }
			set
			{
				OnPropertyChanging("HelpData");
				m_helpData = value;
				RaisePropertyChanged("HelpData");
			}
		}

		/// <summary>
		/// Gets or sets the help version.
		/// </summary>
		/// <value>The help version.</value>
		[Column]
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
		/// stores the current help id 
		/// </summary>
		public static string ActiveHelp
		{
			// This is static and not a mapped column, so all instances share it and it is never
			// stored. Synchronized on static accessors locks on the type, so get and set serialize
			// across threads.
			[MethodImpl(MethodImplOptions.Synchronized)]
			get { return s_activeHelp; }

			[MethodImpl(MethodImplOptions.Synchronized)]
			set { s_activeHelp = value; }
		}

		#endregion
	}
}
