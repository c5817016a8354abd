using System;
using System.IO;
using System.Linq;
using daltaRa.Common;
using daltaRa.Database;
using Xunit;

namespace daltaRa.Tests
{
    /// <summary>
    /// The program's databases on the SQL Server Compact stand-in, from an empty data folder.
    /// </summary>
    [Collection("ProgramDataFolder")]
    public class DatabaseTests : IDisposable
    {
        public DatabaseTests()
        {
            daltaRaSpecialFolders.RootFolderOverride = Path.Combine(Path.GetTempPath(), "daltaRa.Tests." + Guid.NewGuid().ToString("N"));
            daltaRaSpecialFolders.CheckFolderExists(daltaRaSpecialFolders.DatabaseFolder);
            daltaRaSpecialFolders.CheckFolderExists(daltaRaSpecialFolders.wfReportsFolder);
        }

        public void Dispose()
        {
            Directory.Delete(daltaRaSpecialFolders.RootFolderOverride, true);
        }

        private static DbBuilder Builder(daltaRaDatabase db)
        {
            return new DbBuilder(db.GetConnection());
        }

        [Fact]
        public void MainDatabaseIsCreatedOnFirstStartAndKeepsItsRows()
        {
            var db = new daltaRaDatabase();
            Assert.False(File.Exists(db.FilePath));

            using (var builder = Builder(db))
                Assert.True(builder.CreateTheDatabase());
            Assert.True(File.Exists(db.FilePath));

            using (var uofw = new DbUnitOfWork(db))
            {
                uofw.Settings.Add(new DbSetting { SettingID = "WFRHighestRecordNo", Name = "Highest record", Value = "41" });
                Assert.True(uofw.Settings.SaveChanges());
            }

            // A second start opens the database as it is.
            using (var builder = Builder(db))
            {
                Assert.False(builder.CreateTheDatabase());
                Assert.False(builder.IsNewDatabase);
            }
            using (var uofw = new DbUnitOfWork(db))
                Assert.Equal("41", uofw.Settings.GetSingle("WFRHighestRecordNo").Value);
        }

        [Fact]
        public void ABoolSettingStoredAsTrueReadsTrue()
        {
            var db = new daltaRaDatabase();
            using (var builder = Builder(db))
                builder.CreateTheDatabase();
            using (var uofw = new DbUnitOfWork(db))
            {
                uofw.Settings.Add(new DbSetting { SettingID = "EnableGetTubeHeights", Name = "EnableGetTubeHeights", BoolValue = true });
                Assert.True(uofw.Settings.SaveChanges());
            }
            using (var uofw = new DbUnitOfWork(db))
                Assert.True(uofw.Settings.GetBool("EnableGetTubeHeights", false));
        }

        [Fact]
        public void APlainRackTypeAfterABracketedOneFitsEveryPosition()
        {
            var rackClass = new DbRackClass { Type = "VIAL[0-3],TUBE" };
            Assert.True(rackClass.IsType("TUBE", 10));
            Assert.False(rackClass.IsType("VIAL", 10));
        }

        [Fact]
        public void ACloneOfARackKeepsItsObjectHeight()
        {
            // A rack class for 1.5 mL and 2 mL tubes, 32 and 45 mm tall, holding 2 mL tubes.
            var rackClass = new DbRackClass { DefaultObjVolumeRange = "1500:32,2000:45" };
            rackClass.Objects.Add(new DbObject());
            var rack = new DbRack { RackClass = rackClass, ObjHeight = 45 };

            Assert.Equal(45f, rack.Clone().ObjHeight);
        }

        [Fact]
        public void AMissingAccessoryClassesTableIsRebuiltOnStart()
        {
            var db = new daltaRaDatabase();
            using (var builder = Builder(db))
            {
                builder.CreateTheDatabase();
                builder.ExecuteCommand("DROP TABLE [AccessoryClasses];");
            }
            DbBuilder.accessoryUpdateRequiredInDB = false;

            using (var builder = Builder(db))
                Assert.False(builder.CreateTheDatabase());

            Assert.True(DbBuilder.accessoryUpdateRequiredInDB);
            using (var uofw = new DbUnitOfWork(db))
            {
                Assert.Equal(0, uofw.AccessoryClass.Count());
                Assert.Equal(0, uofw.Accessories.Count());
            }
        }

        [Fact]
        public void IdentityRowsGetTheirNumbersAndTheLastRunIsFound()
        {
            var db = new daltaRaDatabase();
            using (var builder = Builder(db))
                builder.CreateTheDatabase();

            using (var uofw = new DbUnitOfWork(db))
            {
                var first = new DbToolCalibrationHistory { ToolID = "T0001", TimeStamp = 1 };
                var second = new DbToolCalibrationHistory { ToolID = "T0001", TimeStamp = 2 };
                uofw.ToolCalibrationHistory.Add(first);
                uofw.ToolCalibrationHistory.Add(second);
                Assert.True(uofw.ToolCalibrationHistory.SaveChanges());
                Assert.Equal(new[] { 1, 2 }, new[] { first.CalibrationID, second.CalibrationID });
            }
            using (var uofw = new DbUnitOfWork(db))
                Assert.Equal(2, uofw.ToolCalibrationHistory.GetCalibrationHistoryPerTool("T0001").Single(c => c.TimeStamp == 2).CalibrationID);

            var runs = new daltaRaWFRunDatabase { Name = "WFRunDataBase" };
            using (var builder = new DbWFRunBuilder(runs.GetConnection()))
                Assert.True(builder.CreateTheDatabase());
            using (var uofw = new DbUnitOfWorkWFRun(runs, "WFRunDataBase"))
            {
                uofw.WfRun.Add(new DbWorkflowRun { WorkflowRunID = "WFR0001", WorkflowName = "Older", StartTime = 100 });
                uofw.WfRun.Add(new DbWorkflowRun { WorkflowRunID = "WFR0002", WorkflowName = "Newer", StartTime = 200 });
                uofw.WfRun.Add(new DbWorkflowRun { WorkflowRunID = "WFR0003", WorkflowName = "Oldest", StartTime = 50 });
                Assert.True(uofw.WfRun.SaveChanges());
            }
            using (var uofw = new DbUnitOfWorkWFRun(runs, "WFRunDataBase"))
                Assert.Equal("WFR0002", uofw.WfRun.GetLastWFRun().WorkflowRunID);
        }

        [Fact]
        public void ARunsReportsLeaveOutThoseOfRunsWhoseIDContainsIt()
        {
            var runs = new daltaRaWFRunDatabase { Name = "WFRunDataBase" };
            using (var builder = new DbWFRunBuilder(runs.GetConnection()))
            {
                Assert.True(builder.CreateTheDatabase());
                builder.WorkflowReports.InsertOnSubmit(new DbWorkflowReport { Reference = "WFR1000" });
                builder.WorkflowReports.InsertOnSubmit(new DbWorkflowReport { Reference = "WFR10000" });
                builder.SubmitChanges();

                Assert.Equal(new[] { "WFR1000" }, DirectAccess.RunQuery_GetResultsAsListOfWFRunObjects("WFR1000", builder.WorkflowReports).Select(r => r.Reference));
            }
        }
    }
}
