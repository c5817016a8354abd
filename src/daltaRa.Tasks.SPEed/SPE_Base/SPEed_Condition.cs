using daltaRa.Tasks.Common;
using daltaRa.Data;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.Commands;
using daltaRa.Tasks.SPEed.Common;

namespace daltaRa.Tasks.SPE_Base
{
   /// <summary>
   /// Conditioning step. All behaviour comes from SPEed_CEW apart from the names and source group
   /// shown here.
   /// </summary>
   [wfTask]
    public class SPEed_Condition : SPEed_CEW
    {
        public SPEed_Condition()
        {
            this.BitmapName = "µSPEed Condition.bmp";
            this.TaskID = "TKD208";
            this.BaseName = "µSPEed Condition";
            this.SortOrder = gTaskSortOrder.SPEED_CONDITION;
            this.TaskProcedure = "Condition SPE Cartridge";
            this.IsVisible = true;
            this.AuxGroupID = "Conditioner Source";
            this.OutputGroupDesc = "Condition dispense group";
        }

        public override void LoadVariables()
        {
            try
            {
                // USED IN THE 'ON TASK DEFINITION VALIDATION' TO SET THE DESCRIPTION
                SPEStep = "Conditioning";

                // LOAD THE VARIABLES NEEDED BY THE SUBTOOL USED FOR THE DISPENSE. THIS LOADS DATA EXTRACTED FROM THE DATABASE INTO OBSERVABLE COLLECTION VARIABLES
                CheckTool();
                if (TaskTool == null) return;

                // The "0800" subtool class must be set before LoadToolVariables so that its
                // variables are loaded.
                CommandBase.TaskSubToolClass = Data.SysData.UofW.SubToolClasses.GetSingle("0800");

                // LOAD THE VARIABLES NEEDED BY THE TASK
                LoadToolVariables();

                LoadTaskGeneralVariables();

                SPEed_Common.LoadTaskWashVariables(this);

                LoadTaskAdvancedVariables();
                // This word is used in the task descriptions for the source, for example
                // "Conditioned".
                m_sourceVerbPast = "Conditioned";
                
                
            }
            catch (DbException e) { this.Error(e.Message); }
            catch (wfException e) { this.Error(e.Message); }
        }


    }
}
