using System;

namespace daltaRa.Sampler
{
    /// <summary>
    /// Usage counters of the instrument (needle exchanges, pump times, bumper events, ...). Counts
    /// gather in memory and WriteUsageDataToEeprom adds them to the totals the instrument keeps in
    /// its EEPROM data area, one address per counter from K_DATA_ADDRESS_START.
    /// </summary>
    public class Usage
    {
        public enum Data
        {
            XCH,
            WP,
            DP,
            TP,
            NeedleExchanges,
            BumperBypassed,
            BUMPER_FAULT,
            F_Move,
        }

        private static Usage m_instance;
        private static readonly object m_lock = new object();
        private readonly float[] m_counts = new float[Enum.GetValues(typeof(Data)).Length];

        public static Usage Instance
        {
            get
            {
                lock (m_lock)
                {
                    if (m_instance == null)
                    {
                        m_instance = new Usage();
                    }
                    return m_instance;
                }
            }
        }

        public void AddValue(Data data, float value)
        {
            lock (m_lock)
            {
                m_counts[(int)data] += value;
            }
        }

        public void WriteUsageDataToEeprom()
        {
            lock (m_lock)
            {
                for (int i = 0; i < m_counts.Length; i++)
                {
                    if (m_counts[i] == 0)
                    {
                        continue;
                    }
                    int address = EEPROM.K_DATA_ADDRESS_START + i;
                    if (daltaRaSampler.Instance.WriteEEPROM(address, daltaRaSampler.Instance.ReadEEPROM_asFloat(address) + m_counts[i]))
                    {
                        m_counts[i] = 0;
                    }
                }
            }
        }
    }
}
