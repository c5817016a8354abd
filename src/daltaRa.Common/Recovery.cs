/*
 * Defines a shared static step marker and two enums of tool and sub-tool engagement stages. Only
 * the step marker has a field holding a value, and that field starts at none.
 */
namespace daltaRa.Common
{
   public class Recovery
   {
      public static Status status;
      
      public enum Status
      {
         none,
         toolPickup,
         toolPark,
         tubeInserted,
         tubeGripped,
         locked,
         SPEed_Engaged
      }
      public enum ToolStatus
      {
         NoTool,
         ToolCoupled,
         PlungerCoupled,
         ToolFullyEngaged,
         UsingTool
      }
      
      public enum SubToolStatus
      {
         NoSubTool,
         SubToolEngaged_Stage1,
         SubToolEngaged_Stage2,
         SubToolEngaged_Stage3,
         SubToolEngaged_Stage4,
         SubToolEngaged,
         UsingSubTool
      }
      
   }
}
