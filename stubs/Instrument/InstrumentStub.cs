// Stand-in for the instrument: the sampler's firmware and its bootloader on a serial line, which
// can't be had here. It opens a pseudo-terminal, links its slave side where the program looks for
// its port, and answers what the program sends as the code reads the replies:
//   application: frames STX ',' <letter>[,args] ',' ETX, answered STX ',' <letter> ',' <cc>[,fields] ETX
//                (cc 0 success, 1 invalid command, 3 range error), with the EEPROM kept in memory;
//   bootloader:  raw bytes (ping, version, connect, erase, block writes with their check bytes),
//                the received blocks written to the --firmware file.
// An F move takes the time its speeds (mm/s) give, BUSY until then (the demo dongle's at once,
// meeting nothing); it stops where the head meets
// the deck (Deck.cs: a FAULT with the bumper fault, cleared by 'a'), where the firmware's RFID
// polling (v,3,1) sees a rack tag, or when braked or aborted (C). The coupling (j) takes the tool from
// the slot under the head when closing down on its top and leaves it there again when opening; the encoder (O) tells whether one is held. Other moves (t, L, e, r) finish
// at once. The positions it reports (Y, in steps) follow them. The RFID reader (v) reads the tag
// within its reach; the HED sensor reports a tool's magnet passed since the last status (state TOOLFOUND while moving). On its
// accessory bus (M) the accessories that --bus places answer (a vortex mixer, a temperature controller).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;

namespace InstrumentStub
{
    public static class Program
    {
        private const string Usage =
            "usage: InstrumentStub --link <path> [--offline 0|1] [--serial <n>] [--main-version <text>]\n" +
            "       [--p-version <text>] [--bootloader-version <major.minor>] [--eeprom <address>=<value>]...\n" +
            "       [--firmware <file>] [--verbose] [--rack <position>=<class>[:<serial>[:<class on it>]]]... [--tool <slot>=<class>:<serial>]...\n" +
            "       [--surface <z>] [--tilt <per mm X>,<per mm Y>] [--probe <mm>] [--toolrack <y>,<z>[,<top>]] [--accessory <position>=<class>]...\n" +
            "       [--bus [<out port>,<in port>,]<address>=<class>[:<serial>]]...\n" +
            "  --link       where the serial line is linked, e.g. <program folder>/COM7 for the program's COM7\n" +
            "  --offline    EEPROM 21, the offline flag (1 = demo dongle); default 0\n" +
            "  --eeprom 403=0  starts in the bootloader (no application firmware)\n" +
            "  --firmware   file the bootloader appends the erases and written blocks to\n" +
            "  the deck settings (Deck.cs) may also be typed while it runs, one a line: rack 3=0010, probe 0";

        public static int Main(string[] args)
        {
            var options = new Dictionary<string, string>();
            var eeprom = new List<string>();
            var deck = new Deck();
            for (int i = 0; i < args.Length; i++)
            {
                string name = args[i].TrimStart('-');
                if (name == "verbose") { options[name] = "1"; continue; }
                if (!args[i].StartsWith("--") || i + 1 >= args.Length) { Console.Error.WriteLine(Usage); return 2; }
                if (name == "eeprom") eeprom.Add(args[i + 1]);
                else if (!deck.Set(name, args[i + 1])) options[name] = args[i + 1];
                i++;
            }
            if (!options.ContainsKey("link")) { Console.Error.WriteLine(Usage); return 2; }

            var device = new Instrument(options, eeprom, deck);
            var pty = new Pty();
            try
            {
                pty.Link(options["link"]);
            }
            catch (IOException ex)
            {
                Console.Error.WriteLine(ex.Message);
                return 1;
            }
            Console.WriteLine("Instrument stand-in on {0}, linked as {1}", pty.SlavePath, Path.GetFullPath(options["link"]));
            // The deck's user: settings typed on the input change the deck while it runs.
            new Thread(() =>
            {
                string line;
                while ((line = Console.In.ReadLine()) != null)
                {
                    string[] setting = line.Trim().TrimStart('-').Split(new[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
                    try
                    {
                        lock (device) Console.WriteLine(setting.Length == 2 && deck.Set(setting[0], setting[1]) ? "deck: " + line.Trim() : "not a deck setting: " + line);
                    }
                    catch (FormatException) { Console.WriteLine("not a deck setting: " + line); }
                }
            }) { IsBackground = true }.Start();
            device.Run(pty);
            return 0;
        }
    }

    internal sealed class Instrument
    {
        private const byte STX = 2, ETX = 3;
        // Command letters the firmware knows (the sampler's command table); others are INVALID_COMMAND.
        private const string Commands = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcefghijklmnopqrstuvwxyz";
        private const int StateIdle = 1, StateBusy = 2, StateFault = 4, StateToolFound = 24;
        private const int FaultBumper = 4;
        private const int SensorMainsPower = 8;
        // EEPROM addresses the stand-in reads itself.
        private const int SerialNumberAddress = 18, PBootstrapAddress = 403, FInitAddress = 436, OfflineAddress = 21;
        private const int CalibrationValues = 18;   // calibration sits at EEPROM 0..17
        private const int CalToolRackY = 10, CalToolRackZ = 11, CalDate = 15;
        // Flash of the processors: 512 KB with a 16 KB bootloader, erased in 4 KB pages.
        private const int FlashSize = 524288, BootloaderSize = 16384, PageSize = 4096;

        private readonly Dictionary<int, float> m_eeprom = new Dictionary<int, float>();
        private readonly float[] m_position = new float[7];   // steps: X, Y, Z, F, G, R, P
        // The drive: steps per mm of X, Y, Z, F, G and P, per degree of R.
        private static readonly float[] StepsPerUnit = { 33.333f, 52.4934f, 196.85f, 196.85f, 196.85f, 56.2963f, 196.85f };
        private const int Z = 2, F = 3, G = 4, P = 6;
        private const float Keep = -1000;
        private const float FootBearing = 9;   // the F frame's foot mode NORMALSPEEDONBEAR
        private const float PlungerTravel = 70;   // mm; the plunger homes to the end of its travel
        private readonly string m_mainVersion, m_pVersion, m_firmwareFile;
        private readonly byte m_bootMajor, m_bootMinor;
        private readonly bool m_verbose;
        private Pty m_pty;
        private readonly Deck m_deck;
        // The move under way: each axis from m_from to m_to (mm, degrees for R) at m_speed from
        // m_moveStart; a move that ends against something ends in the bumper fault.
        private readonly float[] m_from = new float[7], m_to = new float[7], m_speed = new float[7];
        private DateTime m_moveStart;
        // X where the last status found the head (or the move started): the HED sensor's find is
        // kept until a status asks for it, as a magnet passed between two polls counts.
        private float m_sensedFromX;
        private bool m_endsInContact;
        private int m_fault;
        // The tool in the coupling (class, serial, lock), taken from the tool rack.
        private string[] m_heldTool;
        // The RFID reader: what its last read found (sent on v,0), and the firmware's tag polling.
        private string m_rfidBuffer = string.Empty;
        private bool m_tagPolling, m_rfidBlocked;
        // What the accessories on the bus (M) hold, by their place ("<out port>,<in port>,<address>=<class>[:<serial>]").
        private sealed class BusAccessory
        {
            public readonly Dictionary<int, string> Eeprom = new Dictionary<int, string>();
            public int MixerSeconds;
            public DateTime MixerRunsUntil = DateTime.MinValue;
            public bool HeaterCoolerRunning;
            public float HeaterCoolerSetpoint = 2000;
        }
        private readonly Dictionary<string, BusAccessory> m_bus = new Dictionary<string, BusAccessory>();

        // Bootloader state: which processor it programs ('M' main, 'P' secondary), or none.
        private char m_bootTarget;
        private bool m_erased;
        private int m_blocksWritten;
        private readonly List<byte> m_pending = new List<byte>();

        public Instrument(Dictionary<string, string> options, List<string> eeprom, Deck deck)
        {
            m_deck = deck;
            m_mainVersion = Option(options, "main-version", "1-60");
            m_pVersion = Option(options, "p-version", "1-20");
            string[] boot = Option(options, "bootloader-version", "1.6").Split('.');
            m_bootMajor = byte.Parse(boot[0]);
            m_bootMinor = byte.Parse(boot.Length > 1 ? boot[1] : "0");
            m_firmwareFile = Option(options, "firmware", null);
            m_verbose = options.ContainsKey("verbose");

            m_eeprom[PBootstrapAddress] = 1;   // application firmware present
            m_eeprom[FInitAddress] = 1700;     // F axis initialisation value set
            // Calibrated (YYMMDD), with the tool rack where demo mode puts it; no deck corrections.
            m_eeprom[CalDate] = 240101;
            m_eeprom[CalToolRackY] = -32;
            m_eeprom[CalToolRackZ] = 33;
            m_eeprom[SerialNumberAddress] = Parse(Option(options, "serial", "1001"));
            m_eeprom[OfflineAddress] = Parse(Option(options, "offline", "0"));
            foreach (string setting in eeprom)
            {
                string[] pair = setting.Split('=');
                m_eeprom[int.Parse(pair[0])] = Parse(pair[1]);
            }
            if (Read(PBootstrapAddress) == 0) EnterBootloader('M');
        }

        private static string Option(Dictionary<string, string> options, string name, string fallback)
        {
            return options.TryGetValue(name, out string value) ? value : fallback;
        }

        private static float Parse(string text)
        {
            return float.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
        }

        private static string Text(float value)
        {
            return value.ToString("R", CultureInfo.InvariantCulture);
        }

        private float Read(int address)
        {
            return m_eeprom.TryGetValue(address, out float value) ? value : 0f;
        }

        public void Run(Pty pty)
        {
            m_pty = pty;
            var frame = new List<byte>();
            bool inFrame = false;
            byte[] buffer = new byte[4096];
            while (true)
            {
                int n = pty.Read(buffer, 1000);
                if (m_bootTarget != '\0')
                {
                    // The bootloader starts the application once a programmed flash has had a quiet
                    // second after its last block.
                    if (n == 0 && m_erased && m_blocksWritten > 0) LeaveBootloader();
                    for (int i = 0; i < n; i++) m_pending.Add(buffer[i]);
                    if (n > 0) Bootloader();
                    continue;
                }
                for (int i = 0; i < n; i++)
                {
                    byte b = buffer[i];
                    if (b == STX) { frame.Clear(); inFrame = true; }
                    else if (b == ETX && inFrame) { inFrame = false; Command(Encoding.GetEncoding(28591).GetString(frame.ToArray())); }
                    else if (inFrame) frame.Add(b);
                    // Bytes outside a frame (e.g. a bootloader ping) get no answer from the application.
                }
            }
        }

        #region Application

        private void Command(string content)
        {
            lock (this) Application(content);
        }

        private void Application(string content)
        {
            // The frame holds ',' body ','.
            string body = content.StartsWith(",") ? content.Substring(1) : content;
            if (body.EndsWith(",")) body = body.Substring(0, body.Length - 1);
            string[] fields = body.Split(',');
            string letter = fields[0];
            Log("<- " + body);

            if (letter.Length != 1 || Commands.IndexOf(letter[0]) < 0)
            {
                Reply(letter, 1);
                return;
            }

            switch (letter[0])
            {
                case 'S':   // memory data: 1 main firmware version, 2 secondary processor version, 3 serial number
                    string which = Arg(fields, 1);
                    if (which == "1") Reply("S", 0, m_mainVersion);
                    else if (which == "2") Reply("S", 0, m_pVersion);
                    else if (which == "3") Reply("S", 0, ((int)Read(SerialNumberAddress)).ToString(CultureInfo.InvariantCulture));
                    else Reply("S", 3);
                    break;

                case 'W':   // EEPROM: W,0,address reads, W,1,address,value writes
                    if (!int.TryParse(Arg(fields, 2), out int address) || address < 0) { Reply("W", 3); break; }
                    if (Arg(fields, 1) == "0") Reply("W", 0, Text(Read(address)));
                    else if (Arg(fields, 1) == "1" && float.TryParse(Arg(fields, 3), NumberStyles.Float, CultureInfo.InvariantCulture, out float value))
                    {
                        m_eeprom[address] = value;
                        Reply("W", 0);
                    }
                    else Reply("W", 3);
                    break;

                case 'U':   // status
                    Status("U");
                    break;

                case 'Y':   // positions in steps
                    Settle();
                    Reply("Y", 0, m_position.Select(Text).ToArray());
                    break;

                case 'g':   // read calibration
                    Reply("g", 0, Enumerable.Range(0, CalibrationValues).Select(a => Text(Read(a))).ToArray());
                    break;

                case 'f':   // write calibration: the values in EEPROM order
                    for (int i = 1; i < fields.Length && i <= CalibrationValues; i++)
                    {
                        if (float.TryParse(fields[i], NumberStyles.Float, CultureInfo.InvariantCulture, out float cal)) m_eeprom[i - 1] = cal;
                    }
                    Reply("f", 0);
                    break;

                case 'x':   // wait for done: the ack now, the status frame once the move has ended
                    Reply("x", 0);
                    new Thread(() =>
                    {
                        do Thread.Sleep(50); while (Moving());
                        lock (this) Status("x");
                    }) { IsBackground = true }.Start();
                    break;

                case 'T':   // hardware: X/Y/Z opto, D1-D4, vial, battery and bumper voltage, power source (1 mains), humidity, temperature
                    Reply("T", 0, "0", "0", "0", "0", "0", "0", "0", "0", "0", "0", "1", "0", "0");
                    break;

                case 'F':   // move all: F,mode,X,Xs,Y,Ys,Z,Zs,F,Fs,G,Gs,R,Rs,P,Ps (mm, -1000 keeps an axis; speeds mm/s)
                    StartMove(fields);
                    Reply("F", 0);
                    break;

                case 'C':   // abort (C,0) or brake (C,1): the axes stop where they are
                    Settle();
                    for (int axis = 0; axis < 7; axis++) Hold(axis);
                    m_endsInContact = false;
                    Reply("C", 0);
                    break;

                case 'a':   // clear the fault
                    m_fault = 0;
                    Reply("a", 0);
                    break;

                case 'v':   // RFID: v,1,<reader command> CR; v,0 the reader's reply; v,2 buffer blocking; v,3 firmware tag polling
                    Rfid(Arg(fields, 1), Arg(fields, 2));
                    break;

                case 't':   // foot/Z move: t,mode,FZ,FZG,speed,skim; Z drops by FZ, the foot (mode 0/2) and guide (1/2) follow
                    Settle();
                    float fz = Number(fields, 2), fzg = Number(fields, 3), skim = Number(fields, 5);
                    int mode = (int)Number(fields, 1), up = fz < 0 ? -1 : 1;
                    MoveBy(Z, -fz - up * skim);
                    if (mode == 0 || mode == 2) MoveBy(F, fz);
                    if (mode == 1 || mode == 2) MoveBy(G, fz);
                    if (fzg > 0) MoveBy(G, -up * fzg);
                    Reply("t", 0);
                    break;

                case 'L':   // plunger: L,0,steps,... to a step position; L,1,mm,... by a distance
                    Settle();
                    if (Arg(fields, 1) == "0") m_position[P] = Number(fields, 2);
                    else MoveBy(P, Number(fields, 2));
                    Hold(P);
                    Reply("L", 0);
                    break;

                case 'e':   // plunger home
                    Settle();
                    MoveTo(P, PlungerTravel);
                    Reply("e", 0);
                    break;

                case 'r':   // set the positions: r,X,Y,Z,F,G,R,P (mm)
                    Settle();
                    for (int axis = 0; axis < 7; axis++) MoveTo(axis, Number(fields, 1 + axis));
                    Reply("r", 0);
                    break;

                case 'j':   // tool coupling: j,1 opens it (a tool held is left in the slot under the head), j,0 closes it (on the tool in the slot under it, the head down on its top)
                    Settle();
                    if (Arg(fields, 1) == "1" && m_heldTool != null && m_deck.PutTool(Now(0), Now(1), m_heldTool)) m_heldTool = null;
                    else if (Arg(fields, 1) == "0" && m_heldTool == null) m_heldTool = m_deck.TakeTool(Now(0), Now(1), Now(Z));
                    Reply("j", 0);
                    break;

                case 'O':   // tool encoder reading: -300 with a tool in the coupling, 300 without (the program's windows are -150..-500 and 50..500)
                    Reply("O", 0, m_heldTool != null ? "-300" : "300");
                    break;

                case 'N':   // soft reset: restarts into the bootloader while the bootstrap flag is 0
                    Reply("N", 0);
                    if (Read(PBootstrapAddress) == 0) EnterBootloader('M');
                    break;

                case 'w':   // download mode: w,1 hands the line to the secondary processor's bootloader
                    Reply("w", 0);
                    if (Arg(fields, 1) == "1") EnterBootloader('P');
                    break;

                case 'M':   // accessory pass-through: M,out port,in port,<address><command> EOT
                    Accessory(Arg(fields, 1) + "," + Arg(fields, 2), string.Join(",", fields.Skip(3)));
                    break;

                default:    // moves, pumps, switches, LEDs...: accepted
                    Reply(letter, 0);
                    break;
            }
        }

        /// <summary>
        /// The accessory bus: the accessory that the deck's --bus places at these ports and address
        /// answers (elsewhere the ack with no reply, as where nothing is cabled). It echoes its
        /// address and the command letter, then its data and EOT: W gives its class, E0/E1 with
        /// an address character read and write its EEPROM (45 its serial); the temperature
        /// controller (7720) answers its own commands, any other class those of the vortex mixer.
        /// </summary>
        private void Accessory(string ports, string message)
        {
            string address = new string(message.TakeWhile(char.IsDigit).ToArray());
            string command = message.Substring(address.Length).TrimEnd('\x04');
            string place = ports + "," + address;
            string[] placed = m_deck.OnBus(place);
            if (placed == null || command.Length == 0)
            {
                Reply("M", 0);
                return;
            }
            // An accessory placed anew (typed on the input) starts afresh.
            string key = place + "=" + string.Join(":", placed);
            if (!m_bus.TryGetValue(key, out BusAccessory acc))
            {
                m_bus[key] = acc = new BusAccessory();
                if (placed.Length > 1) acc.Eeprom[45] = placed[1];
            }
            string data;
            if (command[0] == 'W') data = placed[0];
            else if (command[0] == 'E' && command.Length > 2) data = Eeprom(acc, command[1] == '1', command[2], command.Substring(3));
            else if (placed[0] == "7720") data = HeaterCooler(acc, command[0], command.Substring(1));
            else data = VortexMixer(acc, command[0], command.Substring(1));
            Reply("M", 0, address + command[0] + data + "\x04");
        }

        private static string Eeprom(BusAccessory acc, bool write, char address, string value)
        {
            if (write) acc.Eeprom[address] = value;
            return write ? ((char)20).ToString() : acc.Eeprom.TryGetValue(address, out string stored) ? stored : "0";
        }

        /// <summary>
        /// Q gives the state ('0' + 6 idle, + 10 running); A, S and T set acceleration, speed and
        /// run time, G runs for that time, X stops; these answer the success code 20.
        /// </summary>
        private string VortexMixer(BusAccessory acc, char letter, string value)
        {
            const char Success = (char)20;
            switch (letter)
            {
                case 'F': return "1-4";
                case 'Q': return ((char)('0' + (DateTime.Now < acc.MixerRunsUntil ? 10 : 6))).ToString();
                case 'T': acc.MixerSeconds = (int)Number(new[] { value }, 0); return Success.ToString();
                case 'G': acc.MixerRunsUntil = DateTime.Now.AddSeconds(acc.MixerSeconds); return Success.ToString();
                case 'X': acc.MixerRunsUntil = DateTime.MinValue; return Success.ToString();
                default: return Success.ToString();
            }
        }

        /// <summary>
        /// Q gives the state, 1 idle or 8 running the programme that G starts and X stops; A sets
        /// the temperature (hundredths of a degree) that J reports while it runs, 2000 otherwise.
        /// </summary>
        private string HeaterCooler(BusAccessory acc, char letter, string value)
        {
            switch (letter)
            {
                case 'Q': return acc.HeaterCoolerRunning ? "8" : "1";
                case 'A': acc.HeaterCoolerSetpoint = Number(new[] { value }, 0); return string.Empty;
                case 'G': acc.HeaterCoolerRunning = true; return string.Empty;
                case 'X': acc.HeaterCoolerRunning = false; return string.Empty;
                case 'J': return Text(acc.HeaterCoolerRunning ? acc.HeaterCoolerSetpoint : 2000);
                default: return string.Empty;
            }
        }

        private static float Number(string[] fields, int index)
        {
            return float.TryParse(Arg(fields, index), NumberStyles.Float, CultureInfo.InvariantCulture, out float value) ? value : Keep;
        }

        private void MoveTo(int axis, float mm)
        {
            if (mm != Keep) m_position[axis] = (float)Math.Round(mm * StepsPerUnit[axis]);
            Hold(axis);
        }

        private void MoveBy(int axis, float mm)
        {
            m_position[axis] = (float)Math.Round(m_position[axis] + mm * StepsPerUnit[axis]);
            Hold(axis);
        }

        /// <summary>The axis stays where it is (its position in steps).</summary>
        private void Hold(int axis)
        {
            m_from[axis] = m_to[axis] = m_position[axis] / StepsPerUnit[axis];
            m_speed[axis] = 0;
        }

        /// <summary>Where the axis is now, mm.</summary>
        private float Now(int axis)
        {
            float d = m_to[axis] - m_from[axis];
            if (d == 0 || m_speed[axis] <= 0) return m_to[axis];
            float travelled = (float)(DateTime.Now - m_moveStart).TotalSeconds * m_speed[axis];
            return travelled >= Math.Abs(d) ? m_to[axis] : m_from[axis] + Math.Sign(d) * travelled;
        }

        private bool Moving()
        {
            lock (this) return Enumerable.Range(0, 7).Any(axis => Now(axis) != m_to[axis]);
        }

        /// <summary>The positions in steps brought up to now; a move that has ended against something faults.</summary>
        private void Settle()
        {
            for (int axis = 0; axis < 7; axis++) m_position[axis] = (float)Math.Round(Now(axis) * StepsPerUnit[axis]);
            if (m_endsInContact && !Moving())
            {
                m_endsInContact = false;
                m_fault = FaultBumper;
                Log("contact at X " + Text(m_to[0]) + " Y " + Text(m_to[1]) + " Z " + Text(m_to[Z]) + " F " + Text(m_to[F]) + " R " + Text(m_to[5]));
            }
        }

        /// <summary>
        /// Starts an F move from where the axes are: it ends early where the head first meets the
        /// deck (or, upwards past it, the foot rotation's home flag), or where armed RFID polling
        /// brings a rack tag within the reader's reach.
        /// </summary>
        private void StartMove(string[] fields)
        {
            Settle();
            m_fault = 0;
            // The demo dongle has no axes: its moves end at once and meet nothing.
            bool dongle = Read(OfflineAddress) == 1;
            for (int axis = 0; axis < 7; axis++)
            {
                float target = Number(fields, 2 + 2 * axis), speed = Number(fields, 3 + 2 * axis);
                m_from[axis] = m_position[axis] / StepsPerUnit[axis];
                m_to[axis] = target == Keep ? m_from[axis] : target;
                m_speed[axis] = speed > 0 && !dongle ? speed : 0;
            }
            m_moveStart = DateTime.Now;
            m_sensedFromX = m_from[0];
            if (dongle)
            {
                m_endsInContact = false;
                return;
            }

            // The share of the way (0..1) at which the move ends.
            float end = 1, length = new[] { 0, 1, Z, F }.Max(a => Math.Abs(m_to[a] - m_from[a]));
            // The rack scan's moves (foot mode NORMALSPEEDONBEAR) run the foot bearing on the deck.
            bool bearing = Number(fields, 1) == FootBearing;
            bool touching = m_deck.Touches(m_from[0], m_from[1], m_from[Z], m_from[F], bearing);
            int steps = (int)Math.Ceiling(length / 0.01f);
            for (int i = 1; i <= steps; i++)
            {
                float s = (float)i / steps;
                bool touches = m_deck.Touches(At(0, s), At(1, s), At(Z, s), At(F, s), bearing);
                // A move that starts touching ends at once, unless it lifts the foot off (Z + F falling).
                if (touches && (!touching || i == 1 && m_to[Z] + m_to[F] >= m_from[Z] + m_from[F])) { end = touching ? 0 : s; break; }
                touching = touches;
            }
            const int R = 5;
            if (m_from[R] < Deck.RotationStop && m_to[R] > Deck.RotationStop)
                end = Math.Min(end, (Deck.RotationStop - m_from[R]) / (m_to[R] - m_from[R]));
            bool contact = end < 1;
            if (m_tagPolling && m_to[0] != m_from[0])
            {
                float? tag = m_deck.FirstTagOnTheWay(m_from[0], m_to[0], m_from[1]);
                float share = tag.HasValue ? (tag.Value - m_from[0]) / (m_to[0] - m_from[0]) : 1;
                if (share < end) { end = share; contact = false; m_tagPolling = false; }
            }
            if (end < 1)
            {
                float[] stop = Enumerable.Range(0, 7).Select(a => At(a, end)).ToArray();
                Array.Copy(stop, m_to, 7);
            }
            m_endsInContact = contact;
        }

        private float At(int axis, float share)
        {
            return m_from[axis] + (m_to[axis] - m_from[axis]) * share;
        }

        /// <summary>
        /// v,1,RBnn reads block nn of the tag within reach ("?" when none is), v,1,WBnn...
        /// writes it, v,1,MOF measures the coil's frequency (kHz); v,0 hands over what the reader
        /// has, nothing (the reader has not answered) as "v,0,", as the program reads an empty reply;
        /// v,2,1 blocks its buffer, v,2,0 unblocks it.
        /// </summary>
        private void Rfid(string mode, string command)
        {
            Settle();
            float x = m_position[0] / StepsPerUnit[0], y = m_position[1] / StepsPerUnit[1];
            switch (mode)
            {
                case "0":
                    // Unblocked (v,2,0), the reader also hands over an accessory tag within its reach.
                    string reply = m_rfidBuffer != string.Empty || m_rfidBlocked || !m_deck.SeesAccessoryTag(x, y) ? m_rfidBuffer : m_deck.ReadTag(x, y, 5);
                    m_rfidBuffer = string.Empty;
                    Reply("v", 0, reply, string.Empty);
                    return;
                case "1":
                    if (command.StartsWith("RB") && int.TryParse(command.Substring(2), out int block))
                        m_rfidBuffer = m_deck.ReadTag(x, y, block, (m_position[Z] / StepsPerUnit[Z]) + (m_position[F] / StepsPerUnit[F])) ?? "?";
                    else if (command.StartsWith("WB") && command.Length >= 4 && int.TryParse(command.Substring(2, 2), out block))
                        m_rfidBuffer = m_deck.WriteTag(x, y, block, command.Substring(4)) ? string.Empty : "?";
                    else if (command == "MOF")
                        m_rfidBuffer = "13560";
                    break;
                case "2":
                    m_rfidBlocked = command == "1";
                    break;
                case "3":
                    m_tagPolling = command == "1";
                    break;
            }
            Reply("v", 0);
        }

        private static string Arg(string[] fields, int index)
        {
            return index < fields.Length ? fields[index].Trim() : string.Empty;
        }

        /// <summary>Status layout: state, axes moving, failure fault, sensors, spare, one character each.</summary>
        private void Status(string letter)
        {
            Settle();
            int moving = 0;
            for (int axis = 0; axis < 7; axis++) if (Now(axis) != m_to[axis]) moving |= 1 << axis;
            float x = m_position[0] / StepsPerUnit[0], y = m_position[1] / StepsPerUnit[1];
            int state = moving != 0 ? (m_deck.SeesToolMagnet(m_sensedFromX, x, y) ? StateToolFound : StateBusy) : m_fault != 0 ? StateFault : StateIdle;
            m_sensedFromX = x;
            Reply(letter, 0, ((char)('0' + state)).ToString(), ((char)('0' + moving)).ToString(), ((char)('0' + m_fault)).ToString(),
                ((char)('0' + SensorMainsPower)).ToString(), "@");
        }

        private void Reply(string letter, int cc, params string[] fields)
        {
            var sb = new StringBuilder();
            sb.Append((char)STX).Append(',').Append(letter).Append(',').Append(cc);
            foreach (string field in fields) sb.Append(',').Append(field);
            sb.Append((char)ETX);
            Log("-> " + sb.ToString(1, sb.Length - 2));
            m_pty.Write(Encoding.ASCII.GetBytes(sb.ToString()));
        }

        #endregion

        #region Bootloader

        private void EnterBootloader(char target)
        {
            m_bootTarget = target;
            m_erased = false;
            m_blocksWritten = 0;
            m_pending.Clear();
            Log(string.Format("bootloader {0}.{1} for processor {2}", m_bootMajor, m_bootMinor, target));
        }

        private void LeaveBootloader()
        {
            Log("bootloader done: " + m_blocksWritten + " blocks written to processor " + m_bootTarget + ", application started");
            m_bootTarget = '\0';
        }

        private bool NewProtocol
        {
            // From bootloader 1.6 each block ends with two check bytes and is answered with them.
            get { return m_bootMajor > 1 || (m_bootMajor == 1 && m_bootMinor >= 6); }
        }

        private void Bootloader()
        {
            while (m_pending.Count > 0)
            {
                byte command = m_pending[0];
                if (command == 0xC3)            // ping
                {
                    Send(0xC3, (byte)'K');
                    m_pending.RemoveAt(0);
                }
                else if (command == 0xC4)       // version
                {
                    Send(0xC4, m_bootMajor, m_bootMinor);
                    m_pending.RemoveAt(0);
                }
                else if (command == 0xC1)       // connect
                {
                    Send(m_bootMajor, (byte)'K');
                    m_pending.RemoveAt(0);
                }
                else if (command == 'E' || command == 'C')   // erase the application (or config) flash
                {
                    int pages = (FlashSize - BootloaderSize) / PageSize;
                    var reply = new List<byte> { (byte)pages };
                    reply.AddRange(Enumerable.Repeat((byte)'.', pages));   // one byte per erased page
                    reply.Add((byte)'K');
                    Send(reply.ToArray());
                    m_erased = true;
                    m_blocksWritten = 0;
                    Record(m_bootTarget + " erase");
                    m_pending.RemoveAt(0);
                }
                else if (!m_erased)             // blocks follow an erase; other bytes (e.g. application frames) are dropped
                {
                    m_pending.RemoveAt(0);
                }
                else                            // block: length, option, address (3 bytes), data, check
                {
                    int length = command, tail = NewProtocol ? 2 : 1;
                    if (m_pending.Count < 5 + length + tail) return;
                    byte[] block = m_pending.Skip(5).Take(length).ToArray();
                    int address = (m_pending[2] << 16) | (m_pending[3] << 8) | m_pending[4];
                    bool ok = true;
                    if (NewProtocol)
                    {
                        // Running sum over the block, every third byte subtracted, sent negated.
                        int crc = 0;
                        for (int i = 0; i < block.Length; i++) crc += (i % 3 == 0) ? -block[i] : block[i];
                        byte low = (byte)(-crc & 0xFF), high = (byte)(-((crc >> 8) & 0xFF) & 0xFF);
                        ok = m_pending[5 + length] == low && m_pending[6 + length] == high;
                        Send(low, high, (byte)(ok ? 'K' : 'N'));
                    }
                    else
                    {
                        Send((byte)'K');
                    }
                    if (ok)
                    {
                        m_blocksWritten++;
                        Record(string.Format("{0} {1:X6} {2}", m_bootTarget, address, BitConverter.ToString(block).Replace("-", "")));
                    }
                    m_pending.RemoveRange(0, 5 + length + tail);
                }
            }
        }

        private void Send(params byte[] bytes)
        {
            m_pty.Write(bytes);
        }

        private void Record(string line)
        {
            Log("flash " + (line.Length > 40 ? line.Substring(0, 40) + "..." : line));
            if (m_firmwareFile != null) File.AppendAllText(m_firmwareFile, line + Environment.NewLine);
        }

        #endregion

        private void Log(string text)
        {
            if (m_verbose) Console.WriteLine(text.Replace("\x04", "<EOT>").Replace("\r", "<CR>"));
        }
    }
}
