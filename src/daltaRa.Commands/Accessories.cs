using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;

namespace daltaRa.Commands
{
    /// <summary>
    /// What the commands need to know about the installed accessories (the Accessories table): an
    /// accessory sits at a deck position (0-15, under a rack) or in the accessories area (16 and
    /// up), and its class names the rack class that describes it.
    /// </summary>
    public class Accessories
    {
        /// <summary>The accessories area holds seven accessories (positions 16 to 22).</summary>
        public const int MAX_ACCESSORIES_NOT_ON_DECK_TO_UPDATE = 7;

        private const string K_TOUCH_OFF_PROBE = "TOUCHOFFPROBE";

        static Accessories m_instance = null;

        public static Accessories Instance
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new Accessories();
                }
                return m_instance;
            }
        }

        /// <summary>
        /// True when accessory files wait in the accessories data folder to be loaded into the
        /// accessories (the accessories deck then shows to update them).
        /// </summary>
        public static bool CheckForAccessoryUpdates()
        {
            string folder = daltaRaSpecialFolders.AccessoriesFolder;
            return Directory.Exists(folder) && Directory.GetFiles(folder).Length > 0;
        }

        /// <summary>
        /// "ClassID:Position" of the first installed accessory whose rack class is of the given
        /// type (e.g. NEEDLESTATION, BIN), or "" when none is installed.
        /// </summary>
        public string GetInstalledAcc_ByType(string type)
        {
            DbAccessory acc = GetInstalledAccessory(type);
            return acc == null ? string.Empty : string.Format("{0}:{1}", acc.ClassID, acc.Position);
        }

        public string Get_ClassID_Where_Touch_Off_Probe_Is_Installed()
        {
            return GetInstalledAcc_ByType(K_TOUCH_OFF_PROBE).Split(':')[0];
        }

        internal DbAccessory GetTouchOffProbe()
        {
            return GetInstalledAccessory(K_TOUCH_OFF_PROBE);
        }

        private DbAccessory GetInstalledAccessory(string type)
        {
            foreach (DbAccessory acc in SysData.UofW.Accessories.GetAll())
            {
                DbAccessoryClass accClass = SysData.UofW.AccessoryClass.GetSingle(acc.ClassID, false);
                if (accClass != null && accClass.RackClass != null && accClass.RackClass.IsType(type))
                {
                    return acc;
                }
            }
            return null;
        }

        /// <summary>
        /// How far an accessory under the rack (at the rack's deck position) raises it: the
        /// height of that accessory's rack class, or 0.
        /// </summary>
        public float GetHeightOffsetForRack(DbRack rack)
        {
            if (rack == null || rack.Position < 0)
                return 0f;

            foreach (DbAccessory acc in SysData.UofW.Accessories.GetAll().Where(a => a.Position == rack.Position))
            {
                DbAccessoryClass accClass = SysData.UofW.AccessoryClass.GetSingle(acc.ClassID, false);
                if (accClass != null && accClass.RackClass != null && accClass.RackClass.ClassID != rack.ClassID)
                {
                    return accClass.RackClass.Height;
                }
            }
            return 0f;
        }

        /// <summary>
        /// The XChange tool that carries the XT tools, or null when there is none.
        /// </summary>
        public DbTool GetXT_Tool()
        {
            return SysData.UofW.Tools.GetAll().FirstOrDefault(t => t.ToolClass != null && t.ToolClass.ToolType == ToolData.EnumToolType.XX_XCHANGE);
        }

        public string GetXT_SNo()
        {
            DbTool tool = GetXT_Tool();
            return tool == null ? string.Empty : tool.SerialNo;
        }
    }
}
