/*
 * Declares an empty internal class with no members or behavior.
 */
namespace daltaRa.Common
{
    class EjectDriveByLetter
    {
    }
}
