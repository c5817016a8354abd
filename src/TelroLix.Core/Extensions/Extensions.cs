using System;
using System.IO;
using System.Text;
using System.Xml;
using TelroLix.Helpers;

namespace TelroLix.Extensions
{
    public static class StringExtensions
    {
        /// <summary>
        /// Matching is by prefix after trimming and upper-casing, so "yes", " True ", "1" and "-1"
        /// (Visual Basic's True as a number) give true, and anything else false.
        /// </summary>
        public static bool ToBoolean(this string value)
        {
            string str = value.ToUpper().Trim();
            return str.StartsWith("YES") || str.StartsWith("TRUE") || str.StartsWith("1") || str.StartsWith("-1");
        }

        /// <summary>
        /// The first length characters, or the whole text when it is shorter.
        /// </summary>
        public static string Left(this string value, int length)
        {
            return value.Length <= length ? value : value.Substring(0, length);
        }

        /// <summary>
        /// Removes all white space; with keepSingleSpaces each run of white space inside the text
        /// becomes one space and the ends are trimmed. Null stays null.
        /// </summary>
        public static string RemoveWhiteSpace(this string value, bool keepSingleSpaces = false)
        {
            if (value == null) return null;
            StringBuilder sb = new StringBuilder(value.Length);
            bool inSpace = false;
            foreach (char c in value)
            {
                if (char.IsWhiteSpace(c))
                {
                    inSpace = true;
                    continue;
                }
                if (inSpace && keepSingleSpaces && sb.Length > 0) sb.Append(' ');
                inSpace = false;
                sb.Append(c);
            }
            return sb.ToString();
        }
    }

    public static class XmlElementExtensions
    {
        public static string GetString(this XmlElement element, string name, string defaultValue = "")
        {
            return T4XmlTextReader.GetString(element, name, defaultValue);
        }

        public static int GetInt(this XmlElement element, string name, int defaultValue = 0)
        {
            return T4XmlTextReader.GetInt(element, name, defaultValue);
        }

        public static object GetEnum(this XmlElement element, string name, Enum defaultValue)
        {
            return T4XmlTextReader.GetEnum(element, name, defaultValue);
        }
    }

    public static class FileInfoExtensions
    {
        /// <summary>
        /// Whether the folder exists after the check; with andCreate a missing folder is created.
        /// A folder that cannot be created (no right to, read-only place) gives false.
        /// </summary>
        public static bool CheckDirectoryExists(this DirectoryInfo directory, bool andCreate = true)
        {
            directory.Refresh();
            if (!directory.Exists && andCreate)
            {
                try
                {
                    directory.Create();
                }
                catch (IOException)
                {
                }
                catch (UnauthorizedAccessException)
                {
                }
                directory.Refresh();
            }
            return directory.Exists;
        }

        /// <summary>
        /// The same check for the folder that holds the file.
        /// </summary>
        public static bool CheckDirectoryExists(this FileInfo file, bool andCreate = true)
        {
            return file.Directory.CheckDirectoryExists(andCreate);
        }
    }
}
