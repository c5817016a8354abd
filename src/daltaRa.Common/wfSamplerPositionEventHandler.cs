/*
 * Event signature that passes a sender and wfSamplerPositionEventArgs to handlers.
 */
namespace daltaRa.Common
{
    public delegate void wfSamplerPositionEventHandler(object sender, wfSamplerPositionEventArgs e);
}
