/*
 * Contract for types that load their state from XML and save it back.
 */
using daltaRa.Common;
using TelroLix.Helpers;

namespace daltaRa.Database
{
    public interface IDbXmlPersist
    {
        void Load(System.Xml.XmlElement element, wfLoadOptions options);
        void Save(T4XmlTextWriter writer);
    }
}
