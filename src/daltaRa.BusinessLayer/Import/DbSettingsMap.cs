/*
 * CsvHelper map that binds thirteen DbSetting properties, SettingID through VersionNo, to CSV
 * columns; Map calls ending in Ignore keep a property out of the CSV.
 */
using CsvHelper.Configuration;
using daltaRa.Database;

namespace daltaRa.BusinessLayer.Import
{
    public class DbSettingsMap : ClassMap<DbSetting>
    {
        public DbSettingsMap()
        {
            Map(m => m.SettingID);
            Map(m => m.Category);
            Map(m => m.EditType);
            Map(m => m.Description);
            Map(m => m.High);
            Map(m => m.Low);
            Map(m => m.Name);
            Map(m => m.Priority);
            Map(m => m.Units);
            Map(m => m.DefaultValue);
            Map(m => m.Value);
            Map(m => m.AdvancedSetting);
            Map(m => m.VersionNo);
            // The six properties from here to the end are excluded with Ignore, so no CSV column
            // is read into them or written from them.
            Map(m => m.HasDependants).Ignore();
            Map(m => m.Locked).Ignore();
            Map(m => m.BoolValue).Ignore();
            Map(m => m.IntegerValue).Ignore();
            Map(m => m.SingleValue).Ignore();
            Map(m => m.DoubleValue).Ignore();
        }
    }
}
