using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Management;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using daltaRa.Common.CommandLogs;

namespace daltaRa.Sampler
{
    /// <summary>
    /// The serial port the sampler is driven through: 115200 baud, 8 data bits, no parity, one stop
    /// bit. Commands go out framed as STX ',' command ',' ETX.
    /// <para>The program names its ports COMn (the DefaultSerialPort setting holds n). Where the
    /// system names serial lines by device path instead, a link named COMn in the program folder
    /// (for example one made by the instrument stand-in) is the program's port COMn.</para>
    /// </summary>
    public class SamplerSerialPort : SerialPort
    {
        private const char STX = (char)2, ETX = (char)3;
        private static SamplerSerialPort m_instance;
        private static readonly object m_lock = new object();
        private readonly CommandLogsService m_commandLogs = new CommandLogsService();
        private string m_portName;

        public SamplerSerialPort()
        {
            BaudRate = 115200;
            Parity = Parity.None;
            DataBits = 8;
            StopBits = StopBits.One;
            ReadTimeout = 1000;
        }

        public static SamplerSerialPort Instance
        {
            get
            {
                lock (m_lock)
                {
                    if (m_instance == null)
                    {
                        m_instance = new SamplerSerialPort();
                    }
                    return m_instance;
                }
            }
        }

        /// <summary>
        /// What the port holds now, or empty when nothing waits (Mono's SerialPort waits out
        /// ReadTimeout and throws instead).
        /// </summary>
        public new string ReadExisting()
        {
            return BytesToRead == 0 ? string.Empty : base.ReadExisting();
        }

        public new string PortName
        {
            get { return m_portName ?? base.PortName; }
            set
            {
                m_portName = value;
                base.PortName = DevicePath(value);
            }
        }

        /// <summary>
        /// Sends the command framed for the sampler, e.g. "S,1" goes out as STX , S , 1 , ETX.
        /// </summary>
        public void SendCommand(string cmd)
        {
            m_commandLogs.AddCommandLogEvent("OUT", cmd.Split(',')[0], cmd);
            Write(string.Format("{0},{1},{2}", STX, cmd, ETX));
        }

        /// <summary>
        /// Mono's Open gives up on a pseudo-terminal (the instrument stand-in's line): once the port
        /// is open and set up it sets the DTR and RTS lines, which a pseudo-terminal does not have.
        /// There the port is opened by the same constructor Open uses, keeping the open, set-up
        /// line without the modem lines.
        /// </summary>
        public new void Open()
        {
            if (IsWindows)
            {
                base.Open();
                return;
            }
            const BindingFlags fields = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;
            Type streamType = typeof(SerialPort).Assembly.GetType("System.IO.Ports.SerialPortStream");
            object stream = FormatterServices.GetUninitializedObject(streamType);
            FieldInfo writeTimeout = streamType.GetField("write_timeout", fields);
            writeTimeout.SetValue(stream, int.MinValue);
            try
            {
                streamType.GetConstructors(fields)[0].Invoke(stream, new object[] { base.PortName, BaudRate, DataBits, Parity, StopBits,
                    DtrEnable, RtsEnable, Handshake, ReadTimeout, WriteTimeout, ReadBufferSize, WriteBufferSize });
            }
            catch (TargetInvocationException ex)
            {
                // The timeouts are set after the line is set up and before the modem lines.
                if ((int)writeTimeout.GetValue(stream) == int.MinValue)
                {
                    throw ex.InnerException;
                }
            }
            typeof(SerialPort).GetField("stream", fields).SetValue(this, stream);
            typeof(SerialPort).GetField("is_open", fields).SetValue(this, true);
        }

        private static bool IsWindows
        {
            get { return Path.DirectorySeparatorChar == '\\'; }
        }

        private static string DevicePath(string portName)
        {
            string link = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, portName ?? string.Empty);
            return (!IsWindows && File.Exists(link)) ? link : portName;
        }

        public static List<string> GetSerialportnames()
        {
            List<string> names = SerialPort.GetPortNames().ToList();
            if (!IsWindows)
            {
                names.AddRange(Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "COM*").Select(Path.GetFileName).Where(n => File.Exists(DevicePath(n))));
            }
            return names;
        }

        /// <summary>
        /// The ports as "COMn - caption", captions from Windows' device list where it has one for the
        /// port (e.g. "COM6 - USB Serial Port (COM6)"), and "USB Serial Port (COMn)" for the others.
        /// </summary>
        public static List<string> ExistingPortsList()
        {
            List<string> portNames = GetSerialportnames();
            List<string> ports = new List<string>();
            try
            {
                using (ManagementObjectSearcher searcher = new ManagementObjectSearcher("SELECT * FROM Win32_SerialPort"))
                {
                    foreach (ManagementBaseObject device in searcher.Get())
                    {
                        string name = device["DeviceID"].ToString();
                        if (portNames.Contains(name))
                        {
                            ports.Add(string.Format("{0} - {1}", name, device["Caption"]));
                        }
                    }
                }
            }
            catch (Exception)
            {
                // No device list (WMI) on this system: every port gets the plain caption below.
            }
            foreach (string name in portNames)
            {
                if (!ports.Any(p => p.Split('-')[0].Trim() == name))
                {
                    ports.Add(string.Format("{0} - USB Serial Port ({0})", name));
                }
            }
            return ports;
        }
    }
}
