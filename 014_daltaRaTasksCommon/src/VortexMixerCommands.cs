namespace daltaRa.Common
{
    /// <summary>
    /// The vortex mixer (accessory 7505) commands the tasks send through
    /// AccessoryBase.AccCommand; each name is the accessory method that carries it out.
    /// </summary>
    public enum VortexMixerCommands
    {
        CHECK_CONNECTION,
        COM_OPEN,
        SetActiveBay,
        SET_BAY_LED_LOCATION,
        VortexMix,
        SHAKER
    }
}
