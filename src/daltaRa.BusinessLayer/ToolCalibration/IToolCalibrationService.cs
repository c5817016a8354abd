/*
 * Reads calibration history for a single tool ID, and saves a history event, reporting success as
 * a bool.
 */
using daltaRa.Database;
using System.Collections.Generic;

namespace daltaRa.BusinessLayer.ToolCalibration
{
    public interface IToolCalibrationService
    {
        IEnumerable<ToolCalibrationHistoryViewerObject> GetFilteredToolCalibrationHistoryForTool(string toolID);
        bool SaveToolCalibrationHistoryEvent(DbToolCalibrationHistory toolCalibrationHistoryObject);
    }
}
