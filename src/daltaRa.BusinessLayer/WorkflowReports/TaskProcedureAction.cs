/*
 * Holds the display text for each task procedure action as a public static string field, with
 * Empty as the blank value.
 */
using System;

namespace daltaRa.BusinessLayer.WorkflowReports
{
    /// <summary>
    /// These are mutable static fields rather than constants. Any code can reassign a label, and
    /// every later reader sees the new value. They also cannot serve as switch case labels.
    /// </summary>
    public static class TaskProcedureAction
    {
        public static String Empty = "";
        public static String Aspirate = "Aspirate";
        public static String Dispense = "Dispense";
        public static String PickupTool = "Pickup Tool";
        public static String ParkTool = "Park Tool";
        public static String PickupSubTool = "Pickup SubTool";
        public static String ParkSubTool = "Park SubTool";
        public static String DiscardSubTool = "Discard SubTool";
        public static String StartVortexMixing = "Start Vortex Mixing";
        public static String StopVortexMixing = "Stop Vortex Mixing";
        public static String AbortVortexMixing = "Abort Vortex Mixing";
        public static String StartMagneticStirring = "Start Magnetic Stirring";
        public static String StopMagneticStirring = "Stop Magnetic Stirring";
        public static String PauseWorkflow = "Pause Workflow";
        public static String ShowPrompt = "Show Prompt";
        public static String HidePrompt = "Hide Prompt";
        public static String SendIOSignal = "Send IO Signal";
        public static String SendRelaySignal = "Send Relay Signal";
        public static String ResetRelay = "Reset Relay";
        public static String ReceiveIOSignal = "Receive IO Signal";
    }
}
