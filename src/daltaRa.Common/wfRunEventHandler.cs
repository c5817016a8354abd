/*
 * Event signature that passes a sender and wfRunEventArgs to handlers.
 */
namespace daltaRa.Common
{
    public delegate void wfRunEventHandler(object sender, wfRunEventArgs e);
}
