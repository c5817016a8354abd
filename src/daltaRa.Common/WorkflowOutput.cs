/*
 * Collects timestamped workflow output lines in memory and appends them, or single raw lines, to
 * one text file per calendar day in the output folder.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace daltaRa.Common
{
    public class WorkflowOutput
    {
        public List<string> OutputList { get { return _outputList; } }
        private List<string> _outputList = new List<string>();
        public void AddLine(string line)
        {
            line = DateTime.Now.ToString("hh:mm:ss:fff") + " " + WF_RUN_TIME.runTime.ToString() + " " + line;
            _outputList.Add(line);
        }
        public void ClearList()
        {
            _outputList.Clear();
        }
        public void WriteLine(string line)
        {
            using (StreamWriter output = new StreamWriter(GetFilePath(), true)) { output.WriteLine(line); }
        }
        public void WriteAll()
        {
            // Each stored line starts with the 12-character stamp from AddLine, so this keeps its
            // first 11 characters, inserts the list index and resumes at the separating space:
            // '09:05:07:123 r x' at index 3 becomes '09:05:07:12 [3] r x'.
            using (StreamWriter output = new StreamWriter(GetFilePath(), true))
            { for (int i = 0; i < _outputList.Count; i++) { output.WriteLine(_outputList[i].Substring(0, 11) + " [" + i + "]" + _outputList[i].Substring(12)); } }
        }
        private string GetFilePath()
        {
            string folder = daltaRaSpecialFolders.OutputFolder;
            string filename = string.Format("Workflow Output {0}.txt", DateTime.Now.ToString("yyyy MMM dd"));
            return Path.Combine(folder, filename);
        }
    }
}
