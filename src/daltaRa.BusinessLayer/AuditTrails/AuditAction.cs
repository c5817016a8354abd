/*
 * Holds the fixed set of action labels stored with each audit event.
 * AuditTrailsService.ReportAction reads these constants by reflection and accepts an action type
 * only if it equals one of their values exactly with ==. Any other string is still recorded, but
 * under the report name "Audit Trail" with an error description built from the code.
 */
namespace daltaRa.BusinessLayer.AuditTrails
{
    /// <summary>
    /// Only public const string fields count, because ReportAction's reflection filter requires
    /// IsLiteral and skips readonly fields, so any new action must be declared as const.
    /// </summary>
    public class AuditAction
    {
        public const string OpenSoftware = "Open Software";

        public const string CloseSoftware = "Close Software";

        public const string Login = "Login";

        public const string CreateRecord = "Create Record";

        public const string EditRecord = "Edit Record";

        public const string OpenRecord = "Open Record";

        public const string CloseRecord = "Close Record";

        public const string SaveRecord = "Save Record";
        
        public const string DatabaseUpdate = "Database Update";

        public const string Navigate = "Navigate";

        public const string AnswerMessage = "Answer Message";

        public const string ControlAction = "Control Action";

        public const string Export = "Export Record";

        public const string Import = "Import Record";

        public const string Sign = "Sign Record";

        public const string DatabaseAction = "Database Action";

        public const string System = "System";

        /// <summary>
        /// The stored text is the single word "SoftwareUpdate", and callers must pass exactly that.
        /// </summary>
        public const string SoftwareUpdate = "SoftwareUpdate";

        public const string DeleteAction = "Delete Action";

        public const string Register = "Register";

        public const string Scan = "Scan";

        public const string LockInterface = "Lock Interface";

        public const string LockInterfaceClicked = "Lock Interface Clicked";

        public const string UnLockInterface = "Unlock Interface";

        public const string UnLockInterfaceCancelled = "Unlock Interface Cancelled";

        public const string Logout = "Logout";

        public const string SystemRestore = "Full System Restore";
    }
}
