/*
 * Appends audit entries to a text file with one file per day. Write maps the entry type to a short
 * prefix, opens the day's file for appending, and writes two lines: the active form's name, then
 * the timestamped text. It flushes and closes the file after each call. Any error is swallowed, so
 * a failed audit never reaches the caller.
 */
using System;
using System.Windows.Forms;
using System.IO;
using Ionic.Zip;
using System.Runtime.CompilerServices;

namespace daltaRa.Common

{
    public class SysAudit
    {

        #region AuditType Enum

        public enum AuditType
        {
            None = 0,
            Start = 1,
            Edit = 2,
            Warning = 3,
            Errorr = 4,
            Menu = 5,
            Message = 6,
            Login = 7,
            Button = 8,
            Trace = 9,
            End = 10
        }

        /// <summary>
        /// This is the column width of the time-and-prefix field, and the indent of the Active Form
        /// line.
        /// </summary>
        public static int padding = 20;
        #endregion

        #region Class Methods

        /// <summary>
        /// The date format produces a name like "Audit 2024 Jan 05.txt". Entries from one calendar
        /// day share a file, and a new file starts when the date changes.
        /// </summary>
        public static string GetAuditFilePath()
        {
            string pathName =
                daltaRaSpecialFolders.AuditFolder;

            string fileName = string.Format("Audit {0}.txt", 
                DateTime.Now.ToString("yyyy MMM dd"));
           
            return Path.Combine(pathName, fileName);
        }

        /// <summary>
        /// For a static method, Synchronized takes a lock on the type. Calls from several threads
        /// in one process therefore write their line pairs one after another, without interleaving.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void Write(string auditText, AuditType auditType)
        {
            TextWriter tw = null;
            try
            {
                string auditPrefix = string.Empty;
                // Trace, Button and None have no case of their own, so they get the one-space
                // default prefix.
                switch (auditType)
                {
                    case AuditType.Edit:
                        auditPrefix = "Edit";
                        break;
                    
                    case AuditType.Warning:
                        auditPrefix = "Warn";
                        break;

                    case AuditType.Errorr:
                        auditPrefix = "Err";
                        break;

                    case AuditType.Message:
                        auditPrefix = "Msg";
                        break;

                    case AuditType.Login:
                        auditPrefix = "Login";
                        break;

                    case AuditType.Menu:
                        auditPrefix = "Menu";
                        break;

                    case AuditType.Start:
                        auditPrefix = "Start";
                        break;

                    case AuditType.End:
                        auditPrefix = "End";
                        break;
                    default:
                        auditPrefix = " ";
                        break;
                }

                // The true argument opens the file in append mode, and creates it if it is
                // missing.
                tw =
                    new StreamWriter(GetAuditFilePath(), true);

                string auditTime = string.Empty;

                if (auditType == AuditType.None)
                    auditTime = " ";
                else {
                    string time = DateTime.Now.ToString("HH:mm:ss");
                    // A worked case: "14:03:22" plus two spaces plus "Edit" padded to six
                    // characters gives 16 characters. The PadRight(padding) below widens this to
                    // 20, so the entry text starts in column 21.
                    auditTime = string.Format("{0}  {1}", time, auditPrefix.PadRight(6));
                }

              

                // If ActiveForm is null, the form name is left blank and the entry is still
                // written.
                tw.WriteLine(string.Format("{0}{1}", new String(' ', padding), "Active Form: " + (AppGlobals.ActiveForm != null ? AppGlobals.ActiveForm.Name : string.Empty)));

                tw.WriteLine(string.Format("{0}{1}", auditTime.PadRight(padding, ' '), auditText));

                tw.Flush();
            }
            catch
            {
            }
            finally
            {
                // tw stays null if the StreamWriter constructor threw, so there is nothing to
                // close in that case.
                if (tw != null)
                {
                    tw.Close();
                    tw = null;
                }
            }
        }

     

        /// <summary>
        /// This logs the text with the Edit prefix.
        /// </summary>
        public static void WriteAuditInfo(string auditText)
        {
            SysAudit.Write(auditText, SysAudit.AuditType.Edit);
        }

        public static void WriteAuditButton(string auditText)
        {
        }
      

		#endregion
    }
}
