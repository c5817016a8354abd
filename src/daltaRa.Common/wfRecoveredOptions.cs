/*
 * Two choices; FullLoad is zero, so it is the default.
 */
namespace daltaRa.Common
{
    public enum wfRecoveredOptions
    {
        FullLoad, NameOnly
    }
}
