namespace daltaRa.Sampler
{
    /// <summary>
    /// Control characters of the sampler's serial protocol.
    /// </summary>
    public static class MyConstants
    {
        public const char STX = (char)2;
        public const char ETX = (char)3;
        /// <summary>Ends an accessory command or reply passed through "M".</summary>
        public const char EOT = (char)4;
        public const char CR = (char)13;
    }

    public static class Seperators
    {
        public const char Comma = ',';
    }

    /// <summary>
    /// Data blocks of a tool or rack RFID tag (read as RB05/RB06): the class and lock, and the
    /// serial number.
    /// </summary>
    public enum EnumRFIDBlock
    {
        RFID_CLASS_LOCK_INDEX = 5,
        RFID_SERIAL_NUMBER_INDEX = 6,
    }

    /// <summary>
    /// Expected duration, in seconds, of instrument I/O operations, compared with the measured
    /// time in the run-time log.
    /// </summary>
    public static class IOPerformanceTable
    {
        /// <summary>Modulation off, the 1.5 s settling pause, then the frequency read.</summary>
        public const double GET_COIL_FREQUENCY = 1.6;
    }
}
