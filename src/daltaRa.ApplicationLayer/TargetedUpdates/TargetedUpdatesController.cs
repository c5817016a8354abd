/*
 * Applies a targeted update file in stages and builds a readable log of each stage in the caller's
 * logText string. The file is first decrypted and extracted, then integrity-checked; if either
 * step fails, the method returns false before any data is updated. It then runs seven category
 * updates in a fixed order, logging each outcome and turning the result false on any failure
 * without stopping the later categories. Finally it resets the shared unit of work through SysData
 * and UofW.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using daltaRa.BusinessLayer.Import;
using daltaRa.Database;
using daltaRa.BusinessLayer.TargetedUpdates;
using daltaRa.Data;

using daltaRa.CSPopup;

namespace daltaRa.ApplicationLayer.TargetedUpdates
{
    public class TargetedUpdatesController
    {
        /// <summary>
        /// Injected service that performs every stage; this controller only orders the calls and
        /// writes the log.
        /// </summary>
        private readonly ITargetedUpdateService _targetedUpdateService;

        public TargetedUpdatesController(ITargetedUpdateService targetedUpdateService)
        {
            _targetedUpdateService = targetedUpdateService;
        }

        /// <summary>
        /// logText is ref and only appended to, never cleared, so text already in it stays at the
        /// front. Returns true only if both preparation steps and every category update report no
        /// failure.
        /// </summary>
        public bool ExecuteTargetedUpdates(String filePath, ref string logText)
        {
            try
            {
                bool isSuccess = true;

                // Only a log line; no directory work happens in this method itself.
                logText = logText + string.Format("Creating new extract directory...\r\n");

                logText = logText + string.Format("Decrypting update file...\r\n");
                // A failure here does not return at once: the integrity check still runs so the
                // log shows both results before the method stops.
                if (!_targetedUpdateService.HousekeepingDecryptingAndExtractingUpdateFile(filePath))
                {
                    logText = logText + string.Format(" *** ERROR: ERROR OCCURED WHILE DECRYPTING UPDATE FILE!\r\n");
                    isSuccess = false;
                }
                else
                {
                    logText = logText + string.Format("Extraction completed.\r\n");
                }

                logText = logText + string.Format("Performing integrity check on update file...\r\n");
                if (!_targetedUpdateService.PerformIntegrityCheckOnUpdateFile())
                {
                    logText = logText + string.Format(" *** ERROR: INTEGRITY CHECK DID NOT COMPLETE SUCCESSFULLY. CONTACT TECH SUPPORT.\r\n");
                    isSuccess = false;
                }
                else
                {
                    logText = logText + string.Format("Integrity check successfully completed.\r\n");
                }

                // Gate before any database work: after a failed decrypt or integrity check, none
                // of the category updates run.
                if (!isSuccess)
                {
                    return false;
                }

                logText = logText + string.Format("Updating data in database...\r\n");

                //Tool Classes
                UpdateStatusObject statusToolClasses = _targetedUpdateService.ExecuteToolClassUpdates();
                // A status other than Successfull or Failed matches neither branch, so it adds no
                // log line and leaves the result unchanged; the same holds for each category
                // below.
                if (statusToolClasses.Status == TargetedUpdateService.UpdateStatus.Successfull)
                {
                    logText = logText + string.Format("Tool Classes updated successfully.\r\n");
                }
                else if (statusToolClasses.Status == TargetedUpdateService.UpdateStatus.Failed)
                {
                    logText = logText + string.Format(" *** ERROR: FAILED TO UPDATE TOOL CLASSES.\r\n");
                    // The failure is recorded but the remaining categories still run, so one
                    // failing category does not block the others.
                    isSuccess = false;
                }

                //Rack Classes
                UpdateStatusObject statusRackClasses = _targetedUpdateService.ExecuteRackClassUpdates();
                if (statusRackClasses.Status == TargetedUpdateService.UpdateStatus.Successfull)
                {
                    logText = logText + string.Format("Rack Classes updated successfully.\r\n");
                }
                else if (statusRackClasses.Status == TargetedUpdateService.UpdateStatus.Failed)
                {
                    logText = logText + string.Format(" *** ERROR: FAILED TO UPDATE RACK CLASSES.\r\n");
                    isSuccess = false;
                }

                //Settings
                UpdateStatusObject statusSettings = _targetedUpdateService.ExecuteSettingsUpdates();
                if (statusSettings.Status == TargetedUpdateService.UpdateStatus.Successfull)
                {
                    logText = logText + string.Format("Settings updated successfully.\r\n");
                }
                else if (statusSettings.Status == TargetedUpdateService.UpdateStatus.Failed)
                {
                    logText = logText + string.Format(" *** ERROR: FAILED TO UPDATE SETTINGS.\r\n");
                    isSuccess = false;
                }

                //Workflows
                UpdateStatusObject statusWorkflows = _targetedUpdateService.ExecuteDefaultWorkflowUpdates();
                if (statusWorkflows.Status == TargetedUpdateService.UpdateStatus.Successfull)
                {
                    logText = logText + string.Format("Default Workflows updated successfully.\r\n");
                }
                else if (statusWorkflows.Status == TargetedUpdateService.UpdateStatus.Failed)
                {
                    logText = logText + string.Format(" *** ERROR: FAILED TO UPDATE DEFAULT WORKFLOWS.\r\n");
                    isSuccess = false;
                }

                //SubTool Classes
                UpdateStatusObject statusSubToolClasses = _targetedUpdateService.ExecuteSubToolClassUpdates();
                if (statusSubToolClasses.Status == TargetedUpdateService.UpdateStatus.Successfull)
                {
                    logText = logText + string.Format("SubTool Classes updated successfully.\r\n");
                }
                else if (statusSubToolClasses.Status == TargetedUpdateService.UpdateStatus.Failed)
                {
                    logText = logText + string.Format(" *** ERROR: FAILED TO UPDATE SUBTOOL CLASSES.\r\n");
                    isSuccess = false;
                }

                //User Access Levels
                UpdateStatusObject statusUserAccessLevels = _targetedUpdateService.ExecuteUserAccessLevelUpdates();
                if (statusUserAccessLevels.Status == TargetedUpdateService.UpdateStatus.Successfull)
                {
                    logText = logText + string.Format("User Access Levels updated successfully.\r\n");
                }
                else if (statusUserAccessLevels.Status == TargetedUpdateService.UpdateStatus.Failed)
                {
                    logText = logText + string.Format(" *** ERROR: FAILED TO UPDATE USER ACCESS LEVELS.\r\n");
                    isSuccess = false;
                }

                //Help data
                UpdateStatusObject statusHelpData = _targetedUpdateService.ExecuteHelpUpdates();
                if (statusHelpData.Status == TargetedUpdateService.UpdateStatus.Successfull)
                {
                    logText = logText + string.Format("Help Files updated successfully.\r\n");
                }
                else if (statusHelpData.Status == TargetedUpdateService.UpdateStatus.Failed)
                {
                    logText = logText + string.Format(" *** ERROR: FAILED TO UPDATE HELP FILES.\r\n");
                    isSuccess = false;
                }

                // Runs after all category updates whether they succeeded or not; UofW.UofWork is
                // copied from SysData.UofW only after SetUnitOfWork has run.
                SysData.SetUnitOfWork();
                UofW.UofWork = SysData.UofW;

                return isSuccess;
            }
            catch (Exception ex)
            {
                // Any exception from the service propagates to the caller; because logText is ref,
                // it keeps whatever was appended before the exception.
                throw ex;
            }
        }

        /// <summary>
        /// Shows nothing for an empty change set; otherwise lists each item's ToString on its own
        /// line. For updateType "Settings" with items A and B the text is "The following Settings
        /// have been updated:\n\n - A\n - B".
        /// </summary>
        private void ShowUpdatePopup(string updateType, List<ValueUpdatedSetting> changeSet)
        {
            if (changeSet.Count() > 0)
                CSPopup.Helpers.ShowPopup("The following " + updateType + " have been updated:\n"
                                        + "\n - " + string.Join("\n - ", changeSet),
                                 "OK", false, 0d);
        }
    }
}
