/*
 * Reads and writes tool calibration history through a DbUnitOfWork created with the service.
 * Reading turns each stored calibration event for a tool into a row of display strings. Ticks
 * become local time text, the user's full name is looked up by a direct SQL query, a global
 * setting is copied in, and electronic-signature details are fetched by the event ID, with "N/A"
 * filling in whatever is missing. Saving adds one event and commits it, reporting failure as
 * false.
 */
using daltaRa.Database;
using System;
using System.Collections.Generic;
using TelroLix.Core;

namespace daltaRa.BusinessLayer.ToolCalibration
{
    public class ToolCalibrationService : IToolCalibrationService
    {
        private DbUnitOfWork _unitOfWork;
        /// <summary>
        /// Day, abbreviated month name and year, then a twelve-hour time with an AM/PM marker.
        /// </summary>
        const string dateTimeFormat = "dd/MMM/yyyy hh:mm:ss tt";

        public ToolCalibrationService()
        {
            _unitOfWork = new DbUnitOfWork();
        }

        public IEnumerable<ToolCalibrationHistoryViewerObject> GetFilteredToolCalibrationHistoryForTool(string toolID)
        {
            List<ToolCalibrationHistoryViewerObject> results = new List<ToolCalibrationHistoryViewerObject>();

            foreach (DbToolCalibrationHistory calibrationEvent in _unitOfWork.ToolCalibrationHistory.GetCalibrationHistoryPerTool(toolID))
            {
                ToolCalibrationHistoryViewerObject obj = new ToolCalibrationHistoryViewerObject();

                // Fetched with the calibration event's own ID; a null result selects the N/A
                // branch below.
                DbElectronicSignatures dbCalibrationEvent = _unitOfWork.ElectronicSignatures.GetSingleByID(calibrationEvent.ID);
                obj.TimeStamp = new DateTime(calibrationEvent.TimeStamp).ToLocalTime().ToString(dateTimeFormat);
                obj.UserName = calibrationEvent.UserName;
                try
                {
                    // The username's single quotes are doubled so they stay inside the SQL string
                    // literal. If the query throws, the username marked as external is shown
                    // instead.
                    obj.UserFullName = (string)DirectAccess.RunQuery("SELECT FullName from [User] WHERE Username = '" + (calibrationEvent.UserName ?? string.Empty).Replace("'", "''") + "';");
                }
                catch
                {
                    obj.UserFullName = calibrationEvent.UserName + " (EXTERNAL USER)";
                }

                // Read once per event, so every row shows the setting's current value, not its
                // value at calibration time.
                obj.Enable21CFRPart11 = _unitOfWork.Settings.GetSingle("21_CFR_Part_11_Features").BoolValue == true ? "Yes" : "No";
                var expiryDate = new DateTime(calibrationEvent.CalibrationExpiryDate).ToLocalTime().ToString(dateTimeFormat);
                // An expiry of 0 or less counts as not recorded; the formatted text computed above
                // is then replaced by N/A.
                obj.ExpiryDate = calibrationEvent.CalibrationExpiryDate > 0 ? expiryDate : "N/A";
                obj.CorrectionFactor = calibrationEvent.CalibrationCorrectionFactor.ToString();
                obj.TargetVolume = calibrationEvent.CalibrationTargetVolume != "" ? calibrationEvent.CalibrationTargetVolume : "N/A";
                obj.AvgMeasuredVolume = calibrationEvent.CalibrationMeasuredVolume != "" ? calibrationEvent.CalibrationMeasuredVolume : "N/A";

                if (dbCalibrationEvent != null)
                {

                    obj.SignatureComment = dbCalibrationEvent.SignatureComment;
                    obj.PCUser = dbCalibrationEvent.PcUser;
                    obj.PCDeviceID = dbCalibrationEvent.PcDeviceID;
                    obj.PCDeviceName = dbCalibrationEvent.PcDeviceName;
                    obj.DaltaraSerial = dbCalibrationEvent.DaltaRaSN;
                }
                else
                {
                    obj.SignatureComment = "N/A";
                    obj.PCUser = "N/A";
                    obj.PCDeviceID = "N/A";
                    obj.PCDeviceName = "N/A";
                    obj.DaltaraSerial = "N/A";
                }
                results.Add(obj);
            }
            return results;
        }


        /// <summary>
        /// Any exception from adding or saving returns false without its details.
        /// </summary>
        public bool SaveToolCalibrationHistoryEvent(DbToolCalibrationHistory toolCalibrationHistoryObject)
        {
            try
            {
                _unitOfWork.ToolCalibrationHistory.Add(toolCalibrationHistoryObject);
                _unitOfWork.ToolCalibrationHistory.SaveChanges();
                return true;
            }
            catch
            {
                return false;
            }
        }
    }

    public class ToolCalibrationHistoryViewerObject
    {
        public string TimeStamp { get; set; }
        public string UserName { get; set; }
        public string UserFullName { get; set; }
        public string Enable21CFRPart11 { get; set; }
        public string ExpiryDate { get; set; }
        public string CorrectionFactor { get; set; }
        public string TargetVolume { get; set; }
        public string AvgMeasuredVolume { get; set; } 
        public string SignatureComment { get; set; }
        public string PCUser { get; set; }
        public string PCDeviceID { get; set; }
        public string PCDeviceName { get; set; }
        public string DaltaraSerial { get; set; }
    }
}
