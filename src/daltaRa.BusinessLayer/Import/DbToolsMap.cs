/*
 * CsvHelper map for DbTool records. Each Map call binds one property to a CSV column, and the
 * forty plain Map calls, ToolID through SyringeCalibrationComplete, make up the columns. Every
 * call that ends in Ignore leaves its property out of the CSV entirely: no column is needed when
 * reading, and none is written.
 */
using CsvHelper.Configuration;
using daltaRa.Database;

namespace daltaRa.BusinessLayer.Import
{
    public class DbToolsMap : ClassMap<DbTool>
    {
        public DbToolsMap()
        {
                        Map(m =>m.ToolID); 
            Map(m => m.SerialNo);
            Map(m => m.ToolClassID);
            Map(m => m.Name);
            Map(m => m.ParkPosition);
            Map(m => m.PlungerCycles);
            // CalData0 through CalData9 are mapped one by one, so the CSV has ten separate columns
            // for them rather than one combined value.
            Map(m => m.CalData0);
            Map(m => m.CalData1);
            Map(m => m.CalData2);
            Map(m => m.CalData3);
            Map(m => m.CalData4);
            Map(m => m.CalData5);
            Map(m => m.CalData6);
            Map(m => m.CalData7);
            Map(m => m.CalData8);
            Map(m => m.CalData9);
            Map(m => m.CalibrationCoefficient);
            Map(m => m.CalibrationVolume);
            Map(m => m.ExchangeCycles);
            Map(m => m.FirstUsed);
            Map(m => m.IsRegistered);
            Map(m => m.LockedTo);
            Map(m => m.ToolVolume);
            Map(m => m.LastUsed);
            Map(m => m.PreviousCoefficient);
            Map(m => m.CalibratedBy);
            Map(m => m.CalibrationDate);
            Map(m => m.RegisteredBy);
            Map(m => m.Replacement);
            Map(m => m.RegisteredDate);
            Map(m => m.Version);
            Map(m => m.WashState);
            Map(m => m.WashType);
            Map(m => m.ConformanceExpiry);
            Map(m => m.ConformanceExpiryRequired);
            Map(m => m.RequirePlungerCorrection);
            Map(m => m.CalibrationTargetVolume);
            Map(m => m.CalibrationMeasuredVolume);
            Map(m => m.CalibrationCorrectionFactor);
            Map(m => m.SyringeCalibrationComplete);
            // The nineteen properties from here to the end are ignored. A row being read needs no
            // column for them, and they stay at whatever the DbTool instance holds by default.
            Map(m => m.isGeneric).Ignore();
            Map(m => m.isLocked).Ignore();
            Map(m => m.LockedTo_WFIDs).Ignore();
            Map(m => m.AntiDripVolume).Ignore();
            Map(m => m.ToolAirVolume).Ignore();
            Map(m => m.ToolInitPrimed).Ignore();
            Map(m => m.IsInstalled).Ignore();
            Map(m => m.SelectionLocked).Ignore();
            Map(m => m.RemainingToolCapacity).Ignore();
            Map(m => m.ToolClass).Ignore();
            Map(m => m.PrevUsed_Group).Ignore();
            Map(m => m.ConnectedGroupIndex).Ignore();
            Map(m => m.AspiratedFromGroupIndex).Ignore();
            Map(m => m.IsUsed).Ignore();
            Map(m => m.GroupsusingTool).Ignore();
            Map(m => m.PlungerHome).Ignore();
            Map(m => m.IsCalibrated).Ignore();
            Map(m => m.IsCommonTool).Ignore();
            Map(m => m.IsPrimed).Ignore();
        }
    }
}
