using System;
using System.Diagnostics;
using System.IO;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using Xunit;

namespace daltaRa.Tests
{
    /// <summary>
    /// The commands (005) driving the instrument stand-in through daltaRaSampler, reached as the
    /// program's port COM7 like the sampler tests.
    /// </summary>
    [Collection("ProgramDataFolder")]
    public class CommandsTests : IClassFixture<SamplerDatabase>, IDisposable
    {
        private const int Port = 7;
        // The sampler tests' instrument: the program exits when the serial number changes.
        private const string Serial = "4321";
        private readonly Process m_instrument;

        private static string Folder
        {
            get { return AppDomain.CurrentDomain.BaseDirectory; }
        }

        public CommandsTests()
        {
            string link = Path.Combine(Folder, "COM" + Port);
            var start = new ProcessStartInfo("mono", string.Format("\"{0}\" --link \"{1}\" --serial {2}",
                Path.Combine(Folder, "InstrumentStub.exe"), link, Serial))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                // The deck settings may be typed on its input while it runs.
                RedirectStandardInput = true,
            };
            m_instrument = Process.Start(start);
            Assert.Contains(link, m_instrument.StandardOutput.ReadLine());
            Assert.Equal(Port, daltaRaSampler.Instance.Connect(false, true, true));
        }

        public void Dispose()
        {
            if (!m_instrument.HasExited)
            {
                m_instrument.Kill();
                m_instrument.WaitForExit();
            }
            // The killed stand-in leaves its link, whose pseudo-terminal may go to another process.
            File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "COM" + Port));
            daltaRaSampler.Instance.SerialPortClose();
            CommandBase.ActiveTool = null;
        }

        [Fact]
        public void AMultiMoveCompletesWithTheInstrumentIdle()
        {
            // X, Y and Z to deck 100/50/20 mm at the usual speeds; the rest stays where it is.
            CompletionCode cc = MoveCommands.Instance.MultiMove(100, Speed.X, 50, Speed.Y, 20, Speed.Z,
                MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort,
                MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort,
                MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort,
                MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort,
                MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.Smart);

            Assert.Equal(CompletionCode.SUCCESS, cc);
            Assert.Equal(EnumStateMachine.IDLE, daltaRaSampler.Instance.GetStatus());
            // Where the move went, as the program keeps it (deck mm, the instrument uncalibrated).
            Assert.Equal(100, daltaRaSampler.Instance.mm_XSet, 1);
            Assert.Equal(50, daltaRaSampler.Instance.mm_YSet, 1);
        }

        [Fact]
        public void TheGripperOpensToTheWidestOpeningPickupAndParkUse()
        {
            // 32 mm, the opening a wide cap is clamped to.
            CompletionCode cc = TM_Gripper_Tool.Instance.OpenGripper(32f);

            Assert.Equal(CompletionCode.SUCCESS, cc);
            // The lever on the trendline: 60.87 + 0.18446 * (32 - 7.93) mm.
            daltaRaSampler.Instance.GetPosition(true);
            Assert.Equal(65.31, daltaRaSampler.Instance.mm_P, 1);
        }

        [Fact]
        public void TheFootIsRaisedTheGivenDistanceAboveTheTube()
        {
            var rackClass = new DbRackClass { DefaultNeedleOffset = 2 };
            rackClass.Objects.Add(new DbObject());
            var rack = new DbRack { RackClass = rackClass, ObjHeight = 100 };
            MoveCommands.Instance.MultiMove(MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoMove, MoveCommands.NoSpeed, 150, Speed.Z,
                MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort,
                MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort,
                MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort,
                MoveCommands.NoMove, MoveCommands.NoSpeed, MoveCommands.NoPort,
                MoveCommands.NoMove, 0, MoveCommands.NoMove, 0, "All", daltaRaSampler.FootMoveMode.Smart);

            Assert.Equal(CompletionCode.SUCCESS, ToolCommands.Instance.MoveZ_forFootAboveTube(rack, 5));

            // The foot 5 mm above the 100 mm tube, the needle offset of 2 mm above that.
            Assert.Equal(DeckInfo.BasePos - 107 - daltaRaSampler.Instance.mm_F, daltaRaSampler.Instance.mm_ZSet, 1);
        }

        [Fact]
        public void ADispenseTheInstrumentDoesNotAnswerIsNotBookedToTheTool()
        {
            var tool = new DbTool { SerialNo = "T0001", ToolVolume = 500 };
            tool.ToolClass = new DbToolClass { ToolType = ToolData.EnumToolType.LH_Syringe, MaxVolume = 1000, PlungerLength = 60, VolumeCoefficient = 0.06f };
            CommandBase.ActiveTool = tool;
            m_instrument.Kill();
            m_instrument.WaitForExit();

            CompletionCode cc = DispenseCommands.Instance.DispenseCommand(TaskData.AspDispType.Dispense, null, tool, 100, 50, 0, 1);

            // The plunger move has no reply: the dispense reports the module not responding and
            // the tool keeps the volume it had.
            Assert.Equal(CompletionCode.ModuleNotResponding, cc);
            Assert.Equal(500, tool.ToolVolume);
        }

        [Fact]
        public void AnAutoPrimeStatusWithNothingDueSaysNoPrimingIsRequired()
        {
            // The tool primed and refilling at the same place, no inter-prime cycles left.
            CommandBase.ActiveTool = new DbTool { ToolInitPrimed = true, ToolClass = new DbToolClass { ToolType = ToolData.EnumToolType.LH_Syringe } };
            TaskVariables variables = CommandBase.taskVariables;
            CommandBase.taskVariables = new TaskVariables { PrimeVolume = 50, PrimeType = "AUTO" };
            CommandBase.InterPrimeCycles = 0;
            try
            {
                Assert.Equal(CompletionCode.ToolPrimingNotRequired, PrimeCommands.Instance.PrimeController(true, null, null, true));
            }
            finally
            {
                CommandBase.taskVariables = variables;
            }
        }

        [Fact]
        public void ALockThatMeetsTheDeckGivesBackCalibrationModeAndPausing()
        {
            // The deck 50 mm under the head: its drop to the pre-pickup Z of 80 mm meets it.
            m_instrument.StandardInput.WriteLine("surface 50");
            Assert.StartsWith("deck:", m_instrument.StandardOutput.ReadLine());
            EnumProcessMode mode = CommandBase.ProcessMode;

            Assert.ThrowsAny<Exception>(() => LockCommands.Instance.LockSystem());

            Assert.True(Calibration.Instance.ApplyCalibration);
            Assert.Equal(mode, CommandBase.ProcessMode);
            Assert.Equal(Status.Sys_Mode.SYS_IDLE, Status.SystemMode);
        }
    }
}
