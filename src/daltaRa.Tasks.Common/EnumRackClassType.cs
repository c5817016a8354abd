namespace daltaRa.Common
{
    /// <summary>
    /// Rack class types, named as wfDeckGroup.IsType expects them.
    /// </summary>
    public enum EnumRackClassType
    {
        TUBE
    }
}
