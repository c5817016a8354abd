namespace daltaRa.Common
{
    /// <summary>
    /// One use of a deck group by a task: the task's group and task number, and the role (input,
    /// output, auxiliary) and kind of object the task takes the group as.
    /// </summary>
    public class GroupTypeList
    {
        public int groupIndex;
        public int taskIndex;
        public EnumGroupType GroupType;
        public EnumGroupIs GroupTypeIs;
    }
}
