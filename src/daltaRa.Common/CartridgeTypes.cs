/*
 * Supplies the fixed catalogue of cartridge types and lookups over it. CartridgeTypeImporter
 * parses colon-delimited rows into Cartridge objects once and keeps them in static lists. Each
 * CartridgeTypes instance takes its own copy of the list in its constructor and answers
 * description, ID, wash-station and length queries against that copy. The integer lookups index
 * the list by id - 1, so they depend on the rows keeping IDs 1, 2, 3 in list order.
 */
using System;
using System.Collections.Generic;

namespace daltaRa.Common
{
    public static class CartridgeTypeImporter
    {
        /// <summary>
        /// Parsed main cartridge types; null until Import runs, and read by GetCartridgeTypes.
        /// </summary>
        private static List<Cartridge> m_types;
        private static List<string> m_typeData;

        private static List<Cartridge> m_spemxTypes;
        private static List<string> m_spemxTypeData;

        public static void Import()
        {
            // The null check on the raw rows makes Import run its body only once; later calls
            // leave both lists as they are.
            if (m_typeData == null)
            {
                //ID:Description:AverageLength:allowWashStation
                m_typeData = new List<string>();
                m_typeData.Add("1:300 mg (79mm):79:Y");
                m_typeData.Add("2:600 mg (79mm):79:Y");
                m_typeData.Add("3:900 mg (96mm):96:N");

                m_types = new List<Cartridge>();
                for (int i = 0; i != m_typeData.Count; i++)
                {
                    // Each row is split on ':' into ID, description, average length and wash flag.
                    // For example "3:900 mg (96mm):96:N" becomes ID "3" with length 96 and wash
                    // station false, because only an exact "Y" gives true.
                    m_types.Add(new Cartridge(m_typeData[i].Split(new Char[] { ':' })[0],
                                              m_typeData[i].Split(new Char[] { ':' })[1],
                                              float.Parse(m_typeData[i].Split(new Char[] { ':' })[2]),
                                              m_typeData[i].Split(new Char[] { ':' })[3] == "Y" ? true : false));
                }
            }
        }

        /// <summary>
        /// Same one-time parsing as Import, but into separate SPEmx lists that GetCartridgeTypes
        /// does not read.
        /// </summary>
        public static void ImportSPEmxCartridges()
        {
            if (m_spemxTypeData == null)
            {
                //ID:Description:AverageLength:allowWashStation
                m_spemxTypeData = new List<string>();
                m_spemxTypeData.Add("1:3 micron:78:Y");
                m_spemxTypeData.Add("2:40-60 micron:78:Y");
                
                m_spemxTypes = new List<Cartridge>();
                for (int i = 0; i != m_spemxTypeData.Count; i++)
                {
                    m_spemxTypes.Add(new Cartridge(m_spemxTypeData[i].Split(new Char[] { ':' })[0],
                                              m_spemxTypeData[i].Split(new Char[] { ':' })[1],
                                              float.Parse(m_spemxTypeData[i].Split(new Char[] { ':' })[2]),
                                              m_spemxTypeData[i].Split(new Char[] { ':' })[3] == "Y" ? true : false));
                }
            }
        }

        public static List<Cartridge> GetCartridgeTypes(ref List<Cartridge> types)
        {
            if (m_types == null)
            {
                Import();
            }
            // The copy is a new list holding the same Cartridge objects, so callers can add or
            // remove entries without touching m_types. It is both stored in the ref argument and
            // returned.
            return (types = new List<Cartridge>(m_types));
        }
    }

    public class Cartridge
    {
        private float m_averageLength;
        /// <summary>
        /// These initial values are always overwritten, because the only constructor assigns all
        /// four fields.
        /// </summary>
        private string m_id = "0000";
        private string m_description = "";
        private bool m_allowWashStation = true;

        public Cartridge(string id, string description, float averageLength, bool allowWashStation)
        {
            m_id = id;
            m_description = description;
            m_averageLength = averageLength;
            m_allowWashStation = allowWashStation;
        }

        public string GetID()
        { return m_id; }

        public string GetDescription()
        { return m_description; }

        public float GetAverageLength()
        { return m_averageLength; }

        public bool GetAllowWashStation()
        {
            return m_allowWashStation;
        }
    }    
    

    public class CartridgeTypes
    {
        public const string USER_NEEDS_TO_SELECT_TYPE = "Select";
        private List<Cartridge> m_types;

        public CartridgeTypes()
        {
            // Fills m_types with a private copy, which triggers Import on first use.
            CartridgeTypeImporter.GetCartridgeTypes(ref m_types);
        }

        public List<string> GetListOfAllCartridgeDescriptions()
        {
            List<string> types = new List<string>();
            for (int i = 0; i != m_types.Count; i++)
            {
                types.Add(m_types[i].GetDescription());
            }
            return types;
        }

        public string GetDescriptionByID(int id)
        {
            // An int ID is compared as its decimal string, so 2 matches the row with ID "2".
            return GetDescriptionByID(Convert.ToString(id));
        }

        public string GetDescriptionByID(string id)
        {
            for (int i = 0; i != m_types.Count; i++)
            {
                if (m_types[i].GetID() == id)
                {
                    return m_types[i].GetDescription();
                }
            }
            // When no ID matches, this returns the Select placeholder rather than null.
            return USER_NEEDS_TO_SELECT_TYPE;
        }

        public int GetIDFromDescription(string description)
        {
            for (int i = 0; i != m_types.Count; i++)
            {
                if (m_types[i].GetDescription() == description)
                {
                    return Convert.ToInt32(m_types[i].GetID());
                }
            }
            // -1 marks an unknown description; IsAllowedToUseWashStation treats that value as
            // allowed.
            return -1;
        }

        public bool IsAllowedToUseWashStation(int id)
        {
            if (id == -1)
            {
                return true;
            }
            // This is a positional lookup: ID 1 reads the first entry, and any ID outside 1 to the
            // list count throws ArgumentOutOfRangeException.
            return m_types[id - 1].GetAllowWashStation();
        }

        public float GetAverageLength(int id)
        {
            try
            {
                return m_types[id - 1].GetAverageLength();
            }
            catch (Exception e)
            {
                // Any failure, such as an out-of-range ID, is rethrown as a new exception whose
                // message carries the original text.
                throw new Exception("Error while trying to access cartridge default length. " + e.Message);
            }
        }
    }
}
