/*
 * Holds one process-wide list of racks in static state and answers lookups over it. The lookups
 * are the tube tag at a rack and tube index, the position of the first rack carrying a class ID,
 * and whether any rack holds a position. Every caller shares the same list, and the setter can
 * swap it.
 */
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.SqlServerCe;
using System.Data.Linq;
using System.Linq;
using System;
using daltaRa.Common;

namespace daltaRa.Database
{
    public class DeckData
    {
        static System.Collections.Generic.List<DbRack> m_gWFRacks = new System.Collections.Generic.List<DbRack>();

        public static System.Collections.Generic.List<DbRack> gWFRacks { get { return m_gWFRacks; } set { m_gWFRacks = value; } }

        /// <summary>
        /// Both arguments are zero-based list indexes, not rack positions.
        /// </summary>
        public static string GetTubeTag(int rackNo, int tubePos)
        {
            return m_gWFRacks[rackNo].Objects[tubePos].TubeTag;
        }

        /// <summary>
        /// Scans list indexes from startpos up to 15 and returns the rack's Position, not its
        /// index. Racks with a negative Position or an empty ClassID are skipped, and -1 means no
        /// match or an empty list.
        /// </summary>
        public static int FindFirstRackPos(string classID, int startpos = 0)
        {
            if (m_gWFRacks == null || m_gWFRacks.Count() == 0)
            {
                return -1;
            }

            for (var i = startpos; i < 16; i++)
            {
                if (m_gWFRacks[i].Position > -1 && m_gWFRacks[i].ClassID != string.Empty && m_gWFRacks[i].ClassID == classID)
                {
                    return m_gWFRacks[i].Position;
                }
            }
            return -1;
        }

        public static bool IsPositionExist(int position)
        {
            return m_gWFRacks.Any(x => x.Position == position);
        }
    }
}
