using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using daltaRa.BusinessLayer.Debug;
using daltaRa.BusinessLayer.Import;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Sampler;
using Xunit;

namespace daltaRa.Tests
{
    /// <summary>
    /// The program's database (settings from the seed data) in an empty data folder, for the
    /// sampler tests.
    /// </summary>
    public sealed class SamplerDatabase : IDisposable
    {
        public SamplerDatabase()
        {
            daltaRaSpecialFolders.RootFolderOverride = Path.Combine(Path.GetTempPath(), "daltaRa.Tests." + Guid.NewGuid().ToString("N"));
            daltaRaSpecialFolders.CheckFolderExists(daltaRaSpecialFolders.DatabaseFolder);
            // As the program starts: the audit trails, the main database, the workflow run log.
            Assert.True(AuditTrailsData.OpenAuditTrailsDatabase());
            Assert.True(SysData.OpenDatabase());
            WFData.OpenDatabase("WFRunDataBase");
            daltaRaSpecialFolders.CheckFolderExists(daltaRaSpecialFolders.SettingsFolder);
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProgramData", "Data", "Settings", "Settings.csv"), Path.Combine(daltaRaSpecialFolders.SettingsFolder, "Settings.csv"));
            new ImportService().ImportSettings(false);
        }

        public void Dispose()
        {
            SysData.Dispose();
            AuditTrailsData.CleanUpAfterTesting();
            WFData.CleanUpAfterTesting();
            // The program hands its debug lines to the first audit trail service it makes (through
            // SysDebug's event); that one writes to the folder removed below, so it is let go.
            typeof(SysDebug).GetField("ReportAuditEventDebug", BindingFlags.Static | BindingFlags.NonPublic).SetValue(null, null);
            SysDebug.methodPointerAdded = false;
            SysData.debugService = new DebugService();
            Directory.Delete(daltaRaSpecialFolders.RootFolderOverride, true);
        }
    }

    /// <summary>
    /// daltaRaSampler against the instrument stand-in, reached as the program's port COM7: the
    /// stand-in links its serial line as COM7 in the program folder.
    /// </summary>
    [Collection("ProgramDataFolder")]
    public class SamplerTests : IClassFixture<SamplerDatabase>, IDisposable
    {
        private const int Port = 7;
        // One instrument for the whole run: the program exits when the serial number changes.
        private const string Serial = "4321";
        private Process m_instrument;

        private static string Folder
        {
            get { return AppDomain.CurrentDomain.BaseDirectory; }
        }

        private void StartInstrument(params string[] options)
        {
            string link = Path.Combine(Folder, "COM" + Port);
            var start = new ProcessStartInfo("mono", string.Format("\"{0}\" --link \"{1}\" --serial {2} {3}",
                Path.Combine(Folder, "InstrumentStub.exe"), link, Serial, string.Join(" ", options)))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            m_instrument = Process.Start(start);
            // Its first line says where the line is linked.
            Assert.Contains(link, m_instrument.StandardOutput.ReadLine());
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

        [Fact]
        public void ConnectReadsTheFirmwareVersionsAndTheSerialNumber()
        {
            StartInstrument();

            Assert.Equal(Port, daltaRaSampler.Instance.Connect(false, true, true));

            Assert.True(daltaRaSampler.Instance.IsConnected);
            Assert.Equal("1-60:1-20", SysData.UofW.Settings.GetSingle("FirmwareVersion").Value);
            Assert.Equal(Serial, daltaRaSampler.Instance.GetInstrumentSerialNumber());
            Assert.Equal(Port.ToString(), SysData.UofW.Settings.GetSingle("DefaultSerialPort").Value);
        }

        [Fact]
        public void AnEepromWriteIsReadBack()
        {
            StartInstrument();
            Assert.Equal(Port, daltaRaSampler.Instance.Connect(false, true, true));

            Assert.True(daltaRaSampler.Instance.WriteEEPROM(EEPROM.K_DATA_ADDRESS_START, 12.5f));
            Assert.Equal(12.5f, daltaRaSampler.Instance.ReadEEPROM_asFloat(EEPROM.K_DATA_ADDRESS_START));
        }

        [Fact]
        public void PositionsSetInMillimetresAreReadBackFromTheInstrumentsSteps()
        {
            StartInstrument();
            Assert.Equal(Port, daltaRaSampler.Instance.Connect(false, true, true));

            Assert.Equal(CompletionCode.SUCCESS, daltaRaSampler.Instance.SecretSquirrel(X: 400, Z: 120, P: 35));
            Assert.True(daltaRaSampler.Instance.GetPosition(false));

            // One step is at most 0.03 mm.
            Assert.Equal(400f, daltaRaSampler.Instance.mm_X, 1);
            Assert.Equal(120f, daltaRaSampler.Instance.mm_Z, 1);
            Assert.Equal(35f, daltaRaSampler.Instance.mm_P, 1);
        }

        [Fact]
        public void AnInstrumentThatDoesNotAnswerIsNotConnected()
        {
            // Waiting in its bootloader, the instrument gives no reply to the version request.
            StartInstrument("--eeprom", "403=0");

            Assert.Equal(-1, daltaRaSampler.Instance.Connect(false, true, true));
            Assert.False(daltaRaSampler.Instance.IsConnected);
        }

        [Fact]
        public void TheCalibrationIsReadFromTheInstrumentAndConvertsBothWays()
        {
            // X offset 1.5 mm, X gradient 0.002, Z offset -0.8 mm, rear Z gradient 0.001.
            StartInstrument("--eeprom", "0=1.5", "--eeprom", "3=0.002", "--eeprom", "2=-0.8", "--eeprom", "5=0.001");
            Assert.Equal(Port, daltaRaSampler.Instance.Connect(false, true, true));

            Assert.Equal(CalibLoad.SUCCESS, Calibration.Instance.LoadCalibData(true));
            Assert.Equal(-32f, Calibration.Instance.ToolRackOffset_Y);

            var axis = Calibration.Instance.Cal_XYZ(100f, 0f, 120f, 20f, 1, true, true);
            Assert.Equal(100f + 1.5f + 0.2f, axis[0], 3);
            Assert.Equal(120f - 0.8f + 0.1f, axis[2], 3);
            var deck = Calibration.Instance.Cal_XYZ(axis[0], axis[1], axis[2], 20f, -1, true, true);
            Assert.Equal(100f, deck[0], 3);
            Assert.Equal(0f, deck[1], 3);
            Assert.Equal(120f, deck[2], 3);
        }
    }
}
