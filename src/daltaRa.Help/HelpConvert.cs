/*
 * Holds static help-conversion settings: a help folder, a fixed Excel workbook path and an RTF
 * template built once.
 */
namespace daltaRa.Help
{
    public class HelpConvert
    {
                

        private static string filePath = daltaRa.Common.daltaRaSpecialFolders.HelpFolder;
        private static string path = @"C:\daltaRa\HelpExcel\daltaRa Software On Screen Messages.xlsx";

        private static string RTFTemplate = ReturnRTFTemplate();

        private static string ReturnRTFTemplate()
        {
            // Header and body placeholders, separated by a newline.
            string rtftemplate = "[[HEADERTEXT]]\n[[BODYTEXT]]";      
            
            return rtftemplate;
        }

    }
}
