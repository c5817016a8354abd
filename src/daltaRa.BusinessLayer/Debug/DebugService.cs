/*
 * Sends every debug, error, warning and trace message to the audit trail: each Write variant calls
 * Write, which creates a new AuditTrailsService and records the text under WRITE_SYS_DEBUG_DATA.
 * It can also report a caller's method name from the stack and delete old debug text files.
 */
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.Common;
using System.IO;

namespace daltaRa.BusinessLayer.Debug;

public class DebugService : IDebugService
{
	public void Write(string debugText)
	{
		AuditTrailsService auditTrails = new AuditTrailsService();
		auditTrails.ReportAction("System", "System Info", EnumAuditEventLabel.WRITE_SYS_DEBUG_DATA.ToString(), new[] { debugText });
	}

	public void WriteDebug(string debugText)
	{
		Write(debugText);
	}

	public void WriteDebugError(string debugText)
	{
		Write(debugText);
	}

	public void WriteException(string debugText)
	{
		Write(debugText);
	}

	public void WriteDebugError(System.Exception ex)
	{
		Write(ex.ToString());
	}



	public void WriteDebugInfo(string debugText)
	{
		Write(debugText);
	}

	/// <summary>
	/// Calls to this method are compiled away in callers built without the TRACE symbol.
	/// </summary>
	[System.Diagnostics.Conditional("TRACE")]
	public void WriteDebugTrace(string debugText)
	{
		Write(debugText);
	}

	public void WriteDebugWarning(string debugText)
	{
		Write(debugText);
	}

	/// <summary>
	/// Frame 0 is this method and frame 1 its caller, so frame 2 names the caller's caller.
	/// </summary>
	public string GetCallingMethodName()
	{
		System.Diagnostics.StackTrace stackTrace = new System.Diagnostics.StackTrace();
		return stackTrace.GetFrame(2).GetMethod().Name;
	}

	/// <summary>
	/// A day count of zero or less does nothing. Otherwise it deletes .txt files in the debug
	/// folder whose names contain "Debug" and that were last written more than that many days ago;
	/// a count of 7 removes those older than a week.
	/// </summary>
	public void CleanUpOldFiles(int afterNumOfDays)
	{
		if (afterNumOfDays > 0)
		{
			DirectoryInfo dir = new DirectoryInfo(daltaRaSpecialFolders.DebugFolder);
			// Remove Files Older Than This Number Of Days...
			FileInfo[] DebugFiles = dir.GetFiles("*.txt");
			for (int i = 0; i < DebugFiles.Length; i++)
			{
				if (DebugFiles[i].Name.Contains("Debug"))
				{
					if (DebugFiles[i].LastWriteTime < System.DateTime.Now.AddDays(-afterNumOfDays))
						File.Delete(DebugFiles[i].FullName);
				}
			}
		}
	}
}
