using daltaRa.ApplicationLayer.TargetedUpdates;
using daltaRa.BusinessLayer.TargetedUpdates;

namespace daltaRa.PresentationLayer.Models
{
    /// <summary>
    /// A new controller and service are created on every call, so no state carries over between
    /// runs of targeted updates.
    /// </summary>
    public static class TargetedUpdatesModel
    {
        /// <summary>
        /// Execute targeted updates contained in the provided Targeted Updates .json file.
        /// returns True if successful, false if unsuccesful. also returns a detailed log
        /// of the outcome of the targeted updates.
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="logText"></param>
        /// <returns></returns>
        public static bool ExecuteTargetedUpdates(string filePath, ref string logText)
        {
            TargetedUpdatesController _TargetedUpdatesController = new TargetedUpdatesController(new TargetedUpdateService());

            // The controller fills logText with the outcome log whether the run succeeds or fails.
            return _TargetedUpdatesController.ExecuteTargetedUpdates(filePath, ref logText);
        }
    }
}
