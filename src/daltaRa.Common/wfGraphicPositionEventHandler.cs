/*
 * Event signature that passes a sender and wfGraphicPositionEventArgs to handlers.
 */
namespace daltaRa.Common
{
    public delegate void wfGraphicPositionEventHandler(object sender, wfGraphicPositionEventArgs e);
}
