using daltaRa.Common;
using daltaRa.Commands;
using daltaRa.Tasks.Common;
using daltaRa.Database;
using daltaRa.Tasks.SPEed.Common;
using daltaRa.Data;
using mVariables = daltaRa.Common.EnumVarName;

namespace daltaRa.Tasks.SPE_Base
{
    /// <summary>
    /// The Wash task reuses the SPEed_CEW setup and only overrides its naming, wash source group
    /// and quantity rule.
    /// </summary>
    [wfTaskAttribute()]
    public class SPEed_Wash : SPEed_CEW
    {
        public SPEed_Wash()
        {
            BitmapName = "µSPEed Cartridge - Wash.bmp";                                         // Set this to the name of the image file ending with .bmp. An empty string means no image file is supplied for the task. File resides in the project folder ..\Resources.
            TaskID = "TKD207";                                                                  // This is a unique task id number; usually three digits long and beginning with alphabetic characters.
            BaseName = "µSPEed Wash";                                                           // GUI name; the name that is displayed in the protocol tree and task brief.
            SortOrder = gTaskSortOrder.SPEED_WASH;
            TaskProcedure = "Wash SPE Cartridge";
            IsVisible = true;                                                                   // If true the task appears in the GUI task bar for selection, otherwise not.

            AuxGroupID = "Wash Source";                                                         // Default group name displayed in group name field of Task brief
            OutputGroupDesc = "Wash dispense group";                                            // “Description” that is displayed for output group in Task brief
            // "O=HI" checks only the output count, since wash liquid comes from a shared wash
            // source rather than one source per cartridge.
            TaskQtyValidation = "O=HI";         // This line declares that "Count Input" must match "Count of Output" groups; Input:Output uses a "1-to-1" unless messages. Use commas to separate multiple validations: e.g. "CI=NZ:CO=HI,CI=HI:CO=O;A2" (states: count input must not be zero and count output must be hi-bin, and count input and output must be hi bin and equal object count in labware group A2)
        }

        public override void LoadVariables()
        {
            try
            {
                SPEStep = "Wash";
                // RECYCLE TO SOURCE is not offered here, because wash liquid is never returned to
                // its source.
                DispenseOptions = "TO WASH STATION|TO WASTE TUBE|TO COLLECT TUBES|" + "IN RACK";

                CheckTool();
                if (CommandBase.TaskTool == null)
                    return;
                CommandBase.TaskSubToolClass = SysData.UofW.SubToolClasses.GetSingle("0800");
                LoadToolVariables();

                LoadTaskGeneralVariables(true);                                                            // Call to "LoadmVariables()" in BaseTask.cs to load task with default variables

                SPEed_Common.LoadTaskWashVariables(this);
                // Advanced variables are loaded with 5.0; Load does not call this step.
                LoadTaskAdvancedVariables(5.0m);
                if (isSequentialTask)
                    Variables[mVariables.DispSpeed].IsHidden = true;

                m_sourceVerbPast = "Washed";
            }
            catch (DbException ex)
            {
                Error(ex.Message);
            }
            catch (wfException ex)
            {
                Error(ex.Message);
            }
        }
    }
}
