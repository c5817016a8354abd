/*
 * LINQ to SQL entity for the AuditTrailDescriptions table, keyed by Label, with nullable text
 * columns for the description, electronic record, action, sub-action, arguments and version. Each
 * setter raises change notifications around its assignment. DbAuditTrailDescriptionReporsitory
 * looks rows up by Label.
 */
using System;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.ComponentModel;

namespace daltaRa.Database
{
    [Table(Name = "AuditTrailDescriptions")]
    public class DbAuditTrailDescription : DbEntityBase
    {
        public DbAuditTrailDescription()
        {
        }


        /// <summary>
        /// The caller must supply a unique Label, because the key is not database-generated and is
        /// limited to 200 characters.
        /// </summary>
        string m_label = "";
        [Column (IsPrimaryKey = true, IsDbGenerated = false, CanBeNull =false, DbType = "nvarchar(200)")]
        public string Label
        {
            get { return m_label; }
            set
            {
                OnPropertyChanging("Label");
                m_label = value;
                RaisePropertyChanged("Label");
            }
        }

        /// <summary>
        /// Every string field starts as "" rather than null, so a new row writes empty text into
        /// these nullable columns unless a value is set.
        /// </summary>
        string m_description = "";
        [Column(DbType = "nvarchar(1000)", CanBeNull = true)]
        public string Description
        {
            get { return m_description; }
            set
            {
                OnPropertyChanging("Description");
                m_description = value;
                RaisePropertyChanged("Description");
            }
        }

        string m_electronicRecord = "";
        [Column(DbType = "nvarchar(500)", CanBeNull = true)]
        public string ElectronicRecord
        {
            get { return m_electronicRecord; }
            set
            {
                OnPropertyChanging("ElectronicRecord");
                m_electronicRecord = value;
                RaisePropertyChanged("ElectronicRecord");
            }
        }

        string m_auditAction = "";
        [Column(DbType = "nvarchar(500)", CanBeNull = true)]
        public string AuditAction
        {
            get { return m_auditAction; }
            set
            {
                OnPropertyChanging("AuditAction");
                m_auditAction = value;
                RaisePropertyChanged("AuditAction");
            }
        }

        string m_auditSubAction = "";
        [Column(DbType = "nvarchar(500)", CanBeNull = true)]
        public string AuditSubAction
        {
            get { return m_auditSubAction; }
            set
            {
                OnPropertyChanging("AuditSubAction");
                m_auditSubAction = value;
                RaisePropertyChanged("AuditSubAction");
            }
        }


        /// <summary>
        /// Arguments and Description share the largest width, 1000 characters. The other text
        /// columns allow 500, and Version allows 50.
        /// </summary>
        string m_arguments = "";
        [Column(DbType = "nvarchar(1000)", CanBeNull=true)]
        public string Arguments
        {
            get { return m_arguments; }
            set
            {
                OnPropertyChanging("Arguments");
                m_arguments = value;
                RaisePropertyChanged("Arguments");
            }
        }

        string m_version = "";
        [Column(DbType = "nvarchar(50)", CanBeNull = true)]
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
    }
}
