/*
 * Named negative integer codes for special tool positions. Every value differs from the others,
 * and because they are constants they are copied into the code that uses them.
 */
namespace daltaRa.Common
{
    public class ToolPos
    {
        public const int K_NONE = -100;
        public const int K_WASTE = -10;
        public const int K_WASH = -11;
        public const int K_FRONTOFWASH = -16;
        public const int K_TOOLRACK = -12;
        public const int K_SYSLOCK = -13;
        public const int K_INJECTOR = -14;
        public const int K_ACCDECK = -15;
    }
}
