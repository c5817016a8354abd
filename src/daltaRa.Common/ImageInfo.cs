/*
 * Nests a dimmed-state enum in an otherwise empty class.
 */
namespace daltaRa.Common
{
    public class ImageInfo
    {
        public enum enumGraphicDimmed
        {
            Yes = 0,
            No = 1,
            // Names the callers use
            Image1,
            Dimmed = Yes,
            Normal = No,
            True = Yes
        }

        public ImageInfo() { }
    }
}
