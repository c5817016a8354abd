/*
 * Syncs the audit trail description table with a CSV file kept in the audit trail descriptions
 * folder. ImportAuditTrailDescriptions decides whether a sync is needed and handles a locked file.
 * ImportAuditTrails reads the rows through DbAuditTrailDescriptionMap and inserts new labels,
 * replaces rows whose CSV version is higher, and deletes database rows whose label is absent from
 * the CSV. AddAuditDescriptionToDB uses UpdateRequired_AuditDescription to pick insert or replace.
 * A single unit of work is shared by all of these and released by Dispose, so the import can run
 * only once per instance.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Collections.Generic;
using System.Globalization;
using daltaRa.Database;
using CsvHelper;
using daltaRa.BusinessLayer.Debug;
using daltaRa.Common;
using daltaRa.BusinessLayer.AuditTrails;


namespace daltaRa.BusinessLayer.Import
{
    public class ImportServiceAuditTrails : IImportServiceAuditTrails, IDisposable
    {
        public DbUnitOfWorkAuditTrails _unitOfWorkAuditTrails;
        private readonly DebugService debugService = new DebugService();
        private readonly AuditTrailsService auditTrailsService = new AuditTrailsService();

        /// <summary>
        /// Selects which existence checks UpdateRequired_AuditDescription applies.
        /// </summary>
        public enum CheckUpdate
        {
            New,            // New - eg file does not exist, can be imported
            NewRev,         // Newer revision - can be imported
            LatestRev,      // Latest revison - import
            New_Or_NewRev,      // New or newer revision - can be imported
            New_Or_LatestRev,   // New or Latest revison - import   
        };

        public ImportServiceAuditTrails()
        {
            _unitOfWorkAuditTrails = new DbUnitOfWorkAuditTrails();
        }

        public void ImportAuditTrailDescriptions()
        {
            // Runs only on an empty table or after an update install, so a normal start does not
            // reread the CSV.
            if (_unitOfWorkAuditTrails.AuditTrailDescriptions.Count() == 0 || SystemInfo.UPDATE_PERFORMED_NOT_CLEAN_INSTALL == true)
            {
                string path = Path.Combine(daltaRaSpecialFolders.AuditTrailDescriptionsFolder, "AuditEventActionList.csv");

                try
                {
                    ImportAuditTrails(path);
                    auditTrailsService.ReportAction("Import Record", "Audit Trail Descriptions", EnumAuditEventLabel.AUDITDESCRIPTIONS_IMPORT.ToString());
                    Dispose();
                }
                catch (Exception ex)
                {
                    // A locked file is detected from the exception text. The user is asked to
                    // close it, and the method calls itself, which repeats until the file can be
                    // opened. Any other error is only logged.
                    if (ex.Message.Contains("The process cannot access the file ") || ex.Message.Contains(" because it is being used by another process."))
                    {
                        MessageBox.Show($"The software cannot continue to run since the '{path}' file is open. \nPlease close this file and click 'OK' to continue.", "AuditTrailDescriptions.csv file open", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        ImportAuditTrailDescriptions();
                    }
                    else
                    {
                        debugService.WriteDebugError(ex);
                    }
                }
            }
        }

        /// <summary>
        /// Rows from the CSV, compared with the database by Label. The database list starts as
        /// every stored row, and each label seen in the CSV is struck off it. Whatever is left
        /// after the loop is deleted. Example: database holds A, B, C and the CSV holds A, C, D. A
        /// and C are checked for newer versions, D is inserted, and B is deleted.
        /// </summary>
        internal void ImportAuditTrails(string auditTrailDescriptionsPath)
        {
            // Get List of entities in the database
            List<DbAuditTrailDescription> auditTrailDatabase = new List<DbAuditTrailDescription>();

            using (StreamReader csv = new StreamReader(auditTrailDescriptionsPath))
            {
                using (CsvReader csvRead = new CsvReader(csv))
                {
                    csvRead.Configuration.RegisterClassMap<DbAuditTrailDescriptionMap>();

                    List<DbAuditTrailDescription> auditTrailDescriptionListCSV = csvRead.GetRecords<DbAuditTrailDescription>().ToList();
                    auditTrailDatabase = (List<DbAuditTrailDescription>)_unitOfWorkAuditTrails.AuditTrailDescriptions.GetAll();

                    if (auditTrailDescriptionListCSV != null)
                    {
                        foreach (DbAuditTrailDescription auditTrailDescriptionFromCsv in auditTrailDescriptionListCSV)
                        {
                            // Rows with an empty Label are skipped and so never strike a database
                            // row off the delete list.
                            if (auditTrailDescriptionFromCsv.Label != "")
                            {
                                if (_unitOfWorkAuditTrails.AuditTrailDescriptions.Contains(auditTrailDescriptionFromCsv.Label))
                                {
                                    // An existing label is rewritten only when the CSV version is
                                    // strictly higher. An equal or lower version leaves the stored
                                    // row as it is.
                                    if (CompareVersions(auditTrailDescriptionFromCsv.Version, _unitOfWorkAuditTrails.AuditTrailDescriptions.GetSingle(auditTrailDescriptionFromCsv.Label).Version) > 0)
                                    {
                                        AddAuditDescriptionToDB(auditTrailDescriptionFromCsv);
                                    }
                                }
                                else
                                {
                                    AddAuditDescriptionToDB(auditTrailDescriptionFromCsv);
                                }
                                // Find returns null when the label was just inserted, and removing
                                // null from the list changes nothing.
                                DbAuditTrailDescription removedAudit = auditTrailDatabase.Find(obj => obj.Label == auditTrailDescriptionFromCsv.Label);
                                auditTrailDatabase.Remove(removedAudit);
                            }
                        }

                        //Delete records not found in CSV file
                        foreach (DbAuditTrailDescription item in auditTrailDatabase)
                        {
                            _unitOfWorkAuditTrails.AuditTrailDescriptions.Delete(item);
                            _unitOfWorkAuditTrails.AuditTrailDescriptions.SaveChanges();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Inserts when the label is not stored yet. Otherwise it deletes the stored row and adds
        /// the CSV entity in its place, saving after each step so the delete is committed before
        /// the add.
        /// </summary>
        private void AddAuditDescriptionToDB(DbAuditTrailDescription entity)
        {
            if (UpdateRequired_AuditDescription(entity, CheckUpdate.New))
            {
                _unitOfWorkAuditTrails.AuditTrailDescriptions.Add(entity);
                _unitOfWorkAuditTrails.AuditTrailDescriptions.SaveChanges();
            }
            else if (UpdateRequired_AuditDescription(entity, CheckUpdate.LatestRev))
            {
                DbAuditTrailDescription auditTrailDescription = _unitOfWorkAuditTrails.AuditTrailDescriptions.GetSingle(entity.Label);
                _unitOfWorkAuditTrails.AuditTrailDescriptions.Delete(auditTrailDescription);
                _unitOfWorkAuditTrails.AuditTrailDescriptions.SaveChanges();
                _unitOfWorkAuditTrails.AuditTrailDescriptions.Add(entity);
                _unitOfWorkAuditTrails.AuditTrailDescriptions.SaveChanges();
            }
        }

        /// <summary>
        /// Compares dot-separated numeric versions part by part, treating missing parts as 0. For
        /// example, "1.2" against "1.10" compares 2 with 10 and returns a negative value, while
        /// "1.0" against "1" returns 0. A part that is not an integer makes int.Parse throw.
        /// </summary>
        private static int CompareVersions(string a, string b)
        {
            string[] pa = a.Split('.');
            string[] pb = b.Split('.');
            for (int i = 0; i < Math.Max(pa.Length, pb.Length); i++)
            {
                int x = i < pa.Length ? int.Parse(pa[i], CultureInfo.InvariantCulture) : 0;
                int y = i < pb.Length ? int.Parse(pb[i], CultureInfo.InvariantCulture) : 0;
                if (x != y)
                    return x.CompareTo(y);
            }
            return 0;
        }

        /// <summary>
        /// An empty label always counts as needing an update. The New variants return true when the
        /// label is absent. NewRev and LatestRev both return true whenever a stored row exists, and
        /// neither compares versions here. That comparison is left to the caller.
        /// </summary>
        public bool UpdateRequired_AuditDescription(DbAuditTrailDescription entity, CheckUpdate check)
        {
            if (entity.Label == string.Empty)
            {
                return true;
            }

            switch (check)
            {
                case CheckUpdate.New:
                case CheckUpdate.New_Or_NewRev:
                case CheckUpdate.New_Or_LatestRev:
                    if (!_unitOfWorkAuditTrails.AuditTrailDescriptions.Contains(entity.Label))
                        return true;
                    break;
            }

            if (check == CheckUpdate.NewRev || check == CheckUpdate.New_Or_NewRev)
            {
                var e = _unitOfWorkAuditTrails.AuditTrailDescriptions.GetSingle(entity.Label);
                if (e != null)
                {
                    return true;
                }
            }

            if (check == CheckUpdate.LatestRev || check == CheckUpdate.New_Or_LatestRev)
            {
                var e = _unitOfWorkAuditTrails.AuditTrailDescriptions.GetSingle(entity.Label);
                if (e != null)
                    return true;
            }
            return false;
        }

        #region IDisposable Members
        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Nulling the unit of work makes a second Dispose a no-op.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_unitOfWorkAuditTrails != null) { _unitOfWorkAuditTrails.Dispose(); _unitOfWorkAuditTrails = null; }
            }
        }
        #endregion
    }
}
