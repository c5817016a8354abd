/*
 * Funnels debug text from several named entry points into one event, and appends calibration text
 * to a file named per serial number. Every WriteDebug, WriteException and WriteDebugError variant
 * passes straight to Write. Write raises ReportAuditEventDebug only when App.Mode is empty and a
 * handler is subscribed; otherwise the text is dropped. CalibDataWriter keeps its path in a static
 * field, so GetCalibFileName must run before WriteCalibData, and all instances share one file.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace daltaRa.Common
{
    public static class SysDebug
    {
        public delegate void MethodPointer(string debugText);
        public static event MethodPointer ReportAuditEventDebug;

        /// <summary>
        /// Read once from CommonSettings.bufferedLines when the class initialises; later changes to
        /// that value are not seen.
        /// </summary>
        private static int m_numOfBufferedLines = CommonSettings.bufferedLines;
        public static int GetBufferedLinesCount()
        {
            return m_numOfBufferedLines;
        }
        public static bool methodPointerAdded = false;

        /// <summary>
        /// Passes the text on to the debug event when no application mode is set.
        /// </summary>
        /// <param name="debugText"></param>
        public static void Write(string debugText)
        {
            if (App.Mode == "" && ReportAuditEventDebug != null)
            {
                ReportAuditEventDebug.Invoke(debugText);
            }
        }

        public static void WriteDebug(string debugText)
        {
            Write(debugText);
        }
        public static void WriteDebugError(string debugText)
        {
            Write(debugText);
        }
        public static void WriteException(string debugText)
        {
            Write(debugText);
        }

        public static void WriteDebugError(Exception ex)
        {
            Write(ex.ToString());
        }
       
        public static void WriteDebugInfo(string debugText)
        {
            Write(debugText);
        }
        public static void WriteDebugWarning(string debugText)
        {
            Write(debugText);
        }
    }

    /// <summary>
    /// TN: 3281 HL3Test
    /// </summary>
    public class CalibDataWriter
    {
        public static bool MatsInstalled = false;
        public static bool usingCalibrationPost = false;        //TN:3295
        public static string CalibFileName = string.Empty;
        public void GetCalibFileName(string SNo)
        {
            string fn = string.Empty;
            // The name carries the time only to the second. If a file with that name exists, the
            // loop rebuilds the name until the clock moves on, so a repeat call within the same
            // second spins until the next second.
            do
            {
                fn = string.Format("SerialNo {0}, {1:yyyy MMM dd, HH.mm.ss}.txt", SNo, DateTime.Now);
                CalibFileName = Path.Combine(daltaRaSpecialFolders.CalibDataFolder, fn);

            } while (File.Exists(CalibFileName));
        }
        public void WriteCalibData(string txt)
        {
            // The file is opened in append mode, created if missing, and closed after each line.
            // While CalibFileName is still empty the StreamWriter constructor throws.
            StreamWriter w = new StreamWriter(CalibFileName, true);
            w.WriteLine(txt);
            w.Close();
        }

        }
}
