namespace daltaRa.Common
{
    /// <summary>
    /// One use of a deck group by a task (wfDeckGroup.GroupTypesAre): the task group and task that
    /// use it, and as what.
    /// </summary>
    public class GroupTypeList
    {
        public int groupIndex = -1;
        public int taskIndex = -1;
        public EnumGroupType GroupType;
        public EnumGroupIs GroupTypeIs;
    }
}
