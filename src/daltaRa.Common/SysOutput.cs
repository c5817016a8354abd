/*
 * Holds two captured workflow outputs, one from volume validation and one from a run, and compares
 * them line by line. The verdict is written through runMode, and both lists are then cleared
 * either way, so each comparison consumes them.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace daltaRa.Common
{
	public class SysOutput
	{
		//----------------------------------
		// Global vars
		//----------------------------------
		public static WorkflowOutput volumeValidationMode = new WorkflowOutput();
		public static WorkflowOutput runMode = new WorkflowOutput();

		public static void CompareOutputs()
		{		
			List<string> list1 = SysOutput.volumeValidationMode.OutputList;
			List<string> list2 = SysOutput.runMode.OutputList;

			string line1 = "";
			string line2 = "";

			int count1 = list1.Count();
			int count2 = list2.Count();

			for (int i = 0; i < Math.Max(count1, count2); i++)
			{
				int j = (i + 1);
				
				// The first 13 characters of each line are skipped, so every captured line must be
				// at least that long.
				line1 = i < count1 ? list1[i].Substring(13) : null;
				line2 = i < count2 ? list2[i].Substring(13) : null;

                if ((j >= count1 ^ j >= count2) || line1 != line2)
				{
					runMode.WriteLine(string.Format ("COMPARISON RESULT: The workflow run output and the volume validation output are DIFFERENT in line {0}.", j));
					ClearLists();
					return;
				}
			}

			runMode.WriteLine("COMPARISON RESULT: The workflow run output and the volume validation output are EQUAL.");
			ClearLists();
		}

		public static void ClearLists()
		{			
			volumeValidationMode.ClearList();
			runMode.ClearList();
		}	
	}		// close class
}			// close namespace
