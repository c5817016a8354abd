/*
 * Shared helpers: thread and BackgroundWorker factories that fix name, priority and culture, a
 * number-to-letter mapping, a string check, and path helpers for debug command files and export
 * error hints. Both thread factories go through MakeThread, which returns an unstarted thread, so
 * callers must call Start themselves.
 */
using System;
using System.Threading;
using System.Globalization;
using System.ComponentModel;
using System.IO;

namespace daltaRa.Common
{
    public static class CommonMethods
    {
        #region Threads

        public static Thread CreateThread(ThreadStart threadStart, string name, bool isBackground = false, ThreadPriority priority = ThreadPriority.Normal, bool isInvariantCulture = true)
        {
            return MakeThread(threadStart, name, isBackground, priority, isInvariantCulture);
        }

        public static Thread CreateParameterizedThread(ParameterizedThreadStart threadStart, string name, bool isBackground = false, ThreadPriority priority = ThreadPriority.Normal, bool isInvariantCulture = true)
        {
            return MakeThread(threadStart, name, isBackground, priority, isInvariantCulture);
        }

        private static Thread MakeThread(object threadStart, string name, bool isBackground = false, ThreadPriority priority = ThreadPriority.Normal, bool isInvariantCulture = true)
        {
            // The runtime delegate type picks the constructor: a ParameterizedThreadStart is
            // rewrapped from its Invoke method, and anything else is cast to ThreadStart, so any
            // other object throws InvalidCastException here.
            Thread t = threadStart.GetType() == typeof(ParameterizedThreadStart) ? new Thread(new ParameterizedThreadStart(((ParameterizedThreadStart)threadStart).Invoke)) : new Thread((ThreadStart)threadStart);
            t.Name = name;
            t.Priority = priority;
            t.IsBackground = isBackground;
            // When isInvariantCulture is false, the new thread takes the culture of the thread
            // that creates it.
            t.CurrentCulture = isInvariantCulture ? CultureInfo.InvariantCulture : CultureInfo.CurrentCulture;
            return t;
        }

        /// <summary>
        /// Creates a background worker with the desired characteristics (report progress, supports cancel, doWork handler, completed handler)
        /// </summary>
        public static BackgroundWorker CreateBackgroundWorker(DoWorkEventHandler doWorkHandler, RunWorkerCompletedEventHandler completedHandler = null, ProgressChangedEventHandler progressHandler = null, bool isInvariantCulture = true)
        {
            // Progress reporting is on only when a progress handler is given, and cancellation is
            // always allowed, so callers may call CancelAsync and check CancellationPending.
            BackgroundWorker bgWorker = new BackgroundWorker
            {
                WorkerReportsProgress = progressHandler != null,
                WorkerSupportsCancellation = true
            };

            bgWorker.DoWork += (sender, e) =>
            {
                // Culture is set inside DoWork because the work runs on a pool thread, so the
                // setting must be made on that thread each time the worker runs.
                Thread.CurrentThread.CurrentCulture = isInvariantCulture ? CultureInfo.InvariantCulture : CultureInfo.CurrentCulture;
                Thread.CurrentThread.CurrentUICulture = isInvariantCulture ? CultureInfo.InvariantCulture : CultureInfo.CurrentUICulture;
                doWorkHandler?.Invoke(sender, e);
            };

            if (completedHandler != null) bgWorker.RunWorkerCompleted += completedHandler;
            if (progressHandler != null) bgWorker.ProgressChanged += progressHandler;

            return bgWorker;
        }
        #endregion

        public static string NumToAphabet(int num)
        {
            // Wraps modulo 26: 0 gives A and 27 gives B. A negative num gives a negative index,
            // and Substring throws.
            int numPos = num % 26;
            return _Alphabets.Substring(numPos, 1);
        }

        public static bool IsNullOrEmpty(this string str)
        {
            // As an extension method it can be called on a null string, which returns true without
            // a null dereference.
            return string.IsNullOrEmpty(str) || str.Length == 0;
        }


        #region File I/O

        public static string GetDebugCommandsFilePath(string filename)
        {
            string folderPath = daltaRaSpecialFolders.DebugCommandsFolder;
            if (!Directory.Exists(folderPath))
            {
                Directory.CreateDirectory(folderPath);
            }

            // The day-level stamp makes calls with the same name on the same day return the same
            // path. The month name follows the current culture.
            string fileNameFormatted = string.Format("{0} {1}.txt", filename, DateTime.Now.ToString("yyyy MMM dd"));
            return Path.Combine(folderPath, fileNameFormatted);
        }


        /// <summary>
        /// Method to create some erroe messages that may be particularly helpful when trying to
        /// save a file on an external USB drive that is having problems.
        /// </summary>
        public static string GetExtraInfoForPathErrors(string errMsg)
        {
            string nl = Environment.NewLine;
            string extraInfo = "";
            // Matching is done on fragments of the exception text. Any message that matches none
            // of them yields an empty string.
            if (errMsg.Contains("Could not find a part of the path"))
            {
                extraInfo = "Ensure the export location exists or is accessible then try again." + nl;
            }
            else if (errMsg.Contains("A device which does not exist was specified") ||
                errMsg.Contains("The device is not ready") ||
                errMsg.Contains("The system cannot find the drive specified") ||
                errMsg.Contains("Cannot start process because a file name has not been provided") ||
                errMsg.Contains("The volume for a file has been externally altered so that the opened file is no longer valid"))
            {
                extraInfo = "If exporting to an external USB drive, please ensure it is " +
                    "connected during the export." + nl +
                    "If this error occurs often, this could indicate a faulty drive." + nl;
            }

            return extraInfo;
        }
        #endregion

        #region private variables and constants

        private static string _Alphabets = "ABCDEFGHIJKLMNOPQRSTUVWXYZ";

        #endregion
    }
}
