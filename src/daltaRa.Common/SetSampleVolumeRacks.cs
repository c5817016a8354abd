/*
 * Lists the rack codes accepted for setting sample volume; the list reference is readonly, but its
 * entries can still be changed.
 */
using System.Collections.Generic;

namespace daltaRa.Common
{
    public static class SetSampleVolumeRacks
    {
        public static readonly List<string> ALLOWABLE_RACKS = new List<string>
        {
            "0100",
            "0143",
            "0011",
            "0015",
            "0118",
            "0202",
            "0144",
            "0150",
        };
    }
}
