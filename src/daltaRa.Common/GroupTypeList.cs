namespace daltaRa.Common
{
    /// <summary>
    /// One use of a deck group by a task: which task (group and task index), as which of its
    /// groups, and what the task takes it for (wfDeckGroup.GroupTypesAre).
    /// </summary>
    public class GroupTypeList
    {
        public int groupIndex;
        public int taskIndex;
        public EnumGroupType GroupType;
        public EnumGroupIs GroupTypeIs;
    }
}
