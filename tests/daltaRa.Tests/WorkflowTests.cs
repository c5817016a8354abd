using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Xml;
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.BusinessLayer.Debug;
using daltaRa.BusinessLayer.Import;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Presentation.Views;
using daltaRa.Sampler;
using daltaRa.Tasks.Common;
using daltaRa.Workflow;
using iTextSharp.text.pdf;
using Xunit;

namespace daltaRa.Tests
{
    /// <summary>
    /// The program's databases filled from the seed data in an empty data folder, as a first
    /// start leaves them, with the task libraries registered by the workflow data model (its
    /// constructor does the database upkeep; every test below creates its tasks from that).
    /// </summary>
    public sealed class WorkflowDatabase : IDisposable
    {
        public WorkflowDatabase()
        {
            daltaRaSpecialFolders.RootFolderOverride = Path.Combine(Path.GetTempPath(), "daltaRa.Tests." + Guid.NewGuid().ToString("N"));
            TasksDatabase.CopyFolder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProgramData"), daltaRaSpecialFolders.RootFolderOverride);
            Assert.True(AuditTrailsData.OpenAuditTrailsDatabase());
            Assert.True(SysData.OpenDatabase());
            WFData.OpenDatabase("WFRunDataBase");
            new ImportService().ImportAll(false);
            SysData.SetUnitOfWork();
            daltaRa.Database.UofW.UofWork = SysData.UofW;
            // As the program's start stamps it; saved workflows carry it.
            AppGlobals.softwareVersionNumber = "1.0.0.0";
            using (new WorkflowEditViewController(SysData.DataContext)) { }
        }

        public void Dispose()
        {
            // The audit trail database stays, as in the task tests: the next test class logs its
            // own database start through the debug log made here.
            TasksDatabase.ReleaseDataFolder();
        }
    }

    [Collection("ProgramDataFolder")]
    public class WorkflowTests : IClassFixture<WorkflowDatabase>, IDisposable
    {
        // The instrument stand-in as the program's COM7, with the serial number the sampler tests
        // give it (the program exits when the serial number changes).
        private const int Port = 7;
        private Process m_instrument;

        private void ConnectInstrument()
        {
            string folder = AppDomain.CurrentDomain.BaseDirectory;
            string link = Path.Combine(folder, "COM" + Port);
            m_instrument = Process.Start(new ProcessStartInfo("mono", string.Format("\"{0}\" --link \"{1}\" --serial 4321",
                Path.Combine(folder, "InstrumentStub.exe"), link))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            });
            Assert.Contains(link, m_instrument.StandardOutput.ReadLine());
            Assert.Equal(Port, daltaRaSampler.Instance.Connect(false, true, true));
        }

        public void Dispose()
        {
            if (m_instrument != null && !m_instrument.HasExited)
            {
                m_instrument.Kill();
                m_instrument.WaitForExit();
            }
            // The killed stand-in leaves its link, whose pseudo-terminal may go to another process.
            File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "COM" + Port));
            daltaRaSampler.Instance.SerialPortClose();
        }

        /// <summary>
        /// A workflow as the editor makes it: one group per task, each task with its settings,
        /// saved to the database and loaded back as the editor and the run load it.
        /// </summary>
        private static wfWorkflow SaveAndLoad(string name, params Action<wfTaskBase>[] tasks)
        {
            using (var controller = new WorkflowEditViewController(SysData.DataContext))
            {
                var workflow = new wfWorkflow();
                workflow.Name = name;
                foreach (var setUp in tasks)
                {
                    wfTaskGroup group = controller.AddTaskGroup(workflow, EnumTaskType.Separate);
                    wfTaskBase task = controller.AddTask(group, "TKD017", "IO Control");
                    task.LoadVariables();
                    setUp(task);
                }
                wfValidator.Instance.Fixtask_GroupNo_TaskNo(workflow);
                // As the editor saves it after its validation found no errors.
                workflow.HasErrors = false;
                controller.Save(workflow, false);
                wfWorkflow loaded = controller.Load(controller.Workflows.GetSingleByName(name).WorkflowID);
                Assert.False(loaded.HasLoadErrors, loaded.LoadError);
                return loaded;
            }
        }

        private static Action<wfTaskBase> Relay(int relay)
        {
            return task =>
            {
                task.Variables["IO_Option"].Value = "Send via Relay";
                task.Variables["SendRelaySignal"].Value = relay.ToString();
                task.Variables["SendRelaySignalTime"].Value = "0";
            };
        }

        [Fact]
        public void AShippedWorkflowLoadsAndSavesBackTheSame()
        {
            DbWorkflow dbWorkflow = SysData.UofW.Workflows.GetSingleByName("Example - Vial Rack");
            wfWorkflow workflow;
            using (var controller = new WorkflowEditViewController(SysData.DataContext))
                workflow = controller.Load(dbWorkflow.WorkflowID);
            Assert.False(workflow.HasLoadErrors, workflow.LoadError);

            var saved = new XmlDocument();
            saved.Load(new MemoryStream(workflow.GetWorkflowInByteArray()));
            var shipped = new XmlDocument();
            shipped.Load(new MemoryStream(dbWorkflow.Data));

            XmlElement rack = (XmlElement)saved.SelectSingleNode("/Workflow/Racks/Rack");
            XmlElement shippedRack = (XmlElement)shipped.SelectSingleNode("/Workflow/Racks/Rack");
            foreach (XmlAttribute attribute in shippedRack.Attributes)
                Assert.Equal(float.Parse(attribute.Value), float.Parse(rack.GetAttribute(attribute.Name)));
            Assert.Equal(shipped.SelectSingleNode("/Workflow/Header/@Description").Value, saved.SelectSingleNode("/Workflow/Header/@Description").Value);
        }

        /// <summary>
        /// An older file whose header does not name the version it was last edited in.
        /// </summary>
        [Fact]
        public void AWorkflowWithoutItsLastEditedVersionLoads()
        {
            string xml = @"<Workflow><Header Name=""Older file"" Version=""1.1"" />
  <Racks><Rack ObjHeight=""32"" Index=""0"" ClassID=""0010"" Position=""0"" SetVolume=""2000"" /></Racks>
  <DeckGroups><DeckGroup GroupNo=""1"" ObjType=""TUBE"" StartPos=""0"" EndPos=""3"" StartRack=""0"" EndRack=""0"" ObjCount=""4"" Name=""Samples"" /></DeckGroups>
  <TaskGroups /></Workflow>";
            wfWorkflow workflow = wfWorkflow.Create();
            workflow.LoadFromXMLStream(new MemoryStream(Encoding.UTF8.GetBytes(xml)), wfLoadOptions.All);
            Assert.False(workflow.HasLoadErrors, workflow.LoadError);
            Assert.Equal(4, workflow.DeckGroups[1].DeckObjects.Count);
        }

        [Fact]
        public void TheValidatorReportsATaskWhoseInputGroupIsNotSelected()
        {
            using (var controller = new WorkflowEditViewController(SysData.DataContext))
            {
                var workflow = new wfWorkflow();
                wfTaskGroup group = controller.AddTaskGroup(workflow, EnumTaskType.Separate);
                controller.AddTask(group, "TKD002", "Aliquot Sample");
                wfValidator.Instance.InitValidationMessages(workflow);

                Assert.False(wfValidator.Instance.CheckGroup(workflow, 0, 0, EnumGroupType.Input));
                Assert.Equal("<point> The Sample Tubes are not selected for this task.\u0002", wfValidator.Validation_Status[0][0].ErrorText);
            }
        }

        [Fact]
        public void AValidationRunGoesThroughEveryTask()
        {
            ConnectInstrument();
            wfWorkflow workflow = SaveAndLoad("Validate IO", Relay(1), Relay(2));
            using (var run = new WorkflowRunViewController(SysData.DataContext))
            {
                run.Workflow = workflow;
                run.StartValidation();
            }

            Assert.All(workflow.GetTaskList(), task => Assert.True(task.Completed));
        }

        [Fact]
        public void AnUnattendedRunWithoutAValidationRunIsReportedDifferent()
        {
            // As the unattended run's end compares them: task lines in the run output only.
            SysOutput.ClearLists();
            SysOutput.runMode.AddLine("TaskGroup 0, Task 0, Task Name: IO Control");
            SysOutput.CompareOutputs();

            string output = Directory.GetFiles(daltaRaSpecialFolders.OutputFolder, "Workflow Output *.txt").Single();
            Assert.Equal("COMPARISON RESULT: The workflow run output and the volume validation output are DIFFERENT in line 1.", File.ReadLines(output).Last());
        }

        /// <summary>
        /// Validate of one task group (its tasks take each sample in turn): Aliquot Sample, then two
        /// addition tasks, each given its tool, tubes and volume.
        /// </summary>
        [Fact]
        public void AValidationRunChecksEveryLiquidTaskOfAGroup()
        {
            ConnectInstrument();
            // As the editor saves it: three 24 x 2 mL vial racks holding the samples, the output
            // tubes and the diluent and reagent source, a deck group each.
            string xml = @"<Workflow><Header Name=""Aliquot and add"" Version=""1.1"" SoftwareVersionLastEditedIn=""1.0.0.0"" SoftwareVersionCreatedIn=""1.0.0.0"" />
  <Racks>
    <Rack ObjHeight=""32"" Index=""0"" ClassID=""0010"" Position=""0"" SetVolume=""2000"" />
    <Rack ObjHeight=""32"" Index=""1"" ClassID=""0010"" Position=""1"" SetVolume=""2000"" />
    <Rack ObjHeight=""32"" Index=""2"" ClassID=""0010"" Position=""2"" SetVolume=""2000"" />
  </Racks>
  <DeckGroups>
    <DeckGroup GroupNo=""1"" ObjType=""TUBE"" StartPos=""0"" EndPos=""3"" StartRack=""0"" EndRack=""0"" ObjCount=""4"" Name=""Samples"" />
    <DeckGroup GroupNo=""2"" ObjType=""TUBE"" StartPos=""0"" EndPos=""3"" StartRack=""1"" EndRack=""1"" ObjCount=""4"" Name=""Outputs"" />
    <DeckGroup GroupNo=""3"" ObjType=""TUBE"" StartPos=""0"" EndPos=""0"" StartRack=""2"" EndRack=""2"" ObjCount=""1"" Name=""Source"" />
  </DeckGroups>
  <TaskGroups><TaskGroup GroupNo=""0"" TaskType=""Group""><Tasks>
    <Task TaskID=""TKD002"" Name=""Aliquot Sample"" GroupNo=""0"" TaskNo=""0"" ToolSerialNo=""#0210"" ToolClass=""0210"" InputGroupIndex=""1"" AuxGroupIndex=""-1"" OutputGroupIndex=""2"">
      <Variables><Variable Name=""VOLUME"" Value=""50"" /></Variables></Task>
    <Task TaskID=""TKD009"" Name=""Add Diluent"" GroupNo=""0"" TaskNo=""1"" ToolSerialNo=""#0200"" ToolClass=""0200"" InputGroupIndex=""-1"" AuxGroupIndex=""3"" OutputGroupIndex=""2"">
      <Variables><Variable Name=""TRANSFER_VOL"" Value=""100"" /></Variables></Task>
    <Task TaskID=""TKD001"" Name=""Add Reagent"" GroupNo=""0"" TaskNo=""2"" ToolSerialNo=""#0200"" ToolClass=""0200"" InputGroupIndex=""-1"" AuxGroupIndex=""3"" OutputGroupIndex=""2"">
      <Variables><Variable Name=""TRANSFER_VOL"" Value=""20"" /></Variables></Task>
  </Tasks></TaskGroup></TaskGroups></Workflow>";
            wfWorkflow workflow = wfWorkflow.Create();
            workflow.LoadFromXMLStream(new MemoryStream(Encoding.UTF8.GetBytes(xml)), wfLoadOptions.All);
            Assert.False(workflow.HasLoadErrors, workflow.LoadError);
            foreach (int g in new[] { 1, 3 })
                foreach (var tube in workflow.DeckGroups[g].DeckObjects)
                    tube.SetTubeVolume = 1000;
            // As the editor's Validate: the tube counts, then the run in validation mode.
            wfValidator.Instance.ValidateWorkflow(workflow);
            using (var run = new WorkflowRunViewController(SysData.DataContext))
            {
                run.Workflow = workflow;
                run.StartValidation();
            }

            // Each task took its validation step (its settings read for the volume check) and ended.
            Assert.All(workflow.GetTaskList(), task => Assert.True(task.VarValuesSet && task.Completed, task.Name));

            // Saved and opened again, each task keeps its own tool and the ranges it gives.
            var saved = new MemoryStream();
            workflow.SaveToXMLStream(saved);
            wfWorkflow reopened = wfWorkflow.Create();
            reopened.LoadFromXMLStream(new MemoryStream(saved.ToArray()), wfLoadOptions.All);
            var tasks = reopened.GetTaskList().ToList();
            Assert.Equal(new[] { "#0210", "#0200", "#0200" }, tasks.Select(t => t.ToolSerialNo));
            Assert.Equal("1000", tasks[1].Variables["ToolWashVolume"].HighRange);
        }

        [Fact]
        public void ARunAgainstTheInstrumentCompletesAndWritesItsRecordAndReport()
        {
            ConnectInstrument();
            wfWorkflow workflow = SaveAndLoad("Run IO", Relay(1));
            using (var run = new WorkflowRunViewController(SysData.DataContext))
            using (var ended = new ManualResetEventSlim())
            {
                run.RunStateChanged += (sender, e) =>
                {
                    if (run.State != EnumRunState.Starting) ended.Set();
                };
                // As the run screen sets it before it starts the run.
                workflow.EnableWorkflowData = true;
                run.Workflow = workflow;
                run.Start(EnumProcessMode.RUN);

                Assert.True(ended.Wait(TimeSpan.FromMinutes(2)));
                Assert.True(run.State == EnumRunState.Completed, run.State + ": " + run.CompletionMessage);
            }

            DbWorkflowRun record = WFData.UofW.WfRun.GetLastWFRun();
            Assert.Equal(workflow.WorkflowID, record.WorkflowID);
            Assert.True(record.EndTime > 0);
            var events = new WorkflowReportsService().GetWorkflowReportEvents(record.WorkflowRunID).ToList();
            Assert.Contains(events, e => e.TaskName == "IO Control" && e.TaskProcedureAction == TaskProcedureAction.SendRelaySignal);
        }

        [Fact]
        public void ARunLogsItsOwnStartAndCompletionInTheAuditTrail()
        {
            ConnectInstrument();
            wfWorkflow workflow = SaveAndLoad("Audit IO", Relay(1));
            using (var run = new WorkflowRunViewController(SysData.DataContext))
            using (var ended = new ManualResetEventSlim())
            {
                run.RunStateChanged += (sender, e) =>
                {
                    if (run.State != EnumRunState.Starting) ended.Set();
                };
                // As the run screen leaves it after an earlier run that was aborted.
                run.CompletionMessage = "[ABORTED] Workflow stopped by the user";
                run.Workflow = workflow;
                run.Start(EnumProcessMode.RUN);
                Assert.True(ended.Wait(TimeSpan.FromMinutes(2)));
                Assert.True(run.State == EnumRunState.Completed, run.State + ": " + run.CompletionMessage);
            }

            var audits = new AuditTrailsService().GetAllAudits().Where(a => a.ElectronicRecord == "Audit IO").Select(a => a.Description).ToList();
            Assert.Contains("Audit Starting Workflow: Audit IO", audits);
            Assert.Contains("Audit Workflow Complete: Audit IO", audits);
            Assert.DoesNotContain("Audit Workflow Stopped: Audit IO", audits);
        }
    
        [Fact]
        public void TheDescriptionOfAWorkflowMakesItsPdfReport()
        {
            wfWorkflow workflow = SaveAndLoad("Describe IO", Relay(1), Relay(2));
            string file = Path.Combine(daltaRaSpecialFolders.RootFolderOverride, "Describe IO.pdf");
            using (var run = new WorkflowRunViewController(SysData.DataContext))
            {
                // As the description screen: it describes the workflow, then exports the PDF.
                run.Workflow = workflow;
                run.Start(EnumProcessMode.Desc);
                PdfFile.CreateFileWorkFlow(file, workflow.Name, workflow.CreatedDate, run.Messages);
            }

            string text = Encoding.ASCII.GetString(new PdfReader(file).GetPageContent(1));
            Assert.Contains("(Describe IO)", text);
            Assert.Contains("(1 IO Control)", text);
            Assert.Contains("(2 IO Control)", text);
            // One heading per task: a task's end is no heading.
            Assert.DoesNotContain("Exiting", text);
        }
    }
}
