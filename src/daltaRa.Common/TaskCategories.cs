/*
 * Display names for task categories. The fields are static but neither const nor readonly, so any
 * code can reassign a name at run time and every later reader sees the change.
 */
namespace daltaRa.Common
{
    public static class TaskCategories
    {
        public static string LIQUID_HANDLING = "Liquid Handling Tasks";
        public static string SPEED = "Micro SPEed Tasks";
        public static string FILTERING = "Filtering Tasks";
        public static string MIXING_TASKS = "Mixing Tasks";
        public static string EXTRA_TOOL_WASH = "Extra Tool Wash Tasks";
        public static string MICRO_SPEMX = "Micro SPEmx Tasks";
        public static string DIGITAL_IO = "Digital IO Tasks";
        public static string SUPPORT = "Support Tasks";

        public static string SPSPE_CARTRIDGE = "Syringe Push-Thru SPE Tasks";

        public static string TEMPERATURE_CONTROL = "Temperature Control Tasks";
    }    
}
