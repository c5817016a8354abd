/*
 * Holds what a vortex editor edit changed (output group, type, rack class) along with the earlier
 * speed, mix time and minimum acceleration time, plus a message for the user. Clear resets the
 * fields between edits, and SetSnapshotOfPreviousEditorValues turns the earlier editor strings
 * into integers.
 */
using System;
using daltaRa.Common;

namespace daltaRa.Tasks.Common
{
    public class VortexEditData
    {
        public bool m_outputDeckGroupChanged;
        public bool m_typeChanged;
        public string m_oldType;
        public string m_newType;
        public string m_oldRackClass;
        public string m_newRackClass;
        public int m_previousEditorSpeed;
        public int m_previousEditorMixTime;
        public int m_previousEditorMinAccelerationTime;
        public string m_msgToShowToUser;

        /// <summary>
        /// With clearMsgField false, a pending user message survives the reset.
        /// </summary>
        public void Clear(bool clearMsgField = true)
        {
            m_outputDeckGroupChanged = false;
            m_typeChanged = false;
            m_oldType = "";
            m_newType = "";
            m_oldRackClass = "";
            m_newRackClass = "";
            m_previousEditorSpeed = 0;
            m_previousEditorMixTime = 0;
            m_previousEditorMinAccelerationTime = 0;
            if (clearMsgField)
            {
                m_msgToShowToUser = "";
            }
        }

        public void SetSnapshotOfPreviousEditorValues(string speed, string mixTime, string minAccelerationTime)
        {
            // "*", alphanumeric or non-numeric input becomes -1 before conversion. For example,
            // speed "120" stores 120 and "*" stores -1.
            if (speed == "*" || AppGlobals.IsAlphaNumeric(speed) || !AppGlobals.IsNumeric(speed))
            {
                speed = "-1";
            }
            if (mixTime == "*" || AppGlobals.IsAlphaNumeric(mixTime) || !AppGlobals.IsNumeric(mixTime))
            {
                mixTime = "-1";
            }
            if (minAccelerationTime == "*" || AppGlobals.IsAlphaNumeric(minAccelerationTime) || !AppGlobals.IsNumeric(minAccelerationTime))
            {
                minAccelerationTime = "-1";
            }
            m_previousEditorSpeed = Convert.ToInt32(speed);
            m_previousEditorMixTime = Convert.ToInt32(mixTime);
            m_previousEditorMinAccelerationTime = Convert.ToInt32(minAccelerationTime);
        }
    }
}
