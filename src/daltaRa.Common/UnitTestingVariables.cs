/*
 * Holds fixed test-name strings as static fields, so callers share one spelling of each name.
 */
namespace daltaRa.Common
{
    public static class UnitTestingVariables    
    {
           /// <summary>
           /// These fields are mutable statics rather than constants, so any assignment changes the
           /// text for every reader.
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
