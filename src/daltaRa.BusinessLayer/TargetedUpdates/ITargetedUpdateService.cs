/*
 * Declares the steps for applying an update file: decrypting and extracting it, checking its
 * integrity, then one Execute method per data category, each returning an UpdateStatusObject.
 */
namespace daltaRa.BusinessLayer.TargetedUpdates
{
    public interface ITargetedUpdateService
    {
        bool HousekeepingDecryptingAndExtractingUpdateFile(string filePath);

        bool PerformIntegrityCheckOnUpdateFile();

        UpdateStatusObject ExecuteToolClassUpdates();

        UpdateStatusObject ExecuteRackClassUpdates();

        UpdateStatusObject ExecuteSettingsUpdates();

        UpdateStatusObject ExecuteDefaultWorkflowUpdates();

        UpdateStatusObject ExecuteSubToolClassUpdates();

        UpdateStatusObject ExecuteUserAccessLevelUpdates();

        UpdateStatusObject ExecuteHelpUpdates();
    }
}
