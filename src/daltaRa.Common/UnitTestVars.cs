/*
 * Keeps a set of named string values in one static class, shared by all code in the process.
 */
namespace daltaRa.Common
{
    public static class UnitTestVars
    {
        /// <summary>
        /// These are plain static fields, not constants, so reassigning one anywhere changes the
        /// value every later reader sees.
        /// </summary>
        public static string runWFwoGraphics = "RUN_WORKFLOW_WITHOUT_GRAPHICS";
        public static string runWFValidationwoGraphics = "RUN_WORKFLOW_VALIDATION_WITHOUT_GRAPHICS";
        public static string workflowEditorTests = "WORKFLOW_EDITOR_TESTS";
        public static string x = "x";
        public static string piercerWashTests = "PiercerWashTests";
        public static string test_FirmwareVersionCompatible = "Test_FirmwareVersionCompatible";
        public static string workstationLockTests = "WorkstationLockTests";
    }
}
