using System;
using System.Linq;		// for list Count()
using System.Text;		// for String
using System.Diagnostics; // for StackTrace
using System.IO;    // for file I/O
using System.Runtime.CompilerServices; // for the MethodImpl method

namespace daltaRa.Common
{
	/// <summary>
	/// Debug command log. With bufferedLines above zero, lines go to an in-memory ring and reach
	/// disk only through FlushBufferedData. Otherwise every line is appended to the file at once.
	/// </summary>
	public class SysDebugCommands
	{
		//----------------------------------
		// Use to show what commands are being executed in
		// real time.  Good for stepping through the code
		// and figuring out what's being executed in the 
		// event of a failure in production...
		//----------------------------------
		static bool m_WriteToConsoleEnabled = CommonSettings.Write_To_Console;

        static bool m_setupBufferMode = true;
        static int m_numOfBufferedLines = CommonSettings.bufferedLines;
        private const int MAX_BUFFERED_LINES = 100000; // 100,000 lines is aobut 10MB of data...

		static string[] m_debugLines = null;

		//----------------------------------
		// This is to protect against the buffered output text writer
		// from getting a file not found exception in the ReadLine()
		// method as it increases its buffer index when the same thread
		// writes to the outbut in these 3 mothods...
		//----------------------------------
		public static readonly object lock_obj = new object();
		
		//----------------------------------
		// Main Method to Record SPE debug commands / data
		//----------------------------------
		[MethodImpl(MethodImplOptions.Synchronized)]
		public static void Write(string debugCommandText)
		{
			// A buffered-lines value of 147147 switches this log off entirely, console output
			// included.
			if (m_numOfBufferedLines == 147147) 
			{
				return;
			}

			string txtOut = "";

			// This is re-read on every call, so a change to the setting takes effect on the next
			// write.
			m_WriteToConsoleEnabled = CommonSettings.Write_To_Console;
			if (m_WriteToConsoleEnabled)
			{
				txtOut = string.Format("{0,-20} {1,-20} {2}", AppGlobals.MyActiveTask, AppGlobals.MyActiveCommand, debugCommandText);
				Console.WriteLine(txtOut);
			}

			//---------------------------------
			// If the execution flow of SPE reaches the CommonSettings.ReadLine(CommonApp-Settings.txt)
			// where it finds the BufferedLines key... then it changes the m_numChrsToBuffer...
			// The code, the is in the Write(...) method can determine when to prepare
			// the lines buffer to accept the number of lines needed...
			//---------------------------------
			int wantedLines = CommonSettings.bufferedLines;
			if (wantedLines > MAX_BUFFERED_LINES && wantedLines != 147147)
			{
				wantedLines = MAX_BUFFERED_LINES;
			}
			if (m_numOfBufferedLines != wantedLines)
			{
				//---------------------------------
				// CommonSettings.bufferLines gets read once via the ReadLine(CommonApp-Settings.txt)
				// when it reads the BufferLines key... after that it sets the CommonSettings.bufferLines
				// to 0...
				//---------------------------------
				m_numOfBufferedLines = CommonSettings.bufferedLines;
                
				//
				// Disallow out of range bufferedLines parameter on a per config.cfg file basis...
				//
				if (m_numOfBufferedLines > 0)
				{
					// Only a positive new size schedules a rebuild. The buffer is reallocated on
					// the next WriteToBuffer call, which drops lines not yet flushed.
					m_setupBufferMode = true;
				}
			}

			//---------------------------------
			// Using a buffer to write 1000s of lines to a file for 
			// the purpose of debuggin is 20x faster than writing
			// directly to a file... we need to do this because
			// writing 1000s of lines slows down the hardware execution
			// to a crawl... 
			// We write to the debug file when a buffer is setup;
			// if we detect that the buffer is filled were writing
			// it to a debug file with a timestamp...
			//---------------------------------
			if (m_numOfBufferedLines > 0) // when equal to 0 you just write outright without delays
			{
				WriteToBuffer(debugCommandText);
				return;
			}

			TextWriter twOut = null;
			try
			{
				// The file is opened, appended and closed for every line, so nothing is held open
				// between calls. Write errors only go to the console.
				twOut = new StreamWriter(CommonMethods.GetDebugCommandsFilePath("DebugCommands"), true);
				
				if (!m_WriteToConsoleEnabled)
				{
					// txtOut is only built in the console branch above, so it is built here when
					// that branch was skipped.
					txtOut = string.Format("{0,-20} {1,-20} {2}", AppGlobals.MyActiveTask, AppGlobals.MyActiveCommand, debugCommandText);
				}

				twOut.WriteLine(txtOut);
				twOut.Flush();
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.Message);
			}
			finally
			{
				if (twOut != null) {
					
					twOut.Close();
					twOut = null;
				}
			}
		}

		//-------------------------------
		// This method thought of during SPE 2.5.2.1 timing function test...
		//-------------------------------
		private static void WriteToBuffer(string data)
		{
			// Indicies: 1 - m_numOfBufferedLines...

			lock (lock_obj)
			{
				//-------------------
				// If we detect that we are to setup the buffer memory...
				//-------------------
                if (m_setupBufferMode)
				{
					// Capped at 100,000 lines before allocation.
					if (m_numOfBufferedLines > MAX_BUFFERED_LINES)		
					{
						m_numOfBufferedLines = MAX_BUFFERED_LINES;
					}

					m_debugLines = null;
					// Slot 0 holds the next write position as a decimal string. Log lines use
					// slots 1 to N-1, so a buffer of N slots keeps N-1 lines.
					m_debugLines = new string[m_numOfBufferedLines];
					for (int i = 0; i < m_numOfBufferedLines; i++)
					{
						m_debugLines[i] = "";
					}

					m_debugLines[0] = "1"; // our self modifying index used to index into lines to buffer...
				
					m_setupBufferMode = false;
				}

				//--------------------------------
				// We are using m_debugLines[0] as a self incrementing ptr [&1-&999] to reference
				// into which line are we to put the log text to log file...	// default to beginning...
				//--------------------------------
				int idx = 1;
				string sTmp = m_debugLines[0];
				// Every path that fails to parse the index leaves idx at 1, so writing restarts at
				// the first line slot.
				try
				{
					if (m_debugLines[0] == "" && m_debugLines[1] == "")
					{
						SysDebug.WriteDebug("WARNING: SysDebugCommands->WriteToBuffer()   Index Holder for buffered lines was empty string!  _A_  m_debugLines[0] = \"\"  [ExtraThreadPresentInSetupBlock:" + m_setupBufferMode.ToString() + "]");
					}
					else if (m_debugLines[0] == "")
					{
						SysDebug.WriteDebug("WARNING: SysDebugCommands->WriteToBuffer()   Index Holder for buffered lines was empty string!  _B_  m_debugLines[0] = \"\"  [ExtraThreadPresentInSetupBlock:" + m_setupBufferMode.ToString() + "]");
					}

					idx = new eVal(m_debugLines[0]).ToInt32();
				}

				catch (Exception e1)
				{
					try {
						SysDebug.WriteException("WriteToBuffer() Exception A:\n" + e1.Message);
						idx = new eVal(m_debugLines[0]).ToInt32();
					}
					catch (Exception e2)
					{
						SysDebug.WriteException("WriteToBuffer() Exception B:\n" + e2.Message);

						if (m_debugLines[0] == "1" && m_debugLines[1] == "")
						{
							idx = 1;
						}
						else if (m_debugLines[0] == "" && m_debugLines[1] == "")
						{
							m_debugLines[0] = "1";
							idx = 1;
						}
					}
				} // catch

				sTmp = sTmp ?? "";

				// After a wrap the oldest lines are overwritten.
				if (idx > m_numOfBufferedLines - 1) // if you were to index exactly at the last position, you would remain at -1 because the last position index is -1...eg: 100-1 = 99: m_debugLines[99]...
				{
					m_debugLines[0] = "1"; // reset the index pointer...
					idx = 1; // reset the index var...
				}

				string dataLine = string.Format("{0,-20} {1,-20} {2}", AppGlobals.MyActiveTask, AppGlobals.MyActiveCommand, data);

				m_debugLines[idx] = dataLine;

				// Increment the Pointer for the next line...
				m_debugLines[0] = (idx + 1).ToString();
			}
		}

		
        //----------------------------------
        // Used to display the current method without regard to file path...
        //----------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetCurrentMethod()
        {
            // Frame 0 is this method and frame 1 its caller, so frame 2 names the caller's caller.
            // NoInlining keeps this method as its own frame.
            return (new StackTrace()).GetFrame(2).GetMethod().Name;
        }

		//----------------------------------
		// This write the buffered lines to file...
		//----------------------------------
		public static void FlushBufferedData(bool exceptionHappened = false)
		{
			// This is the same off switch as in Write.
			if (m_numOfBufferedLines == 147147) 
			{
				return;
			}

			// if we are writing directly to file...
			if (m_numOfBufferedLines < 1)
			{
				return;
			}

			lock (lock_obj)
			{
			TextWriter twOut = null;
			try
			{
                // Check to see if _A_ we actually used the buffer...
                bool usedBuffer = false;
                // If nothing has been buffered since the size was set, the array is built here so
                // the scan below has something to read. The scan then finds no lines and nothing
                // is written.
                if (m_setupBufferMode) // normal state off, because we only set it after entering Write(...) method...
                {
                    // this gets triggered whin this function is forced to execute at the end of the workflow if data didn't get written
                    // provided that numOfBufferedLines is not zero and m_setupBufferMode == true...

                    if (m_numOfBufferedLines > MAX_BUFFERED_LINES)		// Protect against OutOfMemoryException's on the init of the buffer which may or may not be triggered if GC is not working correctly...
                    {
                        m_numOfBufferedLines = MAX_BUFFERED_LINES;
                    }

                    m_debugLines = null;
                    m_debugLines = new string[m_numOfBufferedLines];

                    for (int idx = 0; idx < m_numOfBufferedLines; idx++)
                    {
                        m_debugLines[idx] = "";
                    }

                    m_debugLines[0] = "1"; // our self modifying index used to index into lines to buffer...

                    m_setupBufferMode = false;
                }

                //
                // Test: Pre-Scan array to determine if anything was written to buffer...
                //
                for (int i = 1; i < m_numOfBufferedLines; i++) 
                {
                    // If no line slot holds text, no file is opened and no marker line is written.
                    if (m_debugLines[i] != null && m_debugLines[i] != "")
                    {
                        usedBuffer = true;
                        break;
                    }
                }

                //
                // Test _A_: If we used the buffer... Bug Fix: This will hang if buffer never initialized and workflow ended decently...
                //
                if (usedBuffer)
                {
                    twOut = new StreamWriter(CommonMethods.GetDebugCommandsFilePath("DebugCommands"), true);

                    int idx = 0;
                    try
                    {
                        idx = new eVal(m_debugLines[0]).ToInt32(); // get the writable index pointer to the position to start writing (top-down and wrapped)...
                    }
                    catch (Exception ex)
                    {
                        SysDebug.WriteException("FlushBufferedData() Exception:\n" + ex.Message);
                        idx = new eVal(m_debugLines[0]).ToInt32(); // get the writable index pointer to the position to start writing (top-down and wrapped)...
                    }

                    if (exceptionHappened)
                        twOut.WriteLine("----- FL MARKER [Exception] -----");
                    else
                        twOut.WriteLine("----- FL MARKER -----");  // to note that we are dumping the log file on a force write to the disk... which is done at the ent of a workflow to ensure that any buffered lines are flushed out...

                    // Index N means the last slot was just written, so reading starts at slot 1.
                    if (idx == m_numOfBufferedLines) // we basically put idx on the beginning if it's out of bounds on the array (i.e. no more valid lines to print)...
                    {
                        idx = 1;
                    }

                    // Reading starts at the next write position, which holds the oldest line after
                    // a wrap. It walks forward with wraparound, skipping empty slots, until it
                    // returns to that position, so output is oldest first. With 4 line slots and
                    // index 3 after a wrap, slots 3, 4, 1, 2 are written.
                    for (int i = idx; true; )
                    {
                        string tmp = m_debugLines[i];
                        if (tmp == "")
                        {
                            if (++i > m_numOfBufferedLines - 1) { i = 1; }
                        }
                        else
                        {
                            twOut.WriteLine(m_debugLines[i++]);
                            if (i > m_numOfBufferedLines - 1) { i = 1; }
                            if (i == idx) { break; }
                        }
                    }

                    twOut.Flush();

                    // reset buffer memory...
                    for (int j = 0; j < m_numOfBufferedLines; j++)
                    {
                        m_debugLines[j] = "";
                    }

                    m_debugLines[0] = "1"; // our self modifying index used to index into lines to buffer...
                } // test _A_
			}
			catch (Exception ex)
			{
				Console.WriteLine(ex.Message);
			}
			finally
			{
				if (twOut != null) {
					
					twOut.Close();
					twOut = null;
				}
			}	
			}
		}

        /// <summary>
        /// Rebuilds the buffer at the size now in CommonSettings, capped as in WriteToBuffer. All
        /// buffered lines are dropped without being written. Does nothing when lines go straight to
        /// the file.
        /// </summary>
        public static void ClearBufferedData()
        {
            if (m_numOfBufferedLines > 0)
            {
                // reset buffer memory...
                for (int idx = 0; m_debugLines != null && idx < m_numOfBufferedLines; idx++)
                {
                    m_debugLines[idx] = "";
                }

                m_numOfBufferedLines = CommonSettings.bufferedLines;
                if (m_numOfBufferedLines < 1)
                {
                    return;
                }

                // Protect against OutOfMemoryException's on the init of the buffer which may or may not be triggered if GC is not working correctly...
                if (m_numOfBufferedLines > MAX_BUFFERED_LINES)	
                {
                    m_numOfBufferedLines = MAX_BUFFERED_LINES;
                }

                m_debugLines = null;
                m_debugLines = new string[m_numOfBufferedLines];

                for (int i = 0; i < m_numOfBufferedLines; i++)
                {
                    m_debugLines[i] = "";
                }

                m_debugLines[0] = "1"; // our self modifying index used to index into lines to buffer...
            }
        }

		//----------------------------------
		// Main Method to delete any debug command data logs
		//----------------------------------
		public static void CleanUpOldFiles(int afterNumOfDays)
		{
			// Zero or less keeps every file. Matching is by name substring, so DebugCommandsRaw
			// files are deleted here too. Age is judged by last write time.
			if (afterNumOfDays > 0)
			{
				DirectoryInfo di = new DirectoryInfo(daltaRaSpecialFolders.DebugCommandsFolder);
				FileInfo[] filesInDir = di.GetFiles("*.txt");
				foreach (FileInfo file in filesInDir)
				{
					if (file.Name.Contains("DebugCommands"))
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

	} // SysDebugCommands class...
}
