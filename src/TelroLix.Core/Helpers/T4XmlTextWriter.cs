using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;

namespace TelroLix.Helpers
{
    /// <summary>
    /// XmlTextWriter that writes a named value as an attribute of the open element, in the
    /// invariant culture, so that T4XmlTextReader reads it back on any machine. Workflow files
    /// hold their values this way (e.g. &lt;Rack ObjHeight="32" Index="0" ClassID="0010" ... /&gt;,
    /// which the import's WorkflowUpdates edits line by line).
    /// </summary>
    public class T4XmlTextWriter : XmlTextWriter
    {
        public T4XmlTextWriter(Stream stream) : base(stream, Encoding.UTF8)
        {
        }

        public void Write(string name, object value)
        {
            WriteAttributeString(name, value == null ? string.Empty : Convert.ToString(value, CultureInfo.InvariantCulture));
        }
    }

    /// <summary>
    /// Reads the named attribute values that T4XmlTextWriter writes. A missing attribute, or a
    /// value that does not parse, gives the default.
    /// </summary>
    public static class T4XmlTextReader
    {
        public static string GetString(XmlElement element, string name, string defaultValue = "")
        {
            return element == null || !element.HasAttribute(name) ? defaultValue : element.GetAttribute(name);
        }

        public static int GetInt(XmlElement element, string name, int defaultValue = 0)
        {
            int value;
            return int.TryParse(GetString(element, name, null), NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? value : defaultValue;
        }

        public static float GetSingle(XmlElement element, string name, float defaultValue = 0)
        {
            float value;
            return float.TryParse(GetString(element, name, null), NumberStyles.Float, CultureInfo.InvariantCulture, out value) ? value : defaultValue;
        }

        public static double GetDouble(XmlElement element, string name, double defaultValue = 0)
        {
            double value;
            return double.TryParse(GetString(element, name, null), NumberStyles.Float, CultureInfo.InvariantCulture, out value) ? value : defaultValue;
        }

        public static bool GetBoolean(XmlElement element, string name, bool defaultValue = false)
        {
            string text = GetString(element, name, null);
            bool value;
            if (bool.TryParse(text, out value)) return value;
            if (text == "1") return true;
            if (text == "0") return false;
            return defaultValue;
        }

        /// <summary>
        /// Gives the member of defaultValue's enum named (or numbered) by the element; the caller
        /// casts the result to that enum.
        /// </summary>
        public static object GetEnum(XmlElement element, string name, Enum defaultValue)
        {
            string text = GetString(element, name, null);
            if (string.IsNullOrEmpty(text)) return defaultValue;
            try
            {
                return Enum.Parse(defaultValue.GetType(), text.Trim(), true);
            }
            catch (ArgumentException)
            {
                return defaultValue;
            }
        }
    }
}
