using System.Diagnostics;
using System.IO;
using System.Threading;
using daltaRa.Accessories;
using daltaRa.Commands;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.Tasks.Shake;
using daltaRa.Tasks.TempControl;
using Xunit;

namespace daltaRa.Tests
{
    /// <summary>
    /// The accessory tasks against the instrument stand-in: their accessories, reached by class ID
    /// (AccessoryBase.AccCommand), talk over the stand-in's accessory bus (a vortex mixer at
    /// address 1, a temperature controller at address 2, as its command line places them).
    /// </summary>
    [Collection("ProgramDataFolder")]
    public class AccessoriesTests : IClassFixture<SamplerDatabase>, System.IDisposable
    {
        private const int Port = 7;
        private Process m_instrument;

        public AccessoriesTests()
        {
            string folder = System.AppDomain.CurrentDomain.BaseDirectory;
            string link = Path.Combine(folder, "COM" + Port);
            m_instrument = Process.Start(new ProcessStartInfo("mono", string.Format("\"{0}\" --link \"{1}\" --serial 4321 --bus 1=7505 --bus 2=7720",
                Path.Combine(folder, "InstrumentStub.exe"), link))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            });
            Assert.Contains(link, m_instrument.StandardOutput.ReadLine());
            Assert.Equal(Port, daltaRaSampler.Instance.Connect(false, true, true));
            CommandBase.ProcessMode = EnumProcessMode.EXECUTION;
        }

        public void Dispose()
        {
            CommandBase.ProcessMode = EnumProcessMode.Unknown;
            if (!m_instrument.HasExited)
            {
                m_instrument.Kill();
                m_instrument.WaitForExit();
            }
            // The killed stand-in leaves its link, whose pseudo-terminal may go to another process.
            File.Delete(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "COM" + Port));
            daltaRaSampler.Instance.SerialPortClose();
        }

        [Fact]
        public void TheTemperatureControlTaskRunsTheHeaterCoolerAtItsTemperature()
        {
            // The unit as the accessory scan records it: address 2, in and out port 1.
            SysData.UofW.Accessories.Add(DbAccessory.Create("7720", 0, "#2,I1,O1"));
            SysData.UofW.Accessories.SaveChanges();
            var task = new HeaterCooler();
            task.LoadVariables();
            task.Variables[EnumVarName.Temperature].Value = "37.5";

            Assert.Equal(TaskCompletion.Executed, task.Execute());

            // Running (8) its programme at 37.5 °C, read back as the monitor and manual screen do.
            Assert.Equal(8, (int)AccessoryBase.AccCommand(new object[] { -1, -1, -1 }, "Return_Status", "7720"));
            Assert.Equal("3750", (string)AccessoryBase.AccCommand(new object[] { -1, -1, -1 }, "Get_Rack_Temp", "7720"));
        }

        [Fact]
        public void TheHeaterCoolerKeepsAFractionalSetPointAsItSendsIt()
        {
            // As the task sends them: unit 0 at address 2, out and in port 1.
            Assert.Equal(1, (int)AccessoryBase.AccCommand(new object[] { 0, 2, 1, 1 }, "Initialize", "7720"));
            Assert.True((bool)AccessoryBase.AccCommand(new object[] { 37.5f, 0, AccData.HeaterCooler.EnumEndMode.None, 2, 1, 1 }, "SetSingleTemperature", "7720"));

            // The set point the temperature monitor waits for, in hundredths as sent.
            Assert.Equal(3750, AccData.HeaterCooler.Temp1);
        }

        [Fact]
        public void TheVortexMixTaskFindsTheMixerIdleAndItShakesForItsTime()
        {
            Assert.True(new VortexMix().InitVortexMixer(1));

            // As the task sends it: acceleration, speed, seconds, wait, address.
            Assert.Equal(CompletionCode.OK, AccessoryBase.AccCommand(new object[] { 1, 1000, 2, false, 1 }, VortexMixerCommands.SHAKER.ToString(), "7505"));
            Assert.False((bool)AccessoryBase.AccCommand(new object[] { 1 }, VortexMixerCommands.CHECK_CONNECTION.ToString(), "7505"));

            Thread.Sleep(2500);
            Assert.True((bool)AccessoryBase.AccCommand(new object[] { 1 }, VortexMixerCommands.CHECK_CONNECTION.ToString(), "7505"));
        }
    }
}
