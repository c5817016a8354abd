/*
 * Applies a packaged update to the application's data folder in three stages that share no fields,
 * only the "Updates" folder on disk. One method empties that folder, copies the update file into
 * it as a zip archive and extracts it there. Another walks the extracted subfolders and checks
 * that each is a known category holding only files with that category's extension. One Execute
 * method per category then imports its subfolder when present and records an audit entry.
 * Extraction must come first: without the folder the check returns false and every Execute method
 * reports NotRequired.
 */
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.BusinessLayer.Import;
using daltaRa.Common;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Windows.Forms;
using System.Linq;

namespace daltaRa.BusinessLayer.TargetedUpdates
{
    public class TargetedUpdateService : ITargetedUpdateService
    {
        /// <summary>
        /// Created per instance. Every Execute method goes through importService except Help, which
        /// uses importHelpService, and each successful import is logged through auditTrailsService.
        /// </summary>
        ImportService importService = new ImportService();
        ImportServiceHelp importHelpService = new ImportServiceHelp();
        AuditTrailsService auditTrailsService = new AuditTrailsService();

        #region Update Categories
        /// <summary>
        /// Subfolder names the integrity check accepts; any other subfolder in the update folder
        /// fails it. List.Contains uses the default string comparer, so a folder name that differs
        /// only in case is rejected.
        /// </summary>
        static List<String> ALL_UPDATE_CATEGORIES = new List<string>
        {
            TargetedUpdateCategory.ToolClasses,
            TargetedUpdateCategory.RackClasses,
            TargetedUpdateCategory.Settings,
            TargetedUpdateCategory.DefaultWorkflows,
            TargetedUpdateCategory.SubToolClasses,
            TargetedUpdateCategory.UserAccessLevels,
            TargetedUpdateCategory.Help
        };

        /// <summary>
        /// Outcome of one category's update, carried back in UpdateStatusObject.Status.
        /// </summary>
        public enum UpdateStatus
        {
            Success = 0,
            /// <summary>
            /// Successfull shares the value 0 with Success, so the two compare equal and either
            /// name can be used.
            /// </summary>
            Successfull = Success,
            Failed = 1,
            /// <summary>
            /// Returned when the category's subfolder is absent, meaning the package carried
            /// nothing for it; no audit entry is written in that case.
            /// </summary>
            NotRequired = 2,
        }
        #endregion

        /// <summary>
        /// Expression-bodied, so the path is rebuilt from DataFolder on every access rather than
        /// fixed at type load.
        /// </summary>
        static String updateFolderPath => Path.Combine(daltaRaSpecialFolders.DataFolder, "Updates");

        /// <summary>
        /// The result is false if any top-level file in subDirectory has another extension; the
        /// loop does not stop early. The comparison ignores case, so ".Xml" also accepts "a.xml".
        /// An empty folder passes, and files in nested folders are never looked at because GetFiles
        /// is not recursive.
        /// </summary>
        private bool CheckUpdateIntegrity(string subDirectory, string fileExtension)
        {
            var integrityCheckSuccess = true;

            foreach ( var fileName in Directory.GetFiles(subDirectory))
            {
                if (!string.Equals(Path.GetExtension(fileName), fileExtension, StringComparison.OrdinalIgnoreCase)) integrityCheckSuccess = false;
            }
            return integrityCheckSuccess;
        }

        /// <summary>
        /// Imports the ToolClasses subfolder as a directory. Status is set before ReportAction, so
        /// an exception from the audit call still lands in the catch and turns the result into
        /// Failed. Any exception is swallowed without its details.
        /// </summary>
        public UpdateStatusObject ExecuteToolClassUpdates() 
        {
            var response = new UpdateStatusObject();
            try 
            {
                var toolClassUpdateDirectory = TargetedUpdateCategory.ToolClasses;
                // A missing subfolder is not an error: NotRequired is returned and nothing is
                // imported or audited.
                if (Directory.Exists(Path.Combine(updateFolderPath,toolClassUpdateDirectory)))
                {
                    var toolClassPath = Path.Combine(updateFolderPath, toolClassUpdateDirectory);
                    importService.ImportToolClasses(new DirectoryInfo(toolClassPath));
                     // if no file changes are done just return null
                    response.Status = UpdateStatus.Success;
                    response.ChangeSet = null; 
                    auditTrailsService.ReportAction("SoftwareUpdate", "Targeted Updates", EnumAuditEventLabel.MINOR_SOFTWARE_UPDATE.ToString(), new string[] { toolClassUpdateDirectory });
                    return response;
                }
                else 
                {
                    response.Status = UpdateStatus.NotRequired;
                    response.ChangeSet = null;
                    return response;
                }
            }
            catch
            {
                response.Status = UpdateStatus.Failed;
                response.ChangeSet = null;
                return response;
            }
        }

        /// <summary>
        /// Same flow as the tool-class update against the RackClasses subfolder, whose files must
        /// end in .rcls to pass the integrity check.
        /// </summary>
        public UpdateStatusObject ExecuteRackClassUpdates()
        {
            var response = new UpdateStatusObject();
            try
            {
                String rackClassUpdateDirectory = TargetedUpdateCategory.RackClasses;
                if (Directory.Exists(Path.Combine(updateFolderPath, rackClassUpdateDirectory)))
                {
                    var rackClassPath = Path.Combine(updateFolderPath, rackClassUpdateDirectory);
                    importService.ImportRackClasses(new DirectoryInfo(rackClassPath));
                    response.Status = UpdateStatus.Success;
                    response.ChangeSet = null; // if no file changes are done just return null
                    auditTrailsService.ReportAction("SoftwareUpdate", "Targeted Updates", EnumAuditEventLabel.MINOR_SOFTWARE_UPDATE.ToString(), new string[] { rackClassUpdateDirectory });
                    return response;
                }
                else
                {
                    response.Status = UpdateStatus.NotRequired;
                    response.ChangeSet = null;
                    return response;
                }
            }

            catch 
            {
                response.Status = UpdateStatus.Failed;
                response.ChangeSet = null;
                return response;
            }
        }

        /// <summary>
        /// Unlike most categories, this reads one fixed file, Settings.csv. The integrity check
        /// only tests extensions, so it does not guarantee that this file is present.
        /// </summary>
        public UpdateStatusObject ExecuteSettingsUpdates()
        {
            var response = new UpdateStatusObject();
            try
            {
                String settingsUpdateDirectory = TargetedUpdateCategory.Settings;
                if (Directory.Exists(Path.Combine(updateFolderPath, settingsUpdateDirectory)))
                {
                    // Update Settings
                    String settingsPath = Path.Combine(updateFolderPath, settingsUpdateDirectory);
                    importService.ImportSettingsFromCSV(Path.Combine(settingsPath, "Settings.csv"),false);

                    // Check for the setting that got changed
                    Tuple<string, DataTable> t = importService.CheckForSettingsChanges();

                    // A null tuple means there is nothing to show. Otherwise the DataTable is
                    // serialized to JSON and sent to the graphics layer as one string: Item1, then
                    // the literal OK, then the JSON, joined by commas. The JSON can contain commas
                    // of its own, so the string cannot be split on every comma.
                    if ( t != null)
                    {
                        var html = JsonConvert.SerializeObject(t.Item2);
                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.cmdDisplayUpdatedSettings, t.Item1 + ","+ "OK" + "," + html);
                    }

                    response.Status = UpdateStatus.Success;
                    response.ChangeSet = null; // if no file changes are done just return null
                    auditTrailsService.ReportAction("SoftwareUpdate", "Targeted Updates", EnumAuditEventLabel.MINOR_SOFTWARE_UPDATE.ToString(), new string[] { settingsUpdateDirectory });
                    return response;
                }
                else 
                {
                    response.Status = UpdateStatus.NotRequired;
                    response.ChangeSet = null;
                    return response;
                }
            }
            catch(Exception ex)
            {
                // Only this category writes the exception to the console; the other Execute
                // methods drop it.
                Console.WriteLine(ex);
                response.Status = UpdateStatus.Failed;
                response.ChangeSet = null;
                return response;
            }
        }

        /// <summary>
        /// Imports the DefaultWorkflows subfolder as a directory. The integrity check admits only
        /// files ending in .Xml there, compared without case.
        /// </summary>
        public UpdateStatusObject ExecuteDefaultWorkflowUpdates()
        {
            var response = new UpdateStatusObject();
            try 
            {
                String defaultWorkflowUpdateDirectory = TargetedUpdateCategory.DefaultWorkflows;
                if (Directory.Exists(Path.Combine(updateFolderPath, defaultWorkflowUpdateDirectory)))
                {
                    var defaultWorkflowUpdatePath = Path.Combine(updateFolderPath, defaultWorkflowUpdateDirectory);
                    importService.ImportDefaultWorkflows(new DirectoryInfo(defaultWorkflowUpdatePath));
                    response.Status = UpdateStatus.Success;
                    response.ChangeSet = null; // if no file changes are done just return null
                    auditTrailsService.ReportAction("SoftwareUpdate", "Targeted Updates", EnumAuditEventLabel.MINOR_SOFTWARE_UPDATE.ToString(), new string[] { defaultWorkflowUpdateDirectory });
                    return response;
                }
                else
                {
                    response.Status = UpdateStatus.NotRequired;
                    response.ChangeSet = null;
                    return response;
                }
            }
            catch
            {
                response.Status = UpdateStatus.Failed;
                response.ChangeSet = null;
                return response;
            }
        }

        /// <summary>
        /// Reads the fixed file SubToolClasses.csv from its subfolder, so other .csv files that
        /// pass the integrity check are not read here.
        /// </summary>
        public UpdateStatusObject ExecuteSubToolClassUpdates()
        {
            var response = new UpdateStatusObject();
            try 
            {
                var subToolClassUpdateDirectory = TargetedUpdateCategory.SubToolClasses;
                if (Directory.Exists(Path.Combine(updateFolderPath, subToolClassUpdateDirectory)))
                {
                    var subToolClassUpdatePath = Path.Combine(updateFolderPath, subToolClassUpdateDirectory);
                    importService.ImportSubToolClassesFromCSV(Path.Combine(subToolClassUpdatePath, "SubToolClasses.csv"));
                    response.Status = UpdateStatus.Success;
                    response.ChangeSet = null; // if no file changes are done just return null
                    auditTrailsService.ReportAction("SoftwareUpdate", "Targeted Updates", EnumAuditEventLabel.MINOR_SOFTWARE_UPDATE.ToString(), new string[] { subToolClassUpdateDirectory });
                    return response;
                }
                else
                {
                    response.Status = UpdateStatus.NotRequired;
                    response.ChangeSet = null;
                    return response;
                }
            }
            catch 
            {
                response.Status = UpdateStatus.Failed;
                response.ChangeSet = null;
                return response;
            }
            
        }

        /// <summary>
        /// Passes the folder path as a plain string, where the class imports pass a DirectoryInfo.
        /// </summary>
        public UpdateStatusObject ExecuteUserAccessLevelUpdates()
        {
            var response = new UpdateStatusObject();
            try
            {
                var userAccessLevelUpdateDirectory = TargetedUpdateCategory.UserAccessLevels;
                if (Directory.Exists(Path.Combine(updateFolderPath, userAccessLevelUpdateDirectory)))
                {
                    var userAccessLevelUpdatePath = Path.Combine(updateFolderPath, userAccessLevelUpdateDirectory);
                    importService.ImportUserAccessLevels(userAccessLevelUpdatePath);
                    response.Status = UpdateStatus.Success;
                    response.ChangeSet = null; // if no file changes are done just return null
                    auditTrailsService.ReportAction("SoftwareUpdate", "Targeted Updates", EnumAuditEventLabel.MINOR_SOFTWARE_UPDATE.ToString(), new string[] { userAccessLevelUpdateDirectory });
                    return response;
                }
                else 
                {
                    response.Status = UpdateStatus.NotRequired;
                    response.ChangeSet = null;
                    return response;
                }
            }
            catch 
            {
                response.Status = UpdateStatus.Failed;
                response.ChangeSet = null;
                return response;
            }
        }

        /// <summary>
        /// Help content goes through importHelpService instead of importService. Its folder must
        /// hold only .rtf files to pass the integrity check.
        /// </summary>
        public UpdateStatusObject ExecuteHelpUpdates()
        {
            var response = new UpdateStatusObject();
            try 
            {
                var helpUpdateDirectory = TargetedUpdateCategory.Help;
                if (Directory.Exists(Path.Combine(updateFolderPath, helpUpdateDirectory)))
                {   
                    var helpUpdatePath = Path.Combine(updateFolderPath, helpUpdateDirectory);
                    importHelpService.ImportHelp( new DirectoryInfo(helpUpdatePath));
                    response.Status = UpdateStatus.Success;
                    response.ChangeSet = null; // if no file changes are done just return null
                    auditTrailsService.ReportAction("SoftwareUpdate", "Targeted Updates", EnumAuditEventLabel.MINOR_SOFTWARE_UPDATE.ToString(), new string[] { helpUpdateDirectory });
                    return response;
                }
                else
                {
                    response.Status = UpdateStatus.NotRequired;
                    response.ChangeSet = null;
                    return response;
                }
            }
            catch
            {
                response.Status = UpdateStatus.Failed;
                response.ChangeSet = null;
                return response;
            }
        }


        /// <summary>
        /// Resets the update folder and copies the file at updateFilePath into it as a .zip named
        /// after the part of its file name before the first dot, then extracts the archive beside
        /// the copy. For "pkg.v2.upd" the copy is "pkg.zip"; a name without a dot, "pkg", also
        /// becomes "pkg.zip". Returns true on success and false on an exception. If
        /// CommonMethods.GetExtraInfoForPathErrors yields text for the exception message, a new
        /// exception carrying both texts is thrown instead.
        /// </summary>
        public bool HousekeepingDecryptingAndExtractingUpdateFile(string updateFilePath)
        {
            bool response = true;

            string updateFileName = Path.GetFileName(updateFilePath);
            string[] fileNameSplit = updateFileName.Split('.');
            string encryptedUpdateFile = fileNameSplit[0] + ".zip";

            string encrypedUpdateFilePath = updateFolderPath;

            try
            {

                if (!Directory.Exists(encrypedUpdateFilePath))
                {
                    Directory.CreateDirectory(encrypedUpdateFilePath);
                }
                else
                {
                    //Clear the folder because there could be an old update file which was not handled 
                    
                    Directory.Delete(encrypedUpdateFilePath, true);
                    // Recreating the folder also removes files from an earlier extraction;
                    // ZipFile.ExtractToDirectory throws rather than overwrite an existing file.
                    Directory.CreateDirectory(encrypedUpdateFilePath);
                }

                // Copy update file into the updates folder
                System.IO.File.Copy(updateFilePath, Path.Combine(encrypedUpdateFilePath, encryptedUpdateFile), true);
                System.Threading.Thread.Sleep(1000); // copy might not be finished even before control reaches below line

                // Unzip the file into the same folder.
                ZipFile.ExtractToDirectory(Path.Combine(encrypedUpdateFilePath, encryptedUpdateFile), encrypedUpdateFilePath);
                System.Threading.Thread.Sleep(1000); // extraction might not be finished before below line
            }
            catch (Exception e)
            {
                Form form1 = new Form();

                String pathErrors = CommonMethods.GetExtraInfoForPathErrors(e.Message);
                // Path-related messages get extra text and are rethrown; any other exception only
                // makes the method return false.
                if ( pathErrors.Length > 0 )
                {
                    throw new Exception(e.Message + Environment.NewLine + pathErrors);
                }
                response = false;
            }

            return response;
        }

        /// <summary>
        /// Returns true only if the update folder exists and every subfolder in it is a known
        /// category whose top-level files all carry that category's extension. Loose files in the
        /// folder itself, including the copied .zip, are ignored because only subfolders are
        /// walked. An existing folder with no subfolders passes.
        /// </summary>
        public bool PerformIntegrityCheckOnUpdateFile()
        {
            bool response = true;

            var unecryptedUpdateFolderPath = updateFolderPath;

            if (Directory.Exists(unecryptedUpdateFolderPath))
            {
                var subDirectories = Directory.GetDirectories(unecryptedUpdateFolderPath);

                foreach (var subDirectory in subDirectories)
                {
                    var subDirectoryName = Path.GetFileName(subDirectory);
                    if (ALL_UPDATE_CATEGORIES.Contains(subDirectoryName))
                    {
                        // response is ANDed, so one failing category keeps the result false for
                        // the rest of the loop. Settings, SubToolClasses and UserAccessLevels all
                        // expect .csv.
                        switch (Path.GetFileName(subDirectory))
                        {
                            case TargetedUpdateCategory.ToolClasses:
                                response &= CheckUpdateIntegrity(subDirectory, ".tcls");
                                break;

                            case TargetedUpdateCategory.RackClasses:
                                response &= CheckUpdateIntegrity(subDirectory, ".rcls");
                                break;

                            case TargetedUpdateCategory.Settings:
                                response &= CheckUpdateIntegrity(subDirectory, ".csv");
                                break;

                            case TargetedUpdateCategory.DefaultWorkflows:
                                response &= CheckUpdateIntegrity(subDirectory, ".Xml");
                                break;

                            case TargetedUpdateCategory.SubToolClasses:
                                response &= CheckUpdateIntegrity(subDirectory, ".csv");
                                break;

                            case TargetedUpdateCategory.UserAccessLevels:
                                response &= CheckUpdateIntegrity(subDirectory, ".csv");
                                break;

                            case TargetedUpdateCategory.Help:
                                response &= CheckUpdateIntegrity(subDirectory, ".rtf");
                                break;

                            default:
                                break;
                        }
                    }
                    else
                    {
                        // An unrecognised subfolder name fails the whole package, even if every
                        // known category passes.
                        response = false;
                    }
                }
            }
            else
            {
                // No update folder means extraction never ran or its folder was removed.
                response = false;
            }
            return response;
        }
    }

    /// <summary>
    /// Returned by each Execute method. Every path in TargetedUpdateService leaves ChangeSet null,
    /// so callers get only Status from it.
    /// </summary>
    public class UpdateStatusObject
    {
        public TargetedUpdateService.UpdateStatus Status { get; set; }
        public List<ValueUpdatedSetting> ChangeSet { get; set; }
    }
}
