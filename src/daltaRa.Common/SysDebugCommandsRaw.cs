/*
 * Appends a raw per-workflow trace to the file that CommonMethods.GetDebugCommandsFilePath returns
 * for FILENAME, optionally echoing each line to the console. WriteHeader can delete the previous
 * file and resets the shared lineCount, which WriteLine, WriteTask and the prolog and epilog
 * writers then increment to number their entries. Each writer opens the file in append mode,
 * flushes and closes it on every call, and only prints failures from its try block to the console.
 * WriteLine tags each entry with a short call-stack summary from GetCallStackData, and Purge
 * deletes old trace files by age.
 */
using System;
using System.Linq;		// for list Count()
using System.Text;		// for String
using System.Diagnostics; // for StackTrace
using System.IO;    // for file I/O

namespace daltaRa.Common
{
	public static class SysDebugCommandsRaw
	{
		//==================================
		// Main Switch
		//==================================
		public static bool enabled = true;

		//==================================
		// Local
		//==================================
		private const string FILENAME = "DebugCommandsRaw";
		/// <summary>
		/// While true, WriteHeader deletes the existing log before writing, so each header starts a
		/// fresh file.
		/// </summary>
		private static bool deletePreviousOutput = true;
		/// <summary>
		/// Read once when the class is first used, so later changes to
		/// CommonSettings.Write_To_Console do not change echoing here.
		/// </summary>
		private static bool m_WriteToConsole = CommonSettings.Write_To_Console;
		/// <summary>
		/// Running entry number shown in brackets; WriteHeader resets it to 0, and every written
		/// line, including each half of the two-line entries, takes the next value.
		/// </summary>
		private static int lineCount = 0;


		//----------------------------------
		// Writes a header to the log...
		//----------------------------------
		public static void WriteHeader(string workflowName)
		{
			// When disabled, the old file is not deleted and lineCount is not reset.
			if (!enabled) return; 

			string fullPath = CommonMethods.GetDebugCommandsFilePath(FILENAME);

			// Check for existance of file...
			if (deletePreviousOutput && File.Exists(fullPath)) { File.Delete(fullPath); } 

			TextWriter twOut = null;
			try
			{
				// Append mode also creates the file when it was just deleted or does not exist
				// yet.
				twOut = new StreamWriter(fullPath, true);

				twOut.WriteLine("==========================");
				twOut.WriteLine("Start Workflow.");
				// hh is the 12-hour clock, so tt (AM or PM) is needed to tell morning from
				// afternoon.
				twOut.WriteLine("Time: " + "" + DateTime.Now.ToString("hh:mm:ss tt"));
				twOut.WriteLine("Workflow: " + workflowName);
				twOut.WriteLine("==========================");

				twOut.Flush();
			}

			catch (Exception ex)
			{
				// Failures inside the try are only printed, so a failed header write does not
				// propagate to the caller.
				Console.WriteLine(ex.Message);
			}

			finally
			{
				if (twOut != null)
				{
					twOut.Close();
					twOut = null;
				}
				// Reset in finally, so numbering restarts at 0 even when the header could not be
				// written.
				lineCount = 0;
			}
		}

		//----------------------------------
		// Writes a footer to the log...
		//----------------------------------
		public static void WriteFooter(string workflowName)
		{
			if (!enabled) return;

			TextWriter twOut = null;
			try
			{
				twOut = new StreamWriter(CommonMethods.GetDebugCommandsFilePath(FILENAME), true);

				twOut.WriteLine("==========================");
				twOut.WriteLine("End of Workflow [" + workflowName + "]");
				twOut.WriteLine("==========================");

				twOut.Flush();
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.Message);
			}
			finally	// Always execute this...
			{
				if (twOut != null) {
					
					twOut.Close();
					twOut = null;
				}
			}
		}

		//----------------------------------
		// Writes to the Raw log...
		//----------------------------------
		public static void WriteLine(string rawCommand)
		{
			if(!enabled) return;

			TextWriter twOut = null;
			try
			{
				twOut = new StreamWriter(CommonMethods.GetDebugCommandsFilePath(FILENAME), true);

                // Produces lines such as "02:15:07:042 [17    ] <command padded to 90
                // columns>║<stack>"; the padding keeps the stack column aligned for commands up to
                // 90 characters, and lineCount advances as soon as the line is formatted, before
                // it is written.
                string outLine = string.Format("{0} [{1,-6}] {2,-90}║{3}", 
												DateTime.Now.ToString("hh:mm:ss:fff"),
												lineCount++,
												rawCommand,
                                                GetCallStackData());

				if (m_WriteToConsole)
				{
					Console.WriteLine(outLine);
				}

				twOut.WriteLine(outLine);
				twOut.Flush();
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.Message);
			}
			finally	// Always execute this...
			{
				if (twOut != null) {
					
					twOut.Close();
					twOut = null;
				}
			}
		}

        public static string GetCallStackData() 
        {
            // Passing true captures file names and line numbers, which are only available when
            // debug symbols are present; otherwise GetFileName returns null and the frame falls
            // through to the NULL branches.
            StackTrace trace = new StackTrace(true);

            string instr = "";

            string path = "";
			string line = "";
            string file = "";
			string method = "";

            // Starts at index 3 to skip this method and the two frames above it, and the break at
            // 8 limits the summary to frames 3 through 8, six at most.
            for (int i = 3; i < trace.FrameCount; i++) 
			{
                StackFrame frame = trace.GetFrame(i);

                if (frame.GetFileName() != null) 
				{
                    path = frame.GetFileName();
                    // Keeps only the part after the last backslash, so a path ending in
                    // \Common\MyString.cs yields MyString.cs.
                    string[] fileArr = path.Split('\\');
                    file = fileArr[fileArr.Length - 1];

                    line = System.Convert.ToString(frame.GetFileLineNumber());

                    // MethodBase.ToString gives "ReturnType Name(Params)", so cutting at '(' and
                    // taking the word after the first space leaves the name: "Void
                    // WriteLine(System.String)" gives "WriteLine".
                    method = frame.GetMethod().ToString().Split('(')[0].Split(' ')[1];

                    instr += String.Format("{0}:{1}:{2}() ", file, line, method);
                }
                else if (frame.ToString().Contains("Invoked"))
                {
                    // Frames without file information whose text mentions Invoked are marked
                    // INVOKED; all others are marked with ?.
                    instr += String.Format("{0}:{1}:{2}() ", "NULL", "NULL", "INVOKED");
                }
                else 
				{
                    instr += String.Format("{0}:{1}:{2}() ", "NULL", "NULL", "?");
                }

                if (i == 8) { break; } // We dont want the entire callstack... Just the first 6 at the top...
            }

            // Items are "file:line:method() " joined with spaces, so the result ends in a trailing
            // space.
            return instr;
        }

		//----------------------------------
		// Writes a task to the log...
		//----------------------------------
		public static void WriteTask(int taskGroupNum, int taskNum, string taskName)
		{
			if (!enabled) return;

			TextWriter twOut = null;
			
			try
			{
				twOut = new StreamWriter(CommonMethods.GetDebugCommandsFilePath(FILENAME), true);
				
				// Two lines go out in one write: the first lineCount++ is evaluated before the
				// last, so with lineCount at 10 the separator is numbered [10], the task line
				// [11], and lineCount ends at 12; {6} refers to that last argument.
				string outLine = string.Format("{0} [{1,-6}] {2}\n{0} [{6,-6}] TaskGroup {3}, Task {4}, Task Name: {5}",
												DateTime.Now.ToString("hh:mm:ss:fff"),
												lineCount++,
												"--------------------------------------------------------------------------------------------",
												taskGroupNum,
												taskNum,
												taskName,
                                                lineCount++);

				if (m_WriteToConsole)
				{
					Console.WriteLine(outLine);
				}
				
				twOut.WriteLine(outLine);
				twOut.Flush();
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.Message);
			}
			finally	// Always execute this...
			{
				if (twOut != null) {
					
					twOut.Close();
					twOut = null;
				}
			}
		}

		//----------------------------------
		// Writes the beginning of the 
		// daltaRa RUN() methods lines to
		// execute for a given plate type
		//----------------------------------
		public static void WritePreRunEntry()
		{
			if (!enabled) return;

			TextWriter twOut = null;
			
			try
			{
				twOut = new StreamWriter(CommonMethods.GetDebugCommandsFilePath(FILENAME), true);
				
				// {4} is the second lineCount++, so the label line is numbered one after the
				// separator line.
				string outLine = string.Format("{0} [{1,-6}] {2}\n{0} [{4,-6}] {3}",
												DateTime.Now.ToString("hh:mm:ss:fff"),
												lineCount++,
												"--------------------------------------------------------------------------------------------",
												"PRE RUN MOVES...(PROLOG)",
                                                lineCount++);

				if (m_WriteToConsole)
				{
					Console.WriteLine(outLine);
				}
				
				twOut.WriteLine(outLine);
				twOut.Flush();
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.Message);
			}
			finally	// Always execute this...
			{
				if (twOut != null) {
					
					twOut.Close();
					twOut = null;
				}
			}
		}

		//----------------------------------
		// Writes the end of the 
		// daltaRa RUN() methods lines to
		// execute for a given plate type
		//----------------------------------
		public static void WriteEpilogRunEntry()
		{
			if (!enabled) return;

			TextWriter twOut = null;
			
			try
			{
				twOut = new StreamWriter(CommonMethods.GetDebugCommandsFilePath(FILENAME), true);
				
				// Same two-line layout and numbering as the prolog entry, with the epilog label.
				string outLine = string.Format("{0} [{1,-6}] {2}\n{0} [{4,-6}] {3}",
												DateTime.Now.ToString("hh:mm:ss:fff"),
												lineCount++,
												"--------------------------------------------------------------------------------------------",
												"POST RUN MOVES...(EPILOG)",
                                                lineCount++);

				if (m_WriteToConsole)
				{
					Console.WriteLine(outLine);
				}
				
				twOut.WriteLine(outLine);
				twOut.Flush();
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.Message);
			}
			finally	// Always execute this...
			{
				if (twOut != null) {
					
					twOut.Close();
					twOut = null;
				}
			}
		}

		//----------------------------------
		// Main Method to delete any debug command data logs
		//----------------------------------
		public static void Purge(int afterNumOfDays)
		{
			// Zero or negative ages disable purging; with 7, files last written more than seven
			// days before now are deleted.
			if (afterNumOfDays > 0)
			{
				DirectoryInfo di = new DirectoryInfo(daltaRaSpecialFolders.DebugCommandsFolder);
				FileInfo[] filesInDir = di.GetFiles("*.txt");
				foreach (FileInfo file in filesInDir)
				{
					// Only .txt files whose names contain DebugCommandsRaw are removed, leaving
					// other logs in the folder untouched.
					if (file.Name.Contains(FILENAME))
					{
						if (file.LastWriteTime < DateTime.Now.AddDays(-afterNumOfDays))
						{
							// older then afterNumOfDays...
							File.Delete(file.FullName);
						}
					}
				}
			}
		}
	}
}
