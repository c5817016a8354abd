/*
 * Carries one workflow message through events: a message ID, the text, optional keys, a group
 * number, and either a task ID string or a task number. Each constructor sets only the fields it
 * takes. The rest keep their defaults of empty strings and -1, and ToString relies on these
 * defaults to choose its short or long form. Message and Keys are virtual and most fields are
 * protected, so a subclass can extend the message.
 */
using System;

namespace daltaRa.Common
{
    public class wfMessageEventArgs : System.EventArgs
    {
        #region Constructors

        /// <summary>
        /// Leaves MessageID at the enum's default value, so the caller sets it afterwards, as
        /// wfSamplerPositionEventArgs does.
        /// </summary>
        public wfMessageEventArgs()
        {
        }

        public wfMessageEventArgs(EnumMessageID messageID)
        {
            m_messageID = messageID;
        }

        public wfMessageEventArgs(EnumMessageID messageID, string message)
        {
            m_messageID = messageID;
            m_message = message;
        }

        public wfMessageEventArgs(EnumMessageID messageID, string taskID, string message)
        {
            m_messageID = messageID;
            m_message = message;
            m_taskID = taskID;
        }

        public wfMessageEventArgs(EnumMessageID messageID, int groupNo, string taskID, string message)
        {
            m_messageID = messageID;
            m_message = message;
            m_taskID = taskID;
            m_groupNo = groupNo;
        }

        /// <summary>
        /// Sets a task number but leaves TaskID empty, so ToString prints only the ID and text for
        /// messages built this way.
        /// </summary>
        public wfMessageEventArgs(EnumMessageID messageID, int groupNo, int taskNo, string message)
        {
            m_messageID = messageID;
            m_message = message;
            m_taskNo = taskNo;
            m_groupNo = groupNo;
        }

        public wfMessageEventArgs(EnumMessageID messageID, int groupNo, int taskNo, string message, string keys)
        {
            m_messageID = messageID;
            m_message = message;
            m_keys = keys;
            m_taskNo = taskNo;
            m_groupNo = groupNo;
        }
        #endregion

        #region Properties
        public virtual string Message
        {
            get { return m_message; }
            set { m_message = value; }
        }

        public virtual string Keys
        {
            get { return m_keys; }
            set { m_keys = value; }
        }


        public string TaskID
        {
            get { return m_taskID; }
            set { m_taskID = value; }
        }

        public int GroupNo
        {
            get { return m_groupNo; }
            set { m_groupNo = value; }
        }

        public int TaskNo
        {
            get { return m_taskNo; }
            set { m_taskNo = value; }
        }

        public EnumMessageID MessageID
        {
            get { return m_messageID; }
            set { m_messageID = value; }
        }
        #endregion

        #region Overrides
        /// <summary>
        /// Uses the long form only when TaskID is non-empty, and neither form shows TaskNo or Keys.
        /// For example, ID Error, group 2, task ID T5 and text bad give "ID=Error, GroupNo=2,
        /// TaskID=T5, bad".
        /// </summary>
        public override string ToString()
        {
            if (string.IsNullOrEmpty(m_taskID)) return string.Format("ID={0}, {1}", m_messageID, m_message);
            return string.Format("ID={0}, GroupNo={1}, TaskID={2}, {3}", m_messageID, m_groupNo, m_taskID, m_message);
        }
        #endregion

        #region Fields
        /// <summary>
        /// Private, unlike the other fields, so subclasses reach it only through MessageID.
        /// </summary>
        EnumMessageID m_messageID;
        protected string m_message = string.Empty;
        protected string m_keys = string.Empty;
        protected string m_taskID = string.Empty;
        /// <summary>
        /// -1 marks a group or task number that no constructor set.
        /// </summary>
        protected int m_groupNo = -1;
        protected int m_taskNo = -1;
        #endregion
    }
}
