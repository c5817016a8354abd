/*
 * Gives the application layer access to tool calibration history: reading filtered history for one
 * tool and saving a new event, both through an injected IToolCalibrationService.
 */
using System.Collections.Generic;
using daltaRa.Database;
using daltaRa.BusinessLayer.ToolCalibration;

namespace daltaRa.ApplicationLayer.ToolCalibration
{
    public class ToolCalibrationController
    {
        private readonly IToolCalibrationService _toolCalibrationService;

        public ToolCalibrationController(IToolCalibrationService toolCalibrationService)
        {
            _toolCalibrationService = toolCalibrationService;
        }

        public IEnumerable<ToolCalibrationHistoryViewerObject> GetFilteredToolCalibrationHistoryForTool(string toolID)
        {
            return _toolCalibrationService.GetFilteredToolCalibrationHistoryForTool(toolID);
        }

        /// <summary>
        /// Calls the service's Save method; the bool is the service's own success result, returned
        /// unchanged.
        /// </summary>
        public bool AddToolCalibrationHistoryEvent(DbToolCalibrationHistory toolCalibrationHistoryObject)
        {
            return _toolCalibrationService.SaveToolCalibrationHistoryEvent(toolCalibrationHistoryObject);
        }
    }
}
