/*
 * Describes one grid column: display name, bound property name and visibility.
 */
namespace daltaRa.ElectronicSignatures
{
    public class SigningColumnHeader
    {
        public string Name { get; set; }
        public string DataPropertyName { get; set; }
        public bool Show { get; set; }
    }
}
