/*
 * Plain data holders for a group type and for prime volumes with a computed total.
 */
using System;

namespace daltaRa.Common
{
    public class GroupType
    {
        public eGroupType Type;
        public float TaskID = -1;
        public GroupType() { }
    }

    public class PrimeVolumes
    {
        public float PrimeVolume;
        public float PrimeWaste;
        public float ResidualVolume;

        public float OverASpirateVolume;

        /// <summary>
        /// Excludes waste and over-aspirate: prime 5 plus residual 2 gives 7.
        /// </summary>
        public float TotalVolume       // [Prim Vol + Residual Vol]
        {
            get
            {
                return (PrimeVolume + ResidualVolume);
            }
        }

        public bool PrimeOptional = false;
        /// <summary>
        /// New instances get PrimeOptional true despite the false initializer.
        /// </summary>
        public PrimeVolumes() { PrimeOptional=true; }
    }
}
