/*
 * Holds the current connection type, remembers the last non-None type so it can be restored, and
 * saves a file fetched over HTTP to a local file.
 */
using System.IO;
using System.Windows.Forms;
using Newtonsoft.Json;
using System.Net;

namespace daltaRa.Common
{
    public class Comms
    {
        /// <summary>
        /// NONE and Undefined equal None, and BLUETOOTH equals Bluetooth, so they act the same in
        /// the setter below.
        /// </summary>
        public enum EnumCommsType { None, USB, Bluetooth, Auto, Reconnecting,
            // Names the callers use
            ALL, daltaRa200Wired, daltaRa200Wireless, NONE = None, BLUETOOTH = Bluetooth, Undefined = None }
        private static EnumCommsType m_comms_Type;
        private static EnumCommsType m_defaultCommsType;
        public static EnumCommsType CommsType
        {
            get { return m_comms_Type; }
            set
            {
                m_comms_Type = value;
                // Skipping None keeps the earlier default: after CommsType = USB then None,
                // ResetCommstype restores USB; before any non-None value is set, the default is
                // None.
                if (value != EnumCommsType.None)
                    m_defaultCommsType = value;
            }
        }

        public enum EnumCommsStatus { Connected, Disconnected, Reconnecting }

        public static void ResetCommstype()
        {
            m_comms_Type = m_defaultCommsType;
        }

        /// <summary>
        /// Downloads the file via HTTP and writes it, less its first five characters, to test.rc
        /// </summary>
        public static void DownloadFile()
        {
            string code = "";
            HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create("http://downloads.example/s/download/1/190/07-10001-03-01.cs");
            HttpWebResponse webResponse = (HttpWebResponse)webRequest.GetResponse();
            StreamReader sreader = new StreamReader(webResponse.GetResponseStream());
            code = sreader.ReadToEnd();

            StreamWriter sw = new StreamWriter("test.rc");
            // Drops the first five characters; a body shorter than five characters throws
            // ArgumentOutOfRangeException.
            sw.Write(code.Substring(5));
            sw.Close();
        }
    }
}
