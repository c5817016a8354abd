/*
 * Lists the shaker command codes; members without an explicit value count up from zero in
 * declaration order.
 */
namespace daltaRa.Common
{
    public enum ShakerCommands
    {
        Home,
        Shake,
        Recovery,
        WaitForRackReady,
        Status,
        Stop,
        GetFirmware,
        GetHardware,
        GetAccClass,
        Abort,
        Ping,
        InIdle,
        VariableShake,
        Identify,
        GetBank,
        /// <summary>
        /// Implicit numbering ends with GetBank at 14, so no member holds 15 or 16.
        /// </summary>
        SetDeckPosition = 17,
        SetDigitalIOPorts = 18, 
        StartHome = 19, 
        DemoShake = 20 
    }
}
