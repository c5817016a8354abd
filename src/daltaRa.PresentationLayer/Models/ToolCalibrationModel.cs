/*
 * Builds a display table from a tool's filtered calibration history and records a new calibration
 * history event from a tool's current calibration values. Both methods go through one shared
 * static controller, so reads and writes use the same service instance. Reading returns null
 * instead of an empty table when the tool has no records. Saving stamps the event with either the
 * electronic signature's time or the current UTC time, and turns a false result from the
 * controller into an exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using daltaRa.ApplicationLayer.ToolCalibration;
using daltaRa.BusinessLayer.ToolCalibration;
using daltaRa.Common;
using daltaRa.Database;
using System.Data;

namespace daltaRa.PresentationLayer.Models
{
    public class ToolCalibrationModel
    {
        #region Private Members

        /// <summary>
        /// Created once for the type and shared by both static methods.
        /// </summary>
        private static readonly ToolCalibrationController _toolCalibrationController = new ToolCalibrationController(new ToolCalibrationService());

        #endregion Private Members

        /// <summary>
        /// Returns null, not an empty table, when there are no history records, so callers must
        /// check for null before binding or reading columns.
        /// </summary>
        public static DataTable GetDataTableFromFiltereToolCalibrationHistoryByToolID(string toolID)
        {
            DataTable dataTable = new DataTable();
            IEnumerable<ToolCalibrationHistoryViewerObject> historyRecords = _toolCalibrationController.GetFilteredToolCalibrationHistoryForTool(toolID);
            if (historyRecords.Count() > 0)
            {
                #region Columns
                // Every column is typed as string; the names added here must match the keys used
                // in the row assignments below, since a DataRow indexer with an unknown column
                // name throws.
                dataTable.Columns.Add("Time Stamp", typeof(string));
                dataTable.Columns.Add("Username", typeof(string));
                dataTable.Columns.Add("User Full Name", typeof(string));
                dataTable.Columns.Add("Expiry Date", typeof(string));
                dataTable.Columns.Add("Applied Correction Factor", typeof(string));
                dataTable.Columns.Add("Target Volume", typeof(string));
                dataTable.Columns.Add("Measured Volume", typeof(string));
                dataTable.Columns.Add("21 CFR Part 11 Enabled", typeof(string));
                dataTable.Columns.Add("Signature Comment", typeof(string));
                dataTable.Columns.Add("PC User", typeof(string));
                dataTable.Columns.Add("PC Device ID", typeof(string));
                dataTable.Columns.Add("PC Device Name", typeof(string));
                dataTable.Columns.Add("DaltaRa Serial", typeof(string));
                #endregion

                foreach (ToolCalibrationHistoryViewerObject _record in historyRecords)
                {
                    // NewRow only gives a row with this table's schema; it is not part of the
                    // table until Rows.Add is called.
                    DataRow row = dataTable.NewRow();//create a new row for the datatable

                    row["Time Stamp"] = _record.TimeStamp;
                    row["Username"] = _record.UserName;
                    row["User Full Name"] = _record.UserFullName;
                    row["Expiry Date"] = _record.ExpiryDate;
                    row["Applied Correction Factor"] = _record.CorrectionFactor;
                    row["Target Volume"] = _record.TargetVolume;
                    row["Measured Volume"] = _record.AvgMeasuredVolume;
                    // True only when the event was saved with an electronic signature (see
                    // SaveToolCalibrationHistoryEvent).
                    row["21 CFR Part 11 Enabled"] = _record.Enable21CFRPart11;
                    row["Signature Comment"] = _record.SignatureComment;
                    row["PC User"] = _record.PCUser;
                    row["PC Device ID"] = _record.PCDeviceID;
                    row["PC Device Name"] = _record.PCDeviceName;
                    row["DaltaRa Serial"] = _record.DaltaraSerial;

                    //add the newly prepared row to the table
                    dataTable.Rows.Add(row);
                }

                return dataTable;
            }
            return null;
        }


        /// <summary>
        /// Saves the history event for the calibration properties of the provided Tool
        /// </summary>
        /// <param name="tool"></param>
        /// <param name="eSignature"></param>
        public static void SaveToolCalibrationHistoryEvent(DbTool tool, DbElectronicSignatures eSignature = null)
        {
            // With a signature, the event takes the signature's TimeStamp and ID so the two
            // records line up; without one, it takes the current UTC ticks and a null ID.
            // ActiveSession.User must be set, or reading Username fails.
            DbToolCalibrationHistory historyEvent = new DbToolCalibrationHistory()
            {
                ToolID = tool.ToolID,
                TimeStamp = eSignature == null ? DateTime.Now.ToUniversalTime().Ticks : eSignature.TimeStamp,
                UserName = ActiveSession.User.Username,
                Enable21CFRPart11 = eSignature != null,
                ID = eSignature != null ? eSignature.ID : null, //if there is an eSignature, add the id, if not set it to null explicitly so there isnt some random blank string
                CalibrationExpiryDate = tool.ConformanceExpiry,
                CalibrationCorrectionFactor = tool.CalibrationCorrectionFactor,
                CalibrationTargetVolume = tool.CalibrationTargetVolume,
                CalibrationMeasuredVolume = tool.CalibrationMeasuredVolume
            };

            // The controller reports failure by returning false; this becomes an exception
            // carrying the tool's name and serial number so the caller can report which tool
            // failed.
            if (!_toolCalibrationController.AddToolCalibrationHistoryEvent(historyEvent))
                throw new System.Exception("Error occurred while saving Tool Calibration History for tool: '" + tool.Name_SafeGet() + ", SN:" + tool.SerialNo + "'");
        }
    }
}
