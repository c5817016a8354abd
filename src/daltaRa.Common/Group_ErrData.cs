/*
 * Carries one group error record as public fields with no behavior of its own.
 */
namespace daltaRa.Common
{
    public class Group_ErrData
    {
        public eGroupType GroupType;
        public eVolErr_Codes ErrCode;
        public int ErrTasks;
        /// <summary>
        /// Starts at -1 until a caller assigns an index.
        /// </summary>
        public int ErrTaskGroupIndex = -1;
        public int ErrTaskIndex = -1;

        public int CurrentTubeIndex = -1;
        public float TubeDeadVolume = -1;

        //info about error saved in this...
        public string ExtraInfo = "";

        public Group_ErrData() { }
    }
}
