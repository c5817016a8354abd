/*
 * Carries a group name and an optional task name for run events. Both are read-only once built,
 * and the one-argument constructor leaves TaskName empty.
 */
using System;

namespace daltaRa.Common
{
    public class wfRunEventArgs : System.EventArgs
    {
        #region Fields
        private string m_groupName = string.Empty;
        private string m_taskName = string.Empty;
        #endregion

        #region Constructors
        public wfRunEventArgs(string groupName, string taskName)
        {
            m_groupName = groupName;
            m_taskName = taskName;
        }

        public wfRunEventArgs(string groupName)
        {
            m_groupName = groupName;
        }
        #endregion

        #region Properties
        public string GroupName
        {
            get { return m_groupName; }
        }

        public string TaskName
        {
            get { return m_taskName; }
        }
		#endregion
	}
}
