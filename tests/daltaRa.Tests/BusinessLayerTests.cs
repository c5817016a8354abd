using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using daltaRa.ApplicationLayer.Export;
using daltaRa.ApplicationLayer.Import;
using daltaRa.ApplicationLayer.TargetedUpdates;
using daltaRa.ApplicationLayer.WorkflowReports;
using daltaRa.BusinessLayer;
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.BusinessLayer.Backup;
using daltaRa.BusinessLayer.Import;
using daltaRa.BusinessLayer.TargetedUpdates;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Database.WorkflowReports;
using Xunit;

namespace daltaRa.Tests
{
    /// <summary>
    /// Debug lines go to the audit trail database of the first AuditTrailsService made in the
    /// process (SysDebug.ReportAuditEventDebug), and a save that fails there is tried once more.
    /// A test that gives the program a new data folder unhooks it first, so that the
    /// next service hooks the new folder's database, and again when it deletes its folder.
    /// </summary>
    public static class DebugAudits
    {
        public static void Unhook()
        {
            typeof(SysDebug).GetField("ReportAuditEventDebug", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).SetValue(null, null);
            SysDebug.methodPointerAdded = false;
        }
    }

    /// <summary>
    /// The business layer's jobs on a data folder laid out from the shipped seed data, as the
    /// program opens it at start.
    /// </summary>
    [Collection("ProgramDataFolder")]
    public class BusinessLayerTests : IDisposable
    {
        public BusinessLayerTests()
        {
            DebugAudits.Unhook();
            daltaRaSpecialFolders.RootFolderOverride = Path.Combine(Path.GetTempPath(), "daltaRa.Tests." + Guid.NewGuid().ToString("N"));
            TasksDatabase.CopyFolder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProgramData"), daltaRaSpecialFolders.RootFolderOverride);
            daltaRaSpecialFolders.CheckFolderExists(daltaRaSpecialFolders.DatabaseFolder);
            daltaRaSpecialFolders.CheckFolderExists(daltaRaSpecialFolders.AuditTrailsDatabaseFolder);

            // As the program's start: the audit trail database and its descriptions, then the main
            // database.
            AuditTrailsData.OpenAuditTrailsDatabase();
            new ImportServiceAuditTrails().ImportAuditTrailDescriptions();
            Assert.True(SysData.OpenDatabase());
        }

        public void Dispose()
        {
            DebugAudits.Unhook();
            SysData.Dispose();
            SysData.debugService = new BusinessLayer.Debug.DebugService();
            AuditTrailsData.CleanUpAfterTesting();
            WFData.CleanUpAfterTesting();
            if (Environment.GetEnvironmentVariable("KEEP_TEST_DATA") == null) try { Directory.Delete(daltaRaSpecialFolders.RootFolderOverride, true); } catch (IOException) { }
        }

        [Fact]
        public void ImportAllFillsAnEmptyDatabaseFromTheShippedData()
        {
            new ImportController(new ImportService()).ImportAll(false);

            using (var uofw = new DbUnitOfWork())
            {
                int settingRows = File.ReadAllLines(Path.Combine(daltaRaSpecialFolders.SettingsFolder, "Settings.csv")).Length - 1;
                Assert.Equal(settingRows, uofw.Settings.Count());
                Assert.Equal("8-aA0", uofw.Settings.GetSingle("UPWFormat").Value);

                Assert.Equal(BusinessLayer.User.UserAccessLevelConstants.AccessLevel_Admin, uofw.UserRepository.GetSingle("Admin").AccessLevelID);
                Assert.Equal("Administrator", uofw.UserAccessLevels.GetSingleByID(uofw.UserRepository.GetSingle("Admin").AccessLevelID, false).AccessLevelTitle);
                Assert.NotNull(uofw.UserRepository.GetSingle("daltaRaSupport"));
                Assert.NotNull(uofw.UserRepository.GetSingle("DefaultUser"));
                Assert.True(uofw.UserAccessLevelPermissions.GetUserAccessLevelPermissionValue(2, EnumPermission.Edit_Settings.ToString()));
                Assert.False(uofw.UserAccessLevelPermissions.GetUserAccessLevelPermissionValue(1, EnumPermission.Edit_Settings.ToString()));

                DbToolClass syringe = uofw.ToolClasses.GetSingle("0050");
                Assert.Equal(1000, syringe.MaxVolume);
                Assert.Equal("50", syringe.GetParameterValue("DefaultAspirateFlowrate"));
                Assert.Equal(24, uofw.RackClasses.GetSingle("0010").Objects.Count);
                Assert.Equal(4, uofw.AccessoryClass.Count());
                Assert.Equal(45f, uofw.SubToolClasses.GetSingle("0800").SubToolLength);
                Assert.Equal("0050", uofw.Tools.GetSingle("#0050").ToolClassID);
                Assert.True(uofw.Workflows.ContainsByName("Example - Vial Rack"));
                Assert.Equal(Directory.GetFiles(daltaRaSpecialFolders.WorkflowsFolder, "*.xml").Length, uofw.Workflows.Count());
            }
        }

        [Fact]
        public void ANewerSettingWithDecimalLimitsIsImported()
        {
            new ImportController(new ImportService()).ImportAll(false);
            string[] lines = File.ReadAllLines(Path.Combine(daltaRaSpecialFolders.SettingsFolder, "Settings.csv"));
            for (int i = 0; i < lines.Length; i++)
                if (lines[i].StartsWith("Wash_Height,"))
                    lines[i] = "Wash_Height,Wash,Num,Height of the wash station.,200.5,0.5,Wash Height,100,mm,50,50,True,2";
            string file = Path.Combine(daltaRaSpecialFolders.OutputFolder, "Settings.csv");
            Directory.CreateDirectory(daltaRaSpecialFolders.OutputFolder);
            File.WriteAllLines(file, lines);

            new ImportService().ImportSettingsFromCSV(file);

            using (var uofw = new DbUnitOfWork())
                Assert.Equal("200.5", uofw.Settings.GetSingle("Wash_Height").High);
        }

        [Fact]
        public void AnAuditActionIsWrittenAndReadBackByItsDate()
        {
            var audits = new ApplicationLayer.AuditTrails.AuditTrailsController(new AuditTrailsService());
            audits.ReportAction(AuditAction.Navigate, "Main Menu", EnumAuditEventLabel.Menu_Navigation.ToString(), "Reports");
            // An action that is no AuditAction is stored as an error of the audit trail.
            audits.ReportAction("Wander", "Main Menu", EnumAuditEventLabel.Menu_Navigation.ToString(), "Reports");

            long today = DateTime.Today.ToUniversalTime().Ticks, tomorrow = DateTime.Today.AddDays(1).ToUniversalTime().Ticks;
            List<DbAuditTrails> read = audits.GetFilteredAudits(today, tomorrow).Where(a => a.ElectronicRecord == "Main Menu" || a.Action == "Wander").ToList();
            Assert.Equal(2, read.Count);
            Assert.Equal("Menu Navigation: Reports", read.Single(a => a.Action == AuditAction.Navigate).Description);
            Assert.Equal("Audit Trail", read.Single(a => a.Action == "Wander").ElectronicRecord);
            Assert.StartsWith("Error in reporting Audit Event", read.Single(a => a.Action == "Wander").Description);

            Assert.Empty(audits.GetFilteredAudits(DateTime.Today.AddDays(-1).ToUniversalTime().Ticks, today));
        }

        [Fact]
        public void AWorkflowReportExportsToCsvAndPdfFilesThatHoldItsEvents()
        {
            WFData.OpenDatabase("WFRunDataBase");
            var reports = new WorkflowReportsService();
            reports.AddWFReportEvent(new DbWorkflowReportEvent
            {
                TimeStamp = DateTime.UtcNow.Ticks, WorkflowRunId = "WFR0007", WorkflowStatus = "Running", WorkflowProcess = "Run",
                TaskGroupIndex = 1, TaskIndex = 2, TaskName = "Aliquot", TaskProcedure = "Aspirate", TaskProcedureAction = "Move",
                TaskProcedureActionElement = "Rack 1,Vial 3", WorkflowReportEventDetails = "Aspirated 250uL from vial 3"
            });
            reports.SaveWFReportEvents();

            // As the workflow report viewer exports a run.
            var controller = new WorkflowReportsController(new WorkflowReportsService());
            var export = new ExportController(new ExportService(false, ""));
            string folder = daltaRaSpecialFolders.OutputFolder;
            Directory.CreateDirectory(folder);
            string csv = Path.Combine(folder, "WFR0007.csv");
            export.ExportRecordsToCSV(controller.GetWorkflowReportEvents("WFR0007"), csv);
            export.WriteReportEventsToPDF("WFR0007", folder, "WFR0007.pdf");

            string[] lines = File.ReadAllLines(csv);
            Assert.Equal(2, lines.Length);
            Assert.Contains("TaskProcedureActionElement", lines[0]);
            Assert.Contains("Aspirated 250uL from vial 3", lines[1]);
            Assert.Contains("\"Rack 1,Vial 3\"", lines[1]);
            string pdf = PdfText(Path.Combine(folder, "WFR0007.pdf"));
            Assert.Contains("Aspirated 250uL from vial 3", pdf);
            Assert.Contains("(Workflow Report \\(WFR0007\\))", pdf);
            Assert.Equal("", ExportService.m_exceptionDetails);
        }

        [Fact]
        public void AnExportOfAllDatesWritesEveryAuditEvent()
        {
            WFData.OpenDatabase("WFRunDataBase");
            new AuditTrailsService().ReportAction(AuditAction.Navigate, "Main Menu", EnumAuditEventLabel.Menu_Navigation.ToString(), "Export");

            // As the Export page with All Dates chosen (its To date disabled) and only the audit trail.
            string folder = Path.Combine(daltaRaSpecialFolders.OutputFolder, "AllDates");
            var label = new System.Windows.Forms.Label();
            var progress = new System.Windows.Forms.ProgressBar();
            var from = new System.Windows.Forms.DateTimePicker();
            var to = new System.Windows.Forms.DateTimePicker { Enabled = false };
            var console = new System.Windows.Forms.TextBox();
            new ExportService(true, folder).Export(new[] { true, false, false }, ref label, ref progress, ref from, ref to, ref console);

            Assert.Contains(File.ReadAllLines(Path.Combine(folder, "AuditTrails.csv")), line => line.EndsWith("Menu Navigation: Export"));
            Assert.True(File.Exists(Path.Combine(folder, "AuditTrails.pdf")));
        }

        /// <summary>
        /// The text of a PDF's content streams, inflated.
        /// </summary>
        private static string PdfText(string file)
        {
            byte[] data = File.ReadAllBytes(file);
            string raw = Encoding.GetEncoding(28591).GetString(data);
            Assert.StartsWith("%PDF", raw);
            var text = new StringBuilder();
            for (int at = raw.IndexOf(">>stream\n"); at >= 0; at = raw.IndexOf(">>stream\n", at + 1))
            {
                int start = at + ">>stream\n".Length, end = raw.IndexOf("endstream", start);
                try
                {
                    using (var inflate = new DeflateStream(new MemoryStream(data, start + 2, end - start - 2), CompressionMode.Decompress))
                    using (var reader = new StreamReader(inflate, Encoding.GetEncoding(28591)))
                        text.Append(reader.ReadToEnd());
                }
                catch (InvalidDataException) { }
            }
            return text.ToString();
        }

        [Fact]
        public void ATargetedUpdateFileReplacesAToolClassAndAddsADefaultWorkflowOnlyWhenItsContentsPassTheCheck()
        {
            new ImportController(new ImportService()).ImportAll(false);
            Assert.True(HelpData.OpenHelpDatabase(true));
            string shipped = File.ReadAllText(Path.Combine(daltaRaSpecialFolders.ToolClassesFolder, "0050.tcls"));
            string newer = shipped.Replace("VERSION=1", "VERSION=2").Replace("MAXIMUMVOLUME=1000", "MAXIMUMVOLUME=2000");

            // A category folder holding a file of another kind fails the integrity check.
            string log = "";
            Assert.False(new TargetedUpdatesController(new TargetedUpdateService()).ExecuteTargetedUpdates(
                UpdateFile(("ToolClasses/0050.tcls", newer), ("ToolClasses/notes.txt", "x")), ref log));
            Assert.Contains("INTEGRITY CHECK DID NOT COMPLETE", log);
            using (var uofw = new DbUnitOfWork())
                Assert.Equal(1000, uofw.ToolClasses.GetSingle("0050").MaxVolume);

            // A default workflow goes in with its extension in either case (the program's exports write ".xml").
            string workflow = File.ReadAllText(Path.Combine(daltaRaSpecialFolders.WorkflowsFolder, "Example - Vial Rack.xml"));
            log = "";
            Assert.True(new TargetedUpdatesController(new TargetedUpdateService()).ExecuteTargetedUpdates(
                UpdateFile(("ToolClasses/0050.tcls", newer), ("DefaultWorkflows/Updated Vials.Xml", workflow), ("DefaultWorkflows/Lower Probe.xml", workflow)), ref log), log);
            Assert.Contains("Tool Classes updated successfully.", log);
            Assert.Contains("Default Workflows updated successfully.", log);
            using (var uofw = new DbUnitOfWork())
            {
                Assert.Equal(2000, uofw.ToolClasses.GetSingle("0050").MaxVolume);
                Assert.Equal("2", uofw.ToolClasses.GetSingle("0050").Version);
                Assert.True(uofw.Workflows.ContainsByName("Updated Vials"));
                Assert.True(uofw.Workflows.ContainsByName("Lower Probe"));
            }
        }

        /// <summary>
        /// An update file as the update creator packs it: one folder per category.
        /// </summary>
        private static string UpdateFile(params (string entry, string text)[] files)
        {
            string file = Path.Combine(daltaRaSpecialFolders.OutputFolder, Guid.NewGuid().ToString("N") + ".eupdate");
            Directory.CreateDirectory(daltaRaSpecialFolders.OutputFolder);
            using (ZipArchive zip = ZipFile.Open(file, ZipArchiveMode.Create))
                foreach (var (entry, text) in files)
                    using (var writer = new StreamWriter(zip.CreateEntry(entry).Open()))
                        writer.Write(text);
            return file;
        }

        [Fact]
        public void ABackupArchiveRestoresTheFilesItHolds()
        {
            new ImportController(new ImportService()).ImportAll(false);
            WFData.OpenDatabase("WFRunDataBase");
            BackupService.ShowMessage = (msg, buttons) => "OK";
            string workflowsFile = Path.Combine(daltaRaSpecialFolders.WorkflowsFolder, "Example - Vial Rack.xml");
            byte[] workflow = File.ReadAllBytes(workflowsFile);

            string backup = Path.Combine(Path.GetTempPath(), "daltaRa-BACKUP-" + Guid.NewGuid().ToString("N"));
            try
            {
                Assert.Equal("", new BackupService(null, true).CreateFullSystemBackup(backup, "", "1.0.0"));
                Assert.False(Directory.Exists(backup));

                // As the restore prepares the archive before the restore tool copies it back.
                Assert.Equal("", ExportService.ExtractFiles(backup + BackupService.EXTENSION, backup + "_UNZIPPED"));
                string data = Path.Combine(backup + "_UNZIPPED", "DATA");
                Assert.Equal(workflow, File.ReadAllBytes(Path.Combine(data, "Workflows", "Example - Vial Rack.xml")));
                Assert.True(File.Exists(Path.Combine(data, "Database", "daltaRa.sdf")));
                Assert.True(File.Exists(Path.Combine(backup + "_UNZIPPED", "DALTARA", "daltaRa.BusinessLayer.dll")));
                Assert.Contains("Copied: ", File.ReadAllText(Path.Combine(backup + "_UNZIPPED", "BACKUP_LOG.txt")));
                Assert.True(File.Exists(Path.Combine(backup + "_UNZIPPED", "EXPORT", "AuditTrails.csv")));
                Assert.True(File.Exists(Path.Combine(backup + "_UNZIPPED", "EXPORT", "Workflows", "Example - Vial Rack.xml")));
            }
            finally
            {
                BackupService.ShowMessage = null;
                File.Delete(backup + BackupService.EXTENSION);
                if (Directory.Exists(backup + "_UNZIPPED")) Directory.Delete(backup + "_UNZIPPED", true);
            }
        }
    }
}
