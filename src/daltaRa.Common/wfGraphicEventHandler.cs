/*
 * Event signature that passes a sender and wfGraphicEventArgs to handlers.
 */
namespace daltaRa.Common
{
    public delegate void wfGraphicEventHandler(object sender, wfGraphicEventArgs e);
}
