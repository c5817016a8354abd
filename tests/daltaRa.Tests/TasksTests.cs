using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using daltaRa.BusinessLayer.Debug;
using daltaRa.BusinessLayer.Import;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Tasks.Common;
using TelroLix.Helpers;
using Xunit;

namespace daltaRa.Tests
{
    /// <summary>
    /// The program's databases as a first start leaves them: the seed data imported into an empty
    /// data folder and the task libraries next to the program registered.
    /// </summary>
    public sealed class TasksDatabase : IDisposable
    {
        public TasksDatabase()
        {
            daltaRaSpecialFolders.RootFolderOverride = Path.Combine(Path.GetTempPath(), "daltaRa.Tests." + Guid.NewGuid().ToString("N"));
            CopyFolder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProgramData"), daltaRaSpecialFolders.RootFolderOverride);
            // The program hands its debug lines to the first audit trail service it makes (through
            // SysDebug's event); one left by an earlier test class may write to a folder since
            // removed, so the first one made here, on this folder, takes them.
            typeof(SysDebug).GetField("ReportAuditEventDebug", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, null);
            SysDebug.methodPointerAdded = false;
            // As the program starts: the audit trails, the main database, the workflow run log.
            Assert.True(AuditTrailsData.OpenAuditTrailsDatabase());
            Assert.True(SysData.OpenDatabase());
            WFData.OpenDatabase("WFRunDataBase");
            new ImportService().ImportAll(false);
            // The task libraries are copied next to the test assembly, where the program keeps them.
            new wfTaskManager().Import();
        }

        internal static void CopyFolder(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (string file in Directory.GetFiles(from))
                File.Copy(file, Path.Combine(to, Path.GetFileName(file)), true);
            foreach (string folder in Directory.GetDirectories(from))
                CopyFolder(folder, Path.Combine(to, Path.GetFileName(folder)));
        }

        public void Dispose()
        {
            ReleaseDataFolder();
        }

        /// <summary>
        /// Closes the databases and empties the data folder but for its audit trail database.
        /// </summary>
        internal static void ReleaseDataFolder()
        {
            SysData.Dispose();
            AuditTrailsData.CleanUpAfterTesting();
            WFData.CleanUpAfterTesting();
            // The debug log made here opens this folder's audit trail database at once, and the
            // next test class logs its own database start through it; so that database stays
            // (a log that fails to save retries without end) and the rest of the folder goes.
            SysData.debugService = new DebugService();
            foreach (string folder in Directory.GetDirectories(daltaRaSpecialFolders.RootFolderOverride))
                if (!string.Equals(folder, daltaRaSpecialFolders.AuditTrailsDatabaseFolder))
                    Directory.Delete(folder, true);
            foreach (string file in Directory.GetFiles(daltaRaSpecialFolders.RootFolderOverride))
                File.Delete(file);
        }
    }

    /// <summary>
    /// The task parts as the program joins them: registered from their DLLs by wfTaskManager,
    /// created by wfTaskFactory from the Tasks table, kept in the workflow XML and validated.
    /// </summary>
    [Collection("ProgramDataFolder")]
    public class TasksTests : IClassFixture<TasksDatabase>
    {
        private static wfTaskBase CreateTask(string taskID)
        {
            return wfTaskFactory.Create(SysData.UofW.Tasks.GetSingle(taskID));
        }

        [Fact]
        public void ImportRegistersTheTasksOfEveryTaskPart()
        {
            var expected = new Dictionary<string, string>
            {
                { "FDD001", "daltaRa.Tasks.Filtering.dll" },
                { "TKD017", "daltaRa.Tasks.IO.dll" },
                { "TKD002", "daltaRa.Tasks.LH.dll" },
                { "TKD016", "daltaRa.Tasks.Shake.dll" },
                { "TKD208", "daltaRa.Tasks.SPEed.dll" },
                { "TKD401", "daltaRa.Tasks.SPEmx.dll" },
                { "TKD301", "daltaRa.Tasks.SPSPE.dll" },
                { "TKD019", "daltaRa.Tasks.Support.dll" },
                { "TKD013", "daltaRa.Tasks.Wash.dll" },
                { "TKD213", "daltaRa.Tasks.TempControl.dll" },
                { "HID002", "daltaRa.Tasks.BCReader.dll" },
            };
            foreach (var entry in expected)
            {
                DbTask row = SysData.UofW.Tasks.GetSingle(entry.Key, false);
                Assert.True(row != null, entry.Key + " is not registered");
                Assert.Equal(entry.Value, row.FileName);
                Assert.Equal(entry.Key, CreateTask(entry.Key).TaskID);
            }
        }

        [Fact]
        public void TaskKeepsItsPlaceDeckGroupsAndVariablesInTheWorkflowXml()
        {
            // Aliquot Sample builds its settings from its tool's class parameters (ToolVariables).
            wfTaskBase task = CreateTask("TKD002");
            task.GroupNo = 2;
            task.TaskNo = 1;
            task.Name = "Aliquot the samples";
            task.OutputGroupIndex = 3;
            task.ToolClassID = "0050";
            task.LoadVariables();
            task.Variables["VOLUME"].Value = "250";
            task.Variables["AspiratePwm"].Value = "20";

            var stream = new MemoryStream();
            var writer = new T4XmlTextWriter(stream);
            writer.WriteStartElement("Task");
            ((IDbXmlPersist)task).Save(writer);
            writer.WriteEndElement();
            writer.Flush();
            var document = new XmlDocument();
            document.LoadXml(System.Text.Encoding.UTF8.GetString(stream.ToArray()).TrimStart('\uFEFF'));

            XmlElement element = document.DocumentElement;
            wfTaskBase loaded = CreateTask(T4XmlTextReader.GetString(element, "TaskID"));
            loaded.Load(element, wfLoadOptions.FullLoad);

            Assert.Equal(2, loaded.GroupNo);
            Assert.Equal(1, loaded.TaskNo);
            Assert.Equal(task.Name, loaded.Name);
            Assert.Equal(3, loaded.OutputGroupIndex);
            Assert.Equal(task.Variables.Select(v => v.Name + "=" + v.Value), loaded.Variables.Select(v => v.Name + "=" + v.Value));
            Assert.Equal(250f, loaded.Variables["VOLUME"].SingleValue);
        }

        [Fact]
        public void SPEedDryOnItsToolEndsInSuccess()
        {
            wfTaskBase task = CreateTask("TKD209");
            task.ToolClassID = "0280";
            task.LoadVariables();
            task.Variables["SUPPMIX_VOL"].Value = "100";

            DbTool active = CommandBase.ActiveTool;
            try
            {
                // The task's tool taken up, as a run leaves it before the task.
                CommandBase.ActiveTool = CommandBase.TaskTool;
                Assert.Equal(TaskCompletion.Success, task.Execute());
            }
            finally
            {
                CommandBase.ActiveTool = active;
            }
        }

        [Fact]
        public void IOControlValidationReportsASendSignalWithoutDigitalIONumber()
        {
            wfTaskBase task = CreateTask("TKD017");
            task.LoadVariables();
            task.Variables["IO_Option"].Value = "Send via IO";
            task.Variables["SendIOSignal"].Value = "0";

            var reported = new List<wfMessageEventArgs>();
            EventHandler<wfMessageEventArgs> listener = (sender, e) => reported.Add(e);
            EnumProcessMode mode = CommandBase.ProcessMode;
            wfMessageRouter.Messages += listener;
            try
            {
                CommandBase.ProcessMode = EnumProcessMode.VALIDATE_ALL;
                task.ExecuteValidation();
            }
            finally
            {
                wfMessageRouter.Messages -= listener;
                CommandBase.ProcessMode = mode;
            }

            Assert.Contains(reported, e => e.MessageID == EnumMessageID.Validation && e.Message.Contains("valid Digital IO number"));
        }

        [Fact]
        public void PauseValidationAsksForNoPauseMessageWhenScheduled()
        {
            wfTaskBase task = CreateTask("TKD018");
            task.LoadVariables();
            task.Variables["PAUSE"].Value = "Scheduler";
            task.Variables["START_TIME"].Value = "08:30";

            var reported = new List<wfMessageEventArgs>();
            EventHandler<wfMessageEventArgs> listener = (sender, e) => reported.Add(e);
            EnumProcessMode mode = CommandBase.ProcessMode;
            wfMessageRouter.Messages += listener;
            try
            {
                CommandBase.ProcessMode = EnumProcessMode.VALIDATE;
                task.ExecuteValidation();
            }
            finally
            {
                wfMessageRouter.Messages -= listener;
                CommandBase.ProcessMode = mode;
            }

            Assert.DoesNotContain(reported, e => e.MessageID == EnumMessageID.Validation && e.Message.Contains("Pause Message"));
        }
    }
}
