using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using daltaRa.BusinessLayer.TargetedUpdates;
using Xunit;

namespace daltaRa.Tests
{
    /// <summary>
    /// The three tools beside the program, each driven through its own handlers under xvfb: 030 Update
    /// Creator, 028 Debug Packager and 029 Restore. With the other tests that show forms, as Mono's
    /// forms on two test threads at once can stop each other's message loops.
    /// </summary>
    [Collection("ProgramDataFolder")]
    public class ToolsTests : IDisposable
    {
        private readonly string m_root = Path.Combine(Path.GetTempPath(), "daltaRa.Tests." + Guid.NewGuid().ToString("N"));

        public ToolsTests()
        {
            Directory.CreateDirectory(m_root);
        }

        public void Dispose()
        {
            try { Directory.Delete(m_root, true); } catch (IOException) { }
        }

        private string Write(string path, string text)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        private static object Call(object target, string method, params object[] args)
        {
            return target.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(target, args);
        }

        private static FieldInfo Field(object target, string name)
        {
            return target.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic);
        }

        /// <summary>
        /// Runs the action while a timer closes the message boxes it shows (Mono's MessageBox is a form),
        /// adding their texts to shown when given.
        /// </summary>
        private static T ClosingMessageBoxes<T>(Func<T> action, List<string> shown = null)
        {
            using (var timer = new Timer { Interval = 100 })
            {
                timer.Tick += (s, e) =>
                {
                    foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                    {
                        shown?.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(box));
                        box.Close();
                    }
                };
                timer.Start();
                return action();
            }
        }

        [Fact]
        public void UpdateCreatorPacksExactlyTheSelectedFilesByCategory()
        {
            obnoTor.Form1.updateFolderLocation = Path.Combine(m_root, "daltaRaUpdates");
            obnoTor.Form1.updateFilePath = Path.Combine(obnoTor.Form1.updateFolderLocation, "daltaRaUpdate");
            obnoTor.Form1.updateFileDestination = Path.Combine(m_root, "daltaRaUpdate");
            try
            {
                using (var form = new obnoTor.Form1())
                {
                    // Left by an earlier Create Update: a staged file since deleted from the list, and its update file.
                    Write(Path.Combine(obnoTor.Form1.updateFolderLocation, "RackClasses", "Old.rcls"), "old");
                    Write(obnoTor.Form1.updateFilePath + ".eupdate", "old");
                    // As Select Files adds them, per category.
                    obnoTor.Form1.UPDATE_RACK_CLASS_FILES.Add(Write(Path.Combine(m_root, "seeds", "96 Well.rcls"), "rack"));
                    obnoTor.Form1.UPDATE_TOOL_CLASS_FILES.Add(Write(Path.Combine(m_root, "seeds", "Probe.tcls"), "tool"));
                    obnoTor.Form1.UPDATE_SETTINGS_FILES.Add(Write(Path.Combine(m_root, "seeds", "Settings.csv"), "Name,Value"));

                    ClosingMessageBoxes(() => Call(form, "buttonCreateUpdate_Click", null, EventArgs.Empty));
                }

                // The archive the targeted-update import (004) unpacks into its category folders.
                using (var update = ZipFile.OpenRead(obnoTor.Form1.updateFilePath + ".eupdate"))
                {
                    Assert.Equal(
                        new[] { TargetedUpdateCategory.RackClasses + "/96 Well.rcls", TargetedUpdateCategory.Settings + "/Settings.csv", TargetedUpdateCategory.ToolClasses + "/Probe.tcls" },
                        update.Entries.Select(e => e.FullName.Replace('\\', '/')).OrderBy(n => n, StringComparer.Ordinal));
                    using (var reader = new StreamReader(update.GetEntry(update.Entries.Single(e => e.Name == "Probe.tcls").FullName).Open()))
                        Assert.Equal("tool", reader.ReadToEnd());
                }
            }
            finally
            {
                obnoTor.Form1.UPDATE_RACK_CLASS_FILES.Clear();
                obnoTor.Form1.UPDATE_TOOL_CLASS_FILES.Clear();
                obnoTor.Form1.UPDATE_SETTINGS_FILES.Clear();
            }
        }

        [Fact]
        public void UpdateCreatorReportsAnArchiveItCouldNotMakeInsteadOfCompletion()
        {
            obnoTor.Form1.updateFolderLocation = Path.Combine(m_root, "daltaRaUpdates");
            obnoTor.Form1.updateFilePath = Path.Combine(obnoTor.Form1.updateFolderLocation, "daltaRaUpdate");
            obnoTor.Form1.updateFileDestination = Path.Combine(m_root, "daltaRaUpdate");
            try
            {
                var shown = new List<string>();
                using (var form = new obnoTor.Form1())
                {
                    // The archive of an earlier Create Update that stopped before moving it.
                    Write(obnoTor.Form1.updateFileDestination + ".zip", "old");
                    obnoTor.Form1.UPDATE_RACK_CLASS_FILES.Add(Write(Path.Combine(m_root, "seeds", "96 Well.rcls"), "rack"));

                    ClosingMessageBoxes(() => Call(form, "buttonCreateUpdate_Click", null, EventArgs.Empty), shown);
                }

                Assert.False(File.Exists(obnoTor.Form1.updateFilePath + ".eupdate"));
                Assert.Contains(shown, m => m.StartsWith("An error occurred while creating the update file"));
                Assert.DoesNotContain(shown, m => m.StartsWith("Compression completed"));
            }
            finally
            {
                obnoTor.Form1.UPDATE_RACK_CLASS_FILES.Clear();
            }
        }

        [Fact]
        public void DebugPackagerZipsTheChosenDaysLogsAndNotAnotherDays()
        {
            // The packager reads the program's own data folder. Logs of two days long past, named as the
            // program names them, are written there for the test and removed afterwards.
            string data = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "daltaRa");
            var made = new List<string>();
            try
            {
                foreach (string day in new[] { "2001 Jan 02", "2001 Jan 03" })
                {
                    made.Add(Write(Path.Combine(data, "Debug", "Debug " + day + ".txt"), "debug " + day));
                    made.Add(Write(Path.Combine(data, "Audit", "Audit " + day + ".txt"), "audit " + day));
                }
                string output = Path.Combine(m_root, "out");
                Directory.CreateDirectory(output);

                using (var form = new zenneLor.MainForm())
                {
                    Field(form, "packagedContentsPath").SetValue(form, output.Replace('\\', '/'));
                    ((DateTimePicker)Field(form, "dateTimePicker1").GetValue(form)).Value = new DateTime(2001, 1, 2);

                    Exception ex = Record.Exception(() => Call(form, "GetAllDebugDataButton_Click", null, EventArgs.Empty));
                    // Its last step shows the folder in the desktop's file browser, which this machine lacks.
                    Assert.True(ex == null || ex.InnerException is Win32Exception, ex?.ToString());
                    Call(form, "StopUpdateTimeStringTimer");
                }

                // The dated folder is zipped and removed.
                Assert.Empty(Directory.GetDirectories(output));
                string zipPath = Assert.Single(Directory.GetFiles(output));
                Assert.Matches(@"^02-Jan-2001-\d\d-\d\d-\d\d-[AP]M-DEBUG-DALTARA\.zip$", Path.GetFileName(zipPath));
                using (var zip = ZipFile.OpenRead(zipPath))
                {
                    var names = zip.Entries.Select(e => e.FullName).ToList();
                    Assert.Contains("Debug 2001 Jan 02.txt", names);
                    Assert.Contains("Audit 2001 Jan 02.txt", names);
                    Assert.Contains("LOG.txt", names);
                    Assert.DoesNotContain("Debug 2001 Jan 03.txt", names);
                    Assert.DoesNotContain("Audit 2001 Jan 03.txt", names);
                    using (var reader = new StreamReader(zip.GetEntry("Debug 2001 Jan 02.txt").Open()))
                        Assert.Equal("debug 2001 Jan 02", reader.ReadToEnd());
                }
            }
            finally
            {
                made.ForEach(File.Delete);
            }
        }

        [Fact]
        public void RestorePutsTheSnapshotsDataInPlaceAndRollsBackWhenAStepFails()
        {
            // What the machine holds before the restore.
            string data = Path.Combine(m_root, "ProgramData", "daltaRa");
            Write(Path.Combine(data, "Data", "Settings", "Settings.csv"), "before");
            Write(Path.Combine(data, "Workflows", "Mine.Xml"), "mine");
            string current = Path.Combine(m_root, "daltaRa", "Current");
            Write(Path.Combine(current, "Setup.msi"), "current installer");
            // The backup as the program unzips it for the restore tool (004 BackupService).
            string snapshot = Path.Combine(m_root, "backup_UNZIPPED");
            Write(Path.Combine(snapshot, "DALTARA", "daltaRaApp.exe.manifest"),
                "<asmv1:assembly>\n  <entryPoint>\n    <assemblyIdentity name=\"daltaRaApp.exe\" version=\"3.2.1.0\" language=\"neutral\" />\n  </entryPoint>\n</asmv1:assembly>\n");
            Write(Path.Combine(snapshot, "DATA", "Data", "Settings", "Settings.csv"), "restored");
            Write(Path.Combine(snapshot, "DATA", "Workflows", "Theirs.Xml"), "theirs");
            Write(Path.Combine(snapshot, "INSTALLER", "setup.exe"), "setup");
            Write(Path.Combine(snapshot, "INSTALLER", "Setup.msi"), "snapshot installer");

            try
            {
                using (var form = new priveTor.MainForm(new[] { snapshot, "false" }))
                {
                    // Its folders, redirected; no installation folder, as on this machine.
                    Field(form, "DATA_DIR").SetValue(form, data);
                    Field(form, "DALTARA_DIR").SetValue(form, Path.Combine(m_root, "Program Files (x86)", "daltaRa"));
                    Field(form, "MANIFEST_LOCATION_CURRENT").SetValue(form, Path.Combine(m_root, "Program Files (x86)", "daltaRa"));
                    Field(form, "m_backupPath").SetValue(form, Path.Combine(m_root, "daltaRa"));
                    foreach (var file in new Dictionary<string, string> {
                        { "LOG_FILE", "DaltaRa_RESTORE_LOG.txt" }, { "RESTORE_RESULTS_FILE", "RestoreStatus.txt" }, { "MSI_VERSION_FILE", "MsiVersion.txt" },
                        { "DALTARA_CURRENT_INSTALLER_MSI", "Setup.msi" }, { "DALTARA_CURRENT_INSTALLER_EXE", "setup.exe" },
                        { "DALTARA_RESTORED_INSTALLER_EXE", "setup_temp.exe" }, { "DALTARA_RESTORED_INSTALLER_MSI", "Setup_temp.msi" } })
                        Field(form, file.Key).SetValue(form, Path.Combine(current, file.Value));

                    // Backs up, removes and restores the data; the Windows Installer step that follows
                    // has no host here, and its failure is the restore's result.
                    string error = ClosingMessageBoxes(() => (string)Call(form, "RunRestore"));
                    Assert.Contains("Error Installing Snapshot daltaRa Software", error);
                    Assert.Equal("restored", File.ReadAllText(Path.Combine(data, "Data", "Settings", "Settings.csv")));
                    Assert.True(File.Exists(Path.Combine(data, "Workflows", "Theirs.Xml")));
                    Assert.False(File.Exists(Path.Combine(data, "Workflows", "Mine.Xml")));

                    // The rollback that failure starts puts back the data folder as it was; its own
                    // reinstall fails in the same way, and the backup is kept.
                    string rollback = (string)Call(form, "RestoreBackup");
                    Assert.Contains("Error Installing", rollback);
                    Assert.Equal("before", File.ReadAllText(Path.Combine(data, "Data", "Settings", "Settings.csv")));
                    Assert.Equal("mine", File.ReadAllText(Path.Combine(data, "Workflows", "Mine.Xml")));
                    Assert.False(File.Exists(Path.Combine(data, "Workflows", "Theirs.Xml")));
                    Assert.True(Directory.Exists(Path.Combine((string)Call(form, "GetBackupFolderNameAndPath"), "DATA")));
                }
            }
            finally
            {
                // The installer script the tool writes where it runs.
                File.Delete("ui.bat");
            }
        }

        [Fact]
        public void RestoreGivesOrdinaryUsersNoFullControlOfTheProgramsFolders()
        {
            // The unzipped backup the tool is started with, as in the restore above.
            foreach (string file in new[] { Path.Combine("DALTARA", "daltaRaApp.exe.manifest"), Path.Combine("DATA", "Data.txt"), Path.Combine("INSTALLER", "setup.exe"), Path.Combine("INSTALLER", "Setup.msi") })
                Write(Path.Combine(m_root, file), "");
            using (var form = new priveTor.MainForm(new[] { m_root, "false" }))
            {
                try
                {
                    // The script it writes where it runs; running it needs Windows, which fails here.
                    Assert.ThrowsAny<Exception>(() => Call(form, "SetPermissions"));
                    string script = File.ReadAllText("perm.bat");
                    Assert.Contains("/grant=Users=", script);
                    Assert.DoesNotContain("/grant=Users=F", script);
                }
                finally
                {
                    File.Delete("perm.bat");
                }
            }
        }
    }
}
