/*
 * Event signature that passes a sender and wfMessageEventArgs to handlers.
 */
namespace daltaRa.Common
{
    public delegate void wfMessageEventHandler(object sender, wfMessageEventArgs e);
}
