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
        DONOT_CHANGE,
        // Names the callers use (the settings editor's InvertCurrent keeps the child as it is)
        InvertCurrent = DONOT_CHANGE,
        CLEAR = TO_NO,
        NONE = DONOT_CHANGE,
        SET = TO_YES,
        Set_False = TO_NO,
        Set_True = TO_YES
    }
}
