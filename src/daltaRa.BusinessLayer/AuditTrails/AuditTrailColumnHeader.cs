/*
 * Pairs a grid column caption with the property it binds to, as listed by GetColumnHeaders.
 */
namespace daltaRa.BusinessLayer.AuditTrails
{
    public class AuditTrailColumnHeader
    {
        public string Name { get; set; }
        public string DataPropertyName { get; set; }
    }
}
