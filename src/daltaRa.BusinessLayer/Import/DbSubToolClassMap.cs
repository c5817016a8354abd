/*
 * CsvHelper map that reads sub-tool class rows, binding each listed column to the DbSubToolClass
 * property of the same name. Properties marked with Ignore are left at their defaults when a row
 * is read, so the CSV needs no columns for them.
 */
using CsvHelper.Configuration;
using daltaRa.Database;

namespace daltaRa.BusinessLayer.Import
{

    public class DbSubToolClassMap : ClassMap<DbSubToolClass>
    {
        public DbSubToolClassMap()
        {
            Map(m => m.SubToolClassID);
            Map(m => m.CanAspirate);
            Map(m => m.Description);
            Map(m => m.Icon);
            Map(m => m.SubToolLength);
            Map(m => m.SubToolConnectorLength);
            Map(m => m.NeedleLength);
            Map(m => m.NeedleID);
            Map(m => m.PlungerLength);
            Map(m => m.PlungerCoefficient);
            Map(m => m.MaxVolume);
            Map(m => m.ReOrder);
            Map(m => m.PickupZ);
            Map(m => m.Type);
            Map(m => m.InstalledHeight);
            Map(m => m.Diameter);
            Map(m => m.WashType);
            Map(m => m.Version);

            // These five properties have no CSV column, so CsvHelper must skip them rather than
            // fail on a missing header.
            Map(m => m.IconFullPath).Ignore();  // just ignore the value
            Map(m => m.Length).Ignore();
            Map(m => m.Parameters).Ignore();
            Map(m => m.AdjustedConnectorLength).Ignore();
            Map(m => m.Signature).Ignore();

        }
    }
}
