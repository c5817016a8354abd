/*
 * Four states; None is zero, so it is the default.
 */
namespace daltaRa.Common
{
    public enum wfLoadStatus
    {
        None,
        OpenForEdit,
        Edit,
        Run
    }
}
