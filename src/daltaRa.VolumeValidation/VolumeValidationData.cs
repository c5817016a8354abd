using System.Collections.Generic;

namespace daltaRa
{
    /// <summary>
    /// What a source tube offers: the tube and the volume that can be aspirated from it or
    /// dispensed into it.
    /// </summary>
    public class ValData
    {
        public int tubeIndex = -1;
        public float availableAspVolume;
        public float availableDispVolume;
    }

    /// <summary>
    /// The aspirations volume validation has planned, one segment per syringe fill.
    /// </summary>
    public static class VolSegments
    {
        public static List<VolSegData> VolSegList = new List<VolSegData>();

        public class VolSegData
        {
            public float AspirateVol;
            public float ResidualVol;
            public float PrimeVolume;
            public float PrimeWaste;
            public bool PrimeOptional;
            public bool FractionDisp;
            public bool CanMultiDisp;
        }
    }

    /// <summary>
    /// Liquid needed besides the aliquots: the prime and the residual volume.
    /// </summary>
    public class AdditionalVolumes
    {
        public float PrimeVolume;
        public float ResidualVolume;

        public float TotalVolume
        {
            get { return PrimeVolume + ResidualVolume; }
        }
    }
}
