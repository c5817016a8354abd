namespace daltaRa.Common.SettingsDependencies
{
    /// <summary>
    /// How a parent setting's value pushes a dependent child setting: force it to yes, to no, or
    /// leave it as is.
    /// </summary>
    public enum ChildSettingValueEffectType
    {
        TO_YES,
        TO_NO,
        DONOT_CHANGE
    }
}
