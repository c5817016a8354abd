using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using TelroLix.Helpers;

namespace daltaRa.Sampler.Accessory
{
    #region EEPROM Structure

    /// <summary>
    /// Provides benchtop EEPROM Serial Number operations
    /// </summary>
    public class ACC_EEPROM        //Hardware Parameters Storage
    {
        #region constants

        /// <summary>
        /// EEPROM address of the serial number.
        /// </summary>
        public const int ADDRESS_SERIAL_NUMBER = 45;

        #endregion constants

        /// <summary>
        /// Dummy Constructor
        /// </summary>
        public ACC_EEPROM() { }
    }

    #endregion EEPROM Structure
}
