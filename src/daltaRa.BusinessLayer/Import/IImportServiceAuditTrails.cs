/*
 * Single-method contract for importing audit trail descriptions, kept apart from IImportService.
 */
namespace daltaRa.BusinessLayer.Import
{
    public interface IImportServiceAuditTrails
    {
        void ImportAuditTrailDescriptions();
    }
}
