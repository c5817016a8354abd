// Stand-in for the instrument's deck: what stands on it and what the head meets there, as its
// user sets it on the command line (or types it on the stand-in's input while it runs):
//   --rack <deck position>=<rack class>[:<serial>[:<class of the rack on it>]]  a rack whose RFID tag holds its
//                                             class (positions 1..16) and serial (a vortex mixer's, 4 digits), and the rack it carries
//   --tool <slot>=<tool class>:<serial>       a tool in the tool rack (its HED magnet and RFID tag)
//   --surface <z>                             where the foot's underside meets the deck (head Z + foot F + probe); 252
//                                             by default, 2 mm under the base the program takes before calibration
//   --tilt <per mm of X>,<per mm of Y>        how the deck surface falls (+) or rises (-) across it
//   --probe <mm>                              the calibration probe fitted below the foot (0: none)
//   --toolrack <y>,<z>[,<top>]                the tool rack's face (Y), its top (head Z + foot F + probe; 113) and
//                                             the tools' tops there, where the closing coupling takes one (head Z; 33)
//   --accessory <area position>=<class>       an accessory in the accessories area (positions 1..7), its RFID tag holding its class
//   --bus [<out>,<in>,]<address>=<class>[:<serial>]  an accessory cabled to the accessory bus at digital out and in
//                                             ports (1,1 when not given) and address, of that class (and serial)
// The deck positions are 55 mm bays from X 0, their tags at the bay's start + 3.48 mm along the
// front edge; the tool rack slots are 40 mm apart from X 90, their tags beside their magnets; the
// accessories area's positions are 55 mm bays along Y at the deck's left (X 20), their tags mid-bay.
// The calibration plates have a locating hole at each of their corners.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace InstrumentStub
{
    internal sealed class Deck
    {
        private const float BayWidth = 55f, RackTagX = 3.48f, RackTagY = 301f;
        private const float ToolFirstX = 90f, ToolSpacing = 40f;
        private const float AreaTagX = 20f, AreaFirstTagY = 39.4f;
        // How far from a tag the reader reads it, and from a magnet the HED sensor sees it.
        private const float TagReach = 6f, TagReachY = 40f, MagnetReach = 3f;
        // A tool's tag is read up to 10 mm away: the tool scan reads it again at slot * 39.75 + 100
        // when the head braked past it.
        private const float ToolTagReach = 10f;
        // How far above the deck the head reads the tag of a rack on another (on a vortex mixer):
        // the deck scan's foot rides 3 mm over it, the read over a mixer 10 mm higher.
        private const float CarriedTagAbove = 8f;
        // How far above a tool's top the closing coupling still takes it.
        private const float CouplingReach = 2f;
        private const float HoleRadius = 3.5f, HoleDepth = 10f;
        // The foot rotation's home flag: R passing it upwards touches.
        public const float RotationStop = 0f;
        private static readonly float[,] Holes = { { 110, 0 }, { 110, 330 }, { 770, 330 }, { 770, 0 }, { 220, 0 }, { 220, 330 } };

        private readonly Dictionary<int, string[]> m_racks = new Dictionary<int, string[]>();
        private readonly Dictionary<int, string[]> m_tools = new Dictionary<int, string[]>();
        private readonly Dictionary<int, string> m_accessories = new Dictionary<int, string>();
        private readonly Dictionary<string, string[]> m_bus = new Dictionary<string, string[]>();
        private float m_surface = 252, m_tiltX, m_tiltY, m_probe, m_toolRackY = -32, m_toolRackZ = 113, m_toolTopZ = 33;

        /// <summary>Takes one setting (name without the dashes, value); false when it is not a deck setting.</summary>
        public bool Set(string name, string value)
        {
            string[] pair = value.Split('=');
            switch (name)
            {
                case "rack":
                    if (pair.Length < 2 || pair[1] == "") m_racks.Remove(int.Parse(pair[0]));
                    else m_racks[int.Parse(pair[0])] = pair[1].Split(':');
                    return true;
                case "tool":
                    if (pair.Length < 2 || pair[1] == "") m_tools.Remove(int.Parse(pair[0]));
                    else m_tools[int.Parse(pair[0])] = pair[1].Split(':');
                    return true;
                case "accessory":
                    if (pair.Length < 2 || pair[1] == "") m_accessories.Remove(int.Parse(pair[0]));
                    else m_accessories[int.Parse(pair[0])] = pair[1];
                    return true;
                case "bus":
                    string place = pair[0].Contains(",") ? pair[0] : "1,1," + pair[0];
                    if (pair.Length < 2 || pair[1] == "") m_bus.Remove(place);
                    else m_bus[place] = pair[1].Split(':');
                    return true;
                case "surface": m_surface = Parse(value); return true;
                case "tilt": m_tiltX = Parse(value.Split(',')[0]); m_tiltY = Parse(value.Split(',')[1]); return true;
                case "probe": m_probe = Parse(value); return true;
                case "toolrack":
                    m_toolRackY = Parse(value.Split(',')[0]); m_toolRackZ = Parse(value.Split(',')[1]);
                    if (value.Split(',').Length > 2) m_toolTopZ = Parse(value.Split(',')[2]);
                    return true;
                default: return false;
            }
        }

        private static float Parse(string text)
        {
            return float.Parse(text, NumberStyles.Float, CultureInfo.InvariantCulture);
        }

        #region RFID

        /// <summary>
        /// What the tag within the reader's reach of the head (X, Y in mm) holds in a block, or
        /// null when no tag is there. A rack tag holds its class (block 5, "0000" + class); a
        /// tool tag holds its class, lock and the code of its serial's first character (block 5)
        /// and the codes of the other four (block 6). A rack's serial is in block 6 ("0000" +
        /// serial); with the head (Z + F, mm) raised off the deck over it, the tag read is that
        /// of the rack it carries.
        /// </summary>
        public string ReadTag(float x, float y, int block, float zf = float.MaxValue)
        {
            foreach (var rack in m_racks)
            {
                if (Math.Abs(x - RackTagXOf(rack.Key)) > TagReach || Math.Abs(y - RackTagY) > TagReachY) continue;
                bool carried = rack.Value.Length > 2 && m_surface + m_tiltX * x + m_tiltY * y - zf > CarriedTagAbove;
                string serial = rack.Value.Length > 1 && !carried ? rack.Value[1] : "";
                return block == 5 ? "0000" + rack.Value[carried ? 2 : 0] : block == 6 ? "0000" + serial.PadLeft(4, '0') : null;
            }
            foreach (var accessory in m_accessories)
            {
                if (Math.Abs(x - AreaTagX) <= TagReach && Math.Abs(y - AreaTagY(accessory.Key)) <= TagReach)
                    return block == 5 ? "0000" + accessory.Value : block == 6 ? "00000000" : null;
            }
            foreach (var tool in m_tools)
            {
                if (Math.Abs(x - ToolX(tool.Key)) <= ToolTagReach && Math.Abs(y - m_toolRackY) <= TagReachY)
                {
                    string serial = tool.Value.Length > 1 ? tool.Value[1] : "";
                    string locked = tool.Value.Length > 2 ? tool.Value[2] : "00";
                    if (block == 5) return tool.Value[0] + locked + (serial.Length > 0 ? ((int)serial[0]).ToString() : "00");
                    if (block == 6) return string.Concat(serial.Skip(1).Select(c => ((int)c).ToString()));
                }
            }
            return null;
        }

        /// <summary>Writes a block of the tool tag under the head (tool registration); false when none is there.</summary>
        public bool WriteTag(float x, float y, int block, string data)
        {
            foreach (var tool in m_tools)
            {
                if (Math.Abs(x - ToolX(tool.Key)) > TagReach || Math.Abs(y - m_toolRackY) > TagReachY) continue;
                string[] t = tool.Value.Length > 2 ? tool.Value : new[] { tool.Value[0], tool.Value.Length > 1 ? tool.Value[1] : "", "00" };
                if (block == 5 && data.Length >= 8)
                {
                    t[0] = data.Substring(0, 4);
                    t[2] = data.Substring(4, 2);
                    t[1] = ((char)int.Parse(data.Substring(6, 2))) + (t[1].Length > 1 ? t[1].Substring(1) : "");
                }
                else if (block == 6)
                {
                    string rest = "";
                    for (int i = 0; i + 1 < data.Length; i += 2) rest += (char)int.Parse(data.Substring(i, 2));
                    t[1] = (t[1].Length > 0 ? t[1].Substring(0, 1) : "?") + rest;
                }
                else return false;
                m_tools[tool.Key] = t;
                return true;
            }
            return false;
        }

        /// <summary>The first rack tag the head comes within reach of going from x0 to x1 along the front edge (null: none).</summary>
        public float? FirstTagOnTheWay(float x0, float x1, float y)
        {
            if (Math.Abs(y - RackTagY) > TagReachY) return null;
            float? first = null;
            foreach (int position in m_racks.Keys)
            {
                float edge = RackTagXOf(position) - Math.Sign(x1 - x0) * TagReach;
                bool ahead = x1 > x0 ? edge > x0 && edge <= x1 : edge < x0 && edge >= x1;
                if (ahead && (first == null || Math.Abs(edge - x0) < Math.Abs(first.Value - x0))) first = edge;
            }
            return first;
        }

        private static float RackTagXOf(int position)
        {
            return (position - 1) * BayWidth + RackTagX;
        }

        /// <summary>Whether an accessory's tag in the accessories area is within the reader's reach.</summary>
        public bool SeesAccessoryTag(float x, float y)
        {
            return Math.Abs(x - AreaTagX) <= TagReach && m_accessories.Keys.Any(position => Math.Abs(y - AreaTagY(position)) <= TagReach);
        }

        private static float AreaTagY(int position)
        {
            return AreaFirstTagY + (position - 1) * BayWidth;
        }

        private static float ToolX(int slot)
        {
            return ToolFirstX + slot * ToolSpacing;
        }

        /// <summary>The tool in the slot under the head (taken out of the rack) when the head (Z) is down on its top, or null.</summary>
        public string[] TakeTool(float x, float y, float z)
        {
            int slot = m_tools.Keys.FirstOrDefault(s => Math.Abs(x - ToolX(s)) <= TagReach);
            if (!m_tools.ContainsKey(slot) || Math.Abs(y - m_toolRackY) > TagReachY || z < m_toolTopZ - CouplingReach) return null;
            string[] tool = m_tools[slot];
            m_tools.Remove(slot);
            return tool;
        }

        /// <summary>Leaves the tool in the empty slot under the head; false when there is none.</summary>
        public bool PutTool(float x, float y, string[] tool)
        {
            int slot = (int)Math.Round((x - ToolFirstX) / ToolSpacing);
            if (slot < 1 || Math.Abs(x - ToolX(slot)) > TagReach || m_tools.ContainsKey(slot) || Math.Abs(y - m_toolRackY) > TagReachY) return false;
            m_tools[slot] = tool;
            return true;
        }

        /// <summary>Whether the head's HED sensor saw a tool's magnet on its way from X fromX to X toX, at Y.</summary>
        public bool SeesToolMagnet(float fromX, float toX, float y)
        {
            return m_tools.Keys.Any(slot => ToolX(slot) >= Math.Min(fromX, toX) - MagnetReach && ToolX(slot) <= Math.Max(fromX, toX) + MagnetReach)
                && Math.Abs(y - m_toolRackY) <= TagReachY;
        }

        #endregion

        /// <summary>The class (and serial) of the accessory on the bus at "out port,in port,address", or null.</summary>
        public string[] OnBus(string place)
        {
            return m_bus.TryGetValue(place, out string[] placed) ? placed : null;
        }

        #region Contact

        /// <summary>
        /// Whether the head at these positions (X, Y, Z and F in mm) touches the deck, a plate's
        /// hole or the tool rack: the foot's underside
        /// (with the probe) below the deck's surface there, the probe tip outside a hole it is
        /// in, or the probe at the tool rack's top over it. A foot that bears (the rack scan's
        /// moves) rides on the deck's surface.
        /// </summary>
        public bool Touches(float x, float y, float z, float f, bool bearing)
        {
            float tip = z + f + m_probe;
            float deck = m_surface + m_tiltX * x + m_tiltY * y;
            if (y <= m_toolRackY && m_probe > 0) return tip >= m_toolRackZ;
            if (tip <= deck || bearing) return false;
            // Below the deck's top only inside a plate's hole, down to its bottom.
            for (int i = 0; i < Holes.GetLength(0); i++)
            {
                float dx = x - Holes[i, 0], dy = y - Holes[i, 1];
                if (dx * dx + dy * dy <= HoleRadius * HoleRadius) return tip >= deck + HoleDepth;
            }
            return true;
        }

        #endregion
    }
}
