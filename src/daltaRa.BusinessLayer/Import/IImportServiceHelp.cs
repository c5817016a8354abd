/*
 * Single-method contract for importing help data, kept apart from IImportService.
 */
namespace daltaRa.BusinessLayer.Import
{
    public interface IImportServiceHelp
    {
        void ImportHelpData();
    }
}
