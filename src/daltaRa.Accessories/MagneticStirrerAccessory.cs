/*
 * Accessory whose DG_Description returns "Magnetic Stirrer" for normal use and an empty string
 * when forManual is true.
 */
using System;
using daltaRa.Commands;
using daltaRa.Sampler;

namespace daltaRa.Accessories 
{
    public class MagneticStirrerAccessory : AccessoryBase, IDisposable
    {
        public MagneticStirrerAccessory() : base() { }

        public string DG_Description(wfDeckGroup dg = null, bool forManual = false)
        {
            if (!forManual)
                return "Magnetic Stirrer";
            else
                return "";
        }
    }
}
