/*
 * Unit label strings, with the microlitre labels written using the micro sign, plus an integer
 * speedfactor of 1.
 */
namespace daltaRa.Common
{
    public class wfUnits
    {
        public const string L = "L";
        public const string Sec = "Sec";
        public const string mm = "mm";
        public const string uL = "µL";
        public const string flowrate = "µL/sec";
        public const int speedfactor = 1;
        public const string factor = "factor";
    }
}
