using System.Collections.Generic;

namespace daltaRa.Common
{
    /// <summary>
    /// What a reagent or sample tube gives for the next aspirate: how many aliquots, their total
    /// volume, the tube index they come from and the prime volumes that go with them
    /// (TubeCommands.GotoReagentTube and the volume checks). VolValData holds the volume
    /// validation's record of every deck group of the workflow.
    /// </summary>
    public class VolData
    {
        public static List<Val_Vol_Data> VolValData = new List<Val_Vol_Data>();

        public int aliquots;
        public float totalVolume_Aliquots;
        /// <summary>The volume of one aliquot, or -1 when the aliquots differ.</summary>
        public float aliquotVolume;
        public int sourceIndex = -1;
        public PrimeVolumes primevolumes = new PrimeVolumes();
        /// <summary>Set when one aliquot is more than the tool holds and is aspirated in parts.</summary>
        public AliquotFractions fractions;
        public CompletionCode completionCode = CompletionCode.SUCCESS;
        public string errMsg = string.Empty;
    }

    /// <summary>
    /// An aspirate split into parts the tool can hold: fractions parts of Volumes, AspirateVolume
    /// in all, for aliquots aliquots.
    /// </summary>
    public class AliquotFractions
    {
        public int aliquots;
        public int fractions;
        public float AspirateVolume;
        public List<float> Volumes = new List<float>();
    }

    /// <summary>
    /// The volume validation's record of one deck group: the volume in each of its tubes and how
    /// far the tasks using it as source and as output have got.
    /// </summary>
    public class Val_Vol_Data
    {
        public int DeckGroupIndex = -1;
        public int ObjCount;
        public List<TubeData> TubeData = new List<TubeData>();
        public float MaxTubeVolume;
        public float RefillVolume;
        public float ResidualVolume;

        public int Source_CurrentTubeIndex = -1;
        public int Output_CurrentTubeIndex = -1;
        /// <summary>-2 until a task resets the tube index.</summary>
        public int Source_CurrentTube_ResetIndex = -2;
        public int Output_CurrentTube_ResetIndex = -2;
        public bool Source_Failed;
        public bool Output_Failed;
        public List<Group_ErrData> SourceErrMarker = new List<Group_ErrData>();
        public List<Group_ErrData> OutputErrMarker = new List<Group_ErrData>();
        public List<string> TasksUsingGroup = new List<string>();

        /// <summary>Tubes, and the volume in the last of them, the outputs need beyond the group.</summary>
        public int ExtraOutput_Tubes;
        /// <summary>Further source tubes the group would need beyond its own.</summary>
        public int ExtraSource_Tubes;
        public float ExtraOutput_TubeVolume;
    }

    /// <summary>
    /// The volume validation's record of one tube. A virtual tube is one beyond the group that an
    /// output would need.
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
        public bool Overfilled;
        public bool VirtualTube;
    }
}
