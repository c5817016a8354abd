/*
 * Turns object type codes into display text and builds comma-separated lists of codes.
 * GetTypeDescription splits a code list on commas and maps each code through a fixed switch;
 * unknown codes are logged and fall back to "Tube". The list builders join codes through _STR.Cat,
 * which stops at the first empty string after the first argument. eVal pulls the first numeric run
 * out of free text and converts it to an integer or float, keeping the extracted text between
 * calls.
 */
using System;

namespace daltaRa.Common
{
    public static class ObjectHelper
    {
        public const string OBJ_STR_DIVIDER = ",";
        public const char OBJ_STR_DIVIDER_CHR = ',';

        public const string SOLVENT_MANIFOLD_NAME = "Solvent Manifold";

        public static string GetTypeDescription(string type)
        {
            // Only a string that contains a comma is split; a single code goes straight to
            // GetDescription. For example "TUBE,LCAP" gives "Tube, Luer Cap", and "TUBE," gives
            // "Tube, " because the trailing empty code maps to empty text.
            if (type.Contains(OBJ_STR_DIVIDER))
            {
                string[] subTypes = type.Split(OBJ_STR_DIVIDER_CHR);
                string descrs = "";
                for (int i = 0; i < subTypes.Length; i++)
                {
                    descrs += GetDescription(subTypes[i]) + (i == subTypes.Length - 1 ? "" : ", ");
                }
                return descrs;
            }
            return GetDescription(type);
        }

        private static string GetDescription(string type)
        {
            // Empty codes map to empty text without logging, which covers empty pieces left over
            // from splitting.
            if (type == String.Empty) { return ""; }

            // Matching is exact and case-sensitive, so "tube" falls through to the default branch.
            switch (type)
            {
                case "TUBE":
                    return "Tube";
                case "LTUBE":
                    return "Luer Tube";
                case "NIO_PORT":
                    return "Needle Input-Output Port";
                case "NI_PORT":
                    return "Needle Input Port";
                case "NO_PORT":
                    return "Needle Output Port";
                case "LIO_PORT":
                    return "Luer Input-Output Port";
                case "LI_PORT":
                    return "Luer Input Port";
                case "LO_PORT":
                    return "Luer Output Port";
                case "SI_PORT":
                    return "SPEed Input Port";
                case "SO_PORT":
                    return "SPEed Output Port";
                case "SIO_PORT":
                    return "SPEed Input-Output Port";
                case "INTERFACE":
                    return "MS Interface";
                case "SPE RACK":
                    return "SPE Cartridge";
                case "LCAP":
                    return "Luer Cap";
                case "FILTER":
                    return "Disk Filter";
                case "DNI_PORT":
                    return "Probe Dispenser Needle Port";
                case "DLI_PORT":
                    return "Probe Dispenser Luer Port";
                case "SPEED":
                    return "SPEed Cartridge";
                case "SPE_MX":
                    return "SPEmx Cartridge";
                case "STIRRER":
                    return "Stirrer Output Tube";

                // Unknown codes are logged through SysDebug and still return "Tube", so callers
                // get no error from this method.
                default: //give back tube
                    SysDebug.WriteException(new Exception("Type:" + type + " does not exist.").Message);
                    return "Tube";
            }

        }

        public static string GetAllOutputObjects()
        {
            // If the port list from SMPORT is empty, Cat stops there and "INTERFACE" is left out
            // of the result.
            return _STR.Cat("TUBE", SMPORT.GetAllOutputPorts(), "INTERFACE", "", "", "", "", "", "", "", "", "", "", "");
        }

        public static string GetAllOutputPortsWithoutVolume()
        {
            return _STR.Cat("SPE RACK", "SPE_MX", "SPEED", "", "", "", "", "", "", "", "", "", "", "");
        }

        public static string GetAllInputObjects()
        {
            return _STR.Cat("TUBE", SMPORT.GetAllInputPorts(), "", "", "", "", "", "", "", "", "", "", "", "");
        }
    }

    public static class _STR
    {
        /// <summary>
        /// Object type codes and units used when building type lists.
        /// </summary>
        public const string TUBE = "TUBE";
        public const string RACK = OBJTYPE.RACK;
        public const string ACC = OBJTYPE.ACC;
        public const string INTERFACE = OBJTYPE.MS_INTERFACE;
        public const string SI_PORT = "SI_PORT";
        public const string SIO_PORT = "SIO_PORT";
        public const string uL = "uL";

        /// <summary>
        /// There are fourteen slots with empty defaults. Because Cat stops at the first empty value
        /// after the first, only the leading non-empty arguments are joined, and any argument after
        /// an empty one is ignored.
        /// </summary>
        public static string Cat(string str1, string str2, 
                                 string str3 = "", string str4 = "",
                                 string str5 = "", string str6 = "", 
                                 string str7 = "", string str8 = "",
                                 string str9 = "", string str10 = "", 
                                 string str11 = "", string str12 = "", 
                                 string str13 = "", string str14 = "")
        {
            return Cat(new string[] { str1, str2, str3, str4, str5, str6, str7, str8, str9, str10, str11, str12, str13, str14 });
        }

        public static string Cat(string[] strings)
        {
            string str = "";
            for (int i = 0; i != strings.Length; i++)
            {
                // The first entry is copied even when it is empty, so Cat("", "B") returns ",B".
                if (i == 0)
                {
                    str = strings[i];
                }
                else
                {
                    if (strings[i] == "")
                    {
                        // An empty entry ends the join, so {"A","B","","C"} gives "A,B".
                        return str;
                    }
                    str += "," + strings[i];
                }
            }
            return str;
        }

        
    }

    public class eVal
    {

        /// <summary>
        /// Holds the text extracted by the last convert call. It is empty after the parameterless
        /// constructor, so the To methods throw FormatException until convert has run.
        /// </summary>
        private string valueToConvert = string.Empty;

        public eVal(string stringValueToConvert)
        {
            convert(stringValueToConvert);
        }
        public eVal()
        { }

        /// <summary>
        /// Scans left to right, collecting digits, plus '-' or '.' only when the next character is
        /// a digit. Other characters are skipped until something has been collected, and after that
        /// the first one ends the scan. For example "Vol: 12.5uL" yields "12.5", "5." yields "5",
        /// and "abc" yields an empty string.
        /// </summary>
        public void convert(string stringValueToConvert)
        {
            int strLength = stringValueToConvert.Length;
            valueToConvert = string.Empty;
            for (int i = 0; i < strLength; i++)
            {
                if (Char.IsDigit(stringValueToConvert[i]))
                    valueToConvert += stringValueToConvert[i].ToString();
                else
                    if (((stringValueToConvert[i] == '-') && (i + 1 < strLength)) && (Char.IsDigit(stringValueToConvert[i + 1])))
                        valueToConvert += stringValueToConvert[i].ToString();
                    else if (((stringValueToConvert[i] == '.') && (i + 1 < strLength)) && (Char.IsDigit(stringValueToConvert[i + 1])))
                        valueToConvert += stringValueToConvert[i].ToString();
                    else if (valueToConvert.Length > 0)
                        break;
            }
        }

        public Int16 ToInt16()
        {
            return Convert.ToInt16(valueToConvert);
        }

        public Int32 ToInt32()
        {
            return Convert.ToInt32(valueToConvert);
        }

        public Int64 ToInt64()
        {
            return Convert.ToInt64(valueToConvert);
        }

        public float ToFloat()
        {
            return Convert.ToSingle(valueToConvert);
        }

        /// <summary>
        /// These overloads replace the stored text before converting, so a later parameterless call
        /// reads the new value.
        /// </summary>
        public Int16 ToInt16(string val)
        {
            convert(val);
            return ToInt16();
        }

        public Int32 ToInt32(string val)
        {
            convert(val);
            return ToInt32();
        }

        public Int64 ToInt64(string val)
        {
            convert(val);
            return ToInt64();
        }

        public float ToFloat(string val)
        {
            convert(val);
            return ToFloat();
        }
    }
}
