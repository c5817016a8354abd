namespace daltaRa.BusinessLayer.Import
{
    /// <summary>
    /// Tool types as written in the TYPE entry of a tool class file.
    /// </summary>
    public enum ToolClassEntryKeys
    {
        LH_FilterSyringe
    }
}
