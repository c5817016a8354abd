using System.Collections.Generic;

namespace daltaRa.Common
{
    /// <summary>
    /// Volume validation's record of one deck group: the tubes it tracks, where the source and
    /// output counts have got to, and the errors and tasks that concern it.
    /// </summary>
    public class Val_Vol_Data
    {
        public int DeckGroupIndex = -1;
        public int ObjCount;
        public List<TubeData> TubeData = new List<TubeData>();

        public float RefillVolume;
        public float MaxTubeVolume;
        public float ResidualVolume;

        /// <summary>
        /// The source starts before its first tube, the output at its first tube. A reset index
        /// of -2 means no rewind is pending.
        /// </summary>
        public int Source_CurrentTubeIndex = -1;
        public int Output_CurrentTubeIndex = 0;
        public int Source_CurrentTube_ResetIndex = -2;
        public int Output_CurrentTube_ResetIndex = -2;
        public bool Source_Failed;
        public bool Output_Failed;

        /// <summary>
        /// Output tubes the group lacks, and the volume gathered for the next one.
        /// </summary>
        public int ExtraOutput_Tubes;
        public float ExtraOutput_TubeVolume;

        public List<Group_ErrData> SourceErrMarker = new List<Group_ErrData>();
        public List<Group_ErrData> OutputErrMarker = new List<Group_ErrData>();
        public List<string> TasksUsingGroup = new List<string>();
    }

    /// <summary>
    /// The volumes of one tracked tube. A virtual tube stands for one the group does not have.
    /// </summary>
    public class TubeData
    {
        public float SetTubeVolume;
        public float StartingTubeVolume;
        public float InTubeVolume;
        public float UsedTubeVolume;
        public float DispensedVolume;
        public float UnTrackedVolume;
        public float VirtualVolume;
        public bool VirtualTube;
        public bool Overfilled;
    }

    /// <summary>
    /// How a sample is split to fit the tool: the number of aliquots, the number of fractions
    /// and the volume of each, and the total to aspirate.
    /// </summary>
    public class AliquotFractions
    {
        public int aliquots;
        public int fractions;
        public float AspirateVolume;
        public List<float> Volumes = new List<float>();
    }
}
